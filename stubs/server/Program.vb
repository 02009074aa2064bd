' Stand-in for the web server that cybeTra sends everything to (https://<domain>/...), which can't
' be had. It answers the requests of the program's contract (shared/PROJECT.md) and keeps what it
' receives under a data folder: the setting DataDir, by default "data" beside this binary. The
' sign-in is a plain stand-in: any non-empty user name and password sign in. The tokens it hands
' out are kept in that folder; a request whose hash is not one of them is refused with 401.
Module Program

    Private DataDir As String
    Private TokensFile As String
    Private ReadOnly Tokens As New HashSet(Of String)

    Sub Main(args As String())
        Dim app As WebApplication = WebApplication.CreateBuilder(args).Build()
        DataDir = Path.GetFullPath(If(app.Configuration("DataDir"), Path.Combine(AppContext.BaseDirectory, "data")))
        Directory.CreateDirectory(DataDir)
        TokensFile = Path.Combine(DataDir, "tokens.txt")
        If File.Exists(TokensFile) Then
            Tokens.UnionWith(File.ReadAllLines(TokensFile))
        End If
        RunExtensions.Run(app, AddressOf HandleAsync)
        app.Run()
    End Sub

    Private Async Function HandleAsync(ctx As HttpContext) As Task
        Try
            If ctx.Request.Method <> "POST" Then
                ctx.Response.StatusCode = 405
                Return
            End If
            Select Case ctx.Request.Path.Value.ToLowerInvariant()
                Case "/filemanagement2.svc/login"
                    Await ReplyD(ctx, Login(Await ReadJson(ctx)))
                Case "/filemanagement2.svc/getcoscdjwt"
                    Await ReplyD(ctx, NewToken())
                Case "/filemanagement2.svc/savecpuilog"
                    Dim body As JsonNode = Await ReadJson(ctx)
                    If Refused(ctx, Str(body, "hash")) Then Return
                    Dim log As JsonNode = JsonNode.Parse(Str(body, "UploadData"))
                    Dim folder As String = Path.Combine(DataDir, "logs", FileName(Str(log, "_1")))
                    Directory.CreateDirectory(folder)
                    File.WriteAllText(Path.Combine(folder, FileName(Str(log, "_3"))), Str(log, "_2"))
                    Await ReplyD(ctx, "true")
                Case "/filemanagement2.svc/managedmdb"
                    Dim data As JsonNode = (Await ReadJson(ctx))("UploadData")
                    If Refused(ctx, Str(data, "hash")) Then Return
                    Await ReplyD(ctx, ManageDMDB(data))
                Case "/cybetra.ashx"
                    If Refused(ctx, ctx.Request.Query("hash")) Then Return
                    Await KeepUpload(ctx)
                Case "/uploaddmdb.ashx"
                    If Refused(ctx, ctx.Request.Query("hash")) Then
                        Await ctx.Response.WriteAsJsonAsync(New With {.state = "refused"})
                        Return
                    End If
                    Await ctx.Response.WriteAsJsonAsync(Await UploadDMDB(ctx))
                Case Else
                    ctx.Response.StatusCode = 404
            End Select
        Catch ex As Exception
            ctx.Response.StatusCode = 400
        End Try
    End Function

    Private Async Function ReadJson(ctx As HttpContext) As Task(Of JsonNode)
        Using reader As New StreamReader(ctx.Request.Body, Encoding.UTF8)
            Return JsonNode.Parse(Await reader.ReadToEndAsync())
        End Using
    End Function

    Private Function Str(node As JsonNode, name As String) As String
        Return node?(name)?.ToString()
    End Function

    Private Function ReplyD(ctx As HttpContext, d As String) As Task
        Return ctx.Response.WriteAsJsonAsync(New With {.d = d})
    End Function

    ''' <summary>
    ''' The last part of a path that may come from Windows (backslashes) or from a URL.
    ''' </summary>
    Private Function FileName(path As String) As String
        Return path.Substring(path.LastIndexOfAny({"\"c, "/"c}) + 1)
    End Function

    Private Function NewToken() As String
        Dim token As String = Convert.ToHexString(RandomNumberGenerator.GetBytes(32)).ToLowerInvariant()
        SyncLock Tokens
            Tokens.Add(token)
            File.AppendAllLines(TokensFile, {token})
        End SyncLock
        Return token
    End Function

    Private Function Refused(ctx As HttpContext, hash As String) As Boolean
        SyncLock Tokens
            If hash IsNot Nothing AndAlso Tokens.Contains(hash) Then Return False
        End SyncLock
        ctx.Response.StatusCode = 401
        Return True
    End Function

    ''' <summary>
    ''' Any non-empty pair signs in; one user name always gets the same userid.
    ''' </summary>
    Private Function Login(body As JsonNode) As String
        Dim username As String = Str(body, "username")
        If String.IsNullOrEmpty(username) OrElse String.IsNullOrEmpty(Str(body, "password")) Then Return ""
        Dim userid As String = New Guid(MD5.HashData(Encoding.UTF8.GetBytes(username))).ToString()
        Return JsonSerializer.Serialize(New With {.username = username, .userid = userid, .displayname = username, .jwt = NewToken(), .rjwt = NewToken()})
    End Function

    ''' <summary>
    ''' cybeTra.ashx: the one file of the multipart body is kept by what its subtype says.
    ''' </summary>
    Private Async Function KeepUpload(ctx As HttpContext) As Task
        Dim query As IQueryCollection = ctx.Request.Query
        Dim upload As IFormFile = (Await ctx.Request.ReadFormAsync()).Files(0)
        Dim text As String
        Using reader As New StreamReader(upload.OpenReadStream())
            text = Await reader.ReadToEndAsync()
        End Using
        Dim jobsDir As String = Path.Combine(DataDir, "jobs")
        Dim mediasDir As String = Path.Combine(DataDir, "medias")
        Select Case query("subtype").ToString()
            Case "alljobsjson"
                File.WriteAllText(Path.Combine(DataDir, "alljobs.json"), text)
            Case "deljobjson"
                Dim id As String = FileName(Str(JsonNode.Parse(text), "id"))
                If Directory.Exists(Path.Combine(jobsDir, id)) Then Directory.Delete(Path.Combine(jobsDir, id), True)
                If File.Exists(Path.Combine(mediasDir, id & ".json")) Then File.Delete(Path.Combine(mediasDir, id & ".json"))
            Case "allfiles2deljson"
                For Each job As JsonNode In JsonNode.Parse(text).AsArray()
                    Dim jobDir As String = Path.Combine(jobsDir, FileName(Str(job, "id")))
                    If Not Directory.Exists(jobDir) Then Continue For
                    Dim names As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                    For Each ff As JsonNode In If(job("FFData")?.AsArray(), New JsonArray())
                        For Each folderFile As JsonNode In If(ff("allfolderfiles")?.AsArray(), New JsonArray())
                            names.Add(FileName(Str(folderFile, "filename")))
                        Next
                    Next
                    For Each kept As String In Directory.GetFiles(jobDir, "*", SearchOption.AllDirectories)
                        If names.Contains(Path.GetFileName(kept)) Then File.Delete(kept)
                    Next
                Next
            Case "medias"
                Directory.CreateDirectory(mediasDir)
                File.WriteAllText(Path.Combine(mediasDir, FileName(query("id")) & ".json"), text)
            Case Else
                ' The folder comes escaped by GetRelativePath, with forward slashes.
                Dim folder As String = Path.Combine(jobsDir, FileName(query("id")), Uri.UnescapeDataString(query("folder").ToString()))
                Directory.CreateDirectory(folder)
                Using target As FileStream = File.Create(Path.Combine(folder, FileName(upload.FileName)))
                    Await upload.CopyToAsync(target)
                End Using
        End Select
    End Function

    ''' <summary>
    ''' UploadDMDB.ashx: keeps the CSV in a folder named after userid and answers its path and
    ''' first line.
    ''' </summary>
    Private Async Function UploadDMDB(ctx As HttpContext) As Task(Of Object)
        Try
            Dim upload As IFormFile = (Await ctx.Request.ReadFormAsync()).Files(0)
            Dim folder As String = Path.Combine(DataDir, "dmdb", FileName(ctx.Request.Query("userid")))
            Directory.CreateDirectory(folder)
            Dim kept As String = Path.Combine(folder, FileName(upload.FileName))
            Using target As FileStream = File.Create(kept)
                Await upload.CopyToAsync(target)
            End Using
            Return New With {.state = "OK", .fullfilepath = kept, .header = If(File.ReadLines(kept).FirstOrDefault(), "")}
        Catch ex As Exception
            Return New With {.state = ex.Message}
        End Try
    End Function

    ''' <summary>
    ''' ManageDMDB: the user's databases, each kept as databases/&lt;id&gt;.json with the rows of
    ''' its CSV keyed by the index column.
    ''' </summary>
    Private Function ManageDMDB(data As JsonNode) As String
        Dim dbDir As String = Path.Combine(DataDir, "databases")
        Directory.CreateDirectory(dbDir)
        Dim all As List(Of JsonNode) = Directory.GetFiles(dbDir, "*.json").Select(Function(f) JsonNode.Parse(File.ReadAllText(f))).ToList()
        Dim userid As String = Str(data, "UserID")
        Select Case Str(data, "DisplayName")
            Case "getalldmdbs"
                Return JsonSerializer.Serialize(all.Where(Function(db) Str(db, "userid") = userid).Select(Function(db) New With {.id = Str(db, "id"), .name = Str(db, "name")}))
            Case "add"
                Dim name As String = Str(data, "RSSFeedName")
                If all.Any(Function(x) Str(x, "userid") = userid AndAlso String.Equals(Str(x, "name"), name, StringComparison.OrdinalIgnoreCase)) Then
                    Return $"false|Die Datenbank mit dem Namen {name} existiert bereits"
                End If
                Dim db As New JsonObject From {{"id", Guid.NewGuid().ToString()}, {"name", name}, {"userid", userid}, {"index", Str(data, "Betreff")}, {"separator", Str(data, "CC")}}
                Dim fault As String = ReadRows(db, data)
                If fault IsNot Nothing Then Return "false|" & fault
                File.WriteAllText(Path.Combine(dbDir, Str(db, "id") & ".json"), db.ToJsonString())
                Return "true|" & Str(db, "id")
            Case "update"
                Dim db As JsonNode = all.FirstOrDefault(Function(x) Str(x, "id") = Str(data, "RSSFeedID"))
                If db Is Nothing OrElse ReadRows(db, data) IsNot Nothing Then Return "false"
                File.WriteAllText(Path.Combine(dbDir, Str(db, "id") & ".json"), db.ToJsonString())
                Return "true"
        End Select
        Return "false"
    End Function

    ''' <summary>
    ''' Reads the rows of the CSV at RSSFeedPath into db, split by its separator and keyed by its
    ''' index column. Returns Nothing, or the German reason why it could not.
    ''' </summary>
    Private Function ReadRows(db As JsonNode, data As JsonNode) As String
        ' The program sends the kept path lowercased but for the userid, so it is looked up
        ' without regard to case.
        Dim csvPath As String = Directory.GetFiles(Path.Combine(DataDir, "dmdb"), "*", SearchOption.AllDirectories).FirstOrDefault(Function(f) String.Equals(f, Str(data, "RSSFeedPath"), StringComparison.OrdinalIgnoreCase))
        If csvPath Is Nothing Then Return "Die CSV Datei wurde nicht gefunden"
        Dim separator As String = If(Str(db, "separator") = "tab", vbTab, Str(db, "separator"))
        Dim lines As String() = File.ReadAllLines(csvPath).Where(Function(l) l <> "").ToArray()
        Dim header As String() = If(lines.FirstOrDefault(), "").Split(separator)
        Dim index As Integer = Array.IndexOf(header, Str(db, "index"))
        If index < 0 Then Return $"Die Indexspalte {Str(db, "index")} fehlt in der CSV Datei"
        Dim rows As New JsonObject
        For Each line As String In lines.Skip(1)
            Dim fields As String() = line.Split(separator)
            Dim row As New JsonObject
            For i As Integer = 0 To header.Length - 1
                row(header(i)) = If(i < fields.Length, fields(i), "")
            Next
            rows(If(index < fields.Length, fields(index), "")) = row
        Next
        db("path") = csvPath
        db("sortorder") = Str(data, "UserSortOrder")
        db("rows") = rows
        Return Nothing
    End Function

End Module
