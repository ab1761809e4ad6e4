Public Class AboutWindow

    Private Sub AboutWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        LBLProduct.Content = My.Application.Info.ProductName
        ' Version.ToString without arguments gives every part of the version, such as 1.0.0.0.
        LBLVersion.Content = "Version " & My.Application.Info.Version.ToString
        LBLCopyright.Content = My.Application.Info.Copyright
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub
End Class
