' Loads the settings of the chosen session type into the window's fields, splits
' semicolon-separated setting text into lists, and shows the message that appears between trials
' when the level changes or the session pauses. RetrieveSessionTypeInfo reads every setting keyed
' on SessionType and calls ExtractModelPromptConditions as soon as the model-prompt conditions
' text has been read. Prompts then runs the steps that prepare the prompt lists.
' MoveUpDownContinuePause moves CurrentLevel through the rows of the first table of
' StimuliLevelsDataSet, writes the message to TextBlock_Word, reloads sentences outside probe
' mode, and continues at once when the message is empty. These methods share their results through
' the window's fields, not through return values.
Imports System.Windows
Imports System.Windows.Media


Partial Public Class StimulusWindow
    Inherits Window

    ''' <summary>
    ''' Each setting is read with the same key pair, "Short Name" and SessionType, so SessionType
    ''' must be set before this runs. The third argument names the column and the fourth is the
    ''' field that receives its value; later lines test some of these fields right after they are
    ''' read.
    ''' </summary>
    Public Sub RetrieveSessionTypeInfo()
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "Selection_Restrictions", SelectionRestrictions)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "Probe Type", ProbeType)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "Session_Order", Session_Order)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "TotalTrials", TotalTrials_Session)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "Trials_WarningMSG", Trials_WarningMSG)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "TotalWords", TotalWords_Session)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "BlockSize", BlockSize)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "NumberOfBlocks", NumberOfConsecutiveBlocks)

        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "Recalculate", RecalculatePoint)
        ' A value equal to Nothing falls back to 10. In VB, Nothing also matches 0 or an empty
        ' string, depending on the field's type, so a zero in the file also becomes 10.
        If RecalculatePoint = Nothing Then RecalculatePoint = 10
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "PauseafterBlockPoint", PauseafterBlockPoint)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "PauseafterBlockPrompt", PauseafterBlockPrompt)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "KPFeedbackPoint", KPFeedbackPoint)
        'the order is set so that the KP feedback can be triggered, if needed, before any trials are run (indexed to 0)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "KPFeedback1", KPFeedback_1)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "KPFeedback0", KPFeedback_0)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "KPFeedback5", KPFeedback_5)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "KRKPFeedbackOFFPrompt", KRKPFeedbackOFFPrompt)

        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "BreakPoint1", BreakPoint1)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "BreakPoint2", BreakPoint2)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "BreakPoint3", BreakPoint3)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "BreakPoint4", BreakPoint4)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "BreakTime", BreakTime)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "ProbePrompt", ProbePrompt)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "BreakPrompt", BreakPrompt)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "BreakPrompt_2", BreakPrompt_2)

        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "KRFeedback", KRFeedback)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "KRFeedback1", KRFeedback_1)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "KRFeedback0", KRFeedback_0)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "KRFeedback5", KRFeedback_5)
        ' Several columns are stored in fields with different names (SortColumn into SortBy,
        ' Fully_Blocked into FullyBlockedType, Timer into ShowTimer), so trace a setting by its
        ' column text.
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "SortColumn", SortBy)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "Fully_Blocked", FullyBlockedType)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "Random_Blocked", RandomBlockedType)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "BiofeedbackPromptType", BiofeedbackPromptType)
        ' -1 marks BiofeedbackPrompt as not yet set. A value that is already set is kept, and the
        ' file is read only when the field still holds -1.
        If BiofeedbackPrompt = -1 Then My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "BiofeedbackPrompt", BiofeedbackPrompt)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "GroupBiofeedbackPrompts", GroupBiofeedbackPrompts)
        ' CBool accepts "True"/"False" text in any case, or numeric text. Any other text throws
        ' InvalidCastException and stops the rest of the settings from loading.
        If GroupBiofeedbackPrompts <> Nothing Then
            GroupBiofeedbackPrompts = CBool(GroupBiofeedbackPrompts)
        Else
            ' An empty setting is first set to "FALSE" so the same CBool conversion gives False,
            ' and the field ends up holding a boolean value on both branches.
            GroupBiofeedbackPrompts = "FALSE"
            GroupBiofeedbackPrompts = CBool(GroupBiofeedbackPrompts)
        End If
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "BiofeedbackPromptIMG_ON", BiofeedbackPromptIMG_ON)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "BiofeedbackPromptIMG_OFF", BiofeedbackPromptIMG_OFF)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "BiofeedbackPromptMSG_ON", BiofeedbackPromptsMSG_ON)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "BiofeedbackPromptMSG_OFF", BiofeedbackPromptsMSG_OFF)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "CuePrompt", CuePrompt)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "PureToneTrial", PureToneTrial)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "ModelPrompt_Conditions", ModelPrompt_Conditions)
        ' This must follow the ModelPrompt_Conditions read, because it splits that text. It
        ' appends to ModelPromptConditions_List without clearing it, so running
        ' RetrieveSessionTypeInfo twice duplicates the entries.
        ExtractModelPromptConditions()
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "ModelPrompt", ModelPrompt)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "CustomResultsFile", CustomResults)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "CustomResultsFileName", CustomResultsFileName)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "CustomResultsFileforCertainTrials", CustomResultsFileforCertainTrials)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "ReadCustomResultsFromWordlist", ReadCustomResultsFromWordlist)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "Timer", ShowTimer)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "Time_Limit", TimeLimit)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "CuePrompt", CuePrompt)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "SyllableCue", SyllableCue)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "Self_EvalMSG", Self_EvalMSG)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "Self_Eval_Agree1", Self_Eval_Agree1)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "Self_Eval_Agree2", Self_Eval_Agree2)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "Self_Eval_Disagree1", Self_Eval_Disagree1)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "Self_Eval_Disagree2", Self_Eval_Disagree2)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "ExitMSG", ExitMSG)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "Prompt_EnterInfo", Prompt_EnterInfo)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "PersistentStimuli", PersistentStimuli)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "RepresentTrials", RepresentTrials)
        My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "Suppress_Text", SuppressText)

        ' TotalBlocks is a product of two settings. For example, NumberOfBlocks 2 and TotalWords
        ' 30 give 60.
        TotalBlocks = NumberOfConsecutiveBlocks * TotalWords_Session
    End Sub

    ''' <summary>
    ''' Splits ModelPrompt_Conditions on ";" by walking its characters. Counter is the current index
    ''' and StartIndex is where the current item begins. Items are not trimmed, and an empty or
    ''' Nothing setting adds nothing.
    ''' </summary>
    Sub ExtractModelPromptConditions()
        'for Model Promp only (Always, Pre, Post), ModelPrompt_Conditions List is set and ModelPrompt-List is populated with relative ModelPrompt.
        'ModelPrompt_Conditions is extracted for the full SessionType and recorded as a list (ModelPromptConditions_List)
        Dim StartIndex As Integer = 0
        Dim Counter As Integer = 0
        Dim Condition As String
        If ModelPrompt_Conditions <> Nothing Then
            For Each c As Char In ModelPrompt_Conditions
                If c = ";" Then
                    ' At a ";" the text since StartIndex is taken. For "Always;Pre", the ";" at
                    ' index 6 gives Substring(0, 6) = "Always", and StartIndex becomes 7. Two
                    ' adjacent separators add an empty string.
                    Condition = ModelPrompt_Conditions.Substring(StartIndex, Counter - StartIndex)
                    ModelPromptConditions_List.Add(Condition)
                    StartIndex = Counter + 1 'should skip the ";"
                ElseIf (Counter + 1) = Len(ModelPrompt_Conditions) Then
                    ' Counter - (StartIndex - 1) is Counter - StartIndex + 1, which includes the
                    ' final character. For "Always;Pre", Counter 9 and StartIndex 7 give
                    ' Substring(7, 3) = "Pre".
                    Condition = ModelPrompt_Conditions.Substring(StartIndex, Counter - (StartIndex - 1))
                    ModelPromptConditions_List.Add(Condition)
                End If
                Counter = Counter + 1
            Next
        End If
    End Sub

    ''' <summary>
    ''' Uses the same split as ExtractModelPromptConditions, but fills the list the caller passes in
    ''' and trims each item. TextString must not be Nothing, because For Each over a Nothing string
    ''' throws. An empty string just leaves the list empty.
    ''' </summary>
    Sub ExtractListfromString(TextString As String, ByRef OutputList As List(Of String))
        Dim StartIndex As Integer = 0
        Dim Counter As Integer = 0
        Dim DesignatedListIndex As String

        ' Clearing first means the list holds only the items from this string, unlike
        ' ModelPromptConditions_List, which keeps growing.
        OutputList.Clear()
        For Each c As Char In TextString
            If c = ";" Then
                DesignatedListIndex = TextString.Substring(StartIndex, Counter - StartIndex)
                ' Trim removes the spaces around each item, so "1; 2 ;3" gives "1", "2" and "3".
                OutputList.Add(DesignatedListIndex.Trim)
                StartIndex = Counter + 1 'should skip the ";"
            ElseIf (Counter + 1) = Len(TextString) Then
                DesignatedListIndex = TextString.Substring(StartIndex, Counter - (StartIndex - 1))
                OutputList.Add(DesignatedListIndex.Trim)
            End If
            Counter = Counter + 1
        Next
    End Sub

    ''' <summary>
    ''' Runs the preparation steps one after another. The cue list is built only when the CuePrompt
    ''' setting has a value.
    ''' </summary>
    Sub Prompts()
        RandomizeBiofeedbackPrompts(0)
        RandomizePuretone()
        RandomizeKPFeedbacks()
        RandomizeKRFeedbacks()
        RandomizeSelfEvalPrompt()
        MotivatorPromptList()
        If CuePrompt <> Nothing Then CreateCuePromptList()
    End Sub

    ''' <summary>
    ''' Handles one command string: "Up", "Down", "Continue", "KRFeedbackPause", "KPFeedbackPause",
    ''' "Pause", "Break", "BiofeedbackPrompt" or "Self_Eval". Each branch sets PromptMSG,
    ''' RepopulateUp and TypeofMSG, and the common tail then displays the message and reloads the
    ''' stimuli. An unknown command leaves PromptMSG as Nothing and goes straight on to
    ''' ContinueInput.
    ''' </summary>
    Public Sub MoveUpDownContinuePause(MoveUpDownContinue As String)

        Dim RepopulateUp As Boolean
        Dim RepopulateUp_Text As String
        Dim PromptMSG As String
        ' The hint starts with vbCrLf, so it appears on its own line below the prompt text.
        Dim PressSpaceToContinueMsg As String = vbCrLf + "(" + "Press the Space key to continue" + ")"
        ' Levels are counted from 1 up to the number of rows, and level n reads row n - 1. With 3
        ' rows, level 3 is row index 2.
        Dim StimuliLevelsDataSetLength As Integer = StimuliLevelsDataSet.Tables(0).Rows.Count

        If MoveUpDownContinue = "Up" Then
            If CurrentLevel < StimuliLevelsDataSetLength Then
                CurrentLevel = CurrentLevel + 1
                ' The row is read after the increment, so moving from level 2 to level 3 reads
                ' "Repopulate Up" from row index 2. Any text other than "TRUE" leaves repopulation
                ' off.
                RepopulateUp_Text = StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)("Repopulate Up")
                If RepopulateUp_Text = "TRUE" Then
                    RepopulateUp = True
                Else
                    RepopulateUp = False
                End If
                PromptMSG = CStr(StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)(MoveUpDownContinue)) + PressSpaceToContinueMsg
            Else
                ' At the top level the data sets are populated again and repopulation is forced.
                ' Any level above the row count only continues.
                If CurrentLevel = StimuliLevelsDataSetLength Then

                    PopulateDataSets()
                    PromptMSG = "Continuing at the current level" + PressSpaceToContinueMsg
                    RepopulateUp = True
                Else
                    PromptMSG = "Continuing at the current level" + PressSpaceToContinueMsg
                    RepopulateUp = False
                End If
            End If

            ' This overwrites every message set above with the "Up" column text of the current
            ' row. An empty cell gives an empty message, which later triggers ContinueInput.
            If CStr(StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)(MoveUpDownContinue)) <> Nothing Then
                PromptMSG = CStr(StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)(MoveUpDownContinue)) + PressSpaceToContinueMsg
            Else
                PromptMSG = ""
            End If
            TypeofMSG = "Prompt"
            FirstTrial = True

        ElseIf MoveUpDownContinue = "Down" Then
            ' Level 1 is the floor. Asking to go down from it keeps the level and does not
            ' repopulate.
            If CurrentLevel > 1 Then
                CurrentLevel = CurrentLevel - 1
                ' The "Repopulate Down" flag is stored in RepopulateUp too, because the shared
                ' tail checks only that one flag.
                Dim RepopulateDown_Text As String = StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)("Repopulate Down")
                If RepopulateDown_Text = "TRUE" Then
                    RepopulateUp = True
                Else
                    RepopulateUp = False
                End If
            Else
                RepopulateUp = False
            End If
            If CStr(StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)(MoveUpDownContinue)) <> Nothing Then
                PromptMSG = CStr(StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)(MoveUpDownContinue)) + PressSpaceToContinueMsg
            Else
                PromptMSG = ""
            End If
            ' "XX" in the level text is replaced with Iteration. For example, "Block XX done" with
            ' Iteration 4 shows "Block 4 done".
            PromptMSG = PromptMSG.Replace("XX", Iteration)
            TypeofMSG = "Prompt"
            FirstTrial = True
        ElseIf MoveUpDownContinue = "Continue" Then
            RepopulateUp = False
            If CStr(StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)(MoveUpDownContinue)) <> Nothing Then
                PromptMSG = CStr(StimuliLevelsDataSet.Tables(0).Rows(CurrentLevel - 1)(MoveUpDownContinue)) + PressSpaceToContinueMsg
            Else
                PromptMSG = ""
            End If
            TypeofMSG = "Prompt"
            FirstTrial = True

        ElseIf MoveUpDownContinue = "KRFeedbackPause" Then
            RepopulateUp = False
            PromptMSG = KRFeedbackMSG + PressSpaceToContinueMsg
            TypeofMSG = "Prompt"
            FirstTrial = True

        ElseIf MoveUpDownContinue = "KPFeedbackPause" Then
            RepopulateUp = False
            PromptMSG = KPFeedbackMSG + PressSpaceToContinueMsg
            TypeofMSG = "Prompt"
            FirstTrial = True

        ElseIf MoveUpDownContinue = "Pause" Then
            RepopulateUp = False
            ' Random.Next(0, Count) excludes its upper bound, so the index always lands in the
            ' list. PauseafterBlockPrompt is used only when the list is empty.
            If MotivatorFeedbackPromptList.Count > 0 Then
                Dim myRandom As New Random
                Dim RandominList As Integer = myRandom.Next(0, MotivatorFeedbackPromptList.Count)
                PromptMSG = MotivatorFeedbackPromptList(RandominList).Replace("XX", Iteration) + PressSpaceToContinueMsg
            Else
                PromptMSG = PauseafterBlockPrompt.Replace("XX", Iteration) + PressSpaceToContinueMsg
            End If
            TypeofMSG = "Prompt"
            FirstTrial = True

        ElseIf MoveUpDownContinue = "Break" Then
            RepopulateUp = False
            If BreakPrompt_2 <> Nothing Then
                PromptMSG = BreakPrompt + vbCrLf + BreakPrompt_2 + PressSpaceToContinueMsg
            Else
                PromptMSG = BreakPrompt + PressSpaceToContinueMsg
            End If
            ' A timed break replaces the message with one that has no Space-key hint. It starts
            ' both the stopwatch and the timer, so the break is paced by them rather than by a key
            ' press.
            If BreakTime <> Nothing Then
                ' BreakTime is in seconds and is shown in minutes to one decimal: 90 s gives 1.5.
                Dim BreakTimeMinutes As Double = Math.Round(BreakTime / 60, 1)
                If BreakPrompt_2 <> Nothing Then
                    PromptMSG = BreakPrompt.Replace("XX", BreakTimeMinutes) + vbCrLf + BreakPrompt_2
                Else
                    PromptMSG = BreakPrompt.Replace("XX", BreakTimeMinutes)
                End If
                InBreak = True
                BreakStopWatch.Start()
                BreakTimer.Start()
            End If
            TypeofMSG = "Break"
            FirstTrial = True

        ElseIf MoveUpDownContinue = "BiofeedbackPrompt" Then
            ' Unlike the other prompt branches, this one and Self_Eval leave FirstTrial unchanged.
            RepopulateUp = False
            PromptMSG = BiofeedbackPromptMSG + PressSpaceToContinueMsg
            TypeofMSG = "Prompt"

        ElseIf MoveUpDownContinue = "Self_Eval" Then
            ' The self-evaluation message gets no Space-key hint, and TypeofMSG "Self_Eval" tells
            ' the later input handling which kind of message is showing.
            PromptMSG = Self_EvalMSG
            RepopulateUp = False
            TypeofMSG = "Self_Eval"
        End If

        ' UpdateLayout runs the layout pass now, so the new blue text is measured and arranged
        ' before the stimulus reloading below.
        TextBlock_Word.Text = PromptMSG
        TextBlock_Word.Foreground = Brushes.Blue
        TextBlock_Word.UpdateLayout()

        ' Outside probe mode the level is read again. Repopulation runs before LoadSentenceList,
        ' so the sentences are loaded after any refresh of the stimulus data.
        If ProbeTF = False Then
            GetLevel()
            If RepopulateUp = True Then
                PopulateStimulusDataSetbasedonComplexityLevel()
            End If
            LoadSentenceList()
        End If ' Probe False

        ' An empty message, including "" from an empty cell, shows nothing to wait on, so input
        ' continues immediately instead of waiting for the Space key.
        If PromptMSG = Nothing Then
            ContinueInput()
        End If
    End Sub

End Class
