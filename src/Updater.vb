Imports System.IO
Imports System.Windows

#Region "Updater Code"
Public Class Updater

    Private URL As String = My.Application.Website & "download/version.xml"
    Public URLDownload As String = ""

    Dim UpdaterAppName As String = "\UpdaterApplication2.exe"
    Dim SetupFileName As String = "\CPPSetup.exe"
    Public UpDateAvailable As Boolean

    Public SenderRoutine As String
    Public ConnectedtoInternet As Boolean

    Dim UpdaterDataSet As New DataSet
    Dim VersionNoNew As Integer


    Public Sub CheckForUpdatesToolStrip()
        Dim threadUpdater As New System.Threading.Thread(AddressOf CheckForUpdates)
        SenderRoutine = "ToolStripMenu"
        threadUpdater.Start()
    End Sub
    Public Sub CheckForUpdatesNotToolStrip()
        Dim threadUpdater As New System.Threading.Thread(AddressOf CheckForUpdates)
        SenderRoutine = "NotToolStripMenu"
        threadUpdater.Start()
    End Sub

    Public Sub CheckVersionStatus()
        CreateUpdaterDataSet()  'create the dataset
        Dim VersionNoCurrent As Integer = CInt(UpdaterDataSet.Tables(0).Rows(0).Item(0))  'Read Current versions #
        UpDateAvailable = False
        Try  'checks to see if online versions # read correctly as integer
            UpdaterDataSet.Reset()  'remove the dataset
            UpdaterDataSet.ReadXml(My.Application.AppDataPath & "\version.xml", XmlReadMode.ReadSchema) 'read online xml file
            VersionNoNew = CInt(UpdaterDataSet.Tables(0).Rows(0).Item(0)) 'Read Version #
            URLDownload = CStr(UpdaterDataSet.Tables(0).Rows(2).Item(1)) 'Read actual URL of download
            If VersionNoNew > VersionNoCurrent Then 'if online version # > than current version #, then available
                UpDateAvailable = True
                MergeDataSetWithOnlineInfo()  'merge online xml with current ones and read
            Else
                UpDateAvailable = False
            End If
        Catch ex As Exception 'if version # could not be read for one reason or another
            'Do nothing
        End Try
    End Sub

    Public Sub CheckForUpdates() 'program
        Dim WebClient As New System.Net.WebClient
        If My.Computer.FileSystem.FileExists(My.Application.AppDataPath & "\version.xml") = True Then
            Try
                IO.File.Delete(My.Application.AppDataPath & "\version.xml")
            Catch ex As Exception
            End Try
        End If
        Try  'to download xml file
            WebClient.DownloadFile(URL, My.Application.AppDataPath & "\version.xml")
            ConnectedtoInternet = True
        Catch ex As Exception  'if not able to download xml file
            ConnectedtoInternet = False
        End Try

        If ConnectedtoInternet = True Then  'if able to dowload xml file from website
            CheckVersionStatus()    'check and see if update is available
            If UpDateAvailable = True Then  'version online # > version current #
                Dim Choice As Windows.MessageBoxResult = MessageBox.Show("There is a new version available for download.  Press OK to exit and continue with the update.", "Update Available", System.Windows.MessageBoxButton.OKCancel, System.Windows.MessageBoxImage.Information)
                If Choice = Windows.MessageBoxResult.OK Then

                    Try
                        File.Delete(My.Application.AppDataPath & UpdaterAppName)
                    Catch ex As Exception
                    End Try
                    Try
                        My.Computer.FileSystem.CopyFile(My.Application.Info.DirectoryPath & UpdaterAppName, My.Application.AppDataPath & UpdaterAppName)  'Copies updater to appdatapath

                        Dim newProcess As New Process
                        Dim newProcessInfo As New ProcessStartInfo(My.Application.AppDataPath & UpdaterAppName)

                        newProcess.StartInfo = newProcessInfo
                        newProcess.Start()
                        End
                    Catch ex As Exception
                        MsgBox("The updater could not be started. " & ex.Message, MsgBoxStyle.Exclamation, My.Application.Info.ProductName)
                    End Try

                ElseIf Choice = Windows.MessageBoxResult.Cancel Then
                    'Do nothing
                End If

            ElseIf UpDateAvailable = False Then 'version online # < version current #,  then no update available
                Try
                    File.Delete(My.Application.AppDataPath & "\version.xml")
                Catch ex As Exception
                End Try
                If SenderRoutine = "ToolStripMenu" Then
                    MsgBox("There are no new updates to download.", MsgBoxStyle.Information, My.Application.Info.ProductName)
                End If
            End If

        ElseIf ConnectedtoInternet = False Then
            If SenderRoutine = "ToolStripMenu" Then
                'No internet connection found
                MsgBox("No internet connection found.  Please connect to the internet in order to download updates.", MsgBoxStyle.Exclamation, "No Internet Connection Found")
            End If
        End If
    End Sub
    Public Sub CreateUpdaterDataSet()
        UpdaterDataSet.Reset()
        Dim UpdaterTable As New DataTable

        Dim Row1 As DataRow = UpdaterTable.NewRow
        Dim Row2 As DataRow = UpdaterTable.NewRow
        Dim Row3 As DataRow = UpdaterTable.NewRow
        Dim Row4 As DataRow = UpdaterTable.NewRow

        Dim Column1 = New DataColumn("Var1", Type.GetType("System.String"))
        Dim Column2 = New DataColumn("Var2", Type.GetType("System.String"))
        Dim Column3 = New DataColumn("ID", Type.GetType("System.String"))

        UpdaterTable.Columns.Add(Column1)
        UpdaterTable.Columns.Add(Column2)
        UpdaterTable.Columns.Add(Column3)

        Row1(0) = My.Application.Info.Version.ToString
        Row1(1) = "1500000" 'Size of download in bytes
        Row1(2) = 1

        UpdaterTable.Rows.Add(Row1)

        Row2(0) = "SetupFileLocation" 'Do Not Change variable name unless changed in the Updater!!!
        Row2(1) = My.Application.AppDataPath & SetupFileName
        Row2(2) = 2

        UpdaterTable.Rows.Add(Row2)

        Row3(0) = "URL" 'Do Not Change variable name unless changed in the Updater!!!
        Row3(1) = URLDownload
        Row3(2) = 3

        UpdaterTable.Rows.Add(Row3)

        Row4(0) = "ApplicationName" 'Do Not Change variable name unless changed in the Updater!!!
        Row4(1) = My.Application.Info.AssemblyName
        Row4(2) = 4

        UpdaterTable.Rows.Add(Row4)

        UpdaterDataSet.Tables.Add(UpdaterTable)
        LoadVersionInfoIntoTable(My.Application.Info.Version.ToString)
    End Sub
    Public Sub DumpVersionInfo()
        Try
            IO.File.Delete(My.Application.AppDataPath & "\version.xml")
            UpdaterDataSet.WriteXml(My.Application.AppDataPath & "\version.xml", XmlWriteMode.WriteSchema)
        Catch ex As Exception
        End Try
    End Sub
    Public Sub MergeDataSetWithOnlineInfo()
        UpdaterDataSet.Tables(0).Rows(1).Item(1) = My.Application.AppDataPath & SetupFileName  'Local Path of Setup File
        UpdaterDataSet.Tables(0).Rows(2).Item(1) = URLDownload 'webpage to retrieve file
        Try
            IO.File.Delete(My.Application.AppDataPath & "\version.xml")
            UpdaterDataSet.WriteXml(My.Application.AppDataPath & "\version.xml", XmlWriteMode.WriteSchema) 'write to xml
        Catch ex As Exception
        End Try
    End Sub

    Public Sub LoadVersionInfoIntoTable(VersionString As String)
        Dim CleanVersionString As String = ""
        For Each c As Char In VersionString
            If c <> "." Then
                CleanVersionString &= c
            End If
        Next
        UpdaterDataSet.Tables(0).Rows(0).Item(0) = CleanVersionString
        VersionNoNew = CInt(CleanVersionString)
    End Sub

End Class
#End Region
