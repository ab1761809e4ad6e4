' Drives a session of stimulus trials. Advance moves to the next trial, copies its stimulus row
' into the shared output dataset, blanks the screen and starts the inter-stimulus timer, and at
' each block start draws the random trial lists for biofeedback prompts, pure tones, KP and KR
' feedback and self-evaluation. WriteData later fills the rest of that trial's output row from the
' many window fields set during the trial. EndTrials closes the session by working out
' next-session settings, saving output and showing an exit message. Iteration (the 1-based trial
' count) and StimulusWordRowNumber (the 1-based stimulus row) are the shared cursors, and the
' output row for a trial is Iteration - 1.
Imports System.Windows
Imports System.Windows.Media

Partial Public Class StimulusWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Started by ChangeLabel on every trial transition to time the blank gap between trials.
    ''' </summary>
    Friend WithEvents ISITimer As New System.Windows.Threading.DispatcherTimer

    ''' <summary>
    ''' Started by RepresentTrial; Flash_Timer stops it once FlashStopWatch reaches the ISI setting.
    ''' </summary>
    Friend WithEvents FlashTimer As New System.Windows.Threading.DispatcherTimer

    ''' <summary>
    ''' Measures the blank period of a re-presentation; reset and restarted on each RepresentTrial
    ''' call.
    ''' </summary>
    Friend WithEvents FlashStopWatch As New System.Diagnostics.Stopwatch

    'Define Variables
    Dim ResponseStopWatch As New Stopwatch
    Dim CurrentDate As String
    Dim CurrentTime As String
    ''' <summary>
    ''' 0-based row cursor into SentenceDataSet, advanced and wrapped by Advance.
    ''' </summary>
    Dim CurrentSentenceRow As Integer
    Dim Accuracy As Decimal
    Dim Accuracy_RecalculatePoint As Decimal
    Dim ResponseTime As Integer
    Dim Word As String
    Dim Backness As String
    Dim Category As String
    Dim Subcategory As String
    Dim BiofeedbackPromptFreqPercentage As Decimal
    Dim Self_Eval_Response As String
    Dim TonePresented As String
    ''' <summary>
    ''' Set to Iteration at each block start, so it holds the first trial number of the current
    ''' block.
    ''' </summary>
    Dim StartofBlock As Integer
    Dim SubjectHeight As String
    Dim Subject As String
    Dim SimulatedRunTF As Boolean
    Dim Representations As Integer
    Dim CompoundResponse As String
    Dim DataWritten As Boolean
    ''' <summary>
    ''' Held as text but added to Integer trial numbers, where VB converts it to a number.
    ''' </summary>
    Dim BlockSize As String
    ''' <summary>
    ''' Trial interval at which WriteData stores the accuracy of the last RecalculatePoint trials.
    ''' </summary>
    Dim RecalculatePoint As Integer
    Dim PauseafterBlockPrompt As String 'Parsed from Inputdataset
    Dim BiofeedbackPromptType As String
    Dim ModelExpected As String
    Dim KR_Expected As String
    Dim KP_Expected As String
    Dim ExitMSG As String
    ''' <summary>
    ''' When nonzero, WriteData records CompoundResponse instead of Response.
    ''' </summary>
    Dim RepresentTrials As Integer
    Dim TimeElapsed As Decimal
    Dim BiofeedbackPromptMSG As String
    ''' <summary>
    ''' Biofeedback prompt trial numbers; RandomizePuretone never puts a tone on one of these.
    ''' </summary>
    Dim BioFeedbackPromptList As New List(Of Integer)
    ''' <summary>
    ''' Pure-tone trial numbers for the current block; Advance redraws them only when the list is
    ''' empty.
    ''' </summary>
    Dim PureToneList_Random As New List(Of Integer)
    ''' <summary>
    ''' Filled by MotivatorPromptList, one entry per ';'-separated segment of PauseafterBlockPrompt.
    ''' </summary>
    Dim MotivatorFeedbackPromptList As New List(Of String)
    Dim Self_EvalMSG_YN As String
    Dim ClinicianPrompt As String 'Subcategory
    Dim CurrentSentence As String
    Dim Consonantal As String
    Dim ImageLoc As String
    Dim OrderofElicitation As String
    Dim SessionNumber As Integer
    Dim TreatmentORProbeNumber As Integer
    Dim OverallSessionNumber As Integer
    Dim AnyKey As Boolean
    Dim EndTrialsTF As Boolean
    Dim StimulusWordRowNumber As Integer 'Variable for stimulus in Word Dataset
    Dim SentenceDataSet As New DataSet 'Variable for Sentence Subdataset(Sentence Dataset that was fetched at the beginning)

    ''' <summary>
    ''' Rebuilds SelfEvalPromptList from the Self_Eval column of the current level's row;
    ''' CurrentLevel is 1-based, hence row CurrentLevel - 1.
    ''' </summary>
    Public Sub RandomizeSelfEvalPrompt()
        'Self Evaluation
        If Self_Eval = True Then
            SelfEvalPromptList.Clear()
            If StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)("Self_Eval") = "LINK_KRFEEDBACK" Then
                'Link Self_eval to KR feedback
                LinkSelfEvaltoKRFeedback()
            ElseIf StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)("Self_Eval") = "RANDOM_KP" Then
                'If script requires self eval only on trials without kP feedback
                RandomizeSelf_Eval_KPFeedback()
            ElseIf StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)("Self_Eval") = "RANDOM_SINGLE" Then
                'Purpose: to accomodate eventual KR/self-eval when each is only appearing once on it's own pair of trials per block of # iterations specified in blocksize.
                'self_eval will appear inside the script with only 1 on 1 trial
                RandomizeSelf_EvalSingleTrial()
            ElseIf StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)("Self_Eval") = "False" Then
                'do nothing
            Else
                ' Any other value keeps roughly half of the session's trials, chosen at random,
                ' for self-evaluation.
                SelfEvalPromptList.Clear()
                Dim rdm As New Random
                'AddRows
                For i = 1 To TotalTrials_Session
                    SelfEvalPromptList.Add(i)
                Next
                ' CInt rounds halves to even, so 10 trials remove 5 and keep 5, while 7 trials
                ' give 3.5, which rounds to 4 and keeps 3.
                For i = 1 To CInt(TotalTrials_Session / 2)
                    ' The lower bound of 1 means index 0 is never drawn, so trial 1 always stays
                    ' in the list.
                    Dim index As Integer = rdm.Next(1, SelfEvalPromptList.Count)
                    SelfEvalPromptList.RemoveAt(index)
                Next
            End If 'KF Feedback / KPFeedback 'none
        End If 'Self_Eval =true
    End Sub
    ''' <summary>
    ''' Appends every KR feedback trial without clearing first; RandomizeSelfEvalPrompt clears
    ''' before calling this, but the call in Advance does not.
    ''' </summary>
    Public Sub LinkSelfEvaltoKRFeedback()
        For Each item As Integer In KRFeedbackList_Random
            'Link Self_eval to KR feedback
            SelfEvalPromptList.Add(item)
        Next
    End Sub
    ''' <summary>
    ''' Leaves SelfEvalPromptList empty when the block has no KP trials.
    ''' </summary>
    Public Sub RandomizeSelf_Eval_KPFeedback()
        'This Module was created to update self eval for experimenter where random trials must have KP feedback appear
        'but self eval allowed only on trials without KP feedback
        SelfEvalPromptList.Clear()
        Dim rdm As New Random
        'AddRows
        If KPFeedbackList_Random.Count > 0 Then
            ' Any KP trial in the list may be picked. With one entry, index 0 is always chosen.
            Dim index As Integer = rdm.Next(0, KPFeedbackList_Random.Count)
            SelfEvalPromptList.Add(KPFeedbackList_Random.Item(index))
        End If
    End Sub
    ''' <summary>
    ''' Keeps exactly one self-eval trial, picked uniformly from the KR trials; Item(index) needs at
    ''' least one entry in KRFeedbackList_Random.
    ''' </summary>
    Public Sub RandomizeSelf_EvalSingleTrial()
        'This module created for cases where the potential appearance of KR/self-eval is limited to 1 of the two trials appearing on each block.
        SelfEvalPromptList.Clear()
        Dim rdm As New Random
        'AddRows
        Dim index As Integer = rdm.Next(0, KRFeedbackList_Random.Count)
        SelfEvalPromptList.Add(KRFeedbackList_Random.Item(index))
    End Sub
    ''' <summary>
    ''' Draws one pure-tone trial in the block that starts at the current trial, but only in
    ''' PureToneTrial = 99 mode; other nonzero values leave the list untouched.
    ''' </summary>
    Public Sub RandomizePuretone()
        If PureToneTrial <> 0 Then
            If PureToneTrial = 99 Then
                PureToneList_Random.Clear()
                Dim i As Integer
                ' Before the first Advance, Iteration is 0, so the draw starts at trial 1 instead.
                If Iteration < 1 Then
                    i = 1
                Else
                    i = Iteration
                End If
                Dim rdm As New Random
                'AddRows

                If BioFeedbackPromptList.Count > 0 Then
                    Dim ToneTrialFound As Boolean = False
                    Dim DuplicatesFound As Boolean = False
                    ' Redraws until the chosen trial differs from every biofeedback prompt trial,
                    ' so a tone never shares a trial with a biofeedback prompt.
                    While ToneTrialFound = False
                        DuplicatesFound = False
                        ' Random.Next excludes its upper bound, so the draw covers the BlockSize
                        ' trials from i. For example, i = 11 and BlockSize = 10 give trials 11 to
                        ' 20.
                        Dim ToneTrial As Integer = rdm.Next(i, i + BlockSize)
                        For Each item As Integer In BioFeedbackPromptList
                            If item = ToneTrial Then
                                DuplicatesFound = True
                                Exit For
                            End If
                        Next
                        If DuplicatesFound = False Then
                            PureToneList_Random.Add(ToneTrial)
                            ToneTrialFound = True
                        End If
                    End While
                Else
                    ' With no biofeedback trials to avoid, the first draw is kept.
                    Dim ToneTrial As Integer = rdm.Next(i, i + BlockSize)
                    PureToneList_Random.Add(ToneTrial)
                End If
            End If 'PureToneTrial = 99
        End If 'Puretonetrial<>0
    End Sub
    ''' <summary>
    ''' Scans PauseafterBlockPrompt character by character: each ';' closes a segment and the last
    ''' character closes the final one. For "Pause;Stop", the ';' at index 5 gives Substring(0, 5) =
    ''' "Pause", then index 9 gives Substring(6, 4) = "Stop". "A;;B" also yields an empty entry, a
    ''' trailing ';' adds nothing after it, and the list is not cleared, so repeat calls append.
    ''' </summary>
    Public Sub MotivatorPromptList()
        'Occurs after an experimental block
        'Purposely allows the prompt to show "Pause" "No Pause" "Stop" "Incorrect if need be
        If PauseafterBlockPrompt <> Nothing Then
            Dim StartIndex As Integer = 0
            Dim Counter As Integer = 0

            For Each c As Char In PauseafterBlockPrompt
                If c = ";" Then
                    Dim Prompt As String = PauseafterBlockPrompt.Substring(StartIndex, Counter - (StartIndex))
                    MotivatorFeedbackPromptList.Add(Prompt)
                    StartIndex = Counter + 1
                ElseIf Counter + 1 = Len(PauseafterBlockPrompt) Then
                    ' The extra 1 in the length takes in the current, final character.
                    Dim Prompt As String = PauseafterBlockPrompt.Substring(StartIndex, Counter - (StartIndex - 1))
                    MotivatorFeedbackPromptList.Add(Prompt)
                End If
                Counter = Counter + 1
            Next
        End If

    End Sub
    ''' <summary>
    ''' Order matters throughout: the cursors move first, then the row is written and the transition
    ''' starts, then the per-block lists are drawn.
    ''' </summary>
    Public Sub Advance()
        ResetFeedbackSettings()
        'Iteration tracks number of trials in session
        Iteration += 1

        ' 1-based; the wrap below must run before WriteInitialDatatoOutputDataSet reads row
        ' StimulusWordRowNumber - 1.
        StimulusWordRowNumber += 1 'Row number for stimulus subdataset
        ' The same IsMultiple(Iteration - 1, BlockSize) test gates each per-block draw further
        ' down.
        If My.Application.IsMultiple(Iteration - 1, BlockSize) Then
            'changed below if starofblock=1 to StartofBlock = iteration, this should account for future PureToneTrial = 99 modules
            'for self.eval at random trial n
            StartofBlock = Iteration
        End If
        'If the probe tf = 0 and the number of rows in the stimulus subset = the total trials then there are no more trials left and dataset is exhausted
        If ProbeTF = False Then
            ' Probe sessions skip this wrap, so their stimulus set is never reloaded here.
            If StimulusWordRowNumber > StimulusDataSet.Tables(0).Rows.Count Then
                StimulusWordRowNumber = 1
                PopulateStimulusDataSetbasedonComplexityLevel()
            End If
        End If
        ' These run before the block lists below are redrawn, so they see the lists as they stood
        ' before this trial.
        WriteInitialDatatoOutputDataSet()
        PlayPuretone()
        ChangeLabel()

        ' Filled by reference by GetinfoFromLevelsDataSet with the current level's Type.
        Dim Type_Multilevel As String
        'Use Stimuli_Levels Dataset to determine what type of stimulus should be presented for the intended level.
        My.Application.GetinfoFromLevelsDataSet(StimuliLevelsDataSet, "Level", CurrentLevel, "Type", Type_multilevel)
        If Type_multilevel = "Sentence" Or Type_multilevel = "Phrase" Then
            'This condition applies to stimuli in the Sentence Dataset
            If CurrentSentenceRow < SentenceDataSet.Tables(0).Rows.Count - 1 Then
                CurrentSentenceRow = CurrentSentenceRow + 1
            Else
                CurrentSentenceRow = 0
            End If
        End If

        'Randomize PromptList
        If BiofeedbackPromptType = "Trial" Or BiofeedbackPromptType = "Trial_Non-Random" Then
            ' Only an empty list is redrawn; a list that still holds trials carries over.
            If My.Application.IsMultiple(Iteration - 1, BlockSize) And BioFeedbackPromptList.Count = 0 Then
                RandomizeBiofeedbackPrompts(0)
            End If
        End If

        'Randomize Puretone Prompt
        If PureToneList_Random.Count = 0 And My.Application.IsMultiple(Iteration - 1, BlockSize) Then
            If PureToneTrial <> 0 Then
                If PureToneTrial = 99 Then
                    RandomizePuretone()
                End If
            End If
        End If

        'Randomize KP Feedback In Each Block
        If My.Application.IsMultiple(Iteration - 1, BlockSize) And KPFeedbackList_Random.Count = 0 Then
            RandomizeKPFeedbacks()
            'KP and self_eval_KP
            If StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)("Self_Eval") = "RANDOM_KP" Then
                RandomizeSelf_Eval_KPFeedback()
            End If
        End If

        'Randomize KR Feedback In Each Block
        If My.Application.IsMultiple(Iteration - 1, BlockSize) And KRFeedbackList_Random.Count = 0 Then
            RandomizeKRFeedbacks()
            ' Appends the KR trials; when Self_Eval is True, RandomizeSelfEvalPrompt below clears
            ' and rebuilds the list anyway.
            If StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)("Self_Eval") = "LINK_KRFEEDBACK" Then
                LinkSelfEvaltoKRFeedback()
            End If
        End If


        'Randomize Self_Eval Prompt
        If My.Application.IsMultiple(Iteration - 1, BlockSize) Then
            ' Runs at every block start, even when the lists above were kept.
            RandomizeSelfEvalPrompt()
        End If
    End Sub
    ''' <summary>
    ''' Shows the current word again after a blank gap: clears the text, restarts FlashStopWatch and
    ''' FlashTimer, and leaves Flash_Timer to restore Word once the gap has passed.
    ''' </summary>
    Public Sub RepresentTrial()
        Representations += 1
        'Eliminate Picture and Word
        TextBlock_Word.Text = ""
        FlashStopWatch.Reset()
        FlashStopWatch.Start()
        FlashTimer.Start()
    End Sub
    Public Sub Flash_Timer()
        ' The ISI setting is compared with the stopwatch's elapsed milliseconds.
        If FlashStopWatch.ElapsedMilliseconds >= My.Settings.ISI() Then
            TextBlock_Word.Text = Word
            FlashStopWatch.Stop()
            FlashTimer.Stop()
        End If

    End Sub
    ''' <summary>
    ''' Works out next-session order and the accuracy decision before OutputData saves, then rebinds
    ''' DG1 to the final table; AnyKey and EndTrialsTF mark the session as ended.
    ''' </summary>
    Public Sub EndTrials()

        Image1.Source = Nothing
        SimulatedRunTF = False
        AnyKey = True
        Dim OrderNextSession As String
        ' Receives the order by reference; it stays Nothing when accuracy crosses a threshold but
        ' OrderofElicitation matches none of the three known orders.
        DetermineOrderForNextSession(OrderNextSession)
        Dim MoveDownUpCont As String
        ' DetermineAccuracy yields a move decision that MoveUpDownContinuePause then acts on.
        DetermineAccuracy(MoveDownUpCont)
        MoveUpDownContinuePause(MoveDownUpCont)
        Label_Trial.Content = ""
        DG1.Visibility = Visibility.Hidden
        DGTest.Visibility = Visibility.Hidden
        TextBlock_Word.Foreground = Brushes.Blue
        OutputData()
        DG1.ItemsSource = My.Application.OutputDataSet.Tables(0).DefaultView
        If ProbeTF = False Then
            ' Nothing and "" both count as having no custom exit message.
            If ExitMSG = Nothing Then
                TextBlock_Word.FontSize = 40
                TextBlock_Word.UpdateLayout()
                ' The Mode line appears only when ModeLevelNo is nonzero.
                If ModeLevelNo <> 0 Then
                    TextBlock_Word.Text = "Good work! You have completed " & Iteration & " trials" & vbCrLf & "The Next session will feature the following:" & vbCrLf & "Order: " & OrderNextSession & vbCrLf & "Feedback Frequency: " & FrequencyDescriptive & vbCrLf & "Mode: " & ModeDescriptive & vbCrLf & "Complexity: " & ComplexityLevelDescriptive & vbCrLf & "(Press any key to exit)"
                ElseIf ModeLevelNo = 0 Then
                    'Do not include mode for exitMSG if mode is 0
                    TextBlock_Word.Text = "Good work! You have completed " & Iteration & " trials" & vbCrLf & "The next session will feature the following:" & vbCrLf & "Order: " & OrderNextSession & vbCrLf & "Feedback Frequency: " & FrequencyDescriptive & vbCrLf & "Complexity: " & ComplexityLevelDescriptive & vbCrLf & "(Press any key to exit)"
                End If
            Else
                TextBlock_Word.Text = ExitMSG 'Know flexible as to what to write on screen
            End If
        Else
            ' Probe sessions show only the trial count.
            TextBlock_Word.Text = "Good work! You have completed " & Iteration & " trials" & vbCrLf & "(Press any key to exit)"
        End If
        EndTrialsTF = True
    End Sub
    ''' <summary>
    ''' Steps the order one place along Fully Blocked, Random Blocked, Fully Random: up at accuracy
    ''' 80 or more, down at 50 or less, otherwise unchanged. For example, 85 with "Random Blocked"
    ''' gives "Fully Random", 40 with "Fully Random" gives "Random Blocked", and 65 keeps the
    ''' current order; both ends stay put.
    ''' </summary>
    Public Sub DetermineOrderForNextSession(ByRef OrderNextSession)
        If Accuracy >= 80 Then
            If OrderofElicitation = "Fully Blocked" Then
                OrderNextSession = "Random Blocked"
            ElseIf OrderofElicitation = "Random Blocked" Then
                OrderNextSession = "Fully Random"
            ElseIf OrderofElicitation = "Fully Random" Then
                OrderNextSession = "Fully Random"
            End If
        ElseIf Accuracy <= 50 Then
            If OrderofElicitation = "Fully Blocked" Then
                OrderNextSession = "Fully Blocked"
            ElseIf OrderofElicitation = "Random Blocked" Then
                OrderNextSession = "Fully Blocked"
            ElseIf OrderofElicitation = "Fully Random" Then
                OrderNextSession = "Random Blocked"
            End If
        Else
            OrderNextSession = OrderofElicitation
        End If
    End Sub
    ''' <summary>
    ''' Rebinds DG1 to the output table, then selects and scrolls to the newest row.
    ''' </summary>
    Public Sub UpdateDG1()
        DG1.ItemsSource = My.Application.OutputDataSet.Tables(0).DefaultView
        DG1.SelectedIndex = DG1.Items.Count - 1
        DG1.ScrollIntoView(DG1.SelectedItem)
        DG1.UpdateLayout()
    End Sub
    Public Sub UpdateDGTest()
        ' StimulusWordRowNumber is 1-based, while the grid index is 0-based.
        DGTest.SelectedIndex = StimulusWordRowNumber - 1
        DGTest.ScrollIntoView(DGTest.SelectedItem)
        DGTest.UpdateLayout()
    End Sub
    ''' <summary>
    ''' Copies the current stimulus row into the new output row column by column, so the output
    ''' table's leading columns must follow the stimulus table's column order.
    ''' </summary>
    Public Sub WriteInitialDatatoOutputDataSet()

        My.Application.AddRows(My.Application.OutputDataSet, 0)
        ' Past TotalTrials_Session the row is still added but gets no stimulus data.
        If Iteration <= TotalTrials_Session Then
            For i = 0 To StimulusDataSet.Tables(0).Columns.Count - 1
                ' Row Iteration - 1 matches this trial only if one output row was added per trial,
                ' in order.
                My.Application.OutputDataSet.Tables(0).Rows(Iteration - 1).Item(i) = StimulusDataSet.Tables(0).Rows(StimulusWordRowNumber - 1).Item(i)
            Next
        End If
        My.Application.OutputDataSet.AcceptChanges()

        UpdateDG1()
        UpdateDGTest()

    End Sub
    ''' <summary>
    ''' Fills row RowNumber of DSet with this trial's stimulus, response, timing, session and
    ''' self-eval values, then commits.
    ''' </summary>
    Public Sub WriteData(RowNumber As Integer, ByRef DSet As DataSet)
        'Writes all the data from all the variables both constant and ones obtained from response to the output Dataset
        RecordTime()
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColWord) = Word
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColCV) = Consonantal
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColLength) = Length
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColComplexity) = Complexity
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColBackness) = Backness
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColCategory) = Category
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColTarget) = Target
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColSubCategory) = Subcategory
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColImage) = ImageLoc
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColClinicianPrompt) = ClinicianPrompt
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColTrial) = Iteration
        If RepresentTrials <> 0 Then
            DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColResponse) = CompoundResponse
        Else
            DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColResponse) = Response
        End If
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColResponseTime) = ResponseTime
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColProbe) = ProbeTF
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColSentence) = CurrentSentence
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColCurrentLevel) = CurrentLevel
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColFrequency) = FrequencyLevelNo
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColMode) = ModeLevelNo
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColComplexityLevel) = ComplexityLevelNo
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColOrder) = OrderofElicitation

        ' Accuracy is always computed from My.Application.OutputDataSet up to row Iteration - 1,
        ' whichever DSet was passed in.
        My.Application.CalculateTotalAccuracy(My.Application.OutputDataSet, Accuracy, Iteration - 1)
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColAccuracy) = Accuracy

        ' The recent-window accuracy is written only on trials where IsMultiple(Iteration,
        ' RecalculatePoint) holds; on other rows that column is not set.
        If My.Application.IsMultiple(Iteration, RecalculatePoint) Then
            My.Application.CalculateAccuracyofTrials(My.Application.OutputDataSet, Accuracy_RecalculatePoint, RecalculatePoint, Iteration - 1, False)
            DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColAccuracy10Trials) = Accuracy_RecalculatePoint
        End If

        DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColSessionType) = SessionType
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColDate) = CurrentDate
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColTime) = CurrentTime
        ' Nothing and "" both leave the column unwritten.
        If BiofeedbackPromptMSG <> Nothing Then
            DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColUse) = BiofeedbackPromptMSG
        End If
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColSessionNumber) = SessionNumber
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColTreatmentORProbeNumber) = TreatmentORProbeNumber
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColOverallSessionNumber) = OverallSessionNumber
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColSubject) = Subject
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColModelExpected) = ModelExpected
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColKRExpected) = KR_Expected
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColKPExpected) = KP_Expected
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColPrePracticeDuration) = "Y"
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColPrePracticeMRI1) = ""
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColPrePracticeMRI2) = ""
        If Self_Eval = True Then
            DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColSelf_Eval) = Self_EvalMSG_YN
            ' Self-eval accuracy is 1 when the self-evaluation equals the recorded Response,
            ' otherwise 0.
            If Response = Self_Eval_Response Then
                DSet.Tables(0).Rows(RowNumber).Item(My.Application.Col_SelfEvalAccuracy) = 1
            Else
                DSet.Tables(0).Rows(RowNumber).Item(My.Application.Col_SelfEvalAccuracy) = 0
            End If
        Else
            DSet.Tables(0).Rows(RowNumber).Item(My.Application.ColSelf_Eval) = "N"
        End If
        ' Truncation drops the fraction, so 33.7 becomes 33.
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.Col_BiofeedbackPromptFreq) = Math.Truncate(BiofeedbackPromptFreqPercentage)
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.Col_TonePresented) = TonePresented
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.Col_TimeofResponse) = TimeElapsed
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.Col_Height) = SubjectHeight
        ' Stamps each row with the running assembly's version.
        DSet.Tables(0).Rows(RowNumber).Item(My.Application.Col_Version) = My.Application.Info.Version.ToString
        DataWritten = True
        DSet.AcceptChanges()
    End Sub
    Public Sub ChangeNumberLabel(Lbl As String)
        Label_Number.Content = Lbl
        Label_Trial.Content = Iteration
    End Sub
    Public Sub ChangeLabel()
        'This module Controls what happens for transitioning between two trials
        TextBlock_Word.Text = ""
        ' With PersistentStimuli the picture stays on screen through the blank.
        If PersistentStimuli = False Then Image1.Source = Nothing
        ISITimer.Start()
    End Sub
    ''' <summary>
    ''' When the watch isn't running, ResponseTime keeps its previous value; the Long milliseconds
    ''' are narrowed to Integer.
    ''' </summary>
    Public Sub RecordTime()
        If ResponseStopWatch.IsRunning Then
            ResponseTime = ResponseStopWatch.ElapsedMilliseconds
            ResponseStopWatch.Reset()
        End If
    End Sub
End Class
