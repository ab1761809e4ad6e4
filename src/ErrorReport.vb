Option Explicit On

Imports System.Windows



Partial Public Class ErrorReport


    ''' <summary>
    ''' Writes the local log first, then asks whether to send a report, and ends the process through
    ''' the End statement whatever the answer or the outcome of sending.
    ''' </summary>
    Public Shared Sub GenerateReport(ByVal FullMessage As String, ByVal ErrorSummary As String, ByVal URL As String, ByVal LineNumber As String)
        ' Write error to text file
        TextfileErrorReport(ErrorSummary, "Line Number:" & LineNumber, FullMessage)

        ' Ask if user wants to submit the error
        Dim Answer As MsgBoxResult = 0
        Answer = MessageBox.Show(My.Application.Info.ProductName + " has encountered an error and needs to close." & vbNewLine &
                                  "Press 'Yes' to report this error." & vbNewLine & vbNewLine &
                                  "Error: " + ErrorSummary,
                                                    My.Application.Info.ProductName,
                                                                    MessageBoxButton.YesNo,
                                                                                        MessageBoxImage.Exclamation)

        ' MessageBox.Show returns a MessageBoxResult. The comparison against MsgBoxResult.Yes
        ' holds because both enums use the same value for Yes.
        If Answer = MsgBoxResult.Yes Then
            Try
                Dim ReturnMessage As String

                ' Builds a form body with two url-encoded fields, Program and Msg. Msg carries the
                ' title, version, OS name and OS version ahead of the original message.
                FullMessage = "Program=" + System.Net.WebUtility.UrlEncode(My.Application.Info.ProductName) + "&Msg=" + System.Net.WebUtility.UrlEncode(My.Application.Info.Title + " " + My.Application.Info.Version.ToString + " - " + My.Computer.Info.OSFullName + " - " + My.Computer.Info.OSVersion + " - " + FullMessage)
                PHPSubmit.Submit(FullMessage, URL, ReturnMessage)

            Catch ex As Exception
                ' Submit catches and shows its own request errors, so this only covers failures
                ' while building the message.
                MsgBox("Could not send error report.", MsgBoxStyle.Exclamation)
            End Try
        End If


        End

    End Sub

    ''' <summary>
    ''' Any failure while writing the log is swallowed, so the crash prompt still appears.
    ''' </summary>
    Public Shared Sub TextfileErrorReport(ByVal ErrorMessage As String, ByVal LineNumber As String, ByVal ErrorFullMessage As String)
        Try
            CreateText(My.Application.AppDataPath + "CPT_error_report.txt", My.Application.Info.Title + " " + My.Application.Info.Version.ToString + " - " +
           ErrorMessage &
            " Line Number: " + LineNumber +
            "OS: " + My.Computer.Info.OSFullName & "      " &
            "Error Message: " &
           ErrorFullMessage)

        Catch ex As Exception
            ' Do nothing.
        End Try
    End Sub

    ''' <summary>
    ''' Writes Text as the whole content of the file at FilePath, replacing any earlier report.
    ''' </summary>
    Public Shared Sub CreateText(ByVal FilePath As String, ByVal Text As String)
        My.Computer.FileSystem.WriteAllText(FilePath, Text, False)
    End Sub

End Class
