Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Starts the built site (scripts/serve.sh) on a free loopback port for the HTTP tests, and stops
''' it when the tests are done.
''' </summary>
Public Class SiteFixture
    Implements IDisposable

    ''' <summary>
    ''' FindRepoRoot runs once per test process. serve.sh is started from this root, so every
    ''' fixture in the run uses the same checkout.
    ''' </summary>
    Public Shared ReadOnly RepoRoot As String = FindRepoRoot()
    ''' <summary>
    ''' The URL ends in a slash, so WebSession.Send can resolve page names such as explore.aspx
    ''' against it without replacing the last path segment.
    ''' </summary>
    Public ReadOnly BaseUrl As String
    ''' <summary>
    ''' Working folder for this site instance. It is serve.sh's second argument, and it holds the
    ''' Mono registry and the pids file that Dispose reads.
    ''' </summary>
    Public ReadOnly RunDir As String

    ''' <summary>
    ''' xUnit calls this constructor for the shared "site" collection fixture, so that site runs
    ''' without a registry key of its own.
    ''' </summary>
    Public Sub New()
        Me.New(Nothing)
    End Sub

    ''' <param name="registryValues">values of the site's registry key (Nothing: no key)</param>
    Friend Sub New(registryValues As IDictionary(Of String, Object))
        ' Each fixture gets a fresh folder named by a GUID, which keeps the registry, pids file
        ' and script output of separate fixtures apart.
        RunDir = Path.Combine(Path.GetTempPath(), "gartano-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(RunDir)
        ' The key is written before the server process starts, so it is already on disk when the
        ' site reads the registry.
        If registryValues IsNot Nothing Then WriteSiteKey(registryValues)
        ' Port 0 lets the OS pick a free port. The listener is stopped at once so that serve.sh
        ' can bind the same port.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        BaseUrl = "http://127.0.0.1:" & port & "/"
        ' serve.sh gets the port and RunDir as arguments. The quotes keep paths with spaces as
        ' single arguments.
        Dim info As New ProcessStartInfo("/bin/sh", """" & RepoRoot & "/scripts/serve.sh"" " & port & " """ & RunDir & """")
        info.UseShellExecute = False
        ' Mono reads its emulated registry from MONO_REGISTRY_PATH. The site's registry lookups
        ' therefore land in RunDir/registry, where WriteSiteKey put the key.
        info.EnvironmentVariables("MONO_REGISTRY_PATH") = Path.Combine(RunDir, "registry")
        ' The Process object is not kept. The server is stopped later only through the pids file
        ' in RunDir.
        Process.Start(info)
        ' Polls for up to 180 seconds. Past the deadline the second Catch filter is false, so the
        ' WebException escapes and the fixture fails to construct.
        Dim deadline As Date = Date.Now.AddSeconds(180)
        Do
            Try
                ' ASP.NET refuses to serve Global.asax, so the usual answer is an error status.
                ' The request only shows that the server is answering.
                Dim request As HttpWebRequest = CType(WebRequest.Create(BaseUrl & "Global.asax"), HttpWebRequest)
                request.Timeout = 60000
                request.GetResponse().Close()
                Exit Do
            Catch ex As WebException When ex.Response IsNot Nothing
                Exit Do
            Catch ex As WebException When Date.Now < deadline
                Threading.Thread.Sleep(500)
            End Try
        Loop
    End Sub

    ''' <summary>Writes the site key (HKLM\...\GARTANO\Sites\&lt;site&gt;) into the instance's own Mono registry;
    ''' a value that is itself a dictionary becomes a subkey.</summary>
    Private Sub WriteSiteKey(values As IDictionary(Of String, Object), Optional keyDir As String = Nothing)
        ' Because SiteKeyName is empty, the key folder is .../gartano/sites/ itself. Subkeys below
        ' it use lower-cased names.
        If keyDir Is Nothing Then keyDir = Path.Combine(RunDir, "registry/LocalMachine/software/motive/m-files/9.0/server/gartano/sites/" & SiteKeyName)
        Directory.CreateDirectory(keyDir)
        Dim xml As New StringBuilder("<values>")
        For Each pair In values
            ' A nested dictionary becomes a subfolder named after the lower-cased key, and it is
            ' left out of this key's values.xml. For example, {"Auth": {"Mode": 1}} writes Mode
            ' into .../auth/values.xml.
            If TypeOf pair.Value Is IDictionary(Of String, Object) Then
                WriteSiteKey(CType(pair.Value, IDictionary(Of String, Object)), Path.Combine(keyDir, pair.Key.ToLower()))
                Continue For
            End If
            ' Only Integer values are typed int. Everything else, Booleans included, is stored as
            ' a string through CStr, so True becomes "True".
            Dim kind As String = If(TypeOf pair.Value Is Integer, "int", "string")
            ' The value is HTML-encoded but the name is not, so key names must not contain quotes
            ' or angle brackets.
            xml.Append("<value name=""" & pair.Key & """ type=""" & kind & """>" & WebUtility.HtmlEncode(CStr(pair.Value)) & "</value>")
        Next
        ' An empty dictionary still writes <values></values>, which gives an existing key with no
        ' values.
        File.WriteAllText(Path.Combine(keyDir, "values.xml"), xml.Append("</values>").ToString())
    End Sub

    ''' <summary>The site identification that Helper.GetSiteIdentification computes under fastcgi-mono-server:
    ''' the server gives neither INSTANCE_ID nor PATH_INFO, so the site key is Sites itself.</summary>
    Public Const SiteKeyName As String = ""

    Public Function NewSession() As WebSession
        ' Each session has its own cookie container, and so its own ASP.NET session on the shared
        ' site.
        Return New WebSession(BaseUrl)
    End Function

    ''' <summary>A new session signed in as the sample vault user.</summary>
    Public Function SignedIn(Optional vault As String = GlobalTests.SampleVault) As WebSession
        Dim s As WebSession = NewSession()
        ' Signs in with the fixed alice/alice credentials.
        s.SignIn("alice", "alice", vault)
        Return s
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim pids As String = Path.Combine(RunDir, "pids")
        ' If RunDir has no pids file, nothing is stopped. Otherwise the whole trimmed file content
        ' goes to /bin/kill as its arguments. WaitForExit waits only for kill, and RunDir stays on
        ' disk.
        If File.Exists(pids) Then Process.Start("/bin/kill", File.ReadAllText(pids).Trim()).WaitForExit()
    End Sub

    Private Shared Function FindRepoRoot() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(dir, "build.sh"))
            ' TrimEnd drops a trailing slash. Without it, GetDirectoryName("/a/b/") would return
            ' "/a/b" and the loop would not move up a folder.
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        End While
        Return dir
    End Function
