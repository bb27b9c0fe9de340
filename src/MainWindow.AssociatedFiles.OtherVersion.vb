' Copies the files that part programs depend on into the user document files folder.
' CopyAllPPAssociatedFiles hides and fades out the associated-files check box, then runs a
' BackgroundWorker wired to the copierBGW handlers. It pumps messages until the worker finishes
' and restores the check box unless the copy was cancelled. CopyTheProbeFiles and
' CopyTheAlignmentFiles each walk a list of file names and pick a source folder from the search
' options in _PCDInfo: the folder of _partProgram, a folder read from the registry, or the PCD
' document files folder. They copy each source that exists over any file of the same name in
' _userDocumentFilesFolder.
Imports System.Windows.Forms
Imports PCDInfoNS
Imports System.ComponentModel
Imports System.IO
Imports Microsoft.Win32
Imports System.Windows.Media.Animation

Partial Public Class MainWindow
    Inherits System.Windows.Window

#Region "Online Variables"
    ''' <summary>
    ''' Destination folder for both copy methods; each file name is appended to its FullName.
    ''' </summary>
    Private _userDocumentFilesFolder As DirectoryInfo
    ''' <summary>
    ''' Probe file names walked by CopyTheProbeFiles; each entry is used both as the source name and
    ''' as the destination name.
    ''' </summary>
    Private _listOfPPFiles As List(Of String)
    Private _listOfAlignmentFiles As List(Of String)
    ''' <summary>
    ''' Created fresh on each run of CopyAllPPAssociatedFiles and set back to Nothing in its Finally
    ''' block, so it is only non-Nothing while a copy is in progress.
    ''' </summary>
    Private _associatedFileCopierBGW As BackgroundWorker
    ''' <summary>
    ''' Read after the worker finishes; when True, the check box is left disabled, unchecked and
    ''' collapsed instead of being restored.
    ''' </summary>
    Private _associatedFileCopierBGWCancelled As Boolean
    Private _cbx_AFStoryboard As Storyboard
    ''' <summary>
    ''' Its From is reset to the check box's current opacity on each run, so the fade starts from
    ''' wherever the box is.
    ''' </summary>
    Private _cbx_AFAnimate_FadeOut As DoubleAnimation
#End Region

#Region "Controls"
#End Region

#Region "Online Code"
    Public Sub CopyAllPPAssociatedFiles()
        Try
            ' IsChecked is a nullable Boolean, so an indeterminate (Nothing) check box skips the
            ' copy just like an unchecked one.
            If StackPanelOnline.IsEnabled AndAlso cbx_AssociatedFiles.IsChecked Then
                With cbx_AssociatedFiles
                    .IsEnabled = False
                    .IsChecked = False
                    .Visibility = Windows.Visibility.Collapsed
                End With

                ' Setup the fade out animation.
                _cbx_AFAnimate_FadeOut.From = cbx_AssociatedFiles.Opacity

                ' Start the fade out animation of the check box.
                _cbx_AFStoryboard.Begin(cbx_AssociatedFiles, True)

                ' Setup the background worker.
                _associatedFileCopierBGW = New BackgroundWorker

                ' A new worker is wired up on each run, so handlers never pile up on a reused
                ' instance.
                With _associatedFileCopierBGW
                    .WorkerReportsProgress = True
                    .WorkerSupportsCancellation = True
                    AddHandler .ProgressChanged, AddressOf copierBGW_ProgressChanged
                    AddHandler .RunWorkerCompleted, AddressOf copierBGW_RunWorkerCompleted
                    AddHandler .DoWork, AddressOf copierBGW_DoWork
                End With

                ' Maximum is set to the part program count even though the bar starts
                ' indeterminate; the Finally block always clears IsIndeterminate, on success,
                ' cancel or error.
                With PGB
                    .IsIndeterminate = True
                    .Maximum = _commands.PartProgramCount
                    .Value = 0
                End With

                lbl_Status.Content = LPC_RESOURCES.StatusCopyingAssociatedFiles

                ' The check box itself is passed as the worker's argument.
                _associatedFileCopierBGW.RunWorkerAsync(cbx_AssociatedFiles)

                ' Keep processing messages while the background worker is working.
                While _associatedFileCopierBGW.IsBusy
                    ' The worker's completion is posted back to this UI thread, and IsBusy only
                    ' turns False once that posted callback runs, so without this message pumping
                    ' the loop would never end and the window would freeze.
                    System.Windows.Forms.Application.DoEvents()
                End While

                ' If the copy was not cancelled, then restore the check box to its previous state.
                If Not _associatedFileCopierBGWCancelled Then
                    ' Put the check box back as it was before the copy began, since it was
                    ' disabled, unchecked and collapsed above.
                    With cbx_AssociatedFiles
                        .IsEnabled = True
                        .IsChecked = True
                        .Visibility = Windows.Visibility.Visible
                    End With
                End If
            End If

        Catch ex As Exception
            ' Any failure while setting up or waiting is reported here; the Finally block still
            ' resets the progress bar, drops the worker and removes the storyboard.
            handleException(ex, LPC_RESOURCES.ErrorCopyingAssociatedPPFiles)
        Finally
            PGB.IsIndeterminate = False
            _associatedFileCopierBGW = Nothing
            ' Stop the check box animation
            _cbx_AFStoryboard.Remove(cbx_AssociatedFiles)
        End Try
    End Sub

    ''' <summary>
    ''' Chooses the folder to copy each probe from according to the LoadProbe search options.
    ''' Current folder only gives the part program's folder. User folder only gives the registry
    ''' probe folder. With both set and current-first on, the part program's folder is used if the
    ''' file is there, otherwise the registry folder. With both set and current-first off, the
    ''' registry folder is used with no check. With neither set, the PCD document files folder is
    ''' used.
    ''' </summary>
    Public Sub CopyTheProbeFiles()
        Try
            Debug.WriteLine("Copying the probe files.")
            Dim defaultProbeFolderPath As String = Nothing
            Dim currentDirectoryPath As String = Nothing
            Dim mainPCDMISInstallFolder As String = LPC_RESOURCES.InfoC &
                                                    _PCDInfo.PCDRegistrySubkey &
                                                    LPC_RESOURCES.InstallFolderReg
            ' Joining the three pieces can double a separator; for example "A\\B" becomes "A\B"
            ' before the registry is read.
            mainPCDMISInstallFolder = mainPCDMISInstallFolder.Replace("\\", "\")

            ' Registry.GetValue returns the given default, Nothing, when the value name is absent.
            Dim userProbeFolderPath As String = CStr(My.Computer.Registry.GetValue(mainPCDMISInstallFolder, LPC_RESOURCES.ProbeFolderName, Nothing))
            Dim copyFromFile As FileInfo

            ' An empty list copies nothing; a list that is Nothing throws and ends in
            ' handleException.
            If _listOfPPFiles.Count > 0 Then
                Dim currentProbeFolder As String = Nothing

                ' The part program's folder is looked up once before the loop; with none of the
                ' three current-directory options set, or no open part program,
                ' currentDirectoryPath stays Nothing.
                If _PCDInfo.PCDSearchOptions.LoadProbe_SearchesInCurrentDirectory Or
                   _PCDInfo.PCDSearchOptions.RecallAlignment_SearchesInCurrentDirectory Or
                   _PCDInfo.PCDSearchOptions.Subroutine_SearchesInCurrentDirectory Then
                    If _partProgram IsNot Nothing Then
                        Dim currentPPFile As New FileInfo(_partProgram.FullName)
                        Dim currentDirectory As New DirectoryInfo(currentPPFile.DirectoryName)
                        currentDirectoryPath = currentDirectory.FullName
                    End If
                End If


                ' The Try wraps the whole loop, so an exception on one file stops the copying of
                ' every file after it.
                For Each currentPP In _listOfPPFiles
                    'Make the full path to the file in the user folder
                    Dim copyToFolderAbsoluteFilePath As String = _userDocumentFilesFolder.FullName & "\" & currentPP
                    copyToFolderAbsoluteFilePath = CollapseDoubledSeparators(copyToFolderAbsoluteFilePath)


                    ' The first branch handles the current directory without the user directory,
                    ' with or without current-directory-first.
                    If _PCDInfo.PCDSearchOptions.LoadProbe_SearchesInCurrentDirectory And
                       Not _PCDInfo.PCDSearchOptions.LoadProbe_SearchesInUserDirectory Then
                        currentProbeFolder = currentDirectoryPath

                    ElseIf _PCDInfo.PCDSearchOptions.LoadProbe_SearchesInUserDirectory And
                       Not _PCDInfo.PCDSearchOptions.LoadProbe_SearchesInCurrentDirectory Then
                        currentProbeFolder = userProbeFolderPath

                    ElseIf _PCDInfo.PCDSearchOptions.LoadProbe_SearchesInCurrentDirectory And
                           _PCDInfo.PCDSearchOptions.LoadProbe_SearchesInUserDirectory Then
                        ' Only this branch checks that the file exists before settling on a
                        ' folder.
                        If _PCDInfo.PCDSearchOptions.LoadProbe_SearchesInCurrentDirectoryFirst Then
                            'Path to currentPP
                            currentProbeFolder = currentDirectoryPath
                            Dim testProbeFilePath As String = currentProbeFolder & "\" & currentPP
                            testProbeFilePath = CollapseDoubledSeparators(testProbeFilePath)
                            Dim testProbeFile As New FileInfo(testProbeFilePath)

                            'If the current program's folder doesn't have the probe in it, use the user probe folder
                            If Not testProbeFile.Exists Then
                                currentProbeFolder = userProbeFolderPath
                            End If
                        Else
                            'Path to userDocProbe
                            currentProbeFolder = userProbeFolderPath
                        End If

                    Else
                        ' With neither option set, this reads from the documents folder.
                        currentProbeFolder = _PCDInfo.PCDDocumentFilesFolder
                    End If

                    'Combine the probe folder with the probe name
                    defaultProbeFolderPath = currentProbeFolder & "\" & currentPP
                    defaultProbeFolderPath = CollapseDoubledSeparators(defaultProbeFolderPath)

                    'Use the path to get the file
                    copyFromFile = New FileInfo(defaultProbeFolderPath)

                    ' A source that does not exist is skipped silently, and the existing
                    ' destination file is then left as it is.
                    If copyFromFile.Exists Then
                        ' Overwrite is True, so a file already in the user folder is replaced.
                        copyFromFile.CopyTo(copyToFolderAbsoluteFilePath, True)
                        Debug.WriteLine("Copied " & copyFromFile.FullName & " to " & copyToFolderAbsoluteFilePath)
                    End If
                Next
            End If


        Catch ex As Exception
            handleException(ex, LPC_RESOURCES.ErrorCopytheProbeFiles)
        End Try
    End Sub

    ''' <summary>
    ''' Mirrors CopyTheProbeFiles for alignment files, but uses the RecallAlignment options and the
    ''' registry alignments folder. The part program's folder is found only when
    ''' RecallAlignment_SearchesInCurrentDirectory is set.
    ''' </summary>
    Public Sub CopyTheAlignmentFiles()
        Try
            Debug.WriteLine("Copying the alignment files.")
            Dim defaultAlignFolderPath As String = Nothing
            Dim currentDirectoryPath As String = Nothing
            Dim mainPCDMISInstallFolder As String = LPC_RESOURCES.InfoC &
                                                    _PCDInfo.PCDRegistrySubkey &
                                                    LPC_RESOURCES.InstallFolderReg

            mainPCDMISInstallFolder = mainPCDMISInstallFolder.Replace("\\", "\")

            Dim userAlignFolderPath As String = CStr(My.Computer.Registry.GetValue(mainPCDMISInstallFolder, LPC_RESOURCES.AlignmentsFolderName, Nothing))

            ' An empty list copies nothing; a list that is Nothing throws and ends in
            ' handleException.
            If _listOfAlignmentFiles.Count > 0 Then
                Dim currentAlignFolderPath As String = Nothing

                ' Unlike the probe copy, only the alignment current-directory option causes the
                ' part program's folder to be looked up here.
                If _PCDInfo.PCDSearchOptions.RecallAlignment_SearchesInCurrentDirectory Then
                    If _partProgram IsNot Nothing Then
                        Dim currentPPFile As New FileInfo(_partProgram.FullName)
                        If currentPPFile IsNot Nothing Then
                            currentDirectoryPath = currentPPFile.DirectoryName
                        End If
                    End If
                End If


                For Each currentPP In _listOfAlignmentFiles
                    Dim copyFromFile As FileInfo
                    'Make the full path to the file in the user folder
                    Dim copyToFolderAbsoluteFilePath As String = _userDocumentFilesFolder.FullName & "\" & currentPP
                    copyToFolderAbsoluteFilePath = CollapseDoubledSeparators(copyToFolderAbsoluteFilePath)


                    If _PCDInfo.PCDSearchOptions.RecallAlignment_SearchesInCurrentDirectory And
                       Not _PCDInfo.PCDSearchOptions.RecallAlignment_SearchesInUserDirectory Then
                        currentAlignFolderPath = currentDirectoryPath

                    ElseIf _PCDInfo.PCDSearchOptions.RecallAlignment_SearchesInUserDirectory And
                       Not _PCDInfo.PCDSearchOptions.RecallAlignment_SearchesInCurrentDirectory Then
                        currentAlignFolderPath = userAlignFolderPath

                    ElseIf _PCDInfo.PCDSearchOptions.RecallAlignment_SearchesInCurrentDirectory And
                           _PCDInfo.PCDSearchOptions.RecallAlignment_SearchesInUserDirectory Then
                        ' When both folders are searched and current-first is on, the part
                        ' program's folder wins only if the file exists there; otherwise the
                        ' registry alignments folder is used.
                        If _PCDInfo.PCDSearchOptions.RecallAlignment_SearchesInCurrentDirectoryFirst Then
                            'Path to currentPP
                            currentAlignFolderPath = currentDirectoryPath
                            Dim testAlignFilePath As String = currentAlignFolderPath & "\" & currentPP
                            testAlignFilePath = CollapseDoubledSeparators(testAlignFilePath)
                            Dim testAlignFile As New FileInfo(testAlignFilePath)

                            'If the current program's folder doesn't have the alignment in it, use the user alignment folder
                            If Not testAlignFile.Exists Then
                                currentAlignFolderPath = userAlignFolderPath
                            End If
                        Else
                            'Path to the user alignment folder
                            currentAlignFolderPath = userAlignFolderPath
                        End If

                    Else
                        'Path to documents
                        currentAlignFolderPath = _PCDInfo.PCDDocumentFilesFolder
                    End If

                    defaultAlignFolderPath = currentAlignFolderPath & "\" & currentPP
                    defaultAlignFolderPath = CollapseDoubledSeparators(defaultAlignFolderPath)
                    copyFromFile = New FileInfo(defaultAlignFolderPath)

                    ' Missing sources are skipped; existing destination files are overwritten.
                    If copyFromFile.Exists Then
                        copyFromFile.CopyTo(copyToFolderAbsoluteFilePath, True)
                        Debug.WriteLine("Copied " & copyFromFile.FullName & " to " & copyToFolderAbsoluteFilePath)
                    End If
                Next
            End If

        Catch ex As Exception
            handleException(ex, LPC_RESOURCES.ErrorCopytheAlignmentFiles)
        End Try
    End Sub
#End Region

End Class
