Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Xunit

''' <summary>
''' clsUpdate reads its list from a placeholder host; the default proxy is pointed at a listener on
''' this machine that answers every request with the list given.
''' </summary>
Public Class UpdateTests

    Private Shared Function CheckAgainst(status As String, list As String, version As String) As String
        ' Port 0 lets the system pick a free port, which is read back from LocalEndpoint below.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ' The server serves a single connection: it skips the request's header lines, then answers
        ' with the given status and list and closes.
        Dim server = Task.Run(
            Sub()
                Using client = listener.AcceptTcpClient(), stream = client.GetStream()
                    Dim reader As New IO.StreamReader(stream, Encoding.ASCII)
                    ' ReadLine gives Nothing at the end of the stream, and Visual Basic compares
                    ' Nothing equal to "", so the loop also ends on a closed connection.
                    Do While reader.ReadLine() <> ""
                    Loop
                    Dim body = Encoding.ASCII.GetBytes(list)
                    ' Content-Length counts the ASCII body's bytes, and Connection: close tells
                    ' the client to expect no further reply on this socket.
                    Dim head = Encoding.ASCII.GetBytes($"HTTP/1.1 {status}{vbCrLf}Content-Length: {body.Length}{vbCrLf}Connection: close{vbCrLf}{vbCrLf}")
                    stream.Write(head, 0, head.Length)
                    stream.Write(body, 0, body.Length)
                End Using
            End Sub)
        ' The default proxy is shared by the whole process, so it is put back in Finally even when
        ' CheckUpdate throws.
        Dim saved = WebRequest.DefaultWebProxy
        WebRequest.DefaultWebProxy = New WebProxy($"http://127.0.0.1:{CType(listener.LocalEndpoint, IPEndPoint).Port}/")
        Try
            Return clsUpdate.CheckUpdate("TmdbTvShowCheck", version)
        Finally
            WebRequest.DefaultWebProxy = saved
            ' The wait is capped at five seconds; stopping the listener afterwards ends an accept
            ' that is still blocked.
            server.Wait(5000)
            listener.Stop()
        End Try
    End Function

    <Fact>
    Public Sub NewerListedVersionIsReturnedWithPartsComparedAsNumbers()
        ' 1.10.0 counts as newer than 1.9.0 only when parts are compared as numbers (10 > 9), and
        ' the other program's line is skipped.
        Assert.Equal("1.10.0", CheckAgainst("200 OK", "Other 9.9.9" & vbCrLf & "TmdbTvShowCheck 1.10.0" & vbCrLf, "1.9.0"))
    End Sub

    ''' <summary>
    ''' An equal version, an older listed version, no line for this program, an HTTP error and an
    ''' unparsable list each give an empty string.
    ''' </summary>
    <Theory>
    <InlineData("200 OK", "TmdbTvShowCheck 1.2.0", "1.2.0")>
    <InlineData("200 OK", "TmdbTvShowCheck 1.9.0", "1.10.0")>
    <InlineData("200 OK", "Other 2.0.0", "1.2.0")>
    <InlineData("404 Not Found", "", "1.2.0")>
    <InlineData("200 OK", "not-a-list", "1.2.0")>
    Public Sub NoUpdateGivesEmpty(status As String, list As String, version As String)
        Assert.Equal("", CheckAgainst(status, list, version))
    End Sub

End Class
