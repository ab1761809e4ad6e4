Imports System.Net
Imports System.Text
Imports System.IO

Public Class PHPSubmit

    ''' <summary>
    ''' The server reply comes back through ReturnString, which is left unchanged if anything fails.
    ''' Every exception is caught and shown here, so callers never see a throw.
    ''' </summary>
    Public Shared Sub Submit(ByVal postData As String, ByVal URL As String, ByRef ReturnString As String)
        Try


            ' Create a request using a URL that can receive a post.
            Dim request As HttpWebRequest = WebRequest.Create(URL)
            ' The body is sent as url-encoded form data, and ContentLength must match the UTF-8
            ' byte count written below.
            request.Method = "POST"

            ' Convert the POST data to a byte array.
            Dim byteArray As Byte() = Encoding.UTF8.GetBytes(postData)

            ' Set the ContentType property of the WebRequest.
            request.ContentType = "application/x-www-form-urlencoded"

            ' Set the ContentLength property of the WebRequest.
            request.ContentLength = byteArray.Length

            ' Get the request stream.
            Dim dataStream As Stream = request.GetRequestStream()

            ' Write the data to the request stream.
            dataStream.Write(byteArray, 0, byteArray.Length)

            ' Close the Stream object.
            dataStream.Close()

            ' Get the response.
            Dim response As HttpWebResponse = request.GetResponse()

            ' Get the stream containing content returned by the server.
            dataStream = response.GetResponseStream()

            ' Open the stream using a StreamReader for easy access.
            Dim reader As New StreamReader(dataStream)

            ' Read the content.
            Dim responseFromServer As String = reader.ReadToEnd()

            ReturnString = responseFromServer

            ' Clean up the streams.
            response.Close()
        Catch ex As Exception
            ' Shows the full exception text, including the stack trace.
            MsgBox(ex.ToString)
        End Try

    End Sub

End Class
