Imports Challenge.CSV
Imports System.IO.Compression
Imports System.Windows

Partial Public Class StimulusWindow
    Inherits Window

    Private NumberofRows As Integer

    Private SelectionRestrictions As String

    Private Session_Order As String



    'Helper
    Sub SetupsDataSets()
        ' The path depends on SessionType, so it must be set before this runs.
        Call CSV2.ReadCSVintoDataset(My.Application.AppDataPath & SessionType & "\" & My.Application.WordlistFile, My.Application.WordsDataSet, 0)
        My.Application.FormatDataSet(My.Application.OutputDataSet)

        My.Application.CreateDataTable(StimulusDataSet)
        ' StimulusDataSet gets the word list's columns but no rows.
        My.Application.CopyDataTableColumnsOnly(My.Application.WordsDataSet.Tables(0), StimulusDataSet.Tables(0))

        My.Application.CreateDataTable(SentenceDataSet)
        SentenceDataSet.Tables(0).Columns.Add("Sentences")

        My.Application.CreateDataTable(SeedWordDataSetNonWord)
        My.Application.CreateDataTable(SeedWordDataSetSyllableOnly)
        My.Application.CreateDataTable(SeedWordDataSet1SylSimp)
        My.Application.CreateDataTable(SeedWordDataSet1SylComp)
        My.Application.CreateDataTable(SeedWordDataSet2SylSimp)
        My.Application.CreateDataTable(SeedWordDataSet2SylComp)

        My.Application.CreateDataTable(SeedWordDataSetAll1)
        My.Application.CreateDataTable(SeedWordDataSetAll2)
        My.Application.CreateDataTable(SeedWordDataSetAll3)

        ' Every seed table takes the word list's columns and starts empty.
        My.Application.CopyDataTableColumnsOnly(My.Application.WordsDataSet.Tables(0), SeedWordDataSetNonWord.Tables(0))
        My.Application.CopyDataTableColumnsOnly(My.Application.WordsDataSet.Tables(0), SeedWordDataSetSyllableOnly.Tables(0))
        My.Application.CopyDataTableColumnsOnly(My.Application.WordsDataSet.Tables(0), SeedWordDataSet1SylSimp.Tables(0))
        My.Application.CopyDataTableColumnsOnly(My.Application.WordsDataSet.Tables(0), SeedWordDataSet1SylComp.Tables(0))
        My.Application.CopyDataTableColumnsOnly(My.Application.WordsDataSet.Tables(0), SeedWordDataSet2SylSimp.Tables(0))
        My.Application.CopyDataTableColumnsOnly(My.Application.WordsDataSet.Tables(0), SeedWordDataSet2SylComp.Tables(0))


        My.Application.CopyDataTableColumnsOnly(My.Application.WordsDataSet.Tables(0), SeedWordDataSetAll1.Tables(0))
        My.Application.CopyDataTableColumnsOnly(My.Application.WordsDataSet.Tables(0), SeedWordDataSetAll2.Tables(0))
        My.Application.CopyDataTableColumnsOnly(My.Application.WordsDataSet.Tables(0), SeedWordDataSetAll3.Tables(0))
    End Sub
    'Helper
    Sub PopulateDataSets()
        Dim isBlocked As Boolean
        My.Application.GetFreqModeCompLevelNumbers(CurrentLevel, FrequencyLevelNo, ModeLevelNo, ComplexityLevelNo, StimuliLevelsDataSet)

        ' Only these two session types pass True as SortBackness to every selection below.
        If SessionType = "Alvino Biofeedback" Or SessionType = "Alvino Traditional" Then
            isBlocked = True
        Else
            isBlocked = False
        End If



        ' CurrentLevel is 1-based, so level 1 reads row 0; a level of 0 or one above the row count
        ' throws here.
        If StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1).Item("Complexity_Type") <> "all" Then
            Call RandomlySelectWordsForDataSet("1_syll", "nonword", SeedWordDataSetNonWord, My.Application.WordsDataSet, isBlocked)
            Call RandomlySelectWordsForDataSet("1_syll", "syllable", SeedWordDataSetSyllableOnly, My.Application.WordsDataSet, isBlocked)

            Call RandomlySelectWordsForDataSet("1_syll", "simple", SeedWordDataSet1SylSimp, My.Application.WordsDataSet, isBlocked)
            Call RandomlySelectWordsForDataSet("1_syll", "competing", SeedWordDataSet1SylComp, My.Application.WordsDataSet, isBlocked)

            Call RandomlySelectWordsForDataSet("2_syll", "simple", SeedWordDataSet2SylSimp, My.Application.WordsDataSet, isBlocked)
            Call RandomlySelectWordsForDataSet("2_syll", "competing", SeedWordDataSet2SylComp, My.Application.WordsDataSet, isBlocked)

            Call RandomlySelectWordsForDataSetRTypeonly(SeedWordDataSetAll1, My.Application.WordsDataSet, isBlocked)
            Call RandomlySelectWordsForDataSetRTypeonly(SeedWordDataSetAll2, My.Application.WordsDataSet, isBlocked)
            Call RandomlySelectWordsForDataSetRTypeonly(SeedWordDataSetAll3, My.Application.WordsDataSet, isBlocked)
        Else
            ' With complexity type "all" only SeedWordDataSetAll1 is filled; the other eight seed
            ' tables stay empty.
            Call RandomlySelectWordsForDataSetRTypeonly_IncludeSyllables(SeedWordDataSetAll1, My.Application.WordsDataSet, isBlocked)
        End If



    End Sub
    'Sub - Helper
    Public Sub RandomlySelectWordsForDataSet(ByVal Syllables As String, ByVal SimpleCompeting As String, ByRef SeedwordDSet As DataSet, ByRef WordList As DataSet, ByVal SortBackness As Boolean)
        Call ChooseWords(Syllables, SimpleCompeting, SeedwordDSet, WordList)
        'The seed word dataset is sorted, then selected for a condition
        If SeedwordDSet.Tables(0).Rows.Count > 0 Then
            If Not SelectionRestrictions = "SELECT_ALL_2" Then
                Call FilterDataSet(OrderofElicitation, SimpleCompeting, SeedwordDSet, SortBackness)
            Else
                ' Under SELECT_ALL_2 the condition joins syllables and complexity, e.g. "2_syll"
                ' and "competing" give "2_syll competing", while "syllable" is passed alone.
                Call FilterDataSet(OrderofElicitation, If(SimpleCompeting = "syllable", SimpleCompeting, Syllables & " " & SimpleCompeting), SeedwordDSet, SortBackness)
            End If
        End If
    End Sub


    'Sub - Helper
    Public Sub ExtractLengthandComplexity(ByVal LengthofTarget As String, ByVal ComplexityofTarget As String, ByVal Syllable As String, ByVal SimpleCompeting As String, ByVal ListofCategories As List(Of String), ByRef Matchfound As Boolean)
        ' Parameters are ByVal, so the split length and complexity never reach the caller; only
        ' Matchfound does, and an empty list leaves it False.
        Matchfound = False
        For Each Target In ListofCategories
            If SimpleCompeting <> "syllable" Then
                Dim SpacePosition As Integer = 0
                ' Splits at the first space only; a target with no space keeps the values from the
                ' previous target or the arguments.
                For Each Character In Target
                    If Character = " " Then
                        LengthofTarget = Target.Substring(0, SpacePosition)
                        ' The length after the space is Length - 1 - SpacePosition, e.g. "1_syll
                        ' simple" has its space at 6, giving Substring(7, 6) = "simple".
                        ComplexityofTarget = Target.Substring(SpacePosition + 1, Target.Length - 1 - SpacePosition)
                        Exit For
                    End If
                    SpacePosition += 1
                Next
            Else
                ' For "syllable" every target counts as "1_syll syllable", so any non-empty list
                ' matches when Syllable is "1_syll".
                LengthofTarget = "1_syll"
                ComplexityofTarget = "syllable"
            End If

            If Syllable = LengthofTarget And SimpleCompeting = ComplexityofTarget Then
                Matchfound = True
                Exit For
            End If
        Next
    End Sub


    'Sub - Helper
    Public Sub RandomlySelectWordsForDataSetRTypeonly(ByRef SeedwordDSet As DataSet, ByRef WordList As DataSet, ByVal SortBackness As Boolean)
        Call ChoosebyRTypeOnly(SeedwordDSet, WordList, True)
        'The seed word dataset is sorted, then selected for a condition
        If SeedwordDSet.Tables(0).Rows.Count > 0 Then
            Call FilterDataSet(OrderofElicitation, "N/A", SeedwordDSet, SortBackness)
        End If
    End Sub

    'Sub - Helper
    Public Sub RandomlySelectWordsForDataSetRTypeonly_IncludeSyllables(ByRef SeedwordDSet As DataSet, ByRef WordList As DataSet, ByVal SortBackness As Boolean)
        ' Differs from RandomlySelectWordsForDataSetRTypeonly only in the False flag and the "All"
        ' condition.
        Call ChoosebyRTypeOnly(SeedwordDSet, WordList, False)
        ' An empty selection skips filtering rather than filtering nothing.
        If SeedwordDSet.Tables(0).Rows.Count > 0 Then
            Call FilterDataSet(OrderofElicitation, "All", SeedwordDSet, SortBackness)
        End If
    End Sub

    Sub SetupStimuli()
        If ProbeTF = True Then
            ' Probe sessions load the word list file directly as the stimuli, skipping seed
            ' selection.
            Call CSV2.ReadCSVintoDataset(My.Application.AppDataPath & SessionType & "\" & My.Application.WordlistFile, StimulusDataSet, 0)
            Call RetrieveSessionTypeInfo()
            ' Fully_Blocked keeps file order; RandomProbe is only consulted for other orders.
            If Session_Order = "Random_Blocked" Then
                Call RandomizeProbe_RandomBlocked(StimulusDataSet.Tables(0))
            ElseIf Session_Order = "Fully_Blocked" Then

            ElseIf My.Settings.RandomProbe = True Then
                Call ShuffleDataTable(StimulusDataSet.Tables(0))
            End If
        Else

            Call RetrieveSessionTypeInfo()

            Call PopulateDataSets()

            Call GetLevel()
            Call Prompts()

            Call PopulateStimulusDataSetbasedonComplexityLevel()

            Call LoadSentenceList()
        End If

        ' The numbering column goes on a copy so StimulusDataSet keeps its original columns.
        Dim dt As DataTable = StimulusDataSet.Tables(0).Copy()

        Dim column = New DataColumn

        dt.Columns.Add(column)

        For i = 0 To dt.Rows.Count - 1
            ' Stimuli are numbered from 1.
            dt.Rows(i)(column) = i + 1
        Next

        DGTest.ItemsSource = dt.DefaultView
        ' Taken from the source table, whose row count equals the copy's.
        NumberofRows = StimulusDataSet.Tables(0).Rows.Count
    End Sub


End Class
