' Collects a height and a subject, stores them on the application object when the button is
' clicked, then closes. Both TextChanged handlers apply the same test, so the button is enabled
' only while both boxes hold at least one character, whichever box was edited last.
Imports System.Windows
Imports System.Windows.Controls

Public Class InputText

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs) Handles button.Click

        My.Application.Height = txtbox_height.Text
        My.Application.Subject = txtbox_subject.Text
        Me.Close()

    End Sub

    Private Sub txtbox_height_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtbox_height.TextChanged
        If (txtbox_height.Text.Length > 0 And txtbox_subject.Text.Length > 0) Then
            button.IsEnabled = True
        Else
            button.IsEnabled = False
        End If

    End Sub

    Private Sub txtbox_subject_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtbox_subject.TextChanged
        If (txtbox_height.Text.Length > 0 And txtbox_subject.Text.Length > 0) Then
            button.IsEnabled = True
        Else
            button.IsEnabled = False
        End If
    End Sub
End Class
