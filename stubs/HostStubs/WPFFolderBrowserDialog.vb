' Stand-in for the folder dialog of the WPFFolderBrowser library, which no registry serves: the
' Windows Forms folder dialog under the members the program calls.
Namespace WPFFolderBrowser

    Public Class WPFFolderBrowserDialog
        Public Property InitialDirectory As String
        Public Property FileName As String

        ''' <summary>True when a folder was chosen; FileName then holds it.</summary>
        Public Function ShowDialog() As Boolean
            Using dialog As New System.Windows.Forms.FolderBrowserDialog With {.SelectedPath = InitialDirectory}
                If dialog.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return False
                FileName = dialog.SelectedPath
                Return True
            End Using
        End Function
    End Class

End Namespace
