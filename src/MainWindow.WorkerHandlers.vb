#Region "Imports statements"
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports PC_DMIS_PRT.IO
Imports PC_DMIS_PRT.Access
#End Region

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Get Data Woker"
    Private Sub OnReportingFilesCompleted(ByVal o As Object, ByVal p As RunWorkerCompletedEventArgs)
        Try
            If p.Error IsNot Nothing Then
                MessageBox.Show(p.Error.Message)
                Return
            End If
            ' Error is checked before Cancelled, so a failed run shows the exception and never
            ' the cancel message.
            If p.Cancelled Then
                MessageBox.Show(
                    "The function CleanPCDFROLDER has been canceled" & vbCrLf & vbCrLf,
                    "End User",
                    MessageBoxButton.OK,
                    MessageBoxImage.Information
                )
                _hasFailed = True
                Return
            End If
            lbl_Status.Content = ""
            Return
        Catch ex As Exception
            ErrorLogger.LogError(ex, "")
            Return
        Finally
            ' Finally also runs after the early Returns above, so the host window is shown
            ' again after an error, a cancellation or success alike.
            If _pcdApplication IsNot Nothing Then
                _pcdApplication.Visible = True
            End If
            lbl_Status.Content = ""
        End Try
    End Sub

    Private Sub OnWorkerProgressChanged(ByVal o As Object, ByVal p As ProgressChangedEventArgs)
        Try
            ' Progress value 1 sets Maximum before Value is assigned below. RangeBase keeps
            ' Value within Minimum and Maximum, so setting Value first would clip it to the
            ' old Maximum.
            If p.ProgressPercentage = 1 Then
                With ExportProgressBar
                    .Maximum = CDbl(_pageControlCount)
                End With
            End If

            lbl_Status.Content = "" & CStr(_currentPage) & "" & CStr(_pageCount) & ""

            With ExportProgressBar
                .Value = p.ProgressPercentage
            End With
        Catch ex As Exception
            ErrorLogger.LogError(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' This runs on the worker thread and must not touch WPF controls. Every exception is
    ''' caught and logged here, so the completed handler never sees p.Error from this method. A
    ''' failure only shows up through _archiveFailed.
    ''' </summary>
    Private Sub RunArchiver(ByVal o As Object, ByVal p As DoWorkEventArgs)
        ' store the object into a variable
        Dim bgwAsync As BackgroundWorker = Nothing
        Try
            bgwAsync = TryCast(o, BackgroundWorker)
            bgwAsync.ReportProgress(100)

            ' Any existing archive is deleted before the tool runs, so a file at _archivePath
            ' afterwards was written by this run.
            Dim archiveFile As New FileInfo(_archivePath)
            If archiveFile IsNot Nothing AndAlso archiveFile.Exists Then
                archiveFile.Delete()
            End If

            Dim archiverPath As String = Environment.ExpandEnvironmentVariables(DirectCast(Application.Current, Application).GetAssemblyInfo().DirectoryName & "\")
            archiverPath = archiverPath & "..\PC_DMIS_PRT.exe"
            archiverPath = Replace(archiverPath, "", "")
            ' Both paths are quoted, since they hold spaces; the tool's own path is handed over
            ' apart from its arguments.
            Dim arguments As String = "/RegistryPath """ & _archivePath & """ /OpenDirectory """ & _exportDirectory.ToString() & """"
            Dim fileToRun As New FileInfo(archiverPath)
            ' A missing executable fails here, before the tool is started, and ends up in the
            ' Catch below.
            If fileToRun IsNot Nothing AndAlso Not fileToRun.Exists Then
                Throw New Exception("The file " & archiverPath)
            End If

            arguments = Replace(arguments, "", "")

            Trace.WriteLine("[BATCH]" & archiverPath & " " & arguments)
            ' WaitForExit has no timeout, so this blocks the worker thread until the tool exits.
            ' Cancellation is only checked after that, so a cancel request cannot stop a running
            ' tool.
            Dim archiver As Process = Process.Start(archiverPath, arguments)
            archiver.WaitForExit()
            Dim intReturnValue As Integer = archiver.ExitCode

            ' Log the batch that was processed
            Trace.WriteLine("[BATCH] (PC_DMIS_PRT.exe).The return code was: " & intReturnValue.ToString())
            Trace.WriteLine("[LOG] Cleaning of the PC_DMIS_PRT.exe batch is finished")

            ' mark the work as cancelled when a cancellation is pending
            If bgwAsync.CancellationPending Then
                p.Cancel = True
            End If
            Return
        Catch ex As Exception
            ' A failure sets the same flag that OnArchiveCompleted sets on cancellation.
            _archiveFailed = True
            ErrorLogger.LogError(ex, "")
            Return
        End Try
    End Sub

    Private Sub OnArchiveCompleted(ByVal o As Object, ByVal p As RunWorkerCompletedEventArgs)
        Try
            If p.Error IsNot Nothing Then
                MessageBox.Show(p.Error.Message)
                Return
            End If
            If p.Cancelled Then
                MessageBox.Show(
                    "The function CleanPCDFROLDER has been canceled" & vbCrLf & vbCrLf,
                    "End User",
                    MessageBoxButton.OK,
                    MessageBoxImage.Information
                )
                _archiveFailed = True
                Return
            End If
            Return
        Catch ex As Exception
            ErrorLogger.LogError(ex, "")
            Return
        Finally
            ' This stops the progress animation whether the export succeeded, failed or was
            ' cancelled.
            ExportProgressBar.IsIndeterminate = False
            lbl_Status.Content = String.Empty
        End Try
    End Sub

    ''' <summary>
    ''' UserState may carry a DoWorkEventArgs whose Argument is the CheckBox being processed.
    ''' Only that case highlights a box and starts the storyboard on it.
    ''' </summary>
    Private Sub AnimateProgress(ByVal o As Object, ByVal p As ProgressChangedEventArgs)
        Dim chck As CheckBox
        Try
            Dim e As DoWorkEventArgs = TryCast(p.UserState, DoWorkEventArgs)
            Dim sba As StatusBarInfo = TryCast(p.UserState, StatusBarInfo)
            If e IsNot Nothing Then
                chck = TryCast(e.Argument, CheckBox)
                If chck IsNot Nothing Then
                    With chck
                        .Foreground = Brushes.Green
                        .BorderBrush = Brushes.Green
                        .Background = Brushes.Green
                    End With
                    Storyboard.SetTargetName(_progressAnimation, chck.Name)
                    ' The second argument makes the storyboard controllable, so it can be
                    ' stopped or paused later through the same CheckBox.
                    _busyStoryboard.Begin(chck, True)
                End If
            End If

            ExportProgressBar.IsIndeterminate = True
            ExportProgressBar.BeginAnimation(RangeBase.ValueProperty, New DoubleAnimation())
        Catch ex As Exception
            ErrorLogger.LogError(ex, "")
        End Try
    End Sub
#End Region

End Class
