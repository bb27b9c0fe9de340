' Copies a part program's supporting files into the export directory. CopyAllPPAssociatedFiles
' starts a BackgroundWorker that runs CollectAssociatedFiles, with OnProgressChanged and
' OnCollectionCompleted attached as handlers. It keeps the UI thread pumping messages until the
' worker ends, then colors the checkbox from _hasError. CopyTheProbeFiles and
' CopyTheAlignmentFiles resolve each listed name against a folder chosen from the PCD search
' options: the part program's folder, the registry Directory value, or PCDDocumentFilesFolder.
' Both read the same registry key built from PCDRegistrySubkey and overwrite any existing copy in
' the export directory.
#Region " Imports "

Imports System.ComponentModel
Imports System.IO
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports Microsoft.Win32

#End Region

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region " Properties "

    ''' <summary>
    ''' Holds the worker only while CopyAllPPAssociatedFiles runs. The Finally block clears it, so
    ''' each call builds a fresh worker with fresh handlers.
    ''' </summary>
    Private BGW_CopyPP_AssociatedFiles As BackgroundWorker

#End Region

#Region " Methods "

    ''' <summary>
    ''' Copy all Part Program associated files to local work Folder.
    ''' </summary>
    Public Sub CopyAllPPAssociatedFiles()

        Try

            ' IsChecked is a nullable Boolean, so an indeterminate checkbox makes this condition
            ' false and the copy is skipped.
            If StackPanelOnline.IsEnabled AndAlso cbx_AssociatedFiles.IsChecked Then
                With cbx_AssociatedFiles
                    .Foreground = Brushes.DarkOrange
                    .BorderBrush = Brushes.DarkOrange
                    .Background = Brushes.DarkOrange
                End With

                ' Points the shared progress animation at the checkbox before starting it. Passing
                ' True makes the storyboard controllable, which the Stop call in Finally needs.
                Storyboard.SetTargetName(_progressAnimation, cbx_AssociatedFiles.Name)
                _busyStoryboard.Begin(cbx_AssociatedFiles, True)

            Else
                ' Return inside Try still runs Finally, so the progress bar reset and storyboard
                ' Stop also happen when nothing is copied.
                Return

            End If

            BGW_CopyPP_AssociatedFiles = New BackgroundWorker()
            BGW_CopyPP_AssociatedFiles.WorkerReportsProgress = True
            BGW_CopyPP_AssociatedFiles.WorkerSupportsCancellation = True

            ' Handlers are attached to a new worker on every call. The worker is discarded
            ' afterwards, so they are never detached.
            AddHandler BGW_CopyPP_AssociatedFiles.ProgressChanged,
                AddressOf OnProgressChanged
            AddHandler BGW_CopyPP_AssociatedFiles.RunWorkerCompleted,
                AddressOf OnCollectionCompleted
            AddHandler BGW_CopyPP_AssociatedFiles.DoWork,
                AddressOf CollectAssociatedFiles

            ' Maximum and Value are prepared from the command count, but the bar stays
            ' indeterminate until Finally resets the flag.
            ExportProgressBar.IsIndeterminate = True
            ExportProgressBar.Maximum = Me._commands.Count
            ExportProgressBar.Value = 0

            Me.lbl_Status.Content = "Copying the Part Program associated files..."

            ' The checkbox is passed as the worker argument, so DoWork receives it through its
            ' event arguments.
            Me.BGW_CopyPP_AssociatedFiles.RunWorkerAsync(Me.cbx_AssociatedFiles)

            ' Blocks this method until the worker finishes while still processing window messages.
            ' IsBusy clears only once completion is dispatched back, so _hasError is read after
            ' the completion handler has run.
            While BGW_CopyPP_AssociatedFiles.IsBusy

                System.Windows.Forms.Application.DoEvents()

            End While

            ' On error the checkbox keeps the orange busy color set above. Only a clean run turns
            ' it green.
            If Not _hasError Then
                With cbx_AssociatedFiles
                    .Foreground = Brushes.Green
                    .BorderBrush = Brushes.Green
                    .Background = Brushes.Green
                End With
            End If

        Catch ex As Exception
            ' Failures are logged and not rethrown, so callers get no signal that the copy failed.
            ErrorLogger.LogError(ex, "Copy All Part Program Associated Files")

        Finally
            ExportProgressBar.IsIndeterminate = False
            BGW_CopyPP_AssociatedFiles = Nothing
            _busyStoryboard.Stop(cbx_AssociatedFiles)

        End Try

    End Sub 'CopyAllPPAssociatedFiles

    ''' <summary>Copy Part Program Probe files into user WP.</summary>
    ''' <remarks></remarks>
    Public Sub CopyTheProbeFiles()

        Try

            'Declare variables
            Trace.WriteLine("Checking the Probe list...")

            Dim strPPPathAndFilename As String = Nothing
            Dim strPPPathOnly As String = Nothing
            ' Replace collapses a doubled backslash when the subkey starts or ends with one. For
            ' example, subkey "A\B\" gives "...\A\B\\Options", which becomes "...\A\B\Options". If
            ' the value is absent, GetValue returns Nothing.
            Dim strRegistryKey As String =
                "HKEY_CURRENT_USER\Software\" & Me._pcdInfo.PCDRegistrySubkey & "\Options"
            strRegistryKey = strRegistryKey.Replace("\\", "\")
            Dim strProbeFilePath As String =
                CStr(My.Computer.Registry.GetValue(strRegistryKey, "Directory", Nothing))

            ' An empty probe list copies nothing and leaves the export directory untouched.
            If Me._probeFiles.Count > 0 Then

                Dim PathToSearchFirst As String = Nothing

                ' The program folder is computed if any of the three current-directory flags is
                ' set, not just the probe flag. With none set, PathToSearchFirst stays Nothing.
                If _pcdInfo.PCDSearchOptions.LoadProbe_SearchesInCurrentDirectory Or
                    _pcdInfo.PCDSearchOptions.RecallAlignment_SearchesInCurrentDirectory Or
                    _pcdInfo.PCDSearchOptions.Subroutine_SearchesInCurrentDirectory Then

                    If _partProgram IsNot Nothing Then

                        Dim fi As New IO.FileInfo(_partProgram.FullName)
                        Dim di As New DirectoryInfo(fi.DirectoryName)
                        strPPPathOnly = di.FullName

                    End If
                End If


                PathToSearchFirst = strPPPathOnly

                For Each probefile As String In Me._probeFiles

                    Dim strTheSearchPath As String = PathToSearchFirst
                    Dim strProbeFile As String = probefile

                    ' The destination keeps the listed name beneath the export directory, so a
                    ' relative subpath in the name is kept.
                    Dim strProbeFileFullname As String = Me._exportDirectory.FullName & "\" & strProbeFile
                    strProbeFileFullname = CollapseDoubledSeparators(strProbeFileFullname)

                    ' Search order for each file: current folder without user (first or not) uses
                    ' the program folder. User only uses the registry Directory. With both, the
                    ' program folder is tried first when flagged, falling back to Directory if the
                    ' file is missing there; otherwise Directory is used. With neither, the
                    ' PCDDocumentFilesFolder is used.
                    If _pcdInfo.PCDSearchOptions.LoadProbe_SearchesInCurrentDirectory And
                        Not (_pcdInfo.PCDSearchOptions.LoadProbe_SearchesInUserDirectory) Then

                        strTheSearchPath = PathToSearchFirst

                    ElseIf _pcdInfo.PCDSearchOptions.LoadProbe_SearchesInUserDirectory And
                        Not (_pcdInfo.PCDSearchOptions.LoadProbe_SearchesInCurrentDirectory) Then

                        strTheSearchPath = strProbeFilePath

                    ElseIf _pcdInfo.PCDSearchOptions.LoadProbe_SearchesInCurrentDirectory And
                        _pcdInfo.PCDSearchOptions.LoadProbe_SearchesInUserDirectory Then

                        ' Example: with both flags and CurrentDirectoryFirst set, "p.prb" is tried
                        ' in the program folder. If it is absent there, the registry Directory is
                        ' used instead, and that path is not checked again before the final Exists
                        ' test.
                        If _pcdInfo.PCDSearchOptions.LoadProbe_SearchesInCurrentDirectoryFirst Then

                            strTheSearchPath = PathToSearchFirst

                            Dim strFirstSearchFile As String = strTheSearchPath & "\" & strProbeFile
                            strFirstSearchFile = CollapseDoubledSeparators(strFirstSearchFile)
                            Dim firstsearchfileinfo As New FileInfo(strFirstSearchFile)

                            If Not firstsearchfileinfo.Exists Then
                                strTheSearchPath = strProbeFilePath
                            End If

                        Else
                            strTheSearchPath = strProbeFilePath
                        End If

                    Else
                        ' Reached when neither the current-directory nor the user-directory probe
                        ' flag is set.
                        strTheSearchPath = _pcdInfo.PCDDocumentFilesFolder

                    End If

                    strPPPathAndFilename = strTheSearchPath & "\" & strProbeFile
                    strPPPathAndFilename = CollapseDoubledSeparators(strPPPathAndFilename)

                    Dim probefileinfo As New FileInfo(strPPPathAndFilename)

                    ' A file missing from the chosen folder is skipped without a trace message,
                    ' and the loop continues with the next name.
                    If probefileinfo.Exists Then

                        ' Passing True overwrites an earlier copy with the same name in the export
                        ' directory.
                        probefileinfo.CopyTo(strProbeFileFullname, True)

                        Trace.WriteLine(
                            "Probe file , """ & probefileinfo.FullName & """ , has been copied to: " & strProbeFileFullname)

                    End If

                Next

            End If

        Catch ex As Exception

            ' An exception ends the loop, so the remaining probe files are not copied, and the
            ' error is only logged.
            ErrorLogger.LogError(ex, "Copy the probe files")

        End Try

    End Sub

    ''' <summary>Copy alignment files into the user working directory.</summary>
    ''' <remarks></remarks>
    Public Sub CopyTheAlignmentFiles()

        Try

            Trace.WriteLine("Copying the Alignments...")

            Dim strPPPathAndFilename As String = Nothing
            Dim strPPPathOnly As String = Nothing
            Dim strRegistryKey As String =
                "HKEY_CURRENT_USER\Software\" & Me._pcdInfo.PCDRegistrySubkey & "\Options"
            strRegistryKey = strRegistryKey.Replace("\\", "\")
            Dim strAlignmentFilePath As String =
                CStr(My.Computer.Registry.GetValue(strRegistryKey, "Directory", Nothing))

            ' An empty alignment list copies nothing.
            If Me._alignmentFiles.Count > 0 Then

                Dim PathToSearchFirst As String = Nothing

                ' Unlike the probe copy, only the RecallAlignment current-directory flag fills the
                ' program folder here. Otherwise PathToSearchFirst stays Nothing.
                If _pcdInfo.PCDSearchOptions.RecallAlignment_SearchesInCurrentDirectory AndAlso _partProgram IsNot Nothing Then
                    Dim fi As New IO.FileInfo(_partProgram.FullName)
                    If fi IsNot Nothing Then
                        strPPPathOnly = fi.DirectoryName
                    End If
                End If

                PathToSearchFirst = strPPPathOnly

                For Each align As String In Me._alignmentFiles

                    Dim strTheSearchPath As String = PathToSearchFirst
                    Dim strAlignmentFile As String = align

                    Dim strAlignmentFileFullname As String = Me._exportDirectory.FullName & "\" & strAlignmentFile
                    strAlignmentFileFullname = CollapseDoubledSeparators(strAlignmentFileFullname)

                    ' This uses the same four-way folder choice as the probe copy, but driven by
                    ' the RecallAlignment flags.
                    If _pcdInfo.PCDSearchOptions.RecallAlignment_SearchesInCurrentDirectory And
                        Not (_pcdInfo.PCDSearchOptions.RecallAlignment_SearchesInUserDirectory) Then

                        strTheSearchPath = PathToSearchFirst

                    ElseIf _pcdInfo.PCDSearchOptions.RecallAlignment_SearchesInUserDirectory And
                        Not (_pcdInfo.PCDSearchOptions.RecallAlignment_SearchesInCurrentDirectory) Then

                        strTheSearchPath = strAlignmentFilePath

                    ElseIf _pcdInfo.PCDSearchOptions.RecallAlignment_SearchesInCurrentDirectory And
                        _pcdInfo.PCDSearchOptions.RecallAlignment_SearchesInUserDirectory Then

                        ' When both flags are set, the program folder is preferred only if
                        ' CurrentDirectoryFirst is set. Otherwise the registry Directory is used
                        ' without checking the program folder.
                        If _pcdInfo.PCDSearchOptions.RecallAlignment_SearchesInCurrentDirectoryFirst Then

                            strTheSearchPath = PathToSearchFirst

                            Dim strFirstSearchFile As String = strTheSearchPath & "\" & strAlignmentFile
                            strFirstSearchFile = CollapseDoubledSeparators(strFirstSearchFile)
                            Dim firstsearchfileinfo As New FileInfo(strFirstSearchFile)

                            If Not firstsearchfileinfo.Exists Then
                                strTheSearchPath = strAlignmentFilePath
                            End If

                        Else
                            strTheSearchPath = strAlignmentFilePath
                        End If

                    Else
                        ' With neither alignment flag set, files are looked up in
                        ' PCDDocumentFilesFolder.
                        strTheSearchPath = _pcdInfo.PCDDocumentFilesFolder

                    End If

                    strPPPathAndFilename = strTheSearchPath & "\" & strAlignmentFile
                    strPPPathAndFilename = CollapseDoubledSeparators(strPPPathAndFilename)

                    Dim alignmentfileinfo As New FileInfo(strPPPathAndFilename)

                    ' Alignments not found in the chosen folder are silently skipped.
                    If alignmentfileinfo.Exists Then

                        alignmentfileinfo.CopyTo(strAlignmentFileFullname, True)

                        Trace.WriteLine(
                            "Alignment file , """ & alignmentfileinfo.FullName & """ , has been copied to: " &
                            strAlignmentFileFullname)

                    End If

                Next

            End If

        Catch ex As Exception

            ' As with probes, one failure stops the remaining alignment copies and is only logged.
            ErrorLogger.LogError(ex, "Copy the alignment files")

        End Try

    End Sub

#End Region

End Class
