Imports System.Security.Cryptography
Imports System.ComponentModel
Imports System.Windows.Threading

Imports Microsoft.Win32

Imports System.Linq
Imports System.IO
Imports System.IO.Compression

Imports WPFMessageBoxNS
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls
Imports PCDLRN
Imports System.ComponentModel.BackgroundWorker
Imports System.Windows.Media.Animation
Imports System.Windows.Automation
Imports PCDInfoNS

Partial Class MainWindow
    Inherits System.Windows.Window

    ' <---- Variables 
#Region " Variables Used"
    Private PCDCommands As PCDLRN.Commands

    Dim PCDLicenseInfo As PCDInfoNS.PCDInfo

    Private SelectedFolder As DirectoryInfo
    Private ListOfQFiles As List(Of String)

    Private BW_CopyAssociatedReportingFiles As BackgroundWorker
    Private BW_ArchiveFile As BackgroundWorker

    Private ExitBecauseOfError As Boolean
    Private ExitAssociatedReportingBecauseOfError As Boolean

    Private SaveFileName As String

    Private BusyStoryboard As Storyboard
    Private BusyAnimation As DoubleAnimation

    Private AssociatedReportingFilesAvailable As Boolean
#End Region

#Region " Controls "
#End Region

    ' <--- Methods
#Region " Methods "

