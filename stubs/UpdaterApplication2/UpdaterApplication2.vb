' Stand-in for UpdaterApplication2.exe, the program's updater, which cannot be had here. The
' program copies it into its data folder, beside the version.xml that it wrote there, and starts
' it. This reads SetupFileLocation and URL from that version.xml and downloads the URL to
' SetupFileLocation; it does not run the download.
'
' UpdaterApplication2 [version.xml]   (the version.xml beside this program unless given)
Imports System.Data

Module UpdaterApplication2

    Function Main(args As String()) As Integer
        Dim VersionFile As String = If(args.Length > 0, args(0), IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "version.xml"))
        Dim Versions As New DataSet
        Versions.ReadXml(VersionFile, XmlReadMode.ReadSchema)
        Dim SetupFileLocation As String = Nothing
        Dim URL As String = Nothing
        For Each Row As DataRow In Versions.Tables(0).Rows
            If Row("Var1").ToString = "SetupFileLocation" Then SetupFileLocation = Row("Var2").ToString
            If Row("Var1").ToString = "URL" Then URL = Row("Var2").ToString
        Next
        Console.WriteLine("Downloading " & URL & " to " & SetupFileLocation)
        Using Client As New Net.WebClient
            Client.DownloadFile(URL, SetupFileLocation)
        End Using
        Console.WriteLine("Done")
        Return 0
    End Function
End Module
