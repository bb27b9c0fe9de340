' Stand-in for PostProcess.exe, a site's uploader, which the post-processing step of the program
' runs from the program's own folder with the archive as its one argument. In place of the upload
' it copies the archive into the folder Uploads beside itself.
Imports System.IO

Module Program

    Sub Main(ByVal args As String())
        Dim uploadFolder As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Uploads")
        Directory.CreateDirectory(uploadFolder)
        Dim target As String = Path.Combine(uploadFolder, Path.GetFileName(args(0)))
        File.Copy(args(0), target, True)
        Console.WriteLine("Uploaded " & args(0) & " to " & target)
    End Sub

End Module
