' Builds a main window that gathers PC-DMIS setup, user and part program files into an export
' folder and archive. The constructor opens a debug log under local application data, checks that
' PC-DMIS is installed and, if automation can reach it, binds to the running application and its
' active part program. The automation objects and option defaults set there are kept in fields for
' the run. Clicking OK resets the run's failure flags and calls the export steps in a fixed order,
' with a busy flag stopping a second run from starting. Cancel asks each busy background worker to
' stop, and resizing scales the whole layout to the window.
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.IO
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Threading
Imports System.Windows.Media.Animation


''' <summary>
''' Interaction logic for MainWindow.xaml
''' </summary>
Partial Public Class MainWindow
    Inherits Window

#Region " Private Members"
    ''' <summary>
    ''' Automation handles for the running PC-DMIS; all three stay Nothing unless the constructor
    ''' finds an accessible process with an active part program.
    ''' </summary>
    Private _pcdApplication As PCDLRN.Application
    Private _partProgram As PCDLRN.PartProgram
    Private _commands As PCDLRN.Commands
    Private _pcdInfo As PCDInfoNS.PCDInfo
    Private _exportDirectory As DirectoryInfo
    Private _checkCount As Integer

    Private _probeFiles As New List(Of String)
    Private _alignmentFiles As New List(Of String)
    Private _fileNames As New List(Of String)
    Private _dataFiles As New List(Of String)
    Private _extraFiles As New List(Of String)

    Private _activePpWorker As BackgroundWorker
    Private _filesWorker As BackgroundWorker
    Private _reportingWorker As BackgroundWorker
    Private _copyWorker As BackgroundWorker
    Private _statusWorker As BackgroundWorker

    ''' <summary>
    ''' Per-run outcome flags, each cleared to False at the start of every OK click so that a
    ''' previous run's result does not carry over.
    ''' </summary>
    Private _activePpSucceeded As Boolean
    Private _reportingFolderFailed As Boolean
    Private _archiveFailed As Boolean
    Private _hasFailed As Boolean
    Private _hasError As Boolean

    Private _archivePath As String = String.Empty
    Private _pageCount As Integer
    Private _currentPage As Integer
    Private _pageControlCount As Object
    Private _busyStoryboard As New Storyboard
    Private _progressAnimation As New DoubleAnimation

    Private _checkedBrush As Brush
    Private _borderBrush As Brush
    Private _selectedBrush As Brush
    Private _osName As String
    ''' <summary>
    ''' WithEvents lets handlers attach to this timer's Tick with a Handles clause.
    ''' </summary>
    Private WithEvents _tmr As New DispatcherTimer
    ''' <summary>
    ''' Set to True only when the installed PC-DMIS file version is 2010 or later.
    ''' </summary>
    Private _commonDocumentsDefault As Boolean
    Private _applicationPath As String
    Private _logFilePath As String

    ''' <summary>
    ''' True while OnOkClick is running its steps; it is cleared in that method's Finally block.
    ''' </summary>
    Private _isBusy As Boolean

    Private Declare Function IsWow64Process Lib "kernel32" (ByVal hProcess As Long, ByRef wow64Process As Long) As Long
#End Region

