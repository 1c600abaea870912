Imports System.Net
Imports System.Data.Odbc

''' <summary>A loopback HTTP server that serves the test's own pages by path, and notes each request as "METHOD path body".</summary>
Public NotInheritable Class WebServer
    Implements IDisposable
    ''' <summary>
    ''' Only this class reads and closes it, and closing it in Dispose ends the Serve loop.
    ''' </summary>
    Private ReadOnly moListener As New HttpListener()
    ''' <summary>
    ''' Set only in proxy mode, so Dispose can undo the default proxy.
    ''' </summary>
    Private moProxy As WebProxy
    ''' <summary>
    ''' Keyed by the absolute path, without the query string.
    ''' </summary>
    Public ReadOnly Pages As New Dictionary(Of String, String)
    ''' <summary>
    ''' Written from the listener's callback threads, so additions are locked.
    ''' </summary>
    Public ReadOnly Requests As New List(Of String)
    Public ReadOnly Url As String

    ''' <summary>With lbProxy it also takes requests for any host, as a proxy, and becomes the run's HTTP proxy until disposed.</summary>
    Public Sub New(Optional lbProxy As Boolean = False)
        ' Binding port 0 lets the system choose a free loopback port. The probe is released so the
        ' listener can take that port.
        Dim loProbe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        loProbe.Start()
        Url = "http://127.0.0.1:" & CType(loProbe.LocalEndpoint, IPEndPoint).Port & "/"
        loProbe.Stop()
        ' In proxy mode the "+" host makes the listener accept requests for any host name on that
        ' port.
        moListener.Prefixes.Add(If(lbProxy, Url.Replace("127.0.0.1", "+"), Url))
        moListener.Start()
        If lbProxy Then
            ' The second argument, True, makes local addresses bypass the proxy.
            moProxy = New WebProxy(Url, True)
            WebRequest.DefaultWebProxy = moProxy
        End If
        ' Starts the accept loop. Each Serve call arms the next wait.
        moListener.BeginGetContext(AddressOf Serve, Nothing)
    End Sub

    Private Sub Serve(loResult As IAsyncResult)
        Dim loContext As HttpListenerContext
        Try
            ' EndGetContext throws once the listener is closed, which ends the loop.
            loContext = moListener.EndGetContext(loResult)
        Catch
            Return
        End Try
        ' The next wait is armed before this request is handled, so requests can overlap.
        moListener.BeginGetContext(AddressOf Serve, Nothing)
        Dim lsBody = New IO.StreamReader(loContext.Request.InputStream).ReadToEnd()
        Dim lsPath = loContext.Request.Url.AbsolutePath
        SyncLock Requests
            ' Local requests are noted by path and query, proxied ones by full URL. The body
            ' follows a space, as in "POST /rates day=1"; an empty body leaves a trailing space.
            Requests.Add(loContext.Request.HttpMethod & " " & If(loContext.Request.Url.Host = "127.0.0.1", loContext.Request.Url.PathAndQuery, loContext.Request.Url.ToString()) & " " & lsBody)
        End SyncLock
        Dim lsPage As String = Nothing
        ' Unknown paths get 404 with the body "not found".
        loContext.Response.StatusCode = If(Pages.TryGetValue(lsPath, lsPage), 200, 404)
        Dim laBytes = Text.Encoding.UTF8.GetBytes(If(lsPage, "not found"))
        ' Pages whose text starts with "{" after leading spaces are served as JSON, and all others
        ' as UTF-8 HTML.
        loContext.Response.ContentType = If(lsPage IsNot Nothing AndAlso lsPage.TrimStart().StartsWith("{"), "application/json", "text/html; charset=utf-8")
        loContext.Response.OutputStream.Write(laBytes, 0, laBytes.Length)
        loContext.Response.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The default proxy is reset only while it is still this server's.
        If moProxy IsNot Nothing AndAlso WebRequest.DefaultWebProxy Is moProxy Then WebRequest.DefaultWebProxy = Nothing
        moListener.Close()
    End Sub
End Class

