' Stand-in for the Ookii.Dialogs.Wpf library, which the package registry does not serve: its two
' dialogs hand on to the Windows Forms folder browser and the WPF save-file dialog.
Namespace Ookii.Dialogs.Wpf

    Public Class VistaFolderBrowserDialog
        Public Property SelectedPath As String

        Public Function ShowDialog() As Boolean?
            Using dialog As New System.Windows.Forms.FolderBrowserDialog With {.SelectedPath = SelectedPath}
                If dialog.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return False
                SelectedPath = dialog.SelectedPath
                Return True
            End Using
        End Function
    End Class

    Public Class VistaSaveFileDialog
        Public Property Filter As String
        Public Property FileName As String

        Public Function ShowDialog() As Boolean?
            Dim dialog As New Microsoft.Win32.SaveFileDialog With {.Filter = Filter, .FileName = FileName}
            Dim result As Boolean? = dialog.ShowDialog()
            FileName = dialog.FileName
            Return result
        End Function
    End Class

End Namespace
