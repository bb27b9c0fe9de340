' Copies selected groups of program data into subfolders of a collection folder, with one routine
' per checkbox: setup files, user files, the common documents folder, log files named in the
' registry, a reporting folder and the active part program. Each routine does work only if its
' checkbox is ticked. It then unticks and disables the box, starts the fade storyboard on it,
' copies, and on success ticks and enables the box again, so a box left unticked and disabled
' marks a step that threw or found nothing. All destinations lie under mDirectoryInfo and all
' sources come from mPCDInfo, so both must be set before any routine is called. The last two
' routines hand the copy to a BackgroundWorker and wait on it, pumping UI messages, then read a
' completion flag.
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.ComponentModel
Imports Microsoft.Win32
Imports PCDInfoNS

Partial Public Class MainWindow

    Inherits Window


#Region "Global Objects & Variables"

    ''' <summary>
    ''' Source of every folder path, the 64-bit flag and the registry subkey used below; if it is
    ''' Nothing when a routine runs, the dereference throws and that routine ends in its Catch
    ''' block.
    ''' </summary>
    Dim mPCDInfo As PCDInfo

    ''' <summary>
    ''' The DirectoryInfo is used to point to the just created folder. This
    ''' is used for the Copy process of the files and folders.
    ''' </summary>
    Dim mDirectoryInfo As DirectoryInfo

    ''' <summary>
    ''' Worker for the reporting-folder copy; a fresh instance is made on each call and the field is
    ''' cleared in Finally, so it is Nothing whenever that copy is not in progress.
    ''' </summary>
    Dim WorkerMakeCollect As BackgroundWorker

    Dim MakeCollect_Online As BackgroundWorker


    ''' <summary>
    ''' The Bool is only to indicate whether the copy procedure is finished successfull
    ''' or whether the window was closed.
    ''' </summary>
    Dim mPCDCopyFinished As Boolean

    ''' <summary>
    ''' Read after the online worker has ended: while False, CopyTheCurrentPartProgramm re-ticks and
    ''' re-enables cbx_ActivePP; nothing in this file assigns it.
    ''' </summary>
    Dim mOnline_PCDCopyFinished As Boolean
    ''' <summary>
    ''' Gates CopyTheCommonDocumentsFolder, which runs only when this is True as well as its
    ''' checkbox being ticked; this file only reads it.
    ''' </summary>
    Dim mOnline_PCDCopyStillRunning As Boolean

    ''' <summary>
    ''' Fade out animation
    ''' </summary>
    ''' <remarks>
    ''' Used to fade out the Control UserControl when the process output window is visible.
    ''' </remarks>
    Dim mAniFadeOut As Storyboard

    ''' <summary>
    ''' The animation clock
    ''' </summary>
    Dim mAniClock As DoubleAnimation

