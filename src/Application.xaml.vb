Imports System.IO
Imports System.Reflection

Class Application

    ''' <summary>
    ''' The version of this program and the folder it runs from.
    ''' </summary>
    Public Class AssemblyInfo
        Public Property Version As Version
        Public Property DirectoryName As String
    End Class

    Public Function GetAssemblyInfo() As AssemblyInfo
        Dim programAssembly As Assembly = Assembly.GetExecutingAssembly()
        Return New AssemblyInfo With {
            .Version = programAssembly.GetName().Version,
            .DirectoryName = Path.GetDirectoryName(programAssembly.Location)}
    End Function

End Class
