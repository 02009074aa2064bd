' Converts job data between CSV and JSON files, finds folders whose names vary by using "?"
' wildcards, and holds the window's logout, log-loading and error-logging helpers.
' MakeJSONFromData reads a job's first file, guesses its delimiter and writes an array of
' header-keyed objects to a JSON file named after the job id. MakeCSVFromJSON goes the other way
' and reuses the header and separator of an existing CSV with the same name. ConvertWildCardString
' parses the wildcard setting into the shared WildCardDir, which SaveWCDB_Click fills and
' GetWildCardDir reads, so the setting must be parsed before a lookup depends on it. Most methods
' catch their own exceptions and pass the message to WriteError, and they report failure through
' results such as "false" rather than by throwing.
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Windows
Imports Microsoft.WindowsAPICodePack.Shell
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports MediaToolkit
Imports MediaToolkit.Model
Imports MediaToolkit.Options
Imports System.Reflection
Imports System.Dynamic

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Returns the path of the written JSON file, or "false" when nothing was written. That happens
    ''' when the job's first file is missing or is not a .csv, when it has no rows, or when any step
    ''' throws.
    ''' </summary>
    Private Function MakeJSONFromData(job As Job) As String
        MakeJSONFromData = ""
        ' written is set only once a file exists on disk, and it alone decides between returning
        ' jsonpath and "false".
        Dim written As Boolean = False
        Dim jsonpath As String = ""
        Try
            jsonpath = String.Format("{0}\{1}.json", ExeDir, job.id)
            ' An old JSON for the same job id is removed first, so a failed run leaves no stale
            ' file that looks like fresh output.
            If IO.File.Exists(jsonpath) Then
                File.Delete(jsonpath)
            End If
            'read first files of job
            If Not String.IsNullOrEmpty(job.FFData?.FirstOrDefault.filename) Then
                'only CSV supported at time, create vor other types
                If Path.GetExtension(job.FFData?.FirstOrDefault.filename).Trim(".").ToLower = "csv" Then
                    Dim rows As New List(Of String())
                    ' The encoding is taken from the job's original path but is used when reading
                    ' CSVPath below.
                    Dim chardetenc As Encoding = GetEncoding(job.FFData?.FirstOrDefault.path)
                    Dim delimiter As String = ";"

                    ' GetUnlockedFFP gives a path to read in _1 and a flag in _2. When the flag is
                    ' "true", the file at _1 is deleted at the end of this branch.
                    Dim ffpath = GetUnlockedFFP(job.FFData?.FirstOrDefault.path)
                    Dim CSVPath As String = ffpath._1
                    ' This read only serves delimiter detection and the empty-file check; the
                    ' parser reads the file again below with the detected encoding.
                    Dim lines As String() = IO.File.ReadAllLines(CSVPath)
                    If lines.Count > 0 Then

                        ' Splitting the header line on each candidate gives field counts, and the
                        ' delimiter changes only when one count is strictly largest. Example:
                        ' "id,name;x" gives 2, 2 and 1, so there is no winner and ";" stays.
                        ' "id,name,city" gives 1, 3 and 1, so "," is chosen.
                        Dim semic = lines(0).Split(";").Length
                        Dim commas = lines(0).Split(",").Length
                        Dim blanks = lines(0).Split(" ").Length
                        If semic > commas And semic > blanks Then delimiter = ";"
                        If commas > semic And commas > blanks Then delimiter = ","
                        If blanks > semic And blanks > commas Then delimiter = " "
                        Using sr As New StreamReader(CSVPath, chardetenc)

                            Dim InputStm As New Microsoft.VisualBasic.FileIO.TextFieldParser(sr)

                            With InputStm
                                .TextFieldType = FileIO.FieldType.Delimited
                                .Delimiters = New String() {delimiter}
                                .HasFieldsEnclosedInQuotes = True ' to handles any quoted strings successfully
                                ' Spaces around each field are removed, so header keys and values
                                ' come out trimmed.
                                .TrimWhiteSpace = True
                            End With
                            Dim arr As String()
                            While Not InputStm.EndOfData
                                Try
                                    ' ReadFields applies the delimiter and the quotes, so a quoted
                                    ' field may hold the delimiter. Blank lines are skipped.
                                    arr = InputStm.ReadFields()
                                    If arr IsNot Nothing Then
                                        rows.Add(arr)
                                    End If
                                Catch ex As FileIO.MalformedLineException
                                    ' A malformed line, for example one with an unclosed quote, is
                                    ' reported and skipped, and reading goes on with the next
                                    ' line.
                                    UpdUILog($"Die Zeile wird übersprungen: {ex.Message}", UIInfoLevel.error)
                                    WriteError($"MakeJSONFromData CSV: {ex.Message} Zeile wird übersprungen.")
                                End Try
                            End While
                        End Using
                        ' If no line was read, rows(0) throws and the outer catch turns this
                        ' into "false".
                        Dim HeaderList As List(Of String) = rows(0).ToList
                        ' Each ExpandoObject is used as a dictionary, so the header names become
                        ' the property names when serialized.
                        Dim ObjectList As New List(Of IDictionary(Of String, Object))
                        'starting with line 1 cause header is 0
                        For l As Integer = 1 To rows.Count - 1
                            ' Adding the same header name twice throws, so duplicate column names
                            ' make the outer catch return "false".
                            Dim Obj As IDictionary(Of String, Object) = New ExpandoObject
                            ' The loop runs over the header's width, so fields past it are
                            ' dropped. A row with fewer fields than the header throws on
                            ' rows(l)(i), and the outer catch turns that into "false".
                            For i As Integer = 0 To rows(0).Length - 1
                                ' Empty fields are stored as "" rather than null, so every key
                                ' appears in every object.
                                If Not String.IsNullOrEmpty(rows(l)(i)) Then
                                    Obj.Add(rows(0)(i), rows(l)(i))
                                Else
                                    Obj.Add(rows(0)(i), "")
                                End If
                            Next
                            ObjectList.Add(Obj)
                        Next
                        ' A CSV with only a header gives no objects. An empty zero-byte JSON file
                        ' is still created and its path returned, so callers see success with no
                        ' content.
                        If ObjectList.Count = 0 Then
                            File.Create(jsonpath).Close()
                            written = True
                        Else
                            Try
                                ' Errors while serializing are logged by this inner handler and
                                ' leave written False, so the result is "false".
                                Using jsonWriter As StreamWriter = File.CreateText(jsonpath)
                                    Dim serializer As JsonSerializer = New JsonSerializer()
                                    serializer.NullValueHandling = NullValueHandling.Include
                                    serializer.Formatting = Formatting.Indented
                                    serializer.Serialize(jsonWriter, ObjectList)
                                End Using
                                written = True
                            Catch ex As Exception
                                If Not String.IsNullOrEmpty(ex.Message) Then
                                    If ex.InnerException IsNot Nothing Then
                                        WriteError($"{System.Reflection.MethodBase.GetCurrentMethod().Name}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                                    Else
                                        WriteError($"{System.Reflection.MethodBase.GetCurrentMethod().Name}: Fehlermeldung: {ex.Message}")
                                    End If
                                End If
                            End Try
                        End If
                    End If
                    If ffpath._2 = "true" AndAlso IO.File.Exists(CSVPath) Then
                        IO.File.Delete(CSVPath)
                    End If
                End If
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    ' The logged detail is the inner exception's own inner message when there is
                    ' one, so at most two levels down are reported.
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
        If written Then
            Return jsonpath
        Else
            Return "false"
        End If

    End Function

    ''' <summary>
    ''' Writes a CSV with the same name next to the JSON file and returns "true", or a German
    ''' message that explains the failure. The JSON must be an array of objects: an empty array or
    ''' null gives the "keine Liste von Objekten" message, and other shapes throw in
    ''' DeserializeObject and return the exception text.
    ''' </summary>
    Public Function MakeCSVFromJSON(FFJP As String) As String
        MakeCSVFromJSON = "false"
        Try
            If Not String.IsNullOrEmpty(FFJP) AndAlso File.Exists(FFJP) Then
                If Path.GetExtension(FFJP).ToLower = ".json" Then
                    Dim dir As String = Path.GetDirectoryName(FFJP)
                    Dim filenameNoExt As String = Path.GetFileNameWithoutExtension(FFJP)
                    ' Example: "C:\jobs\42.json" writes "C:\jobs\42.csv" and replaces any file of
                    ' that name.
                    Dim csvpath As String = Path.Combine(dir, filenameNoExt & ".csv")
                    ' ";" stays the separator unless an existing CSV's header line shows a
                    ' strictly more frequent "," or " ", as in MakeJSONFromData.
                    Dim separator As String = ";"
                    Dim headerList As New List(Of String)
                    Dim go As Boolean = True
                    ' An existing CSV supplies the header and separator, and must be read before
                    ' it is rewritten.
                    If File.Exists(csvpath) Then
                        'read header from existing CSV
                        Dim csvlines As String() = File.ReadAllLines(csvpath)
                        If csvlines?.Count > 0 Then
                            Dim semic = csvlines(0).Split(";").Length
                            Dim commas = csvlines(0).Split(",").Length
                            Dim blanks = csvlines(0).Split(" ").Length
                            If semic > commas And semic > blanks Then separator = ";"
                            If commas > semic And commas > blanks Then separator = ","
                            If blanks > semic And blanks > commas Then separator = " "
                            ' An existing header fixes both the column order and which JSON keys
                            ' are written; keys not in it are dropped.
                            headerList = csvlines(0).Split(separator).ToList
                            If headerList IsNot Nothing Then
                                If headerList.Count > 0 Then
                                    ' The CSV is kept until the JSON has been converted, and then
                                    ' overwritten by WriteAllText below.
                                Else
                                    MakeCSVFromJSON = $"Der Header in der existierenden CSV Datei {csvpath} ist leer"
                                    go = False
                                End If
                            Else
                                MakeCSVFromJSON = $"Der Header in der existierenden CSV Datei {csvpath} kann nicht gelesen werden"
                                go = False
                            End If
                        Else
                            MakeCSVFromJSON = $"Die existierende CSV Datei {csvpath} hat keinen Header"
                            go = False
                        End If
                    End If
                    If go Then
                        Dim jsonstring As String = File.ReadAllText(FFJP)
                        If Not String.IsNullOrEmpty(jsonstring) Then
                            Dim ffdata As List(Of JObject) = JsonConvert.DeserializeObject(Of List(Of JObject))(jsonstring)
                            If ffdata?.Count > 0 Then
                                Dim sb As New StringBuilder
                                ' Without a CSV, the columns come from the first object alone.
                                ' Array and byte values are left out, and keys that appear only in
                                ' later objects get no column.
                                If headerList.Count = 0 Then
                                    'if no header (no CSV) create header from JSON first object
                                    Dim firstobject As JObject = ffdata.FirstOrDefault
                                    For Each jprop As KeyValuePair(Of String, JToken) In firstobject
                                        If jprop.Value.Type <> JTokenType.Array AndAlso jprop.Value.Type <> JTokenType.Bytes Then
                                            headerList.Add(jprop.Key.ToString)
                                        End If
                                    Next
                                End If
                                'append header to CSV
                                sb.AppendLine(Join(headerList.ToArray, separator))
                                'append each line of JSON
                                For Each Obj As JObject In ffdata
                                    Dim tmpList As New List(Of String)
                                    ' Keys are matched case-insensitively and the first match
                                    ' wins. A header with no matching key gets an empty field, so
                                    ' the later values keep their columns.
                                    For Each h As String In headerList
                                        Dim cell As String = ""
                                        For Each p As KeyValuePair(Of String, JToken) In Obj
                                            If p.Key.ToLower = h.ToLower Then
                                                ' A string token gives its text without quotes, and
                                                ' other tokens give their JSON text.
                                                cell = p.Value.ToString
                                                Exit For
                                            End If
                                        Next
                                        tmpList.Add(cell)
                                    Next
                                    sb.AppendLine(Join(tmpList.ToArray, separator))
                                Next
                                ' The whole CSV is built in memory and written in one call, so the
                                ' old CSV is replaced only after every object has been converted.
                                File.WriteAllText(csvpath, sb.ToString)
                                MakeCSVFromJSON = "true"
                            Else
                                MakeCSVFromJSON = $"Die Datei hat keine Liste von Objekten"
                            End If
                        Else
                            MakeCSVFromJSON = $"Die Datei ist leer"
                        End If
                    End If
                Else
                    MakeCSVFromJSON = "Die Datei ist keine JSON Datei"
                End If
            Else
                MakeCSVFromJSON = "Der Pfad ist leer oder die Datei existiert nicht"
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
            ' After an exception its message is the result, so callers must treat anything other
            ' than "true" as failure.
            MakeCSVFromJSON = ex.Message
        End Try
    End Function


    ''' <summary>
    ''' succeeded is "true" when the lookup ran without error and renameFolder is "true" when
    ''' wildcards were applied. rootFolder holds the folder found, or "nodir" if none matched, and
    ''' matchedFolder the folder that the wildcards matched. When the folder is missing and
    ''' wildcards are off, succeeded stays "false".
    ''' </summary>
    Public Function GetWildCardDir(basedir As String) As allUse
        ' succeeded starts as "false" and becomes "true" only in the branches that complete a
        ' lookup; the catch sets it back.
        GetWildCardDir = New allUse With {.succeeded = "false"}
        Try
            ' An existing folder is returned unchanged and no wildcards are tried for it.
            If Directory.Exists(basedir) Then
                GetWildCardDir.succeeded = "true"
                GetWildCardDir.rootFolder = basedir
                GetWildCardDir.renameFolder = "false"
            Else
                If WildCardDir.useit Then
                    ' The search runs in the parent of basedir and uses the last segment as the
                    ' pattern. A basedir with no parent leaves Parent as Nothing, and the catch
                    ' then reports failure.
                    Dim dinf As New DirectoryInfo(basedir)
                    Dim folder As String = dinf.Parent.FullName
                    Dim filter As String = dinf.Name
                    ' Start wildcards replace the first amount characters with "?". Example:
                    ' basedir "D:\in\AB1234" with amount 2 turns the filter "AB1234" into
                    ' "??1234". An amount larger than the name throws here as well.
                    If WildCardDir.start Then
                        filter = filter.Substring(WildCardDir.amount)
                        Dim qma As String = ""
                        For x As Integer = 1 To WildCardDir.amount
                            qma += "?"
                        Next
                        filter = qma & filter
                    End If
                    ' End wildcards work on the filter as already changed above. With both set and
                    ' amount 2, "AB1234" becomes "??1234" and then "??12??".
                    If WildCardDir.[end] Then
                        ' An amount larger than the name makes Substring throw, and the catch sets
                        ' succeeded back to "false".
                        filter = filter.Substring(0, filter.Length - WildCardDir.amount)
                        Dim qme As String = ""
                        For x As Integer = 1 To WildCardDir.amount
                            qme += "?"
                        Next
                        filter = filter & qme
                    End If
                    ' Directory.GetDirectories treats each "?" as zero or one character, so
                    ' "??1234" also matches "1234" or "X1234".
                    Dim matches As String() = Directory.GetDirectories(folder, filter)
                    ' Only the first entry returned is used. No match still counts as a successful
                    ' lookup with rootFolder "nodir", so callers must check rootFolder as well as
                    ' succeeded.
                    If matches.Count > 0 Then
                        GetWildCardDir.succeeded = "true"
                        GetWildCardDir.rootFolder = matches(0)
                        GetWildCardDir.matchedFolder = matches(0)
                        GetWildCardDir.renameFolder = "true"
                    Else
                        GetWildCardDir.succeeded = "true"
                        GetWildCardDir.rootFolder = "nodir"
                        GetWildCardDir.renameFolder = "true"
                    End If
                End If

            End If

        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
            GetWildCardDir.succeeded = "false"
        End Try
    End Function

    ''' <summary>
    ''' Parses a setting of the form "flags,amount", such as "se,3", into a cosWildCard. Null, empty
    ''' or comma-free input returns the new object with none of its fields set.
    ''' </summary>
    Public Function ConvertWildCardString(wcs As String) As cosWildCard
        ConvertWildCardString = New cosWildCard
        Try
            If Not String.IsNullOrEmpty(wcs) Then
                Dim wcarr As String() = wcs.Split(",")
                If wcarr.Length > 1 Then
                    ConvertWildCardString.basestring = wcs
                    ConvertWildCardString.useit = True
                    ' Flags are found by substring, so "s", "se" and "es" all work in any order,
                    ' and parts after the second are ignored.
                    If wcarr(0).ToLower.Contains("s") Then ConvertWildCardString.start = True
                    If wcarr(0).ToLower.Contains("e") Then ConvertWildCardString.[end] = True
                    ' A non-numeric amount turns useit off again and leaves amount at 0.
                    ' Integer.TryParse accepts surrounding spaces, so "s, 3" still works.
                    If Not Integer.TryParse(wcarr(1), ConvertWildCardString.amount) Then
                        ConvertWildCardString.useit = False
                    End If
                    ' "se,3" gives "Start: 3 Wildcards, Ende: 3 Wildcards" and "e,2" gives "Ende:
                    ' 2 Wildcards". Valid input with neither flag gives "" while useit stays True,
                    ' and GetWildCardDir then searches for the unchanged name.
                    If ConvertWildCardString.useit Then
                        ConvertWildCardString.Description = ""
                        If ConvertWildCardString.start Then ConvertWildCardString.Description = String.Format("Start: {0} Wildcards", ConvertWildCardString.amount.ToString)
                        If ConvertWildCardString.[end] Then
                            If ConvertWildCardString.start Then
                                ConvertWildCardString.Description = String.Format("{0}, Ende: {1} Wildcards", ConvertWildCardString.Description, ConvertWildCardString.amount.ToString)
                            Else
                                ConvertWildCardString.Description = String.Format("Ende: {0} Wildcards", ConvertWildCardString.amount.ToString)
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
    End Function

    Private Sub AbmeldenB_Click(sender As Object, e As RoutedEventArgs)
        Logout()
    End Sub

    ''' <summary>
    ''' Clears the four session fields, shows the login button instead of the logout button, and
    ''' disables the job details and TSB. The log entry uses Username, which this method leaves
    ''' unchanged.
    ''' </summary>
    Private Sub Logout()
        Try
            UpdUILog($"Benutzer {Username} erfolgreich abgemeldet", UIInfoLevel.info)
            ujwt = ""
            urjwt = ""
            Uid = ""
            UserID = ""
            usernameL.Content = "nicht angemeldet"
            AbmeldenB.Visibility = Visibility.Collapsed
            AnmeldenB.Visibility = Visibility.Visible
            JobDetailsDP.IsEnabled = False
            TSB.IsEnabled = False

        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Parses first and then stores the raw text in WildCardDirFFP, so the file keeps exactly what
    ''' was typed, even input that parses with useit False. If the write fails, the new setting is
    ''' still active for this session.
    ''' </summary>
    Private Sub SaveWCDB_Click(sender As Object, e As RoutedEventArgs) Handles SaveWCDB.Click
        Try
            WildCardDir = ConvertWildCardString(WildCardDirTB.Text)
            File.WriteAllText(WildCardDirFFP, WildCardDirTB.Text)
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
    End Sub

    Private Sub GoBackgroundB_Click(sender As Object, e As RoutedEventArgs) Handles GoBackgroundB.Click
        WindowState = WindowState.Minimized
    End Sub

    Private Sub LoadLastUILog()
        Try
            Dim UILogFFP As String = ExeDir & "\Log\lastuilog.rtf"
            If File.Exists(UILogFFP) Then
                ' Selecting everything first makes Selection.Load replace the whole document with
                ' the file's content instead of inserting it at the caret.
                logRTB.SelectAll()
                ' The stream is closed after loading, so that SaveUILog can replace the file.
                Using fs As New FileStream(UILogFFP, FileMode.Open)
                    logRTB.Selection.Load(fs, DataFormats.Rtf)
                End Using
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Shared, so it can be called without a window instance. It appends a timestamped entry to
    ''' Error\yyyy-MM-dd.txt beside the executing assembly, one file per local day, and by default
    ''' also shows the message in the UI log.
    ''' </summary>
    Public Shared Sub WriteError(errorMessage As String, Optional updUI As Boolean = True)
        ' Every exception, including one from UpdUILog, is swallowed, so the catch blocks that
        ' call this method never get a second exception.
        Try
            Dim errdir As String = $"{System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)}\Error"
            Dim errpath As String = $"{errdir}\{Date.Today.ToString("yyyy-MM-dd")}.txt"

            If Not Directory.Exists(errdir) Then
                Directory.CreateDirectory(errdir)
            End If
            If Not File.Exists(errpath) Then
                File.Create(errpath).Close()
            End If
            ' Each entry is a blank line, a timestamp line, a message line and a separator line.
            Using str As StreamWriter = File.AppendText(errpath)
                str.WriteLine(vbNewLine & "Log Entry : " & DateTime.Now.ToString)
                str.WriteLine("Error Message: " & errorMessage)
                str.WriteLine("__________________________")
                str.Flush()
                str.Close()
            End Using
            If updUI Then
                UpdUILog(errorMessage, UIInfoLevel.error)
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' When the argument is omitted, CallerMemberName fills it with the calling member's name, so
    ''' GetCaller() inside a catch block yields that method's name, for example "MakeCSVFromJSON".
    ''' </summary>
    Public Shared Function GetCaller(<CallerMemberName> Optional ByVal memberName As String = "") As String
        GetCaller = memberName
    End Function

    ''' <summary>
    ''' Returns the folder of fullPath relative to basePath, in lowercase with "/" separators, or ""
    ''' when any step throws.
    ''' </summary>
    Private Function GetRelativePath(fullPath As String, basePath As String) As String
        GetRelativePath = ""
        Try
            Dim fi As New FileInfo(fullPath)
            ' Lowercasing both paths makes the match case-insensitive and also makes the result
            ' lowercase.
            Dim baseUri As New Uri(basePath.ToLower)
            Dim fileUri As New Uri(fi.DirectoryName.ToLower)
            Dim relativeUri As Uri = baseUri.MakeRelativeUri(fileUri)
            Dim relativePath As String = relativeUri.ToString
            ' Example: with basePath "C:\Data\In" and fullPath "C:\Data\In\Sub\a.txt", the base
            ' has no trailing separator and counts as a file, so the relative URI is "in/sub", and
            ' cutting through the first "/" leaves "sub". A file directly in basePath gives equal
            ' URIs and "". When there is no "/", IndexOf returns -1 and the whole string is kept.
            GetRelativePath = relativePath.Substring(relativePath.IndexOf("/") + 1, relativePath.Length - relativePath.IndexOf("/") - 1)
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}")
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}")
                End If
            End If
        End Try
    End Function

End Class
