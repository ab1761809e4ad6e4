''' <summary>
''' Tests of the CSV class's reading and writing against real files in a private temporary folder.
''' xUnit builds a new instance for each test, so the constructor gives every test its own folder
''' under a random name, and Dispose deletes it with everything in it. WriteFile always writes to
''' data.csv in that folder and overwrites it. The tests check that a read replaces what the dataset
''' held, that quoted commas and quotes survive a write and read-back through DataTable2CSV, and
''' that a header-only read gives columns and no rows.
''' </summary>
Public Class CsvTests
    Implements IDisposable

    Private ReadOnly Folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())

    Public Sub New()
        IO.Directory.CreateDirectory(Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(Folder, True)
    End Sub

    Private Function WriteFile(Text As String) As String
        Dim FileName As String = IO.Path.Combine(Folder, "data.csv")
        IO.File.WriteAllText(FileName, Text)
        Return FileName
    End Function

    <Fact>
    Public Sub ReadingAFileGivesTheHeaderAsColumnsAndTheLinesAsRows()
        ' Each data line tests a case: a quoted comma inside a field, an empty last field, and a
        ' fourth field with only three columns, which the test expects to add no column and leave
        ' Comments as "none".
        Dim FileName = WriteFile("Name,Age,Comments" & vbCrLf & """Smith, Jo"",9,likes cars" & vbCrLf & "Lee,10," & vbCrLf & "Kim,11,none,late" & vbCrLf)
        Dim DSet As New DataSet
        ' The read must replace this earlier table, since one table is expected afterwards.
        DSet.Tables.Add("Previous file").Columns.Add("Old")

        Call New CSV().ReadCSVintoDataset(FileName, DSet, 0)

        Assert.Equal(1, DSet.Tables.Count)
        Assert.Equal({"Name", "Age", "Comments"}, DSet.Tables(0).Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        ' Three rows: the final line break must not yield an empty row.
        Assert.Equal(3, DSet.Tables(0).Rows.Count)
        Assert.Equal("Smith, Jo", DSet.Tables(0).Rows(0)("Name").ToString)
        Assert.Equal("likes cars", DSet.Tables(0).Rows(0)("Comments").ToString)
        Assert.Equal("10", DSet.Tables(0).Rows(1)("Age").ToString)
        Assert.Equal("", DSet.Tables(0).Rows(1)("Comments").ToString)
        Assert.Equal("none", DSet.Tables(0).Rows(2)("Comments").ToString)
    End Sub

    <Fact>
    Public Sub AWrittenTableReadsBackTheSame()
        Dim Table As New DataTable("Results")
        Table.Columns.Add("Word")
        Table.Columns.Add("Response")
        Table.Columns.Add("Session Type")
        Table.Columns.Add("Height, cm")
        Table.Rows.Add("car", "1", "Treatment", "")
        Table.Rows.Add("door", "0.5", "Treatment", "")
        ' Commas, a semicolon, doubled quotes and a comma in a column name all need quoting on
        ' write to read back whole.
        Table.Rows.Add("Yes, correct!", "0;1", "Say ""door""", "4,5")
        Dim FileName = IO.Path.Combine(Folder, "Results.csv")
        Dim Reader As New CSV

        Reader.DataTable2CSV(Table, FileName)
        Dim DSet As New DataSet
        Reader.ReadCSVintoDataset(FileName, DSet, 0)

        Dim ReadBack = DSet.Tables(0)
        Assert.Equal(Table.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName), ReadBack.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal(Table.Rows.Count, ReadBack.Rows.Count)
        For RowIndex = 0 To Table.Rows.Count - 1
            ' Comparing ItemArray requires every value, empty ones included, to come back as the
            ' same string.
            Assert.Equal(Table.Rows(RowIndex).ItemArray, ReadBack.Rows(RowIndex).ItemArray)
        Next
    End Sub

    <Fact>
    Public Sub ReadingTheHeaderOnlyGivesColumnsAndNoRows()
        Dim FileName = WriteFile("Name,Age,Sex,Comments" & vbCrLf & "Lee,10,M,none" & vbCrLf)
        Dim DSet As New DataSet

        ' The file has a data line, so this shows that the data line is skipped.
        Call New CSV().ReadCSVintoDatasetHeaderOnly(FileName, DSet, 0)

        Assert.Equal({"Name", "Age", "Sex", "Comments"}, DSet.Tables(0).Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Empty(DSet.Tables(0).Rows)
    End Sub
End Class
