' Stand-in for PC_DMIS_PRT.exe, the archiver that the archive step of the program runs from the
' folder above its own, and which is not to be had here. It is called as
'     PC_DMIS_PRT.exe /RegistryPath <archive .zip> /OpenDirectory <export folder>
' with both paths quoted, and writes the export folder's files, subfolders included, into that
' zip archive, leaving out the archive itself, which lies in the same folder.
Imports System.IO
Imports System.IO.Compression

Module Program

    Sub Main()
        Const ArchiveOption As String = "/RegistryPath "
        Const FolderOption As String = " /OpenDirectory "
        Dim commandLine As String = Environment.CommandLine
        Dim archiveStart As Integer = commandLine.IndexOf(ArchiveOption) + ArchiveOption.Length
        Dim folderStart As Integer = commandLine.IndexOf(FolderOption)
        Dim archivePath As String = Path.GetFullPath(commandLine.Substring(archiveStart, folderStart - archiveStart).Trim().Trim(""""c))
        Dim folder As String = Path.GetFullPath(commandLine.Substring(folderStart + FolderOption.Length).Trim().Trim(""""c))

        Using archive As ZipArchive = ZipFile.Open(archivePath, ZipArchiveMode.Create)
            For Each fileName As String In Directory.GetFiles(folder, "*", SearchOption.AllDirectories)
                If Not String.Equals(fileName, archivePath, StringComparison.OrdinalIgnoreCase) Then
                    archive.CreateEntryFromFile(fileName, fileName.Substring(folder.Length).TrimStart(Path.DirectorySeparatorChar).Replace(Path.DirectorySeparatorChar, "/"c))
                End If
            Next
        End Using
    End Sub

End Module
