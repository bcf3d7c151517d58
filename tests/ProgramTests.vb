' Runs Module1.Main as the program does, with its console output captured, against a server on
' 127.0.0.1. All tests that swap Console's output stay in this class, so that none run in parallel.
Public Class ProgramTests
    <Fact>
    Public Sub NoArgumentsPrintsHelp()
        Dim output = Run()
        ' With no arguments Main prints only the usage text, and the missing "Pinging" line shows
        ' that no request was made.
        Assert.Contains("Usage: httpping target_url [-u username] [-p password] [-t timeout] [-n count]", output)
        Assert.Contains("Number of requests to send. Default = 4.", output)
        Assert.DoesNotContain("Pinging", output)
    End Sub

    <Fact>
    Public Sub PingsCountTimesAndPrintsSummary()
        Using server As New TestServer(Sub(context) Reply(context, 200, "pong"))
            Dim output = Run(server.Url, "-n", "2")
            Assert.Contains("Pinging http://" & server.Url & " 2 times:", output)
            ' Each reply line gives the status and the body length: "pong" is four ASCII bytes,
            ' hence content-length=4.
            Assert.Equal(2, Regex.Matches(output, " Reply with status-code: 200 time=\d+ms, content-length=4").Count)
            Assert.Matches(" Minimum: \d+ms, Maximum: \d+ms, Average: \d+ms", output)
            Assert.Equal(2, server.Requests)
            ' Without -n the default of four pings applies, so the server's count goes from 2 to 2
            ' + 4 = 6.
            Assert.Contains(" 4 times:", Run(server.Url))
            Assert.Equal(6, server.Requests)
        End Using
    End Sub

    <Fact>
    Public Sub SendsCredentialsOnlyWithUserAndPassword()
        Using server As New TestServer(Sub(context)
                                           ' Only this one Basic header is accepted; any other
                                           ' request gets a 401 with a WWW-Authenticate challenge,
                                           ' which is what leads a client holding credentials to
                                           ' send them on a second request.
                                           If context.Request.Headers("Authorization") = "Basic Ym9iOnNlY3JldA==" Then
                                               Reply(context, 200, "")
                                           Else
                                               context.Response.AddHeader("WWW-Authenticate", "Basic realm=""test""")
                                               Reply(context, 401, "")
                                           End If
                                       End Sub)
            Assert.Contains(" Reply with status-code: 200 ", Run(server.Url, "-u", "bob", "-p", "secret", "-n", "1"))
            Assert.Contains(" Unable to connect to: http://" & server.Url, Run(server.Url, "-u", "bob", "-n", "1"))
            ' Two requests answer the challenge with credentials; -u alone makes one, with none to retry.
            Assert.Equal(3, server.Requests)
        End Using
    End Sub

    <Fact>
    Public Sub ErrorStatusAndClosedPortCannotConnect()
        Using server As New TestServer(Sub(context) Reply(context, 404, "missing"))
            Dim output = Run(server.Url, "-n", "2")
            ' A 404 counts as a failure, not a reply, and Regex.Escape stops the dots in the
            ' address from matching any character.
            Assert.Equal(2, Regex.Matches(output, " Unable to connect to: http://" & Regex.Escape(server.Url)).Count)
            Assert.DoesNotContain("Reply with", output)
        End Using
        ' FreePort stops its probe before returning, so nothing listens on this port and the
        ' connection is refused.
        Dim closed = "127.0.0.1:" & TestServer.FreePort() & "/"
        Assert.Contains(" Unable to connect to: http://" & closed, Run(closed, "-n", "1"))
        ' A failed request is left out of the times: a 404, then a reply after 100 ms.
        Dim served = 0
        Using server As New TestServer(Sub(context)
                                           served += 1
                                           If served = 2 Then Threading.Thread.Sleep(100)
                                           Reply(context, If(served = 1, 404, 200), "")
                                       End Sub)
            Dim summary = Regex.Match(Run(server.Url, "-n", "2"), " Minimum: (\d+)ms, Maximum: \d+ms, Average: (\d+)ms")
            ' Both bounds rely on the 404 being excluded: had its near-instant time counted, the
            ' minimum would fall under 100 and the average to about half the slow reply's time.
            Assert.InRange(CInt(summary.Groups(1).Value), 100, Integer.MaxValue)
            Assert.InRange(CInt(summary.Groups(2).Value), 100, Integer.MaxValue)
        End Using
    End Sub

    <Fact>
    Public Sub TimeoutEndsASlowRequest()
        Using server As New TestServer(Sub(context)
                                           Threading.Thread.Sleep(1000)
                                           Reply(context, 200, "late")
                                       End Sub)
            ' The 200 ms timeout ends before the 1000 ms sleep, and the 5000 ms run still succeeds
            ' even though the server first finishes the abandoned request, because its loop serves
            ' one request at a time.
            Assert.Contains(" Unable to connect to: http://" & server.Url, Run(server.Url, "-n", "1", "-t", "200"))
            Assert.Contains(" Reply with status-code: 200 ", Run(server.Url, "-n", "1", "-t", "5000"))
        End Using
    End Sub

    ''' <summary>
    ''' ASCII gives one byte per character, so ContentLength64 matches the body, and it is set
    ''' before the first write because the headers are sent with it.
    ''' </summary>
    Private Shared Sub Reply(context As HttpListenerContext, status As Integer, body As String)
        Dim bytes = Text.Encoding.ASCII.GetBytes(body)
        context.Response.StatusCode = status
        context.Response.ContentLength64 = bytes.Length
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
    End Sub

    Private Shared Function Run(ParamArray args() As String) As String
        ' Restoring the original writer in Finally means a throwing Main cannot leave later tests
        ' writing into this StringWriter.
        Dim original = Console.Out
        Dim output As New StringWriter()
        Console.SetOut(output)
        Try
            Module1.Main(args)
        Finally
            Console.SetOut(original)
        End Try
        Return output.ToString()
    End Function
End Class

' An HTTP server on 127.0.0.1 at a free port that answers each request with the given handler.
Friend Class TestServer : Implements IDisposable
    Public ReadOnly Url As String = "127.0.0.1:" & FreePort() & "/"
    Public Requests As Integer
    Private ReadOnly Listener As New HttpListener()

    Sub New(handler As Action(Of HttpListenerContext))
        Listener.Prefixes.Add("http://" & Url)
        Listener.Start()
        ' A single background loop accepts and answers requests in turn, so a slow handler delays
        ' the next request instead of running beside it.
        Task.Run(Sub()
                     While Listener.IsListening
                         Try
                             Dim context = Listener.GetContext()
                             ' The count is taken before the handler runs, so a request whose
                             ' handler throws still counts, and Interlocked is used because the
                             ' tests read it from another thread.
                             Threading.Interlocked.Increment(Requests)
                             handler(context)
                             context.Response.Close()
                         Catch ex As Exception
                             ' A client that timed out, or the listener closing; the loop ends once it stops listening.
                         End Try
                     End While
                 End Sub)
    End Sub

    Public Shared Function FreePort() As Integer
        ' Port 0 asks the system for any free port, which is read back from LocalEndpoint.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing makes the pending GetContext throw; the catch swallows it, and the loop ends
        ' because IsListening is now false.
        Listener.Close()
    End Sub
End Class
