' Shows a window whose Loaded handler is empty, so it holds no logic.
Imports System.Windows

Public Class LoadingWindow

    Private Sub LoadingWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    End Sub
End Class
