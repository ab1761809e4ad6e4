Imports System.Windows
Public Class Splash

    Private Sub Splash_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        LBL1.Content = My.Application.Info.Copyright
    End Sub
End Class
