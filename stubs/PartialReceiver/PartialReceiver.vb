' Stand-in for the service's web server, pcinfo-dev/PartialReceiver, on 127.0.0.1.
' Arguments: the port, the latest PcInfoReporter version and the release folder that PcInfoReporter.zip holds.
Imports System.Collections.Generic
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Text

''' <summary>
''' Answers one request at a time: get_version.php gives "no" for the latest version and the zip's
''' URL otherwise; the zip is packed afresh for each request; serials are held only in memory.
''' </summary>
Module PartialReceiver
    Sub Main(args As String())
        Dim path As String = "/pcinfo-dev/PartialReceiver/"
        Dim serials As New HashSet(Of String)
        Dim listener As New HttpListener()
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & path)
        listener.Start()
        Console.WriteLine("PartialReceiver listening on " & listener.Prefixes(0))
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim form = Web.HttpUtility.ParseQueryString(New StreamReader(context.Request.InputStream).ReadToEnd())
            Dim text As String = Nothing
            Dim body As Byte() = Nothing
            Select Case context.Request.Url.AbsolutePath.Substring(path.Length)
                Case "get_version.php"
                    text = If(form("version") = args(1), "no", New Uri(context.Request.Url, "PcInfoReporter.zip").ToString())
                Case "PcInfoReporter.zip"
                    Dim zipPath As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".zip")
                    ZipFile.CreateFromDirectory(args(2), zipPath)
                    body = File.ReadAllBytes(zipPath)
                    File.Delete(zipPath)
                Case "change_serial.php"
                    If form("change_serial") = "true" AndAlso serials.Contains(form("serial")) Then
                        text = "false"
                    Else
                        text = Guid.NewGuid().ToString("N")
                        serials.Add(text)
                    End If
                Case Else
                    context.Response.StatusCode = 404
            End Select
            If text IsNot Nothing Then body = Encoding.UTF8.GetBytes(text)
            If body IsNot Nothing Then context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
        Loop
    End Sub
End Module
