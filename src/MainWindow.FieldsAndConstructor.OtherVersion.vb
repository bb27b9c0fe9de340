' Sets up the main window. The constructor opens a trace log beside the running assembly and
' captures the archive check box's brushes. It then adds the program version to the title and
' connects to a running PCD application when automation can reach it. Finally it disables two
' options for PCD versions before 2010. Any exception in the constructor is logged and skips its
' remaining steps. The size handler rescales the layout, and ResetCheckBoxBrushes reapplies the
' captured brushes to the option check boxes.
Imports System.IO
Imports System.ComponentModel
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Windows.Threading
Imports PCDInfoNS
Imports PCDConnectNS

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Stays Nothing unless automation finds a running application, so callers must check it before
    ''' use.
    ''' </summary>
    Dim _pcdApp As PCDLRN.Application
    ''' <summary>
    ''' Set only when an active part program exists, taken from that program's command collection.
    ''' </summary>
    Dim _pcdCommands As PCDLRN.Commands

    Dim _workDirectory As DirectoryInfo

    Dim _progressCounter As Integer

    Dim _stringList1 As New List(Of String)

    Dim _stringList2 As New List(Of String)

    Dim _stringList3 As New List(Of String)

    Dim _stringList4 As New List(Of String)

    Dim _stringList5 As New List(Of String)

    Dim _worker1 As BackgroundWorker

    Dim _worker2 As BackgroundWorker

    Dim _worker3 As BackgroundWorker

    Dim _worker4 As BackgroundWorker

    Dim _worker5 As BackgroundWorker

    Dim _flag1 As Boolean

    Dim _flag2 As Boolean

    Dim _flag3 As Boolean

    Dim _flag4 As Boolean

    Dim _flag5 As Boolean

    Dim _currentText As String = String.Empty

    Dim _counter1 As Integer

    Dim _counter2 As Integer

    Dim _state As Object

    Dim _storyboard As New System.Windows.Media.Animation.Storyboard

    Dim _animation As New System.Windows.Media.Animation.DoubleAnimation

    ''' <summary>
    ''' Captured from the archive check box in the constructor so later highlighting can be undone.
    ''' </summary>
    Dim _foregroundBrush As System.Windows.Media.Brush

    Dim _backgroundBrush As System.Windows.Media.Brush

    ''' <summary>
    ''' Defaults to False and becomes True only when the reported PCD version is 2010 or later.
    ''' </summary>
    Dim _isPcd2010OrLater As Boolean

    ''' <summary>
    ''' Location of the running assembly, whose folder receives the log file.
    ''' </summary>
    Dim _assemblyLocation As String

    Private Declare Function IsWow64Process Lib "kernel32" (ByVal hProcess As Long, ByRef wow64Process As Long) As Long

    Public Sub New()

        Try
            Dim assemblyFile As FileInfo
            Dim prtVersion As System.Version
            Dim pcdVersion As Integer

            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            _assemblyLocation = Assembly.GetAssembly(Me.GetType()).Location()

            assemblyFile = New FileInfo(_assemblyLocation)

            ' If the assembly file cannot be found, the application shows its path and terminates
            ' at once via End.
            If assemblyFile.Exists Then
                '' Log file beside the program
                _logFilePath = assemblyFile.DirectoryName & "\prt_log.txt"
                _logFilePath = CollapseDoubledSeparators(_logFilePath)

                ' FileMode.Create truncates any existing log, so each launch starts a fresh file.
                ErrorLogger.LogStream = New FileStream(_logFilePath, FileMode.Create)
                ErrorLogger.Listener = New TextWriterTraceListener(ErrorLogger.LogStream)
                Trace.Listeners.Add(ErrorLogger.Listener)
                ' AutoFlush writes each trace entry to the file immediately, so entries survive a
                ' crash.
                Trace.AutoFlush = True
            Else
                MessageBox.Show("" & _assemblyLocation)
                End
            End If

            ' These brushes are read before anything recolours the check box, giving
            ' ResetCheckBoxBrushes its baseline.
            _foregroundBrush = cbx_7ZArchive.Foreground
            _backgroundBrush = cbx_7ZArchive.Background
            _borderBrush = cbx_7ZArchive.BorderBrush

            lbl_Status.Content = ""

            btn_Cancel.Visibility = Visibility.Collapsed

            '' Show the versions
            prtVersion = My.Application.Info.Version
            Me.Title = Me.Title & " Version: " & prtVersion.Major.ToString() & "." & prtVersion.Minor.ToString() & "." & prtVersion.Build.ToString()

            Dim IsOS64 As Boolean = CheckIfOS64Bit()

            If IsOS64 = True Then
                Me.Title = Me.Title & ""
            Else
                Me.Title = Me.Title & ""
            End If

            prtVersion = Nothing

            '' Obtain PCD info
            _pcdInfo = New PCDInfoNS.PCDInfo()

            _osName = Get_OS_NAME()

            ' A False result throws into the Catch, skipping the animation, the PCD connection and
            ' the version gating below.
            If Not ResolveSelectedFolder() Then
                Throw New System.Exception("")
            End If

            RunFadeAnimation()

            ' The online panel is enabled only when an application is reachable and has an active
            ' part program.
            If PCDConnect.IsPCDProcessAccessibleFromAutomation() Then
                _pcdApp = PCDConnect.GetPCDApplication()

                If _pcdApp IsNot Nothing Then
                    _partProgram = _pcdApp.ActivePartProgram

                    If _partProgram IsNot Nothing Then
                        StackPanelOnline.IsEnabled = True

                        ' The part program is cast to the IPartProgram interface to reach its
                        ' Commands collection.
                        _pcdCommands = DirectCast(_partProgram, PCDLRN.IPartProgram).Commands
                    End If
                End If
            End If

            ' CInt throws on a non-numeric version, which the Catch logs. A value of 2009 disables
            ' both options and leaves _isPcd2010OrLater False.
            pcdVersion = CInt(_pcdInfo.PCDFileVersionInfo)

            If pcdVersion < 2010 Then
                cbx_AssociatedReportingFiles.IsEnabled = False
                cbx_CommonDocumentsFolder.IsEnabled = False
            Else
                _isPcd2010OrLater = True
            End If

        Catch ex As System.Exception
            ErrorLogger.LogError(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Scales the layout to the window size
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub MainWindow_SizeChanged(ByVal sender As Object, ByVal e As SizeChangedEventArgs) Handles Me.SizeChanged
        Try

            Dim exScaleTransform = New ScaleTransform()
            Dim rct As System.Drawing.Rectangle = System.Windows.Forms.Screen.PrimaryScreen.Bounds
            ' Normal state scales by ActualWidth/Width, so 1200 over 800 gives 1.5. Maximized
            ' scales against the primary screen, so 1920 over 800 gives 2.4. Minimized leaves the
            ' transform unchanged.
            Select Case Me.WindowState
                Case WindowState.Normal
                    exScaleTransform.ScaleX = Me.ActualWidth / Me.Width
                    exScaleTransform.ScaleY = Me.ActualHeight / Me.Height
                    Me.LayoutRoot.LayoutTransform = exScaleTransform
                Case WindowState.Minimized
                Case WindowState.Maximized
                    exScaleTransform.ScaleX = rct.Width / Me.Width
                    exScaleTransform.ScaleY = rct.Height / Me.Height
                    Me.LayoutRoot.LayoutTransform = exScaleTransform
            End Select

        Catch ex As System.Exception
            ErrorLogger.LogError(ex, "")
        End Try

    End Sub

    ''' <summary>
    ''' Gives all option check boxes the brushes of the archive check box
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ResetCheckBoxBrushes()

        Try

            ' Reapplies the three stored brushes to each of the ten option check boxes, including
            ' the archive box they came from, restoring their look after any highlighting.
            cbx_7ZArchive.Foreground = _foregroundBrush
            cbx_7ZArchive.BorderBrush = _borderBrush
            cbx_7ZArchive.Background = _backgroundBrush

            cbx_ActivePP.Foreground = _foregroundBrush
            cbx_ActivePP.BorderBrush = _borderBrush
            cbx_ActivePP.Background = _backgroundBrush

            cbx_AssociatedFiles.Foreground = _foregroundBrush
            cbx_AssociatedFiles.BorderBrush = _borderBrush
            cbx_AssociatedFiles.Background = _backgroundBrush

            cbx_AssociatedReportingFiles.Foreground = _foregroundBrush
            cbx_AssociatedReportingFiles.BorderBrush = _borderBrush
            cbx_AssociatedReportingFiles.Background = _backgroundBrush

            cbx_CollectTheDatFiles.Foreground = _foregroundBrush
            cbx_CollectTheDatFiles.BorderBrush = _borderBrush
            cbx_CollectTheDatFiles.Background = _backgroundBrush

            cbx_CollectTheUserFiles.Foreground = _foregroundBrush
            cbx_CollectTheUserFiles.BorderBrush = _borderBrush
            cbx_CollectTheUserFiles.Background = _backgroundBrush

            cbx_DebugFile.Foreground = _foregroundBrush
            cbx_DebugFile.BorderBrush = _borderBrush
            cbx_DebugFile.Background = _backgroundBrush

            cbx_ExportRegistrySettings.Foreground = _foregroundBrush
            cbx_ExportRegistrySettings.BorderBrush = _borderBrush
            cbx_ExportRegistrySettings.Background = _backgroundBrush

            cbx_ReportingFolder.Foreground = _foregroundBrush
            cbx_ReportingFolder.BorderBrush = _borderBrush
            cbx_ReportingFolder.Background = _backgroundBrush

            cbx_CommonDocumentsFolder.Foreground = _foregroundBrush
            cbx_CommonDocumentsFolder.BorderBrush = _borderBrush
            cbx_CommonDocumentsFolder.Background = _backgroundBrush

        Catch ex As System.Exception
            ErrorLogger.LogError(ex, "")
        End Try

    End Sub

End Class
