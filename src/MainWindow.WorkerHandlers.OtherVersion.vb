' Runs an external batch script on a background worker to produce an archive file, and updates the
' window's progress bar, status label and animations from the worker's events. The work handler
' deletes any earlier archive, starts the script with the archive path and the info directory, and
' blocks until the script exits. Failures in the work handler are caught and recorded in a shared
' error flag rather than rethrown, and the completion handler reads that flag to decide whether to
' show the success message. Of the two progress handlers, one sets the bar's value and a
' file-count line, while the other animates a check box taken from the report's user state and
' switches the bar to indeterminate.
Imports System.IO
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation

Partial Public Class MainWindow
    Inherits System.Windows.Window

    Private LocalPCDInfoDirectory As DirectoryInfo

    ''' <summary>
    ''' DoWork sets this when it catches an exception and RunWorkerCompleted sets it on cancel. When
    ''' it is True, RunWorkerCompleted does not show the success message.
    ''' </summary>
    Private boolError As Boolean
    Private strArchiveFullFileName As String
    Private intCollectedFilesCount As Integer
    Private intCollectedFilesOverlall As Integer
    ''' <summary>
    ''' The progress handler reads this as a Double when a report carries percentage 1, so it must
    ''' hold a value that CDbl can convert.
    ''' </summary>
    Private objGlobalBuffer As Object

#Region " BackgroundWorker_PCDInfo"


    Private bwpd_Storyboard As System.Windows.Media.Animation.Storyboard
    Private bwpd_Daa As System.Windows.Media.Animation.DoubleAnimation

    ''' <summary>
    ''' Run BackgroundWorker
    ''' </summary>
    Private Sub bw_PCDInfo_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        Try
            Dim LocalPCDInfoBackgroundWorker As System.ComponentModel.BackgroundWorker
            LocalPCDInfoBackgroundWorker = TryCast(sender, System.ComponentModel.BackgroundWorker)
            ' Reports 100 at once, so the bar shows full before the script starts. If sender is
            ' not a BackgroundWorker, TryCast gives Nothing and this line throws; the Catch then
            ' turns that into boolError.
            LocalPCDInfoBackgroundWorker.ReportProgress(100)


            ' Any archive left from an earlier run is deleted first, but only when isFileReady
            ' accepts it; a file it rejects stays in place.
            Dim fiArchiveFile As New FileInfo(strArchiveFullFileName)
            If Not fiArchiveFile Is Nothing Then
                If isFileReady(fiArchiveFile) Then fiArchiveFile.Delete()
            End If

            ' The batch file is expected in the application's own folder, at the path from
            ' GetApplicationPath joined with the batch file's name.
            Dim dtpd_StartingPoint As String = CStr(My.Application.GetApplicationPath())
            dtpd_StartingPoint &= "\PC-DMIS PRT.bat"


            ' Both paths are quoted so spaces survive. The script gets the archive path first and
            ' the info directory second; the script's own path, which holds a space, is handed
            ' over apart from them.
            Dim strScriptParameters As String = """" & strArchiveFullFileName & """" _
                                              & " " & """" & LocalPCDInfoDirectory.ToString & """"
            Dim fiStartingPoitn As New System.IO.FileInfo(dtpd_StartingPoint)
            If Not fiStartingPoitn Is Nothing Then
                ' Stop before any logging or start of the script if the batch file check fails.
                If Not isFileReady(fiStartingPoitn) Then
                    Throw New System.Exception("File Does Not Exist. " & dtpd_StartingPoint)
                End If
            End If

            LogMessage(CMD_Prefix & dtpd_StartingPoint & " " & strScriptParameters)

            ' WaitForExit has no timeout, so the worker thread blocks until the batch script
            ' exits. By then the logged process ID is no longer a live one.
            Dim scriptProcess As Process = Process.Start(dtpd_StartingPoint, strScriptParameters)
            scriptProcess.WaitForExit()
            Dim intProcessID As Integer = scriptProcess.Id
            LogMessage("Process.Start.ProcessID = " & intProcessID.ToString)
            LogMessage("")

            ' Cancellation is checked only after the script has exited, so a cancel request cannot
            ' stop a running script; it only marks the result as cancelled.
            If LocalPCDInfoBackgroundWorker.CancellationPending Then
                e.Cancel = True
            End If

        Catch ex As Exception
            ' The exception is swallowed here, so RunWorkerCompleted sees e.Error as Nothing and
            ' relies on this flag instead.
            boolError = True
            ErrorLogging(ex, "LocalPCDInfoBackgroundWorker.DoWork")
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Handle Progress
    ''' </summary>
    Private Sub bw_PCDInfo_ProgressChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        Try
            If e.ProgressPercentage = 1 Then
                Dim PGB_Target As System.Windows.Controls.ProgressBar = PGB
                PGB_Target.Value = CDbl(objGlobalBuffer)
            End If

            ' The status text is rebuilt on every report from the two shared counters; for
            ' example, 12 and 3 give "Found 12 Collected and 3 PreRequisites Data Files."
            lbl_Status.Content = "Found " & intCollectedFilesOverlall & " Collected and " & intCollectedFilesCount & " PreRequisites Data Files."
            PGB.Value = e.ProgressPercentage
        Catch ex As Exception
            ErrorLogging(ex, "LocalPCDInfoBackgroundWorker.ProgressChanged")
        End Try
    End Sub

    Private Sub bw_PCDInfo_RunWorkerCompleted(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        Try
            ' The order of checks matters: an unhandled exception comes first, then cancellation,
            ' which is folded into the error flag. The success box shows only when neither
            ' happened and DoWork recorded no error.
            If Not e.Error Is Nothing Then
                MessageBox.Show(e.Error.Message)
            ElseIf e.Cancelled Then
                boolError = True
            ElseIf Not boolError Then
                MessageBox.Show("File Generation Completed." & vbCrLf & "Check your 'My Documents' Folder", "File Generation Completed", MessageBoxButton.OK, MessageBoxImage.Information)
            End If
        Catch ex As Exception
            ErrorLogging(ex, "LocalPCDInfoBackgroundWorker.RunWorkerCompleted")
        Finally
            ' These lines run in every case, so the bar leaves indeterminate mode and the status
            ' line is cleared even if showing a message fails.
            PGB.IsIndeterminate = False
            lbl_Status.Content = String.Empty
        End Try
    End Sub

    Private Sub bw_PCDInfo_ProgressChanged2(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
        Try
            ' The user state must be a DoWorkEventArgs whose Argument is a CheckBox for the
            ' animation to run. Any other state skips the animation, but the bar still switches to
            ' indeterminate.
            Dim user_state As System.ComponentModel.DoWorkEventArgs = TryCast(e.UserState, DoWorkEventArgs)
            If Not user_state Is Nothing Then
                Dim checkbox As System.Windows.Controls.CheckBox = TryCast(user_state.Argument, System.Windows.Controls.CheckBox)

                If Not IsNothing(checkbox) Then
                    ControlAnimator.AnimateControl(bwpd_Storyboard, checkbox, True)
                End If
            End If

            ' The bar is put into indeterminate mode on every report of this kind, and
            ' RunWorkerCompleted switches it back.
            PGB.IsIndeterminate = True
            ControlAnimator.PrepareAnimation(Me.PGB, ProgressBar.ValueProperty, New DoubleAnimation())
        Catch ex As Exception
            ErrorLogging(ex, "LocalPCDInfoBackgroundWorker.ProgressChanged")
        End Try
    End Sub


#End Region

End Class
