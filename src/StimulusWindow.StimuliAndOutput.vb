' Runs the trial flow of the stimulus window: it loads one level's settings, picks the word set
' for that level and writes the session's results to CSV files. GetLevel and
' PopulateStimulusDataSetbasedonComplexityLevel both read row CurrentLevel - 1 of
' StimuliLevelsDataSet, so CurrentLevel is 1-based and the levels table must be loaded before
' either is called. Input is called once per step: it records the previous trial into
' Application.OutputDataSet, shows any queued prompts before the first trial, and then either
' continues or ends the trials. OutputData writes the session file, appends to the running totals
' file and can write custom-column files, all named with ProfileName and CurrentDateTimeFile.
Imports System.Data
Imports System.IO.Directory
Imports System.IO.Path

Partial Public Class StimulusWindow
    Inherits System.Windows.Window

    Dim TypeofMSG As String
    Dim CurrentDateTimeFile As String
    Dim Response As String
    Dim CurrentLevel As Integer
    ''' <summary>
    ''' Input treats 0 as the prompt stage before the first trial, and values from 1 up to but not
    ''' including TotalTrials_Session as trials in progress.
    ''' </summary>
    Dim Iteration As Integer = -1
    Dim ProbeTF As Boolean
    Dim Length As String
    Dim Complexity As String
    Dim TotalTrials_Session As Integer
    Dim KRFeedbackClinicianCue As String
    Dim KPFeedbackClinicianCue As String
    Dim PureToneTrial As Integer
    Dim CustomResults As String
    Dim CustomResultsFileName As String
    Dim CustomResultsFileforCertainTrials As String
    Dim ReadCustomResultsFromWordlist As String
    Dim ShowTimer As Boolean
    Dim FeedbackFrequency As Integer
    Dim EndLevelOverride As Integer
    Dim KRFeedbackList_Random As New List(Of Integer)
    Dim KPFeedbackList_Random As New List(Of Integer)
    Dim SelfEvalPromptList As New List(Of Integer)
    Dim Self_Eval As Boolean
    Dim Self_EvalType As String
    Dim SelfEvalMSGPrompt As Boolean
    Dim Target As String
    'Stimulus Levels
    Dim ProfileName As String
    Dim ComplexityLevelNo As Integer
    Dim ComplexityLevelDescriptive As String
    Dim FrequencyLevelNo As Integer
    Dim FrequencyDescriptive As String
    Dim ModeLevelNo As Integer
    Dim ModeDescriptive As String
    Dim SessionType As String
    ''' <summary>
    ''' Accepted target values: ChooseWords and ChoosebyRTypeOnly keep a word row only when its
    ''' Target equals one of these twelve.
    ''' </summary>
    Dim RType1, RType2, RType3, RType4, RType5, RType6, RType7, RType8, RType9, RType10, RType11, RType12 As String
    ''' <summary>
    ''' While this is True, Input does not write data for the previous trial; Input sets it back to
    ''' True when the prompt stage ends and the session starts.
    ''' </summary>
    Dim FirstTrial As Boolean = True
    Dim CompletedResponseFeedback As Boolean
    Dim ExaminerMode As Boolean
    ''' <summary>
    ''' Holds the totals file after OutputTotal reads it back, so that new rows can be appended
    ''' before it is written out again.
    ''' </summary>
    Dim TempDataSet As New DataSet
    ''' <summary>
    ''' One preloaded word set per complexity type; PopulateStimulusDataSetbasedonComplexityLevel
    ''' points StimulusDataSet at one of them by reference, so edits made through StimulusDataSet
    ''' also change that seed set.
    ''' </summary>
    Dim SeedWordDataSetNonWord As New DataSet
    Dim SeedWordDataSetSyllableOnly As New DataSet
    Dim SeedWordDataSet1SylSimp As New DataSet
    Dim SeedWordDataSet1SylComp As New DataSet
    Dim SeedWordDataSet2SylSimp As New DataSet
    Dim SeedWordDataSet2SylComp As New DataSet
    Dim SeedWordDataSetAll1 As New DataSet
    Dim SeedWordDataSetAll2 As New DataSet
    Dim SeedWordDataSetAll3 As New DataSet
    Dim StimulusDataSet As New DataSet
    Dim StimuliLevelsDataSet As New DataSet
    Dim StimuliLevelDescriptivesDataSet As New DataSet
    Dim PromptList As New List(Of String)
    Dim CSV As New CSV
    ''' <summary>
    ''' The running program, so that Application.X reads its members.
    ''' </summary>
    Dim Application As Challenge.Application = My.Application

    ''' <summary>
    ''' When Input starts a trial step while this timer is still running, it ends the break first.
    ''' </summary>
    Friend WithEvents BreakTimer As New System.Windows.Threading.DispatcherTimer


#Region "Choose Stimuli to output"
    ''' <summary>
    ''' Reads row CurrentLevel - 1, so level 3 uses row index 2. The frequency, mode and complexity
    ''' numbers come from columns 1 to 3 by position, so the column order of the levels table
    ''' matters. Each later column is assigned only when its check passes; otherwise the field keeps
    ''' the value from the previous level.
    ''' </summary>
    Public Sub GetLevel()
        FrequencyLevelNo = StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)(1)
        ModeLevelNo = StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)(2)
        ComplexityLevelNo = StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)(3)
        If StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)("FREQ_Biofeedback") <> Nothing Then
            FeedbackFrequency = StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)("FREQ_Biofeedback")
        End If

        ' The match is case-sensitive: only "FALSE" and "False" turn self-evaluation off. Any
        ' other text turns it on and becomes the type, so a cell holding "Verbal" gives Self_Eval
        ' True and Self_EvalType "Verbal".
        If StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)("Self_Eval") <> Nothing Then
            If StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)("Self_Eval") = "FALSE" Or StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)("Self_Eval") = "False" Then
                Self_Eval = False
            Else
                Self_Eval = True
                Self_EvalType = StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)("Self_Eval")
            End If
        End If

        If StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)("KRFeedbackClinicianCue") <> Nothing Then
            KRFeedbackClinicianCue = StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)("KRFeedbackClinicianCue")
        End If
        If StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)("KPFeedbackClinicianCue") <> Nothing Then
            KPFeedbackClinicianCue = StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)("KPFeedbackClinicianCue")
        End If

        If StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)("EndLevel") <> Nothing Then
            EndLevelOverride = StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)("EndLevel")
        End If

        Application.GetLevelDescriptives(CurrentLevel, FrequencyDescriptive, ModeDescriptive, ComplexityLevelDescriptive, StimuliLevelDescriptivesDataSet, StimuliLevelsDataSet)

    End Sub

    ''' <summary>
    ''' First refreshes the level numbers through Application. It then looks for a levels row whose
    ''' Complexity equals ComplexityLevelNo and maps that row's Complexity_Type text to a preloaded
    ''' seed set, using exact spellings. Both "all" and "phrase all" map to SeedWordDataSetAll1. If
    ''' no row matches, StimulusDataSet keeps whatever it pointed to before.
    ''' </summary>
    Public Sub PopulateStimulusDataSetbasedonComplexityLevel()
        ' List of complexities available for each Complexity level:
        '1. Nonword
        '2. Syllable
        '3. 1 syll Simple OR 1 syll Simp
        '4. 1 syll Competing OR 1 syll Comp
        '5. 2 syll simple OR 2 syll simp
        '6. 2 syll competing or 2 syll comp
        '7. Phrase All
        '8. Sentence All OR Sentence Generated
        '9. Sentence multiple All
        Application.GetFreqModeCompLevelNumbers(CurrentLevel, FrequencyLevelNo, ModeLevelNo, ComplexityLevelNo, StimuliLevelsDataSet)

        For Each CurrentRowLV As DataRow In StimuliLevelsDataSet.Tables(0).Rows
            Dim ComplexityType As String = CurrentRowLV("Complexity_Type")
            ' A row whose number matches but whose type text is not listed does not exit the loop,
            ' so later rows with the same number can still match.
            If CurrentRowLV("Complexity") = ComplexityLevelNo Then
                If ComplexityType = "nonword" Then
                    StimulusDataSet = SeedWordDataSetNonWord
                    Exit For
                ElseIf ComplexityType = "syllable" Then
                    StimulusDataSet = SeedWordDataSetSyllableOnly
                    Exit For
                ElseIf ComplexityType = "1_syll simple" Or ComplexityType = "1_Syll simple" Then
                    StimulusDataSet = SeedWordDataSet1SylSimp
                    Exit For
                ElseIf ComplexityType = "1_syll competing" Or ComplexityType = "1_Syll competing" Then
                    StimulusDataSet = SeedWordDataSet1SylComp
                    Exit For
                ElseIf ComplexityType = "2_syll simple" Or ComplexityType = "2_Syll simple" Then
                    StimulusDataSet = SeedWordDataSet2SylSimp
                    Exit For
                ElseIf ComplexityType = "2_syll competing" Or ComplexityType = "2_Syll competing" Then
                    StimulusDataSet = SeedWordDataSet2SylComp
                    Exit For
                ElseIf ComplexityType = "phrase all" Then
                    StimulusDataSet = SeedWordDataSetAll1
                    Exit For
                ElseIf ComplexityType = "sentence all" Or ComplexityType = "sentence generated" Then
                    StimulusDataSet = SeedWordDataSetAll2
                    Exit For
                ElseIf ComplexityType = "sentence_multiple all" Then
                    StimulusDataSet = SeedWordDataSetAll3
                    Exit For
                ElseIf ComplexityType = "all" Then
                    StimulusDataSet = SeedWordDataSetAll1
                    Exit For
                End If
            End If

        Next
        ' Shows the chosen set in the examiner grid, which ExaminerModeOnOff shows or hides.
        DGTest.ItemsSource = StimulusDataSet.Tables(0).DefaultView

    End Sub

    ''' <summary>
    ''' Clears DSet1 and then copies every word row whose Length equals Syllables, whose Complexity
    ''' equals Complexity and whose Target is one of the RType values. Values are copied by column
    ''' position, so DSet1's table needs at least as many columns as WordsDset, in the same order.
    ''' For example, if there are 50 source rows and 6 match, DSet1 ends with exactly those 6 rows,
    ''' in source order.
    ''' </summary>
    Public Sub ChooseWords(ByVal Syllables As String, ByVal Complexity As String, ByRef DSet1 As DataSet, ByRef WordsDset As DataSet)
        DSet1.Tables(0).Rows.Clear()
        Dim RowIndex As Integer = 0
        For i = 0 To WordsDset.Tables(0).Rows.Count - 1
            Dim SylsTemp As String = WordsDset.Tables(0).Rows(i)("Length")
            Dim CompTemp As String = WordsDset.Tables(0).Rows(i)("Complexity")
            Dim TargetTemp As String = WordsDset.Tables(0).Rows(i)("Target")
            If SylsTemp = Syllables And Complexity = CompTemp Then
                If TargetTemp = RType1 Or TargetTemp = RType2 Or TargetTemp = RType3 Or TargetTemp = RType4 Or TargetTemp = RType5 Or TargetTemp = RType6 Or TargetTemp = RType7 Or TargetTemp = RType8 Or TargetTemp = RType9 Or TargetTemp = RType10 Or TargetTemp = RType11 Or TargetTemp = RType12 Then
                    Application.AddRows(DSet1, 0)  'Add new row into target set
                    For ColIndex = 0 To WordsDset.Tables(0).Columns.Count - 1
                        DSet1.Tables(0).Rows(RowIndex)(ColIndex) = WordsDset.Tables(0).Rows(i)(ColIndex)
                    Next

                    ' DSet1 was cleared first, so RowIndex is always the index of the row just added.
                    RowIndex += 1
                End If
            End If
        Next
        ' Marks the copied rows as unchanged, so they do not show up later as added rows.
        DSet1.Tables(0).AcceptChanges()
    End Sub
    ''' <summary>
    ''' Works like ChooseWords, but filters on target only and ignores length and complexity. The
    ''' one exception is that ExcludeSyllable True also drops rows whose Complexity is "syllable" or
    ''' "nonword".
    ''' </summary>
    Public Sub ChoosebyRTypeOnly(ByRef DSet1 As DataSet, ByRef WordsDset As DataSet, ByVal ExcludeSyllable As Boolean)
        DSet1.Tables(0).Rows.Clear()
        Dim RowIndex As Integer = 0
        For i = 0 To WordsDset.Tables(0).Rows.Count - 1
            Dim TargetTemp As String = WordsDset.Tables(0).Rows(i)("Target")
            Dim CompTemp As String = WordsDset.Tables(0).Rows(i)("Complexity")
            ' The code checks ExcludeSyllable for True and for False separately, so each branch
            ' repeats the same position-based copy.
            If ExcludeSyllable = True Then
                If CompTemp <> "syllable" And CompTemp <> "nonword" Then
                    If TargetTemp = RType1 Or TargetTemp = RType2 Or TargetTemp = RType3 Or TargetTemp = RType4 Or TargetTemp = RType5 Or TargetTemp = RType6 Or TargetTemp = RType7 Or TargetTemp = RType8 Or TargetTemp = RType9 Or TargetTemp = RType10 Or TargetTemp = RType11 Or TargetTemp = RType12 Then
                        Application.AddRows(DSet1, 0)  'Add new row into target set
                        For ColIndex = 0 To WordsDset.Tables(0).Columns.Count - 1
                            DSet1.Tables(0).Rows(RowIndex)(ColIndex) = WordsDset.Tables(0).Rows(i)(ColIndex)
                        Next

                        RowIndex += 1
                    End If
                End If

            ElseIf ExcludeSyllable = False Then

                If TargetTemp = RType1 Or TargetTemp = RType2 Or TargetTemp = RType3 Or TargetTemp = RType4 Or TargetTemp = RType5 Or TargetTemp = RType6 Or TargetTemp = RType7 Or TargetTemp = RType8 Or TargetTemp = RType9 Or TargetTemp = RType10 Or TargetTemp = RType11 Or TargetTemp = RType12 Then
                    Application.AddRows(DSet1, 0)  'Add new row into target set
                    For ColIndex = 0 To WordsDset.Tables(0).Columns.Count - 1
                        DSet1.Tables(0).Rows(RowIndex)(ColIndex) = WordsDset.Tables(0).Rows(i)(ColIndex)
                    Next

                    RowIndex += 1
                End If
            End If

        Next
        DSet1.Tables(0).AcceptChanges()
    End Sub

    Public Sub SetFontSize()
        TextBlock_Word.FontSize = My.Settings.FontSize
    End Sub


#End Region

#Region "Output Data"

    ''' <summary>
    ''' Writes files in a fixed order: the session file, then the totals file, then the custom
    ''' files. Custom files are written only when a custom column list is set.
    ''' </summary>
    Public Sub OutputData()
        OutputCurrentSession()
        OutputTotal()
        Dim FileName As String

        If CustomResultsFileName <> Nothing Then
            FileName = "Custom Results " & CustomResultsFileName
        Else
            FileName = "Custom Results"
        End If

        If CustomResults <> Nothing Then
            OutputCustomResultsFile("All", CustomResults, FileName)
        End If

        If CustomResultsFileforCertainTrials <> Nothing Then
            ' The same value serves as the name of the column used to filter rows and as the end
            ' of the file name.
            OutputCustomResultsFile(CustomResultsFileforCertainTrials, CustomResults, "Custom Results " & CustomResultsFileforCertainTrials)
        End If
    End Sub

    ''' <summary>
    ''' Splits CustomResultsOutput on ";" into column names, builds an empty table with those
    ''' columns, and imports rows from Application.OutputDataSet into it. For "A;B": the ";" at
    ''' index 1 adds "A" and sets StartIndex to 2. At the last character, EndIndex + 1 = 3 = length,
    ''' so Substring(2, 1) adds "B". A trailing ";" adds no empty name.
    ''' </summary>
    Public Sub OutputCustomResultsFile(ByVal Trials As String, ByVal CustomResultsOutput As String, ByVal OutputfileCustom As String)
        Dim TrialsList As New List(Of String)
        Dim StartIndex As Integer = 0
        Dim EndIndex As Integer = 0
        Dim IndexVarTemp As String
        ' With no column list nothing is split, and no file is written below.
        For Each EachChar In If(CustomResultsOutput, "")
            If EachChar = ";" Then
                IndexVarTemp = CustomResultsOutput.Substring(StartIndex, EndIndex - StartIndex)
                TrialsList.Add(IndexVarTemp)
                StartIndex = EndIndex + 1
            ElseIf EndIndex + 1 = Len(CustomResultsOutput) Then
                IndexVarTemp = CustomResultsOutput.Substring(StartIndex, EndIndex - (StartIndex - 1))
                TrialsList.Add(IndexVarTemp)
            End If
            EndIndex += 1
        Next
        If CustomResultsOutput <> Nothing Then
            Dim CustomDataSet As New DataSet
            Application.CreateDataTable(CustomDataSet)
            Dim ColIndex As Integer = 0
            For Each Item In TrialsList
                ' Columns are created in list order. ImportRow below carries over values for
                ' columns whose names match, so output columns not in the list are left out.
                Application.AddColumns(CustomDataSet, 0, ColIndex, Item)
                ColIndex += 1
            Next
            CustomDataSet.Tables(0).AcceptChanges()
            For Each DR As DataRow In Application.OutputDataSet.Tables(0).Rows
                ' Rows are filtered only when ReadCustomResultsFromWordlist is exactly "False" or
                ' "FALSE"; any other value imports every row. "All" keeps every row. Otherwise
                ' Trials names a column, and a row is kept when that column's text equals the
                ' column name itself, for example a "Probe" column holding "Probe".
                If ReadCustomResultsFromWordlist = "False" Or ReadCustomResultsFromWordlist = "FALSE" Then
                    Dim ShowTrial As Boolean = False
                    If Trials = "All" Then
                        ShowTrial = True
                    Else
                        If Not IsDBNull(DR(Trials)) Then
                            If DR(Trials).ToString = Trials Then
                                ShowTrial = True
                            End If
                        End If
                    End If
                    If ShowTrial = True Then
                        CustomDataSet.Tables(0).ImportRow(DR)
                    End If
                Else
                    CustomDataSet.Tables(0).ImportRow(DR)
                End If

            Next
            ' The file goes into the profile's folder, named with the custom name, " - " and the
            ' session timestamp.
            OutputfileCustom = Application.ProfilesFolder & ProfileName & "\" & OutputfileCustom & " - " & CurrentDateTimeFile
            CSV.DataTable2CSV(CustomDataSet.Tables(0), OutputfileCustom)

        End If
    End Sub

    ''' <summary>
    ''' The name is SessionType followed by a space and then " - " and the timestamp, so a session
    ''' type "Practice" gives "Practice  - " plus the timestamp, with two spaces.
    ''' </summary>
    Public Sub OutputCurrentSession()
        Dim Output As String = Application.ProfilesFolder & ProfileName & "\" & SessionType & " "

        Output = Output & " - " & CurrentDateTimeFile
        CSV.DataTable2CSV(Application.OutputDataSet.Tables.Item(0), Output)

    End Sub

    Public Sub OutputTotal()
        ' No separator is added between ProfileName and Application.CurrentResults, so the file
        ' path depends on what CurrentResults begins with.
        Dim OutputTotal As String = Application.ProfilesFolder & ProfileName & Application.CurrentResults

        ' If a totals file exists, it is read, a misspelled column name is corrected, its
        ' formatting is checked, and this session's rows are appended before the whole table is
        ' written back. Otherwise the session table alone becomes the totals file.
        If My.Computer.FileSystem.FileExists(OutputTotal) Then
            CSV.ReadCSVintoDataset(OutputTotal, TempDataSet, 0)
            ErrorFix(TempDataSet.Tables(0), "Reponse Timestamp", "Response Timestamp")
            Application.CheckFormatingofDataTable(TempDataSet.Tables(0))
            Dim RowCount As Integer = TempDataSet.Tables(0).Rows.Count
            Dim RowCount2 As Integer = Application.OutputDataSet.Tables(0).Rows.Count
            If RowCount2 > 0 Then
                ' J starts at the existing row count, so new rows land after the old ones: 40 old
                ' rows plus 10 new rows fill indexes 40 to 49. Values are copied by column name,
                ' so every output column must exist in the totals table.
                Dim J As Integer = RowCount
                Dim I As Integer = 0
                For KK = 1 To RowCount2

                    Application.AddRows(TempDataSet, 0)
                    For Each col As DataColumn In Application.OutputDataSet.Tables(0).Columns
                        TempDataSet.Tables(0).Rows(J)(col.ColumnName) = Application.OutputDataSet.Tables(0).Rows(I)(col.ColumnName)
                    Next
                    I += 1
                    J += 1
                Next
            End If
            CSV.DataTable2CSV(TempDataSet.Tables.Item(0), OutputTotal)

        Else
            CSV.DataTable2CSV(Application.OutputDataSet.Tables.Item(0), OutputTotal)
        End If

    End Sub

    ''' <summary>
    ''' Renames only the first column whose name matches exactly. If no column matches, nothing
    ''' changes.
    ''' </summary>
    Sub ErrorFix(ByRef DT As DataTable, ByVal ErrorText As String, ByVal CorrectedText As String)
        For Each Col As DataColumn In DT.Columns
            If Col.ColumnName = ErrorText Then
                Col.ColumnName = CorrectedText
                Exit For
            End If
        Next
    End Sub

#End Region

#Region "Misc Functions"

    ''' <summary>
    ''' Examiner mode shows the trial number, both grids and the mouse cursor. Otherwise these are
    ''' hidden, and the cursor is hidden only when the full-screen setting is on.
    ''' </summary>
    Public Sub ExaminerModeOnOff()
        If ExaminerMode = True Then
            Label_Number.Visibility = Windows.Visibility.Visible
            DG1.Visibility = Windows.Visibility.Visible
            DGTest.Visibility = Windows.Visibility.Visible

            System.Windows.Forms.Cursor.Show()
        ElseIf ExaminerMode = False Then
            Label_Number.Visibility = Windows.Visibility.Hidden

            DG1.Visibility = Windows.Visibility.Hidden
            DGTest.Visibility = Windows.Visibility.Hidden

            If My.Settings.FullScreen = True Then
                System.Windows.Forms.Cursor.Hide()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The per-step driver. It records the previous trial, then acts on Iteration: at 0 it shows
    ''' one queued prompt per call or starts the session; while trials remain it continues the
    ''' normal or probe flow; at the end it may still continue for pending self-evaluation or
    ''' feedback before calling EndTrials.
    ''' </summary>
    Public Sub Input()
        TextBlock_Word.Visibility = Visibility.Visible

        Dim SelfEvalPromptNo As Integer
        ' Only the first entry of the list is consulted; when the list is empty the number stays
        ' 0.
        If SelfEvalPromptList.Count > 0 Then
            SelfEvalPromptNo = SelfEvalPromptList(0)
        End If

        ' Saves the results of the trial that has just finished, Iteration - 1, before the display
        ' moves on. This is skipped while FirstTrial is True.
        If Iteration > 0 And FirstTrial = False Then
            WriteData(Iteration - 1, Application.OutputDataSet)
            DG1.ItemsSource = Application.OutputDataSet.Tables(0).DefaultView
        End If
        ' Each call at Iteration 0 shows and removes one prompt. Only the call that finds the list
        ' empty starts the session: it shows the optional prompt images, calls Advance, starts the
        ' session timer, and plays the tone when PureToneTrial is nonzero. The tone blocks until
        ' it has finished playing.
        If Iteration = 0 Then
            'PromptList "Prompt-Ready?"
            If PromptList.Count = 0 Then
                If My.Settings.BiofeedbackPromptIMG = True Then
                    Image2.Visibility = Windows.Visibility.Visible
                End If
                If My.Settings.CuePromptDisplay = True Then
                    LBLCuePrompt.Visibility = Windows.Visibility.Visible
                End If
                FirstTrial = True
                Advance()
                StartSessionTimer()
                If PureToneTrial <> 0 Then
                    My.Computer.Audio.Play(My.Resources.tone2, AudioPlayMode.WaitToComplete)
                End If
                If ShowTimer = True Then
                    Label_Timer.Visibility = Windows.Visibility.Visible
                Else
                    Label_Timer.Visibility = Windows.Visibility.Hidden
                End If
            Else
                TextBlock_Word.Text = PromptList(0)
                TextBlock_Word.UpdateLayout()
                ' Marks the displayed text as a prompt rather than a stimulus word.
                TypeofMSG = "Prompt"
                PromptList.RemoveAt(0)
            End If

        ElseIf Iteration > 0 And Iteration < TotalTrials_Session Then
            ' A break that is still running is ended before the next trial is shown.
            If BreakTimer.IsEnabled = True Then EndBreaktimer()
            If ProbeTF = False Then
                ContinueInput()
            ElseIf ProbeTF = True Then
                Probe_ContinueInput()
            End If
        Else
            ' At or past the last trial, the session is not ended yet in three cases: a
            ' self-evaluation prompt is due at this iteration and its message is not shown, a
            ' self-evaluation message is showing but response feedback is not finished, or either
            ' randomized feedback list still has entries. For example, with 20 trials, Iteration
            ' 20 and one KR entry left, ContinueInput runs instead of EndTrials.
            If Self_Eval = True And ProbeTF = False And SelfEvalPromptNo = Iteration And SelfEvalMSGPrompt = False Then
                ContinueInput()
            ElseIf Self_Eval = True And ProbeTF = False And SelfEvalMSGPrompt = True And CompletedResponseFeedback = False Then
                ContinueInput()
            ElseIf KRFeedbackList_Random.Count > 0 Or KPFeedbackList_Random.Count > 0 Then
                ContinueInput()
            Else
                EndTrials()
            End If
        End If

    End Sub

#End Region

End Class
