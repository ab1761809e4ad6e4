' Lets the user create a new profile or edit an existing one, with name, age, sex and comments
' held in row 0 of the shared client-info dataset. The constructor stores the name and mode, and
' Loaded calls Main, which either leaves OK disabled for a new profile or loads the profile's CSV
' into the boxes. OK, or Enter, goes through PressOk to CreateProfile or UpdateProfile. Both copy
' the boxes into row 0 via UpdateInfo, write the table as CSV into the profile folder and close
' the window on success.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class EditProfileWindow
    ''' <summary>
    ''' Name of the existing profile, used to locate its folder; a new profile takes its name from
    ''' TextBoxName instead.
    ''' </summary>
    Dim ProfileName As String
    Dim NewProfile As Boolean
    Public Sub New(ByRef Name As String, ByVal NewProfileTF As Boolean)

        ProfileName = Name
        NewProfile = NewProfileTF
        InitializeComponent()

    End Sub


    Private Sub EditProfileWindow_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown
        ' Enter goes through PressOk, which does nothing while OK is disabled, so a too-short name
        ' cannot be submitted by keyboard either.
        If Keyboard.IsKeyDown(Key.Enter) = True Then
            PressOk()

        End If

        If Keyboard.IsKeyDown(Key.Escape) = True Then
            Me.Close()
        End If

    End Sub

    Public Sub Main()
        TextBoxName.Focus()
        If NewProfile Then
            ButtonOK.IsEnabled = False
        Else
            ' Loading sets TextBoxName, which fires TextChanged; OK is then forced on whatever the
            ' name's length.
            LoadProfile()
            ButtonOK.IsEnabled = True
        End If

    End Sub


    Private Sub EditProfileWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Main()
    End Sub

    Private Sub Button_Click_Ok(sender As Object, e As RoutedEventArgs)
        PressOk()
    End Sub

    Public Sub PressOk()

        If ButtonOK.IsEnabled Then
            If NewProfile Then
                CreateProfile(TextBoxName.Text)
            Else
                UpdateProfile(ProfileName)
            End If
        End If
    End Sub


    Public Sub LoadProfile()
        ' Load extant profile data.

        Dim ClientFile As String = My.Application.ProfilesFolder + ProfileName + "\" + My.Application.CurrentClientInfo
        ' Fills table 0 of the shared dataset from the profile's client file; every box below
        ' reads row 0 of it.
        My.Application.CSV.ReadCSVintoDataset(ClientFile, My.Application.ClientInfoDataSet, 0)

        TextBoxName.Text = My.Application.ClientInfoDataSet.Tables(0).Rows(0).Item("Name")
        TextBoxSex.Text = My.Application.ClientInfoDataSet.Tables(0).Rows(0).Item("Age")
        TextBoxAge.Text = My.Application.ClientInfoDataSet.Tables(0).Rows(0).Item("Sex")
        ' The "*LBK*" markers written by UpdateInfo are turned back into line breaks for display.
        TextBoxComments.Text = (My.Application.ClientInfoDataSet.Tables(0).Rows(0).Item("Comments")).ToString.Replace("*LBK*", Environment.NewLine)
    End Sub

    Public Sub CreateProfile(ByVal Name As String)
        ' Setup blank profile and data folder

        Dim Pathfile As String = My.Application.ProfilesFolder + Name
        Dim ExistsBool As Boolean
        Try
            ' Check results table is setup correctly
            My.Application.FormatDataSet(My.Application.OutputDataSet)
            ' Create client info table
            My.Application.CreateClientTable()

            UpdateInfo()

            ' Nothing is written and the window stays open unless ExistsBool comes back False.
            My.Application.CreateProfileFolder(Name, ExistsBool)
            If ExistsBool = False Then
                My.Application.CSV.DataTable2CSV(My.Application.ClientInfoDataSet.Tables(0), Pathfile + "\Client" + My.Application.Ext)
                My.Application.CSV.DataTable2CSV(My.Application.OutputDataSet.Tables(0), Pathfile + "\Results" + My.Application.Ext)
                My.Application.CurrentlySelectedProfile = Name
                MsgBox("Profile successfully created", MsgBoxStyle.Information)
                Me.Close()
            End If

        Catch ex As Exception
            MsgBox("Error creating profile", MsgBoxStyle.Exclamation)
        End Try


    End Sub

    Public Sub UpdateProfile(ByVal Name As String)
        Dim NewName As String
        Dim Pathfile As String = My.Application.ProfilesFolder + Name

        Try
            ' Need to commit updated datatable then output to file.
            UpdateInfo()
            My.Application.ClientInfoDataSet.AcceptChanges()

            NewName = TextBoxName.Text

            ' The folder is renamed before saving so the client file lands in the folder under its
            ' new name; RenameDirectory takes only the new name, not a full path.
            If Name <> NewName Then
                My.Computer.FileSystem.RenameDirectory(Pathfile, NewName)
                Pathfile = My.Application.ProfilesFolder + NewName
                My.Application.CurrentlySelectedProfile = NewName
            End If
            My.Application.CSV.DataTable2CSV(My.Application.ClientInfoDataSet.Tables(0), Pathfile + "\Client" + My.Application.Ext)
            MsgBox("Profile successfully saved.", MsgBoxStyle.Information)
            Me.Close()
        Catch ex As Exception
            MsgBox("Error saving profile.", MsgBoxStyle.Exclamation)
        End Try
    End Sub


    ''' <summary>
    ''' Row 0 must already exist, created by CreateClientTable or loaded by LoadProfile.
    ''' </summary>
    Public Sub UpdateInfo()
        My.Application.ClientInfoDataSet.Tables(0).Rows(0).Item("Name") = TextBoxName.Text
        My.Application.ClientInfoDataSet.Tables(0).Rows(0).Item("Age") = TextBoxSex.Text
        My.Application.ClientInfoDataSet.Tables(0).Rows(0).Item("Sex") = TextBoxAge.Text
        ' Line breaks are stored as a marker so the comment stays on one CSV line.
        My.Application.ClientInfoDataSet.Tables(0).Rows(0).Item("Comments") = TextBoxComments.Text.Replace(Environment.NewLine, "*LBK*")
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub TextBoxName_TextChanged(sender As Object, e As TextChangedEventArgs) Handles TextBoxName.TextChanged
        ' Names need at least two characters: "A" leaves OK disabled, "Al" enables it.
        If TextBoxName.Text.Length > 1 Then
            ButtonOK.IsEnabled = True
        Else
            ButtonOK.IsEnabled = False
        End If

    End Sub
End Class
