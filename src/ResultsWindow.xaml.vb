' Shows table 0 of the given dataset in a grid titled with the profile name. A label appears when
' the table has no rows, and buttons close the window or open the profile's folder in Explorer.
Imports System.Windows

Public Class ResultsWindow
    Dim DTBL As DataTable
    Dim ProfileName As String

    Public Sub New(ByVal SRC As DataSet, ByVal Prof As String)


        InitializeComponent()
        DTBL = SRC.Tables(0)
        ProfileName = Prof


    End Sub
    Public Sub Main()
        Lbl1.Visibility = Visibility.Hidden

        DG_ViewResults.ItemsSource = DTBL.DefaultView
        If DTBL.Rows.Count < 1 Then

            Lbl1.Visibility = Visibility.Visible
        End If
        Me.Title = "Results - " & ProfileName

    End Sub
    Private Sub ResultsWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        Main()

    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()

    End Sub

    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        ' Start explorer in appropriate profile folder.

        Dim Pathfile As String = My.Application.ProfilesFolder + ProfileName
        ' Explorer opens the folder path built from ProfilesFolder and the profile name.
        Process.Start("explorer.exe", "/open, " + Pathfile)
    End Sub
End Class
