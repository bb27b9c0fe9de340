Imports PCDLRN
Imports System.ComponentModel
Imports PCDInfoNS
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.IO
Imports System.Windows.Markup
Imports Microsoft.Win32
Imports System.Windows.Controls.Control

Imports System.Security.Cryptography
Imports System.Windows.Media.Animation
Imports WPFMessageBoxImports.WPFMessageBoxClass
Imports System.Linq
Imports System.Threading.Thread


Partial Public Class MainWindow
    Inherits Window

    Dim DMIS As PCDLRN.Application
    Dim oCmds As PCDLRN.Commands

    Dim nInstallID As PCDInfo

    Dim WorkingDirectory As DirectoryInfo
    Dim lPRBFILE As List(Of String)
    Dim lALIGNSTOCOPY As List(Of String)
    Dim lSUBROSTOCOPY As List(Of String)
    Dim lDataFiles As List(Of String)
    Dim lReportAgnostFiles As List(Of String)
    Private bCancel As Boolean
    Private bProblem As Boolean
    Private CurrentPage As Integer
    Private CurrentCmd As Integer
    Private CurrentReport As Object
    Private oStoryboard As Storyboard
    Private aniForward As DoubleAnimation

    'This is the background worker's main sub. It runs on the background thread
    'All GUI interactions must be marshalled back to the GUI thread
    Private Sub bwDoWork(sender As Object, e As DoWorkEventArgs)
        Dim iCmd As Integer
        Dim bw As BackgroundWorker
        Try
            bw = TryCast(sender, BackgroundWorker)

            'Loop through the commands
            For iCmd = 1 To oCmds.Count

                'Get the command to work with
                Dim oCmd As PCDLRN.Command = oCmds(iCmd)

                'Update the progress bar
                bw.ReportProgress(iCmd, e)

                'Handle loadprobe commands
                If oCmd.Type = PCDLRN.ENUM_AUTO_OBJECT_TYPE.ENUM_AUTO_LOADPROBEDME Then

                    'Create a LoadProbe Object
                    Dim probe As PCDLRN.LoadProbe = oCmd.getLoadProbeCommand

                    'Have to add the object to the list (if not already there - no duplicates)
                    'in case there are custom addendums
                    Dim bNotMatch As Boolean = True
                    If lPRBFILE.Count > 0 Then
                        ' see if there are any duplicate probe files...
                        For Each sMember As String In lPRBFILE
                            If probe.MasterFileName + ".prb" = sMember Then
                                ' The probe file has previously been encountered.
                                bNotMatch = False
                                Exit For
                            End If
                        Next
                    End If
                    'If the entry is not already in the list then add it and the 500 offset label
                    If bNotMatch = True Then
                        ' Each new probe adds two entries, so the list grows by two per probe. For
                        ' example, "P1" gives "P1.prb" and "P1.PRB_500_SPH_STYLUS_OFFSET_LABEL".
                        lPRBFILE.Add(probe.MasterFileName + ".prb")
                        lPRBFILE.Add(probe.MasterFileName + ".PRB_500_SPH_STYLUS_OFFSET_LABEL")
                    End If
                End If

                'Handle Align commands
                If oCmd.Type = PCDLRN.ENUM_AUTO_OBJECT_TYPE.ENUM_AUTO_ALIGNDME Then

                    'Create an align command object
                    Dim oAlign As PCDLRN.AlignCmnd = oCmd.getAlignCommand

                    'Skip the first command
                    If iCmd <> 1 Then

                        ' Only alignments whose string is exactly "FASTRACK ALIGNMENT", or whose
                        ' POS_NUM converts to False, are collected. The first command is always
                        ' skipped.
                        If oAlign.AlignString = "FASTRACK ALIGNMENT" OrElse Not CBool(oAlign.POS_NUM) Then

                            ' The file name is the text before the first colon, or the whole
                            ' string if there is no colon. For example, "ALN1:XYZ" gives "ALN1",
                            ' which is then stored as "ALN1.TRS".
                            Dim strOrig As String() = CType(oAlign.AlignString, String).Split(CType(":", Char))
                            Dim sTRSFilename As String = strOrig(0)

                            Dim bNotMatch As Boolean = True
                            If lALIGNSTOCOPY.Count > 0 Then
                                ' see if there are any duplicate align files...
                                For Each sMember As String In lALIGNSTOCOPY
                                    If sTRSFilename + ".TRS" = sMember Then
                                        ' compare the two align files.
                                        bNotMatch = False
                                        Exit For
                                    End If
                                Next
                            End If
                            If bNotMatch = True Then
                                lALIGNSTOCOPY.Add(sTRSFilename + ".TRS")
                            End If
                        End If
                    End If
                End If

                'Handle SubroutineCmd command
                If oCmd.Type = CType(76, PCDLRN.OBTYPE) Then
                    Dim oSubRo As PCDLRN.FlowControlCmd = oCmd.getFlowControlCmd
                    Dim sFile As String = oSubRo.FileName
                    Dim sSubROName As String = oSubRo.SubRoutineName
                    If sFile <> "" And sSubROName <> "" Then
                        ' Subroutine files are added without a duplicate check, so the same file
                        ' can appear more than once.
                        lSUBROSTOCOPY.Add(sFile)
                    End If
                End If

                'Get the dataset file
                If oCmd.Type = 12348 Or oCmd.Type = 12350 Or oCmd.Type = 12346 Then
                    Dim sData As String = oCmd.GetText(CType(152, PCDLRN.ENUM_FIELD_TYPES), 0)
                    If sData <> "" Then
                        ' Data set names are added without a duplicate check.
                        lDataFiles.Add(sData)
                    End If
                End If

                'Look for custom report definitions
                If oCmd.Type = 175 Then
                    Dim sFile As String = oCmd.GetText(CType(245, PCDLRN.ENUM_FIELD_TYPES), 0)
                    If sFile <> "" Then
                        Dim sShortFile As String = GetPathToFile(sFile)
                        ' A path that GetPathToFile returns as Nothing is skipped.
                        If sShortFile IsNot Nothing Then lReportAgnostFiles.Add(sShortFile)
                    End If
                End If
            Next

            'Copy dll files to PC-DMIS Folder to be used in the DME function
            CopyTheProbeFiles()
            CopyTheAlignmentFiles()
            CopyTheSubroutineFiles()

            'Copy any data sets and report definitions
            CopyCustomReportDefinitionFiles(lDataFiles)
            CopyCustomReportDefinitionFiles(lReportAgnostFiles)
        Catch ex As Exception
            ' The exception is handled here, so RunWorkerCompleted sees no Error. Failure is
            ' reported through bProblem instead.
            bProblem = True
            ShowExceptionMessage(ex, "Copy backgroundworker")
        Finally
            bw = Nothing
        End Try
    End Sub

    Private Sub bwWorkComplete(o As Object, t As RunWorkerCompletedEventArgs)
        Try
            If t.Error IsNot Nothing Then
                MessageBox.Show(t.Error.Message)
            ElseIf t.Cancelled Then
                MessageBox.Show("The creation was cancelled by the user.", "Report Status",
                              MessageBoxButton.OK, MessageBoxImage.Information)
                ' A cancellation also counts as a problem.
                bProblem = True
            End If
        Catch ex As Exception
            ShowExceptionMessage(ex, "Processing backgroundworker")
        Finally
            ' The bar and status are reset whatever the outcome.
            PGB.Value = 0
            lbl_Status.Content = String.Empty
        End Try


    End Sub

    Private Sub bwReportProgress(o As Object, t As ProgressChangedEventArgs)
        Dim chk As CheckBox
        Try
            Dim args As DoWorkEventArgs = TryCast(t.UserState, DoWorkEventArgs)

            'Mark the checkbox passed to the worker
            If args IsNot Nothing Then
                chk = TryCast(args.Argument, CheckBox)
                If chk IsNot Nothing Then
                    With chk
                        .Foreground = Brushes.Green
                        .BorderBrush = Brushes.Green
                        .Background = Brushes.Green
                    End With
                    ' The animation finds its target by the checkbox's Name, so the checkbox must
                    ' have one. Passing True to Begin keeps the storyboard controllable.
                    Storyboard.SetTargetName(aniForward, chk.Name)
                    oStoryboard.Begin(chk, True)
                End If
            End If

            'Update the progress bar
            With PGB
                .IsIndeterminate = False
                ' Maximum is the command count, so the command index maps straight onto the bar.
                ' For example, command 40 of 80 fills half the bar.
                .Maximum = oCmds.Count
                .Value = t.ProgressPercentage
            End With

        Catch ex As Exception
            ShowExceptionMessage(ex, "ReportProgress backgroundworker")
        End Try


    End Sub

    'This is the background worker's main sub. It runs on the background thread
    'All GUI interactions must be marshalled back to the GUI thread
    Private Sub bwCreateCustomBorders(sender As Object, e As DoWorkEventArgs)
        Dim bw As BackgroundWorker
        Dim lsControls As New List(Of String)
        Dim oReportWindow As ReportWindow
        Dim sFilename As String
        Dim oPages As Pages
        Dim iPage As Integer


        Try
            bw = TryCast(sender, BackgroundWorker)


            oReportWindow = oApp.ReportWindow
            If oReportWindow Is Nothing Then Throw New Exception("Report Window is nothing")

            oReportWindow.UpdatePages()
            sFilename = oReportWindow.PrimaryFileName
            oPages = oReportWindow.Pages
            If oPages Is Nothing Then Throw New Exception("Report Pages is nothing")

            ' CurrentPage holds the page count and bounds the page loop.
            Me.CurrentPage = oPages.Count

            'Loop through Pages
            If oPages.Count <> 0 Then

                'Loop through each page
                For iPage = 1 To Me.CurrentPage
                    ' CurrentCmd holds the current page number.
                    Me.CurrentCmd = iPage
                    Dim oPage As PCDLRN.Page = oPages(iPage)
                    Dim oReportControls As ReportControls = oPage.ReportControls
                    If oPage Is Nothing Then Throw New Exception("Page is nothing")
                    ' CurrentReport keeps the current page's controls as a string.
                    Me.CurrentReport = oPage.ReportControls.SaveToString

                    'Loop through Controls on the Page
                    For iControl As Integer = 1 To oPage.ReportControls.Count
                        bw.ReportProgress(iControl)
                        Dim oControl As PCDLRN.ReportControl = oReportControls(iControl)
                        If oControl Is Nothing Then Throw New Exception("Control is nothing")
                        Select Case oControl.Type
                            Case PCDLRN.ENUM_REPORT_TEMPLATE_OBJECTS.ENUM_REPORT_TEMPLATEOBJ_TOLERANCE,
                                 PCDLRN.ENUM_REPORT_TEMPLATE_OBJECTS.ENUM_REPORT_TEMPLATEOBJ_IMAGE,
                                 PCDLRN.ENUM_REPORT_TEMPLATE_OBJECTS.ENUM_REPORT_TEMPLATEOBJ_CUSTOMCOUNTERBOX

                                ' Each name is kept once. These names are later used as file names
                                ' under the install folder.
                                If lsControls.IndexOf(oControl.Name) = -1 Then
                                    lsControls.Add(oControl.Name)
                                End If

                        End Select

                        'Stop if the user cancelled
                        If bw.CancellationPending Then
                            ' Returning here skips the backup and the image copy entirely, and the
                            ' completed handler sees Cancelled.
                            e.Cancel = True
                            Return
                        End If
                    Next
                Next
            End If



            Dim backupPath As String


            'Build the path of the backup folder
            backupPath = WorkingDirectory.FullName & "\"
            ' Appending "\" to a path that already ends in one gives "\\". Collapsing it means
            ' "C:\Work\" stays "C:\Work\".
            backupPath = CollapseDoubledSeparators(backupPath)
            Console.WriteLine("Backup path: " & backupPath)

            'save newly modified report definitions to a subfolder in the working directory
            Dim fiBackupPath As New DirectoryInfo(backupPath)
            If Not fiBackupPath.Exists Then
                fiBackupPath.Create()
            End If


            ' create a new report definition file
            Dim fi As New FileInfo(sFilename)
            Dim sNewName = backupPath & "\" & fi.Name
            ' Every " (2)" in the whole path is removed. For example, "Part (2).rtp" becomes
            ' "Part.rtp".
            sNewName = Replace(sNewName, " (2)", "") '  get rid of junk from the filename.
            Dim fiNew As New FileInfo(sNewName)
            ' The existing copy's attributes are reset to Normal so the overwriting CopyTo does
            ' not fail on a read-only target.
            If fiNew.Exists Then
                ' remove read only
                File.SetAttributes(fiNew.FullName, FileAttributes.Normal)
            End If
            ' A missing source file is skipped without an error.
            If fi.Exists Then

                ' copy to the destination file
                fi.CopyTo(sNewName, True)
            End If

            'Copy the images to the working sub-directory
            If nInstallID.PCDInstallFolder IsNot Nothing Then
                ' Images are copied only when the install folder is known. Each collected control
                ' name is treated as a file under that folder.
                For Each item As String In lsControls

                    Dim fl As FileInfo
                    Dim pathSource As String

                    pathSource = nInstallID.PCDInstallFolder & "\" & item
                    pathSource = Replace(pathSource, "\\", "\")
                    fl = New FileInfo(pathSource)

                    Dim pathDest As String = CollapseDoubledSeparators(backupPath) & item
                    If fl.Exists Then

                        'Copy the file into the new directory
                        fl.CopyTo(pathDest, True)
                        Console.WriteLine("Copied image: " & fl.FullName)
                    End If
                    ' Cancellation is checked after each image, so files already copied stay in
                    ' the backup folder.
                    If bw.CancellationPending Then
                        e.Cancel = True
                        Console.WriteLine("Cancelled: " & e.Cancel.ToString())
                        Exit For
                    End If

                Next
            End If

        Catch ex As Exception
            ' This handler sets bCancel rather than bProblem, and the completed handler sees no
            ' Error.
            bCancel = True
            ShowExceptionMessage(ex, "Report backgroundworker")
        Finally
            bw = Nothing
        End Try
        Return
    End Sub

    'Place any clean up work for the creation of the report here
    'This sub is called after the background worker has completed
    Private Sub bwWorkReportComplete(o As Object, t As RunWorkerCompletedEventArgs)

        Try

            If t.Error IsNot Nothing Then
                MessageBox.Show(t.Error.Message)
            ElseIf t.Cancelled Then
                MessageBox.Show("The creation was cancelled by the user.", "RepCust Status",
                              MessageBoxButton.OK, MessageBoxImage.Information)
                ' bCancel is set on a user cancellation as well as on an exception.
                bCancel = True


            Else
                lbl_Status.Content = ""

            End If


        Catch ex As Exception
            ShowExceptionMessage(ex, "Report backgroundworker")
        Finally
            ' The DMIS window is made visible again in every outcome.
            If DMIS IsNot Nothing Then
                DMIS.Visible = True
            End If
            lbl_Status.Content = ""

        End Try
    End Sub


End Class
