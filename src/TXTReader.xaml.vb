Imports System.Windows
Public Class TXTReader

    Private Sub TXTReader_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Appends the resource text, so each Loaded event adds another copy.
        RichTXTBox1.AppendText(My.Resources.Variable_Definitions)
    End Sub

End Class
