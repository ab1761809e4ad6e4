' Loads the stored application settings into the window's controls when it opens, lets the user
' edit them, and writes them back to My.Settings through UpdateData. Loading fills the combo boxes
' before selecting stored values in them, because selection matches against the added items. Probe
' order is kept in a field that the selection handler updates and UpdateData copies on save. Other
' handlers reset the program's data folder to defaults, start an update check, and let the user
' pick the profile save folder.
Imports System.Windows
Imports System.Windows.Controls
Public Class SettingsWindow

    ''' <summary>
    ''' Carries the chosen probe order from the selection handler to UpdateData, which saves this
    ''' field rather than reading the combo box.
    ''' </summary>
    Dim RandomProbeTF As Boolean


    Private Sub SettingsWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Main()
    End Sub

    ''' <summary>
    ''' The order matters: SetupCombos must add the items before LoadCombobox selects by value, or
    ''' no item would match.
    ''' </summary>
    Sub Main()
        SetupCombos()
        LoadCombobox()
        LoadTextANDCheckBoxes()
    End Sub

    Sub LoadTextANDCheckBoxes()
        TextBox_ISI.Text = My.Settings.ISI

        If My.Settings.FullScreen = True Then
            CheckBoxFullScreen.IsChecked = True
        Else
            CheckBoxFullScreen.IsChecked = False
        End If

        If My.Settings.BiofeedbackPromptIMG = True Then
            CheckBoxBlockPromptIMG.IsChecked = True
        Else
            CheckBoxBlockPromptIMG.IsChecked = False
        End If


        If My.Settings.CuePromptDisplay = True Then
            CheckBoxCuePrompt.IsChecked = True
        Else
            CheckBoxCuePrompt.IsChecked = False
        End If

        TxtBoxSaveFolder.Text = My.Settings.SaveProfileFolder

    End Sub

    Sub SetupCombos()
        Combobox_FontSize.Items.Add("36")
        Combobox_FontSize.Items.Add("48")
        Combobox_FontSize.Items.Add("60")
        Combobox_FontSize.Items.Add("72")
        Combobox_FontSize.Items.Add("84")
        Combobox_FontSize.Items.Add("96")
        Combobox_ProbeOrder.Items.Add("Random Order")
        Combobox_ProbeOrder.Items.Add("Not Random")
    End Sub

    Sub LoadCombobox()

        If My.Settings.RandomProbe = True Then
            ' Selection is by string equality with the items added in SetupCombos, so this text
            ' must match them exactly.
            Combobox_ProbeOrder.SelectedItem = "Random Order"
            RandomProbeTF = True
        Else
            Combobox_ProbeOrder.SelectedItem = "Not Random"
            RandomProbeTF = False
        End If

        ' The size is matched as text, so a stored 48 selects "48". A size not in the list leaves
        ' nothing selected, and saving then keeps the stored size.
        Combobox_FontSize.SelectedItem = My.Settings.FontSize.ToString

        Combobox_FontSize.Focus()


    End Sub

    Sub UpdateData()
        My.Settings.ISI = TextBox_ISI.Text
        ' CInt parses the selected text, so "72" becomes 72.
        If Combobox_FontSize.SelectedItem IsNot Nothing Then My.Settings.FontSize = CInt(Combobox_FontSize.SelectedItem)
        My.Settings.RandomProbe = RandomProbeTF

        If CheckBoxFullScreen.IsChecked = True Then
            My.Settings.FullScreen = True
        Else
            My.Settings.FullScreen = False
        End If


        If CheckBoxBlockPromptIMG.IsChecked = True Then
            My.Settings.BiofeedbackPromptIMG = True
        Else
            My.Settings.BiofeedbackPromptIMG = False
        End If

        If CheckBoxCuePrompt.IsChecked = True Then
            My.Settings.CuePromptDisplay = True
        Else
            My.Settings.CuePromptDisplay = False
        End If

        ' An empty box leaves both the stored folder and the application's ProfilesFolder
        ' unchanged. Otherwise both are set, so the running application uses the new folder as
        ' well.
        If TxtBoxSaveFolder.Text.Length > 0 Then
            My.Settings.SaveProfileFolder = TxtBoxSaveFolder.Text
            My.Application.ProfilesFolder = My.Settings.SaveProfileFolder
        End If

        ' Without Save, the changes would last only for this session.
        My.Settings.Save()

    End Sub

    ''' <summary>
    ''' Closes without calling UpdateData, so unsaved edits are dropped.
    ''' </summary>
    Private Sub Button_Click_2(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    ''' <summary>
    ''' Saves but keeps the window open, unlike the handler below, which saves and then closes.
    ''' </summary>
    Private Sub Button_Click_3(sender As Object, e As RoutedEventArgs)
        UpdateData()
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        UpdateData()
        Close()
    End Sub

    Private Sub Combobox_ProbeOrder_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles Combobox_ProbeOrder.SelectionChanged
        ' Any other value, including no selection, counts as not random.
        If Combobox_ProbeOrder.SelectedItem = "Random Order" Then
            RandomProbeTF = True
        Else
            RandomProbeTF = False
        End If
    End Sub

    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        Dim ans As MessageBoxResult

        ans = MessageBox.Show("Are you sure you want to reset to default settings?",
                              "Reest to Default?",
                               MessageBoxButton.YesNo,
                             MessageBoxImage.Question)

        If ans = MessageBoxResult.Yes Then
            Dim ResetDone As Boolean = False
            ' Deletes the whole AppDataPath tree, recreates the folders and loads the default
            ' setup. An exception at any step shows the in-use message, and ResetDone stays False,
            ' so the success message is skipped.
            Try
                If My.Computer.FileSystem.DirectoryExists(My.Application.AppDataPath) Then
                    My.Computer.FileSystem.DeleteDirectory(My.Application.AppDataPath, FileIO.DeleteDirectoryOption.DeleteAllContents)

                End If
                My.Application.CreateProgramFolders()
                My.Application.LoadDefaultSetup()
                ResetDone = True
            Catch ex As Exception
                MsgBox("Cannot reset to default. The program folder is being used by another process.", vbExclamation)
            End Try

            If ResetDone Then
                MsgBox("The program has been reset to default settings.", vbInformation)
            End If

        ElseIf ans = MessageBoxResult.Cancel Then
            ' Cancel was clicked.
        End If

    End Sub

    Private Sub button_Click_4(sender As Object, e As RoutedEventArgs) Handles button.Click
        ' The update check is handed to a fresh Updater created on each click.
        Dim UC As New Updater
        UC.CheckForUpdatesToolStrip()
    End Sub

    Private Sub BTNChangeFolder_Click(sender As Object, e As RoutedEventArgs) Handles BTNChangeFolder.Click
        Dim FolderB As New System.Windows.Forms.FolderBrowserDialog()
        FolderB.ShowNewFolderButton = True
        If (FolderB.ShowDialog() = System.Windows.Forms.DialogResult.OK) Then
            ' A backslash is appended so the stored path ends in a separator, for example C:\Data
            ' becomes C:\Data\.
            TxtBoxSaveFolder.Text = FolderB.SelectedPath & "\"
        End If

    End Sub
End Class