End Class

''' <summary>Form fields and listing rows for the tests.</summary>
Public Module Forms
    Public Function Fields(ParamArray pairs As String()) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        ' Arguments are read as name, value, name, value. Fields("a", "1", "b", "2") gives {a=1,
        ' b=2}. A repeated name keeps its last value, and an odd count throws
        ' IndexOutOfRangeException.
        For i As Integer = 0 To pairs.Length - 1 Step 2
            d(pairs(i)) = pairs(i + 1)
        Next
        Return d
    End Function

    ''' <summary>The rows of a listing page: its script values (arrObjVers, arrFileIDs, ...) by row, keyed without "arr".</summary>
    Public Function ListingRows(body As String) As List(Of Dictionary(Of String, String))
        ' Rows are keyed by index, so the result is ordered by index whatever order the script
        ' assigns them in. An index that never appears gives no row.
        Dim rows As New SortedDictionary(Of Integer, Dictionary(Of String, String))
        ' For arrObjVers[2]="0-15-3"; the groups are ObjVers, 2 and 0-15-3. Quotes are optional,
        ' and a value ends at the first semicolon or double quote.
        For Each m As Match In Regex.Matches(body, "arr(\w+)\[(\d+)\]=""?([^;""]*)""?;")
            Dim row As Integer = CInt(m.Groups(2).Value)
            If Not rows.ContainsKey(row) Then rows(row) = New Dictionary(Of String, String)
            rows(row)(m.Groups(1).Value) = m.Groups(3).Value
        Next
        Return rows.Values.ToList()
    End Function
