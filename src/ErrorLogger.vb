Imports System.IO

''' <summary>
''' The program's log: MainWindow's constructor opens LogStream and hangs Listener on Trace, so
''' every Trace line and every error logged here goes to the log file.
''' </summary>
Public Module ErrorLogger
    Public LogStream As FileStream
    Public Listener As TextWriterTraceListener

    Public Sub LogError(ByVal ex As Exception, ByVal message As String)
        Trace.WriteLine(message)
        Trace.WriteLine(ex.ToString())
    End Sub
End Module