#Region " Copy Subroutine "
    Public Sub CopyTheSubroutineFiles()

        ' Copy the Associated Subroutine to
        Dim SubroutineFolder As DirectoryInfo
        Dim SubRoutinegFile As FileInfo

        Dim strSourceFileName As String
        Dim strSaveFileName As String

        Dim FoundFileInfo As FileInfo
        Dim strCheckForFile As String

        Dim AlternateFileInfo As FileInfo
        Dim strAlternateFile As String

        Try

            Dim strFileSearchFolder As String = Nothing
            Dim strSpecificRunTimeFolders As String = Nothing

            Dim strRegistryKey As String
            Dim FilestoFind As String

            ' The registry key of the installed version
            strRegistryKey = "HKEY_LOCAL_MACHINE\SOFTWARE\" & _pcdInfo.PCDRegistrySubkey & "\Setup"
            ' This collapses a doubled separator left when the registry subkey begins or ends with
            ' a backslash.
            strRegistryKey = strRegistryKey.Replace("\\", "\")

            ' The folder the user searches in
            FilestoFind = CStr(My.Computer.Registry.GetValue(strRegistryKey, "InstallLocation", Nothing))

            ' These are the files that need to be copied
            If Me._fileNames.Count > 0 Then

                Dim strSearchFolder As String = Nothing

                ' If the search uses the current directory then strSpecificRunTimeFolders = folder of the part program
                If _pcdInfo.PCDSearchOptions.RecallAlignment_SearchesInCurrentDirectory AndAlso _partProgram IsNot Nothing Then
                    ' strSpecificRunTimeFolders stays Nothing unless current-directory search is
                    ' on and a part program is open.
                    Dim tmpCurrentPartProgramFileInfo As FileInfo = New FileInfo(_partProgram.FullName)
                    If tmpCurrentPartProgramFileInfo IsNot Nothing Then
                        strSpecificRunTimeFolders = tmpCurrentPartProgramFileInfo.DirectoryName
                    End If
                End If

                strFileSearchFolder = strSpecificRunTimeFolders

                ' Each file in the List
                For Each strSourceFileName In Me._fileNames

                    ' Create the Destination Folder Path
                    strSaveFileName = _exportDirectory.ToString & "\Subroutines\"
                    strSaveFileName = CollapseDoubledSeparators(strSaveFileName)

                    SubroutineFolder = New DirectoryInfo(strSaveFileName)

                    ' -- create the folder if it doesn't exists
                    If Not SubroutineFolder.Exists Then
                        SubroutineFolder.Create()
                    End If

                    ' Create a File Info
                    SubRoutinegFile = New FileInfo(strSourceFileName)

                    ' An entry that already resolves to an existing file is copied as given. Only
                    ' entries that do not resolve go through the search-folder rules below.
                    If SubRoutinegFile.Exists Then

                        ' Overwrite file every time
                        SubRoutinegFile.CopyTo(strSaveFileName & SubRoutinegFile.Name, True)

                    Else

                        ' Find the folder to search in
                        If _pcdInfo.PCDSearchOptions.RecallAlignment_SearchesInCurrentDirectory And Not _pcdInfo.PCDSearchOptions.RecallAlignment_SearchesInUserDirectory Then
                            strSearchFolder = strFileSearchFolder

                        ElseIf _pcdInfo.PCDSearchOptions.RecallAlignment_SearchesInUserDirectory And Not _pcdInfo.PCDSearchOptions.RecallAlignment_SearchesInCurrentDirectory Then
                            strSearchFolder = FilestoFind

                        ElseIf _pcdInfo.PCDSearchOptions.RecallAlignment_SearchesInCurrentDirectory And _pcdInfo.PCDSearchOptions.RecallAlignment_SearchesInUserDirectory Then

                            ' When both are enabled, look in the part program's folder first and
                            ' fall back to the install location if the file is not there.
                            If _pcdInfo.PCDSearchOptions.RecallAlignment_SearchesInCurrentDirectoryFirst Then

                                strSearchFolder = strFileSearchFolder

                                ' If the file isn't in the current directory use the user directory
                                strAlternateFile = strSearchFolder & "\" & strSourceFileName
                                strAlternateFile = CollapseDoubledSeparators(strAlternateFile)

                                AlternateFileInfo = New FileInfo(strAlternateFile)

                                If Not AlternateFileInfo.Exists Then
                                    strSearchFolder = FilestoFind
                                End If

                            Else
                                ' Both are enabled without current-first: the install location
                                ' wins.
                                strSearchFolder = FilestoFind
                            End If

                        Else
                            ' Neither folder is searched, so the documents folder is used.
                            strSearchFolder = _pcdInfo.PCDDocumentFilesFolder
                        End If

                        ' The file in the search folder
                        strCheckForFile = strSearchFolder & "\" & strSourceFileName
                        strCheckForFile = CollapseDoubledSeparators(strCheckForFile)

                        FoundFileInfo = New FileInfo(strCheckForFile)

                        ' If file is found copy it
                        If FoundFileInfo.Exists Then
                            ' A file found in none of the folders is skipped without a log entry.
                            ' Existing copies are overwritten.
                            FoundFileInfo.CopyTo(strSaveFileName & FoundFileInfo.Name, True)
                        End If

                    End If

                Next

            End If

        Catch ex As Exception
            ' The whole loop is inside this Try, so one failing file stops the copying of all
            ' later files in the list.
            ErrorLogger.LogError(ex, "BW_CopySubroutine_DoWork")
        End Try

    End Sub

    Private Sub CopyOnlyTheAssociatedFiles(ByVal ListOfFiles As List(Of String))

        Try
            Dim SelectedSaveFolder As New IO.DirectoryInfo(My.Settings.SelectedFolder)

            ' Copy the Associated Subroutine to

            Dim item As String
            Dim AssociatedFileToMove As FileInfo

            Dim LocalPartProgramFileInfo As FileInfo

            Dim WhereToSaveAssociatedFileDirectoryAsString As String
            Dim WhereToSaveAssociatedFileName As String

            Dim WhereToSaveAssociatedFileDirectoryInfo As DirectoryInfo

            Dim LocalCopyFileName As String
            Dim LocalCopyFileInfo As FileInfo
            Dim LocalCopyDirectoryInfo As DirectoryInfo

            Dim RootFolder As String
            Dim SubFolder As String

            ' Nothing is copied when the chosen save folder does not exist or the list is empty.
            If SelectedSaveFolder.Exists AndAlso ListOfFiles.Count > 0 Then

                For Each item In ListOfFiles

                    ' Save File Name
                    AssociatedFileToMove = New FileInfo(item)

                    If AssociatedFileToMove IsNot Nothing Then

                        If AssociatedFileToMove.Exists Then

                            ' The Root Folder Name
                            RootFolder = AssociatedFileToMove.Directory.Root.Name.Substring(0, 1) & " Drive"

                            ' The Sub Folder Names
                            Dim words As String() = AssociatedFileToMove.FullName.Split("\"c)
                            ' For a file at the drive root the loop never runs and SubFolder stays
                            ' Nothing. VB joins Nothing as an empty string, and the doubled
                            ' separator this leaves is collapsed below.
                            SubFolder = Nothing
                            ' This skips the drive part and the file name. For example,
                            ' C:\Reports\Sub\a.txt splits into C:, Reports, Sub, a.txt, so
                            ' SubFolder becomes "Reports\Sub\".
                            For index = 1 To words.Length - 2
                                SubFolder = SubFolder & words(index) & Path.DirectorySeparatorChar
                            Next

                            ' Create the Destination File Path
                            WhereToSaveAssociatedFileDirectoryAsString = SelectedSaveFolder.FullName & Path.DirectorySeparatorChar & _
                                        RootFolder & Path.DirectorySeparatorChar & _
                                        SubFolder

                            WhereToSaveAssociatedFileDirectoryAsString = CollapseDoubledSeparators(WhereToSaveAssociatedFileDirectoryAsString)

                            WhereToSaveAssociatedFileDirectoryInfo = New DirectoryInfo(WhereToSaveAssociatedFileDirectoryAsString)

                            ' -- create the folder if it doesn't exists
                            If Not WhereToSaveAssociatedFileDirectoryInfo.Exists Then
                                WhereToSaveAssociatedFileDirectoryInfo.Create()
                            End If

                            ' -- Then set the Where to save the file.
                            WhereToSaveAssociatedFileName = WhereToSaveAssociatedFileDirectoryInfo.FullName & Path.DirectorySeparatorChar &
                                                           AssociatedFileToMove.Name

                            WhereToSaveAssociatedFileName = CollapseDoubledSeparators(WhereToSaveAssociatedFileName)

                            ' Copy
                            AssociatedFileToMove.CopyTo(WhereToSaveAssociatedFileName, True)
                            Trace.WriteLine("Copy File -- " & AssociatedFileToMove.FullName & " To -- " & WhereToSaveAssociatedFileName)

                        Else

                            ' -- The file is relative to the folder of the part program
                            LocalPartProgramFileInfo = New FileInfo(_partProgram.FullName)

                            ' A relative entry is resolved against the part program's folder.
                            ' _partProgram must be set here, or the exception is logged
                            ' and the remaining entries are not copied.
                            AssociatedFileToMove = New FileInfo(LocalPartProgramFileInfo.DirectoryName & "\" & item)

                            If AssociatedFileToMove.Exists Then

                                ' The relative layout is kept under the save folder, so
                                ' "Sub\x.txt" goes to <SelectedFolder>\Sub\x.txt.
                                LocalCopyFileName = SelectedSaveFolder.FullName & "\" & item
                                LocalCopyFileName = CollapseDoubledSeparators(LocalCopyFileName)

                                LocalCopyFileInfo = New FileInfo(LocalCopyFileName)
                                LocalCopyDirectoryInfo = New DirectoryInfo(LocalCopyFileInfo.DirectoryName)

                                ' -- create the folder if it doesn't exists
                                If Not LocalCopyDirectoryInfo.Exists Then
                                    LocalCopyDirectoryInfo.Create()
                                End If

                                ' Copy
                                AssociatedFileToMove.CopyTo(LocalCopyFileName, True)

                            End If

                        End If

                    End If

                Next
            End If

        Catch ex As Exception
            ' A failure on one entry ends the loop. Entries already copied stay in place.
            ErrorLogger.LogError(ex, "BW_CopyOnlyTheAssociatedFiles")
        End Try

    End Sub

#End Region

#Region " BW_ArchiveFile "

#Region "Associated Reporting Files "

    ''' <summary>
    ''' The Associated Reporting Files are created in the TEMP folder by PC-DMIS.
    ''' This routine finds those associated reporting files and only Zips and copies 
    ''' those files 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub BW_CreatingAssociatedReportsFilesAndCopyToNewFolder()

        ' <---- Handler 
        Try

            ' IsChecked is nullable. An indeterminate (Nothing) state counts as unchecked, so
            ' nothing runs.
            If (Me.StackPanelOnline Is Nothing = False AndAlso Me.cbx_AssociatedReportingFiles.IsChecked) AndAlso Me._commonDocumentsDefault Then

                ' Set the UI to busy and some Animating Effects
                With cbx_AssociatedReportingFiles
                    .Foreground = Brushes.DarkOrange
                    .BorderBrush = Brushes.DarkOrange
                    .Background = Brushes.DarkOrange
                End With

                Storyboard.SetTargetName(_progressAnimation, cbx_AssociatedReportingFiles.Name)
                ' The storyboard is started as controllable on the checkbox so the Stop in the
                ' Finally block can halt it on that same element.
                _busyStoryboard.Begin(cbx_AssociatedReportingFiles, True)

                ' Create a new Background Worker. We need to create a New on every time we create a worker
                BW_CopyAssociatedReportingFiles = New BackgroundWorker()

                ' -- Set the WorkerReportsProgress
                BW_CopyAssociatedReportingFiles.WorkerReportsProgress = True

                ' -- Set the WorkerSupportsCancellation
                BW_CopyAssociatedReportingFiles.WorkerSupportsCancellation = True

                ' Wire the EventHandler to the ReportProgress
                AddHandler BW_CopyAssociatedReportingFiles.ProgressChanged, AddressOf OnWorkerProgressChanged

                ' Wire the EventHandler to the RunWorkCompleted
                AddHandler BW_CopyAssociatedReportingFiles.RunWorkerCompleted, AddressOf OnReportingFilesCompleted

                ' Wire the Event to the DoWork
                AddHandler BW_CopyAssociatedReportingFiles.DoWork, AddressOf CopyReportFiles

                ' Run the Workder
                BW_CopyAssociatedReportingFiles.RunWorkerAsync(cbx_AssociatedReportingFiles)

                ' 
                While BW_CopyAssociatedReportingFiles.IsBusy
                    System.Windows.Forms.Application.DoEvents()
                End While

                ' Then the busy look can be removed.
                If Not Me._hasFailed Then
                    With cbx_AssociatedReportingFiles
                        .Foreground = Brushes.Black
                        .BorderBrush = Brushes.Black
                        .Background = Brushes.Black
                    End With
                End If

            End If

        Catch ex As Exception
            ErrorLogger.LogError(ex, "BW_CreatinfgZipArchive")

        Finally

            ' Stop the Animating Effects
            _busyStoryboard.Stop(cbx_AssociatedReportingFiles)

            ' Set the BW back to Nothing
            Me.BW_CopyAssociatedReportingFiles = Nothing

            ' Clear the Status
            lbl_Status.Content = ""

        End Try

    End Sub

#End Region

#Region "Zip the Files "

    ''' <summary>
    ''' Zips all the Files in the Folder/Directory
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CreateAZipArchive()

        Try

            ' If the Cbx_ is Checked
            If cbx_7ZArchive.IsChecked Then

                Trace.WriteLine("Create_The_.prtz_Compress_File")

                ' Set to Busy
                With cbx_7ZArchive
                    .Foreground = Brushes.DarkOrange
                    .BorderBrush = Brushes.DarkOrange
                    .Background = Brushes.DarkOrange
                End With

                Storyboard.SetTargetName(_progressAnimation, cbx_7ZArchive.Name)
                _busyStoryboard.Begin(cbx_7ZArchive, True)

                ' Create only one instance -- This routine can be call multiples. 
                BW_ArchiveFile = New BackgroundWorker()

                ' Set the WorkerReportsProgress
                BW_ArchiveFile.WorkerReportsProgress = True

                ' Set the WorkerSupportsCancellation
                BW_ArchiveFile.WorkerSupportsCancellation = True

                ' Wire the EventHandler to the ReportProgress
                AddHandler BW_ArchiveFile.ProgressChanged, AddressOf AnimateProgress

                ' Wire the EventHandler to the RunWorkCompleted
                AddHandler BW_ArchiveFile.RunWorkerCompleted, AddressOf OnArchiveCompleted

                ' Wire the Event to the DoWork
                AddHandler BW_ArchiveFile.DoWork, AddressOf RunArchiver

                ' The bar stays indeterminate while zipping, and Maximum is only set when a
                ' command list is loaded.
                With Me.ExportProgressBar
                    .IsIndeterminate = True
                    If _commands IsNot Nothing Then .Maximum = _commands.Count
                    .Value = 0
                End With

                lbl_Status.Content = "Zipping_The_File"

                ' Run the Workder
                BW_ArchiveFile.RunWorkerAsync(cbx_7ZArchive)

                ' 
                While BW_ArchiveFile.IsBusy
                    System.Windows.Forms.Application.DoEvents()
                End While

                ' Then the busy look can be removed.
                If Not Me._archiveFailed Then
                    With cbx_7ZArchive
                        .Foreground = Brushes.Black
                        .BorderBrush = Brushes.Black
                        .Background = Brushes.Black
                    End With
                End If

            End If

        Catch threadEx As Exception
            ErrorLogger.LogError(threadEx, "CreateAZipArchive")
        Finally
            ' This always runs, even on an exception, so the busy animation never keeps going
            ' after the routine returns.
            _busyStoryboard.Stop(cbx_7ZArchive)
            BW_ArchiveFile = Nothing
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' This is the post processing for the IQuest Upload
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RemotePostProcessTheArchive()

        Dim ZipFileNameFileInfo As FileInfo
        Dim PostProcessorFileInfo As FileInfo

        Dim PostProcessorCommand As String
        Dim PostProcessorFileName As String
        Dim ReturnValue As Int32

        Try

            If cbx_7ZArchive.IsChecked Then

                ' Create a file info of the file we are trying to find.
                ZipFileNameFileInfo = New FileInfo(Me._archivePath)

                ' Post-processing needs an existing archive at _archivePath. If none is there,
                ' nothing runs and nothing is logged.
                If ZipFileNameFileInfo IsNot Nothing AndAlso ZipFileNameFileInfo.Exists Then

                    Trace.WriteLine("Post.Processing.File")

                    ' The post processor
                    PostProcessorFileName = CType(Application.Current, Application).GetAssemblyInfo().DirectoryName & "\PostProcess.exe"
                    PostProcessorFileName = CollapseDoubledSeparators(PostProcessorFileName)

                    ' The archive path is quoted so a path with spaces reaches the tool as one
                    ' argument. The tool's own path is handed over apart from it, so spaces in
                    ' that path can't start another program.
                    PostProcessorCommand = PostProcessorFileName & " """ & Me._archivePath & """"

                    Trace.WriteLine("Calling the Post Processor -- " & PostProcessorCommand)

                    PostProcessorFileInfo = New FileInfo(PostProcessorFileName)

                    ' If PostProcess.exe is missing from the application folder, no process
                    ' starts, but "Post Processing Finished" is still logged.
                    If PostProcessorFileInfo IsNot Nothing AndAlso PostProcessorFileInfo.Exists Then
                        ' Process.Start returns as soon as the process starts. ReturnValue is its
                        ' process ID, not an exit code, so "Post Processing Finished" below only
                        ' means the tool was launched.
                        ReturnValue = Process.Start(PostProcessorFileName, """" & Me._archivePath & """").Id
                        Trace.WriteLine("Return -- " & ReturnValue.ToString())
                    End If

                    Trace.WriteLine("Post Processing Finished")

                End If

            End If

        Catch ex As Exception
            ErrorLogger.LogError(ex, "RemotePostProcessTheArchive")
        End Try

    End Sub

#End Region

#End Region

End Class
