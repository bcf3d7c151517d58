' Sends repeated HTTP GET requests to one URL and reports their round-trip times. Main takes the
' target from the first argument and reads the -u, -p, -n and -t options through Arguments. It
' then calls PingHttpHost once per requested ping. Each successful time goes into a NumberList,
' which supplies the minimum, maximum and average printed at the end. PingHttpHost returns -1 for
' any caught failure, and Main drops those values. With no arguments, only the usage text is
' printed.
Imports System.Net
Imports System.Net.Sockets

Module Module1

    Sub Main(ByVal args() As String)
        Dim Times As New NumberList()
        ' Defaults used when -n or -t is absent: four requests, and a 30000 ms timeout per
        ' request.
        Dim TimesCount As Integer = 4
        Dim Timeout As Integer = 30000

        Console.WriteLine()

        Select Case args.Length
            Case 0
                ShowHelp()
            Case Else
                ' Parse command line parameters
                Dim params As Arguments = New Arguments(args)
                ' The target is always taken from the first argument, whatever options follow it.
                Dim Address As String = args(0)
                Dim User As String = String.Empty
                Dim Pass As String = String.Empty
                Dim a As Integer

                If (Not Address.StartsWith("http")) Then Address = "http://" & Address


                ' Check username/password
                If Not params("u") Is Nothing Then User = params("u")
                If Not params("p") Is Nothing Then Pass = params("p")
                If Not params("n") Is Nothing Then TimesCount = CInt(params("n"))
                If Not params("t") Is Nothing Then Timeout = CInt(params("t"))

                Console.WriteLine("Pinging " & Address & " " & TimesCount.ToString & " times:")

                ' Loop for TimesCount 
                For a = 1 To TimesCount
                    ' A failed request returns -1 and is left out, so it lowers neither the minimum nor the average.
                    Dim ms As Int32 = PingHttpHost(Address, User, Pass, Timeout)
                    If ms <> -1 Then Times.Add(ms)
                Next

                Console.WriteLine()
                Console.WriteLine("Approximate round trip times in milli-seconds:")
                ' If every request failed, NumberList reports -1 for all three figures.
                Console.WriteLine(" Minimum: " & Times.Minimum & "ms, Maximum: " & Times.Maximum & "ms, Average: " & Times.Average & "ms")
                Console.WriteLine()
        End Select
    End Sub

    Private Function PingHttpHost(ByVal host As String, ByVal user As String, ByVal password As String, ByVal timeout As Int32) As Int32
        Dim ms As Int32 = -1
        Dim startTime As DateTime = DateTime.Now
        Dim request As HttpWebRequest = CType(WebRequest.Create(host), HttpWebRequest)

        request.Method = "GET"
        ' HttpWebRequest.Timeout is in milliseconds and limits the wait in GetResponse.
        request.Timeout = timeout
        request.UserAgent = "httpping/v1"
        request.AllowAutoRedirect = True
        request.MaximumAutomaticRedirections = 5

        ' Credentials are attached only when both a username and a password were given; either one
        ' alone is ignored.
        If Not (user = String.Empty) AndAlso Not (password = String.Empty) Then request.Credentials = New NetworkCredential(user, password)

        Try
            Dim response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
            Dim stopTime As DateTime = DateTime.Now
            ' The measured time spans the whole GetResponse call, including connecting and
            ' following up to five redirects, but not reading the body.
            Dim t As TimeSpan = stopTime.Subtract(startTime)

            ' CInt rounds to the nearest integer, so a TotalMilliseconds of 12.6 gives 13.
            ms = CInt(t.TotalMilliseconds)
            ' ContentLength is -1 when the response has no Content-Length header.
            Console.WriteLine(" Reply with status-code: " & CInt(response.StatusCode) & " time=" & ms & "ms, content-length=" & response.ContentLength)

            'Close the response stream, and the response object
            response.Close()
        Catch ex As TimeoutException
            Console.WriteLine(" Timeout for: " & host)
        Catch ex As SocketException
            Console.WriteLine(" SocketException for: " & host)
        Catch ex As UnauthorizedAccessException
            Console.WriteLine(" Unauthorized to access: " & host)
        Catch ex As WebException
            ' GetResponse also reports timeouts and error status codes such as 404 or 401 as
            ' WebException. An error status carries its response, which is closed to free the connection.
            If Not ex.Response Is Nothing Then ex.Response.Close()
            Console.WriteLine(" Unable to connect to: " & host)
        Catch ex As Exception
            Console.WriteLine(" Unknown error: " & host)
        End Try

        ' Stays -1 when any error was caught.
        Return ms
    End Function

    Private Sub ShowHelp()
        ' Shown only when Main receives no arguments.
        Console.WriteLine("Usage: httpping target_url [-u username] [-p password] [-t timeout] [-n count]")
        Console.WriteLine()
        Console.WriteLine("Options:")
        Console.WriteLine(vbTab & "-u" & vbTab & vbTab & "Specify username to authenticate.")
        Console.WriteLine(vbTab & vbTab & vbTab & "Required password as well.")
        Console.WriteLine(vbTab & "-p" & vbTab & vbTab & "Specify password to authenticate.")
        Console.WriteLine(vbTab & vbTab & vbTab & "Required username as well.")
        Console.WriteLine(vbTab & "-t" & vbTab & vbTab & "Specify timeout in milliseconds.")
        Console.WriteLine(vbTab & "-n" & vbTab & vbTab & "Number of requests to send. Default = 4.")
        Console.WriteLine()
    End Sub

End Module
