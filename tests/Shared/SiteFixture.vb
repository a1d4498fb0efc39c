Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' Starts the site with 001_QualeTo/start-site.sh on a free port of 127.0.0.1 and stops it at the
''' end. The stand-in database is started first unless it already runs, and left running, since
''' other test projects may be using it. One test project at a time has the site: the others wait
''' for its lock, port 8648 of 127.0.0.1, on which one process only can listen (Mono keeps no lock
''' on a file from other processes).
''' </summary>
Public Class SiteFixture
    Implements IDisposable

    Public ReadOnly Root As String
    Public ReadOnly BaseUri As Uri
    Private ReadOnly script As Process
    Private ReadOnly siteLock As New TcpListener(IPAddress.Loopback, 8648)

    Public Sub New()
        For i = 1 To 1200
            Try
                siteLock.Start()
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(500)
            End Try
        Next
        Root = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(Root, "Backend.sln"))
            Root = Path.GetDirectoryName(Root.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        If Not Listening(9003) Then
            Dim server As New Process
            server.StartInfo.FileName = Path.Combine(Root, "stubs", "MVServer", "bin", "Debug", "net48", "MVServer.exe")
            server.StartInfo.UseShellExecute = False
            server.StartInfo.RedirectStandardOutput = True
            server.Start()
            For i = 1 To 100
                If Listening(9003) Then Exit For
                Threading.Thread.Sleep(100)
            Next
        End If
        Dim port = FreePort()
        BaseUri = New Uri("http://127.0.0.1:" & port & "/")
        script = New Process
        script.StartInfo.FileName = "bash"
        script.StartInfo.Arguments = Path.Combine(Root, "001_QualeTo", "start-site.sh") & " " & port
        script.StartInfo.UseShellExecute = False
        script.StartInfo.RedirectStandardOutput = True
        script.StartInfo.RedirectStandardError = True
        script.Start()
        For i = 1 To 120
            Try
                If Hit("calmezo.aspx?ac=onsys", New CookieContainer).Contains("galbezaState") Then Exit For
            Catch ex As WebException
            End Try
            Threading.Thread.Sleep(500)
        Next
    End Sub

    ''' <summary>A port of 127.0.0.1 that nothing listens on now.</summary>
    Public Shared Function FreePort() As Integer
        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim port = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        Return port
    End Function

    ''' <summary>A path below the site's root folder.</summary>
    Public Function SitePath(ByVal ParamArray parts As String()) As String
        Return Path.Combine({Root, "001_QualeTo", "src"}.Concat(parts).ToArray())
    End Function

    Private Shared Function Listening(ByVal port As Integer) As Boolean
        Try
            Using New TcpClient("127.0.0.1", port)
                Return True
            End Using
        Catch ex As SocketException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A request to the site as a caller sends it: the status, the headers and the body of the
    ''' answer, also when it is an error; redirects are not followed.
    ''' </summary>
    Public Function Fetch(ByVal page As String, Optional ByVal body As Byte() = Nothing, Optional ByVal contentType As String = "text/xml",
                          Optional ByVal cookies As CookieContainer = Nothing, Optional ByVal headers As WebHeaderCollection = Nothing) As Tuple(Of Integer, WebHeaderCollection, String)
        Dim request = CType(WebRequest.Create(New Uri(BaseUri, page)), HttpWebRequest)
        request.AllowAutoRedirect = False
        request.ServicePoint.Expect100Continue = False
        request.CookieContainer = If(cookies, New CookieContainer)
        If headers IsNot Nothing Then request.Headers.Add(headers)
        If body IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = contentType
            Using stream = request.GetRequestStream()
                stream.Write(body, 0, body.Length)
            End Using
        End If
        Dim response As HttpWebResponse
        Try
            response = CType(request.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            response = CType(ex.Response, HttpWebResponse)
        End Try
        Using reader As New StreamReader(response.GetResponseStream(), Text.Encoding.GetEncoding("iso-8859-1"))
            Return Tuple.Create(CInt(response.StatusCode), response.Headers, reader.ReadToEnd())
        End Using
    End Function

    ''' <summary>GETs a page of the site, or POSTs a body to it, and returns what it answers.</summary>
    Public Function Hit(ByVal page As String, ByVal cookies As CookieContainer, Optional ByVal body As String = Nothing, Optional ByVal contentType As String = "text/xml") As String
        Dim request = CType(WebRequest.Create(New Uri(BaseUri, page)), HttpWebRequest)
        request.CookieContainer = cookies
        request.Timeout = 60000
        If body IsNot Nothing Then
            request.Method = "POST"
            request.ContentType = contentType
            Dim data = Text.Encoding.UTF8.GetBytes(body)
            Using stream = request.GetRequestStream()
                stream.Write(data, 0, data.Length)
            End Using
        End If
        Using response = request.GetResponse(), reader As New StreamReader(response.GetResponseStream())
            Return reader.ReadToEnd()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Start("kill", "-TERM " & script.Id).WaitForExit()
        script.WaitForExit(10000)
        siteLock.Stop()
    End Sub
End Class

''' <summary>All test classes that use the site share one, and run one after another.</summary>
<CollectionDefinition("site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of SiteFixture)
End Class

''' <summary>
''' A browser of the site: its cookies and the hit state that each reply hands it. New gets an
''' entry point's first page; Send posts an event with its fields, as the browser's script does.
''' </summary>
Public Class Browser
    Public ReadOnly Cookies As New CookieContainer
    Public ReadOnly FirstPage As String
    Private ReadOnly site As SiteFixture
    Private ReadOnly page As String
    Private state As String

    Public Sub New(ByVal site As SiteFixture, ByVal ac As String)
        Me.site = site
        page = "calmezo.aspx?ac=" & ac
        FirstPage = Keep(site.Hit(page, Cookies))
    End Sub

    ''' <summary>Keeps the state that a reply hands the browser and gives back the rest of the reply.</summary>
    Private Function Keep(ByVal reply As String) As String
        Dim found = Regex.Match(reply, "var galbezaState='([^']*)';")
        If found.Success Then state = found.Groups(1).Value
        Return reply.Replace(found.Value, "")
    End Function

    ''' <summary>Posts an event with fields (name, value) and gives back the script of the reply.</summary>
    Public Function Send(ByVal fields As String(,), Optional ByVal query As String = "", Optional ByVal cookies As CookieContainer = Nothing,
                         Optional ByVal eventSource As String = "btnSave", Optional ByVal eventType As String = "click") As String
        Dim body As New Text.StringBuilder("<request><galbezaState>" & state & "</galbezaState><AJAX><eventSource>" & eventSource & "</eventSource><eventType>" & eventType & "</eventType>")
        For i = 0 To fields.GetUpperBound(0)
            body.Append("<field name=""" & fields(i, 0) & """ value=""" & System.Security.SecurityElement.Escape(fields(i, 1)) & """/>")
        Next
        Return Keep(site.Hit(page & query, If(cookies, Me.Cookies), body.Append("</AJAX></request>").ToString()))
    End Function

    ''' <summary>Posts an event that asks the stand-in application for a directive in its reply.</summary>
    Public Function Directive(ByVal xml As String) As String
        Return Send({{"directive", xml}})
    End Function
End Class
