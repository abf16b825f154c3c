<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

'The started host (bash run.sh start) and its database, reset to the sample data before each test.
Public Module Site
    ''' <summary>
    ''' Climbs from the test binaries' folder one parent at a time until a folder holds
    ''' src/Web.config.
    ''' </summary>
    Public ReadOnly Root As String = FindRoot(AppDomain.CurrentDomain.BaseDirectory)
    ''' <summary>
    ''' Six digits, two-digit year then month then day; the invariant culture keeps a host culture
    ''' with another calendar from changing them.
    ''' </summary>
    Public ReadOnly Day As String = Now.ToString("yyMMdd", Globalization.CultureInfo.InvariantCulture)
    Public ReadOnly objDB As New POSMySQL.POSControl.CDBUtil

    Private Function FindRoot(ByVal dir As String) As String
        Do Until File.Exists(Path.Combine(dir, "src", "Web.config"))
            dir = Path.GetDirectoryName(dir.TrimEnd("/"c))
        Loop
        Return dir
    End Function

    ''' <summary>
    ''' Reads Web.config afresh on each call; a key absent from appSettings makes the cast give
    ''' Nothing and GetAttribute then throws.
    ''' </summary>
    Public Function Setting(ByVal key As String) As String
        Dim doc As New System.Xml.XmlDocument
        doc.Load(Path.Combine(Root, "src", "Web.config"))
        Return CType(doc.SelectSingleNode("//appSettings/add[@key='" & key & "']"), System.Xml.XmlElement).GetAttribute("value")
    End Function

    ''' <summary>
    ''' Module fields initialise in declaration order, so Root must come before these two, which
    ''' call Setting.
    ''' </summary>
    Public ReadOnly Files As String = Setting("PathFileCountStock")
    ''' <summary>
    ''' The FTP root is an "ftp" sibling of the count-file folder; the trailing slash is trimmed so
    ''' that, for example, a/files/ gives a/ftp.
    ''' </summary>
    Public ReadOnly FtpRoot As String = Path.Combine(Path.GetDirectoryName(Files.TrimEnd("/"c)), "ftp")

    ''' <summary>
    ''' Returns an opened connection, which the caller owns and must close.
    ''' </summary>
    Public Function Db() As MySqlConnection
        Dim cnn As New MySqlConnection(Setting("ConnectionString"))
        cnn.Open()
        Return cnn
    End Function

    ''' <summary>
    ''' Uses its own connection and returns the first column of the first row, or Nothing when there
    ''' are no rows, as SHOW TABLES gives for a dropped table.
    ''' </summary>
    Public Function Scalar(ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Using cnn As MySqlConnection = Db()
            Dim dt As DataTable = objDB.List(sql, cnn, values)
            Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0)(0))
        End Using
    End Function

    Public Sub Execute(ByVal sql As String, ByVal ParamArray values() As Object)
        Using cnn As MySqlConnection = Db()
            objDB.sqlExecute(sql, cnn, values)
        End Using
    End Sub

    Public Sub Reset()
        ' Schema then sample are run as one batch, so the tables are rebuilt before the sample
        ' rows go in.
        Execute(File.ReadAllText(Path.Combine(Root, "db", "schema.sql")) & File.ReadAllText(Path.Combine(Root, "db", "sample.sql")))
        ' Removes files only, keeping the folders: top-level files in the local folder and files
        ' at any depth under the FTP root.
        For Each f As String In Directory.GetFiles(Files).Concat(Directory.GetFiles(FtpRoot, "*", SearchOption.AllDirectories))
            File.Delete(f)
        Next
    End Sub
End Module

'A signed-in browser: GET a page, press a server button by posting the page back.
Public Class Browser
    ''' <summary>
    ''' The cookie container keeps the sign-in cookie across requests; the port comes from PORT,
    ''' else 8080.
    ''' </summary>
    Private ReadOnly client As New Net.Http.HttpClient(New Net.Http.HttpClientHandler With {.CookieContainer = New Net.CookieContainer}) With {.BaseAddress = New Uri("http://127.0.0.1:" & If(Environment.GetEnvironmentVariable("PORT"), "8080") & "/")}
    ''' <summary>
    ''' Set by Read to the URL of the final request, after any redirects, which is how tests see
    ''' where they landed.
    ''' </summary>
    Public Url As String

    'user "" stays signed out; the sample's users have their name as password
    Public Sub New(Optional ByVal user As String = "admin")
        ' The GET gives the page state the post needs and also signs out any earlier user before
        ' signing in.
        If user <> "" Then Post("logout.aspx", Open("logout.aspx"), New Dictionary(Of String, String) From {{"txtUser", user}, {"txtPassword", user}, {"btnSignIn", "Sign in"}})
    End Sub

    Public Function Open(ByVal path As String) As String
        Return Read(client.GetAsync(path).Result)
    End Function

    Public Function Click(ByVal path As String, ByVal buttonID As String) As String
        ' Posts the page back with the button as event target, as ASP.NET's postback script does,
        ' after a fresh GET for current state.
        Return Post(path, Open(path), New Dictionary(Of String, String) From {{"__EVENTTARGET", buttonID}, {"__EVENTARGUMENT", ""}})
    End Function

    Private Function Post(ByVal path As String, ByVal page As String, ByVal fields As Dictionary(Of String, String)) As String
        ' Copies each __VIEWSTATE* and __EVENTVALIDATION hidden field, HTML-decoded; the pattern
        ' needs name before id in the tag.
        For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(page, "name=""(__VIEWSTATE\w*|__EVENTVALIDATION)"" id=""\w+"" value=""([^""]*)""")
            fields(m.Groups(1).Value) = Web.HttpUtility.HtmlDecode(m.Groups(2).Value)
        Next
        ' Blocks on the result, so each request finishes before the next one starts.
        Return Read(client.PostAsync(path, New Net.Http.FormUrlEncodedContent(fields)).Result)
    End Function

    Private Function Read(ByVal response As Net.Http.HttpResponseMessage) As String
        Url = response.RequestMessage.RequestUri.ToString()
        Return response.Content.ReadAsStringAsync().Result
    End Function
End Class
