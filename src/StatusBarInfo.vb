Imports System.ComponentModel

''' <summary>
''' What a worker reports with its progress: which bar it drives, that bar's maximum, a message,
''' and the worker's DoWorkEventArgs, whose Argument is the check box of the step.
''' </summary>
Public Class StatusBarInfo
    Public Enum ENUM_PGB
        ONE
        TWO
    End Enum

    Public Property PGBMaximum As Integer
    Public Property PGBNumber As ENUM_PGB
    Public Property Message As String
    Public Property DoWorkEventArgs As DoWorkEventArgs
End Class
