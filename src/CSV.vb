' Reads comma-delimited files into a DataSet and writes a DataTable back out as delimited text.
' Each read first resets the target set through CreateDataSet, so it holds only the newest file.
' The first line names the columns through NameColumns, and AddRows gives each later line its own
' row. On writing, QuoteField quotes fields so the reader can parse them back.
Imports Microsoft.VisualBasic.FileIO

Public Class CSV
    Public Sub New()
    End Sub

    Public Sub ReadCSVintoDataset(File As String, ByRef Dset As DataSet, TBL As Integer)

        Using MyReader As New FileIO.TextFieldParser(File)
            CreateDataSet(Dset) 'Create Dataset in Specified Form
            MyReader.TextFieldType = FieldType.Delimited
            MyReader.Delimiters = New String() {","}
            Dim currentRow As String()
            Dim i As Integer = 0

            ' Loop through all fields in the file.  
            ' If any lines are corrupt, report an error and continue parsing.  
            While Not MyReader.EndOfData
                ' A malformed line shows its message and leaves i unchanged, so no row is added
                ' for it and later lines keep their row positions.
                Try
                    currentRow = MyReader.ReadFields()

                    Dim j As Integer = 0
                    ' Row i - 1 is created before the fields are stored, because line i sits one
                    ' place below the header.
                    If i > 0 Then AddRows(Dset, 0)
                    For Each currentField As String In currentRow
                        If i = 0 Then
                            NameColumns(Dset, TBL, j, currentField)
                        ElseIf j < Dset.Tables(TBL).Columns.Count Then
                            ' Fields past the last header column have no column and are dropped.
                            Dset.Tables(TBL).Rows(i - 1).Item(j) = currentField
                        End If

                        j += 1
                    Next

                    ' i counts successfully parsed lines, the header included, so it drives both
                    ' header detection and row indexing.
                    i += 1
                Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                    MsgBox(ex.Message)
                End Try
            End While
        End Using
    End Sub


    Public Sub ReadCSVintoDatasetHeaderOnly(File As String, Dset As DataSet, TBL As Integer)

        Using MyReader As New FileIO.TextFieldParser(File)
            CreateDataSet(Dset) 'Create Dataset in Specified Form
            MyReader.TextFieldType = FieldType.Delimited
            MyReader.Delimiters = New String() {","}
            Dim currentRow As String()
            Dim i As Integer = 0

            ' Loop through all fields in the file.  
            ' If any lines are corrupt, skip them and continue parsing.  
            While Not MyReader.EndOfData
                Try
                    ' Every line is parsed but only the first good one names columns. Malformed
                    ' lines are skipped silently, and if the first line is malformed the next good
                    ' line becomes the header.
                    currentRow = MyReader.ReadFields()

                    Dim j As Integer = 0

                    For Each currentField As String In currentRow
                        If i = 0 Then
                            NameColumns(Dset, TBL, j, currentField)
                        End If

                        j += 1
                    Next

                    i += 1
                Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                End Try
            End While
        End Using
    End Sub

    Public Sub NameColumns(dset As DataSet, table As Integer, ColNo As Integer, Title As String)
        ' Columns are appended in call order, so a field's position in the header line becomes its
        ' column index.
        dset.Tables(table).Columns.Add(Title)
    End Sub
    'Create DataSet
    Public Sub CreateDataSet(DSet As DataSet)
        ' Reset removes every table and relation, so each read starts from a single empty table.
        DSet.Reset()
        Dim table As New DataTable
        table.TableName = "Table1"
        DSet.Tables.Add(table)
    End Sub
    'Adds Rows
    Public Sub AddRows(DSet As DataSet, TBL As Integer)
        Dim DRow As DataRow = DSet.Tables(TBL).NewRow
        DSet.Tables(TBL).Rows.Add(DRow)
    End Sub
    Public Sub DataTable2CSV(table As DataTable, filename As String)
        ' Defaults the separator to a comma, the delimiter the readers above expect.
        DataTable2CSV(table, filename, ",")
    End Sub
    Public Sub DataTable2CSV(ByRef table As DataTable, filename As String, sepChar As String)
        Dim writer As System.IO.StreamWriter = Nothing
        Try
            writer = New System.IO.StreamWriter(filename)
            ' first write a line with the columns name
            Dim sep As String = ""
            Dim builder As New System.Text.StringBuilder
            For Each col As DataColumn In table.Columns
                ' The header line is written first, so reading the file back names the columns the
                ' same way.
                builder.Append(sep).Append(QuoteField(col.ColumnName, sepChar))
                sep = sepChar
            Next
            writer.WriteLine(builder.ToString())
            ' then write all the rows
            For Each row As DataRow In table.Rows
                sep = ""
                builder = New System.Text.StringBuilder

                For Each col As DataColumn In table.Columns
                    ' Cells are looked up by column name in table column order, so each line lines
                    ' up with the header.
                    builder.Append(sep).Append(QuoteField(row(col.ColumnName).ToString, sepChar))
                    sep = sepChar
                Next
                writer.WriteLine(builder.ToString())
            Next
            writer.Close()
            writer.Dispose()
        Catch ex As Exception
            MsgBox("Error writing data file. Ensure that the file is not being use by another program.", MsgBoxStyle.Exclamation)
        Finally
            ' Runs whether or not writing failed, so the file is not left open after an error
            ' partway through.
            If Not writer Is Nothing Then
                writer.Close()
                writer.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' A field holding the separator, a quote or a line break is quoted, as the reader expects.
    ''' </summary>
    Private Function QuoteField(value As String, sepChar As String) As String
        ' Inner quotes are doubled and the whole field wrapped, so a,b"c becomes "a,b""c".
        If value.Contains(sepChar) OrElse value.Contains("""") OrElse value.Contains(vbCr) OrElse value.Contains(vbLf) Then value = """" & value.Replace("""", """""") & """"
        Return value
    End Function

End Class
