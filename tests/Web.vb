Imports System.Diagnostics
Imports System.IO
Imports System.Text

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the running register over HTTP (started by scripts/rgpd test) and reads its database.
''' </summary>
Public Module Web
    ''' <summary>
    ''' RGPD_URL overrides the default local address.
    ''' </summary>
    Public ReadOnly BaseUrl As String = If(Environment.GetEnvironmentVariable("RGPD_URL"), "http://127.0.0.1:8180")

    Public Function NewClient() As HttpClient
        ' The cookie container keeps the session cookie between calls. With redirects off, the
        ' tests can assert on each Location header.
        Dim handler As New HttpClientHandler With {.CookieContainer = New CookieContainer(), .AllowAutoRedirect = False}
        Return New HttpClient(handler) With {.BaseAddress = New Uri(BaseUrl), .Timeout = TimeSpan.FromMinutes(3)}
    End Function

    ''' <summary>Signs in (locally by default) and returns the client holding the session.</summary>
    Public Function LogIn(user As String, password As String, Optional conType As String = "Local") As HttpClient
        Dim client = NewClient()
        Dim res = Post(client, "/Login/Login", {"UserName", user, "Password", password, "ConType", conType})
        ' A failed sign-in fails the calling test here, before any page is requested.
        Assert.Equal("/Traitement/Index", res.Headers.Location?.OriginalString)
        Return client
    End Function

    Public Function GetPage(client As HttpClient, path As String) As HttpResponseMessage
        ' Blocks on .Result. The tests run one at a time against one shared server and database,
        ' as set by the assembly attribute.
        Return client.GetAsync(path).Result
    End Function

    Public Function Text(res As HttpResponseMessage) As String
        ' The HTML is decoded, so accented text and quotes such as &quot; compare as plain
        ' characters in Contains and DoesNotContain.
        Return WebUtility.HtmlDecode(res.Content.ReadAsStringAsync().Result)
    End Function

    ''' <summary>Posts a form given as name, value, name, value...; a name may repeat.</summary>
    Public Function Post(client As HttpClient, path As String, fields As String(), Optional file As (Name As String, Bytes As Byte())? = Nothing) As HttpResponseMessage
        Dim pairs As New List(Of KeyValuePair(Of String, String))
        ' fields must have an even length; an odd final name would make fields(i + 1) fall outside
        ' the array.
        For i = 0 To fields.Length - 1 Step 2
            pairs.Add(New KeyValuePair(Of String, String)(fields(i), fields(i + 1)))
        Next
        ' Without a file the form is URL-encoded. With one, every field becomes a UTF-8 text part
        ' of a multipart form.
        If file Is Nothing Then Return client.PostAsync(path, New FormUrlEncodedContent(pairs)).Result
        Dim form As New MultipartFormDataContent()
        For Each p In pairs
            form.Add(New StringContent(p.Value, Encoding.UTF8), p.Key)
        Next
        Dim content As New ByteArrayContent(file.Value.Bytes)
        ' The file always goes under the form name "file", with the given file name, whose
        ' extension is what the upload check in the Edit test turns on.
        form.Add(content, "file", file.Value.Name)
        Return client.PostAsync(path, form).Result
    End Function

    ''' <summary>A name no other test uses: the prefix and eight hexadecimal digits.</summary>
    Public Function Unique(prefix As String) As String
        ' Format "N" gives 32 hex digits without hyphens. Only the first 8 are kept, so "Trt-"
        ' gives a 12-character name.
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>Creates a processing activity (step 1, Traitement/Create) as the signed-in user; returns its id.</summary>
    Public Function NewTraitement(client As HttpClient, Optional nom As String = Nothing) As String
        ' Unlike Creer in TraitementTests, this posts only the required single choices and returns
        ' the id as text.
        Dim res = Post(client, "/Traitement/Create", {"Nom", If(nom, Unique("Trt-")), "PersonneConcernee", "1", "DureeConservationDonnee", "1",
            "LegitimationCaracterePersonnel", "1", "LegitimationCaractereSensible", "1", "FinaliteDonnee", "1", "DonneeAJour", "true", "MsrPrevue", "x"})
        Dim loc = res.Headers.Location?.OriginalString
        Assert.StartsWith("/MesureTraitement/Create/", loc)
        Return loc.Substring(loc.LastIndexOf("/"c) + 1)
    End Function

    ''' <summary>Runs SQL on the test database as root and returns its rows, tab-separated.</summary>
    Public Function Sql(query As String) As String
        ' --no-defaults ignores option files, and -N -B print rows without headers, with
        ' tab-separated columns and one row per line.
        Dim psi As New ProcessStartInfo("mariadb", {"--no-defaults", "--socket=" & Environment.GetEnvironmentVariable("RGPD_DB_SOCKET"), "-uroot", "-N", "-B", "--default-character-set=utf8mb4", "-e", query}) With {
            .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using p = Process.Start(psi)
            ' Stdout is read to the end before waiting, so a large result cannot fill the pipe
            ' while the process waits.
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            ' A failing query fails the test, with the client's error text as the message.
            Assert.True(p.ExitCode = 0, p.StandardError.ReadToEnd())
            ' Trim drops the final newline, so a single value compares directly, as in
            ' Assert.Equal("1", …).
            Return output.Trim()
        End Using
    End Function

    ''' <summary>A small one-page PDF holding the given text.</summary>
    Public Function MakePdf(content As String) As Byte()
        ' The text goes into a PDF literal string unchanged.
        Dim stream = "BT /F1 12 Tf 72 720 Td (" & content & ") Tj ET"
        Dim objs = {"<< /Type /Catalog /Pages 2 0 R >>",
                    "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                    "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 612 792] /Contents 4 0 R /Resources << /Font << /F1 5 0 R >> >> >>",
                    "<< /Length " & stream.Length & " >>" & vbLf & "stream" & vbLf & stream & vbLf & "endstream",
                    "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>"}
        ' The text is converted with Encoding.ASCII, one byte per character, so StringBuilder
        ' lengths are byte offsets.
        Dim sb As New StringBuilder("%PDF-1.4" & vbLf)
        Dim offsets As New List(Of Integer)
        For i = 0 To objs.Length - 1
            ' The first offset is 9, the length of "%PDF-1.4" plus its newline.
            offsets.Add(sb.Length)
            sb.Append($"{i + 1} 0 obj{vbLf}{objs(i)}{vbLf}endobj{vbLf}")
        Next
        Dim xref = sb.Length
        ' The count includes the free entry for object 0, so five objects give "0 6".
        sb.Append($"xref{vbLf}0 {objs.Length + 1}{vbLf}0000000000 65535 f {vbLf}")
        For Each o In offsets
            ' Each offset is padded to 10 digits, as xref entries require; for example, 9 becomes
            ' 0000000009.
            sb.Append(o.ToString("D10") & " 00000 n " & vbLf)
        Next
        ' startxref points at the byte where the xref table begins, as recorded before it was
        ' appended.
        sb.Append($"trailer{vbLf}<< /Size {objs.Length + 1} /Root 1 0 R >>{vbLf}startxref{vbLf}{xref}{vbLf}%%EOF")
        Return Encoding.ASCII.GetBytes(sb.ToString())
    End Function
End Module
