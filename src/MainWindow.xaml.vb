Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input

Class MainWindow
    Sub Main()

    End Sub

    Private Sub MainWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        ' Show the splash screen before the window is fully loaded.
        My.Application.ShowSplash()
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        For Each SessionTypeRow As DataRow In My.Application.SessionTypesDataset.Tables(0).Rows
            ComboBoxSessionTypes.Items.Add(SessionTypeRow("Long Name"))
        Next
        LoadProfiles()
    End Sub

    ''' <summary>
    ''' Lists the profile folders, once each folder's Client.csv holds its name, and selects
    ''' CurrentlySelectedProfile, which a new or renamed profile sets.
    ''' </summary>
    Sub LoadProfiles()
        Dim SelectedProfile As String = My.Application.CurrentlySelectedProfile
        My.Application.CheckforFoldernameDiscrepancies()
        ListBoxProfiles.Items.Clear()
        For Each ProfileFolder As IO.DirectoryInfo In New IO.DirectoryInfo(My.Application.ProfilesFolder).GetDirectories()
            ListBoxProfiles.Items.Add(ProfileFolder.Name)
        Next
        ListBoxProfiles.SelectedItem = SelectedProfile
    End Sub

    Private Sub ListBoxProfiles_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ListBoxProfiles.SelectionChanged
        My.Application.CurrentlySelectedProfile = ListBoxProfiles.SelectedItem
        ButtonEditProfile.IsEnabled = ListBoxProfiles.SelectedItem IsNot Nothing
        ButtonResults.IsEnabled = ButtonEditProfile.IsEnabled
        ButtonAccuracy.IsEnabled = ButtonEditProfile.IsEnabled
    End Sub

    Private Sub Button_Click_NewProfile(sender As Object, e As RoutedEventArgs)
        Dim ProfileWindow As New EditProfileWindow("", True)
        ProfileWindow.Owner = Me
        ProfileWindow.ShowDialog()
        LoadProfiles()
    End Sub

    Private Sub Button_Click_EditProfile(sender As Object, e As RoutedEventArgs)
        Dim ProfileWindow As New EditProfileWindow(My.Application.CurrentlySelectedProfile, False)
        ProfileWindow.Owner = Me
        ProfileWindow.ShowDialog()
        LoadProfiles()
    End Sub

    Private Sub Button_Click_Results(sender As Object, e As RoutedEventArgs)
        Dim ResultsDataSet As New DataSet
        My.Application.CSV.ReadCSVintoDataset(My.Application.ProfilesFolder & My.Application.CurrentlySelectedProfile & My.Application.CurrentResults, ResultsDataSet, 0)
        Dim Results As New ResultsWindow(ResultsDataSet, My.Application.CurrentlySelectedProfile)
        Results.Owner = Me
        Results.ShowDialog()
    End Sub

    Private Sub Button_Click_Accuracy(sender As Object, e As RoutedEventArgs)
        Dim Accuracy As New AccuracyWindows(My.Application.CurrentlySelectedProfile)
        Accuracy.Owner = Me
        Accuracy.ShowDialog()
    End Sub

    Private Sub MainWindow_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' If the Enter key is pressed, run the application.

        If Keyboard.IsKeyDown(Key.Enter) Then
            Run()
        End If
    End Sub


    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        ' Show the Settings Window when the Settings button is clicked. The Settings Window allows the user to change application settings.
        Dim settings = New SettingsWindow()
        settings.ShowDialog()
        ' The save folder may have changed.
        LoadProfiles()
    End Sub


    Private Sub Button_Click_2(sender As Object, e As RoutedEventArgs)
        ' Show the About Window when the About button is clicked.
        Dim about = New AboutWindow()
        about.ShowDialog()
    End Sub


    Private Sub Button_Click_3(sender As Object, e As RoutedEventArgs)
        ' Show the Stimulus Window when the Run button is clicked. This runs the experiment.
        Run()

    End Sub

    ''' <summary>
    ''' Hide does not raise Closing, so running skips the exit prompt and the main window can be
    ''' shown again.
    ''' </summary>
    Sub Run()
        ' Hide the main window and open the StimulusWindow, which presents the stimuli, for the chosen profile and session type.
        If ListBoxProfiles.SelectedItem Is Nothing Or ComboBoxSessionTypes.SelectedItem Is Nothing Then
            MsgBox("Please choose a profile and a session type.", MsgBoxStyle.Information)
            Exit Sub
        End If
        Dim SessionType As String = Nothing
        My.Application.GetinfoFromSessionTypesFile("Long Name", ComboBoxSessionTypes.SelectedItem, "Short Name", SessionType)
        Me.Hide()
        Dim window = New StimulusWindow(My.Application.CurrentlySelectedProfile, SessionType)
        window.Show()
    End Sub

    ''' <summary>
    ''' When ForceClose is True the window closes with no prompt.
    ''' </summary>
    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' Ask the user for confirmation before exiting the application.
        If My.Application.ForceClose = False Then
            Dim result As MessageBoxResult = MessageBox.Show("Are you sure you want to exit?", "Exit Program", MessageBoxButton.YesNo, MessageBoxImage.Question)
            If result = MessageBoxResult.Yes Then
                ' Shutdown ends the whole application, including any other open windows.
                My.Application.Shutdown()
            Else
                ' Cancelling keeps the main window open.
                e.Cancel = True
            End If
        End If
    End Sub

    Private Sub Button_Click_4(sender As Object, e As RoutedEventArgs)
        ' Save the current settings and close the window.
        My.Settings.Save()
        ' Close raises MainWindow_Closing, so the exit prompt still appears; the settings are
        ' already saved even if the user answers No.
        Me.Close()
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        ' When the user presses the "Change Session" Button at the bottom of the Main Window, show the Session type window.
        Dim session = New SessionTypes()
        ' An owned dialog stays above the main window.
        session.Owner = Me
        session.ShowDialog()

    End Sub

End Class