End Module

''' <summary>
''' xUnit creates one SiteFixture for every class marked Collection("site"), passes it to their
''' constructors and disposes it after their last test. Tests in one collection do not run in
''' parallel.
''' </summary>
<CollectionDefinition("site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of SiteFixture)
End Class

''' <summary>A page as the browser got it.</summary>
Public Class Page
    Public Url As Uri
    Public Status As Integer
    Public Headers As WebHeaderCollection
    Public Bytes As Byte()
    Public ReadOnly Property Body As String
        Get
            ' The body is decoded as UTF-8 whatever charset the response declares.
            Return Encoding.UTF8.GetString(Bytes)
        End Get
    End Property
End Class

''' <summary>A browser of its own: keeps its cookies (and so its ASP.NET session), follows redirects.</summary>
Partial Public Class WebSession
    Public ReadOnly BaseUrl As String
    ''' <summary>
    ''' Every request of this session shares this container, so the session cookie set at sign-in
    ''' goes with all later requests.
    ''' </summary>
    Public ReadOnly Cookies As New CookieContainer

    Public Sub New(baseUrl As String)
        Me.BaseUrl = baseUrl
    End Sub

    Public Function GetPage(url As String) As Page
        Return Send(url, Nothing, Nothing)
    End Function

    Public Function Post(url As String, fields As IDictionary(Of String, String)) As Page
        Return Send(url, Encoding.ASCII.GetBytes(String.Join("&", fields.Select(Function(f) WebUtility.UrlEncode(f.Key) & "=" & WebUtility.UrlEncode(f.Value)))), "application/x-www-form-urlencoded")
    End Function

    ''' <summary>Posts the page's first form back with its inputs, overridden and extended by fields.</summary>
    Public Function PostBack(page As Page, Optional fields As IDictionary(Of String, String) = Nothing, Optional files As IDictionary(Of String, (FileName As String, Content As Byte())) = Nothing) As Page
        ' The lazy match takes only the first form. With no form on the page, every group is
        ' empty, so the post goes to the page's own URL carrying just the given fields.
        Dim form As Match = Regex.Match(page.Body, "<form\b([^>]*)>(.*?)</form>", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
        Dim action As String = Attr(form.Groups(1).Value, "action")
        Dim values As New Dictionary(Of String, String)
        ' Group 1 is the tag name and group 2 its attribute text, where quoted values may contain
        ' >. For select and textarea only, the lookbehind lets group 3 take the inner text up to
        ' the closing tag; for input, group 3 stays empty.
        For Each tag As Match In Regex.Matches(form.Groups(2).Value, "<(input|select|textarea)\b((?:""[^""]*""|'[^']*'|[^>""'])*)>((?<=<(?:select|textarea)\b[^>]*>).*?(?=</select>|</textarea>))?", RegexOptions.Singleline Or RegexOptions.IgnoreCase)
            Dim attrs As String = tag.Groups(2).Value
            Dim name As String = Attr(attrs, "name")
            If name Is Nothing Then Continue For
            Select Case tag.Groups(1).Value.ToLower()
                Case "textarea"
                    values(name) = WebUtility.HtmlDecode(tag.Groups(3).Value)
                Case "select"
                    Dim options = Regex.Matches(tag.Groups(3).Value, "<option\b([^>]*)>([^<]*)", RegexOptions.IgnoreCase).Cast(Of Match)()
                    ' Works like a browser for a single select: the option marked selected, else
                    ' the first option. A select with no options sends nothing.
                    Dim chosen = If(options.FirstOrDefault(Function(o) Regex.IsMatch(o.Groups(1).Value, "\bselected\b", RegexOptions.IgnoreCase)), options.FirstOrDefault())
                    If chosen IsNot Nothing Then values(name) = If(Attr(chosen.Groups(1).Value, "value"), WebUtility.HtmlDecode(chosen.Groups(2).Value))
                Case Else
                    Dim type As String = If(Attr(attrs, "type"), "text").ToLower()
                    ' Buttons are never sent, so a page that needs to know the pressed button must
                    ' get it through fields. File inputs go through the files argument instead.
                    If type = "submit" OrElse type = "button" OrElse type = "image" OrElse type = "file" OrElse type = "reset" Then Continue For
                    ' Unchecked checkboxes and radios are left out, as a browser leaves them out.
                    If (type = "checkbox" OrElse type = "radio") AndAlso Not Regex.IsMatch(attrs, "\bchecked\b", RegexOptions.IgnoreCase) Then Continue For
                    ' A checked box without a value sends "on". Any other input without a value
                    ' sends an empty string.
                    values(name) = If(Attr(attrs, "value"), If(type = "checkbox" OrElse type = "radio", "on", ""))
            End Select
        Next
        If fields IsNot Nothing Then
            For Each f In fields
                ' A Nothing value removes that input from the post. Any other value replaces or
                ' adds it.
                If f.Value Is Nothing Then values.Remove(f.Key) Else values(f.Key) = f.Value
            Next
        End If
        ' An empty or missing action posts back to the page's own path and query. Otherwise the
        ' action is resolved against the page URL.
        Dim target As String = New Uri(page.Url, If(String.IsNullOrEmpty(action), page.Url.AbsolutePath & page.Url.Query, action)).ToString()
        ' Only files being Nothing gives a url-encoded post. Even an empty files dictionary
        ' switches to multipart.
        If files Is Nothing Then Return Post(target, values)
        Dim boundary As String = "----gartano" & Guid.NewGuid().ToString("N")
        Dim body As New MemoryStream
        Dim write = Sub(s As String)
                        Dim b = Encoding.UTF8.GetBytes(s)
                        body.Write(b, 0, b.Length)
                    End Sub
        For Each v In values
            ' Field names and values are written raw as UTF-8, with nothing in them escaped.
            write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & v.Key & """" & vbCrLf & vbCrLf & v.Value & vbCrLf)
        Next
        For Each f In files
            write("--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""" & f.Key & """; filename=""" & f.Value.FileName & """" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & vbCrLf)
            body.Write(f.Value.Content, 0, f.Value.Content.Length)
            write(vbCrLf)
        Next
        ' The boundary followed by -- closes the multipart body.
        write("--" & boundary & "--" & vbCrLf)
        Return Send(target, body.ToArray(), "multipart/form-data; boundary=" & boundary)
    End Function

    Private Shared Function Attr(attrs As String, name As String) As String
        ' Matches name= followed by a double-quoted, single-quoted or bare value. Only one of
        ' groups 2 to 4 can be non-empty, so joining them gives the value.
        Dim m As Match = Regex.Match(attrs, "\b" & name & "\s*=\s*(""([^""]*)""|'([^']*)'|([^\s>]+))", RegexOptions.IgnoreCase)
        ' Nothing means the attribute is absent, while name="" gives an empty string. PostBack
        ' treats the two differently.
        If Not m.Success Then Return Nothing
        Return WebUtility.HtmlDecode(m.Groups(2).Value & m.Groups(3).Value & m.Groups(4).Value)
    End Function

    Private Function Send(url As String, body As Byte(), contentType As String) As Page
        ' A relative url resolves against BaseUrl, so explore.aspx becomes BaseUrl &
        ' "explore.aspx". An absolute url, such as a PostBack target, passes through unchanged.
        Dim request As HttpWebRequest = CType(WebRequest.Create(New Uri(New Uri(BaseUrl), url)), HttpWebRequest)
        request.CookieContainer = Cookies
        request.Timeout = 120000
        ' A request without a body stays a GET.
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
        Using response
            Dim data As New MemoryStream
            response.GetResponseStream().CopyTo(data)
            ' HttpWebRequest follows redirects by default, so Url is the final address and Status
            ' belongs to the last response.
            Return New Page With {.Url = response.ResponseUri, .Status = CInt(response.StatusCode), .Headers = response.Headers, .Bytes = data.ToArray()}
        End Using
    End Function
End Class