#Region " Constructor"
    Public Sub New()
        Dim appFile As FileInfo
        Dim logDirectory As DirectoryInfo
        Dim appVersion As Version
        Try
            Me.InitializeComponent()

            ' The path of the running assembly; the window only opens when a file exists at that
            ' path.
            Me._applicationPath = Me.GetType().Assembly.Location
            appFile = New FileInfo(Me._applicationPath)
            logDirectory = New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\" &
                                             System.Windows.Forms.Application.CompanyName & "\" &
                                             System.Windows.Forms.Application.ProductName)

            If appFile.Exists Then
                Me._logFilePath = logDirectory.FullName & "\Debug.log"
                ' Collapses any doubled separator where two joined parts meet, so the log path has
                ' single backslashes throughout.
                Me._logFilePath = Replace(Me._logFilePath, "\\", "\")
                ' FileMode.Create overwrites the previous run's log. The folder is created first,
                ' since it is missing on the first run.
                logDirectory.Create()
                ErrorLogger.LogStream = New FileStream(Me._logFilePath, FileMode.Create)
                ErrorLogger.Listener = New TextWriterTraceListener(ErrorLogger.LogStream)
                ' With AutoFlush on, each Trace entry is written to Debug.log at once, so the log
                ' holds everything up to a sudden exit.
                Trace.Listeners.Add(ErrorLogger.Listener)
                Trace.AutoFlush = True
            Else
                ' The log is not open yet on this path, so this message box is the only report
                ' before End stops the process.
                MessageBox.Show("Unable to locate the application file: " & Me._applicationPath)
                End
            End If

            ' The 7Z checkbox's starting brushes are saved here; UpdateCheckBoxStyles later
            ' applies these same three brushes to every option box.
            Me._checkedBrush = Me.cbx_7ZArchive.Background
            Me._selectedBrush = Me.cbx_7ZArchive.Foreground
            Me._borderBrush = Me.cbx_7ZArchive.BorderBrush

            Me.lbl_Status.Content = ""
            Me.btn_Cancel.Visibility = Visibility.Collapsed

            appVersion = CType(Application.Current, Application).GetAssemblyInfo().Version
            Me.Title = Me.Title & " v" & appVersion.Major.ToString() & "." & appVersion.Minor.ToString() & "." & appVersion.Build.ToString()
            ' This reports the bitness of Windows, not of this process, so a 32-bit build on
            ' 64-bit Windows still shows "(64-bit)".
            If Environment.Is64BitOperatingSystem Then
                Me.Title = Me.Title & " (64-bit)"
            Else
                Me.Title = Me.Title & " (32-bit)"
            End If
            appVersion = Nothing

            Me._pcdInfo = New PCDInfoNS.PCDInfo()
            Me._osName = Me.Get_OS_NAME()

            ' When this is False, the program says so below and closes.
            If Me.ResolveSelectedFolder() Then

                'Hide ProgressBar object!
                Me.ExportProgressBar.Visibility = Visibility.Hidden
                Me.SecondaryProgressBar.Visibility = Visibility.Hidden
                Me.Text_PGB2.Text = String.Empty

                Me.RunFadeAnimation()

                ' Online options are enabled only when all three checks pass: the process is
                ' reachable, the application object is returned and a part program is active.
                If PCDConnectNS.PCDConnect.IsPCDProcessAccessibleFromAutomation() Then

                    Me._pcdApplication = PCDConnectNS.PCDConnect.GetPCDApplication()

                    If Me._pcdApplication IsNot Nothing Then
                        Me._partProgram = Me._pcdApplication.ActivePartProgram

                        If Me._partProgram IsNot Nothing Then
                            Me.StackPanelOnline.IsEnabled = True
                            Me._commands = Me._partProgram.Commands
                        End If
                    End If

                End If

                ' CInt throws if the version text is not numeric; the exception reaches the Catch
                ' below and the rest of setup is skipped.
                Dim DMISv As Integer = CInt(Me._pcdInfo.PCDFileVersionInfo)

                'Older versions of PC-DMIS do not support these options.
                If DMISv < 2010 Then
                    Me.cbx_AssociatedReportingFiles.IsEnabled = False
                    Me.cbx_CommonDocumentsFolder.IsEnabled = False
                Else
                    Me._commonDocumentsDefault = True
                End If

            Else
                ' End stops the process at once, as the message says, so no window opens without
                ' its setup.
                MessageBox.Show("PC-DMIS is not installed. Program will now close.")
                End
            End If

        Catch ex As Exception

            ' The error is logged and the constructor returns normally, so the window can open
            ' with only part of its setup done.
            ErrorLogger.LogError(ex, "An Error Occured during loading Application...")

        End Try

    End Sub

#End Region

#Region " Form Related Methods"
    ''' <summary>
    ''' Runs the checked steps in order; each does its work only when its box is checked.
    ''' </summary>
    Private Sub OnOkClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btn_OK.Click
        ' A second click during a run returns at once.
        If Me._isBusy Then Return
        Try
            Me._isBusy = True
            Me.btn_Cancel.Visibility = Visibility.Visible
            Me.ExportProgressBar.Visibility = Visibility.Visible
            Me.UpdateCheckBoxStyles()
            Me._reportingFolderFailed = False
            Me._activePpSucceeded = False
            Me._hasError = False
            Me._hasFailed = False
            Me._archiveFailed = False

            ' The steps run in this order: registry, calibration and setup files, user files,
            ' documents, debug and reporting files, then the part program and its associated
            ' files. The archive comes after all copies, and post-processing comes last.
            Me.CreateRegFilesInTheCurrentFolder()
            Me.CopyTheCalibrationAndSetupFiles()
            Me.CopyTheUserFiles()
            Me.CopyTheCommonDocumentsFolder()
            Me.CopyTheDebugFile()
            Me._CopyTheReportingFolder()
            Me.CopyTheCurrentPartProgramm()
            Me.CopyAllPPAssociatedFiles()
            Me.BW_CreatingAssociatedReportsFilesAndCopyToNewFolder()
            Me.CreateAZipArchive()
            Me.RemotePostProcessTheArchive()
        Catch ex As Exception
            ErrorLogger.LogError(ex, "An error occurred during the run.")
        Finally
            ' Finally restores the idle state even when a step throws, so OK works again after a
            ' failed run.
            Me._isBusy = False
            Me.btn_Cancel.Visibility = Visibility.Collapsed
            Me.ExportProgressBar.Visibility = Visibility.Hidden
        End Try
    End Sub

    ''' <summary>
    ''' Asks the worker of the running step to cancel.
    ''' </summary>
    Private Sub OnCancelClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btn_Cancel.Click
        ' Null entries and idle workers are skipped. CancelAsync only sets CancellationPending, so
        ' each worker stops once its own work loop sees that flag.
        For Each worker As BackgroundWorker In {Me._reportingWorker, Me._activePpWorker, Me.BGW_CopyPP_AssociatedFiles, Me.BW_CopyAssociatedReportingFiles, Me.BW_ArchiveFile}
            If worker IsNot Nothing AndAlso worker.IsBusy Then worker.CancelAsync()
        Next
    End Sub

    Private Sub OnCloseClick(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btn_Close.Click
        Me.Close()
    End Sub

    Private Sub OnWindowSizeChanged(ByVal sender As Object, ByVal e As System.Windows.SizeChangedEventArgs) Handles Me.SizeChanged
        Try

            'Handles scaling of the entire application.
            Dim LayoutTxfm As New System.Windows.Media.ScaleTransform
            ' The primary screen's working area, which excludes the taskbar, is the target size
            ' when maximized.
            Dim workingArea As System.Drawing.Rectangle = System.Windows.Forms.Screen.PrimaryScreen.WorkingArea
            Select Case Me.WindowState
                Case WindowState.Normal
                    ' The scale is the rendered size over the designed size; for example, Width
                    ' 800 with ActualWidth 1000 gives ScaleX 1.25.
                    LayoutTxfm.ScaleX = Me.ActualWidth / Me.Width
                    LayoutTxfm.ScaleY = Me.ActualHeight / Me.Height
                    Me.LayoutRoot.LayoutTransform = LayoutTxfm
                Case WindowState.Minimized
                    ' While minimized, the existing transform is kept, so restoring does not start
                    ' from a collapsed layout.
                    Return
                Case WindowState.Maximized
                    ' For example, a working-area width of 1920 with Width 960 gives ScaleX 2.0.
                    LayoutTxfm.ScaleX = workingArea.Width / Me.Width
                    LayoutTxfm.ScaleY = workingArea.Height / Me.Height
                    Me.LayoutRoot.LayoutTransform = LayoutTxfm
            End Select

        Catch ex As Exception
            ErrorLogger.LogError(ex, "An error occurred while resizing the window.")

        End Try

    End Sub

#End Region

#Region " Helper Methods"

    ''' <summary>
    ''' Applies the stored brushes to all option checkboxes.
    ''' </summary>
    Private Sub UpdateCheckBoxStyles()
        ' Each box gets the same three brushes, so every option looks the same during a run
        ' whatever its earlier state.
        Try
            Me.cbx_7ZArchive.Background = Me._checkedBrush
            Me.cbx_7ZArchive.BorderBrush = Me._borderBrush
            Me.cbx_7ZArchive.Foreground = Me._selectedBrush

            Me.cbx_ActivePP.Background = Me._checkedBrush
            Me.cbx_ActivePP.BorderBrush = Me._borderBrush
            Me.cbx_ActivePP.Foreground = Me._selectedBrush

            Me.cbx_AssociatedFiles.Background = Me._checkedBrush
            Me.cbx_AssociatedFiles.BorderBrush = Me._borderBrush
            Me.cbx_AssociatedFiles.Foreground = Me._selectedBrush

            Me.cbx_AssociatedReportingFiles.Background = Me._checkedBrush
            Me.cbx_AssociatedReportingFiles.BorderBrush = Me._borderBrush
            Me.cbx_AssociatedReportingFiles.Foreground = Me._selectedBrush

            Me.cbx_CollectTheDatFiles.Background = Me._checkedBrush
            Me.cbx_CollectTheDatFiles.BorderBrush = Me._borderBrush
            Me.cbx_CollectTheDatFiles.Foreground = Me._selectedBrush

            Me.cbx_CollectTheUserFiles.Background = Me._checkedBrush
            Me.cbx_CollectTheUserFiles.BorderBrush = Me._borderBrush
            Me.cbx_CollectTheUserFiles.Foreground = Me._selectedBrush

            Me.cbx_DebugFile.Background = Me._checkedBrush
            Me.cbx_DebugFile.BorderBrush = Me._borderBrush
            Me.cbx_DebugFile.Foreground = Me._selectedBrush

            Me.cbx_ExportRegistrySettings.Background = Me._checkedBrush
            Me.cbx_ExportRegistrySettings.BorderBrush = Me._borderBrush
            Me.cbx_ExportRegistrySettings.Foreground = Me._selectedBrush

            Me.cbx_ReportingFolder.Background = Me._checkedBrush
            Me.cbx_ReportingFolder.BorderBrush = Me._borderBrush
            Me.cbx_ReportingFolder.Foreground = Me._selectedBrush

            Me.cbx_CommonDocumentsFolder.Background = Me._checkedBrush
            Me.cbx_CommonDocumentsFolder.BorderBrush = Me._borderBrush
            Me.cbx_CommonDocumentsFolder.Foreground = Me._selectedBrush
        Catch ex As Exception
            ErrorLogger.LogError(ex, "An error occurred while updating the checkboxes.")
        End Try
    End Sub

    ''' <summary>
    ''' The name of the operating system.
    ''' </summary>
    Private Function Get_OS_NAME() As String
        Return My.Computer.Info.OSFullName
    End Function

    ''' <summary>
    ''' The path with each doubled separator made single, but for the two that begin a network
    ''' path (\\server\share), which stay.
    ''' </summary>
    Private Shared Function CollapseDoubledSeparators(ByVal fullPath As String) As String
        ' Expects a non-empty path. VB Replace with Start 2 returns the text from the second
        ' character on, so the first character is added back in front. For "\\server\share" the
        ' result is "\" & "\server\share", which is unchanged. For "C:\\a" the result is "C" &
        ' ":\a", which gives "C:\a".
        Return fullPath.Substring(0, 1) & Replace(fullPath, "\\", "\", 2)
    End Function

#End Region

End Class
