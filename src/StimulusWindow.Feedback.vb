' Decides what happens after each trial's response and plans which upcoming trials get feedback,
' prompts and tones. ContinueInput tests, in a fixed priority order, whether a self-evaluation
' prompt, KR feedback, KP feedback, pause, break, biofeedback prompt, level move or model prompt
' is due at the current Iteration. It starts the first one that applies through
' MoveUpDownContinuePause, and calls Advance only when none applies. The Completed* flags record
' which events already ran for the current trial, so a later call for that trial moves on to the
' next event; ResetFeedbackSettings clears them. The Randomize* methods fill lists of trial
' numbers for the coming block, and ContinueInput consumes the head of each list and removes it
' once it is shown.
Imports System.Data
Imports System.Windows
Imports System.Windows.Media.Imaging
Imports System.Windows.Controls

Partial Public Class StimulusWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Multiplied by NumberOfConsecutiveBlocks in CreateCuePromptList to set how many times the
    ''' CuePrompt text is split into the list.
    ''' </summary>
    Dim TotalWords_Session As Integer
    ''' <summary>
    ''' Number of blocks that form one grouped block; BlockSize times this is the spacing of grouped
    ''' biofeedback prompts.
    ''' </summary>
    Dim NumberOfConsecutiveBlocks As Integer

    ''' <summary>
    ''' Trial spacing for plain pauses; a pause is due on each Iteration that IsMultiple reports as
    ''' a multiple of this value.
    ''' </summary>
    Dim PauseafterBlockPoint As Integer
    ''' <summary>
    ''' A value of -1 selects the mode in RandomizeKRFeedbacks that drops every trial IsEven reports
    ''' as even, instead of keeping a random count.
    ''' </summary>
    Dim KRFeedbackFreq As Integer
    ''' <summary>
    ''' A value of -1 or -2 turns on KP feedback by trial parity in ContinueInput, with no list
    ''' involved.
    ''' </summary>
    Dim KPFeedbackPoint As Integer
    Dim KPFeedback_1 As String
    Dim KPFeedback_0 As String
    Dim KPFeedback_5 As String
    ''' <summary>
    ''' Trial numbers at which a single break is requested; CompletedBreak stops a repeat within the
    ''' same trial.
    ''' </summary>
    Dim BreakPoint1 As Integer
    Dim BreakPoint2 As Integer
    Dim BreakPoint3 As Integer
    Dim BreakPoint4 As Integer
    Dim KRFeedback As String
    ''' <summary>
    ''' Default prompt count for RandomizeBiofeedbackPrompts when the caller passes 0, and the
    ''' numerator of BiofeedbackPromptFreqPercentage.
    ''' </summary>
    Dim BiofeedbackPrompt As Integer = -1
    Dim GroupBiofeedbackPrompts As String
    Dim BiofeedbackPromptIMG_ON As String
    Dim BiofeedbackPromptIMG_OFF As String
    Dim BiofeedbackPromptsMSG_ON As String
    Dim BiofeedbackPromptsMSG_OFF As String
    Dim KRFeedback_1 As String
    Dim KRFeedback_0 As String
    Dim KRFeedback_5 As String
    Dim Self_Eval_Agree1 As String
    Dim Self_Eval_Agree2 As String
    Dim Self_Eval_Disagree1 As String
    Dim Self_Eval_Disagree2 As String
    Dim ModelPrompt As String
    Dim CuePrompt As String
    ''' <summary>
    ''' Gates breaks in Probe_ContinueInput, so a break is taken only once this is True.
    ''' </summary>
    Dim TrialRepresentationsCompleted As Boolean
    Dim FreqKPFeedback As Boolean
    Dim TotalBlocks As Integer
    Dim KRFeedbackMSG As String
    Dim KPFeedbackMSG As String
    ''' <summary>
    ''' Per-trial flags: each is set when its event runs, so a later pass for the same trial skips
    ''' that event, and ResetFeedbackSettings clears them all.
    ''' </summary>
    Dim CompletedKPFeedback As Boolean
    Dim CompletedPause As Boolean
    Dim CompletedBreak As Boolean
    Dim CompletedBiofeedbackPrompt As Boolean
    Dim CompletedLevelMove As Boolean
    Dim CompletedModelPrompt As Boolean
    ''' <summary>
    ''' One cue text per block, built by CreateCuePromptList and indexed by Iteration / BlockSize in
    ''' ContinueInput.
    ''' </summary>
    Dim CuePromptList As New List(Of String)

    ''' <summary>
    ''' Runs once per step of a trial; only one branch runs per call, so the order of the ElseIf
    ''' chain sets which event wins when several are due on the same Iteration.
    ''' </summary>
    Public Sub ContinueInput()

        Dim MultipleKRFeedbackF As Integer
        Dim MultipleKPFeedbackF As Integer
        Dim MultipleSelfEvalprompt As Integer

        ' Reads the head of each ordered trial list. An empty list leaves the local at 0, and each
        ' branch below also checks Count > 0, so a 0 never matches.
        If KRFeedbackList_Random.Count > 0 Then
            MultipleKRFeedbackF = KRFeedbackList_Random.Item(0)
        End If

        If KPFeedbackList_Random.Count > 0 Then
            MultipleKPFeedbackF = KPFeedbackList_Random.Item(0)
        End If

        If SelfEvalPromptList.Count > 0 Then
            MultipleSelfEvalprompt = SelfEvalPromptList.Item(0)
        End If


        ' Setting Self_EvalMSG_YN to "Y" here makes the KR branch on a later call pick the agree
        ' or disagree texts instead of the plain ones.
        If MultipleSelfEvalprompt = Iteration And SelfEvalPromptList.Count > 0 And SelfEvalMSGPrompt = False Then
            'SelfEval Prompt to determine the trials that it could occur. 
            MoveUpDownContinuePause("Self_Eval")
            Self_EvalMSG_YN = "Y"
            SelfEvalPromptList.RemoveAt(0)
            SelfEvalMSGPrompt = True

        ElseIf Not KRFeedback = Nothing And KRFeedbackList_Random.Count > 0 And MultipleKRFeedbackF = Iteration And CompletedResponseFeedback = False Then
            ' Without self-evaluation, the text follows Response alone. With self-evaluation, a
            ' matching Self_Eval_Response gives an agree text and a different one gives a disagree
            ' text; 0.5 always gives KRFeedback_5. Example: Response 0 with Self_Eval_Response 0
            ' gives Self_Eval_Agree2.
            If Self_EvalMSG_YN = "N" Then
                'KR1=right KR0=wrong KR5=not sure
                If Response = 1 Then
                    KRFeedbackMSG = KRFeedback_1
                ElseIf Response = 0 Then
                    KRFeedbackMSG = KRFeedback_0
                ElseIf Response = 0.5 Then
                    KRFeedbackMSG = KRFeedback_5
                End If
            ElseIf Self_EvalMSG_YN = "Y" And Self_Eval_Response = Response Then
                If Response = 1 Then
                    KRFeedbackMSG = Self_Eval_Agree1
                ElseIf Response = 0 Then
                    KRFeedbackMSG = Self_Eval_Agree2
                ElseIf Response = 0.5 Then
                    KRFeedbackMSG = KRFeedback_5
                End If
            ElseIf Self_EvalMSG_YN = "Y" And Self_Eval_Response <> Response Then
                If Response = 1 Then
                    KRFeedbackMSG = Self_Eval_Disagree1
                ElseIf Response = 0 Then
                    KRFeedbackMSG = Self_Eval_Disagree2
                ElseIf Response = 0.5 Then
                    KRFeedbackMSG = KRFeedback_5
                End If
            End If
            MoveUpDownContinuePause("KRFeedbackPause")
            ' The head is removed only after its trial is handled, so the next planned KR trial
            ' becomes the head.
            KRFeedbackList_Random.RemoveAt(0)
            CompletedResponseFeedback = True

        ElseIf KPFeedbackPoint = "-1" And My.Application.IsEven(Iteration) = False And CompletedKPFeedback = False Then
            'KP1=right KP0=wrong KP5=not sure
            If Response = 1 Then
                ' Mode -1: KP feedback on each trial that IsEven reports as not even, with no list
                ' involved.
                KPFeedbackMSG = KPFeedback_1
            ElseIf Response = 0 Then
                KPFeedbackMSG = KPFeedback_0
            ElseIf Response = 0.5 Then
                KPFeedbackMSG = KPFeedback_5
            End If
            MoveUpDownContinuePause("KPFeedbackPause")
            CompletedKPFeedback = True

        ElseIf KPFeedbackPoint = "-2" And My.Application.IsEven(Iteration) = True And CompletedKPFeedback = False Then
            'KP1=right KP0=wrong KP5=not sure
            If Response = 1 Then
                ' Mode -2 is the mirror of the branch above: KP feedback on each trial that IsEven
                ' reports as even.
                KPFeedbackMSG = KPFeedback_1
            ElseIf Response = 0 Then
                KPFeedbackMSG = KPFeedback_0
            ElseIf Response = 0.5 Then
                KPFeedbackMSG = KPFeedback_5
            End If
            MoveUpDownContinuePause("KPFeedbackPause")
            CompletedKPFeedback = True

        ElseIf KPFeedbackList_Random.Count > 0 And MultipleKPFeedbackF = Iteration And CompletedKPFeedback = False Then
            'KP1=right KP0=wrong KP5=not sure
            If Response = 1 Then
                ' List-driven KP feedback on the trial numbers chosen by RandomizeKPFeedbacks.
                KPFeedbackMSG = KPFeedback_1
            ElseIf Response = 0 Then
                KPFeedbackMSG = KPFeedback_0
            ElseIf Response = 0.5 Then
                KPFeedbackMSG = KPFeedback_5
            End If
            ' In VB, comparing a string with Nothing is also true for an empty string, so a blank
            ' KPFeedback_1 counts as unset. In that case a plain pause replaces the KP message.
            ' CompletedPause is set so the block pause branch does not pause again for
            ' this trial.
            If Not KPFeedback_1 = Nothing Then
                MoveUpDownContinuePause("KPFeedbackPause")
            Else
                CompletedPause = True
                MoveUpDownContinuePause("Pause")
            End If
            CompletedKPFeedback = True
            KPFeedbackList_Random.RemoveAt(0)

        ElseIf My.Application.IsMultiple(Iteration, PauseafterBlockPoint) = True And CompletedPause = False Then
            ' The flag is set before the call so that a call back into ContinueInput for this
            ' trial passes over this branch.
            CompletedPause = True
            MoveUpDownContinuePause("Pause")


        ElseIf Iteration = BreakPoint1 And CompletedBreak = False Or
            Iteration = BreakPoint2 And CompletedBreak = False Or
            Iteration = BreakPoint3 And CompletedBreak = False Or
            Iteration = BreakPoint4 And CompletedBreak = False Then
            ' And binds tighter than Or, so each break point is tested together with the
            ' CompletedBreak flag.
            CompletedBreak = True
            MoveUpDownContinuePause("Break")

        ElseIf BiofeedbackPromptType = "Block" And BiofeedbackPromptsMSG_ON <> Nothing _
        And GroupBiofeedbackPrompts And My.Application.IsMultiple(Iteration, (BlockSize * NumberOfConsecutiveBlocks)) And CompletedBiofeedbackPrompt = False Then
            ' Grouped mode: with BlockSize 10 and NumberOfConsecutiveBlocks 3, the prompt is
            ' checked every 30 trials, and the branch below checks every 10.
            SetBiofeedbackPromptforCurrentBlock()
        ElseIf BiofeedbackPromptType = "Block" And BiofeedbackPromptsMSG_ON <> Nothing _
            And GroupBiofeedbackPrompts = False And My.Application.IsMultiple(Iteration, BlockSize) And CompletedBiofeedbackPrompt = False Then
            SetBiofeedbackPromptforCurrentBlock()
        ElseIf My.Application.IsMultiple(Iteration, RecalculatePoint) = True And Iteration > 9 And EndLevelOverride = 0 And CompletedLevelMove = False Then
            ' Level moves start only after trial 9 and only while no EndLevelOverride is set.
            ' DetermineAccuracy fills the direction through ByRef.
            Dim MoveDownUpCont As String
            MoveDownUpCont = ""
            DetermineAccuracy(MoveDownUpCont)
            CompletedLevelMove = True
            MoveUpDownContinuePause(MoveDownUpCont)

        ElseIf (Not EndLevelOverride = 0 AndAlso EndLevelOverride = Iteration) And CompletedLevelMove = False Then
            ' A nonzero EndLevelOverride forces a move up exactly on that trial number, whatever
            ' the accuracy.
            CompletedLevelMove = True
            MoveUpDownContinuePause("Up")

        ElseIf Not ModelPrompt = Nothing And My.Application.IsMultiple(Iteration, BlockSize) And CompletedModelPrompt = False Then
            ' The model prompt is shown in the word text block and Advance is not called, so the
            ' trial waits on this prompt.
            CompletedModelPrompt = True
            TextBlock_Word.Text = ModelPrompt
            TypeofMSG = "Prompt"

        Else

            ' The cue changes every two blocks. Iteration / BlockSize gives a Double that is
            ' rounded into the Integer; with BlockSize 10 and Iteration 20, this gives index 2.
            If Not CuePrompt = Nothing And My.Application.IsMultiple(Iteration, (BlockSize * 2)) Then
                Dim BlockNumber As Integer
                BlockNumber = (Iteration / BlockSize)
                LBLCuePrompt.Content = CuePromptList.Item(BlockNumber)
            End If

            ' Reached only when no event is due or every due event is already flagged complete for
            ' this trial.
            Advance()
        End If

    End Sub

    ''' <summary>
    ''' A slimmer path than ContinueInput: only breaks and re-presentation of wrong trials. Each
    ''' break point must match Iteration while TrialRepresentationsCompleted is True.
    ''' </summary>
    Public Sub Probe_ContinueInput()

        If (Iteration = BreakPoint1 And CompletedBreak = False And
            TrialRepresentationsCompleted = True) Or
            (Iteration = BreakPoint2 And CompletedBreak = False And
            TrialRepresentationsCompleted = True) Or
            (Iteration = BreakPoint3 And CompletedBreak = False And
            TrialRepresentationsCompleted = True) Or
            (Iteration = BreakPoint4 And CompletedBreak = False And
            TrialRepresentationsCompleted = True) Then
            CompletedBreak = True
            MoveUpDownContinuePause("Break")

        Else
            ' A RepresentTrials of 0 turns re-presentation off. Otherwise a trial with Response 0
            ' is shown again while Representations is below RepresentTrials; ResetFeedbackSettings
            ' sets Representations back to 0.
            If Not RepresentTrials = 0 Then
                If Response = 0 Then
                    If Representations < RepresentTrials Then
                        ' Clears the word before re-presenting, so the old stimulus does not stay
                        ' on screen.
                        TextBlock_Word.Text = ""
                        RepresentTrial()
                    Else
                        Advance()
                    End If
                Else
                    Advance()
                End If

            Else
                Advance()
            End If

        End If

    End Sub
    ''' <summary>
    ''' Scans BioFeedbackPromptList for Iteration. Each entry before a match, or every entry if none
    ''' matches, sets the OFF message and image when an OFF image is configured. A match sets the ON
    ''' message, loads the ON image if one is configured, and stops the scan. The prompt pause is
    ''' then requested.
    ''' </summary>
    Public Sub SetBiofeedbackPromptforCurrentBlock()

        For Each NumVar As Integer In BioFeedbackPromptList
            If NumVar = Iteration Then
                BiofeedbackPromptMSG = BiofeedbackPromptsMSG_ON

                If Not BiofeedbackPromptIMG_ON = Nothing Then
                    Image2.Source = New BitmapImage(New Uri(My.Application.ImagesFolder + BiofeedbackPromptIMG_ON, UriKind.Absolute))
                End If
                Exit For
            ElseIf Not BiofeedbackPromptIMG_OFF = Nothing Then
                BiofeedbackPromptMSG = BiofeedbackPromptsMSG_OFF

                Image2.Source = New BitmapImage(New Uri(My.Application.ImagesFolder + BiofeedbackPromptIMG_OFF, UriKind.Absolute))

            End If
        Next

        MoveUpDownContinuePause("BiofeedbackPrompt")
        CompletedBiofeedbackPrompt = True

    End Sub
    ''' <summary>
    ''' Used for the per-trial prompt types. The ON state applies when Iteration is in
    ''' BioFeedbackPromptList, and the OFF state applies otherwise.
    ''' </summary>
    Public Sub TurnOnOff_TrialFeedback_Image()
        'Determine if imbedded biofeedback prompts are turned off/on for given trial


        If BiofeedbackPromptType = "Trial" Or BiofeedbackPromptType = "Trial_Non-Random" Then
            If BioFeedbackPromptList.Count > 0 Then
                For Each NumVar As Integer In BioFeedbackPromptList
                    If NumVar = Iteration Then
                        If Not BiofeedbackPromptIMG_ON = Nothing Then Image2.Source = New BitmapImage(New Uri(My.Application.ImagesFolder + BiofeedbackPromptIMG_ON, UriKind.Absolute))
                        BiofeedbackPromptMSG = BiofeedbackPromptsMSG_ON
                        ' The matched entry is removed so it cannot fire again. Exit For follows
                        ' at once, because a List changed during For Each throws on the next step.
                        BioFeedbackPromptList.Remove(NumVar)

                        Exit For
                    Else
                        If Not BiofeedbackPromptIMG_OFF = Nothing Then Image2.Source = New BitmapImage(New Uri(My.Application.ImagesFolder + BiofeedbackPromptIMG_OFF, UriKind.Absolute))
                        BiofeedbackPromptMSG = BiofeedbackPromptsMSG_OFF
                    End If
                Next
            Else
                If Not BiofeedbackPromptIMG_OFF = Nothing Then Image2.Source = New BitmapImage(New Uri(My.Application.ImagesFolder + BiofeedbackPromptIMG_OFF, UriKind.Absolute))
                BiofeedbackPromptMSG = BiofeedbackPromptsMSG_OFF
            End If
            ' With an empty list and FeedbackFrequency 0, the OFF image is applied again, so no ON
            ' image stays in place.
            If BioFeedbackPromptList.Count = 0 And FeedbackFrequency = 0 Then
                If Not BiofeedbackPromptIMG_OFF = Nothing Then Image2.Source = New BitmapImage(New Uri(My.Application.ImagesFolder + BiofeedbackPromptIMG_OFF, UriKind.Absolute))
            End If
        End If

    End Sub
    ''' <summary>
    ''' A PureToneTrial of 0 turns the tone off. The value 99 takes tone trials from the head of
    ''' PureToneList_Random. Any other value is a fixed position in the block; with StartofBlock 21
    ''' and PureToneTrial 3, the tone plays on trial 23. WaitToComplete blocks until the sound ends.
    ''' </summary>
    Public Sub PlayPuretone()

        ' Cycle through reps to determine which rep introduces pure tone.
        If Not PureToneTrial = 0 Then
            If PureToneTrial = 99 Then
                If PureToneList_Random.Count > 0 AndAlso PureToneList_Random.Item(0) = Iteration Then
                    My.Computer.Audio.Play(My.Resources.tone, AudioPlayMode.WaitToComplete)
                    TonePresented = "Tone"
                    PureToneList_Random.RemoveAt(0)
                Else
                    TonePresented = "" 'Needed to correct repeat tone display after Up/Down/Continue msg.
                End If
            ElseIf Iteration = StartofBlock - 1 + PureToneTrial Then
                My.Computer.Audio.Play(My.Resources.tone, AudioPlayMode.WaitToComplete)
                TonePresented = "Tone"
            Else
                TonePresented = "" 'Needed to correct repeat tone display after Up/Down/Continue msg.
            End If
        End If
    End Sub
    ''' <summary>
    ''' Both bounds are inclusive: 50 gives "Down", 80 gives "Up", and 65 gives "Continue".
    ''' </summary>
    Public Sub DetermineAccuracy(ByRef MoveDownUpCont As String)
        If Accuracy_RecalculatePoint <= 50 Then
            MoveDownUpCont = "Down"
        ElseIf Accuracy_RecalculatePoint >= 80 Then
            MoveDownUpCont = "Up"
        Else
            MoveDownUpCont = "Continue"
        End If

    End Sub
    ''' <summary>
    ''' Clears per-trial state before the next trial. "99" in Response and Self_Eval_Response
    ''' matches none of 0, 0.5 or 1, so no feedback text is chosen until a real response arrives.
    ''' </summary>
    Public Sub ResetFeedbackSettings()

        CompletedResponseFeedback = False
        CompletedKPFeedback = False
        CompletedPause = False
        CompletedBreak = False
        CompletedBiofeedbackPrompt = False
        CompletedLevelMove = False
        CompletedModelPrompt = False

        If FirstTrial = True Then FirstTrial = False

        SelfEvalMSGPrompt = False
        Self_EvalMSG_YN = "N"
        Response = "99"
        CompoundResponse = ""
        Representations = 0
        Self_Eval_Response = "99"
        DataWritten = False

    End Sub
    ''' <summary>
    ''' Splits CuePrompt on ";" in each of TotalWordsThisSession passes, so the list holds that many
    ''' copies of every item. It is then cut to TotalBlocks entries and shuffled.
    ''' </summary>
    Public Sub CreateCuePromptList()
        Dim excess As Integer
        Dim CueInput As String
        Dim InputIndex As Integer
        Dim StartIndex As Integer
        Dim i As Integer
        Dim CueItem As String
        Dim TotalWordsThisSession As Integer
        TotalWordsThisSession = NumberOfConsecutiveBlocks * TotalWords_Session

        For i = 1 To TotalWordsThisSession

            StartIndex = 0
            InputIndex = 0
            CueInput = CuePrompt
            ' Trace for "A;B;C": the ";" at index 1 adds "A" and the ";" at index 3 adds "B". At
            ' the last index 4, Substring(4, 1) adds "C". A trailing ";" takes the first branch,
            ' so no empty item is added.
            For Each element As Char In CueInput
                'if next char is ";" add string into List & increment StartIndex= Index + 1
                If element = ";" Then
                    'Added data to list
                    CueItem = CuePrompt.Substring(StartIndex, (InputIndex - StartIndex))
                    CuePromptList.Add(CueItem)
                    'increment StartIndex= Index + 1
                    StartIndex = InputIndex + 1

                ElseIf InputIndex + 1 = Len(CuePrompt) Then
                    ' The length is InputIndex - StartIndex + 1, so the last character is
                    ' included.
                    CueItem = CuePrompt.Substring(StartIndex, (InputIndex - (StartIndex - 1)))
                    CuePromptList.Add(CueItem)
                End If
                InputIndex += 1
            Next element
        Next
        excess = CuePromptList.Count - TotalBlocks
        ' The range is removed only when the list is longer than TotalBlocks, so a negative excess
        ' is never passed to RemoveRange.
        If CuePromptList.Count > TotalBlocks Then CuePromptList.RemoveRange(TotalBlocks, excess)
        Shuffle(CuePromptList)
        ' Shows the first cue at the session start; this needs at least one entry in the list.
        If Iteration <= 1 Then LBLCuePrompt.Content = CuePromptList.Item(0)
    End Sub
    ''' <summary>
    ''' Rebuilds BioFeedbackPromptList for the configured type. Block types keep a random subset of
    ''' block-start trials. "Trial" keeps a random percentage of the current block's trials.
    ''' "Trial_Non-Random" keeps the first percentage of them.
    ''' </summary>
    Public Sub RandomizeBiofeedbackPrompts(Optional NumberofBiofeedbackPrompts As Integer = 0)

        If NumberofBiofeedbackPrompts = 0 Then
            NumberofBiofeedbackPrompts = BiofeedbackPrompt
        End If

        BioFeedbackPromptList.Clear()

        If BiofeedbackPromptType = "Block" Then
            If BiofeedbackPromptIMG_ON <> Nothing Then
                If GroupBiofeedbackPrompts = True Then
                    Dim TotalTrialsPerGroupedBlock As Integer
                    Dim NumberofBlocksPerGroupedBlock As Integer
                    Dim CandidateTrial As Integer
                    Dim RemoveIndex As Integer
                    Dim i As Integer

                    TotalTrialsPerGroupedBlock = NumberOfConsecutiveBlocks * BlockSize
                    ' Rounded into an Integer: 60 session trials with 3 blocks of 10 give 2
                    ' grouped blocks.
                    NumberofBlocksPerGroupedBlock = (TotalTrials_Session / TotalTrialsPerGroupedBlock)
                    BiofeedbackPromptFreqPercentage = (BiofeedbackPrompt / NumberofBlocksPerGroupedBlock) * 100
                    CandidateTrial = 1
                    For i = 1 To NumberofBlocksPerGroupedBlock
                        ' Candidates are trial 1 and then each multiple of the group size, for
                        ' example 1, 30 and 60 for a size of 30.
                        BioFeedbackPromptList.Add(CandidateTrial)
                        If CandidateTrial = 1 Then
                            CandidateTrial = TotalTrialsPerGroupedBlock
                        Else
                            CandidateTrial = CandidateTrial + TotalTrialsPerGroupedBlock
                        End If
                    Next
                    Dim rand As New Random()

                    ' Random removals leave NumberofBiofeedbackPrompts candidates. If that count
                    ' is not below the candidate count, the loop does not run.
                    For i = 1 To NumberofBlocksPerGroupedBlock - NumberofBiofeedbackPrompts
                        RemoveIndex = rand.Next(0, BioFeedbackPromptList.Count)
                        BioFeedbackPromptList.RemoveAt(RemoveIndex)
                    Next

                ElseIf GroupBiofeedbackPrompts = False Then
                    Dim TotalBlocksPerSession As Integer
                    Dim CandidateTrial As Integer
                    Dim RemoveIndex As Integer
                    Dim i As Integer

                    ' Example: 50 trials with BlockSize 10 give 5 blocks and candidates 1, 10, 20,
                    ' 30 and 40. With BiofeedbackPrompt 2, the percentage is 40.
                    TotalBlocksPerSession = (TotalTrials_Session / BlockSize)
                    'Change bioprompt numbers from .100 to 10 percent
                    BiofeedbackPromptFreqPercentage = (BiofeedbackPrompt / TotalBlocksPerSession) * 100
                    CandidateTrial = 1
                    For i = 1 To TotalBlocksPerSession
                        BioFeedbackPromptList.Add(CandidateTrial)
                        If CandidateTrial = 1 Then
                            CandidateTrial = BlockSize
                        Else
                            CandidateTrial = CandidateTrial + BlockSize
                        End If
                    Next
                    Dim rand As New Random()

                    For i = 1 To TotalBlocksPerSession - NumberofBiofeedbackPrompts
                        RemoveIndex = rand.Next(0, BioFeedbackPromptList.Count)
                        BioFeedbackPromptList.RemoveAt(RemoveIndex)
                    Next
                End If
                ' Sets the starting state. Trial 1 kept gives the ON message, otherwise the OFF
                ' message. The image is loaded but left Hidden.
                If BioFeedbackPromptList.Count > 0 AndAlso BioFeedbackPromptList.Item(0) = 1 Then
                    BiofeedbackPromptMSG = BiofeedbackPromptsMSG_ON
                    If BiofeedbackPromptIMG_ON <> Nothing Then
                        Image2.Source = New BitmapImage(New Uri(My.Application.ImagesFolder + BiofeedbackPromptIMG_ON, UriKind.Absolute))
                        Image2.Visibility = System.Windows.Visibility.Hidden
                    End If
                Else
                    If BiofeedbackPromptIMG_OFF <> Nothing Then
                        BiofeedbackPromptMSG = BiofeedbackPromptsMSG_OFF
                        Image2.Source = New BitmapImage(New Uri(My.Application.ImagesFolder + BiofeedbackPromptIMG_OFF, UriKind.Absolute))
                        Image2.Visibility = System.Windows.Visibility.Hidden
                    End If
                End If
            End If

        ElseIf BiofeedbackPromptType = "Trial" Then
            Dim lowerrange As Integer
            Dim upperrange As Integer
            Dim BuffListCount As Integer
            Dim q As Integer

            BiofeedbackPromptFreqPercentage = FeedbackFrequency
            BioFeedbackPromptList.Clear()
            If Iteration > 0 Then
                lowerrange = Iteration
            Else
                lowerrange = 1
            End If
            ' The window covers the next BlockSize trials from the current Iteration, or from 1
            ' before the first trial.
            upperrange = lowerrange + (BlockSize - 1)

            For i = lowerrange To upperrange
                BioFeedbackPromptList.Add(i)
            Next

            Dim rand As New Random()

            ' Example: BlockSize 20 with FeedbackFrequency 25 keeps 5 trials, so 15 random entries
            ' are removed from the window 21 to 40 when Iteration is 21.
            BuffListCount = ((FeedbackFrequency / 100) * BlockSize)
            q = BlockSize - BuffListCount
            For i = 1 To q
                Dim x As Integer = rand.Next(0, (BioFeedbackPromptList.Count))
                BioFeedbackPromptList.RemoveAt(x)
            Next

        ElseIf BiofeedbackPromptType = "Trial_Non-Random" Then
            Dim lowerrange As Integer
            Dim TempBioFeedbackListCount As Integer
            Dim uppertemp As Integer

            BiofeedbackPromptFreqPercentage = FeedbackFrequency
            BioFeedbackPromptList.Clear()

            If Iteration > 0 Then
                lowerrange = Iteration
            Else
                lowerrange = 1
            End If


            ' No randomness here: BlockSize 20 at 25 percent from trial 1 gives trials 1 to 5.
            TempBioFeedbackListCount = ((FeedbackFrequency / 100) * BlockSize)
            uppertemp = lowerrange + (TempBioFeedbackListCount - 1)

            For i = lowerrange To uppertemp
                BioFeedbackPromptList.Add(i)
            Next


        End If

    End Sub

    ''' <summary>
    ''' Reads FREQ_KPFeedback from the row of the current 1-based level. A value of -1 picks trials
    ''' by parity. Any other value is a count kept at random from the candidate trials. An empty
    ''' value sets FreqKPFeedback to False.
    ''' </summary>
    Public Sub RandomizeKPFeedbacks()

        Dim lookaheadthreshold As Integer

        If StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)("FREQ_KPFeedback") <> Nothing Then
            FreqKPFeedback = True
            Dim MultipleKPFeedback As String
            MultipleKPFeedback = StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)("FREQ_KPFeedback")

            KPFeedbackList_Random.Clear()
            Dim rand As New Random()

            lookaheadthreshold = Iteration
            If lookaheadthreshold < 1 Then lookaheadthreshold = 1

            If MultipleKPFeedback = -1 Then
                Dim index = 0
                ' BlockSize/4 distinct trials are picked where IsEven is false. Random.Next
                ' excludes its upper bound, so picks run from lookaheadthreshold to
                ' lookaheadthreshold + BlockSize - 1. BlockSize 20 from trial 11 gives 5 trials
                ' within 11 to 30. The range must hold that many such values for the loop to end.
                Dim percentage As Integer = BlockSize / 4
                While index <> percentage
                    Dim next_one = rand.Next(lookaheadthreshold, lookaheadthreshold + BlockSize)
                    Dim is_new = True
                    ' Candidates that IsEven reports as even are dropped without counting, and the
                    ' For Each check rejects repeats.
                    If My.Application.IsEven(next_one) = False Then
                        For Each NumVar As Integer In KPFeedbackList_Random
                            If NumVar = next_one Then
                                is_new = False
                                Exit For
                            End If
                        Next
                        If is_new Then
                            KPFeedbackList_Random.Add(next_one)
                            index += 1
                        End If
                    End If
                End While


            ElseIf Not MultipleKPFeedback = Nothing Then
                Dim KPFeedbackListRandomCount_Max As Integer

                If Iteration > 0 Then
                    lookaheadthreshold = Iteration
                Else
                    lookaheadthreshold = 1
                End If

                ' Planned biofeedback trials are used as KP candidates when there are any.
                ' Otherwise the whole next block window is used.
                If BioFeedbackPromptList.Count > 0 Then
                    KPFeedbackList_Random.AddRange(BioFeedbackPromptList)
                Else
                    For x As Integer = lookaheadthreshold To (lookaheadthreshold + (BlockSize - 1))
                        KPFeedbackList_Random.Add(x)
                    Next

                End If

                If Not PureToneTrial = 0 Then
                    ' Drops every trial from the pure-tone position to the end of the window.
                    ' Example: Iteration 1, BlockSize 10 and PureToneTrial 8 leave trials 1 to 7.
                    For y As Integer = lookaheadthreshold + PureToneTrial - 1 To (lookaheadthreshold + (BlockSize - 1))
                        KPFeedbackList_Random.Remove(y)
                    Next
                End If
                ' Random removals leave MultipleKPFeedback trials; with 7 candidates and a value
                ' of 3, 4 are removed. If the value is not below the count, nothing is removed.
                KPFeedbackListRandomCount_Max = KPFeedbackList_Random.Count - MultipleKPFeedback
                For i = 1 To KPFeedbackListRandomCount_Max
                    Dim z = rand.Next(0, (KPFeedbackList_Random.Count))
                    KPFeedbackList_Random.RemoveAt(z)
                Next
            End If
        Else
            FreqKPFeedback = False
        End If

    End Sub
    ''' <summary>
    ''' Plans KR trials only when KRFeedback is set. The list starts as the whole next block window,
    ''' and other KRFeedback values keep it unchanged.
    ''' </summary>
    Public Sub RandomizeKRFeedbacks()

        If Not KRFeedback = Nothing Then

            KRFeedbackList_Random.Clear()
            Dim KRFeedbackListRandomCount_Max As Integer

            Dim lookaheadthreshold As Integer

            If Iteration > 0 Then
                lookaheadthreshold = Iteration
            Else
                lookaheadthreshold = 1
            End If

            For x As Integer = lookaheadthreshold To (lookaheadthreshold + (BlockSize - 1))
                KRFeedbackList_Random.Add(x)
            Next

            Dim rand As New Random()

            If KRFeedback = "FREQ" And KRFeedbackFreq <> -1 Then
                Dim FreqKRFeedback As Integer = StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)("FREQ_KRFeedback")
                ' Removes whatever KPFeedbackList_Random holds at this point. Running
                ' RandomizeKPFeedbacks first therefore keeps KR and KP feedback on different
                ' trials.
                For Each NumVar As Integer In KPFeedbackList_Random
                    KRFeedbackList_Random.Remove(NumVar)
                Next

                If Not PureToneTrial = 0 Then
                    If Iteration > 0 Then
                        lookaheadthreshold = Iteration
                    Else
                        lookaheadthreshold = 1
                    End If
                    Dim PureToneIteration As Integer
                    ' Example: Iteration 11 with PureToneTrial 4 excludes trial 14.
                    PureToneIteration = lookaheadthreshold + PureToneTrial - 1
                    If KRFeedbackList_Random.Contains(PureToneIteration) Then
                        KRFeedbackList_Random.Remove(PureToneIteration)
                    End If
                End If
                ' Keeps FREQ_KRFeedback random trials from what remains; a count at or above the
                ' list size removes nothing.
                KRFeedbackListRandomCount_Max = KRFeedbackList_Random.Count - FreqKRFeedback
                For i = 1 To KRFeedbackListRandomCount_Max
                    Dim z = rand.Next(0, KRFeedbackList_Random.Count)
                    KRFeedbackList_Random.RemoveAt(z)

                Next

            ElseIf KRFeedback = "FREQ" And KRFeedbackFreq = "-1" Then
                Dim FreqKRFeedback As Integer = StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)("FREQ_KRFeedback")

                If Iteration > 0 Then
                    lookaheadthreshold = Iteration
                Else
                    lookaheadthreshold = 1
                End If


                For i As Integer = 1 To BlockSize
                    ' Walks the window one trial at a time. For example, Iteration 1 with
                    ' BlockSize 4 checks trials 1 to 4 and removes those IsEven reports as even.
                    If My.Application.IsEven(lookaheadthreshold) Then KRFeedbackList_Random.Remove(lookaheadthreshold)
                    lookaheadthreshold += 1
                Next

            End If

        End If

    End Sub

End Class