#End Region


    ''' <summary>
    ''' Copies the top-level files of the setup files folder into a subfolder of mDirectoryInfo,
    ''' overwriting same-named files; GetFiles is not recursive, so subfolders of the source are not
    ''' copied.
    ''' </summary>
    Public Sub CopyTheCalibrationAndSetupFiles()

        Try
            WriteInfoData(Localization.Language.GetString(Localization.LngKey.key1914))

            ' 1. Step
            ' If checked: Copy PCDMIS, if an PDMIS Version exist
            If cbx_CollectTheDatFiles.IsChecked Then

                ' Unticking and disabling the box marks it busy; if an exception skips the restore
                ' below, it stays in that state as a visible sign that the step failed.
                cbx_CollectTheDatFiles.IsChecked = False
                cbx_CollectTheDatFiles.IsEnabled = False
                cbx_CollectTheDatFiles.Foreground = New SolidColorBrush(Colors.LightSteelBlue)

                ' mAniClock is shared by every routine, so it is re-pointed at this checkbox by
                ' name before Begin, which resolves the target when the storyboard starts.
                Storyboard.SetTargetName(mAniClock, cbx_CollectTheDatFiles.Name)
                ' Begun as controllable so that the Stop call in Finally can halt it on this same
                ' checkbox.
                mAniFadeOut.Begin(cbx_CollectTheDatFiles, True)

                PGB.IsIndeterminate = True
                ' Applying a new DoubleAnimation with no From or To replaces any animation still
                ' running on the bar's Value while the bar is indeterminate.
                PGB.BeginAnimation(Primitives.RangeBase.ValueProperty, New DoubleAnimation)

                ' CreateSubdirectory returns the folder even if it already exists, so a repeated
                ' run reuses the same destination and overwrites its files.
                Dim mainFolderinfo As DirectoryInfo = mDirectoryInfo.CreateSubdirectory(Localization.Language.GetString(Localization.LngKey.key2098))
                If mainFolderinfo.Exists = True Then

                    ' Clearing attributes on files already in the destination lets the overwriting
                    ' CopyTo succeed; a read-only target would otherwise make the copy throw and
                    ' abort the whole step.
                    For Each files As FileInfo In mainFolderinfo.GetFiles("*")

                        ' 1. Remove the read only Attribut from the files
                        File.SetAttributes(files.FullName, FileAttributes.Normal)

                    Next


                    Dim sourceFile As FileInfo = New FileInfo(mPCDInfo.PCDSetupFilesFolder)

                    If sourceFile IsNot Nothing Then

                        Dim dirSource As DirectoryInfo = New DirectoryInfo(mPCDInfo.PCDSetupFilesFolder)

                        If dirSource IsNot Nothing Then
                            ' Copy the files to the new Location
                            Dim arr As FileInfo() = dirSource.GetFiles("*")
                            For Each sourcefilearray As FileInfo In arr

                                ' The destination is the folder path, then the string for key2148,
                                ' then only the source file name, so every file lands directly in
                                ' mainFolderinfo.
                                Dim new_Path As String = mainFolderinfo.FullName & Localization.Language.GetString(Localization.LngKey.key2148) & sourcefilearray.Name

                                sourcefilearray.CopyTo(new_Path, True)

                                ' Each copied file is logged with its source and destination, so
                                ' the info log lists exactly what was collected.
                                WriteInfoData(Localization.Language.GetString(Localization.LngKey.key2154) & sourcefilearray.FullName & Localization.Language.GetString(Localization.LngKey.key2168) & new_Path)

                            Next
                        End If
                    End If

                End If

                ' Reached only when nothing threw, so re-ticking here signals success, even when
                ' the source folder held no files.
                cbx_CollectTheDatFiles.IsChecked = True
                cbx_CollectTheDatFiles.Foreground = New SolidColorBrush(Colors.LightSteelBlue)
                cbx_CollectTheDatFiles.IsEnabled = True

            End If

        Catch ex As Exception
            ' Errors are logged rather than rethrown, so the caller can go on to the next step
            ' while this checkbox stays unticked and disabled.
            WriteErrorData(ex, Localization.Language.GetString(Localization.LngKey.key2180))

        Finally
            ' Runs on success and failure alike, so neither the indeterminate bar nor the fade
            ' stays active after the step.
            PGB.IsIndeterminate = False
            mAniFadeOut.Stop(cbx_CollectTheDatFiles)
        End Try

    End Sub


    ''' <summary>
    ''' Same flow as CopyTheCalibrationAndSetupFiles, applied to the user files folder: top-level
    ''' files only, destination files made writable first, overwrite on copy.
    ''' </summary>
    Public Sub CopyTheUserFiles()

        Try
            WriteInfoData(Localization.Language.GetString(Localization.LngKey.key2246))

            ' 2. Step
            ' If checked: Copy the user files
            If cbx_CollectTheUserFiles.IsChecked Then
                cbx_CollectTheUserFiles.IsChecked = False
                cbx_CollectTheUserFiles.IsEnabled = False
                cbx_CollectTheUserFiles.Foreground = New SolidColorBrush(Colors.LightSteelBlue)

                Storyboard.SetTargetName(mAniClock, cbx_CollectTheUserFiles.Name)
                mAniFadeOut.Begin(cbx_CollectTheUserFiles, True)

                PGB.IsIndeterminate = True
                PGB.BeginAnimation(Primitives.RangeBase.ValueProperty, New DoubleAnimation)

                Dim mainFolderinfo As DirectoryInfo = mDirectoryInfo.CreateSubdirectory(Localization.Language.GetString(Localization.LngKey.key2400))
                If mainFolderinfo.Exists = True Then

                    For Each files As FileInfo In mainFolderinfo.GetFiles("*")

                        ' 1. Remove the read only Attribut from the files
                        File.SetAttributes(files.FullName, FileAttributes.Normal)

                    Next

                    Dim sourceFile As DirectoryInfo = New DirectoryInfo(mPCDInfo.PCDUserFilesFolder)

                    If sourceFile IsNot Nothing Then
                        ' get files from Source-Location
                        Dim arr As FileInfo() = sourceFile.GetFiles("*")
                        For Each sourcefilearray As FileInfo In arr

                            Dim new_Path As String = mainFolderinfo.FullName & Localization.Language.GetString(Localization.LngKey.key2428) & sourcefilearray.Name

                            sourcefilearray.CopyTo(new_Path, True)

                            WriteInfoData(Localization.Language.GetString(Localization.LngKey.key2434) & sourcefilearray.FullName & Localization.Language.GetString(Localization.LngKey.key2448) & new_Path)

                        Next

                    End If


                End If

                cbx_CollectTheUserFiles.IsChecked = True
                cbx_CollectTheUserFiles.Foreground = New SolidColorBrush(Colors.LightSteelBlue)
                cbx_CollectTheUserFiles.IsEnabled = True

            End If

        Catch ex As Exception
            WriteErrorData(ex, Localization.Language.GetString(Localization.LngKey.key2460))

        Finally
            PGB.IsIndeterminate = False
            mAniFadeOut.Stop(cbx_CollectTheUserFiles)
        End Try

    End Sub

    ''' <summary>
    ''' Unlike the two file routines, this copies the whole documents folder tree. It runs only when
    ''' mOnline_PCDCopyStillRunning is True; otherwise a ticked box is left as it is and nothing is
    ''' logged.
    ''' </summary>
    Public Sub CopyTheCommonDocumentsFolder()

        Try

            If cbx_CommonDocumentsFolder.IsChecked AndAlso mOnline_PCDCopyStillRunning Then
                WriteInfoData(Localization.Language.GetString(Localization.LngKey.key2496))

                cbx_CommonDocumentsFolder.IsChecked = False
                cbx_CommonDocumentsFolder.IsEnabled = False
                cbx_CommonDocumentsFolder.Foreground = New SolidColorBrush(Colors.LightSteelBlue)

                Storyboard.SetTargetName(mAniClock, cbx_CommonDocumentsFolder.Name)
                mAniFadeOut.Begin(cbx_CommonDocumentsFolder, True)

                PGB.IsIndeterminate = True
                PGB.BeginAnimation(Primitives.RangeBase.ValueProperty, New DoubleAnimation)

                Dim mainFolderinfo As DirectoryInfo = mDirectoryInfo.CreateSubdirectory(Localization.Language.GetString(Localization.LngKey.key2674))
                If mainFolderinfo.Exists = True Then
                    ' CopyDirectory recurses into subfolders and, with overwrite True, replaces
                    ' files that already exist in the destination.
                    My.Computer.FileSystem.CopyDirectory(mPCDInfo.PCDDocumentFilesFolder, mainFolderinfo.FullName, True)
                    WriteInfoData(Localization.Language.GetString(Localization.LngKey.key2708) & mPCDInfo.PCDDocumentFilesFolder & Localization.Language.GetString(Localization.LngKey.key2742) & mainFolderinfo.FullName)
                End If

                cbx_CommonDocumentsFolder.IsChecked = True
                cbx_CommonDocumentsFolder.IsEnabled = True
                cbx_CommonDocumentsFolder.Foreground = New SolidColorBrush(Colors.LightSteelBlue)

            End If

        Catch ex As Exception
            WriteErrorData(ex, Localization.Language.GetString(Localization.LngKey.key2754))

        Finally
            PGB.IsIndeterminate = False
            mAniFadeOut.Stop(cbx_CommonDocumentsFolder)
        End Try

    End Sub

    ''' <summary>
    ''' Reads log file names from the registry under each version subkey, then copies each one found
    ''' in the setup files folder into mDirectoryInfo; the checkbox is restored only if at least one
    ''' file was copied.
    ''' </summary>
    Public Sub CopyTheDebugFile()

        Try

            If cbx_DebugFile.IsChecked Then
                Dim hasProductLogPath As Boolean = False
                Dim PCDProdLogString As New List(Of String)

                cbx_DebugFile.IsChecked = False
                cbx_DebugFile.IsEnabled = False
                cbx_DebugFile.Foreground = New SolidColorBrush(Colors.LightSteelBlue)

                Storyboard.SetTargetName(mAniClock, cbx_DebugFile.Name)
                mAniFadeOut.Begin(cbx_DebugFile, True)

                PGB.IsIndeterminate = True
                PGB.BeginAnimation(Primitives.RangeBase.ValueProperty, New DoubleAnimation)

                Dim PCD_RegistryKey As String = String.Empty

                ' The root registry path depends on whether the program runs on a 64-bit OS; the
                ' subkey from mPCDInfo is appended to either root.
                If mPCDInfo.PCDRunsOn64BitOS = True Then
                    PCD_RegistryKey = Localization.Language.GetString(Localization.LngKey.key2814)
                Else
                    PCD_RegistryKey = Localization.Language.GetString(Localization.LngKey.key2884)
                End If

                PCD_RegistryKey += mPCDInfo.PCDRegistrySubkey

                ' Opened read-only under HKEY_LOCAL_MACHINE; a missing key returns Nothing, which
                ' skips the search and leaves the list empty.
                Dim mSubKey As RegistryKey = My.Computer.Registry.LocalMachine.OpenSubKey(PCD_RegistryKey, False)
                If mSubKey IsNot Nothing Then
                    Dim PCD_RegistryVersions() As String = mSubKey.GetSubKeyNames

                    ' Each child key is treated as one version, and from each one the data of the
                    ' value named by the key2930 string is collected, so two versions that both
                    ' have it add two entries.
                    For Each Version As String In PCD_RegistryVersions
                        Dim mPCDVersion As RegistryKey = mSubKey.OpenSubKey(Version)
                        If mPCDVersion IsNot Nothing Then
                            Dim PCD_VersionsValue() As String = mPCDVersion.GetValueNames
                            For Each values As String In PCD_VersionsValue
                                If values = Localization.Language.GetString(Localization.LngKey.key2930) Then
                                    PCDProdLogString.Add(CStr(mPCDVersion.GetValue(values)))
                                End If

                            Next
                            mPCDVersion.Close()

                        End If
                    Next
                    mSubKey.Close()
                End If


                ' Every collected name is looked up in the setup files folder, whichever version
                ' key it came from.
                Dim SetupFilesPath = New DirectoryInfo(mPCDInfo.PCDSetupFilesFolder)
                If SetupFilesPath IsNot Nothing Then
                    For Each Path As String In PCDProdLogString

                        ' Source path is the setup folder, the key2952 string and the registry
                        ' value; the key2958-to-key2966 replacement then applies to this whole
                        ' combined path.
                        Dim NewFilePath As String = SetupFilesPath.FullName & Localization.Language.GetString(Localization.LngKey.key2952) & Path
                        NewFilePath = Replace(NewFilePath, Localization.Language.GetString(Localization.LngKey.key2958), Localization.Language.GetString(Localization.LngKey.key2966))

                        Dim pw As FileInfo = New FileInfo(NewFilePath)
                        If pw IsNot Nothing AndAlso pw.Exists Then
                            ' For the target, the replacement is applied to the base path before
                            ' the registry value is appended, so unlike in the source path, the
                            ' value's own text is never altered.
                            Dim NewPrdLogFilePath As String = mDirectoryInfo.FullName & Localization.Language.GetString(Localization.LngKey.key2972)
                            Dim NewTargetPath As String = Replace(NewPrdLogFilePath, Localization.Language.GetString(Localization.LngKey.key2978), Localization.Language.GetString(Localization.LngKey.key2986)) & Path

                            ' Overwrite is True, so if two versions name the same file, the one
                            ' processed later replaces the earlier copy in the target.
                            pw.CopyTo(NewTargetPath, True)
                            hasProductLogPath = True
                        End If

                    Next

                End If

                ' When nothing was copied, including when the registry key is missing, the box
                ' stays unticked and disabled, which is the same state a failure leaves.
                If hasProductLogPath = True Then
                    cbx_DebugFile.IsChecked = True
                    cbx_DebugFile.IsEnabled = True
                    cbx_DebugFile.Foreground = New SolidColorBrush(Colors.LightSteelBlue)
                End If


            End If


        Catch ex As Exception
            ' Any failure, including a registry access error, is logged here and leaves the
            ' checkbox unticked and disabled.
            WriteErrorData(ex, Localization.Language.GetString(Localization.LngKey.key2992))

        Finally
            PGB.IsIndeterminate = False
            mAniFadeOut.Stop(cbx_DebugFile)
        End Try

    End Sub

#Region "Report"

    ''' <summary>
    ''' Runs the reporting-folder copy on a background worker but keeps this call synchronous,
    ''' because it does not return until the worker has finished, so it can be sequenced with the
    ''' other steps.
    ''' </summary>
    Private Sub CopyTheReportingFolder()

        Try

            If cbx_ReportingFolder.IsChecked Then
                cbx_ReportingFolder.IsChecked = False
                cbx_ReportingFolder.IsEnabled = False
                cbx_ReportingFolder.Foreground = New SolidColorBrush(Colors.LightSteelBlue)

                Storyboard.SetTargetName(mAniClock, cbx_ReportingFolder.Name)
                mAniFadeOut.Begin(cbx_ReportingFolder, True)

                ' A new worker on each call means the handlers below go onto a fresh instance;
                ' adding them again to a reused instance would make each handler run more than
                ' once per event.
                WorkerMakeCollect = New BackgroundWorker
                ' create a new instance of the BackgroundWorker object

                WorkerMakeCollect.WorkerSupportsCancellation = True
                WorkerMakeCollect.WorkerReportsProgress = True

                ' set the flag that the worker reports the progress of an asynchronous operation
                AddHandler WorkerMakeCollect.ProgressChanged, AddressOf Worker_ProgressChanged
                ' Raise the ProgressChanged event when ReportProgress is called
                AddHandler WorkerMakeCollect.RunWorkerCompleted, AddressOf Worker_RunWorkerCompleted
                ' Raise the RunWorkerCompleted event when the operation of the BackgroundWorker is complete
                AddHandler WorkerMakeCollect.DoWork, AddressOf CollentTheDatFiles_DoWork
                ' Raise the DoWork event when the RunWorkerAsync method is called 

                lbl_Status.Content = Localization.Language.GetString(Localization.LngKey.key3034)
                ' The checkbox is passed as the DoWork argument, and the status label is set
                ' before the start so that it shows while the loop below waits.
                WorkerMakeCollect.RunWorkerAsync(argument:=cbx_ReportingFolder)
                ' Run the task Asynchronously

                While WorkerMakeCollect.IsBusy
                    ' Forces the GUI to handle all pending events in the queue
                    System.Windows.Forms.Application.DoEvents()
                End While

                ' The DoEvents loop above blocks until IsBusy is False while still pumping window
                ' messages, so the UI repaints and the worker's progress and completion events can
                ' run on this thread; only then is mPCDCopyFinished read, and the box is restored
                ' while it is False.
                If mPCDCopyFinished = False Then

                    cbx_ReportingFolder.IsChecked = True
                    cbx_ReportingFolder.IsEnabled = True
                    cbx_ReportingFolder.Foreground = New SolidColorBrush(Colors.LightSteelBlue)

                End If


            End If

        Catch ex As Exception
            WriteErrorData(ex, Localization.Language.GetString(Localization.LngKey.key3102))

        Finally
            ' The wait loop has already seen the worker finish, so dropping the reference here
            ' just returns the field to Nothing.
            WorkerMakeCollect = Nothing
            PGB.IsIndeterminate = False

            mAniFadeOut.Stop(cbx_ReportingFolder)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Same worker-and-wait flow as CopyTheReportingFolder, for the active part program and only
    ''' while StackPanelOnline is visible. It has its own worker, DoWork handler, completion handler
    ''' and flag, and shares only Worker_ProgressChanged. It never sets the bar to indeterminate,
    ''' though Finally resets it.
    ''' </summary>
    Public Sub CopyTheCurrentPartProgramm()

        Try

            If StackPanelOnline.IsVisible AndAlso cbx_ActivePP.IsChecked Then

                cbx_ActivePP.IsChecked = False
                cbx_ActivePP.IsEnabled = False
                cbx_ActivePP.Foreground = New SolidColorBrush(Colors.LightSteelBlue)

                Storyboard.SetTargetName(mAniClock, cbx_ActivePP.Name)
                mAniFadeOut.Begin(cbx_ActivePP, True)

                MakeCollect_Online = New BackgroundWorker
                ' create a new instance of the BackgroundWorker object

                MakeCollect_Online.WorkerSupportsCancellation = True
                MakeCollect_Online.WorkerReportsProgress = True

                ' set the flag that the worker reports the progress of an asynchronous operation
                AddHandler MakeCollect_Online.ProgressChanged, AddressOf Worker_ProgressChanged
                ' Raise the ProgressChanged event when ReportProgress is called
                AddHandler MakeCollect_Online.RunWorkerCompleted, AddressOf Worker_RunWorkerCompleted_Online
                ' Raise the RunWorkerCompleted event when the operation of the BackgroundWorker is complete
                AddHandler MakeCollect_Online.DoWork, AddressOf CollentTheDatFiles_DoWork_Online
                ' Raise the DoWork event when the RunWorkerAsync method is called 

                lbl_Status.Content = Localization.Language.GetString(Localization.LngKey.key3150)
                MakeCollect_Online.RunWorkerAsync(argument:=cbx_ActivePP)
                ' Run the task Asynchronously


                While MakeCollect_Online.IsBusy
                    ' Forces the GUI to handle all pending events in the queue
                    System.Windows.Forms.Application.DoEvents()
                End While

                ' Read only after the loop has waited for the worker to stop being busy, so the
                ' flag reflects the finished run.
                If mOnline_PCDCopyFinished = False Then

                    cbx_ActivePP.IsChecked = True
                    cbx_ActivePP.IsEnabled = True
                    cbx_ActivePP.Foreground = New SolidColorBrush(Colors.LightSteelBlue)

                End If


            End If

        Catch ex As Exception
            ' Logged like every other step; cbx_ActivePP then stays unticked and disabled.
            WriteErrorData(ex, Localization.Language.GetString(Localization.LngKey.key3204))

        Finally
            PGB.IsIndeterminate = False
            MakeCollect_Online = Nothing
            mAniFadeOut.Stop(cbx_ActivePP)
        End Try

    End Sub

End Class
