' Stand-in for the outside services GarviLin.UniLibrary calls, which can't be had here: a Moodle
' site's web services (MoodleSite) and the suite's own portal, notification, message and
' report-sharing web API (PortalSite). One HttpListener on 127.0.0.1 serves them, from data files
' loaded at start and kept in memory.
' Run on its own: mono ServiceStandIn.exe PORT   (data files are read from the program's folder)
Imports System.Net

Public Class StandInServer
    Private ReadOnly mListener As New HttpListener
    Public ReadOnly Property Url As String
    Public ReadOnly Property Moodle As MoodleSite
    Public ReadOnly Property Portal As PortalSite
    ''' <summary>Each request's path and query, as a web server's access log keeps them.</summary>
    Public ReadOnly Property Requests As New Concurrent.ConcurrentQueue(Of String)

    Public Sub New(ByVal port As Integer, ByVal dataFolder As String)
        Url = "http://127.0.0.1:" & port
        Moodle = New MoodleSite(IO.Path.Combine(dataFolder, "moodle.json"))
        Portal = New PortalSite(IO.Path.Combine(dataFolder, "portal.json"))
        mListener.Prefixes.Add(Url & "/")
    End Sub

    Public Shared Sub Main(ByVal args() As String)
        Dim server As New StandInServer(If(args.Length > 0, CInt(args(0)), 8088), AppDomain.CurrentDomain.BaseDirectory)
        server.Start()
        Console.WriteLine("Stand-ins listening on " & server.Url)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Sub Start()
        mListener.Start()
        Dim loopThread As New Threading.Thread(
            Sub()
                While mListener.IsListening
                    Try
                        Dim context = mListener.GetContext()
                        Threading.ThreadPool.QueueUserWorkItem(Sub() Serve(context))
                    Catch ex As HttpListenerException
                    End Try
                End While
            End Sub) With {.IsBackground = True}
        loopThread.Start()
    End Sub

    Public Sub [Stop]()
        mListener.Stop()
    End Sub

    Private Sub Serve(ByVal context As HttpListenerContext)
        Dim request = context.Request
        Dim body As String
        Using reader As New IO.StreamReader(request.InputStream, Text.Encoding.UTF8)
            body = reader.ReadToEnd()
        End Using
        Dim raw = request.RawUrl
        Requests.Enqueue(raw)
        Dim query = ParseForm(If(raw.Contains("?"), raw.Substring(raw.IndexOf("?"c) + 1), ""))
        If (request.ContentType & "").StartsWith("application/x-www-form-urlencoded") Then
            For Each pair In ParseForm(body)
                query(pair.Key) = pair.Value
            Next
        End If
        Dim status = 200
        Dim reply As String
        SyncLock Me
            Try
                Select Case request.Url.AbsolutePath
                    Case "/login/token.php" : reply = Moodle.Login(query)
                    Case "/webservice/rest/server.php" : reply = Moodle.Execute(query)
                    Case Else
                        reply = If(Portal.Handle(request.Url.AbsolutePath, request.Headers, body, status), "Not found")
                        If reply = "Not found" Then status = 404
                End Select
            Catch ex As Exception
                ' Any exception thrown while handling a request is answered with HTTP 400 and its
                ' message as plain text, whereas Moodle's own token.php and REST server.php report
                ' errors with status 200 and a JSON error body.
                status = 400
                reply = ex.Message
            End Try
        End SyncLock
        Dim bytes = Text.Encoding.UTF8.GetBytes(reply)
        context.Response.StatusCode = status
        context.Response.ContentType = If(reply.StartsWith("{") OrElse reply.StartsWith("["), "application/json", "text/plain") & "; charset=utf-8"
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub

    Private Shared Function ParseForm(ByVal text As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        For Each part In text.Split("&"c).Where(Function(s) s <> "")
            Dim pair = part.Split({"="c}, 2)
            result(Uri.UnescapeDataString(pair(0).Replace("+", " "))) = If(pair.Length > 1, Uri.UnescapeDataString(pair(1).Replace("+", " ")), "")
        Next
        Return result
    End Function
End Class
