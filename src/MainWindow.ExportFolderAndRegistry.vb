Imports Microsoft.Win32
Imports PCDInfoNS
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation

Partial Public Class MainWindow
    Inherits Window

#Region "Private Members"

    ''DirectoryInfo that will store in the class variable
    ''for implicit knowledge that the Directory Exists

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' This must run once before the export starts, or the storyboard has nothing to play. Each
    ''' call adds another animation. Opacity goes from 1 to 0 every 0.1 s, about ten blinks a
    ''' second, until removed.
    ''' </summary>
    Private Sub RunFadeAnimation()
        Try
            ' Configure the fade animation and add it to the storyboard
            _progressAnimation.From = 1.0
            _progressAnimation.To = 0.0
            _progressAnimation.Duration = New Duration(TimeSpan.FromSeconds(0.1))
            _progressAnimation.RepeatBehavior = RepeatBehavior.Forever
            _busyStoryboard.Children.Add(_progressAnimation)
            Storyboard.SetTargetProperty(_progressAnimation, New PropertyPath(OpacityProperty))

        Catch ex As System.Exception
            ' Exception
            ErrorLogger.LogError(ex, "Error while fading out the ""Export Registry"" checkbox.")
        End Try
    End Sub

    Private Function ResolveSelectedFolder() As Boolean

        ' Assume failure.
        Dim result As Boolean = False
        Dim arguments As String()
        Dim folder As DirectoryInfo

        Try
            arguments = Environment.GetCommandLineArgs()

            ' The first argument is the program path, so a length of 1 means no folder was
            ' passed.
            Select Case arguments.Length
                Case 1
                    Try
                        ''Create a DirectoryInfo object to check
                        ''to make sure the folder exists
                        folder = New DirectoryInfo(My.Settings.SelectedFolder)
                    Catch ex As System.Exception
                        ''DirectoryInfo object creation failed,
                        ''fall back to the documents folder
                        folder = New DirectoryInfo(My.Computer.FileSystem.SpecialDirectories.MyDocuments)
                    End Try

                    If _osName = "BROWSERPW" Or _osName = "BROWSERADMIN" Then

                        ' WPF 'esque
                        Dim FLDialog As New WPFFolderBrowser.WPFFolderBrowserDialog()
                        With FLDialog
                            If folder.Exists Then
                                .InitialDirectory = folder.ToString() ''set to what we got from above
                            Else
                                .InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
                            End If

                            If .ShowDialog() Then
                                My.Settings.SelectedFolder = .FileName
                            Else
                                End
                            End If
                        End With

                    Else

                        Dim fdlg As New System.Windows.Forms.FolderBrowserDialog
                        With fdlg
                            .Description = "Please select your PC-DMIS folder."
                            .ShowNewFolderButton = True

                            If folder.Exists Then
                                ''set to what we got from above
                                .SelectedPath = folder.ToString()
                            Else
                                .RootFolder = Environment.SpecialFolder.MyDocuments
                            End If

                            If .ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                                My.Settings.SelectedFolder = .SelectedPath
                            End If
                        End With

                    End If

                    '' save the selected folder
                    My.Settings.Save()

                Case 2
                    ' Quotes are stripped from the argument. A folder that doesn't exist
                    ' leaves the saved setting unchanged.
                    Dim s As String = arguments(1).Replace("""", "")
                    Dim dir As New DirectoryInfo(s)
                    If dir IsNot Nothing Then
                        If dir.Exists Then
                            My.Settings.SelectedFolder = dir.ToString()
                        End If
                    End If

                ' More than one argument gives False and skips the export.
                Case Else
                    Return False

            End Select

            ' This is checked for every case, since the saved folder may no longer exist. In
            ' that case the result stays False.
            _exportDirectory = New DirectoryInfo(My.Settings.SelectedFolder)

            If _exportDirectory IsNot Nothing AndAlso _exportDirectory.Exists Then
                result = True

                Dim xVerExec As New FileInfo(_pcdInfo.PCDExecutable)
                Dim xExecDate As DateTime = xVerExec.LastWriteTime
                Dim xSN As String = _pcdInfo.PCDVersionString

                If xSN Is Nothing Then
                    ' Without a version string the text becomes "Built yyyy-MM-dd".
                    xSN = "Built " & Format(xExecDate, "yyyy-MM-dd")
                Else
                    xSN = xSN & " built " & Format(xExecDate, "yyyy-MM-dd")
                End If

                Dim regdatetime As DateTime = DateTime.Now
                ' Dots are used instead of colons because a colon is not allowed in a file
                ' name.
                Dim str As String = Format(regdatetime, "yyyy-MM-dd HH.mm.ss")

                ''Record the version data info into the string
                Dim versionString As String = String.Empty
                Dim prtVersionFromAssembly As Version =
                    DirectCast(Application.Current, Application).GetAssemblyInfo().Version

                versionString = "PC-DMIS PRT " +
                                "v" +
                                prtVersionFromAssembly.Major.ToString() + "." +
                                prtVersionFromAssembly.Minor.ToString() + "." +
                                prtVersionFromAssembly.Build.ToString() +
                                "; PCDInfo.exe REV: " +
                                xSN +
                                "; Registry backup created with PRT on: " +
                                str +
                                ".zip"

                ' This only records the path ending in ".zip"; nothing is written here.
                _archivePath = _exportDirectory.ToString() + "\" + versionString
                ' Only a colon followed by a space is replaced, so the text after "REV" and
                ' "on" becomes " - ". The drive colon in "C:\" has no space and stays.
                _archivePath = _archivePath.Replace(": ", " - ")
                Trace.WriteLine("Archive file: " & _archivePath)
            End If

        Catch ex As System.Exception
            ErrorLogger.LogError(ex, "Error in setting _selectedFolderExists == True")
        End Try
        Return result
    End Function

    ''Collects the values of regData and of all its subkeys, recursively
    Private Function CollectRegistryEntries(ByVal regData As RegistryKey,
                                            ByRef regFiles As List(Of String)) As Boolean

        ' Assume failure.
        Dim result As Boolean = False
        Dim complete As Boolean = True
        Try
            ' The values of this key come first, under the header its caller has added.
            ' Walk through the values in the key
            For Each val As String In regData.GetValueNames()
                ' Check first if there is an empty value for the name
                If val <> "" Then
                    ' Kinds other than String, DWord and Binary are skipped without
                    ' any line.
                    Select Case regData.GetValueKind(val)
                        ' If the value is a String, read it in as a String
                        Case RegistryValueKind.String
                            ''a '\' or '"' in the value needs to be escaped with a '\'
                            Dim tmpStr As String = Replace(Replace(CStr(regData.GetValue(val)), "\", "\\"), """", "\""")
                            regFiles.Add("""" & val & """=""" & tmpStr & """")

                        Case RegistryValueKind.DWord
                            Dim xValue As Integer = CInt(regData.GetValue(val))
                            ' Hex of a negative Integer gives all 8 two's-complement
                            ' digits (-1 gives FFFFFFFF). PadLeft fills short ones, so
                            ' 255 becomes "000000ff".
                            Dim xHexValue As String = Hex(xValue)
                            Dim xs As String = xHexValue.PadLeft(8, "0"c).ToLower()
                            regFiles.Add("""" & val & """=dword:" & xs)

                        Case RegistryValueKind.Binary
                            Dim data As System.Array = CType(regData.GetValue(val), System.Array)
                            Dim valData As String = """" & val & """=hex:"
                            For Each x As String In data
                                'Every byte is written with 2 digits, as in the registry editor
                                Dim value As String = Hex(x).PadLeft(2, "0"c).ToLower() & ","
                                'Wrap long lines the way the registry editor does
                                If valData.Length + value.Length >= 79 Then
                                    valData = valData & "\"
                                    regFiles.Add(valData)
                                    valData = "  " & value
                                Else
                                    valData = valData & value
                                End If
                            Next
                            ' This drops the comma after the last byte; a value without
                            ' bytes keeps "hex:" as it is. A continuation line is always
                            ' at least "  xx," long, so more than 2 characters remain.
                            If valData.Length > 2 Then
                                ' Drop the trailing comma
                                Dim valCorrect As String = valData.TrimEnd(","c)
                                regFiles.Add(valCorrect)
                            End If
                    End Select
                End If
            Next val

            ' Every subkey gets a blank line and its own header, then its values and subkeys
            ' in turn. An exception stops this level and returns False, but lines already
            ' added stay in the list; a subkey that returns False makes this level return
            ' False too.
            For Each subKey As String In regData.GetSubKeyNames()
                ' If the subkey can't be opened, it is Nothing and is skipped.
                Dim regSubKey As RegistryKey = regData.OpenSubKey(subKey)
                If regSubKey IsNot Nothing Then
                    ' Add an empty line and the key name
                    regFiles.Add("")
                    regFiles.Add("[" & regSubKey.Name & "]")

                    '  Check sub keys here
                    complete = CollectRegistryEntries(regSubKey, regFiles) AndAlso complete
                    regSubKey.Close()
                End If
            Next subKey

            result = complete
        Catch ex As System.Exception
            ErrorLogger.LogError(ex, "Error caught in RegistryBackup(ByVal intendedRegKey As RegistryKey) As Boolean ")
        End Try
        Return result

    End Function

    ''--------------------------------------------------------

    Public Sub CreateRegFilesInTheCurrentFolder()
        Dim xRegFileData As RegistryKey
        Dim xRegFileDataString As String
        Dim xTempSW As StreamWriter

        Try
            Dim regFilesList As List(Of String)
            regFilesList = New List(Of String)
            ' False once a key could not be read in full.
            Dim complete As Boolean = True

            If cbx_ExportRegistrySettings.IsChecked Then
                cbx_ExportRegistrySettings.IsEnabled = False
                cbx_ExportRegistrySettings.Focusable = False
                cbx_ExportRegistrySettings.Visibility = Visibility.Hidden

                Storyboard.SetTargetName(_progressAnimation, cbx_ExportRegistrySettings.Name)
                ' The second argument makes the storyboard controllable, which is what lets
                ' Remove in the Finally block stop it. SetTargetName must come before Begin.
                _busyStoryboard.Begin(cbx_ExportRegistrySettings, True)
                ExportProgressBar.IsIndeterminate = True
                ExportProgressBar.BeginAnimation(
                    ProgressBar.ValueProperty,
                    New DoubleAnimation())

                Trace.WriteLine("Begin Registry Backup, Looking for Registry Settings")
                Dim regLocation As String
                regLocation = String.Empty
                If Not PCDInfo.Is64BitProcess() Then
                    regLocation = "SOFTWARE"
                Else
                    regLocation = "SOFTWARE\Wow6432Node"
                End If

                ' The subkey is joined without a separator, so it has to start with a
                ' backslash ("\X" gives "SOFTWARE\X").
                regLocation = regLocation + _pcdInfo.PCDRegistrySubkey

                Trace.WriteLine("Querying registry :" & regLocation)
                regFilesList.Clear()
                ' The header and the encoding go together. This file has the REGEDIT4 header
                ' and the writer's default encoding. The HKCU file below has the version 5.00
                ' header and Encoding.Unicode.
                regFilesList.Add("REGEDIT4")
                ' The key is opened read-only. If it doesn't exist, Nothing is returned and no
                ' HKLM file is written, without an error.
                xRegFileData = My.Computer.Registry.LocalMachine.OpenSubKey(regLocation, False)
                If xRegFileData IsNot Nothing Then
                    regFilesList.Add("[" + xRegFileData.Name + "]")
                    Trace.WriteLine("Found registry :" & xRegFileData.Name)
                    complete = CollectRegistryEntries(xRegFileData, regFilesList)
                    xRegFileData.Close()
                    ' _exportDirectory is set only by ResolveSelectedFolder, so that has to
                    ' run and return True first.
                    xRegFileDataString = _exportDirectory.ToString() +
                                         "\PCDLRN_HKLM"

                    ' In VB a Nothing string equals String.Empty here, so a missing version
                    ' adds no suffix. For example: "PCDLRN_HKLM.reg".
                    If _pcdInfo.PCDVersionString <> String.Empty Then
                        xRegFileDataString = xRegFileDataString +
                            " " + _pcdInfo.PCDVersionString
                    End If

                    xRegFileDataString = xRegFileDataString + ".reg"
                    Trace.WriteLine("saving registry :" + xRegFileDataString)

                    ''Serialize the list into the actual file
                    Dim xFileStream As New FileStream(xRegFileDataString,
                                                      FileMode.Create,
                                                      FileAccess.Write)

                    Dim xWriter As New StreamWriter(xFileStream)

                    For Each str As String In regFilesList
                        xWriter.WriteLine(str)
                    Next

                    ' Flush must come before Close, or the text still buffered in the writer
                    ' is lost.
                    xWriter.Flush()
                    xFileStream.Close()
                End If

                ''---------------------------------------------------------

                regLocation = "Software" + _pcdInfo.PCDRegistrySubkey
                Trace.WriteLine("Querying registry :" & regLocation)

                Dim xFileStream2 As FileStream
                regFilesList.Clear()
                regFilesList.Add("Windows Registry Editor Version 5.00")
                xRegFileData = My.Computer.Registry.CurrentUser.OpenSubKey(regLocation, False)
                If xRegFileData IsNot Nothing Then
                    regFilesList.Add("[" + xRegFileData.Name + "]")
                    Trace.WriteLine("Querying registry :" & xRegFileData.Name)
                    complete = CollectRegistryEntries(xRegFileData, regFilesList) AndAlso complete
                    xRegFileData.Close()
                    xRegFileDataString = _exportDirectory.ToString() +
                                         "\PCDLRN_HKCU"

                    If _pcdInfo.PCDVersionString <> String.Empty Then
                        xRegFileDataString = xRegFileDataString +
                            " " + _pcdInfo.PCDVersionString
                    End If

                    xRegFileDataString = xRegFileDataString + ".reg"
                    Trace.WriteLine("saving registry :" + xRegFileDataString)

                    ''Serialize the list into the actual file
                    xFileStream2 = New FileStream(xRegFileDataString,
                                                  FileMode.Create,
                                                  FileAccess.Write)

                    xTempSW = New StreamWriter(xFileStream2, Encoding.Unicode)

                    For Each str As String In regFilesList
                        xTempSW.WriteLine(str)
                    Next

                    xTempSW.Flush()
                    xFileStream2.Close()
                End If

                ' The files keep what could be read, but the export counts as failed.
                If Not complete Then Throw New Exception("Not all registry values could be read.")

                Trace.WriteLine("Registry backup finished")
            End If
        Catch ex As System.Exception
            ErrorLogger.LogError(ex, "Registry Backup and File Creation Exception")
        Finally
            ' This runs even when the box is unchecked or the export failed.
            cbx_ExportRegistrySettings.IsEnabled = True
            cbx_ExportRegistrySettings.Focusable = True
            cbx_ExportRegistrySettings.Visibility = Visibility.Visible
            ExportProgressBar.IsIndeterminate = False
            _busyStoryboard.Remove(cbx_ExportRegistrySettings)
        End Try
    End Sub

#End Region

End Class
