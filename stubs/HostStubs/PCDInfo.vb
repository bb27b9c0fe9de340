' Stand-in for the measuring host's install info (PCDInfoNS.PCDInfo), which is the host's own and
' not to be had here. Its values come from PCDInfo.txt in the host stand-in folder that the
' environment variable PRT_HOST_FOLDER names, one "Name=Value" a line, named as the fields below
' (see README.md); a value that is not there stays Nothing, or False for a flag.
Imports System.IO

Namespace PCDInfoNS

    Public Class PCDInfo
        Public PCDFileVersionInfo, PCDVersionString, PCDExecutable, PCDRegistrySubkey, PCDInstallFolder,
               PCDSetupFilesFolder, PCDUserFilesFolder, PCDDocumentFilesFolder As String
        Public PCDRunsOn64BitOS As Boolean
        Public ReadOnly PCDSearchOptions As New SearchOptions

        Public Sub New()
            If HostFolder.Path Is Nothing Then Return
            Dim infoFile As String = Path.Combine(HostFolder.Path, "PCDInfo.txt")
            If Not File.Exists(infoFile) Then Return
            For Each line As String In File.ReadAllLines(infoFile)
                Dim separator As Integer = line.IndexOf("="c)
                If separator > 0 Then
                    Dim name As String = line.Substring(0, separator).Trim()
                    Dim text As String = line.Substring(separator + 1).Trim()
                    For Each target As Object In {Me, PCDSearchOptions}
                        Dim field As Reflection.FieldInfo = target.GetType().GetField(name)
                        If field IsNot Nothing Then field.SetValue(target, Convert.ChangeType(text, field.FieldType))
                    Next
                End If
            Next
        End Sub

        Public Shared Function Is64BitProcess() As Boolean
            Return Environment.Is64BitProcess
        End Function
    End Class

    ''' <summary>Where the host looks for the probe, alignment and subroutine files a part program names.</summary>
    Public Class SearchOptions
        Public LoadProbe_SearchesInCurrentDirectory, LoadProbe_SearchesInCurrentDirectoryFirst,
               LoadProbe_SearchesInUserDirectory, RecallAlignment_SearchesInCurrentDirectory,
               RecallAlignment_SearchesInCurrentDirectoryFirst, RecallAlignment_SearchesInUserDirectory,
               Subroutine_SearchesInCurrentDirectory As Boolean
    End Class

End Namespace
