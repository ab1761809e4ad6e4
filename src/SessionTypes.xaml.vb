''' <summary>
''' Interaction logic for SessionTypes.xaml
''' </summary>
Partial Public Class SessionTypes

    ''' <summary>
    ''' Holds the Long Name of the chosen row and the name of the chosen column; both stay Nothing
    ''' until their list first gets a selection, and the handlers call UpdateLabel only once both
    ''' are set.
    ''' </summary>
    Dim SelectedSessionType As String
    Dim SelectedVariable As String

    Private Sub SessionTypes_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        LoadListbox()
    End Sub
    ''' <summary>
    ''' The first list mirrors row order by Long Name, and the second lists every column name, so a
    ''' "variable" is a column. Setting index 0 in both lists fires their SelectionChanged handlers,
    ''' which fill the label and text box.
    ''' </summary>
    Public Sub LoadListbox()

        ListboxSessionTypes.Items.Clear()
        ListboxValues.Items.Clear()

        For Each dr As DataRow In My.Application.SessionTypesDataset.Tables(0).Rows
            Dim Key As String = dr("Long Name")
            ListboxSessionTypes.Items.Add(Key)
        Next

        For Each dc As DataColumn In My.Application.SessionTypesDataset.Tables(0).Columns
            ListboxValues.Items.Add(dc.ColumnName)
        Next

        If ListboxSessionTypes.Items.Count > 0 Then
            ListboxSessionTypes.SelectedIndex = 0
            ListboxValues.SelectedIndex = 0
        End If
        ListboxSessionTypes.Focus()

    End Sub

    Private Sub ListboxSessionTypes_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ListboxSessionTypes.SelectionChanged
        ' Clearing the list on reload leaves nothing selected.
        If ListboxSessionTypes.SelectedItem Is Nothing Then Exit Sub
        SelectedSessionType = ListboxSessionTypes.SelectedItem.ToString
        LBLSessionType.Content = "Session Type: " & SelectedSessionType
        If Not SelectedVariable = Nothing Then
            UpdateLabel()
        End If
    End Sub

    Private Sub ListboxValues_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ListboxValues.SelectionChanged
        If ListboxValues.SelectedItem Is Nothing Then Exit Sub
        SelectedVariable = ListboxValues.SelectedItem.ToString
        If Not SelectedSessionType = Nothing Then
            UpdateLabel()
        End If
    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        LoadListbox()
    End Sub

    ''' <summary>
    ''' A linear scan turns SelectedSessionType into a row index. With rows A, B, C, selecting B
    ''' gives i = 1. If no Long Name matches, i ends at Rows.Count and the Rows(i) lookup throws.
    ''' </summary>
    Sub UpdateLabel()
        Dim i As Integer = 0
        For Each r As DataRow In My.Application.SessionTypesDataset.Tables(0).Rows
            If r("Long Name") = SelectedSessionType Then
                Exit For
            End If
            i += 1
        Next
        LBLItem.Content = "Variable: " & SelectedVariable
        ' The cell value is converted to a string implicitly when it is assigned to Text.
        TXTBoxValue.Text = My.Application.SessionTypesDataset.Tables(0).Rows(i).Item(SelectedVariable)
    End Sub

    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        Dim i As Integer = 0
        For Each r As DataRow In My.Application.SessionTypesDataset.Tables(0).Rows
            If r("Long Name") = SelectedSessionType Then
                Exit For
            End If
            i += 1
        Next
        ' The same scan as UpdateLabel locates the row, so the edited text goes into the cell for
        ' the selected session type and column.
        My.Application.SessionTypesDataset.Tables(0).Rows(i).Item(SelectedVariable) = TXTBoxValue.Text
        If SelectedVariable = "Long Name" Then
            ' The list shows the new name, and the row is found again by it.
            SelectedSessionType = TXTBoxValue.Text
            ' Because the list order matches row order, the same index i addresses the list item
            ' for the renamed row.
            ListboxSessionTypes.Items(i) = SelectedSessionType
            ListboxSessionTypes.SelectedIndex = i
        End If

        ' The changes are committed, and then the whole table is rewritten to SessionTypesFile
        ' through DataTable2CSV.
        My.Application.SessionTypesDataset.AcceptChanges()
        My.Application.CSV.DataTable2CSV(My.Application.SessionTypesDataset.Tables(0), My.Application.SessionTypesFile)
        MsgBox("Session Types File updated", vbInformation)
    End Sub

    Private Sub Button_Click_2(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub Button_Click_3(sender As Object, e As RoutedEventArgs)

        ' TXTReader is shown modally with this window as owner, and the lists are not reloaded
        ' afterward.
        Dim tr As New TXTReader
        tr.Owner = Me
        tr.ShowDialog()

    End Sub
End Class
