' Builds two accuracy tables from one profile folder's result files. Each file whose name starts
' with one of the given prefixes becomes a row of percentages per sound category, and a final row
' averages them. Loaded calls Main, which runs PopulateDataGrid once per grid. That sets up the
' columns; GetFileInfo reads each matching file into the shared ResultsDataSet and scores it
' through the CalculateAccuracy methods; CalculateTotal appends the average row; and
' UpdateDataGrid binds the table. Profile comes from the constructor and names both the folder and
' the window title.
Imports System.Windows
Imports System.Windows.Controls

Public Class AccuracyWindows
    Inherits Window

    Dim Profile As String

    Dim AccDataSet As New DataSet
    Dim ACCDataSet2 As New DataSet

    ''' <summary>
    ''' Scratch set refilled for each result file; the reader resets it, so no earlier file's rows
    ''' carry over.
    ''' </summary>
    Dim ResultsDataSet As New DataSet
    Dim TempDataSet As New DataSet
    Public Sub New(ProfileString As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Profile = ProfileString
    End Sub


    Private Sub Button_Close_Click(sender As Object, e As RoutedEventArgs) Handles Button_Close.Click
        Me.Close()
    End Sub

    Private Sub AccuracyWindows_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        Main()
    End Sub

    Public Sub Main()
        ' Both "no data" labels start hidden, and CalculateTotal shows a label only when its grid
        ' gets no matching files.
        Lbl1.Visibility = Visibility.Hidden
        Lbl2.Visibility = Visibility.Hidden
        PopulateDataGrid(My.Application.BaselineProbeResults, My.Application.ProfilesFolder & Profile, AccDataSet, Lbl1, DG_Acc, My.Application.MaintenanceProbeResults, "")
        ' The first grid passes an empty third prefix, which GetFileInfo replaces with the first
        ' prefix, so that grid matches just two prefixes.
        PopulateDataGrid(My.Application.TreatmentProbeResults, My.Application.ProfilesFolder & Profile, ACCDataSet2, Lbl2, DG_Acc2, My.Application.TreatmentProbeResultsPRE, My.Application.TreatmentProbeResultsPOST)

        Me.Title = "Accuracy - " & Profile
    End Sub
    Public Sub UpdateDataGrid(DG As DataGrid, TBLView As DataView)
        DG.ItemsSource = TBLView
        DG.IsReadOnly = True
        ' With an empty grid this sets -1, which clears the selection, so the guard below skips
        ' scrolling.
        DG.SelectedIndex = DG.Items.Count - 1
        If DG.SelectedItem IsNot Nothing Then DG.ScrollIntoView(DG.SelectedItem)
        DG.UpdateLayout()
    End Sub

    Public Sub PopulateDataGrid(Fname As String, Folder As String, Dset As DataSet, Lbl As Label, DG As DataGrid, Fname2 As String, Fname3 As String)
        ' Order matters: the columns must exist before rows are filled. The total needs every file
        ' row, and AcceptChanges marks all rows, the total included, as unchanged before the view
        ' is bound.
        SetupDataSet(Dset)
        GetFileInfo(Fname, Fname2, Fname3, My.Application.ProfilesFolder & Profile, Dset)
        CalculateTotal(Dset, Lbl)
        Dset.AcceptChanges()
        UpdateDataGrid(DG, Dset.Tables(0).DefaultView)
    End Sub
    Public Sub GetFileInfo(Fname As String, Fname2 As String, Fname3 As String, Folder As String, Dset As DataSet)
        Dim Fname_String As String = Fname.TrimStart("\").TrimEnd(" ")
        Dim Fname2_String As String = Fname2.TrimStart("\").TrimEnd(" ")
        Dim Fname3_String As String = Fname3.TrimStart("\").TrimEnd(" ")
        ' A blank second or third prefix falls back to the first, so the three-way prefix test
        ' below still works without a real alternative.
        If Fname2_String = "" Then Fname2_String = Fname.TrimStart("\").TrimEnd(" ")
        If Fname3_String = "" Then Fname3_String = Fname.TrimStart("\").TrimEnd(" ")

        Dim Info As System.IO.FileInfo
        Dim FolderInfo As New System.IO.DirectoryInfo(Folder)
        Dim i As Integer = 0
        ' Files are visited oldest write first, so rows run in time order and the newest file sits
        ' just above the Total row.
        For Each Info In FolderInfo.GetFiles.OrderBy(Function(x) x.LastWriteTime)
            Dim FnameL As Integer = Info.Name.Length
            If FnameL >= Fname_String.Length And FnameL >= Fname2_String.Length And FnameL >= Fname3_String.Length Then ' Limit to files that are greater or equal to the string length to avoid errors 
                Dim Prefix As String
                Dim FileName As String = Info.Name
                ' The length check above keeps each Substring within the name, since Substring
                ' throws when the prefix is longer than the file name.
                If FileName.Substring(0, Fname_String.Length) = Fname_String Or FileName.Substring(0, Fname2_String.Length) = Fname2_String Or FileName.Substring(0, Fname3_String.Length) = Fname3_String Then

                    ' When several prefixes match, the first one in this order wins and sets how
                    ' much is cut from the front of the name.
                    If FileName.Substring(0, Fname_String.Length) = Fname_String Then
                        Prefix = Fname_String
                    ElseIf FileName.Substring(0, Fname2_String.Length) = Fname2_String Then
                        Prefix = Fname2_String
                    ElseIf FileName.Substring(0, Fname3_String.Length) = Fname3_String Then
                        Prefix = Fname3_String
                    End If

                    Dim Acc_Vocalic_Front As Decimal = 0.0
                    Dim Acc_Vocalic_Back As Decimal = 0.0
                    Dim Acc_Vocalic_All As Decimal = 0.0
                    Dim Acc_consonantal_Front As Decimal = 0.0
                    Dim Acc_consonantal_Back As Decimal = 0.0
                    My.Application.CSV.ReadCSVintoDataset(Folder & "\" & Info.Name, ResultsDataSet, 0)

                    CalculateAccuracy(ResultsDataSet, Acc_Vocalic_Front, "vocalic_front")
                    CalculateAccuracy(ResultsDataSet, Acc_Vocalic_Back, "vocalic_back")
                    CalculateAccuracy_2_Variables(ResultsDataSet, Acc_Vocalic_All, "vocalic_all", "schwar")
                    CalculateAccuracy(ResultsDataSet, Acc_consonantal_Front, "consonantal_front")
                    CalculateAccuracy(ResultsDataSet, Acc_consonantal_Back, "consonantal_back")

                    Dim DateText As String = Info.Name
                    ' Drops the prefix and the last four characters. For example, prefix "Prefix"
                    ' on "PrefixXYZ.csv" (13 characters) gives Substring(6, 13 - 6 - 4) = "XYZ".
                    DateText = DateText.Substring(Prefix.Length, FnameL - Prefix.Length - 4)
                    Dset.Tables(0).Rows.Add()
                    ' i counts matched files, so Rows(i) is the row just added, as long as the
                    ' table held no rows before this call.
                    Dset.Tables(0).Rows(i).Item("Vocalic Front") = Acc_Vocalic_Front & "%"
                    Dset.Tables(0).Rows(i).Item("Vocalic Back") = Acc_Vocalic_Back & "%"
                    Dset.Tables(0).Rows(i).Item("Syllabic") = Acc_Vocalic_All & "%"
                    Dset.Tables(0).Rows(i).Item("Consonantal Front") = Acc_consonantal_Front & "%"
                    Dset.Tables(0).Rows(i).Item("Consonantal Back") = Acc_consonantal_Back & "%"
                    Dset.Tables(0).Rows(i).Item("Date") = DateText
                    i += 1
                End If
            End If

        Next
    End Sub
    Public Sub CalculateTotal(DSet As DataSet, Lbl As Label)

        ' Counts are taken before the Total row is added, so the average below covers only the
        ' file rows.
        Dim RowCount As Integer = DSet.Tables(0).Rows.Count
        Dim ColCount As Integer = DSet.Tables(0).Columns.Count
        Dim Total As Decimal = 0.0
        '--- Calculate Total scores for each column
        DSet.Tables(0).Rows.Add()
        Dim TotalRowNumber As Integer = DSet.Tables(0).Rows.Count - 1
        DSet.Tables(0).Rows(TotalRowNumber).Item("Date") = "Total"
        If RowCount > 0 Then
            ' Column 0 is Date, as SetupDataSet orders it, so averaging starts at column 1.
            For ColNo As Integer = 1 To ColCount - 1
                Total = 0.0
                For RowNo As Integer = 0 To RowCount - 1
                    ' Cells hold text such as "75%"; the sign is trimmed before converting. Two
                    ' rows of 50% and 100% give (50 + 100) / 2 = 75%.
                    Total += CDec(DSet.Tables(0).Rows(RowNo).Item(ColNo).ToString.TrimEnd("%"))
                Next
                Total = Total / RowCount
                DSet.Tables(0).Rows(TotalRowNumber).Item(ColNo) = Total & "%"
            Next
        ElseIf RowCount = 0 Then
            ' With no matching files, the lone Total row is removed and the label is shown in its
            ' place.
            DSet.Tables(0).Rows.Clear()
            Lbl.Visibility = Visibility.Visible
        End If
    End Sub

    Public Sub SetupDataSet(Dset As DataSet)
        ' Column positions set here are relied on by CalculateTotal, which skips column 0 as the
        ' date.
        My.Application.CreateDataTable(Dset)
        My.Application.AddColumns(Dset, 0, 0, "Date")
        My.Application.AddColumns(Dset, 0, 1, "Vocalic Front")
        My.Application.AddColumns(Dset, 0, 2, "Vocalic Back")
        My.Application.AddColumns(Dset, 0, 3, "Syllabic")
        My.Application.AddColumns(Dset, 0, 4, "Consonantal Front")
        My.Application.AddColumns(Dset, 0, 5, "Consonantal Back")
    End Sub
    'Accuracy Calculation for each sound
    Public Sub CalculateAccuracy(DSet As DataSet, ByRef ACC As Decimal, SearchString As String)
        ' A response of "X", or an empty one, is skipped entirely, so it neither scores nor counts
        ' toward the divisor. A re-presented trial's compound response, such as "0;1", counts as
        ' the program's accuracy counts it (DetermineIfCompoundResponse); any other response must
        ' parse as a decimal.
        Dim Col_Count As Integer = 0
        ' Row just mirrors i, stepping through every row of the results table once.
        Dim N As Integer = DSet.Tables(0).Rows.Count
        Dim Score As Decimal
        Dim Response As String
        Dim Row As Integer = 0
        For i As Integer = 0 To N - 1
            Response = DSet.Tables(0).Rows(Row).Item("Response")
            If DSet.Tables(0).Rows(Row).Item("Category") = SearchString Then

                If Response <> "X" And Response <> "" Then
                    My.Application.DetermineIfCompoundResponse(Response)
                    Score += CDec(Response)
                    Col_Count += 1
                End If
            End If
            Row += 1
        Next

        If Col_Count > 0 Then
            ' Score is the summed responses and Col_Count the scored trials. Responses 1, 0, X, 1
            ' give 2 / 3 * 100 = 66.66...%.
            ACC = (Score / Col_Count) * 100
        Else
            ACC = 0
        End If

    End Sub
    'Accuracy Calculation for sounds of either of two categories, used for Syllabic Accuracy
    Public Sub CalculateAccuracy_2_Variables(DSet As DataSet, ByRef ACC As Decimal, SearchString1 As String, SearchString2 As String)
        Dim Col_Count As Integer = 0
        Dim N As Integer = DSet.Tables(0).Rows.Count
        Dim Score As Decimal
        Dim Row As Integer = 0
        Dim Response As String
        For i As Integer = 0 To N - 1
            Response = DSet.Tables(0).Rows(Row).Item("Response")
            ' Rows of either category go into one shared sum and count. 2 of 2 correct in one and
            ' 0 of 2 in the other give 2 / 4 = 50%, not an average of two percentages.
            If DSet.Tables(0).Rows(Row).Item("Category") = SearchString1 Or DSet.Tables(0).Rows(Row).Item("Category") = SearchString2 Then

                If Response <> "X" And Response <> "" Then
                    My.Application.DetermineIfCompoundResponse(Response)
                    Score += CDec(Response)
                    Col_Count += 1
                End If
            End If
            Row += 1
        Next
        ' With no scored trial in either category the result is 0 rather than a division by zero.
        If Col_Count > 0 Then
            ACC = (Score / Col_Count) * 100
        Else
            ACC = 0
        End If
    End Sub
End Class
