' Gathers files for an export and reports progress in the window. It copies the part program's
' subroutine files into a subfolder of the export directory, and copies a given list of files into
' the user's selected folder under a tree that mirrors each file's drive and folders. Report-file
' copying and archive creation each run on a new BackgroundWorker while the UI thread pumps
' messages until the worker ends. Each of those two steps marks its checkbox orange and starts a
' storyboard, turns the box green unless a failure flag is set, then stops the storyboard and
' drops the worker in Finally. RemotePostProcessTheArchive acts only when a file exists at
' _archivePath.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports Resources

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ' Copies the subroutine files of the part program into the export folder
    Public Sub CopyTheSubroutineFiles()
        ' Any exception, whether from the registry read or a file copy, is logged and ends the
        ' loop, so files after the failing one are not copied.
        Try
            Dim currentFolder As String = Nothing
            Dim programFolder As String = Nothing
            ' The registry value read from this key is the user folder used as a search location.
            ' GetValue yields Nothing when the value is absent, so that search then looks in no
            ' real folder.
            Dim registryKey As String = StringTable.GetString(4340) & _pcdInfo.PCDRegistrySubkey & StringTable.GetString(4422)
            registryKey = registryKey.Replace(StringTable.GetString(4440), StringTable.GetString(4448))
            Dim userFolder As String = CStr(My.Computer.Registry.GetValue(registryKey, StringTable.GetString(4454), Nothing))
            If _fileNames.Count > 0 Then
                Dim searchFolder As String = Nothing
                ' The program folder is set only when the current-directory option is on and a
                ' part program is loaded; otherwise currentFolder stays Nothing.
                If _pcdInfo.PCDSearchOptions.RecallAlignment_SearchesInCurrentDirectory AndAlso _partProgram IsNot Nothing Then
                    Dim programFile As New FileInfo(_partProgram.FullName)
                    If programFile IsNot Nothing Then
                        programFolder = programFile.DirectoryName
                    End If
                End If
                currentFolder = programFolder

                For Each fileName As String In _fileNames
                    ' The export subfolder is rebuilt and created on demand for each name, so a
                    ' missing export tree is made before the first copy.
                    Dim exportFolder As String = _exportDirectory.FullName & StringTable.GetString(4516)
                    exportFolder = Replace(exportFolder, StringTable.GetString(4546), StringTable.GetString(4554))
                    Dim exportDir As New DirectoryInfo(exportFolder)
                    If Not exportDir.Exists Then
                        exportDir.Create()
                    End If

                    Dim subroutineFile As New FileInfo(fileName)
                    ' A name that resolves as given is copied directly with overwrite on. Only
                    ' names that do not resolve go through the option-driven folder search below.
                    If subroutineFile.Exists Then
                        subroutineFile.CopyTo(exportFolder & subroutineFile.Name, True)
                    Else
                        ' Current directory on without the user directory, with or without the
                        ' "first" flag, uses only the current folder.
                        If _pcdInfo.PCDSearchOptions.RecallAlignment_SearchesInCurrentDirectory And Not _pcdInfo.PCDSearchOptions.RecallAlignment_SearchesInUserDirectory Then
                            searchFolder = currentFolder
                        ElseIf _pcdInfo.PCDSearchOptions.RecallAlignment_SearchesInUserDirectory And Not _pcdInfo.PCDSearchOptions.RecallAlignment_SearchesInCurrentDirectory Then
                            searchFolder = userFolder
                        ElseIf _pcdInfo.PCDSearchOptions.RecallAlignment_SearchesInCurrentDirectory And _pcdInfo.PCDSearchOptions.RecallAlignment_SearchesInUserDirectory Then
                            ' With both options on and the "first" flag set, the current folder is
                            ' probed first. For example, a file absent from the program folder
                            ' makes the search fall back to the user folder.
                            If _pcdInfo.PCDSearchOptions.RecallAlignment_SearchesInCurrentDirectoryFirst Then
                                searchFolder = currentFolder
                                Dim firstPath As String = searchFolder & StringTable.GetString(4560) & fileName
                                firstPath = Replace(firstPath, StringTable.GetString(4566), StringTable.GetString(4574))
                                Dim firstFile As New FileInfo(firstPath)
                                If Not firstFile.Exists Then
                                    searchFolder = userFolder
                                End If
                            Else
                                searchFolder = userFolder
                            End If
                        Else
                            ' With neither option set, the document files folder from _pcdInfo is
                            ' searched instead.
                            searchFolder = _pcdInfo.PCDDocumentFilesFolder
                        End If

                        ' If the file is not in the chosen folder either, it is skipped without
                        ' any log entry.
                        Dim foundPath As String = searchFolder & StringTable.GetString(4580) & fileName
                        foundPath = Replace(foundPath, StringTable.GetString(4586), StringTable.GetString(4594))
                        Dim foundFile As New FileInfo(foundPath)
                        If foundFile.Exists Then
                            foundFile.CopyTo(exportFolder & foundFile.Name, True)
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ErrorLogger.LogError(ex, StringTable.GetString(4600))
        End Try
    End Sub

    ' Copies the given files into the selected folder, re-creating their folder structure
    Private Sub CopySelectedFiles(ListOfFiles As List(Of String))
        Try
            ' Nothing is copied when the selected folder does not exist or the list is empty.
            Dim destinationFolder As New DirectoryInfo(My.Settings.SelectedFolder)
            If destinationFolder.Exists AndAlso ListOfFiles.Count > 0 Then
                For Each fileName As String In ListOfFiles
                    Dim sourceFile As New FileInfo(fileName)
                    If sourceFile IsNot Nothing Then
                        If sourceFile.Exists Then
                            ' Only the first character of the root name is kept, for example "C"
                            ' from "C:\", and a fixed suffix is added.
                            Dim drive As String = sourceFile.Directory.Root.Name.Substring(0, 1) & StringTable.GetString(4648)
                            Dim parts() As String = sourceFile.FullName.Split("\"c)
                            Dim subPath As String = Nothing
                            ' Index 0 (the drive) and the last element (the file name) are
                            ' skipped. For example, "C:\Data\Run\a.txt" splits into C:, Data, Run,
                            ' a.txt, and subPath joins Data and Run.
                            For i As Integer = 1 To parts.Length - 2
                                subPath = subPath & parts(i) & StringTable.GetString(4662)
                            Next
                            ' Placing each file under its drive letter and original folders keeps
                            ' files with the same name from different sources apart.
                            Dim targetPath As String = destinationFolder.FullName & StringTable.GetString(4668) & drive & StringTable.GetString(4674) & subPath
                            targetPath = Replace(targetPath, StringTable.GetString(4680), StringTable.GetString(4688))
                            Dim targetFolder As New DirectoryInfo(targetPath)
                            If Not targetFolder.Exists Then
                                targetFolder.Create()
                            End If
                            Dim targetFile As String = targetFolder.FullName & StringTable.GetString(4694) & sourceFile.Name
                            targetFile = Replace(targetFile, StringTable.GetString(4700), StringTable.GetString(4708))
                            sourceFile.CopyTo(targetFile, True)
                            Trace.WriteLine(StringTable.GetString(4714) & sourceFile.FullName & StringTable.GetString(4728) & targetFile)
                        Else
                            ' A name that does not exist as given is treated as relative to the
                            ' part program's folder. With no part program loaded, this line
                            ' throws, and the Catch logs it and ends the loop.
                            Dim programFile As New FileInfo(_partProgram.FullName)
                            sourceFile = New FileInfo(programFile.DirectoryName & StringTable.GetString(4740) & fileName)
                            If sourceFile.Exists Then
                                ' The relative name is kept under the selected folder, so its
                                ' subfolders are recreated before copying.
                                Dim relativeTarget As String = destinationFolder.FullName & StringTable.GetString(4746) & fileName
                                relativeTarget = Replace(relativeTarget, StringTable.GetString(4752), StringTable.GetString(4760))
                                Dim relativeFile As New FileInfo(relativeTarget)
                                Dim relativeFolder As New DirectoryInfo(relativeFile.DirectoryName)
                                If Not relativeFolder.Exists Then
                                    relativeFolder.Create()
                                End If
                                sourceFile.CopyTo(relativeTarget, True)
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            ErrorLogger.LogError(ex, StringTable.GetString(4766))
        End Try
    End Sub

    ' Copies the associated reporting files in background
    Private Sub StartCopyWorker()
        Try
            ' The copy runs only when the online panel is enabled, the box is checked and
            ' _commonDocumentsDefault is true. Otherwise the method goes straight to Finally.
            If StackPanelOnline.IsEnabled AndAlso cbx_AssociatedReportingFiles.IsChecked AndAlso _commonDocumentsDefault Then
                With cbx_AssociatedReportingFiles
                    .Foreground = Brushes.Orange
                    .Background = Brushes.Orange
                    .BorderBrush = Brushes.Orange
                End With
                _progressAnimation.From = cbx_AssociatedReportingFiles.Opacity
                ' The storyboard is begun as controllable so that the Stop call in Finally can
                ' halt it.
                _busyStoryboard.Begin(cbx_AssociatedReportingFiles, True)
                ' A fresh worker is made on each call, with the checkbox passed as the DoWork
                ' argument.
                _copyWorker = New BackgroundWorker()
                _copyWorker.WorkerReportsProgress = True
                _copyWorker.WorkerSupportsCancellation = True
                AddHandler _copyWorker.ProgressChanged, AddressOf OnWorkerProgressChanged
                AddHandler _copyWorker.RunWorkerCompleted, AddressOf OnCopyCompleted
                AddHandler _copyWorker.DoWork, AddressOf CopyReportFiles
                _copyWorker.RunWorkerAsync(cbx_AssociatedReportingFiles)
                ' The method blocks here until the worker ends. DoEvents keeps processing this
                ' thread's pending messages, so the window stays responsive and the worker's
                ' progress and completion callbacks can run.
                While _copyWorker.IsBusy
                    System.Windows.Forms.Application.DoEvents()
                End While
                ' The box turns green only when _hasFailed is False after the worker ends;
                ' otherwise it keeps its orange colours.
                If Not _hasFailed Then
                    With cbx_AssociatedReportingFiles
                        .Foreground = Brushes.Green
                        .Background = Brushes.Green
                        .BorderBrush = Brushes.Green
                    End With
                End If
            End If
        Catch ex As Exception
            ErrorLogger.LogError(ex, StringTable.GetString(4850))
        Finally
            ' This cleanup runs on every path, including when the conditions skipped the copy. It
            ' stops the animation, clears the worker field and empties the status label.
            _busyStoryboard.Stop(cbx_AssociatedReportingFiles)
            _copyWorker = Nothing
            lbl_Status.Content = ""
        End Try
    End Sub

    ' Creates the compressed archive in background
    Public Sub CreateAZipArchive()
        Try
            Dim archiveFiles As New List(Of String)
            If cbx_7ZArchive.IsChecked Then
                Trace.WriteLine(StringTable.GetString(4916))
                With cbx_7ZArchive
                    .Foreground = Brushes.Orange
                    .Background = Brushes.Orange
                    .BorderBrush = Brushes.Orange
                End With
                _progressAnimation.From = cbx_7ZArchive.Opacity
                _busyStoryboard.Begin(cbx_7ZArchive, True)
                _statusWorker = New BackgroundWorker()
                _statusWorker.WorkerReportsProgress = True
                _statusWorker.WorkerSupportsCancellation = True
                AddHandler _statusWorker.ProgressChanged, AddressOf AnimateProgress
                AddHandler _statusWorker.RunWorkerCompleted, AddressOf OnArchiveCompleted
                AddHandler _statusWorker.DoWork, AddressOf RunArchiver
                ' The bar's maximum follows the number of commands when _commands is set;
                ' otherwise it keeps its previous maximum.
                With ExportProgressBar
                    .IsEnabled = True
                    If _commands IsNot Nothing Then
                        .Maximum = _commands.Count
                    End If
                    .Value = 0
                End With
                lbl_Status.Content = StringTable.GetString(4970)
                _statusWorker.RunWorkerAsync(cbx_7ZArchive)
                ' The method blocks here, pumping messages, until the archiver worker ends, the
                ' same way the report copy does.
                While _statusWorker.IsBusy
                    System.Windows.Forms.Application.DoEvents()
                End While
                ' Green only if _archiveFailed is False once the worker has ended.
                If Not _archiveFailed Then
                    With cbx_7ZArchive
                        .Foreground = Brushes.Green
                        .Background = Brushes.Green
                        .BorderBrush = Brushes.Green
                    End With
                End If
            End If
        Catch ex As Exception
            ErrorLogger.LogError(ex, StringTable.GetString(5018))
        Finally
            ' The storyboard is always stopped and the worker field cleared, even when the archive
            ' box was unchecked.
            _busyStoryboard.Stop(cbx_7ZArchive)
            _statusWorker = Nothing
        End Try
    End Sub

    ' Runs the post-processor on the created archive
    Public Sub RemotePostProcessTheArchive()
        Try
            If cbx_7ZArchive.IsChecked Then
                ' Nothing runs unless a file exists at _archivePath.
                Dim archiveFile As New FileInfo(_archivePath)
                If archiveFile IsNot Nothing Then
                    If archiveFile.Exists Then
                        Trace.WriteLine(StringTable.GetString(5056))
                        ' The processor is looked for next to the application's assembly.
                        Dim processorPath As String = CType(Application.Current, Application).GetAssemblyInfo().DirectoryName & StringTable.GetString(5232)
                        processorPath = processorPath.Replace(StringTable.GetString(5290), StringTable.GetString(5298))
                        ' The command line is the processor path, then fixed text, the archive
                        ' path and more fixed text.
                        Dim command As String = processorPath & StringTable.GetString(5304) & _archivePath & StringTable.GetString(5312)
                        Trace.WriteLine(StringTable.GetString(5318) & command)
                        Dim processorFile As New FileInfo(processorPath)
                        If processorFile IsNot Nothing Then
                            If processorFile.Exists Then
                                ' With Wait set to False, Shell returns as soon as the process
                                ' starts, giving its process ID, and the timeout argument has no
                                ' effect.
                                Dim processId As Integer = Shell(command, AppWinStyle.NormalFocus, False, -1)
                                Trace.WriteLine(StringTable.GetString(5390) & processId.ToString())
                            End If
                        End If
                        ' This trace line is written whether or not the processor was found and
                        ' started.
                        Trace.WriteLine(StringTable.GetString(5414))
                    End If
                End If
            End If
        Catch ex As Exception
            ErrorLogger.LogError(ex, StringTable.GetString(5486))
        End Try
    End Sub

End Class
