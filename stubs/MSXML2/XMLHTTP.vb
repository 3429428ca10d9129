' Stand-in for XMLHTTP of the Microsoft XML COM library (MSXML2), which cannot be had without COM: a synchronous request through System.Net.
Imports System.IO
Imports System.Net
Imports System.Text

''' <summary>
''' Sends synchronously through HttpWebRequest and ignores open's async argument, unlike MSXML2,
''' whose send returns at once when async is True.
''' </summary>
Public Class XMLHTTP
    Private request As HttpWebRequest
    Public status As Integer
    Public responseText As String

    Public Sub open(method As String, url As String, async As Boolean)
        request = CType(WebRequest.Create(url), HttpWebRequest)
        request.Method = method
    End Sub

    Public Sub setRequestHeader(name As String, value As String)
        Select Case name.ToLowerInvariant()
            Case "content-type"
                request.ContentType = value
            Case "content-length"
                request.ContentLength = CLng(value)
            Case "connection"
                request.KeepAlive = Not value.Equals("close", StringComparison.OrdinalIgnoreCase)
            Case Else
                request.Headers(name) = value
        End Select
    End Sub

    Public Sub send(body As String)
        Dim bytes As Byte() = Encoding.UTF8.GetBytes(body)
        Using stream As Stream = request.GetRequestStream()
            stream.Write(bytes, 0, bytes.Length)
        End Using
        Dim response As HttpWebResponse
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try
        status = CInt(response.StatusCode)
        Using reader As New StreamReader(response.GetResponseStream())
            responseText = reader.ReadToEnd()
        End Using
    End Sub
End Class
