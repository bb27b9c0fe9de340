' Stand-in for the measuring host's connection helper (PCDConnectNS.PCDConnect), which is the
' host's own and not to be had here. The environment variable PRT_HOST_FOLDER names a folder that
' stands in for the installed and running host: each *.prt file in it is a part program that the
' host has open (see PCDLRN.vb), in name order, the first being the active one. Without the setting,
' or with no part program there, no host is running.
Imports System.IO

Namespace PCDConnectNS

    Public Class PCDConnect

        Public Shared Function IsPCDProcessAccessibleFromAutomation() As Boolean
            Return PartProgramFiles().Length > 0
        End Function

        Public Shared Function GetPCDApplication() As PCDLRN.Application
            Dim host As New PCDLRN.Application
            For Each fileName As String In PartProgramFiles()
                host.Parts.Add(New PCDLRN.PartProgram(fileName))
            Next
            Return host
        End Function

        Private Shared Function PartProgramFiles() As String()
            If HostFolder.Path Is Nothing OrElse Not Directory.Exists(HostFolder.Path) Then Return New String() {}
            Dim files() As String = Directory.GetFiles(HostFolder.Path, "*.prt")
            Array.Sort(files, StringComparer.OrdinalIgnoreCase)
            Return files
        End Function

    End Class

End Namespace

''' <summary>The folder that stands in for the host, named by the environment variable PRT_HOST_FOLDER.</summary>
Friend NotInheritable Class HostFolder
    Friend Shared Function Path() As String
        Return Environment.GetEnvironmentVariable("PRT_HOST_FOLDER")
    End Function
End Class
