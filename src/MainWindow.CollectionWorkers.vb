' Gathers the files that the loaded part programs depend on and copies them out, on background
' workers that report progress to this window. CollectAssociatedFiles walks each part program and
' each of its commands and fills the shared lists _probeFiles, _alignmentFiles, _fileNames,
' _dataFiles and _extraFiles before the copy routines run. OnProgressChanged and
' OnCollectionCompleted run on the GUI thread: the first drives the two progress bars from
' StatusBarInfo reports, and the second resets them afterwards. CopyReportFiles separately gathers
' the distinct paths of certain report controls and copies them and the master template into a
' ReportFiles folder under _exportDirectory. Exceptions are logged, flagged in _hasError or
' _hasFailed and sounded instead of being rethrown.
Imports PCDLRN
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region " Private Members "
#Region " Instances "
#End Region


#End Region

    ''' <summary>
    ''' DoWork handler: o must be the BackgroundWorker, and p rides along in every report so
    ''' OnProgressChanged can read p.Argument. The lists are only appended to here. Duplicates are
    ''' filtered for probes and alignments but not for the other lists.
    ''' </summary>
    Private Sub CollectAssociatedFiles(ByVal o As Object, ByVal p As DoWorkEventArgs)
        Dim worker As BackgroundWorker = Nothing
        Try
            worker = TryCast(o, BackgroundWorker)
            Dim r As StatusBarInfo
            r = New StatusBarInfo
            ' The number of part programs is the secondary bar's maximum, and every later report
            ' copies it forward from the previous one.
            r.PGBMaximum = _pcdApplication.Parts.Count
            r.DoWorkEventArgs = p
            ''' Batch for each loaded part program
            For partnum = 1 To _pcdApplication.Parts.Count
                ' Each report gets its own StatusBarInfo, since the bar handler reads it later on
                ' the GUI thread, after this loop may have gone on.
                r = New StatusBarInfo With {.PGBMaximum = r.PGBMaximum, .DoWorkEventArgs = p}
                ' TWO selects the secondary bar, and the 1-based part number is the progress
                ' value, so part 2 of 3 shows "2 / 3" there.
                r.PGBNumber = StatusBarInfo.ENUM_PGB.TWO
                r.Message = partnum.ToString & "' out of " & r.PGBMaximum.ToString
                worker.ReportProgress(partnum, r)

                Dim program As PartProgram = _pcdApplication.Parts.Item(partnum)
                ' OnProgressChanged reads _commands.Count as the primary bar's maximum, so it must
                ' be assigned before the command reports go out.
                _commands = program.Commands

                ''' Batch for each command in the part program
                For cmdNumber = 1 To _commands.Count
                    r = New StatusBarInfo With {.PGBMaximum = r.PGBMaximum, .DoWorkEventArgs = p}
                    r.PGBNumber = StatusBarInfo.ENUM_PGB.ONE
                    Dim com As Command = _commands.Item(cmdNumber)
                    ' The value passed is the 1-based command index, not a percentage.
                    worker.ReportProgress(cmdNumber, r)

                    If com.IsLoadProbe Then 'If the command is a Load probe command
                        Dim probe As LoadProbe = com.LoadProbeCommand
                        Dim probeNotFound As Boolean = True
                        Dim s As String

                        ' The list holds the probe's file names, so the .prb name is compared.
                        If _probeFiles.Count > 0 Then
                            For Each s In _probeFiles
                                ' Binary comparison is case-sensitive, so "P1.prb" and "p1.prb"
                                ' count as two different probes.
                                If StrComp(probe.ProbeID + ".prb", s, CompareMethod.Binary) = 0 Then
                                    probeNotFound = False
                                    Exit For
                                End If
                            Next
                        End If

                        If probeNotFound Then
                            ' Only the .prb name is searched for, so each new probe ID adds its
                            ' .prb and .stp pair once.
                            _probeFiles.Add(probe.ProbeID + ".prb")
                            _probeFiles.Add(probe.ProbeID + ".stp")
                        End If
                    End If

                    'IF COMMAND IS AN ALIGN COMMAND
                    If com.IsAlignment Then
                        Dim ac As AlignCmnd = com.AlignmentCommand

                        ' An alignment that is the first command of a program is skipped.
                        If cmdNumber <> 1 Then
                            Dim rl As String = ac.StartupCmd
                            ' When ExternalID contains UV_CMD, the text before its first colon
                            ' replaces StartupCmd as the name, e.g. "A1:UV_CMD" gives "A1".
                            If ac.ExternalID.Contains("UV_CMD") Then
                                Dim s() As String = ac.ExternalID.Split(":"c)
                                rl = s(0)
                            End If

                            If Not String.IsNullOrEmpty(rl) Then
                                Dim alignmentNotFound As Boolean = True
                                Dim s2 As String

                                ' The list holds the names as stored below, with or without
                                ' the .als added.
                                If _alignmentFiles.Count > 0 Then
                                    For Each s2 In _alignmentFiles
                                        ' Matching the name as it is or with .als appended means
                                        ' "A1" is found when "A1.als" is already stored.
                                        If StrComp(rl, s2, CompareMethod.Binary) = 0 Or StrComp(rl + ".als", s2, CompareMethod.Binary) = 0 Then
                                            alignmentNotFound = False
                                            Exit For
                                        End If
                                    Next
                                End If

                                If alignmentNotFound Then 'If the Alignment station is not already in the List
                                    ' The upper-cased test makes the extension check
                                    ' case-insensitive: "a1.als" is stored unchanged, while "A1"
                                    ' is stored as "A1.als". Contains also accepts ".als" anywhere
                                    ' in the name.
                                    Dim rk As String = UCase(rl)
                                    If rk.Contains(".ALS") Then
                                        _alignmentFiles.Add(rl) 'Then add it in the correct format
                                    Else
                                        _alignmentFiles.Add(rl + ".als")
                                    End If
                                End If
                            End If
                        End If
                    End If

                    ' For this command type, the left side of the assignment is recorded only when
                    ' both sides are non-empty.
                    If com.ObType = 76 Then
                        Dim fcc As FlowControlCmd = com.FlowControlCommand
                        Dim a As String = fcc.GetLeftSideOfAssignment()
                        Dim b As String = fcc.GetRightSideOfAssignment()
                        If a <> "" And b <> "" Then _fileNames.Add(a)
                    End If

                    If com.ObType = 12348 Or com.ObType = 12350 Or com.ObType = 12346 Then
                        ' Field text at index 0 is kept when it is non-empty, and repeats are
                        ' added again.
                        Dim s1 As String = com.GetText(CType(152, ENUM_FIELD_TYPES), 0)
                        If s1 <> "" Then _dataFiles.Add(s1)
                    End If

                    If com.ObType = 175 Then
                        Dim r3 As String = com.GetText(CType(245, ENUM_FIELD_TYPES), 0)
                        If r3 <> "" Then
                            Dim s3 As String = GetPathToFile(r3)
                            ' A Nothing result from GetPathToFile adds nothing.
                            If s3 IsNot Nothing Then _extraFiles.Add(s3)
                        End If
                    End If

                Next
            Next
            ' Each directory value is read from the 32-bit registry view just before its matching
            ' copy step.
            Dim TempPath, TempDirectory, TempDatumShiftDirectory, TempSubroutinesDirectory As String

            ''' Check for the various support files and copy them if necessary
            TempPath = "HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\" + _pcdInfo.PCDRegistrySubkey + "\"
            ' Collapses doubled backslashes, e.g. when the subkey already begins or ends with one.
            TempPath = TempPath.Replace("\\", "\")
            TempDirectory = CStr(My.Computer.Registry.GetValue(TempPath, "ProbePath", Nothing))
            CopyTheProbeFiles()

            TempDatumShiftDirectory = CStr(My.Computer.Registry.GetValue(TempPath, "AlignmentPath", Nothing))
            CopyTheAlignmentFiles()

            TempSubroutinesDirectory = CStr(My.Computer.Registry.GetValue(TempPath, "SubroutinePath", Nothing))
            CopyTheSubroutineFiles()

            ' The data and extra file lists are copied after the probe, alignment and subroutine
            ' copies.
            CopyOnlyTheAssociatedFiles(_dataFiles)
            CopyOnlyTheAssociatedFiles(_extraFiles)

        Catch ex As Exception
            ' The failure is caught here, so RunWorkerCompleted gets no Error and _hasError is the
            ' only sign of it.
            _hasError = True
            ErrorLogger.LogError(ex, "Problem Running Background Worker #1 Doing Work!")
            PlayError()
        Finally
            worker = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Runs on the GUI thread once the worker ends. A cancel also sets _hasError, so it counts as a
    ''' failed run. The Finally block hides both bars and clears the status text whatever happened.
    ''' </summary>
    Private Sub OnCollectionCompleted(ByVal o As Object, ByVal p As RunWorkerCompletedEventArgs)
        Try
            If Not p.Error Is Nothing Then
                MessageBox.Show(p.Error.Message)
            ElseIf p.Cancelled Then
                MessageBox.Show("Operation Canceled", "Canceled", MessageBoxButton.OK, MessageBoxImage.Information)
                _hasError = True
            End If
        Catch ex As Exception
            ErrorLogger.LogError(ex, "Problem Running Background Worker #1 After Doing Work!")
            PlayError()
        Finally
            ExportProgressBar.Visibility = Visibility.Hidden
            SecondaryProgressBar.Visibility = Visibility.Hidden
            Text_PGB2.Text = String.Empty
            ExportProgressBar.Value = 0
            lbl_Status.Content = String.Empty
        End Try
    End Sub
    ''' <summary>
    ''' Runs on the GUI thread for each ReportProgress call and casts UserState to StatusBarInfo.
    ''' Any exception here is logged and does not stop the worker.
    ''' </summary>
    Private Sub OnProgressChanged(ByVal o As Object, ByVal p As ProgressChangedEventArgs)
        Try
            Dim r As StatusBarInfo
            r = TryCast(p.UserState, StatusBarInfo)
            ''' Report progress and display it in the progress bar -- see XAML --
            Dim CheckBoxC As CheckBox
            CheckBoxC = Nothing
            If r.DoWorkEventArgs IsNot Nothing Then
                ' If the argument given to RunWorkerAsync is a CheckBox, it turns green and the
                ' busy storyboard starts on it. The animation is targeted by the checkbox's Name,
                ' and Begin with True keeps the storyboard controllable.
                CheckBoxC = TryCast(r.DoWorkEventArgs.Argument, CheckBox)
                If CheckBoxC IsNot Nothing Then
                    With CheckBoxC
                        .Foreground = Brushes.Green
                        .BorderBrush = Brushes.Green
                        .Background = Brushes.Green
                    End With
                    Storyboard.SetTargetName(_progressAnimation, CheckBoxC.Name)
                    _busyStoryboard.Begin(CheckBoxC, True)
                End If
            End If
            Select Case r.PGBNumber
                Case StatusBarInfo.ENUM_PGB.TWO
                    ' The secondary bar is shown only when there is more than one part program, so
                    ' with one program it stays hidden.
                    If r.PGBMaximum > 1 Then
                        SecondaryProgressBar.Visibility = Visibility.Visible
                        SecondaryProgressBar.Maximum = r.PGBMaximum
                        SecondaryProgressBar.Value = p.ProgressPercentage
                        Text_PGB2.Text = p.ProgressPercentage.ToString + " / " + r.PGBMaximum.ToString
                    End If
                Case StatusBarInfo.ENUM_PGB.ONE
                    With ExportProgressBar
                        .IsIndeterminate = False
                        ' The maximum comes from whatever _commands holds when this handler runs,
                        ' and the value is the command index.
                        .Maximum = _commands.Count
                        .Value = p.ProgressPercentage
                    End With
            End Select
        Catch ex As Exception
            ErrorLogger.LogError(ex, "Problem Reporting Progress of Background Worker #1!")
            PlayError()
        End Try
    End Sub

    ''' <summary>
    ''' DoWork handler: collects the distinct Path values of controls of three ObType codes on every
    ''' report page and checks for cancellation after each control. It then copies the master
    ''' template and the matching install-folder files into the report folder.
    ''' </summary>
    Private Sub CopyReportFiles(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
        Dim Worker As BackgroundWorker = Nothing
        Dim controlPaths As List(Of String)
        Try
            Dim reportFolder, masterTemplatePath, templateCopyPath, sourcePath, targetPath As String
            Dim masterTemplate, templateCopy As FileInfo
            Dim reportDirectory As DirectoryInfo

            Worker = TryCast(sender, BackgroundWorker)

            controlPaths = New List(Of String)
            Dim reportWindow As ReportWindow = _partProgram.ReportWindow
            ' A missing report window, page list, page or control throws into the catch below,
            ' which sets _hasFailed.
            If reportWindow Is Nothing Then Throw New Exception("The ReportWindow object is nothing")

            reportWindow.WritePGMName()

            masterTemplatePath = reportWindow.MasterTemplatePath

            Dim reportPages As Pages = reportWindow.Pages
            If reportPages Is Nothing Then Throw New Exception("The Pages object is nothing")

            _pageCount = reportPages.Count
            ' A non-zero Count converts to True, and zero pages skip the loop.
            If reportPages.Count Then
                For index = 1 To _pageCount
                    _currentPage = index
                    Dim reportPage As PCDLRN.Page = reportPages.Item(index)
                    Dim pageControls As ReportControls = reportPage.ReportControls
                    If reportPage Is Nothing Then Throw New Exception("The Page object is nothing")

                    _pageControlCount = reportPage.ReportControls.Count
                    For index1 = 1 To CInt(_pageControlCount)
                        ' The progress value is the control index within the current page, so it
                        ' restarts at 1 on each page.
                        Worker.ReportProgress(index1)

                        Dim pageControl As ReportControl = pageControls.Item(index1)
                        If pageControl Is Nothing Then Throw New Exception("The ReportControl object is nothing")

                        Select Case CInt(pageControl.ObType)
                            Case 26603, 26515, 60448
                                ' IndexOf keeps the list distinct using a case-sensitive match.
                                If controlPaths.IndexOf(DirectCast(pageControl, IReportLiteralActiveX).Path) = -1 Then

                                    controlPaths.Add(DirectCast(pageControl, IReportLiteralActiveX).Path)
                                End If
                        End Select

                        ' On cancel, e.Cancel is set and the method returns before anything is
                        ' copied. The Finally block still runs.
                        If Worker.CancellationPending Then
                            e.Cancel = True
                            Return
                        End If
                    Next
                Next
            End If

            reportFolder = _exportDirectory.FullName & "\ReportFiles\"
            ' Each ".prt" in the path becomes a backslash, e.g. "C:\Out\Job.prt\ReportFiles\"
            ' becomes "C:\Out\Job\\ReportFiles\".
            reportFolder = Replace(reportFolder, ".prt", "\")
            Trace.WriteLine("Export folder: " & reportFolder)
            reportDirectory = New DirectoryInfo(reportFolder)

            If reportDirectory.Exists = False Then
                reportDirectory.Create()
            End If

            masterTemplate = New FileInfo(masterTemplatePath)
            templateCopyPath = reportFolder & "\" & masterTemplate.Name
            ' Removes from the copy's name the same fixed sequence that sourcePath receives below
            ' in place of ".prt".
            templateCopyPath = Replace(templateCopyPath, "ó3", "")
            templateCopy = New FileInfo(templateCopyPath)

            If templateCopy.Exists Then
                ' Resetting the attributes of an existing copy lets the overwrite below succeed
                ' when that copy is read-only.
                templateCopy.Attributes = FileAttributes.Normal
            End If
            If masterTemplate.Exists Then
                ' A missing master template is skipped without an error.
                masterTemplate.CopyTo(templateCopyPath, True)
            End If

            If _pcdInfo.PCDInstallFolder IsNot Nothing Then
                For Each FileName As String In controlPaths

                    Dim NewFileInfo As FileInfo
                    ' Each control path is resolved against the install folder, and Path.Combine
                    ' returns FileName unchanged when it is rooted.
                    sourcePath = System.IO.Path.Combine(_pcdInfo.PCDInstallFolder, FileName)
                    ' Each ".prt" becomes the fixed sequence plus ".html", e.g. "Rep.prt" turns
                    ' into "Rep", that sequence and ".html". The target below keeps the original
                    ' FileName.
                    sourcePath = Replace(sourcePath, ".prt", "ó3.html")

                    NewFileInfo = New FileInfo(sourcePath)
                    targetPath = CollapseDoubledSeparators(reportFolder) & FileName

                    ' Sources that do not exist are skipped silently.
                    If NewFileInfo.Exists = True Then
                        NewFileInfo.CopyTo(targetPath, True)
                        Trace.WriteLine(" +" & NewFileInfo.FullName)
                    End If

                    ' Cancellation is checked after each file, so files already copied stay in
                    ' place.
                    If Worker.CancellationPending Then
                        e.Cancel = True
                        Trace.WriteLine("Cancelled: " & e.Cancel.ToString())
                        Return
                    End If

                Next
            End If

        Catch ex As Exception
            ' This worker flags failure in _hasFailed, apart from _hasError used by the collection
            ' worker.
            _hasFailed = True
            ErrorLogger.LogError(ex, "Problem Running Background Worker #2 Doing Work!")
            PlayError()
        Finally
            Worker = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' The file that a report command's text names: the text without quotes and outer blanks, or
    ''' Nothing when that is no file name with an extension.
    ''' </summary>
    Private Function GetPathToFile(ByVal text As String) As String
        ' For example, " ""Logo.bmp"" " gives "Logo.bmp", while "Notes" has no extension and gives
        ' Nothing.
        Dim fileName As String = text.Replace("""", "").Trim()
        If Path.HasExtension(fileName) Then Return fileName
        Return Nothing
    End Function

    Private Sub PlayError()
        System.Media.SystemSounds.Hand.Play()
    End Sub

End Class
