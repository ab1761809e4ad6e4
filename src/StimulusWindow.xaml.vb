' Sets up and runs a speech-practice session for one profile and one session type. The constructor
' stores both names. Loaded reads the level files and works out whether this is a probe session.
' It then resumes the level and order from Results.csv, sets the timers, creates empty tables
' (SetupsDataSets) and fills StimulusDataSet (SetupStimuli) before showing an intro screen. From
' then on, ISITimer_Tick shows the row at StimulusWordRowNumber, while BreakTimer and SessionTimer
' count break and session time on the UI thread. The methods share the class's fields, so the
' order of calls inside Loaded and SetupStimuli matters.
Imports System.Windows

Partial Public Class StimulusWindow
    Inherits Window

    ''' <summary>
    ''' Set at the end of SetupStimuli to the row count of StimulusDataSet, which is the length of
    ''' the session's stimulus list.
    ''' </summary>
    Private NumberofRows As Integer

    ''' <summary>
    ''' When it equals "SELECT_ALL_2", RandomlySelectWordsForDataSet passes FilterDataSet a
    ''' condition that carries the syllable length too, such as "2_syll simple" instead of "simple".
    ''' </summary>
    Private SelectionRestrictions As String

    ''' <summary>
    ''' Read only for probe sessions in SetupStimuli: "Random_Blocked" shuffles whole category
    ''' blocks, "Fully_Blocked" keeps the file order, and any other value leaves the choice to the
    ''' RandomProbe setting.
    ''' </summary>
    Private Session_Order As String

    'Session type settings (RetrieveSessionTypeInfo)
    Private ProbeType As String
    Private ProbePrompt As String
    ''' <summary>
    ''' When set, Loaded shows the InputText dialog modally after the stimuli are built, then copies
    ''' the subject and height from My.Application.
    ''' </summary>
    Private Prompt_EnterInfo As Boolean
    Private PersistentStimuli As Boolean
    ''' <summary>
    ''' When set, ISITimer_Tick hides TextBlock_Word for each trial.
    ''' </summary>
    Private SuppressText As Boolean
    ''' <summary>
    ''' When set, ISITimer_Tick shows the row's Length value in Label_Aux_MSG as a cue.
    ''' </summary>
    Private SyllableCue As Boolean
    Private ModelPrompt_Conditions As String
    Private ModelPromptConditions_List As New List(Of String)
    Private BreakPrompt As String
    Private BreakPrompt_2 As String
    ''' <summary>
    ''' Length of a timed break in seconds; 0 leaves the break untimed.
    ''' </summary>
    Private BreakTime As Integer
    ''' <summary>
    ''' BreakTimer_Tick measures the break from this watch, and EndBreaktimer resets it so the next
    ''' break counts from zero.
    ''' </summary>
    Private BreakStopWatch As New Stopwatch
    Private Self_EvalMSG As String
    Private KRKPFeedbackOFFPrompt As String
    ''' <summary>
    ''' A column name; when it is set, FilterDataSet sorts by it after any backness sort and before
    ''' the targets are trimmed.
    ''' </summary>
    Private SortBy As String
    ''' <summary>
    ''' The value "Category" makes a Fully Blocked order use one block per category instead of
    ''' per-target blocks.
    ''' </summary>
    Private FullyBlockedType As String
    ''' <summary>
    ''' The value "Category" makes a Random Blocked order shuffle category blocks; any other value
    ''' sends the list to RandomizerRandomBlocked.
    ''' </summary>
    Private RandomBlockedType As String
    ''' <summary>
    ''' Length of a timed session in seconds; 0 leaves it untimed.
    ''' </summary>
    Private TimeLimit As Integer
    ''' <summary>
    ''' Ticks once a second, as set in Loaded. It only runs when StartSessionTimer finds ShowTimer
    ''' set, and it updates Label_Timer and enforces TimeLimit.
    ''' </summary>
    Friend WithEvents SessionTimer As New System.Windows.Threading.DispatcherTimer

    ''' <summary>
    ''' Profile is the profile's folder name and Session the session type's Short Name, which names
    ''' its data folder and its result files.
    ''' </summary>
    Public Sub New(ByVal Profile As String, ByVal Session As String)
        ' Both are stored before InitializeComponent, because the Loaded handler builds every file
        ' path from them.
        ProfileName = Profile
        SessionType = Session
        InitializeComponent()
    End Sub

    Private Sub StimulusWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim SessionFolder As String = My.Application.AppDataPath & SessionType & "\"
        ' The level tables are read first, because ContinueFromPreviousSession caps CurrentLevel
        ' at their row count and SetupStimuli reads their rows.
        CSV.ReadCSVintoDataset(SessionFolder & My.Application.LevelsFile, StimuliLevelsDataSet, 0)
        CSV.ReadCSVintoDataset(SessionFolder & My.Application.LevelDescriptivesFile, StimuliLevelDescriptivesDataSet, 0)
        ' SetupStimuli branches on ProbeTF before RetrieveSessionTypeInfo reads the rest.
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "Probe Type", ProbeType)
        ' Any non-empty Probe Type makes this a probe session.
        ProbeTF = ProbeType <> Nothing
        ' Runs before SetupStimuli so that PopulateDataSets and FilterDataSet see the resumed
        ' CurrentLevel and OrderofElicitation.
        ContinueFromPreviousSession()

        RType1 = My.Application.RCategory_Dar
        RType2 = My.Application.RCategory_Dor
        RType3 = My.Application.RCategory_Dir
        RType4 = My.Application.RCategory_Der
        RType5 = My.Application.RCategory_VS
        RType6 = My.Application.RCategory_VU
        RType7 = My.Application.RCategory_Ra
        RType8 = My.Application.RCategory_Ro
        RType9 = My.Application.RCategory_Ru
        RType10 = My.Application.RCategory_Ri
        RType11 = My.Application.RCategory_Re
        RType12 = My.Application.RCategory_Ry
        ' The date and time stamps are taken once, when the window loads, so every result of the
        ' session shares them.
        My.Application.DateStampString(CurrentDate)
        My.Application.TimeStampString(CurrentTime)
        My.Application.TimeStampFile(CurrentDateTimeFile)
        ' The ISI setting is in milliseconds. The break and session timers tick each second
        ' because they show whole seconds.
        ISITimer.Interval = TimeSpan.FromMilliseconds(CDbl(My.Settings.ISI))
        FlashTimer.Interval = TimeSpan.FromMilliseconds(10)
        BreakTimer.Interval = TimeSpan.FromSeconds(1)
        SessionTimer.Interval = TimeSpan.FromSeconds(1)

        ' Must come before SetupStimuli, which fills the tables created here.
        SetupsDataSets()
        SetupStimuli()

        ' Prompt_EnterInfo is only known after SetupStimuli has called RetrieveSessionTypeInfo.
        ' ShowDialog blocks until the dialog closes, so Subject is read after entry.
        If Prompt_EnterInfo Then
            Dim Info As New InputText
            Info.Owner = Me
            Info.ShowDialog()
            Subject = My.Application.Subject
            SubjectHeight = My.Application.Height
        End If
        If My.Settings.FullScreen Then
            WindowStyle = System.Windows.WindowStyle.None
            WindowState = System.Windows.WindowState.Maximized
        End If
        SetFontSize()
        ExaminerModeOnOff()

        Dim PressSpaceToContinueMsg As String = vbCrLf + "(Press the Space key to continue)"
        ' The probe prompt, when there is one, comes before "Ready?" in PromptList.
        If ProbeTF And ProbePrompt <> Nothing Then PromptList.Add(ProbePrompt + PressSpaceToContinueMsg)
        PromptList.Add("Ready?" + PressSpaceToContinueMsg)
        Dim LongName As String = Nothing
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "Long Name", LongName)
        TextBlock_Word.Text = LongName
        ' Treatment sessions also list the resumed order and the level's descriptives, so the
        ' examiner can check them before the first trial.
        If ProbeTF = False Then
            TextBlock_Word.Text &= vbCrLf & "Order: " & OrderofElicitation & vbCrLf & "Feedback Frequency: " & FrequencyDescriptive & vbCrLf & "Mode: " & ModeDescriptive & vbCrLf & "Complexity: " & ComplexityLevelDescriptive
        End If
        TextBlock_Word.Text &= PressSpaceToContinueMsg
        ' Blue marks the intro text; ISITimer_Tick switches to black for trials.
        TextBlock_Word.Foreground = System.Windows.Media.Brushes.Blue
        LoadingWindow.Close()
    End Sub

    ''' <summary>
    ''' Starts where the last session of this profile and session type left off, as its EndTrials
    ''' announced: the order that DetermineOrderForNextSession gives and the level that the move of
    ''' DetermineAccuracy gives. The session numbers count on from the rows already in Results.csv.
    ''' With no earlier session of this type, the session starts at level 1, "Fully Blocked".
    ''' </summary>
    Sub ContinueFromPreviousSession()
        ' These defaults stand when there is no results file or no row of this session type.
        CurrentLevel = 1
        OrderofElicitation = "Fully Blocked"
        Dim ResultsFile As String = My.Application.ProfilesFolder & ProfileName & My.Application.CurrentResults
        If My.Computer.FileSystem.FileExists(ResultsFile) = False Then Exit Sub

        ' Rows are read in file order and later rows overwrite earlier ones, so the last matching
        ' row decides each value.
        CSV.ReadCSVintoDataset(ResultsFile, TempDataSet, 0)
        Dim PreviousSession As Boolean = False
        For Each Row As DataRow In TempDataSet.Tables(0).Rows
            ' OverallSessionNumber takes the largest number over rows of every session type. Val
            ' gives 0 for blank or non-numeric text.
            OverallSessionNumber = Math.Max(OverallSessionNumber, CInt(Val(Row(My.Application.ColOverallSessionNumber).ToString)))
            ' ProbeTF.ToString gives "True" or "False", so only rows of the same kind (probe or
            ' treatment) give the count.
            If Row(My.Application.ColProbe).ToString = ProbeTF.ToString Then
                TreatmentORProbeNumber = Val(Row(My.Application.ColTreatmentORProbeNumber).ToString)
            End If
            ' Only rows of this session type give the session number, level, order and accuracies
            ' to resume from.
            If Row(My.Application.ColSessionType).ToString = SessionType Then
                PreviousSession = True
                SessionNumber = Val(Row(My.Application.ColSessionNumber).ToString)
                CurrentLevel = Val(Row(My.Application.ColCurrentLevel).ToString)
                OrderofElicitation = Row(My.Application.ColOrder).ToString
                Accuracy = Val(Row(My.Application.ColAccuracy).ToString)
                ' WriteData fills it only on every RecalculatePoint-th trial.
                If Row(My.Application.ColAccuracy10Trials).ToString <> "" Then
                    Accuracy_RecalculatePoint = Val(Row(My.Application.ColAccuracy10Trials).ToString)
                End If
            End If
        Next
        ' Each counter moves on by one. For example, rows with overall numbers 3 and 5 give 6.
        OverallSessionNumber += 1
        SessionNumber += 1
        TreatmentORProbeNumber += 1

        If PreviousSession Then
            ' The order is settled before the accuracy decides the level move.
            DetermineOrderForNextSession(OrderofElicitation)
            Dim MoveDownUpCont As String = ""
            DetermineAccuracy(MoveDownUpCont)
            ' The level stays within 1 and the number of level rows. For example, "Up" at level 5
            ' of 5 stays at 5, and any result other than Up or Down leaves the level as it is.
            If MoveDownUpCont = "Up" And CurrentLevel < StimuliLevelsDataSet.Tables(0).Rows.Count Then CurrentLevel += 1
            If MoveDownUpCont = "Down" And CurrentLevel > 1 Then CurrentLevel -= 1
        End If
    End Sub

    ''' <summary>
    ''' Shows the trial that Advance set up, once the ISI blank of ChangeLabel has passed.
    ''' </summary>
    Private Sub ISITimer_Tick(sender As Object, e As EventArgs) Handles ISITimer.Tick
        ' StimulusWordRowNumber counts from 1, so trial 1 reads row 0.
        Dim StimulusRow As DataRow = StimulusDataSet.Tables(0).Rows(StimulusWordRowNumber - 1)
        Word = StimulusRow(My.Application.ColWord).ToString
        Consonantal = StimulusRow(My.Application.ColCV).ToString
        Length = StimulusRow(My.Application.ColLength).ToString
        Complexity = StimulusRow(My.Application.ColComplexity).ToString
        Backness = StimulusRow(My.Application.ColBackness).ToString
        Category = StimulusRow(My.Application.ColCategory).ToString
        Target = StimulusRow(My.Application.ColTarget).ToString
        Subcategory = StimulusRow(My.Application.ColSubCategory).ToString
        ImageLoc = StimulusRow(My.Application.ColImage).ToString
        ClinicianPrompt = StimulusRow(My.Application.ColClinicianPrompt).ToString

        Dim Type_Multilevel As String = Nothing
        ' The level's Type decides whether a sentence or the single word is shown.
        My.Application.GetinfoFromLevelsDataSet(StimuliLevelsDataSet, "Level", CurrentLevel, "Type", Type_Multilevel)
        If Type_Multilevel = "Sentence" Or Type_Multilevel = "Phrase" Then
            ' CurrentSentenceRow is a 0-based index into SentenceDataSet, which LoadSentenceList
            ' fills.
            CurrentSentence = SentenceDataSet.Tables(0).Rows(CurrentSentenceRow)("Sentences").ToString
            ChooseProsodicFeature(CurrentSentence)
            TextBlock_Word.Text = CurrentSentence
        Else
            CurrentSentence = ""
            TextBlock_Word.Text = Word
        End If
        TextBlock_Word.Foreground = System.Windows.Media.Brushes.Black
        ' Suppressed text stays in TextBlock_Word, where KeyPress looks for a shown trial.
        If SuppressText Then TextBlock_Word.Visibility = Visibility.Hidden
        Label_Aux_MSG.Content = If(SyllableCue, Length, "")
        ' An empty Image column leaves Image1.Source as it was.
        If ImageLoc <> "" Then
            Image1.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri(My.Application.ImagesFolder + ImageLoc, UriKind.Absolute))
        End If
        TurnOnOff_TrialFeedback_Image()
        ChangeNumberLabel(CStr(StimulusWordRowNumber))
        ' Timing starts only when the stimulus appears, so the ISI blank is not part of the
        ' response time.
        ResponseStopWatch.Start()
        ' Stopping the timer makes it fire once per trial; something else has to start it again
        ' for the next stimulus.
        ISITimer.Stop()
    End Sub

    Private Sub FlashTimer_Tick(sender As Object, e As EventArgs) Handles FlashTimer.Tick
        Flash_Timer()
    End Sub

    Private Sub BreakTimer_Tick(sender As Object, e As EventArgs) Handles BreakTimer.Tick
        ' Whole elapsed seconds are subtracted. For example, BreakTime 90 with 2.7 s elapsed gives
        ' 88, shown as "1:28".
        Dim SecondsLeft As Integer = BreakTime - CInt(Math.Floor(BreakStopWatch.Elapsed.TotalSeconds))
        If SecondsLeft > 0 Then
            Label_Aux_MSG.Content = TimeSpan.FromSeconds(SecondsLeft).ToString("m':'ss")
        Else
            ' EndBreaktimer clears the label, so the continue message is set after it.
            EndBreaktimer()
            Label_Aux_MSG.Content = "(Press the Space key to continue)"
        End If
    End Sub

    ''' <summary>
    ''' Ends a timed break, whether its time ran out or the S key ended it early.
    ''' </summary>
    Public Sub EndBreaktimer()
        ' The reset makes the next break count from zero, and InBreak false lets input go on.
        BreakTimer.Stop()
        BreakStopWatch.Reset()
        InBreak = False
        Label_Aux_MSG.Content = ""
    End Sub

    ''' <summary>
    ''' Runs at the first trial. SessionStopWatch gives each response its time in the session.
    ''' </summary>
    Public Sub StartSessionTimer()
        ' Restart zeroes the watch, so elapsed time is measured from the first trial, not from
        ' when the window loaded.
        SessionStopWatch.Restart()
        If ShowTimer Then SessionTimer.Start()
    End Sub

    Private Sub SessionTimer_Tick(sender As Object, e As EventArgs) Handles SessionTimer.Tick
        Label_Timer.Content = SessionStopWatch.Elapsed.ToString("mm':'ss")
        ' A TimeLimit of 0 never ends the session. Otherwise the check runs on the first tick at
        ' or after the limit.
        If TimeLimit > 0 AndAlso SessionStopWatch.Elapsed.TotalSeconds >= TimeLimit Then
            ' The trial on screen becomes the last one, so Input ends the session once it is scored.
            TotalTrials_Session = Iteration
            SessionTimer.Stop()
        End If
    End Sub

    Sub SetupsDataSets()
        ' Every seed table and StimulusDataSet copy the word list's columns with no rows, so rows
        ' copied between them line up by column.
        Call CSV.ReadCSVintoDataset(My.Application.AppDataPath & SessionType & "\" & My.Application.WordlistFile, My.Application.WordsDataSet, 0)
        My.Application.FormatDataSet(My.Application.OutputDataSet)

        My.Application.CreateDataTable(StimulusDataSet)
        My.Application.CopyDataTableColumnsOnly(My.Application.WordsDataSet.Tables(0), StimulusDataSet.Tables(0))

        My.Application.CreateDataTable(SentenceDataSet)
        ' ISITimer_Tick reads this single "Sentences" column.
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
    Sub PopulateDataSets()
        Dim SortBackness As Boolean
        ' The level numbers come from the current level's row.
        My.Application.GetFreqModeCompLevelNumbers(CurrentLevel, FrequencyLevelNo, ModeLevelNo, ComplexityLevelNo, StimuliLevelsDataSet)

        ' Only these two session types sort the seed words by backness.
        If SessionType = "Alvino Biofeedback" Or SessionType = "Alvino Traditional" Then
            SortBackness = True
        Else
            SortBackness = False
        End If



        ' CurrentLevel counts from 1. Any complexity type but "all" fills the six length and
        ' complexity sets plus three R-type sets, while "all" fills only SeedWordDataSetAll1, with
        ' syllables included.
        If StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1).Item("Complexity_Type") <> "all" Then
            Call RandomlySelectWordsForDataSet("1_syll", "nonword", SeedWordDataSetNonWord, My.Application.WordsDataSet, SortBackness)
            Call RandomlySelectWordsForDataSet("1_syll", "syllable", SeedWordDataSetSyllableOnly, My.Application.WordsDataSet, SortBackness)

            Call RandomlySelectWordsForDataSet("1_syll", "simple", SeedWordDataSet1SylSimp, My.Application.WordsDataSet, SortBackness)
            Call RandomlySelectWordsForDataSet("1_syll", "competing", SeedWordDataSet1SylComp, My.Application.WordsDataSet, SortBackness)

            Call RandomlySelectWordsForDataSet("2_syll", "simple", SeedWordDataSet2SylSimp, My.Application.WordsDataSet, SortBackness)
            Call RandomlySelectWordsForDataSet("2_syll", "competing", SeedWordDataSet2SylComp, My.Application.WordsDataSet, SortBackness)

            Call RandomlySelectWordsForDataSetRTypeonly(SeedWordDataSetAll1, My.Application.WordsDataSet, SortBackness)
            Call RandomlySelectWordsForDataSetRTypeonly(SeedWordDataSetAll2, My.Application.WordsDataSet, SortBackness)
            Call RandomlySelectWordsForDataSetRTypeonly(SeedWordDataSetAll3, My.Application.WordsDataSet, SortBackness)
        Else
            Call RandomlySelectWordsForDataSetRTypeonly_IncludeSyllables(SeedWordDataSetAll1, My.Application.WordsDataSet, SortBackness)
        End If



    End Sub
    Public Sub RandomlySelectWordsForDataSet(ByVal Syllables As String, ByVal SimpleCompeting As String, ByRef SeedwordDSet As DataSet, ByRef WordList As DataSet, ByVal SortBackness As Boolean)
        ' ChooseWords fills the seed set. When it picks nothing, filtering is skipped and the set
        ' stays empty.
        Call ChooseWords(Syllables, SimpleCompeting, SeedwordDSet, WordList)
        'The seed word dataset is sorted, then selected for a condition
        If SeedwordDSet.Tables(0).Rows.Count > 0 Then
            If Not SelectionRestrictions = "SELECT_ALL_2" Then
                Call FilterDataSet(OrderofElicitation, SimpleCompeting, SeedwordDSet, SortBackness)
            Else
                ' A "syllable" condition stays alone; any other becomes the length and complexity,
                ' such as "1_syll" and "competing" giving "1_syll competing".
                Call FilterDataSet(OrderofElicitation, If(SimpleCompeting = "syllable", SimpleCompeting, Syllables & " " & SimpleCompeting), SeedwordDSet, SortBackness)
            End If
        End If
    End Sub


    Public Sub ExtractLengthandComplexity(ByVal LengthofTarget As String, ByVal ComplexityofTarget As String, ByVal Syllable As String, ByVal SimpleCompeting As String, ByVal ListofCategories As List(Of String), ByRef Matchfound As Boolean)
        ' An empty list leaves Matchfound false.
        Matchfound = False
        For Each Target In ListofCategories
            If SimpleCompeting <> "syllable" Then
                Dim SpacePosition As Integer = 0
                ' Splits the entry at its first space. For example, in "1_syll simple" the space
                ' is at index 6 of 13 characters, which gives "1_syll" and Substring(7, 6) =
                ' "simple".
                For Each Character In Target
                    If Character = " " Then
                        ' An entry with no space keeps the length and complexity from the caller
                        ' or from the previous entry.
                        LengthofTarget = Target.Substring(0, SpacePosition)
                        ComplexityofTarget = Target.Substring(SpacePosition + 1, Target.Length - 1 - SpacePosition)
                        Exit For
                    End If
                    SpacePosition += 1
                Next
            Else
                ' For the syllable condition every entry is treated as "1_syll" "syllable", so any
                ' entry in the list matches.
                LengthofTarget = "1_syll"
                ComplexityofTarget = "syllable"
            End If

            ' Both parts must match, and the first match ends the search.
            If Syllable = LengthofTarget And SimpleCompeting = ComplexityofTarget Then
                Matchfound = True
                Exit For
            End If
        Next
    End Sub


    Public Sub RandomlySelectWordsForDataSetRTypeonly(ByRef SeedwordDSet As DataSet, ByRef WordList As DataSet, ByVal SortBackness As Boolean)
        ' The True flag and the "N/A" condition mark the R-type-only sets that sit beside the
        ' length and complexity sets.
        Call ChoosebyRTypeOnly(SeedwordDSet, WordList, True)
        'The seed word dataset is sorted, then selected for a condition
        If SeedwordDSet.Tables(0).Rows.Count > 0 Then
            Call FilterDataSet(OrderofElicitation, "N/A", SeedwordDSet, SortBackness)
        End If
    End Sub

    Public Sub RandomlySelectWordsForDataSetRTypeonly_IncludeSyllables(ByRef SeedwordDSet As DataSet, ByRef WordList As DataSet, ByVal SortBackness As Boolean)
        ' Passing False, with the "All" condition, is the path for the complexity type "all".
        Call ChoosebyRTypeOnly(SeedwordDSet, WordList, False)
        If SeedwordDSet.Tables(0).Rows.Count > 0 Then
            Call FilterDataSet(OrderofElicitation, "All", SeedwordDSet, SortBackness)
        End If
    End Sub

    ''' <summary>
    ''' Orders the seed words that ChooseWords or ChoosebyRTypeOnly picked for Condition: the
    ''' backness sort when SortBackness is set, then the session type's SortColumn, then the level's
    ''' NumTargets words per category, and last the order of elicitation. "Fully Blocked" gives each
    ''' target a block of BlockSize trials, or with Fully_Blocked "Category" each category one block
    ''' in list order. "Random Blocked" gives the category blocks in random order when Random_Blocked
    ''' is "Category", and otherwise NumberOfBlocks more copies of the words, shuffled
    ''' (RandomizerRandomBlocked). "Fully Random" shuffles the words.
    ''' </summary>
    Public Sub FilterDataSet(ByVal Order As String, ByVal Condition As String, ByRef SeedwordDSet As DataSet, ByVal SortBackness As Boolean)
        ' The steps work on a copy, and the seed table gets the result in one copy at the end.
        Dim DT As DataTable = SeedwordDSet.Tables(0).Copy()
        If SortBackness Then SortbyBacknessColumn(DT, My.Application.ColBackness)
        If SortBy <> Nothing Then SortByColumn(DT, SortBy)
        ' The level's NumTargets sets how many words each category keeps.
        SelectSpecificNumberofTargets(DT, StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)("NumTargets"))

        If Order = "Fully Blocked" Then
            If FullyBlockedType = "Category" Then
                SetOrderBasedonCategory(DT, False)
            Else
                EnsureCorrectNumberofPhonemes(DT)
            End If
        ElseIf Order = "Random Blocked" And RandomBlockedType = "Category" Then
            SetOrderBasedonCategory(DT, True)
        ElseIf Order = "Fully Random" Then
            ShuffleDataTable(DT)
        End If
        My.Application.CopyDataTable(DT, SeedwordDSet.Tables(0))

        ' This case runs after the copy back, because RandomizerRandomBlocked works on the DataSet
        ' rather than on DT.
        If Order = "Random Blocked" And RandomBlockedType <> "Category" Then
            RandomizerRandomBlocked(SeedwordDSet, NumberOfConsecutiveBlocks, BlockSize)
        End If
    End Sub

    ''' <summary>
    ''' A probe list is blocked by category, as the word list file holds it; this keeps the
    ''' category blocks and puts them in random order.
    ''' </summary>
    Public Sub RandomizeProbe_RandomBlocked(ByVal DTable As DataTable)
        ' Working on a copy and copying back keeps the same table object, so StimulusDataSet's
        ' table itself is reordered.
        Dim DT As DataTable = DTable.Copy()
        SetOrderBasedonCategory(DT, True)
        My.Application.CopyDataTable(DT, DTable)
    End Sub

    ''' <summary>
    ''' Fills SentenceDataSet with the sentences (sentences.csv) or, for the complexity type
    ''' "sentence_multiple all", the multiple-target sentences (sentences-multiple.csv) whose Type is
    ''' the current level's Type, Sentence or Phrase. Other levels leave it empty. CurrentSentenceRow
    ''' is kept, and Advance wraps it to the list.
    ''' </summary>
    Public Sub LoadSentenceList()
        Dim Type_Multilevel As String = Nothing
        My.Application.GetinfoFromLevelsDataSet(StimuliLevelsDataSet, "Level", CurrentLevel, "Type", Type_Multilevel)
        ' Clearing first means a later call for a new level does not add to the old sentences.
        SentenceDataSet.Tables(0).Rows.Clear()
        If Type_Multilevel = "Sentence" Or Type_Multilevel = "Phrase" Then
            Dim Sentences As DataSet = My.Application.SentencesDataSet
            If StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)("Complexity_Type") = "sentence_multiple all" Then
                Sentences = My.Application.SentencesMultipleDataSet
            End If
            For Each SentenceRow As DataRow In Sentences.Tables(0).Rows
                If SentenceRow("Type") = Type_Multilevel Then
                    SentenceDataSet.Tables(0).Rows.Add(SentenceRow(My.Application.ColSentence))
                End If
            Next
        End If
        ' AcceptChanges marks the added rows as unchanged.
        SentenceDataSet.AcceptChanges()
    End Sub

    Sub SetupStimuli()
        ' A probe session uses the word list file as its stimulus list, with no level-based
        ' selection.
        If ProbeTF = True Then
            Call CSV.ReadCSVintoDataset(My.Application.AppDataPath & SessionType & "\" & My.Application.WordlistFile, StimulusDataSet, 0)
            ' This comes after the file is read and before the branch, because it sets
            ' Session_Order.
            Call RetrieveSessionTypeInfo()
            If Session_Order = "Random_Blocked" Then
                Call RandomizeProbe_RandomBlocked(StimulusDataSet.Tables(0))
            ElseIf Session_Order = "Fully_Blocked" Then

            ElseIf My.Settings.RandomProbe = True Then
                Call ShuffleDataTable(StimulusDataSet.Tables(0))
            End If
        Else

            ' This must come before PopulateDataSets, because FilterDataSet uses the SortBy and
            ' blocked types it reads.
            Call RetrieveSessionTypeInfo()

            Call PopulateDataSets()

            Call GetLevel()
            Call Prompts()

            ' StimulusDataSet is built from the seed sets that PopulateDataSets filled, and the
            ' sentences load last.
            Call PopulateStimulusDataSetbasedonComplexityLevel()

            Call LoadSentenceList()
        End If

        ' The grid shows a copy with an extra column numbered from 1, which matches
        ' StimulusWordRowNumber; StimulusDataSet itself gets no new column.
        Dim dt As DataTable = StimulusDataSet.Tables(0).Copy()

        Dim column = New DataColumn

        dt.Columns.Add(column)

        For i = 0 To dt.Rows.Count - 1
            dt.Rows(i)(column) = i + 1
        Next

        DGTest.ItemsSource = dt.DefaultView
        NumberofRows = StimulusDataSet.Tables(0).Rows.Count
    End Sub


End Class