''' <summary>An SQLite database that the test makes with its own SQL, reached through the SQLite ODBC driver.</summary>
Public NotInheritable Class Database
    ''' <summary>
    ''' Creates sales with three rows; West has NULL amount and day. It returns the connection
    ''' string. Calling it twice with the same name in one Home fails at CREATE TABLE.
    ''' </summary>
    Public Shared Function Make(lsName As String) As String
        Dim lsFile = Path.Combine(Host.Home, lsName)
        Dim lsConnection = "Driver=SQLite3;Database=" & lsFile
        Using loOdbc As New OdbcConnection(lsConnection)
            loOdbc.Open()
            For Each lsSql In {"CREATE TABLE sales (region TEXT, amount REAL, day DATE)",
                               "INSERT INTO sales VALUES ('North', 10.5, '2024-01-05'), ('South', 20, '2024-02-29'), ('West', NULL, NULL)"}
                Using loCommand As New OdbcCommand(lsSql, loOdbc)
                    loCommand.ExecuteNonQuery()
                End Using
            Next
        End Using
        Return lsConnection
    End Function

    ''' <summary>
    ''' Each row is joined with "|", for example "Ann|30". NULL values come back as DBNull, whose
    ''' ToString is "".
    ''' </summary>
    Public Shared Function Query(lsConnection As String, lsSql As String) As List(Of String)
        Dim loRows As New List(Of String)
        Using loOdbc As New OdbcConnection(lsConnection), loCommand As New OdbcCommand(lsSql, loOdbc)
            loOdbc.Open()
            Using loReader = loCommand.ExecuteReader()
                While loReader.Read()
                    loRows.Add(String.Join("|", Enumerable.Range(0, loReader.FieldCount).Select(Function(i) loReader.GetValue(i).ToString())))
                End While
            End Using
        End Using
        Return loRows
    End Function
End Class

''' <summary>A loopback FTP server (Debian's pyftpdlib) with user "u", password "p", writing under Root; its login takes liLoginSeconds.</summary>
Public NotInheritable Class FtpServer
    Implements IDisposable
    Private ReadOnly moProcess As Diagnostics.Process
    ''' <summary>
    ''' A new directory name for each instance keeps servers apart.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "evsania-ftp-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Port As Integer

    Public Sub New(Optional liLoginSeconds As Integer = 0)
        ' Creates Root together with its "up" subdirectory.
        Directory.CreateDirectory(Path.Combine(Root, "up"))
        Dim loProbe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        loProbe.Start()
        Port = CType(loProbe.LocalEndpoint, IPEndPoint).Port
        loProbe.Stop()
        ' A Python one-liner subclasses the FTP handler so the PASS command sleeps liLoginSeconds
        ' before the normal login. Indexing the tuple with [1] returns the login's result. perm
        ' sets the user's permissions under Root.
        Dim lsServer = "import time;from pyftpdlib.authorizers import DummyAuthorizer;from pyftpdlib.handlers import FTPHandler;from pyftpdlib.servers import FTPServer;" &
            "H=type('H',(FTPHandler,),{'ftp_PASS':lambda s,l:(time.sleep(" & liLoginSeconds & "),FTPHandler.ftp_PASS(s,l))[1]});H.authorizer=DummyAuthorizer();" &
            "H.authorizer.add_user('u','p','" & Root & "',perm='elradfmwMT');FTPServer(('127.0.0.1'," & Port & "),H).serve_forever()"
        ' python3 runs the one-liner with its output redirected.
        moProcess = Diagnostics.Process.Start(New ProcessStartInfo("/usr/bin/python3", "-c """ & lsServer & """") With {.UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True})
        ' Polls up to 50 times, 100 ms apart, until the port accepts a connection. If it never
        ' does, the constructor still returns.
        For liTry = 1 To 50
            Try
                Using loClient As New Sockets.TcpClient("127.0.0.1", Port)
                    Exit For
                End Using
            Catch
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        moProcess.Kill()
    End Sub
End Class

''' <summary>Waits up to five seconds for what a program started in the background leaves.</summary>
Public NotInheritable Class Eventually
    ''' <summary>
    ''' Polls 50 times, 100 ms apart, for a non-empty file containing lsUntil; the empty default
    ''' accepts any text. It returns "" after about five seconds.
    ''' </summary>
    Public Shared Function FileText(lsFile As String, Optional lsUntil As String = "") As String
        For liTry = 1 To 50
            If File.Exists(lsFile) AndAlso New FileInfo(lsFile).Length > 0 AndAlso File.ReadAllText(lsFile).Contains(lsUntil) Then Return File.ReadAllText(lsFile)
            Threading.Thread.Sleep(100)
        Next
        Return ""
    End Function
End Class
