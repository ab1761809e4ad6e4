Imports System.Windows
Imports System.Windows.Input

Partial Public Class StimulusWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Read only by KeyPress: outside a break the Space key advances trials, and inside a break
    ''' only the S key does.
    ''' </summary>
    Private InBreak As Boolean
    ''' <summary>
    ''' -99 marks that no baseline height is set yet; the first non-zero ActualHeight becomes the
    ''' baseline, and all later scaling is relative to it.
    ''' </summary>
    Private InitialHeight As Integer = -99
    ''' <summary>
    ''' Zero disables the trial-count warning on closing; a positive value makes an early close name
    ''' the count in its prompt.
    ''' </summary>
    Private Trials_WarningMSG As Integer
    Private LoadingWindow As New LoadingWindow
    ''' <summary>
    ''' A response time is read from this watch as total elapsed seconds when a 0, 1 or 5 answer is
    ''' recorded.
    ''' </summary>
    Friend WithEvents SessionStopWatch As New Stopwatch

    Private Sub StimulusWindow_Initialized(sender As Object, e As EventArgs)
        'show Loading Window
        LoadingWindow.Show()
    End Sub
    Private Sub StimulusWindow_SizeChanged(sender As Object, e As System.Windows.SizeChangedEventArgs)
        'Proportionally adjusts the size of the TextBlock_Word based on the proportional change of the window size. 
        'Font sizes of buttons are set by styles, and positions are set to deltas.
        If Me.ActualHeight = 0.0 Then Exit Sub
        If InitialHeight = -99 Then InitialHeight = CInt(ActualHeight)

        ' For example, a baseline of 600 and a height of 900 give 1.5, so the word font is 90, the
        ' auxiliary font is 54 and the image is 429 high. A height of 240 gives 0.4, so the fonts
        ' drop to the fixed 28 and 18 while the image still scales to 114.4.
        Dim ChangeFactor As Decimal = CDec((Me.ActualHeight) / (InitialHeight))
        If CDbl(ChangeFactor) > 0.5 Then
            Dim TextBlockWordFontSize As Integer = CInt(60D * ChangeFactor)
            Dim LabelAuxMSGFontSize As Integer = CInt(36D * ChangeFactor)

            TextBlock_Word.FontSize = TextBlockWordFontSize
            Label_Aux_MSG.FontSize = LabelAuxMSGFontSize
        Else
            TextBlock_Word.FontSize = 28
            Label_Aux_MSG.FontSize = 18
        End If

        Image1.Height = CDbl(286D * ChangeFactor)
        Dim TBCuePromptLocation As Thickness = New Thickness() ' position of cue prompt
        ' Only the top margin is set, so the word sits directly below the image and its other
        ' margins are 0.
        TBCuePromptLocation.Top = Image1.Height 'This is where the LBLCuePrompt gets placed
        TextBlock_Word.Margin = TBCuePromptLocation

    End Sub
    ''' <summary>
    ''' Any other key leaves Keypressed as Nothing; KeyPress then matches no key name, but its
    ''' end-of-trials branch still closes the window, because that branch does not test the key.
    ''' </summary>
    Private Sub StimulusWindow_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs)
        'handles the key press event.
        Dim Keypressed As String
        If e.Key = System.Windows.Input.Key.Escape Then Keypressed = "Escape"
        If e.Key = System.Windows.Input.Key.E Then Keypressed = "E"
        If e.Key = System.Windows.Input.Key.Space Then Keypressed = "Space"
        If e.Key = System.Windows.Input.Key.S Then Keypressed = "S"
        If e.Key = Key.D0 Or e.Key = Key.NumPad0 Then Keypressed = "0"
        If e.Key = Key.D5 Or e.Key = Key.NumPad5 Then Keypressed = "5"
        If e.Key = Key.D1 Or e.Key = Key.NumPad1 Then Keypressed = "1"
        KeyPress(Keypressed)
    End Sub

    ''' <summary>
    ''' Escape and E act in every mode. The remaining keys are routed by FirstTrial: only Space or S
    ''' apply while it is set, and only 0, 1 or 5 apply once it is not.
    ''' </summary>
    Sub KeyPress(KeyPressed As String)
        'terminate program
        If KeyPressed = "Escape" Then Me.Close()

        'Enter or leave Examiner Mode
        If KeyPressed = "E" Then
            If ExaminerMode = True Then
                ExaminerMode = False
            ElseIf ExaminerMode = False Then
                ExaminerMode = True
            End If
            ExaminerModeOnOff()
        End If

        ' At Iteration -1 the first Space raises Iteration to 0 before calling Input; at 0, Space
        ' calls Input without changing Iteration.
        If FirstTrial Then 'show first trial (iteration=0) using input.  This is a bit convoluted.
            If Iteration <= 0 And KeyPressed = "Space" Then
                If Iteration = -1 Then
                    Iteration += 1
                    Input()
                ElseIf Iteration = 0 Then
                    Input()
                End If
            ElseIf EndTrialsTF And AnyKey = True Then 'terminate program if all trials completed
                Close()
            ElseIf Iteration > 0 And KeyPressed = "Space" And InBreak = False Then 'normal input   
                Input()
            ElseIf Iteration > 0 And KeyPressed = "S" And InBreak = True Then
                Input() 'terminate program if break and key serves as end of break signal
            End If
        Else

            ' An answer counts only while a word is shown. Without a self-evaluation prompt it
            ' sets Response and the time; with one it sets only Self_Eval_Response.
            If KeyPressed = "0" Then
                'activate if the number of response choices is 2 or 3
                If TextBlock_Word.Text <> "" Then
                    If SelfEvalMSGPrompt = False Then
                        Response = CStr(0) ' first code applies if self-evaluation is not required
                        TimeElapsed = CDec(SessionStopWatch.Elapsed.TotalSeconds)
                    Else
                        Self_Eval_Response = CStr(0) 'second code applies if self-evaluation is required
                    End If
                    If RepresentTrials <> 0 Then
                        ' A string equal to Nothing includes "", so an empty CompoundResponse
                        ' starts a new list. For example, answering 0 and then 1 builds "0;1".
                        If CompoundResponse <> Nothing Then
                            CompoundResponse = CompoundResponse & ";" & Response 'continue to append response
                            TrialRepresentationsCompleted = True
                        Else
                            CompoundResponse = Response
                            TrialRepresentationsCompleted = False
                        End If    'CompoundResponse
                    End If
                    Input()
                End If

            End If

            If KeyPressed = "1" Then
                If TextBlock_Word.Text <> "" Then
                    If SelfEvalMSGPrompt = False Then
                        Response = CStr(1)
                        TimeElapsed = CDec(SessionStopWatch.Elapsed.TotalSeconds)
                    Else
                        Self_Eval_Response = CStr(1)
                    End If
                    If RepresentTrials <> 0 Then
                        If CompoundResponse <> Nothing Then
                            CompoundResponse = CompoundResponse & ";" & Response 'continue to append response
                            TrialRepresentationsCompleted = True
                        Else
                            CompoundResponse = Response
                            TrialRepresentationsCompleted = True
                        End If    'CompoundResponse
                    End If 'represent trials
                    Input()
                End If
            End If

            If KeyPressed = "5" Then

                Dim Scoring As String = ""
                ' The Scoring value is looked up from the session types file on every press of 5.
                ' The 0.5 answer is not added to CompoundResponse, and CStr formats it with the
                ' current culture's decimal separator.
                My.Application.GetinfoFromSessionTypesFile("Short Name", SessionType, "Scoring", Scoring)
                If Scoring = "Ternary" Then
                    If TextBlock_Word.Text <> "" Then
                        If SelfEvalMSGPrompt = False Then
                            Response = CStr(0.5)
                            TimeElapsed = CDec(SessionStopWatch.Elapsed.TotalSeconds)
                        Else
                            Self_Eval_Response = CStr(0.5)
                        End If
                        Input()
                    End If
                End If
            End If
        End If
    End Sub
    Private Sub StimulusWindow_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)
        'handles exit
        If EndTrialsTF Then Exit Sub
        If SimulatedRunTF = True Then
            SimulatedRunTF = False
        End If
        System.Windows.Forms.Cursor.Show()

        ' Declared without a type, so the Forms DialogResult is compared late-bound with the WPF
        ' MessageBoxResult; both enums give Yes the value 6 and No the value 7.
        Dim ExitAnswer
        If Trials_WarningMSG <> 0 Then
            If Iteration < Trials_WarningMSG Then
                ExitAnswer = System.Windows.Forms.MessageBox.Show("You have not yet completed " & Trials_WarningMSG & " trials." & ControlChars.NewLine + " Are you sure you want to exit?", "Exit?", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question)
            Else  'IF Iteration >= Trials_WarningMSG 'Allow for skipped tests as data present in array
                ExitAnswer = System.Windows.Forms.MessageBox.Show("Are you sure that you want to exit?", "Exit?", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question)
            End If
        Else  'IF TRIALS_WARNING = 0
            ExitAnswer = System.Windows.Forms.MessageBox.Show("Are you sure that you want to exit?", "Exit?", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question)
        End If

        If ExitAnswer = MessageBoxResult.Yes Then
            Dim WriteAnswer As System.Windows.Forms.DialogResult = System.Windows.Forms.MessageBox.Show("Do you want to write to the client results file?", "Write Data?", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question)
            If WriteAnswer = System.Windows.Forms.DialogResult.Yes Then
                ' When DataWritten is False and at least one iteration has run, row Iteration - 1
                ' of the first output table is removed before OutputData is called.
                If Iteration > 0 Then
                    If DataWritten = False Then
                        My.Application.OutputDataSet.Tables(0).Rows.RemoveAt(Iteration - 1)
                    End If
                End If
                OutputData()
            End If

        ElseIf ExitAnswer = MessageBoxResult.No Then
            ' Any failure reading the FullScreen setting is ignored, so cancelling the close still
            ' succeeds.
            Try
                If My.Settings.FullScreen = True Then
                    System.Windows.Forms.Cursor.Hide()
                End If
            Catch ex As Exception
            End Try
            Me.Focus()
            ' Cancelling keeps the window open and the session running.
            e.Cancel = True
            Exit Sub
        End If

    End Sub
    ''' <summary>
    ''' Runs after every close that was not cancelled: it stops SessionTimer and brings back the
    ''' main window.
    ''' </summary>
    Private Sub StimulusWindow_Closed(sender As Object, e As EventArgs)
        SessionTimer.Stop()
        ' The main window was hidden by Run.
        Application.MainWindow.Show()
    End Sub

    Private Sub StimulusWindow_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)

    End Sub
End Class
