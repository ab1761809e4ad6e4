Imports System.Windows
Imports System.Windows.Controls

Partial Public Class StimulusWindow
    Inherits System.Windows.Window

    Private Feature As String

    Public Sub GetInfoFromWordListFileinProfileFolder(ByVal WordlistFile_Profile As String, ByRef wordListFile_ProfileDataSet As DataSet, ByRef TargetComplexity As String, ByVal StimType As String, ByRef ListofCategories As List(Of String), ByVal ListofComplexities As List(Of String), ByRef RetainWordList As Boolean, ByRef DT1 As DataTable, ByRef DT2 As DataTable)
        'DT1 = list of categories to be used from wordlist profile 
        'DT2 = list of targe wordlist to be used from wordlist profile

        Dim NumberofTargetsinThisLevel As Integer = StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1).Item("NumTargets")

        'Import the word list file into the data set
        CSV.ReadCSVintoDataset(WordlistFile_Profile, wordListFile_ProfileDataSet, 0)

        'ASSUMES NUMBER OF COMPLEXITIES IS THE SAME WITHIN CATEGORIES
        'SELECT CATEOGRIS AND WORDS THAT INCLUDE THE TARGET COMPLEXITY
        'ASSUME WORDLIST IS OK!!!

        ' One pass is enough: the rows are chosen by TargetComplexity alone, and a pass for each
        ' complexity would import them again.
        For Each ListedComplexity In ListofComplexities.Take(1)
            For Each DVRow As DataRow In wordListFile_ProfileDataSet.Tables(0).Rows
                ' Only rows whose complexity equals TargetComplexity reach DT2 and the category
                ' list.
                If DVRow.Item(My.Application.ColComplexity) = TargetComplexity Then

                    DT2.ImportRow(DVRow)
                    DT2.AcceptChanges()
                    Dim AddTheRow = False
                    'Get categories from target column
                    'Adds list of unique categories if they are present in the target complexity lists 
                    If ListofCategories.Count > 0 Then

                        For Each ListedCategory In ListofCategories
                            If ListedCategory = DVRow(My.Application.ColCategory) Then

                                AddTheRow = True
                            End If

                        Next


                    End If

                    ' A category is added only if it is not yet listed. ListofCategories is ByRef
                    ' and keeps any entries it came in with.
                    If Not AddTheRow Then
                        ListofCategories.Add(DVRow(My.Application.ColCategory))
                    End If

                End If
            Next
        Next
        'NOW, DT2 CONTAINS ONLY INFORMATION FROM THE TARGET COMPLEXITY

        'now need to ensure that this number of categories and complexities is the same to select retainwordlicst
        Dim MissMatchTF As Boolean = False

        'RetainwordList = false only if more ro fewer categories or complexities are present in the DT1 table from Lev-1 selection depending on the current level. 

        '1. Check complexities
        Dim ComplexityNo As Integer = 0

        For Each ListedComplexity In ListofComplexities

            ComplexityNo = 0
            For Each DVRow As DataRow In DT1.Rows
                If ListedComplexity = DVRow.Item(My.Application.ColComplexity) Then
                    ComplexityNo = ComplexityNo + 1
                    Exit For
                End If
            Next
            ' Each listed complexity must occur in DT1.
            If ComplexityNo = 0 Then
                MissMatchTF = True
                Exit For
            End If

        Next

        'If the number is different than in the LEV-1 selection, then retainwordlist = false
        '2. check categories

        Dim CategoryNo As Integer = 0

        For Each ListedCategory In ListofCategories

            For Each DVRow As DataRow In DT1.Rows

                If ListedCategory = DVRow.Item(My.Application.ColCategory) Then
                    CategoryNo = CategoryNo + 1
                    Exit For
                End If

            Next

        Next
        ' CategoryNo counts listed categories that occur at least once in DT1. For example, 3
        ' categories all found in DT1, with NumTargets 3, give no mismatch.
        If Not CategoryNo = NumberofTargetsinThisLevel Then
            MissMatchTF = True
        End If


        ' The old word list is retained only when no check found a mismatch.
        If MissMatchTF Then
            RetainWordList = False
        Else
            RetainWordList = True
        End If


    End Sub

    ''' <summary>
    ''' Only "all" or "All" collect every distinct complexity; any other value takes the first row's
    ''' complexity, which needs DT1 to have a row. Results are appended to what the list already
    ''' holds.
    ''' </summary>
    Public Sub GetListofComplexities(ByRef ListofComplexities As List(Of String), ByVal DT1 As DataTable, StimType As String)
        'this will have a different number of complexities depending on if it's all or CVC or VCV Stimtype
        'check sort type- if it's on, then we go through all the complexities
        'otherwise, we just need to use one of them and each category should have it

        If StimType = "all" Or StimType = "All" Then
            ' Collects distinct complexities in order of first appearance.
            For Each DVRow As DataRow In DT1.Rows
                Dim CurrentComplexity As String = DVRow.Item(My.Application.ColComplexity)
                If ListofComplexities.Count = 0 Then

                    ListofComplexities.Add(CurrentComplexity)

                Else
                    'check the list of these values if that value already exists
                    Dim AddTheComplexityTF As Boolean = False

                    For Each ListedComplexity In ListofComplexities
                        If ListedComplexity = DVRow.Item(My.Application.ColComplexity) Then
                            AddTheComplexityTF = True
                            Exit For
                        End If
                    Next

                    If Not AddTheComplexityTF Then
                        ListofComplexities.Add(CurrentComplexity)

                    End If


                End If


            Next


        Else
            'add only one complexity
            ListofComplexities.Add(DT1.Rows(0).Item(My.Application.ColComplexity))
        End If

    End Sub

    Public Sub EnsureCorrectNumberofPhonemes(ByRef DT1 As DataTable)
        'repeats the highest number of targets up until the block size is reached

        'ensure that we have at least one of each phoneme

        Dim DT_Stimulus_Repeats As DataTable = New DataTable

        My.Application.CopyDataTableColumnsOnly(DT1, DT_Stimulus_Repeats)
        Dim listofTargets As New List(Of String)
        Dim LastTarget As String
        Dim ItemExists As Boolean = False
        ' Collects distinct targets in order of first appearance; the output groups every copy of
        ' one target together in that order.
        For Each DVRow As DataRow In DT1.Rows
            LastTarget = DVRow.Item("Target").ToString
            ItemExists = False
            If listofTargets.Count > 0 Then
                For Each ListedTarget In listofTargets
                    If LastTarget = ListedTarget Then
                        ItemExists = True
                        Exit For
                    End If
                Next
            End If
            If ItemExists = False Then
                listofTargets.Add(LastTarget)
            End If
        Next

        Dim i As Integer = 0

        For Each ListedTarget In listofTargets

            Dim NumberofItems = 0


            'go through the table until you've had enough items

            For BlockRepeats As Integer = 1 To BlockSize

                Dim RowNo = 0

                ' RowNo is reset for each pass and the For Each runs exactly Rows.Count times, so
                ' each pass scans the table once from the top; rows are read through RowNo, not
                ' DVRow.
                For Each DVRow As DataRow In DT1.Rows
                    If DT1.Rows(RowNo).Item("Target").ToString = ListedTarget Then

                        'add the row observed to the end of the table
                        Dim ColumnNo = 0

                        DT_Stimulus_Repeats.Rows.Add()

                        For Each dcol As DataColumn In DT1.Columns
                            ' Values are copied by position, so DT_Stimulus_Repeats must have
                            ' DT1's columns in the same order.
                            DT_Stimulus_Repeats.Rows(i).Item(ColumnNo) = DT1.Rows(RowNo).Item(ColumnNo)
                            ColumnNo = ColumnNo + 1
                        Next
                        ' i counts rows across all targets, so it stays equal to the index of the
                        ' next row to fill.
                        i = i + 1
                        NumberofItems = NumberofItems + 1
                    End If
                    If RowNo < DT1.Rows.Count - 1 Then
                        RowNo = RowNo + 1
                    Else
                        RowNo = 0
                    End If

                    ' A target with any rows contributes exactly BlockSize rows. With 2 rows and
                    ' BlockSize 5 it gets 2, 2 and then 1 copy over three passes.
                    If NumberofItems = BlockSize Then
                        Exit For
                    End If

                Next

                If NumberofItems = BlockSize Then
                    Exit For
                End If

            Next

        Next

        ' DT1 is ByRef, so the caller's variable now refers to the new table.
        DT1 = DT_Stimulus_Repeats.Copy
        DT1.AcceptChanges()
        DT_Stimulus_Repeats.Dispose()

    End Sub

    Public Sub ShuffleDataTable(ByRef DTable As DataTable)
        'shuffles table

        Dim ShuffledDT As DataTable = New DataTable
        ' ToTable works on a copy, so DTable is untouched until the final copy back.
        ShuffledDT = DTable.DefaultView.ToTable

        ' A column added by name alone is typed String, so the keys sort as text ("10" before
        ' "9"); the order is still random.
        ShuffledDT.Columns.Add("RND")
        Dim randomizer As Random = New Random()
        For i As Integer = 0 To ShuffledDT.Rows.Count - 1
            ShuffledDT.Rows(i).Item("RND") = randomizer.Next(10000)
        Next

        Dim dv As DataView = ShuffledDT.DefaultView
        dv.Sort = "RND"
        ShuffledDT = dv.ToTable()
        My.Application.CopyDataTable(ShuffledDT, DTable)
        ShuffledDT.Dispose()

    End Sub

    Public Sub RandomizerRandomBlocked(ByVal DSet1 As DataSet, ByVal NumberofBlocks As Integer, ByVal BlockSize As Integer)

        '-Randomizer 3 - Random Blocked
        '    'target words are presented in random order in blocks. 
        '    'Similar to Randomizer 2, the presentation order varies for each block, but unlike Randomizer 2, which is based on iterations, 
        '    'the presentation order in this case varies block by block and not iteration by iteration. 
        '    'Since words are randomly assigned to the blocks, the same word could be presented many times without an interval. 
        '    'In this case, the value specified in the "Reps" column of the Stimulus configuration file indicates the number of times each word should appear in the session, 
        '    'but it does NOT indicate the number of times each word is presented back to back.

        Dim NumberofWords As Integer = DSet1.Tables(0).Rows.Count

        ' NumberofWords is read before appending, so each block re-adds only the original rows.
        ' For example, 4 words and 2 blocks give 12 rows.
        For i = 1 To NumberofBlocks


            For j = 0 To NumberofWords - 1
                DSet1.Tables(0).Rows.Add()
                ' After Add, Rows.Count is the new row's index plus one.
                Dim RowNum = DSet1.Tables(0).Rows.Count
                For k = 0 To DSet1.Tables(0).Columns.Count - 1
                    DSet1.Tables(0).Rows(RowNum - 1)(k) = DSet1.Tables(0).Rows(j)(k)
                Next

            Next

        Next

        DSet1.Tables(0).Columns.Add("RND")
        Dim randomizer As Random = New Random()
        For i As Integer = 0 To DSet1.Tables(0).Rows.Count - 1
            DSet1.Tables(0).Rows(i).Item("RND") = randomizer.Next(10000)
        Next

        Dim DT1 As DataTable = New DataTable
        Dim dv As DataView = DSet1.Tables(0).DefaultView
        dv.Sort = "RND"
        DT1 = dv.ToTable()

        For i As Integer = 1 To DT1.Rows.Count
            For j As Integer = 1 To DT1.Columns.Count
                ' Results are written back by position into the existing rows, so the table inside
                ' the caller's DataSet receives the shuffled order.
                DSet1.Tables(0).Rows(i - 1)(j - 1) = DT1.Rows(i - 1)(j - 1)
            Next
        Next

        ' RND is dropped after the copy, so the table leaves with its original columns.
        DSet1.Tables(0).Columns.Remove("RND")

        DSet1.AcceptChanges()

    End Sub

    Public Sub SortDataTable(ByRef DTable As DataTable, ByVal SortColumn As String)
        '1. create temp datatable

        Dim DT_Temp As DataTable = New DataTable
        My.Application.CopyDataTableColumnsOnly(DTable, DT_Temp)

        '2. copy over only existing rows as well

        Dim MainTablecountofRows = DTable.Rows.Count

        For i = 0 To MainTablecountofRows - 1


            DT_Temp.Rows.Add() 'add another row


            For j = 0 To DTable.Columns.Count - 1


                DT_Temp.Rows(i).Item(j) = DTable.Rows(i).Item(j)

            Next

        Next


        Dim dv As DataView = DTable.DefaultView
        ' Setting Sort on DTable.DefaultView leaves that sort in place on the caller's table after
        ' the call.
        dv.Sort = SortColumn
        DT_Temp = dv.ToTable
        DT_Temp.AcceptChanges()

        'assign the sorted table to the main table again

        My.Application.CopyDataTable(DT_Temp, DTable)

        DT_Temp.Dispose()

    End Sub

    Public Sub Shuffle(ByVal list As List(Of String))

        Dim rng As New Random

        For i As Integer = 0 To list.Count - 1


            ' Next(i, Count) includes i itself, so an item may stay in place; this keeps every
            ' order equally likely.
            Dim randomIndex As Integer = rng.Next(i, list.Count)
            If randomIndex <> i Then
                Dim temp As String = list(randomIndex)
                list(randomIndex) = list(i)
                list(i) = temp
            End If
        Next

    End Sub

    Public Sub CropRows(ByRef DTable As DataTable, ByVal NoRows As Integer)
        'Copy DTable to temp
        'copy rows in temp, add them to DTable until NoRows

        Dim DT_TEMP As DataTable = New DataTable
        My.Application.CopyDataTableColumnsOnly(DTable, DT_TEMP)

        ' NoRows is clamped to the row count; zero or a negative value gives an empty table that
        ' keeps the columns.
        If NoRows > DTable.Rows.Count Then

            NoRows = DTable.Rows.Count

        End If
        ' Keeps the first NoRows rows in their current order.
        For i = 1 To NoRows

            'add new row
            DT_TEMP.Rows.Add()

            For j = 1 To DTable.Columns.Count
                DT_TEMP.Rows(i - 1)(j - 1) = DTable.Rows(i - 1)(j - 1)
            Next

        Next

        ' ByRef: the caller receives a new table rather than the old one trimmed.
        DTable = DT_TEMP.Copy

        DT_TEMP.Dispose()

    End Sub

    Public Sub CopyDataTableMultipleTimes(ByRef CopyFrom As DataTable, ByRef CopyTo As DataTable, ByVal NumberofCopies As Integer)
        'Copies Table CopyFrom to CopyTo
        CopyTo.Rows.Clear()
        For Each dr As DataRow In CopyFrom.Rows
            ' Copies sit next to each other, so rows A, B with 2 copies give A, A, B, B.
            For i = 1 To NumberofCopies
                ' ImportRow matches columns by name, so CopyTo needs CopyFrom's column names to
                ' receive their values.
                CopyTo.ImportRow(dr)
            Next
        Next

        CopyTo.AcceptChanges()

    End Sub


    Public Sub SelectRtypes(ByRef CopyFrom As DataTable, ByRef CopyTo As DataTable, ByVal Coltitle As String, ByVal RTypeSearch As String,
                            ByRef TotalWordsNo As Integer, ByRef CopyFromRow As Integer, ByRef CopyToRow As Integer, CopyAll As Boolean)

        If RTypeSearch <> Nothing Then
            ' Scanning starts at CopyFromRow, so repeated single-row calls walk down CopyFrom.
            For i = CopyFromRow To CopyFrom.Rows.Count - 1
                Dim CSVwordRTypesearch As String = CopyFrom.Rows(i).Item(Coltitle)
                'Only add rows that have the same searched RType
                If RTypeSearch = CSVwordRTypesearch Then

                    'Add new row to table
                    My.Application.AddRowsTable(CopyTo)

                    'Add items to the table
                    For Each dcol As DataColumn In CopyFrom.Columns
                        ' Assumes the row AddRowsTable just added is at index CopyToRow, so
                        ' CopyToRow must track CopyTo's row count.
                        CopyTo.Rows(CopyToRow).Item(dcol.ColumnName) = CopyFrom.Rows(i).Item(dcol.ColumnName)

                    Next
                    'Set the current row to one above
                    TotalWordsNo = TotalWordsNo + 1
                    CopyToRow = CopyToRow + 1
                    CopyFromRow = CopyFromRow + 1

                    ' In single-row mode CopyFromRow ends one past the match, so the next call
                    ' resumes after it. When nothing matches, it ends at CopyFrom's row count.
                    If CopyAll = False Then

                        Exit Sub

                    End If

                End If

                CopyFromRow = CopyFromRow + 1

            Next

        End If

    End Sub
    '############ END OF RANDOMIZER ALGORYTHMS #####################

    Public Sub SetOrderBasedonCategory(ByRef DT As DataTable, ByVal Shuffle_TF As Boolean)
        'Sets order of Table based on category. If shuffle_tf = true, then the shuffling is random and the blocks are shuffled. Otherwise, they maintain their presentation order 

        Dim DT_Temp As DataTable = New DataTable
        Dim Category As String
        My.Application.CopyDataTableColumnsOnly(DT, DT_Temp)

        Dim CategoryList = New List(Of String)

        'STEP 1: Get the Categories from the table in order.
        For Each DRow As DataRow In DT.Rows

            ' Categories are listed in order of first appearance; that order decides the block
            ' order unless Shuffle_TF is set.
            Category = DRow.Item(My.Application.ColCategory)

            Dim AddTheRow = False

            'Get categories from target column
            'Adds list of categories IN ORDER FROM THE TABLE. 
            If CategoryList.Count > 0 Then

                For Each CategoryListitem In CategoryList
                    If CategoryListitem = Category Then

                        AddTheRow = True
                        Exit For

                    End If

                Next


            End If

            If Not AddTheRow Then
                CategoryList.Add(Category)
            End If


        Next

        'Shuffle the order of the categories
        If Shuffle_TF Then Shuffle(CategoryList)

        'STEP 2: Add the rows, first according to category
        For Each Catitem In CategoryList
            ' Rows keep their original order within a category. For example, B1, A1, B2 becomes
            ' B1, B2, A1 when not shuffled.
            For Each DVRow As DataRow In DT.Rows

                'Add all the rows that match the category
                If DVRow.Item(My.Application.ColCategory) = Catitem Then

                    'add the row observed to the end of the table

                    DT_Temp.Rows.Add()
                    Dim temp_table_current_row = DT_Temp.Rows.Count - 1
                    'Add items to the table
                    For Each dcol As DataColumn In DT.Columns
                        DT_Temp.Rows(temp_table_current_row).Item(dcol.ColumnName) = DVRow.Item(dcol)

                    Next

                End If

            Next

        Next

        DT = DT_Temp.Copy
        DT.AcceptChanges()
        DT_Temp.Dispose()


    End Sub

    Public Sub SelectSpecificNumberofTargets(ByRef DT As DataTable, ByVal NumberofTargets As Integer)
        'selects specific number of targets
        'step 1 - get the category list in order
        'this is to avoid any dependencies
        Dim DT_Temp As DataTable = New DataTable
        Dim Category As String
        My.Application.CopyDataTableColumnsOnly(DT, DT_Temp)

        Dim CategoryList = New List(Of String)

        'STEP 1: Get the Categories from the table in order.
        For Each DRow As DataRow In DT.Rows

            ' Categories keep their first-seen order here, so the output lists each category's
            ' targets in that order.
            Category = DRow.Item(My.Application.ColCategory)

            Dim AddTheRow = False

            'Get categories from target column
            'Adds list of categories IN ORDER FROM THE TABLE. 
            If CategoryList.Count > 0 Then

                For Each CategoryListitem In CategoryList
                    If CategoryListitem = Category Then

                        AddTheRow = True
                        Exit For

                    End If

                Next


            End If

            If Not AddTheRow Then
                CategoryList.Add(Category)
            End If


        Next

        'The order of the categories is not shuffled

        'step 2: select targets from each category
        Dim ListofTargets = New List(Of String)

        'need to add targets (t2, t3, t4, etc to targets until we have the required number)
        'add all targets from the first dictionary

        For Each Catitem In CategoryList
            ListofTargets.Clear()
            For Each DVRow As DataRow In DT.Rows

                'Add all the rows that match the category
                If DVRow.Item(My.Application.ColCategory) = Catitem Then

                    ListofTargets.Add(DVRow.Item(My.Application.ColWord))
                End If

            Next

            'GO THROUGH THE LIST OF TARGET WORDS AND ADD ANOTHER COPY UNTIL WE HAVE THE RIGHT NUMBER OF TARGETS
            While ListofTargets.Count < NumberofTargets

                ' The upper bound is fixed when the For starts, so each pass appends one copy of
                ' the list and doubles it. For example, 3 words with NumberofTargets 8 grow 3, 6,
                ' 12, and then 4 random entries are removed.
                For i = 0 To ListofTargets.Count - 1


                    ListofTargets.Add(ListofTargets(i))

                Next
            End While

            'REMOVE EXTRAS IF OVER - MAKE SURE TO SELECT RANDOMLY
            If ListofTargets.Count > NumberofTargets Then
                Dim randomizer As Random = New Random()
                Dim i As Integer
                Dim NumberofExtras = ListofTargets.Count - NumberofTargets
                For j = 1 To NumberofExtras
                    i = randomizer.Next(0, ListofTargets.Count)
                    ListofTargets.RemoveAt(i)
                Next

            End If

            'Copy the number of targets x times to the list of targets
            For Each TargetVal In ListofTargets
                ' Every row whose word matches is copied, so a word listed twice in DT adds two
                ' rows per selection.
                For Each DVRow As DataRow In DT.Rows

                    'Add all the rows with the target name
                    If DVRow.Item(My.Application.ColWord) = TargetVal Then

                        'add the row observed to the end of the table

                        DT_Temp.Rows.Add()
                        Dim temp_table_current_row = DT_Temp.Rows.Count - 1
                        'Add items to the table
                        For Each dcol As DataColumn In DT.Columns
                            DT_Temp.Rows(temp_table_current_row).Item(dcol.ColumnName) = DVRow.Item(dcol)

                        Next

                    End If

                Next


            Next

        Next

        DT = DT_Temp.Copy
        DT.AcceptChanges()
        DT_Temp.Dispose()

    End Sub

    Public Sub ChooseProsodicFeature(ByRef Sentence As String)
        'Adds a prosodic feature (end punctuation) to the stimulus depending on the level's Prosody setting
        Dim Prosody As String = StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1).Item("Prosody")
        ' VB evaluates And before Or, so this reads Prosody = "TRUE" Or (Prosody = "RANDOM" And
        ' Not ProbeTF); during a probe, RANDOM falls through to the Else and, not being BLOCKED,
        ' gets no punctuation.
        If Prosody = "TRUE" Or Prosody = "RANDOM" And Not ProbeTF Then
            ' On .NET Framework a new Random is seeded from the clock, so calls within the same
            ' tick draw the same mark.
            Dim rand As Random = New Random
            ' Next(1, 4) excludes its upper bound, so only 1 to 3 occur and each of the three
            ' marks has an equal chance.
            Select Case rand.Next(1, 4)
                Case 3
                    Feature = "?"
                Case 2
                    Feature = "!"
                Case 1
                    Feature = "."
            End Select
            'blocked - changes every BlockSize iterations 
        Else

            If Prosody = "BLOCKED" Then
                ' Under BLOCKED a new mark is drawn only when IsMultiple accepts Iteration - 1 and
                ' BlockSize; other iterations keep the last mark.
                If My.Application.IsMultiple(Iteration - 1, BlockSize) Then
                    Dim rand As Random = New Random
                    Select Case rand.Next(1, 4)
                        Case 3
                            Feature = "?"
                        Case 2
                            Feature = "!"
                        Case 1
                            Feature = "."
                    End Select
                End If
            Else
                Feature = ""
            End If
        End If
        ' Feature is empty when prosody is off, so the sentence is then unchanged.
        Sentence += Feature
    End Sub

    Public Sub SortByColumn(ByRef DTable As DataTable, ByVal ColName As String)
        ' ColName goes into the sort expression as it is, so names with spaces or special
        ' characters need brackets.
        DTable.DefaultView.Sort = ColName & " ASC"
        ' ByRef: the caller receives a new, sorted table.
        DTable = DTable.DefaultView.ToTable
        DTable.AcceptChanges()

    End Sub

    Public Sub SortbyBacknessColumn(ByRef DTable As DataTable, ByVal ColName As String)
        'sort by vowel backness (back, all,front)
        Dim backness1 As String = "back"
        Dim backness2 As String = "all"
        Dim backness3 As String = "front"

        ' Mapping to A, B and C makes a plain text sort give back, all, front.
        For Each DRow As DataRow In DTable.Rows
            If DRow.Item(ColName) = backness1 Then DRow.Item(ColName) = "A"
            If DRow.Item(ColName) = backness2 Then DRow.Item(ColName) = "B"
            If DRow.Item(ColName) = backness3 Then DRow.Item(ColName) = "C"
        Next

        DTable.DefaultView.Sort = ColName
        DTable = DTable.DefaultView.ToTable


        ' Restores the original labels after sorting.
        For Each DRow As DataRow In DTable.Rows
            If DRow.Item(ColName) = "A" Then DRow.Item(ColName) = backness1
            If DRow.Item(ColName) = "B" Then DRow.Item(ColName) = backness2
            If DRow.Item(ColName) = "C" Then DRow.Item(ColName) = backness3
        Next

        DTable = DTable.DefaultView.ToTable

        Dim CustomSort As New Collection

        'Add the strings in the order you want them to sort  (A, B, C order)

        CustomSort.Add(backness1)
        CustomSort.Add(backness2)
        CustomSort.Add(backness3)

        Dim NewDataTable As DataTable = New DataTable


        'Copy the table columns only

        My.Application.CopyDataTableColumnsOnly(DTable, NewDataTable)

        'Count the words of each type
        Dim back As Integer = 0
        Dim all As Integer = 0
        Dim front As Integer = 0
        For Each DRow As DataRow In DTable.Rows
            If DRow.Item(ColName) = backness1 Then back = back + 1
            If DRow.Item(ColName) = backness2 Then all = all + 1
            If DRow.Item(ColName) = backness3 Then front = front + 1
        Next

        Dim numtypes As Integer = 0
        If back > 0 Then numtypes = numtypes + 1
        If all > 0 Then numtypes = numtypes + 1
        If front > 0 Then numtypes = numtypes + 1

        ' CType rounds to the nearest integer with ties to even. TotalWords 10 over 3 types gives
        ' 3, and 5 over 2 gives 2. With no labelled rows nothing is taken, so the count then only
        ' has to avoid a division by 0.
        Dim wordsPerType As Integer = CType(My.Settings.TotalWords / CDbl(Math.Max(numtypes, 1)), Integer)

        Dim CurrentCount As Integer = 0

        For Each Obj In CustomSort

            If TypeName(Obj) = "String" Then

                Dim colval As String = Obj

                Dim CountofType As Integer = 0

                For j = 0 To DTable.Rows.Count - 1

                    Dim ColValDRow As String = DTable.Rows(j).Item(ColName)

                    ' Each type takes at most wordsPerType rows, first in sorted order. With
                    ' TotalWords 10, 6 back and 2 front words give 5 back and 2 front. Values
                    ' other than the three labels are dropped.
                    If ColValDRow = colval And CountofType < wordsPerType Then

                        NewDataTable.Rows.Add()
                        'now add all the rows that match 

                        For Each dcol As DataColumn In DTable.Columns

                            NewDataTable.Rows(CurrentCount).Item(dcol.ColumnName) = DTable.Rows(j).Item(dcol.ColumnName)

                        Next

                        CurrentCount = CurrentCount + 1
                        CountofType = CountofType + 1

                    End If

                Next

            End If

        Next

        DTable = NewDataTable.Copy()

        DTable.AcceptChanges()
        NewDataTable.Dispose()

    End Sub


End Class
