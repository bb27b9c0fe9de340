' Copies the files and folders selected by checkboxes into subfolders of _exportDirectory, one
' public or private step method per checkbox, with _pcdInfo supplying the source locations. Each
' step turns its checkbox orange, points the shared _progressAnimation at it, starts
' _busyStoryboard and an indeterminate ExportProgressBar, copies, and turns the checkbox green
' only when it succeeded; its Finally block always stops the storyboard and resets the bar.
' Exceptions are logged through ErrorLogger and swallowed, so a failed step leaves its checkbox
' orange and the caller continues. The reporting folder and the active part program are copied in
' a BackgroundWorker's DoWork. The GUI thread polls IsBusy while pumping messages one second at a
' time through WaitFor1SecondToFreeTheGuiThread and the _tmr tick, then reads the flag that the
' completion handler set.
Imports System.IO
Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Media.Animation
Imports System.Windows.Controls.Primitives
Imports System.Windows.Threading

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Copies every *.dat file from the top level of _pcdInfo.PCDSetupFilesFolder into
    ''' _exportDirectory\CalAndSetupFiles. If the checkbox is not checked, nothing is copied, but
    ''' the Finally block still runs.
    ''' </summary>
    Public Sub CopyTheCalibrationAndSetupFiles()

        Try

            Trace.WriteLine("Start...")

            If cbx_CollectTheDatFiles.IsChecked Then

                With cbx_CollectTheDatFiles
                    .Foreground = Media.Brushes.Orange
                    .BorderBrush = Media.Brushes.Orange
                    .Background = Media.Brushes.Orange
                End With

                ' The target name must be set before Begin so that the shared animation acts on
                ' this checkbox. Passing True makes the storyboard controllable, which the Stop
                ' call in Finally relies on.
                Storyboard.SetTargetName(_progressAnimation, cbx_CollectTheDatFiles.Name)
                _busyStoryboard.Begin(cbx_CollectTheDatFiles, True)
                ExportProgressBar.IsIndeterminate = True
                ' BeginAnimation replaces any animation still running on the bar's Value property,
                ' for example one left by an earlier step.
                ExportProgressBar.BeginAnimation(RangeBase.ValueProperty, New DoubleAnimation())

                ' CreateSubdirectory returns the existing folder if it is already there, so files
                ' from an earlier export stay in it.
                Dim TempFolder As DirectoryInfo = _exportDirectory.CreateSubdirectory("CalAndSetupFiles")

                If TempFolder.Exists Then

                    ' Only leftover .zip files are removed. Older .dat files with the same names
                    ' are overwritten below because CopyTo is called with overwrite True.
                    For Each TempFile As FileInfo In TempFolder.GetFiles("*.zip")
                        TempFile.Delete()
                    Next

                    Dim PCDSetupFilesFolder As New FileInfo(_pcdInfo.PCDSetupFilesFolder)

                    If PCDSetupFilesFolder IsNot Nothing Then

                        Dim dirinfo As DirectoryInfo = New DirectoryInfo(_pcdInfo.PCDSetupFilesFolder)

                        If dirinfo IsNot Nothing Then
                            ' GetFiles does not descend into subfolders. A missing source folder
                            ' throws here, which is logged in Catch and leaves the checkbox
                            ' orange.
                            For Each file As FileInfo In dirinfo.GetFiles("*.dat")

                                ' For example, with TempFolder "E:\Out\CalAndSetupFiles" and file
                                ' "a.dat", the target is "E:\Out\CalAndSetupFiles\a.dat".
                                Dim TempFilePath As String = String.Concat(TempFolder.FullName, "\", file.Name)
                                file.CopyTo(TempFilePath, True)
                                Trace.WriteLine(String.Concat("The 'Calibration and Setup' file '", file.FullName, "' has been successfully collected to the temporary folder '", TempFilePath, "'."))
                            Next
                        End If
                    End If
                End If

                With cbx_CollectTheDatFiles
                    .Foreground = Media.Brushes.Green
                    .BorderBrush = Media.Brushes.Green
                    .Background = Media.Brushes.Green
                End With
            End If

        Catch ex As Exception

            ' An exception aborts the loop part way through. Files already copied stay in the
            ' folder, and the green colouring below is skipped.
            Dim ErrorMessage As String = "Not all 'Calibration and Setup' files could be be found and collected."
            ErrorLogger.LogError(ex, ErrorMessage)

        Finally

            ExportProgressBar.IsIndeterminate = False
            _busyStoryboard.Stop(cbx_CollectTheDatFiles)
        End Try
    End Sub

    ''' <summary>
    ''' Copies all top-level files of _pcdInfo.PCDUserFilesFolder into a subfolder of
    ''' _exportDirectory named after the Windows login name from Environment.UserName. Otherwise it
    ''' follows the same colour, animation and error pattern as the calibration step.
    ''' </summary>
    Public Sub CopyTheUserFiles()

        Try

            Trace.WriteLine("Start...")

            If cbx_CollectTheUserFiles.IsChecked Then

                With cbx_CollectTheUserFiles
                    .Foreground = Media.Brushes.Orange
                    .BorderBrush = Media.Brushes.Orange
                    .Background = Media.Brushes.Orange
                End With

                Storyboard.SetTargetName(_progressAnimation, cbx_CollectTheUserFiles.Name)
                _busyStoryboard.Begin(cbx_CollectTheUserFiles, True)
                ExportProgressBar.IsIndeterminate = True
                ExportProgressBar.BeginAnimation(RangeBase.ValueProperty, New DoubleAnimation())

                Dim TempFolder As DirectoryInfo = _exportDirectory.CreateSubdirectory(Environment.UserName)

                If TempFolder.Exists Then

                    ' Stale .zip files are deleted first, and same-named files are overwritten by
                    ' the copy below.
                    For Each TempFile As FileInfo In TempFolder.GetFiles("*.zip")

                        TempFile.Delete()
                    Next

                    Dim PCDUserFiles As New DirectoryInfo(_pcdInfo.PCDUserFilesFolder)

                    If PCDUserFiles IsNot Nothing Then

                        ' The "*.*" pattern takes every file in the top folder but none from its
                        ' subfolders.
                        Dim PCDUserFilesList() As FileInfo = PCDUserFiles.GetFiles("*.*")
                        For Each PCDUserFile As FileInfo In PCDUserFilesList

                            Dim TempFilePath As String = String.Concat(TempFolder.FullName, "\", PCDUserFile.Name)
                            PCDUserFile.CopyTo(TempFilePath, True)
                            Trace.WriteLine(String.Concat("The 'User file' '", PCDUserFile.FullName, "' has been successfully collected to the temporary folder '", TempFilePath, "'."))
                        Next
                    End If
                End If

                With cbx_CollectTheUserFiles
                    .Foreground = Media.Brushes.Green
                    .BorderBrush = Media.Brushes.Green
                    .Background = Media.Brushes.Green
                End With
            End If
        Catch ex As Exception

            Dim ErrorMessage As String = "Not all 'User' files could be found and collected."
            ErrorLogger.LogError(ex, ErrorMessage)

        Finally

            ExportProgressBar.IsIndeterminate = False
            _busyStoryboard.Stop(cbx_CollectTheUserFiles)
        End Try

    End Sub

    ''' <summary>
    ''' Runs only when the checkbox is checked and _commonDocumentsDefault is True as well. In that
    ''' case the whole _pcdInfo.PCDDocumentFilesFolder tree is copied into
    ''' _exportDirectory\DocumentFiles.
    ''' </summary>
    Public Sub CopyTheCommonDocumentsFolder()

        Try

            If cbx_CommonDocumentsFolder.IsChecked AndAlso _commonDocumentsDefault Then

                Trace.WriteLine("Start...")

                With cbx_CommonDocumentsFolder
                    .Foreground = Media.Brushes.Orange
                    .BorderBrush = Media.Brushes.Orange
                    .Background = Media.Brushes.Orange
                End With

                Storyboard.SetTargetName(_progressAnimation, cbx_CommonDocumentsFolder.Name)
                _busyStoryboard.Begin(cbx_CommonDocumentsFolder, True)
                ExportProgressBar.IsIndeterminate = True
                ExportProgressBar.BeginAnimation(RangeBase.ValueProperty, New DoubleAnimation())

                Dim TempFolder As DirectoryInfo = _exportDirectory.CreateSubdirectory("DocumentFiles")

                If TempFolder.Exists Then

                    ' CopyDirectory copies recursively and, with overwrite True, merges into an
                    ' existing DocumentFiles folder, replacing files that have the same relative
                    ' path.
                    My.Computer.FileSystem.CopyDirectory(_pcdInfo.PCDDocumentFilesFolder, TempFolder.FullName, True)
                    Trace.WriteLine(String.Concat("The 'Common Documents' folder '", _pcdInfo.PCDDocumentFilesFolder, "' has been successfully copied to the folder '", TempFolder.FullName, "'."))
                End If

                With cbx_CommonDocumentsFolder
                    .Foreground = Media.Brushes.Green
                    .BorderBrush = Media.Brushes.Green
                    .Background = Media.Brushes.Green
                End With
            End If

        Catch ex As Exception

            Dim ErrorMessage As String = "The 'Common Documents' folder could not be be copied."
            ErrorLogger.LogError(ex, ErrorMessage)

        Finally

            ExportProgressBar.IsIndeterminate = False
            _busyStoryboard.Stop(cbx_CommonDocumentsFolder)
        End Try

    End Sub

    ''' <summary>
    ''' Gathers the InstallLocation value of every version subkey under the product's registry key.
    ''' From each value it derives a file path below the setup folder and copies each file that
    ''' exists directly into _exportDirectory.
    ''' </summary>
    Public Sub CopyTheDebugFile()

        Try

            Dim IsDebugFileToCopy As Boolean

            If cbx_DebugFile.IsChecked Then

                Dim DebugFilesList As New List(Of String)

                With cbx_DebugFile
                    .Foreground = Media.Brushes.Orange
                    .BorderBrush = Media.Brushes.Orange
                    .Background = Media.Brushes.Orange
                End With

                Storyboard.SetTargetName(_progressAnimation, cbx_DebugFile.Name)
                _busyStoryboard.Begin(cbx_DebugFile, True)
                ExportProgressBar.IsIndeterminate = True
                ExportProgressBar.BeginAnimation(RangeBase.ValueProperty, New DoubleAnimation())

                'Ermitteln, ob PC-DMIS als 64 Bit installiert ist
                Dim PCDRegKey As String = String.Empty

                If _pcdInfo.PCDRunsOn64BitOS = True Then
                    ' On 64-bit Windows, the registrations of 32-bit applications are kept under
                    ' the Wow6432Node branch of HKLM\SOFTWARE.
                    PCDRegKey = "SOFTWARE\Wow6432Node\Hexagon\"
                Else
                    PCDRegKey = "SOFTWARE\Hexagon\"
                End If

                PCDRegKey &= _pcdInfo.PCDRegistrySubkey

                ' The key is opened read-only. If it is absent, OpenSubKey returns Nothing,
                ' DebugFilesList stays empty and nothing is copied.
                Dim pcdr As RegistryKey = Registry.LocalMachine.OpenSubKey(PCDRegKey, False)

                If pcdr IsNot Nothing Then

                    For Each i In pcdr.GetSubKeyNames
                        Dim Version As RegistryKey = pcdr.OpenSubKey(i)

                        If Version IsNot Nothing Then

                            ' A version subkey without an InstallLocation value adds nothing.
                            ' Every subkey that has one adds an entry, so the list can hold one
                            ' path per installed version.
                            For Each j In Version.GetValueNames

                                If j = "InstallLocation" Then
                                    DebugFilesList.Add(CStr(Version.GetValue(j)))
                                End If
                            Next
                            Version.Close()
                        End If
                    Next
                    pcdr.Close()
                End If

                Dim PCDSetupFilesFolder As New DirectoryInfo(_pcdInfo.PCDSetupFilesFolder)

                If PCDSetupFilesFolder IsNot Nothing Then

                    For Each PCDSubFolder As String In DebugFilesList

                        ' The InstallLocation string is appended to the setup folder path. Replace
                        ' then changes every case-sensitive "\PC" into "\package\Debug\"; for
                        ' example, "D:\Setup\PCx" becomes "D:\Setup\package\Debug\x".
                        Dim DebugFile As String = String.Concat(PCDSetupFilesFolder.FullName, "\", PCDSubFolder)
                        DebugFile = Replace(DebugFile, "\PC", "\package\Debug\")

                        Dim f As New FileInfo(DebugFile)

                        If f IsNot Nothing Then

                            ' Candidates that do not exist are skipped without an error.
                            If f.Exists Then

                                Dim TargetFolderTemp As String = String.Concat(_exportDirectory.FullName, "\TempDebugFiles")
                                ' Adding "\TempDebugFiles" and replacing it with "\" leaves
                                ' _exportDirectory plus "\" plus the InstallLocation string; for
                                ' example, "E:\Out" and "abc" give "E:\Out\abc".
                                Dim TargetFile As String = Replace(TargetFolderTemp, "\TempDebugFiles", "\") & PCDSubFolder

                                f.CopyTo(TargetFile, True)

                                ' The flag records that at least one file was copied.
                                IsDebugFileToCopy = True
                            End If
                        End If
                    Next
                End If

                ' If no candidate existed, the checkbox stays orange even though no error is
                ' logged.
                If IsDebugFileToCopy = True Then

                    With cbx_DebugFile
                        .Foreground = Media.Brushes.Green
                        .BorderBrush = Media.Brushes.Green
                        .Background = Media.Brushes.Green
                    End With

                End If
            End If

        Catch ex As Exception

            Dim ErrorMessage As String = "Not all debug files could be be found and collected."
            ErrorLogger.LogError(ex, ErrorMessage)

        Finally

            ExportProgressBar.IsIndeterminate = False
            _busyStoryboard.Stop(cbx_DebugFile)
        End Try

    End Sub

    ''' <summary>
    ''' Copies the Reporting folder under _pcdInfo.PCDInstallFolder in a new BackgroundWorker and
    ''' keeps the GUI responsive while waiting. The outcome is read from _reportingFolderFailed,
    ''' which the completion handler sets.
    ''' </summary>
    Private Sub _CopyTheReportingFolder()

        Try

            If Me.cbx_ReportingFolder.IsChecked Then

                With cbx_ReportingFolder
                    .Foreground = Media.Brushes.Orange
                    .BorderBrush = Media.Brushes.Orange
                    .Background = Media.Brushes.Orange
                End With

                Storyboard.SetTargetName(_progressAnimation, cbx_ReportingFolder.Name)
                _busyStoryboard.Begin(cbx_ReportingFolder, True)

                ' A new worker is created on each call, and its handlers are attached to that
                ' instance only. The Finally block then drops the reference.
                _reportingWorker = New BackgroundWorker
                _reportingWorker.WorkerReportsProgress = True
                _reportingWorker.WorkerSupportsCancellation = True

                ' Here progress goes straight to AnimateProgress, while the part-program step goes
                ' through its own ProgressChanged wrapper.
                AddHandler _reportingWorker.ProgressChanged, AddressOf AnimateProgress
                AddHandler _reportingWorker.RunWorkerCompleted, AddressOf _ReportingBackgroundWorker_RunWorkerCompleted
                AddHandler _reportingWorker.DoWork, AddressOf _ReportingBackgroundWorker_DoWork

                Me.lbl_Status.Content = "Waiting..."

                ' DoWork does not read e.Argument, so the checkbox passed here serves only as the
                ' worker's argument.
                _reportingWorker.RunWorkerAsync(cbx_ReportingFolder)

                ' The worker's progress and completion callbacks are posted to this thread, so
                ' they run only while the nested frame pumps messages. The completion callback
                ' clears IsBusy and runs the handler in the same dispatch, so the flag is set
                ' before this loop ends. Because of the one-second wait, the step always takes at
                ' least about one second.
                While _reportingWorker.IsBusy
                    WaitFor1SecondToFreeTheGuiThread()
                End While

                ' The green colour depends on _reportingFolderFailed being False once the worker has
                ' finished.
                If Not _reportingFolderFailed Then

                    With cbx_ReportingFolder
                        .Foreground = Media.Brushes.Green
                        .BorderBrush = Media.Brushes.Green
                        .Background = Media.Brushes.Green
                    End With

                End If

                ' Exit Sub still runs the Finally block, which stops the storyboard and resets the
                ' bar.
                Exit Sub
            End If

        Catch ex As Exception

            Dim ErrorMessage As String = "The reporting folder could not be be copied."
            ErrorLogger.LogError(ex, ErrorMessage)

        Finally

            _reportingWorker = Nothing
            ExportProgressBar.IsIndeterminate = False
            _busyStoryboard.Stop(cbx_ReportingFolder)
        End Try

    End Sub

    ''' <summary>
    ''' Copies the single part-program file into _exportDirectory, but only when the online panel is
    ''' enabled and its checkbox is checked. The copy runs in a worker and uses the same wait loop
    ''' as the reporting step.
    ''' </summary>
    Public Sub CopyTheCurrentPartProgramm()

        Try

            If Me.StackPanelOnline.IsEnabled = True AndAlso cbx_ActivePP.IsChecked = True Then

                With cbx_ActivePP
                    .Foreground = Media.Brushes.Orange
                    .BorderBrush = Media.Brushes.Orange
                    .Background = Media.Brushes.Orange
                End With

                Storyboard.SetTargetName(_progressAnimation, cbx_ActivePP.Name)
                _busyStoryboard.Begin(cbx_ActivePP, True)

                _activePpWorker = New BackgroundWorker
                _activePpWorker.WorkerReportsProgress = True
                _activePpWorker.WorkerSupportsCancellation = True

                AddHandler _activePpWorker.ProgressChanged, AddressOf _ActivePartProgrammBackgroundWorker_ProgressChanged
                AddHandler _activePpWorker.RunWorkerCompleted, AddressOf _ActivePartProgrammBackgroundWorker_RunWorkerCompleted
                AddHandler _activePpWorker.DoWork, AddressOf _ActivePartProgrammBackgroundWorker_DoWork

                Me.lbl_Status.Content = "Waiting..."

                ' Green is decided by _activePpSucceeded, which the completion handler assigns on
                ' every run, so a result from an earlier run cannot carry over.
                _activePpWorker.RunWorkerAsync(cbx_ActivePP)

                While _activePpWorker.IsBusy
                    WaitFor1SecondToFreeTheGuiThread()
                End While

                ' The green colour depends on _activePpSucceeded being True once the worker has
                ' finished.
                If _activePpSucceeded Then

                    With cbx_ActivePP
                        .Foreground = Media.Brushes.Green
                        .BorderBrush = Media.Brushes.Green
                        .Background = Media.Brushes.Green
                    End With
                End If

            End If

        Catch ex As Exception

            Dim ErrorMessage As String = "The current part program could not be be copied."
            ErrorLogger.LogError(ex, ErrorMessage)

        Finally

            ExportProgressBar.IsIndeterminate = False
            Me._activePpWorker = Nothing
            _busyStoryboard.Stop(cbx_ActivePP)
        End Try

    End Sub

    ''' <summary>
    ''' Pumps the GUI thread's messages for one second, so that the progress and completion
    ''' handlers of the worker a step waits for can run.
    ''' </summary>
    Private Sub WaitFor1SecondToFreeTheGuiThread()
        ' The frame is stored in the timer's Tag so the Tick handler can end it. PushFrame runs a
        ' nested message loop that returns only after the frame's Continue is set to False, about
        ' one second later.
        Dim frame As New DispatcherFrame()
        _tmr.Tag = frame
        _tmr.Interval = TimeSpan.FromSeconds(1)
        _tmr.Start()
        Dispatcher.PushFrame(frame)
    End Sub

    Private Sub OnTimerTick(ByVal sender As Object, ByVal e As EventArgs) Handles _tmr.Tick
        ' Stopping first makes the timer fire once per wait; the next wait starts it again. The
        ' cast relies on the Tag having been set by the wait method.
        _tmr.Stop()
        CType(_tmr.Tag, DispatcherFrame).Continue = False
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread. An exception thrown here is not raised on this thread; it
    ''' arrives as e.Error in the completion handler, where WorkerFailed reports it.
    ''' </summary>
    Private Sub _ReportingBackgroundWorker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Dim worker As BackgroundWorker = TryCast(sender, BackgroundWorker)
        Dim reportingFolder As String = Path.Combine(_pcdInfo.PCDInstallFolder, "Reporting")
        Dim targetFolder As String = Path.Combine(_exportDirectory.FullName, "Reporting")
        ' ReportProgress(0) raises ProgressChanged on the GUI thread so that the progress
        ' animation starts before the long copy.
        worker.ReportProgress(0)
        ' The copy is recursive and overwrites files in an existing Reporting folder under the
        ' export directory.
        My.Computer.FileSystem.CopyDirectory(reportingFolder, targetFolder, True)
        Trace.WriteLine(String.Concat("The reporting folder '", reportingFolder, "' has been successfully copied to the folder '", targetFolder, "'."))
        ' Cancellation is checked only after the copy has finished. A pending cancel request does
        ' not stop the copy; it only marks the result as Cancelled, which WorkerFailed counts as a
        ' failure.
        e.Cancel = worker.CancellationPending
    End Sub

    Private Sub _ReportingBackgroundWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        ' The flag is only ever set to True here and is not cleared in this method.
        If WorkerFailed(e) Then _reportingFolderFailed = True
    End Sub

    Private Sub _ActivePartProgrammBackgroundWorker_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Dim worker As BackgroundWorker = TryCast(sender, BackgroundWorker)
        ' The target keeps the source file name, placed directly in the export root; for example,
        ' "C:\P\part.prg" goes to "E:\Out\part.prg", overwriting an existing copy.
        Dim programFile As New FileInfo(_partProgram.FullName)
        Dim targetFile As String = Path.Combine(_exportDirectory.FullName, programFile.Name)
        worker.ReportProgress(0)
        programFile.CopyTo(targetFile, True)
        Trace.WriteLine(String.Concat("The active part program '", programFile.FullName, "' has been successfully copied to '", targetFile, "'."))
        ' As with the reporting worker, a cancel request cannot interrupt the single CopyTo call
        ' and only marks the result as Cancelled.
        e.Cancel = worker.CancellationPending
    End Sub

    Private Sub _ActivePartProgrammBackgroundWorker_ProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        AnimateProgress(sender, e)
    End Sub

    Private Sub _ActivePartProgrammBackgroundWorker_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        _activePpSucceeded = Not WorkerFailed(e)
    End Sub

    ''' <summary>
    ''' Shows the error of a step's worker, or that it was cancelled. True when its work did not
    ''' finish.
    ''' </summary>
    Private Function WorkerFailed(ByVal e As RunWorkerCompletedEventArgs) As Boolean
        ' Clears the "Waiting..." text set before the worker started. An error takes precedence
        ' over cancellation in the message shown, but either one makes the function return True.
        lbl_Status.Content = String.Empty
        If e.Error IsNot Nothing Then
            ErrorLogger.LogError(e.Error, "A step's worker failed.")
            MessageBox.Show(e.Error.Message)
        ElseIf e.Cancelled Then
            MessageBox.Show("Operation Canceled", "Canceled", MessageBoxButton.OK, MessageBoxImage.Information)
        End If
        Return e.Error IsNot Nothing OrElse e.Cancelled
    End Function

End Class
