' Exports the registry keys named by _pcdInfo.PCDRegistrySubkey into .reg text files in a chosen
' folder, and flashes the export checkbox while the export runs. TestData resolves the target
' folder from the command line, the saved setting or a folder dialog, and stores it in
' baseDirectoryInfo, so it must succeed before CreateRegFilesInTheCurrentFolder runs.
' SetProgressBarAnimation fills the shared Sb storyboard with the da opacity animation, which the
' export starts on the checkbox and stops in its Finally block. The export passes one HKLM key and
' one HKCU key to the recursive ProcessSubKey, which appends .reg lines to a shared list, and then
' writes each list to its own file.
Imports System.IO
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports WPFFolderBrowser

Imports PCDLRN
Imports PCDInfoNS
Imports System.Windows.Media.Animation

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Set to indeterminate for the length of an export and reset in its Finally block.
    ''' </summary>
    Friend WithEvents PGB As System.Windows.Controls.ProgressBar

    ''' <summary>
    ''' Export target folder, set by TestData and read by CreateRegFilesInTheCurrentFolder; it is
    ''' Nothing until TestData gets that far.
    ''' </summary>
    Dim baseDirectoryInfo As DirectoryInfo


    ''' <summary>
    ''' Built by TestData from the folder, the application version, the software version and the
    ''' current time.
    ''' </summary>
    Private regFileContent As String

    ''' <summary>
    ''' Storyboard shared by SetProgressBarAnimation, which adds da to it, and the export, which
    ''' begins and stops it; it must be created before SetProgressBarAnimation runs.
    ''' </summary>
    Private Sb As Storyboard

    ''' <summary>
    ''' Opacity animation inside Sb; its target element name is only set when an export begins.
    ''' </summary>
    Private da As DoubleAnimation

    ''' <summary>
    ''' Chooses the folder dialog: "Win32" or "x86" gives the WPF browser, any other value gives the
    ''' Windows Forms dialog.
    ''' </summary>
    Private appMode As String

    Private Sub SetProgressBarAnimation()

        Try
            Dim animationDuration As New Duration(TimeSpan.FromSeconds(2))
            Dim progressAnimation As New DoubleAnimation(100, animationDuration)

            ' Fades opacity from fully visible to invisible every 0.1 s and repeats forever, so
            ' the target element flickers until the storyboard is stopped.
            With da
                .From = 1.0
                .To = 0.0

                .Duration = New Duration(TimeSpan.FromSeconds(0.1))

            End With

            da.RepeatBehavior = RepeatBehavior.Forever

            ' Each call adds da to Sb again, so this is meant to run once.
            Sb.Children.Add(da)

            Storyboard.SetTargetProperty(da, New PropertyPath(UIElement.OpacityProperty))

        Catch ex As Exception

            Call HandleInternalError(ex, "SetProgressBarAnimation")

        End Try

    End Sub


    Private Function TestData() As Boolean

        Dim m_Result As Boolean = False

        Try

            ' ------------------------------------------
            ' Einstellungen prüfen
            ' ------------------------------------------

            Dim arguments = System.Environment.GetCommandLineArgs()

            ' One element means no arguments beyond the executable path, so the folder is asked
            ' for interactively; one extra argument is taken as the folder; more arguments make
            ' the method return False.
            Select Case arguments.Length

                Case 1

                    Dim SelectedDirectoryInfo As DirectoryInfo

                    Try

                        SelectedDirectoryInfo = New DirectoryInfo(My.Settings.SelectedFolder)

                    Catch ex2 As Exception

                        ' A stored folder that cannot form a DirectoryInfo falls back to the
                        ' Documents folder as the dialog's start.
                        SelectedDirectoryInfo = New DirectoryInfo(My.Computer.FileSystem.SpecialDirectories.MyDocuments)

                    End Try

                    If appMode = "Win32" Or appMode = "x86" Then

                        Dim folderDialog_WPF As New WPFFolderBrowser.WPFFolderBrowserDialog

                        With folderDialog_WPF

                            If SelectedDirectoryInfo.Exists Then

                                .InitialDirectory = SelectedDirectoryInfo.FullName

                            Else

                                .InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments

                            End If

                            ' Cancelling the WPF dialog ends the whole process immediately.
                            If .ShowDialog() Then

                                My.Settings.SelectedFolder = .FileName

                            Else

                                End

                            End If

                        End With

                    Else

                        Dim folderDialog_win32 As New System.Windows.Forms.FolderBrowserDialog

                        With folderDialog_win32

                            .Description = "Select a folder. All sub folders will be load as well."

                            .ShowNewFolderButton = True

                            If SelectedDirectoryInfo.Exists Then

                                .SelectedPath = SelectedDirectoryInfo.FullName

                            Else

                                .SelectedPath = My.Computer.FileSystem.SpecialDirectories.MyDocuments

                            End If

                            ' Cancelling this dialog leaves the saved folder unchanged, and the
                            ' method goes on with it.
                            If .ShowDialog = System.Windows.Forms.DialogResult.OK Then

                                My.Settings.SelectedFolder = .SelectedPath

                            End If

                        End With

                    End If

                    Call My.Settings.Save()

                Case 2

                    ' Quotes are removed so that a quoted path with spaces forms a valid
                    ' DirectoryInfo.
                    Dim temp_string As String = arguments(1).Replace("""", "")

                    Dim SelectedDirectoryInfo = New DirectoryInfo(temp_string)

                    If SelectedDirectoryInfo IsNot Nothing Then

                        If SelectedDirectoryInfo.Exists = True Then

                            ' Only a folder that exists replaces the setting, which is not saved
                            ' in this path; otherwise the previously saved folder is used.
                            My.Settings.SelectedFolder = SelectedDirectoryInfo.FullName

                        End If

                    End If

                Case Else

                    Return False

            End Select


            ' Both branches end here, and the method returns True only when the resolved folder
            ' exists.
            baseDirectoryInfo = New DirectoryInfo(My.Settings.SelectedFolder)

            If baseDirectoryInfo IsNot Nothing Then

                If baseDirectoryInfo.Exists = True Then

                    m_Result = True

                    Dim execVers As New FileInfo(Me._pcdInfo.PCDExecutable)

                    Dim dat = execVers.LastWriteTime

                    Dim versionString = Me._pcdInfo.PCDVersionString

                    If versionString Is Nothing Then

                        ' With no version string, a placeholder prefix is used; either way the
                        ' executable's last write date follows in dd-MM-yy form.
                        versionString = "Version_" & Format(dat, "dd-MM-yy")

                    Else

                        versionString = versionString & "_" & Format(dat, "dd-MM-yy")

                    End If

                    Dim dt As DateTime = DateTime.Now

                    Dim timeString = Format(dt, "dd-MM-yy_HH-mm")

                    Dim PCDPRTInfoString As String = String.Empty

                    With My.Application.Info.Version

                        ' For example, application version 2.1.5 gives
                        ' "[PC-DMIS_RegSettings_2.1.5_<version>_<date>_<dd-MM-yy_HH-mm>]".
                        PCDPRTInfoString = "[" & "PC-DMIS_RegSettings" & "_" & .Major & "." & .Minor & "." & .Build & "_" & versionString & "_" & timeString & "]"

                    End With

                    regFileContent = baseDirectoryInfo.FullName & "\" & PCDPRTInfoString

                    ' Slashes from the version string become underscores so the name cannot add
                    ' path separators.
                    regFileContent = regFileContent.Replace("/", "_")

                    Debug.WriteLine("Registry export file: " & regFileContent)

                End If

            End If

        Catch ex As Exception

            Call HandleInternalError(ex, "TestData")

        End Try

        Return m_Result

    End Function

    ''' <summary>
    ''' Appends the values of SourceRegSubKey, then walks its subkeys depth-first and appends each
    ''' one to DestListe in .reg text form. Each subkey gets a blank line and its own [key] header,
    ''' followed by its values and then its own subkeys. False when a key could not be read in
    ''' full.
    ''' </summary>
    Private Function ProcessSubKey(ByVal SourceRegSubKey As Microsoft.Win32.RegistryKey, ByRef DestListe As List(Of String)) As Boolean

        Dim m_Result As Boolean = False

        Dim m_Complete As Boolean = True

        Try

            'Values

            For Each configurationItemValue As String In SourceRegSubKey.GetValueNames()

                ' The unnamed default value is skipped, and only String, DWord and Binary values
                ' are written; other kinds are left out.
                If Not configurationItemValue = "" Then

                    Dim ValueKind As RegistryValueKind = SourceRegSubKey.GetValueKind(configurationItemValue)

                    If ValueKind = RegistryValueKind.String Then

                        ' Backslashes and quotes get a backslash before them because .reg
                        ' string values treat a backslash as an escape.
                        Dim value_string As String = Replace(Replace(SourceRegSubKey.GetValue(configurationItemValue).ToString(), "\", "\\"), """", "\""")

                        DestListe.Add("""" & configurationItemValue & """" & "=" & """" & value_string & """")

                    ElseIf ValueKind = RegistryValueKind.DWord Then

                        ' Hex of a negative Integer yields its 8-digit two's-complement form, so
                        ' -1 becomes ffffffff; 255 becomes "FF", padded to 000000ff.
                        Dim value_int As Integer = SourceRegSubKey.GetValue(configurationItemValue)
                        Dim value_string As String = Hex(value_int)

                        Dim value_string_dword As String = value_string.PadLeft(8, "0").ToLower()

                        DestListe.Add("""" & configurationItemValue & """" & "=" & "dword" & ":" & value_string_dword)

                    ElseIf ValueKind = RegistryValueKind.Binary Then

                        Dim ArrayValue As Array = SourceRegSubKey.GetValue(configurationItemValue)

                        Dim TempText As String = ("""" & configurationItemValue & """" & "=" & "hex" & ":")

                        Dim TotalCharPerLine As Integer = 0

                        Dim item As String

                        Dim HexChar As String

                        ' Bytes are read through a String variable, and Hex converts each one back
                        ' to a number, so byte 10 becomes "0a,".
                        For Each item In ArrayValue

                            HexChar = Hex(item).PadLeft(2, "0").ToLower() & ","

                            ' Before an addition would reach 79 characters, the line ends with a
                            ' backslash continuation and the next line starts with two spaces, the
                            ' layout .reg files use for long hex values.
                            If ((TempText.Length + HexChar.Length) >= 79) Then

                                TempText = TempText & "\"

                                DestListe.Add(TempText)

                                TempText = "  " & HexChar

                            Else

                                TempText = TempText & HexChar

                            End If

                        Next

                        If TempText.Length > 2 Then

                            ' Drops the trailing comma after the last byte; a value without
                            ' bytes keeps "hex:".
                            Dim short_text As String = TempText.TrimEnd(","c)

                            DestListe.Add(short_text)

                        End If

                    End If

                End If

            Next

            'Subkeys

            For Each configurationItem As String In SourceRegSubKey.GetSubKeyNames()

                Dim SubRegItem As Microsoft.Win32.RegistryKey

                ' A subkey that OpenSubKey returns as Nothing is skipped without changing the
                ' result.
                SubRegItem = SourceRegSubKey.OpenSubKey(configurationItem)

                If SubRegItem IsNot Nothing Then

                    DestListe.Add("")

                    DestListe.Add("[" & SubRegItem.ToString & "]")

                    ' The recursive call comes before AndAlso so that it always runs; with
                    ' m_Complete first, every later sibling would be skipped after one failure.
                    m_Complete = ProcessSubKey(SubRegItem, DestListe) AndAlso m_Complete

                    ' The recursion handles its own exceptions, so each opened subkey is closed
                    ' here.
                    SubRegItem.Close()

                End If

            Next

            m_Result = m_Complete

        Catch ex As Exception

            ' An exception stops the rest of this key and leaves the result False, but the caller
            ' goes on with the sibling keys.
            Call HandleInternalError(ex, "ProcessSubKey")

        End Try


        Return m_Result

    End Function

    Public Sub CreateRegFilesInTheCurrentFolder()

        Try

            Dim regLines As New List(Of String)

            ' False once a key could not be read in full.
            Dim regComplete As Boolean = True

            ' Nothing happens unless the checkbox is ticked.
            If cbx_ExportRegistrySettings.IsChecked = True Then

                With Me.cbx_ExportRegistrySettings

                    .Foreground = Brushes.Gray

                    .BorderBrush = Brushes.Gray

                    .Background = Brushes.Gray

                End With

                ' The animation targets the checkbox by name, and isControllable True lets the
                ' Finally block stop it again.
                Storyboard.SetTargetName(Me.da, Me.cbx_ExportRegistrySettings.Name)

                Me.Sb.Begin(Me.cbx_ExportRegistrySettings, True)

                Me.PGB.IsIndeterminate = True

                Dim da2 As New DoubleAnimation

                Me.PGB.BeginAnimation(ProgressBar.ValueProperty, da2)

                Debug.WriteLine("Registry export started")

                Dim RegistryRootKey As String = String.Empty

                ' wenn es eine 64Bit- Version ist, dann diesen Zweig loswerden
                If PCDInfoNS.PCDInfo.Is64BitOS() = False Then

                    RegistryRootKey = "SOFTWARE"

                Else

                    ' On a 64-bit OS the 32-bit view under WOW6432Node is read.
                    RegistryRootKey = "SOFTWARE\WOW6432Node"

                End If

                ' Rootkey, z.B. "SOFTWARE\WOW6432Node\PCDMIS4000"
                RegistryRootKey = RegistryRootKey & _pcdInfo.PCDRegistrySubkey

                Debug.WriteLine("Registry root key: " & RegistryRootKey)

                regLines.Clear()

                regLines.Add("Windows Registry Editor Version 5.00")

                Dim regRootKey = My.Computer.Registry.LocalMachine.OpenSubKey(RegistryRootKey, False)

                If regRootKey IsNot Nothing Then

                    ' RegistryKey.ToString gives the full key path starting with
                    ' HKEY_LOCAL_MACHINE, which is the header a .reg file needs.
                    regLines.Add("[" & regRootKey.ToString & "]")

                    Debug.WriteLine("Registry key: " & regRootKey.ToString)

                    ' Plain assignment, because this is the first hive; a missing key leaves the
                    ' flag True and writes no file.
                    regComplete = ProcessSubKey(regRootKey, regLines)

                    regRootKey.Close()

                    ' This local shadows the regFileContent field; the HKLM file is named
                    ' PCDMIS_PRT_v_<version>.reg, or PCDMIS.reg when the version string is empty.
                    Dim regFileContent As String = baseDirectoryInfo.FullName & "\PCDMIS"

                    If _pcdInfo.PCDVersionString <> String.Empty Then

                        regFileContent = regFileContent & "_PRT_v_" & _pcdInfo.PCDVersionString

                    End If

                    regFileContent = regFileContent & ".reg"

                    Debug.WriteLine("Registry file: " & regFileContent)

                    ' FileMode.Create overwrites any earlier export of the same name.
                    Dim fs As New System.IO.FileStream(regFileContent, System.IO.FileMode.Create, System.IO.FileAccess.Write)

                    ' Default-Encoding, zum editieren
                    Dim sr As New System.IO.StreamWriter(fs)

                    For Each line As String In regLines

                        sr.WriteLine(line)

                    Next

                    sr.Close()

                    fs.Close()

                End If

                ' The HKCU path uses no WOW6432Node segment.
                RegistryRootKey = "SOFTWARE" & _pcdInfo.PCDRegistrySubkey

                regLines.Clear()

                regLines.Add("Windows Registry Editor Version 5.00")

                regRootKey = My.Computer.Registry.CurrentUser.OpenSubKey(RegistryRootKey, False)

                If regRootKey IsNot Nothing Then

                    regLines.Add("[" & regRootKey.ToString & "]")

                    Debug.WriteLine("Registry key: " & regRootKey.ToString)

                    ' AndAlso combines this hive's result with the HKLM result without skipping
                    ' the walk.
                    regComplete = ProcessSubKey(regRootKey, regLines) AndAlso regComplete

                    regRootKey.Close()

                    ' ---   Registry- Export anlegen

                    Dim regFileContent As String = baseDirectoryInfo.FullName & "\PCDMIS"

                    If _pcdInfo.PCDVersionString <> String.Empty Then

                        ' The HKCU file omits "_PRT", so the two exports get different names in
                        ' the same folder.
                        regFileContent = regFileContent & "_v_" & _pcdInfo.PCDVersionString

                    End If

                    regFileContent = regFileContent & ".reg"

                    Debug.WriteLine("Registry file: " & regFileContent)


                    ' Encoding uni, sonst klappt es nicht

                    Dim fs As New System.IO.FileStream(regFileContent, System.IO.FileMode.Create, System.IO.FileAccess.Write)

                    ' Written as UTF-16 (Encoding.Unicode), unlike the HKLM file, which uses the
                    ' StreamWriter default.
                    Dim sr As New System.IO.StreamWriter(fs, Text.Encoding.Unicode)

                    For Each line As String In regLines

                        sr.WriteLine(line)

                    Next

                    sr.Close()

                    fs.Close()

                End If

                ' The files keep what could be read, but the export counts as failed.
                If Not regComplete Then Throw New Exception("Not all registry values could be read.")

                ' Reached only after a complete export; on failure the checkbox stays gray.
                With Me.cbx_ExportRegistrySettings

                    .Foreground = Brushes.Black

                    .BorderBrush = Brushes.Black

                    .Background = Brushes.Black

                End With

                Debug.WriteLine("Registry export finished")

            End If

        Catch ex As Exception

            Call HandleInternalError(ex, "CreateRegFilesInTheCurrentFolder")

        Finally

            ' Runs on success and on failure, ending the progress display and the checkbox
            ' flicker.
            Me.PGB.IsIndeterminate = False

            Me.Sb.Stop(Me.cbx_ExportRegistrySettings)

        End Try

    End Sub


End Class
