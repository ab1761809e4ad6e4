' Serves as the WPF application object and as a shared toolbox for the rest of the program, which
' reaches its public fields and helpers through My.Application. At startup it prepares the
' per-user application data folder, loads the default word, level, sentence and session-type
' tables from it, sets folder permissions and starts an update check. The folder is extracted from
' the embedded Files.zip when it is new, has no subfolders, or carries a version stamp other than
' the running assembly's. Most helpers build, reshape or search DataTables in the column layout
' that FormatDataSet defines, look up level numbers and descriptives, compute response accuracy
' and build date and time stamps for file names. CreateProgramFolders must run before
' LoadDefaultSetup, because LoadDefaultSetup reads from DefaultFolder, which extraction creates.
Imports System.Threading
Imports System.Reflection
Imports System.IO
Imports System.IO.Compression

Class Application
    Inherits System.Windows.Application
    Public MyDocumentsPath As String = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
    Public ProfilesFolder As String
    ''' <summary>
    ''' AppDataPath ends in a backslash, so folder and file names below are appended to it directly;
    ''' DefaultFolder and ImagesFolder are built from it when the fields are initialised.
    ''' </summary>
    Public AppDataPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\" + My.Application.Info.ProductName + "\"
    Public DefaultFolder As String = AppDataPath + "Default\"
    Public ImagesFolder As String = AppDataPath + "Images\"
    ''' <summary>
    ''' These five are bare file names that get joined to DefaultFolder or to a profile folder;
    ''' SessionTypesFile, by contrast, is already a full path inside AppDataPath.
    ''' </summary>
    Public WordlistFile As String = "wordlist.csv"
    Public LevelsFile As String = "levels.csv"
    Public SentencesFile As String = "sentences.csv"
    Public SentencesMultipleFile As String = "sentences-multiple.csv"
    Public LevelDescriptivesFile As String = "level descriptives.csv"
    Public SessionTypesFile As String = AppDataPath + "session types.csv"
    'outputfiles
    Public CurrentClientInfo As String = "Client.csv"
    ''' <summary>
    ''' The results names start with a backslash so they can be appended to a folder path that has
    ''' no trailing separator; those ending in a space carry no extension and serve as name
    ''' prefixes.
    ''' </summary>
    Public CurrentResults As String = "\Results.csv"
    Public CurrentResultsDate As String = "\Results "
    Public BaselineProbeResults As String = "\Baseline probe "
    Public MaintenanceProbeResults As String = "\Maintenance probe "
    Public TreatmentProbeResults As String = "\Treatment probe "
    Public TreatmentProbeResultsPRE As String = "\Treatment Probe (PRE)"
    Public TreatmentProbeResultsPOST As String = "\Treatment Probe (POST)"
    Public SentenceProbeResults As String = "\Sentence probe "
    Public ForceClose As Boolean = False
    Public Website As String = "http://reporting.cpp-reports.example/CPP/"
    Public ErrorReportSite As String = "http://reporting.cpp-reports.example/reporting/errorreport.php"

    'Info for CSV file
    Public Ext As String = ".csv"
    Public Subject As String
    Public CSV As New CSV

    'file format
    Public AppCanRun As Boolean = True

    'Datasets
    Public WordsDataSet As New DataSet
    Public OutputDataSet As New DataSet
    Public ClientInfoDataSet As New DataSet
    Public TreatmentProbeDataSet As New DataSet
    Public BaselineProbeDataSet As New DataSet
    Public LevelsDataSet As New DataSet
    Public LevelDescriptivesDataSet As New DataSet
    Public SentencesDataSet As New DataSet
    Public SentencesMultipleDataSet As New DataSet
    Public SentencesProbeDataSet As New DataSet
    Public SessionTypesDataset As New DataSet

    'columns
    Private WordCol As Integer = 0
    Private ConsonantalCol As Integer = 1
    Private TargetCol As Integer = 2
    Private LevelCol As Integer = 3
    Private TrialCol As Integer = 4
    Private ResponseCol As Integer = 5
    Private ResponseTimeCol As Integer = 6
    Private ProbeCol As Integer = 7

    'categories for reports
    Public RCategory_Dar As String = "Dar"
    Public RCategory_Dor As String = "Dor"
    Public RCategory_Dir As String = "Dir"
    Public RCategory_Der As String = "Der"
    Public RCategory_VS As String = "VS"
    Public RCategory_VU As String = "VU"
    Public RCategory_Ra As String = "Ra"
    Public RCategory_Ro As String = "Ro"
    Public RCategory_Ru As String = "Ru"
    Public RCategory_Ri As String = "Ri"
    Public RCategory_Re As String = "Re"
    Public RCategory_Ry As String = "Ry"


    'column names
    Public ColWord As String = "Word"
    Public ColCV As String = "C_or_V"
    Public ColLength As String = "Length"
    Public ColComplexity As String = "Complexity"
    Public ColBackness As String = "Backness"
    Public ColCategory As String = "Category"
    Public ColTarget As String = "Target"
    Public ColSubCategory As String = "Subcategory"
    Public ColRhyme As String = "Rhyme"
    Public ColImage As String = "Image"
    Public ColTrial As String = "Trial"
    Public ColResponse As String = "Response"
    Public ColResponseTime As String = "Response Time"
    Public ColProbe As String = "Probe"
    Public ColSentence As String = "Sentence"
    Public ColCurrentLevel As String = "Current Level"
    Public ColFrequency As String = "Frequency"
    Public ColMode As String = "Mode"
    Public ColComplexityLevel As String = "Complexity Level"
    Public ColOrder As String = "Order"
    Public ColAccuracy As String = "Accuracy"
    Public ColAccuracy10Trials As String = "Accuracy 10 Trials"
    Public ColSessionType As String = "Session Type"
    Public ColDate As String = "Date"
    Public ColUse As String = "FeedbackUse"
    Public ColTime As String = "Time"
    Public ColOverallSessionNumber As String = "Overall Session Number"
    Public ColSessionNumber As String = "Session Type Number"
    Public ColTreatmentORProbeNumber As String = "Treatment Probe Number"
    Public ColSubject As String = "Subject"
    Public ColModelExpected As String = "Model Expected"
    Public ColKRExpected As String = "KR Expected"
    Public ColKPExpected As String = "KP Expected"
    Public ColPrePracticeDuration As String = "Prepractice Duration"
    Public ColPrePracticeMRI1 As String = "Prepractice MRI 1"
    Public ColPrePracticeMRI2 As String = "Prepractice MRI 2"
    Public ColSelf_Eval As String = "Self_Eval"
    Public Col_BiofeedbackPromptFreq As String = "Ultrasound Frequency"
    Public Col_SelfEvalAccuracy As String = "Self-eval Accuracy"
    Public Col_TonePresented As String = "Tone"
    Public Col_Height As String = "Height"
    Public Col_Version As String = "Version"
    Public Col_TimeofResponse As String = "Response Timestamp"
    Public ColClinicianPrompt As String = "Clinician Prompt"
    Public Height As String

    Public CurrentlySelectedProfile As String
    ''' <summary>
    ''' Returns True when Number divides evenly by Multiple, so a Number of 0 is a multiple of
    ''' anything; when Multiple is 0 no Return is reached and the function yields Boolean's default,
    ''' False, which also avoids a division by zero.
    ''' </summary>
    Public Function IsMultiple(ByVal Number As Integer, ByVal Multiple As Integer) As Boolean
        If Multiple <> 0 Then
            If Number Mod Multiple = 0 Then
                Return True
            Else : Return False
            End If
        End If
    End Function
    ''' <summary>
    ''' Mod keeps the sign of Number, so -3 Mod 2 is -1 and negative odd numbers still return False.
    ''' </summary>
    Public Function IsEven(ByVal Number As Long) As Boolean
        Return Number Mod 2 = 0
    End Function
    ''' <summary>
    ''' Folders are created (and extracted if needed) before the default tables are read from them,
    ''' and permissions are set only after the folder is certain to exist.
    ''' </summary>
    Private Sub Application_Startup(ByVal sender As Object, ByVal e As System.Windows.StartupEventArgs) Handles Me.Startup

        CreateProgramFolders()
        LoadDefaultSetup()
        ACLControl(AppDataPath)
        CheckForUpdates()
    End Sub
    ''' <summary>
    ''' For each subfolder of AppDataPath that holds a levels file, adds an empty FREQ_KPFeedback
    ''' column when it is missing and writes the file back; the same DataSet is reused for every
    ''' folder, and files that already have the column are rewritten unchanged.
    ''' </summary>
    Public Sub UpdatelevelsFiles()
        Dim LevelsData As New DataSet
        Dim di As New IO.DirectoryInfo(AppDataPath)
        For Each DirInfo As IO.DirectoryInfo In di.GetDirectories()
            Dim Temp = DirInfo.ToString
            Dim FileRead = AppDataPath + Temp + "\" + LevelsFile
            If My.Computer.FileSystem.FileExists(FileRead) = True Then
                CSV.ReadCSVintoDataset(FileRead, LevelsData, 0)
                Dim ColExists As Boolean = False
                ' The column name comparison is exact and case-sensitive, so a header spelled with
                ' different case counts as missing and gets a second column added.
                For Each Col As DataColumn In LevelsData.Tables(0).Columns
                    If Col.ColumnName = "FREQ_KPFeedback" Then
                        ColExists = True
                    End If
                Next
                If ColExists = False Then
                    LevelsData.Tables(0).Columns.Add("FREQ_KPFeedback")
                    For Each row As DataRow In LevelsData.Tables(0).Rows
                        row("FREQ_KPFeedback") = Nothing
                    Next
                End If
                ' Changes are accepted before DataTable2CSV writes the table out.
                LevelsData.AcceptChanges()
                CSV.DataTable2CSV(LevelsData.Tables(0), FileRead)

            End If

        Next
    End Sub
    Public Sub CheckForUpdates()

        Dim Installer As New Updater
        Installer.CheckForUpdatesNotToolStrip()

    End Sub
    ''' <summary>
    ''' Thread.Sleep runs on the calling thread, so when called from the UI thread the whole
    ''' interface is blocked for the two seconds the splash is visible.
    ''' </summary>
    Public Sub ShowSplash()
        Dim Splashscreen As New Splash
        Splashscreen.Show()
        Thread.Sleep(2000)
        Splashscreen.Hide()
    End Sub
    ''' <summary>
    ''' Grants the current Windows user a FullControl allow rule on the given folder by reading its
    ''' ACL, adding the rule and writing the ACL back; any failure (typically insufficient rights to
    ''' change the ACL) is reported to the user and sent through ErrorReport instead of being
    ''' thrown.
    ''' </summary>
    Public Sub ACLControl(ByVal Folder As String)
        Try
            Dim info As New System.IO.DirectoryInfo(Folder)
            Dim Sec As System.Security.AccessControl.DirectorySecurity = info.GetAccessControl
            Dim NAME As String = System.Environment.UserDomainName & "\" & System.Environment.UserName
            Sec.AddAccessRule(New System.Security.AccessControl.FileSystemAccessRule(NAME, System.Security.AccessControl.FileSystemRights.FullControl, System.Security.AccessControl.AccessControlType.Allow))
            System.IO.Directory.SetAccessControl(Folder, Sec)
        Catch ex As Exception

            MsgBox("You are running " + My.Application.Info.ProductName + " under a user account with limited permissions.  For best performance, plase restart the application under a less restrictive user account or 'run this program as an Administrator.'", MsgBoxStyle.Information)
            ErrorReport.GenerateReport(ex.Message, ex.ToString, ErrorReportSite, "")


        End Try

    End Sub
    ''' <summary>
    ''' Sends any exception that reaches the WPF dispatcher to the error report site; e.Handled is
    ''' not set, so WPF still treats the exception as unhandled afterwards.
    ''' </summary>
    Private Sub Application_DispatcherUnhandledException(ByVal sender As Object, ByVal e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        Dim st As New StackTrace()
        ErrorReport.GenerateReport(e.Exception.ToString, e.Exception.Message, ErrorReportSite, st.GetFrame(0).GetFileLineNumber())
    End Sub
    ''' <summary>
    ''' Loads every default table from DefaultFolder, then makes sure the session types file and the
    ''' client template exist in AppDataPath; each existing file is kept so that user edits survive
    ''' restarts.
    ''' </summary>
    Public Sub LoadDefaultSetup()
        CSV.ReadCSVintoDataset(DefaultFolder + WordlistFile, WordsDataSet, 0)
        CSV.ReadCSVintoDataset(DefaultFolder + LevelsFile, LevelsDataSet, 0)
        CSV.ReadCSVintoDataset(DefaultFolder + SentencesFile, SentencesDataSet, 0)
        CSV.ReadCSVintoDataset(DefaultFolder + SentencesMultipleFile, SentencesMultipleDataSet, 0)
        CSV.ReadCSVintoDataset(DefaultFolder + LevelsFile, LevelsDataSet, 0)
        CSV.ReadCSVintoDataset(DefaultFolder + LevelDescriptivesFile, LevelDescriptivesDataSet, 0)
        If My.Computer.FileSystem.FileExists(SessionTypesFile) = False Then ' only write it if it doesn't exists so that any changes to the file are saved
            My.Computer.FileSystem.WriteAllText(SessionTypesFile, My.Resources.session_types, False, System.Text.Encoding.UTF8)
        End If
        CSV.ReadCSVintoDataset(SessionTypesFile, SessionTypesDataset, 0)
        ' Runs after the first read because it compares the freshly loaded SessionTypesDataset
        ' against the built-in format.
        CheckforDiscrepancies_SessionTypesFileFormat()
        ' The client template is written from the embedded resource only once; later runs leave
        ' the existing copy alone.
        If My.Computer.FileSystem.FileExists(AppDataPath + CurrentClientInfo) = False Then
            My.Computer.FileSystem.WriteAllText(AppDataPath + CurrentClientInfo, My.Resources.client, False, System.Text.Encoding.UTF8)
        End If
    End Sub
    ''' <summary>
    ''' Detects a session types file whose header no longer matches the built-in resource and, if
    ''' so, overwrites it with the resource. The resource is first written to a temporary CSV so the
    ''' same reader can parse both; a differing column count, or any column name differing at the
    ''' same position, triggers the overwrite.
    ''' </summary>
    Public Sub CheckforDiscrepancies_SessionTypesFileFormat()
        Dim DSet = New DataSet
        My.Computer.FileSystem.WriteAllText(AppDataPath + "sessiontypes_temp.csv", My.Resources.session_types, False, System.Text.Encoding.UTF8)
        CSV.ReadCSVintoDataset(AppDataPath + "sessiontypes_temp.csv", DSet, 0)
        ' A column-count mismatch is checked first because the by-position name loop below would
        ' index past the end of the shorter table.
        If Not DSet.Tables(0).Columns.Count = SessionTypesDataset.Tables(0).Columns.Count Then

            My.Computer.FileSystem.WriteAllText(AppDataPath + "session types.csv", My.Resources.session_types, False, System.Text.Encoding.UTF8)
        Else
            For cols As Integer = 0 To DSet.Tables(0).Columns.Count - 1
                If Not DSet.Tables(0).Columns(cols).ColumnName = SessionTypesDataset.Tables(0).Columns(cols).ColumnName Then
                    My.Computer.FileSystem.WriteAllText(AppDataPath + "session types.csv", My.Resources.session_types, False, System.Text.Encoding.UTF8)
                    Exit For
                End If
            Next
        End If
        ' A failure to delete the temporary file is ignored; the next call overwrites it anyway
        ' because WriteAllText is called with append set to False.
        Try
            My.Computer.FileSystem.DeleteFile(AppDataPath + "sessiontypes_temp.csv")
        Catch ex As Exception

        End Try

        ' Reloads the table so SessionTypesDataset reflects the file as it stands after a possible
        ' overwrite.
        CSV.ReadCSVintoDataset(SessionTypesFile, SessionTypesDataset, 0)

    End Sub
    ''' <summary>
    ''' Reshapes the three probe DataSets so their columns follow the current word list's columns
    ''' while keeping their existing row values; each probe DataSet must already contain a table.
    ''' </summary>
    Public Sub SetupProbes()
        MatchDataCols(WordsDataSet, TreatmentProbeDataSet)
        MatchDataCols(WordsDataSet, BaselineProbeDataSet)
        MatchDataCols(WordsDataSet, SentencesProbeDataSet)
    End Sub
    ''' <summary>
    ''' Three cases for AppDataPath: missing, so it is created and filled; present but with no
    ''' subfolders, so it is filled again; present and populated, so its version stamp is compared
    ''' and an outdated folder is deleted and rebuilt. Then the profiles folder from settings is
    ''' validated and created.
    ''' </summary>
    Public Sub CreateProgramFolders()
        If My.Computer.FileSystem.DirectoryExists(AppDataPath) = False Then ' Create folder if it doesn't exists
            Try
                My.Computer.FileSystem.CreateDirectory(AppDataPath)
                ExtractFiles()
            Catch ex As Exception
                MsgBox("Error creating Application Data folder. Please restart the program.", MsgBoxStyle.Exclamation)
            End Try
        ElseIf My.Computer.FileSystem.DirectoryExists(AppDataPath) Then
            Dim ContentsCheck As New System.IO.DirectoryInfo(AppDataPath)
            ' The folder counts as empty when it has no subdirectories, even if it still holds
            ' loose files.
            If ContentsCheck.GetDirectories().Count < 1 Then 'empty folder
                ExtractFiles()
            Else
                Dim CurrentVersion As Boolean
                ' CheckVersion sets its ByRef argument; True only when version.txt exists and
                ' matches the running assembly version exactly.
                CheckVersion(CurrentVersion)
                If CurrentVersion = False Then
                    Try
                        ' My.Application here is this same Application instance, so this deletes
                        ' the folder in AppDataPath along with all its contents.
                        My.Computer.FileSystem.DeleteDirectory(My.Application.AppDataPath, FileIO.DeleteDirectoryOption.DeleteAllContents)

                        ' Polls every half second until the deleted folder is no longer reported
                        ' as existing before recreating it; the loop has no timeout.
                        Do While My.Computer.FileSystem.DirectoryExists(AppDataPath) = True
                            Thread.Sleep(500)
                        Loop

                        My.Computer.FileSystem.CreateDirectory(My.Application.AppDataPath)
                        ExtractFiles()
                    Catch ex As Exception
                        ' If rebuilding fails, the user is told and an error report is sent, and
                        ' the End statement that follows stops the process immediately.
                        MsgBox("Error creating Appdata folder. Please restart the program.", MsgBoxStyle.Critical)
                        ErrorReport.GenerateReport(ex.ToString, ex.Message, ErrorReportSite, "")
                        End
                    End Try
                End If
            End If
        End If
        ' An empty saved profile folder, or one that no longer exists on disk, falls back to a
        ' folder under My Documents; the setting itself is updated so later code reads the
        ' fallback.
        If My.Settings.SaveProfileFolder = Nothing Or My.Settings.SaveProfileFolder = "" Then
            My.Settings.SaveProfileFolder = MyDocumentsPath + "\Challenge Point\"
        Else
            If Not My.Computer.FileSystem.DirectoryExists(My.Settings.SaveProfileFolder) Then
                My.Settings.SaveProfileFolder = MyDocumentsPath + "\Challenge Point\"
            End If
        End If
        ' ProfilesFolder is used by CreateProfileFolder and CheckforFoldernameDiscrepancies, which
        ' append names directly, so it relies on the path ending in a backslash as the fallback
        ' does.
        ProfilesFolder = My.Settings.SaveProfileFolder
        'profile folder
        Try
            If My.Computer.FileSystem.DirectoryExists(ProfilesFolder) = False Then ' Create folder if it doesn't exists
                My.Computer.FileSystem.CreateDirectory(ProfilesFolder)
            End If
        Catch ex As Exception
            MsgBox("Error creating Profiles folder", MsgBoxStyle.Exclamation)
        End Try
    End Sub
    ''' <summary>
    ''' Writes the embedded Files.zip into AppDataPath, unpacks it there, deletes the zip and
    ''' records the running assembly version in version.txt so that CheckVersion accepts the folder
    ''' on the next start.
    ''' </summary>
    Public Sub ExtractFiles()
        SaveToDisk("Files.zip", AppDataPath + "Files.zip")
        Dim UnZipLocation As String = AppDataPath + "Files.zip"
        Dim AppFilesDir As String = AppDataPath
        ' ExtractToDirectory throws if any file it would write already exists, which is why the
        ' outdated case deletes and recreates the folder first.
        ZipFile.ExtractToDirectory(UnZipLocation, AppFilesDir)
        My.Computer.FileSystem.DeleteFile(UnZipLocation)
        'uodate version file
        My.Computer.FileSystem.WriteAllText(AppDataPath + "version.txt", My.Application.Info.Version.ToString, False)

    End Sub
    ''' <summary>
    ''' The result is returned through the ByRef argument rather than a return value.
    ''' </summary>
    Public Sub CheckVersion(ByRef CurrentVersion As Boolean)
        If My.Computer.FileSystem.FileExists(AppDataPath + "version.txt") Then
            Dim files As String = My.Computer.FileSystem.ReadAllText(AppDataPath + "version.txt")
            ' The comparison is an exact string match against Version.ToString, so any difference
            ' in any of the four version parts counts as outdated.
            If files = My.Application.Info.Version.ToString Then
                CurrentVersion = True
            Else : CurrentVersion = False
            End If
        Else
            CurrentVersion = False
        End If
    End Sub
    ''' <summary>
    ''' Copies the first embedded manifest resource whose name contains resourceName, compared
    ''' case-insensitively, to fileName, replacing any existing file. Resource names carry a
    ''' namespace prefix, which is why a substring match is used instead of equality; if no name
    ''' matches, nothing is written.
    ''' </summary>
    Public Sub SaveToDisk(ByVal resourceName As String, ByVal fileName As String)
        Dim assem As Assembly = Assembly.GetExecutingAssembly()

        Dim names() As String = assem.GetManifestResourceNames()

        For Each s As String In names
            If s.ToLower().IndexOf(resourceName.ToLower()) = -1 Then
                Continue For
            End If
            Using stream As Stream = assem.GetManifestResourceStream(s)
                If stream IsNot Nothing Then
                    Using br As BinaryReader = New BinaryReader(stream)
                        ' The stream length is cast to Integer, so the whole resource is read into
                        ' memory in one buffer.
                        Dim buffer As Byte() = br.ReadBytes(CInt(stream.Length))

                        Using fstr As FileStream = New FileStream(fileName, FileMode.Create)
                            Using bw As BinaryWriter = New BinaryWriter(fstr)
                                bw.Write(buffer)
                            End Using
                        End Using
                    End Using
                End If
            End Using

            ' Stops after the first matching resource, even when a later name would also match.
            Return
        Next
    End Sub

    ''' <summary>
    ''' Reset drops every table, relation and constraint, leaving the DataSet with a single empty
    ''' table named Table1 that callers reach as Tables(0).
    ''' </summary>
    Public Sub CreateDataTable(ByVal DSet As DataSet)

        DSet.Reset()

        Dim DTable As New DataTable()

        DTable.TableName = "Table1"
        DSet.Tables.Add(DTable)
    End Sub
    ''' <summary>
    ''' The column is always appended at the end of the table, whatever ColNo is passed.
    ''' </summary>
    Public Sub AddColumns(ByVal dset As DataSet, ByVal table As Integer, ByVal ColNo As Integer, ByVal Title As String)

        dset.Tables(table).Columns.Add(Title)

    End Sub
    ''' <summary>
    ''' Adds one empty row at the end of the given table; all its fields start as DBNull.
    ''' </summary>
    Public Sub AddRows(ByVal DSet As DataSet, ByVal TBL As Integer)

        Dim newRow As DataRow = DSet.Tables(TBL).NewRow

        DSet.Tables(TBL).Rows.Add(newRow)
    End Sub
    Public Sub AddRowsTable(ByVal TBL As DataTable)

        Dim newRow As DataRow = TBL.NewRow

        TBL.Rows.Add(newRow)
    End Sub
    ''' <summary>
    ''' Creates the profile folder and reports through Exists whether it was already there; an
    ''' existing folder is left untouched and the user is told to choose another name.
    ''' </summary>
    Public Sub CreateProfileFolder(ByVal Folder As String, ByRef Exists As Boolean)
        Dim newFolder As String = My.Application.ProfilesFolder + Folder

        If My.Computer.FileSystem.DirectoryExists(newFolder) = vbFalse Then ' Create folder if it doesn't exists
            My.Computer.FileSystem.CreateDirectory(newFolder)
            Exists = False

        Else
            MsgBox("A profile with the same name already exists. Please choose a different name.", MsgBoxStyle.Information)
            Exists = True
        End If
    End Sub
    ''' <summary>
    ''' Drops the last four characters, so "Results.csv" becomes "Results"; a name shorter than four
    ''' characters makes Remove throw.
    ''' </summary>
    Public Sub CutExtension(ByRef Name As String)
        Dim tmp As Integer
        tmp = Name.Length
        Name = Name.Remove(tmp - 4, 4)
    End Sub
    Public Sub AddExtension(ByRef Name As String)
        Name = Name + Ext
    End Sub
    ''' <summary>
    ''' Writes the DataSet as XML with its schema embedded, so column types come back when the file
    ''' is read again; any existing file is deleted first and write errors are only shown in a
    ''' message box.
    ''' </summary>
    Public Sub WriteXMLFile(ByRef DSet As DataSet, ByVal FName As String)
        Try
            If My.Computer.FileSystem.FileExists(FName) Then
                File.Delete(FName)

            End If
            DSet.WriteXml(FName, XmlWriteMode.WriteSchema)
        Catch ex As Exception
            MsgBox("Error Writing File:  " + ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    '--------------------------------------------------------------------------------------------------------------------------------------------------
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    'The two sub rooutines below are used to match the columns between the array used to store the analysis information and the array used to save the current client information
    'MatchDataCols  : finds the names of the columns in the current word list .csv file
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    'CopyDataTableColumnsOnly : creates the same column arrangement into the saved results array
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    'copyFrom: The name of the csv file that is currently selected
    'copyTo : The saved results file

    Public Sub MatchDataCols(ByVal CopyFrom As DataSet, ByVal CopyTo As DataSet)

        ' Step one saves the current rows of CopyTo into a temporary table with the same column
        ' order, so they can be put back after the columns of CopyTo are replaced.
        Dim TempDSet As New DataSet()
        CreateDataTable(TempDSet)
        ' The temporary table copies the column order of CopyTo, which is what makes the by-index
        ' copy below line up.
        CopyDataTableColumnsOnly(CopyTo.Tables(0), TempDSet.Tables(0))

        'adds as many rows to the TempDset as the CopyTo dataset
        For rows = 0 To CopyTo.Tables(0).Rows.Count - 1
            AddRows(TempDSet, 0)
            'copy the CopyTo into tempdset
            For cols = 0 To CopyTo.Tables(0).Columns.Count - 1
                ' Values are copied by column index here, but they are restored by column name
                ' further down, because the column layout of CopyTo changes in between.
                TempDSet.Tables(0).Rows(rows)(cols) = CopyTo.Tables(0).Rows(rows)(cols)
            Next
        Next
        'clears the saved results dataset
        CopyTo.Tables(0).Rows.Clear()
        ' copy the availale words column to the dataset to be filled with the settings for that client

        CopyDataTableColumnsOnly(CopyFrom.Tables(0), CopyTo.Tables(0))

        ' After the column swap CopyTo holds the columns of CopyFrom in their order; a column only
        ' CopyTo had is dropped together with its values.
        CopyTo.Tables(0).Rows.Clear()
        'Copy the tempDset into the CopyTo Dataset
        For rows = 0 To TempDSet.Tables(0).Rows.Count - 1
            AddRows(CopyTo, 0)
            ' Each saved value goes into the new column of the same name. For example, with saved
            ' columns Word, Response and new columns Word, Target, each row keeps its Word value,
            ' Response is lost and Target stays empty.
            For Each col As DataColumn In TempDSet.Tables(0).Columns

                For Each col2 As DataColumn In CopyTo.Tables(0).Columns
                    If col.ColumnName = col2.ColumnName Then
                        CopyTo.Tables(0).Rows(rows)(col2.ColumnName) = TempDSet.Tables(0).Rows(rows)(col.ColumnName)
                    End If
                Next
            Next
        Next
        ' New columns with no saved value are DBNull; they are set to empty strings so later
        ' string comparisons and CSV writing see "" instead of DBNull.
        For Rows = 0 To CopyTo.Tables(0).Rows.Count - 1
            For Cols = 0 To CopyTo.Tables(0).Columns.Count - 1
                If IsDBNull(CopyTo.Tables(0).Rows(Rows)(Cols)) Then
                    CopyTo.Tables(0).Rows(Rows)(Cols) = ""
                End If
            Next
        Next
        CopyTo.AcceptChanges()

    End Sub

    ''' <summary>
    ''' Appends any standard column from FormatDataSet that the table lacks, at the end; existing
    ''' columns and their order are left as they are, so the result is not guaranteed to follow the
    ''' standard order.
    ''' </summary>
    Public Sub CheckFormatingofDataTable(ByRef DTable As DataTable)
        Dim DSET As New DataSet
        My.Application.FormatDataSet(DSET)
        For Each col As DataColumn In DSET.Tables(0).Columns
            If DTable.Columns.Contains(col.ColumnName) = False Then
                DTable.Columns.Add(col.ColumnName)
            End If
        Next
        DTable.AcceptChanges()
    End Sub
    ''' <summary>
    ''' Replaces all rows of CopyTo with the rows of CopyFrom, copying by column position. CopyTo's
    ''' column count drives the inner loop, so CopyFrom must have at least as many columns and in a
    ''' matching order, or values land in the wrong column or indexing fails.
    ''' </summary>
    Public Sub CopyDataTable(ByRef CopyFrom As DataTable, ByRef CopyTo As DataTable)
        CopyTo.Rows.Clear()

        Dim Copy As Integer = CopyFrom.Rows.Count 'number of rows in the current word list file, 212 for example
        For rows = 1 To Copy
            CopyTo.Rows.Add(New Object() {})
            Dim tmp As Integer = CopyTo.Columns.Count
            'Copy each value of each column for row 1....row 2 etc
            For cols = 1 To tmp
                CopyTo.Rows(rows - 1)(cols - 1) = CopyFrom.Rows(rows - 1)(cols - 1)
            Next
        Next
        CopyTo.AcceptChanges()
    End Sub
    ''' <summary>
    ''' Resets DS1 to a single table with the standard results layout of 44 untyped columns. Their
    ''' order is the layout other code relies on when copying by position, so new columns should be
    ''' added at the end.
    ''' </summary>
    Public Sub FormatDataSet(ByRef DS1 As DataSet)
        DS1.Reset()
        DS1.AcceptChanges()
        CreateDataTable(DS1)
        DS1.Tables(0).Columns.Add(ColWord)
        DS1.Tables(0).Columns.Add(ColCV)
        DS1.Tables(0).Columns.Add(ColLength)
        DS1.Tables(0).Columns.Add(ColComplexity)
        DS1.Tables(0).Columns.Add(ColBackness)
        DS1.Tables(0).Columns.Add(ColCategory)
        DS1.Tables(0).Columns.Add(ColTarget)
        DS1.Tables(0).Columns.Add(ColSubCategory)
        DS1.Tables(0).Columns.Add(ColImage)
        DS1.Tables(0).Columns.Add(ColRhyme)
        DS1.Tables(0).Columns.Add(ColClinicianPrompt)
        DS1.Tables(0).Columns.Add(ColTrial)
        DS1.Tables(0).Columns.Add(ColResponse)
        DS1.Tables(0).Columns.Add(ColResponseTime)
        DS1.Tables(0).Columns.Add(ColProbe)
        DS1.Tables(0).Columns.Add(ColSentence)
        DS1.Tables(0).Columns.Add(ColCurrentLevel)
        DS1.Tables(0).Columns.Add(ColFrequency)
        DS1.Tables(0).Columns.Add(ColMode)
        DS1.Tables(0).Columns.Add(ColComplexityLevel)


        DS1.Tables(0).Columns.Add(ColOrder)
        DS1.Tables(0).Columns.Add(ColAccuracy)
        DS1.Tables(0).Columns.Add(ColAccuracy10Trials)
        DS1.Tables(0).Columns.Add(ColSessionType)
        DS1.Tables(0).Columns.Add(ColDate)
        DS1.Tables(0).Columns.Add(ColTime)
        DS1.Tables(0).Columns.Add(ColUse)
        DS1.Tables(0).Columns.Add(ColOverallSessionNumber)
        DS1.Tables(0).Columns.Add(ColSessionNumber)
        DS1.Tables(0).Columns.Add(ColTreatmentORProbeNumber)
        DS1.Tables(0).Columns.Add(ColSubject)
        DS1.Tables(0).Columns.Add(ColModelExpected)
        DS1.Tables(0).Columns.Add(ColKRExpected)
        DS1.Tables(0).Columns.Add(ColKPExpected)
        DS1.Tables(0).Columns.Add(ColPrePracticeDuration)
        DS1.Tables(0).Columns.Add(ColPrePracticeMRI1)
        DS1.Tables(0).Columns.Add(ColPrePracticeMRI2)
        DS1.Tables(0).Columns.Add(ColSelf_Eval)
        DS1.Tables(0).Columns.Add(Col_SelfEvalAccuracy)
        DS1.Tables(0).Columns.Add(Col_BiofeedbackPromptFreq)
        DS1.Tables(0).Columns.Add(Col_TonePresented)
        DS1.Tables(0).Columns.Add(Col_Height)
        DS1.Tables(0).Columns.Add(Col_Version)
        DS1.Tables(0).Columns.Add(Col_TimeofResponse)
        DS1.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Rebuilds ClientInfoDataSet as one table with four columns and a single empty row ready to be
    ''' filled.
    ''' </summary>
    Public Sub CreateClientTable()
        CreateDataTable(ClientInfoDataSet)
        AddColumns(ClientInfoDataSet, 0, 0, "Name")
        AddColumns(ClientInfoDataSet, 0, 1, "Age")
        AddColumns(ClientInfoDataSet, 0, 2, "Sex")
        AddColumns(ClientInfoDataSet, 0, 3, "Comments")
        AddRows(ClientInfoDataSet, 0)
        ClientInfoDataSet.AcceptChanges()
    End Sub
    ''' <summary>
    ''' Scans the session types table for the first row whose ColName cell equals Col_SearchString
    ''' and copies that row's ColName_Output cell into Output. If nothing matches, Output keeps
    ''' whatever value the caller passed in; an empty result is turned into Nothing.
    ''' </summary>
    Public Sub GetinfoFromSessionTypesFile(ByVal ColName As String, ByVal Col_SearchString As String, ByRef ColName_Output As String, ByRef Output As String)
        For Each DRow As DataRow In SessionTypesDataset.Tables(0).Rows
            If DRow(ColName) = Col_SearchString Then
                Output = DRow(ColName_Output)
                Exit For
            End If
        Next
        If Output = "" Then
            Output = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Same lookup as GetinfoFromSessionTypesFile but over the first table of the DataSet passed
    ''' in, with the same behaviour when nothing matches.
    ''' </summary>
    Public Sub GetinfoFromLevelsDataSet(ByVal DSET As DataSet, ByVal ColName As String, ByVal Col_SearchString As String, ByRef ColName_Output As String, ByRef Output As String)
        For Each DRow As DataRow In DSET.Tables(0).Rows
            If DRow(ColName) = Col_SearchString Then
                Output = DRow(ColName_Output)
                Exit For
            End If
        Next
        If Output = "" Then
            Output = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Averages the Number responses that end at CurrentRow, walking up toward row 0, as a
    ''' percentage. "X" and empty rows, and rows of another date when MatchDate is True, add nothing
    ''' but still count in the divisor. For example, ten trials with seven "1", two "0" and one "X"
    ''' give 70. CurrentRow must be at least Number - 1.
    ''' </summary>
    Public Sub CalculateAccuracyofTrials(ByVal DSet As DataSet, ByRef ACC As Decimal, ByRef Number As Decimal, ByVal CurrentRow As Integer, ByVal MatchDate As Boolean)

        Dim tmpACC As Decimal = 0
        Dim tmpResponse As String
        Dim tmpDate As String

        If Not IsDBNull(DSet.Tables(0).Rows(CurrentRow)(ColDate)) Then
            tmpDate = DSet.Tables(0).Rows(CurrentRow)(ColDate)
        Else : tmpDate = ""
        End If
        'next making sure that the specified number of trials are taken into consideration as well match the current trial date
        'this is important when one does more than one session in the same day
        If DSet.Tables(0).Rows.Count < Number Then
            ' Number is ByRef, so capping it at the row count also changes the caller's value; the
            ' cap keeps the divisor equal to the number of rows actually walked.
            Number = DSet.Tables(0).Rows.Count
        End If


        'new on Jan 10,2013- for loop made over recursive call with next line
        For i = 1 To Convert.ToInt32(Number)
            ' The walk starts at CurrentRow and moves toward row 0; the column is read by its
            ' literal name, which matches ColResponse.
            tmpResponse = DSet.Tables(0).Rows(CurrentRow)("Response")
            If Not tmpResponse = "X" And tmpResponse <> "" Then
                'check if it is compound response (only takes into account the first answer if a compound response happens
                DetermineIfCompoundResponse(tmpResponse)
                ' With MatchDate on, a row from another date is walked over without adding to the
                ' sum but still counts in the divisor.
                If MatchDate = True Then
                    If tmpDate = DSet.Tables(0).Rows(CurrentRow)(ColDate) Then
                        tmpACC = tmpACC + CDec(tmpResponse)
                    End If
                ElseIf MatchDate = False Then
                    tmpACC = tmpACC + CDec(tmpResponse)
                End If
            End If
            CurrentRow = CurrentRow - 1
        Next
        ' For example, Number 5 with responses 1, 1, 0, X and a row of another date gives a sum of
        ' 2, so ACC is 2 / 5 * 100 = 40.
        ACC = (tmpACC / Number) * 100
    End Sub
    ''' <summary>
    ''' Averages every response from row 0 through CurrentRow as a percentage; "X" and empty rows
    ''' add nothing but are still counted in the divisor of CurrentRow + 1. For example, rows 1, X,
    ''' 1, 0 with CurrentRow 3 give 2 / 4 * 100 = 50.
    ''' </summary>
    Public Sub CalculateTotalAccuracy(ByVal DSet As DataSet, ByRef ACC As Decimal, ByVal CurrentRow As Integer)
        'incremment the currrow count by 1 due to a zero based sytem for the
        Dim Number As Integer = CurrentRow + 1
        Dim tmpACC As Decimal
        Dim tmpCount As Integer = 0 'to start at the beginning the first time
        Dim tmpResponse As String
        ' tmpCount always equals index, so row index is read in order from the top.
        For index = 0 To CurrentRow
            tmpResponse = DSet.Tables(0).Rows(tmpCount)("Response")
            If tmpResponse <> "X" And tmpResponse <> "" Then
                DetermineIfCompoundResponse(tmpResponse)
                tmpACC = tmpACC + CDec(tmpResponse)
            End If
            tmpCount = tmpCount + 1
        Next
        ACC = (tmpACC / Number) * 100

    End Sub
    ''' <summary>
    ''' When the response holds a ";", Response is replaced by everything after the first one, so
    ''' "0;1" becomes "1" and "1;0;1" becomes "0;1"; a response with no ";" is left unchanged.
    ''' </summary>
    Public Sub DetermineIfCompoundResponse(ByRef Response As String)
        'checks if it is compound response (only takes into account the first answer if a compound response happens
        Dim index As Integer = 0
        For Each chars In Response
            If chars = ";" Then

                ' Substring starts one past the semicolon; a trailing ";" leaves an empty string,
                ' which CDec in the callers would reject.
                Dim tmp = Response.Substring(index + 1, Len(Response) - (index + 1))
                Response = tmp
                Exit For
            End If
            index = index + 1
        Next
    End Sub
    ''' <summary>
    ''' Only rows whose Session Type equals SearchString count, and here "X" and empty rows are left
    ''' out of the divisor as well. For example, 1, X, 0, 1 in the matching rows give 2 / 3 * 100.
    ''' If no matching row holds anything but "X" or nothing, Number stays 0 and the division throws.
    ''' </summary>
    Public Sub CalculateTotalAccuracyByString(ByVal DSet As DataSet, ByRef ACC As Decimal, ByVal SearchString As String)
        Dim Number As Integer = 0
        Dim Rows As Integer = DSet.Tables(0).Rows.Count
        Dim tmpACC As Decimal
        Dim tmpCount As Integer = 0 'to start at the beginning the first time
        Dim tmpResponse As String
        For index = 0 To Rows - 1
            tmpResponse = DSet.Tables(0).Rows(tmpCount)("Response")
            ' The literal "Session Type" is the same column name as ColSessionType.
            If DSet.Tables(0).Rows(tmpCount)("Session Type") = SearchString Then
                If tmpResponse <> "X" And tmpResponse <> "" Then
                    tmpACC = tmpACC + CDec(tmpResponse)
                    Number = Number + 1
                End If
            End If
            tmpCount = tmpCount + 1
        Next
        ACC = (tmpACC / Number) * 100
    End Sub
    ''' <summary>
    ''' Turns a level number into its descriptive texts in two steps: GetFreqModeCompLevelNumbers
    ''' puts the level's codes into Frequency, Mode and Complexity, then each code is replaced by
    ''' the matching column of the DSET row whose first column equals that code.
    ''' </summary>
    Public Sub GetLevelDescriptives(ByRef CurrentLevelNo As Integer, ByRef Frequency As String, ByRef Mode As String, ByRef Complexity As String, ByVal DSET As DataSet, ByVal LevelsDSET As DataSet)

        GetFreqModeCompLevelNumbers(CurrentLevelNo, Frequency, Mode, Complexity, LevelsDSET)

        For RowsWordFile = 1 To DSET.Tables(0).Rows.Count
            ' The loops do not stop at the first match, so if several rows share the code the last
            ' one wins.
            If Frequency = DSET.Tables(0).Rows(RowsWordFile - 1)(0) Then
                Frequency = DSET.Tables(0).Rows(RowsWordFile - 1)("Frequency")
            End If
        Next
        For RowsWordFile = 1 To DSET.Tables(0).Rows.Count
            If Mode = DSET.Tables(0).Rows(RowsWordFile - 1)(0) Then
                Mode = DSET.Tables(0).Rows(RowsWordFile - 1)("Mode")
            End If
        Next
        For rows = 1 To DSET.Tables(0).Rows.Count
            If Complexity = DSET.Tables(0).Rows(rows - 1)(0) Then
                Complexity = DSET.Tables(0).Rows(rows - 1)("Complexity")
            End If
        Next

    End Sub
    ''' <summary>
    ''' Finds the first levels row whose first column equals CurrentLevelNo and copies its
    ''' Frequency, Mode and Complexity; if no row matches, the three ByRef arguments keep their old
    ''' values.
    ''' </summary>
    Public Sub GetFreqModeCompLevelNumbers(ByRef CurrentLevelNo As Integer, ByRef Frequency As String, ByRef Mode As String, ByRef Complexity As String, ByVal DSET As DataSet)

        For rows = 1 To DSET.Tables(0).Rows.Count
            If CurrentLevelNo = DSET.Tables(0).Rows(rows - 1)(0) Then
                Frequency = DSET.Tables(0).Rows(rows - 1)("Frequency")
                Mode = DSET.Tables(0).Rows(rows - 1)("Mode")
                Complexity = DSET.Tables(0).Rows(rows - 1)("Complexity")
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Reverse of GetFreqModeCompLevelNumbers: the first row where all three values match gives the
    ''' level number from column 0; with no match CurrentLevelNo is left unchanged.
    ''' </summary>
    Public Sub GetOverallLevelNumber(ByRef CurrentLevelNo As Integer, ByRef Frequency As String, ByRef Mode As String, ByRef Complexity As String, ByVal DSET As DataSet)

        For rows = 1 To DSET.Tables(0).Rows.Count
            If Frequency = DSET.Tables(0).Rows(rows - 1)("Frequency") And Mode = DSET.Tables(0).Rows(rows - 1)("Mode") And Complexity = DSET.Tables(0).Rows(rows - 1)("Complexity") Then
                CurrentLevelNo = DSET.Tables(0).Rows(rows - 1)(0)
                Exit For
            End If
        Next

    End Sub
    ''' <summary>
    ''' Sets Currentlevel from column 0 of the first row in which any of columns 1 to 3 equals Desc;
    ''' the columns are read by position, so the table must keep frequency, mode and complexity in
    ''' that order.
    ''' </summary>
    Public Sub GetLevelNumberforDescriptive(ByVal Desc As String, ByRef Currentlevel As Integer, ByVal DSET As DataSet)
        Dim FREQNo As String
        Dim MODENo As String
        Dim COMPNo As String
        For index As Integer = 0 To DSET.Tables(0).Rows.Count - 1
            FREQNo = DSET.Tables(0).Rows(index)(1) ' frequency
            MODENo = DSET.Tables(0).Rows(index)(2) 'mode
            COMPNo = DSET.Tables(0).Rows(index)(3) 'complexity
            If Desc = FREQNo Or Desc = MODENo Or Desc = COMPNo Then
                Currentlevel = DSET.Tables(0).Rows(index)(0)
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' The search runs over the LevelDescriptivesDataSet field; if no row has the level in column
    ''' 0, the three ByRef outputs are left unchanged.
    ''' </summary>
    Public Sub GetDescriptiveforLevelNumber(ByRef DescFreq As String, ByRef DescMode As String, ByRef DescComp As String, ByVal Currentlevel As Integer, ByVal DSET As DataSet)
        Dim tmpLevel As Integer
        For level = 0 To LevelDescriptivesDataSet.Tables(0).Rows.Count - 1
            tmpLevel = LevelDescriptivesDataSet.Tables(0).Rows(level)(0)
            If Currentlevel = tmpLevel Then
                DescFreq = LevelDescriptivesDataSet.Tables(0).Rows(level)("Frequency")
                DescMode = LevelDescriptivesDataSet.Tables(0).Rows(level)("Mode")
                DescComp = LevelDescriptivesDataSet.Tables(0).Rows(level)("Complexity")
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Replaces all columns of CopyTo with columns of the same names as in CopyFrom, in the same
    ''' order; the new columns take the default string type, so column types and constraints are not
    ''' copied.
    ''' </summary>
    Public Sub CopyDataTableColumnsOnly(ByRef CopyFrom As DataTable, ByRef CopyTo As DataTable)
        'copy the titles of each column from two data tables.
        CopyTo.Columns.Clear()
        For Each column As DataColumn In CopyFrom.Columns
            CopyTo.Columns.Add(column.ColumnName)
            CopyTo.AcceptChanges()
        Next
    End Sub
    ''' <summary>
    ''' Builds a file name from month, day, year, hour and minute without zero padding, plus the
    ''' .csv extension; for example 9:05 appears as "9-5", so names do not sort by time as plain
    ''' strings.
    ''' </summary>
    Public Sub TimeStampFile(ByRef Input As String)
        Input = Date.Now.Month & "-" & Date.Now.Day & "-" & Date.Now.Year & " - " & Date.Now.Hour & "-" & Date.Now.Minute & Ext
    End Sub
    ''' <summary>
    ''' Month-day-year without padding, matching the date part of TimeStampFile.
    ''' </summary>
    Public Sub DateStampString(ByRef Input As String)
        Input = Date.Now.Month & "-" & Date.Now.Day & "-" & Date.Now.Year
    End Sub
    ''' <summary>
    ''' Minutes are not padded, so 9:05 becomes "9:5".
    ''' </summary>
    Public Sub TimeStampString(ByRef Input As String)
        Input = Date.Now.Hour & ":" & Date.Now.Minute
    End Sub
    ''' <summary>
    ''' Rebuilds DTableWrite with the columns of DTableRead and copies, in order, every row whose
    ''' ColName value equals DESC or DESC2; index counts the written rows so each copy lands in the
    ''' row just added.
    ''' </summary>
    Public Sub CopyRows(ByVal DESC As String, ByVal DESC2 As String, ByVal ColName As String, ByRef DTableRead As DataTable, ByRef DTableWrite As DataTable)
        Dim NumberOfRows As Integer = DTableRead.Rows.Count

        DTableWrite.Rows.Clear()
        CopyDataTableColumnsOnly(DTableRead, DTableWrite)
        Dim index As Integer = 0
        For rowIndex = 0 To NumberOfRows - 1
            If DTableRead.Rows(rowIndex)(ColName) = DESC Or DTableRead.Rows(rowIndex)(ColName) = DESC2 Then
                DTableWrite.Rows.Add(New Object() {})
                'Copy each value of each column for row 1....row 2 etc
                For cols = 0 To DTableRead.Columns.Count - 1
                    DTableWrite.Rows(index)(cols) = DTableRead.Rows(rowIndex)(cols)
                Next
                index = index + 1
            End If
        Next
    End Sub
    ''' <summary>
    ''' Makes each profile's client file carry the folder name as the client name: an existing file
    ''' has its first row's Name overwritten when it differs, and a missing file is created from the
    ''' client template with one row naming the folder.
    ''' </summary>
    Public Sub CheckforFoldernameDiscrepancies()
        Dim CopyFrom As New DataSet
        CopyFrom.Tables.Add()
        Dim ProfilesInfo As New IO.DirectoryInfo(ProfilesFolder)

        For Each DirInfo As IO.DirectoryInfo In ProfilesInfo.GetDirectories()
            If My.Computer.FileSystem.FileExists(ProfilesFolder + DirInfo.ToString + "\" + CurrentClientInfo) Then


                CSV.ReadCSVintoDataset(ProfilesFolder + DirInfo.ToString + "\" + CurrentClientInfo, CopyFrom, 0)
                ' Assumes the existing client file has at least one data row; an empty file makes
                ' Rows(0) throw.
                Dim TMP As String = CopyFrom.Tables(0).Rows(0)("Name")
                If Not TMP = DirInfo.ToString Then
                    CopyFrom.Tables(0).Rows(0)("Name") = DirInfo.ToString
                    CopyFrom.AcceptChanges()
                    CSV.DataTable2CSV(CopyFrom.Tables(0), ProfilesFolder + DirInfo.ToString + "\" + CurrentClientInfo)
                End If
            Else

                ' The template is written first so the table read back has the expected columns;
                ' the row is then added because the template supplies none to fill.
                My.Computer.FileSystem.WriteAllText(ProfilesFolder + DirInfo.ToString + "\" + CurrentClientInfo, My.Resources.client, False, System.Text.Encoding.UTF8)
                CSV.ReadCSVintoDataset(ProfilesFolder + DirInfo.ToString + "\" + CurrentClientInfo, CopyFrom, 0)
                CopyFrom.Tables(0).Rows.Add(New Object() {})
                CopyFrom.Tables(0).Rows(0)("Name") = DirInfo.ToString
                CopyFrom.AcceptChanges()
                CSV.DataTable2CSV(CopyFrom.Tables(0), ProfilesFolder + DirInfo.ToString + "\" + CurrentClientInfo)
            End If

        Next
    End Sub

    ''' <summary>
    ''' Reads the link time stamp from the header of a Windows executable: the first 2048 bytes are
    ''' read, and the value at offset 60 gives the position of the PE header.
    ''' </summary>
    Public Function RetrieveLinkerTimestamp(ByVal filePath As String) As DateTime
        Const PeHeaderOffset As Integer = 60
        Const LinkerTimestampOffset As Integer = 8
        Dim b(2047) As Byte
        Dim s As Stream = Nothing
        Try
            s = New FileStream(filePath, FileMode.Open, FileAccess.Read)
            s.Read(b, 0, 2048)
        Finally
            If s IsNot Nothing Then
                s.Close()
            End If
        End Try

        Dim i As Integer = BitConverter.ToInt32(b, PeHeaderOffset)
        ' The time stamp sits 8 bytes into the PE header as seconds since 1970-01-01 UTC.
        Dim secondsSince1970 As Integer = BitConverter.ToInt32(b, i + LinkerTimestampOffset)
        Dim dt As New DateTime(1970, 1, 1, 0, 0, 0)
        dt = dt.AddSeconds(secondsSince1970)
        ' Only the whole-hour part of the local UTC offset is added, so zones with a half-hour
        ' offset come out off by those minutes.
        dt = dt.AddHours(TimeZone.CurrentTimeZone.GetUtcOffset(dt).Hours)
        Return dt
    End Function
End Class
