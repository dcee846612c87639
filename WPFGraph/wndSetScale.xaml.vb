Imports System.Windows

''' <summary>
''' The graph's "Set scale..." dialog. The caller fills the four boxes, and after ShowDialog returns
''' True it reads xmin, xmax, ymin and ymax. Cancel or closing leaves the scale to the caller.
''' </summary>
Public Class wndSetScale
    Public xmin As Double
    Public xmax As Double
    Public ymin As Double
    Public ymax As Double

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        If Not (Double.TryParse(txtXmin.Text, xmin) And Double.TryParse(txtXmax.Text, xmax) And
                Double.TryParse(txtYmin.Text, ymin) And Double.TryParse(txtYmax.Text, ymax)) Then
            MessageBox.Show("Each limit must be a number.", "Set scale")
        ElseIf Not (xmin < xmax And ymin < ymax) Then
            MessageBox.Show("Each minimum must be below its maximum.", "Set scale")
        Else
            DialogResult = True
        End If
    End Sub
End Class
