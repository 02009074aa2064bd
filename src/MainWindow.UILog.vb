' Keeps a WPF rich text log pane, fetches a token from a web service, and uploads the pane's
' content as RTF. UpdUILog appends a timestamped paragraph on the UI thread. Once the pane holds
' more than 600 paragraphs and no upload is running, it sets UIUploading and awaits UploadUILog.
' UploadUILog saves a copy through SaveUILog, writes the pane to a temporary RTF file, POSTs it
' and clears UIUploading; UpdUILog then drops the uploaded paragraphs. GetdJWT stores the token in
' djwt, which UploadUILog sends as its hash, and both methods share the Proxy and domain settings.
Imports System.Net
Imports System.Net.Http.Headers
Imports System.Net.Security
Imports System.Text
Imports System.Security.Cryptography
Imports System.IO
Imports System.Security
Imports Newtonsoft.Json.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports System.Windows.Markup
Imports Newtonsoft.Json
Imports System.Windows.Threading
Imports System.Net.Http

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' POSTs three fixed fields as JSON to GetcosCDJWT and returns True only when the reply carries
    ''' a non-empty d member, which it then stores in djwt and persists with Login.ProtectSave.
    ''' Every other outcome is logged through WriteError and returns False, since the Catch takes
    ''' every exception.
    ''' </summary>
    Private Async Function GetdJWT() As Task(Of Boolean)
        Dim _client As HttpClient = New HttpClient()
        ' With a proxy set, the plain client is disposed and replaced by one whose handler routes
        ' through that proxy; the True argument of WebProxy bypasses it for local addresses.
        If Not String.IsNullOrEmpty(Proxy) Then
            Dim handler As HttpClientHandler = New HttpClientHandler()
            handler.Proxy = New WebProxy(Proxy, True)
            handler.UseProxy = True
            _client.Dispose()
            _client = New HttpClient(handler)
        End If
        ' Starts as an empty message so the Finally can dispose it even when PostAsync never
        ' assigns a reply.
        Dim response As New HttpResponseMessage
        Dim erfolg As Boolean = False
        Try
            ' Null members are left out and the JSON is written without indentation.
            Dim jsonSetting As New JsonSerializerSettings With {
                .NullValueHandling = NullValueHandling.Ignore,
                .Formatting = Formatting.None
            }
            'dynamic expando object Client
            Dim obj As Object = New Dynamic.ExpandoObject()
            ' Late-bound assignments on the ExpandoObject create these members, which Json.NET
            ' writes as the keys of one JSON object.
            With obj
                .cpid = "YOUR_CP_ID"
                .custid = "YOUR_CUSTOMER_ID"
                .hash = "YOUR_HASH"
            End With
            Dim json As String = JsonConvert.SerializeObject(obj, jsonSetting)
            _client.DefaultRequestHeaders.Accept.Clear()
            _client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
            response = Await _client.PostAsync(String.Format("https://{0}/FileManagement2.svc/GetcosCDJWT", domain), New StringContent(json, Encoding.UTF8, "application/json"))
            If response.IsSuccessStatusCode Then
                Dim resUString = Await response.Content.ReadAsStringAsync
                Dim ret As RespString = JsonConvert.DeserializeObject(Of RespString)(resUString)
                ' The ?. guards a body that deserializes to Nothing, such as the literal null; an
                ' empty d also counts as failure.
                If Not String.IsNullOrEmpty(ret?.d) Then
                    djwt = ret.d
                    Login.ProtectSave(djwt, djwtFFP)
                    erfolg = True
                Else
                    WriteError("GetUploaderJWT: Fehler beim Ausführen! Antwort: " & ret?.d, True)
                End If
            Else
                WriteError($"GetUploaderJWT: Fehler beim HTTPClient, Fehlermeldung: {response.StatusCode.ToString}", True)
            End If
        Catch ex As Exception
            ' An exception with an empty message is not logged; otherwise the reported inner
            ' message is the deepest of at most two nested levels.
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller("GetdJWT")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}", True)
                Else
                    WriteError($"{GetCaller("GetdJWT")}: Fehlermeldung: {ex.Message}", True)
                End If
            End If
        Finally
            response.Dispose()
            _client.Dispose()
        End Try
        Return erfolg
    End Function

    ''' <summary>
    ''' Shared, so it reaches the window through Current; as an Async Sub it cannot be awaited, and
    ''' it catches its own errors. Example: with 600 paragraphs, a new entry makes 601, so 601 &gt;
    ''' 600 starts an upload; entries added while it runs still append, but none starts a second
    ''' upload because UIUploading stays True.
    ''' </summary>
    Public Shared Async Sub UpdUILog(text As String, Optional level As UIInfoLevel = UIInfoLevel.info)
        Try
            Dim startUpload As Boolean = False
            ' The timestamp is taken before dispatching, so it records when the call was made
            ' rather than when the UI thread got to it.
            Dim logText As String = String.Format("{0}: {1}", DateTime.Now.ToString("dd.MM.yyyy HH:mm:ss"), text)
            Await Application.Current.Dispatcher.InvokeAsync(Sub()
                                                                 ' The level's enum name in parentheses, for example
                                                                 ' "(info)".
                                                                 Dim levelText As String = String.Format("({0})", level.ToString)
                                                                 Dim par As New Paragraph
                                                                 With par
                                                                     .Foreground = New SolidColorBrush(Colors.Black)
                                                                     .Inlines.Add(levelText)
                                                                     .Inlines.Add(" ")
                                                                     .Inlines.Add(logText)
                                                                 End With
                                                                 With Current.logRTB.Document.Blocks
                                                                     .Add(par)
                                                                 End With
                                                                 ' Set inside the dispatcher callback and read after
                                                                 ' the Await, so the count reflects this entry; the
                                                                 ' 601st paragraph triggers the upload unless one is
                                                                 ' running, and the flag is taken on the UI thread.
                                                                 startUpload = Current.logRTB.Document.Blocks.Count > 600 AndAlso Not Current.UIUploading
                                                                 If startUpload Then Current.UIUploading = True
                                                             End Sub)
            If startUpload Then
                ' UploadUILog clears the flag after its POST, when no RTF file was written, when no
                ' uploader name is set, or on an exception.
                Dim sentBlocks As Integer = Await Current.UploadUILog(Nothing, True)
                ' Only the paragraphs of the uploaded snapshot are removed, so paragraphs added
                ' during the POST stay for the next upload.
                Await Application.Current.Dispatcher.InvokeAsync(Sub()
                                                                     ' Removing FirstBlock repeatedly drops the oldest
                                                                     ' paragraphs. Example: 601 were uploaded and 5
                                                                     ' arrived during the POST, so the count is 606; 601
                                                                     ' are removed and 5 remain. When sentBlocks is
                                                                     ' Integer.MaxValue, Math.Min limits the loop to the
                                                                     ' current count, which empties the pane.
                                                                     For i As Integer = 1 To Math.Min(sentBlocks, Current.logRTB.Document.Blocks.Count)
                                                                         Current.logRTB.Document.Blocks.Remove(Current.logRTB.Document.Blocks.FirstBlock)
                                                                     Next
                                                                 End Sub)

            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller("UpdUILog")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}", True)
                Else
                    WriteError($"{GetCaller("UpdUILog")}: Fehlermeldung: {ex.Message}", True)
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns how many of the pane's first paragraphs are done with: those saved for the upload,
    ''' or all of them when nothing was saved.
    ''' </summary>
    Public Async Function UploadUILog(datum As String, wait As Boolean) As Task(Of Integer)
        ' Integer.MaxValue is returned when no snapshot was counted, which tells the caller's
        ' Math.Min to clear everything.
        Dim sentBlocks As Integer = Integer.MaxValue
        Dim _client As HttpClient = New HttpClient()
        If Not String.IsNullOrEmpty(Proxy) Then
            Dim handler As HttpClientHandler = New HttpClientHandler()
            handler.Proxy = New WebProxy(Proxy, True)
            handler.UseProxy = True
            _client.Dispose()
            _client = New HttpClient(handler)
        End If
        Dim response As New HttpResponseMessage
        Try
            If Not String.IsNullOrEmpty(UploaderName) Then
                ' The snapshot is taken after this 10-second delay, so paragraphs added during the
                ' delay are uploaded and counted too.
                If wait Then Await Task.Delay(10000)
                ' Only used to name the uploaded file; a missing value becomes the current time,
                ' for example 2024_01_31_14_05_09.rtf.
                If String.IsNullOrEmpty(datum) Then
                    datum = DateTime.Now.ToString("yyyy_MM_dd_HH_mm_ss")
                End If
                Dim logrtfFn As String
                If Not Directory.Exists(ExeDir & "\Log") Then
                    Directory.CreateDirectory(ExeDir & "\Log")
                End If
                logrtfFn = ExeDir & "\Log\templog.rtf"
                ' Removing the old temporary file means the File.Exists check below only sees a
                ' file written by this call.
                If File.Exists(logrtfFn) Then
                    File.Delete(logrtfFn)
                End If
                ' SaveUILog runs synchronously up to its first Await, so its dispatcher write to
                ' lastuilog.rtf is queued ahead of the one below at the same priority.
                SaveUILog()

                ' Saving and counting in one dispatcher callback makes sentBlocks match exactly
                ' the paragraphs written to the file.
                Await Application.Current.Dispatcher.InvokeAsync(Sub()
                                                                     SaveRichTextBox(logRTB, logrtfFn)
                                                                     sentBlocks = logRTB.Document.Blocks.Count
                                                                 End Sub)
                If IO.File.Exists(logrtfFn) Then
                    Dim fileText As String = IO.File.ReadAllText(logrtfFn)
                    Dim jsonSetting As New JsonSerializerSettings With {
                        .NullValueHandling = NullValueHandling.Ignore,
                        .Formatting = Formatting.None
                    }
                    ' The uploader name, the RTF text and the file name are serialized into a
                    ' string, which is then nested as a string value in the outer object, so the
                    ' RTF is JSON-encoded twice.
                    Dim upldjsonString As String = JsonConvert.SerializeObject(New uploadjson With {._1 = UploaderName, ._2 = fileText, ._3 = String.Format("{0}.rtf", datum)}, jsonSetting)
                    Dim obj As Object = New Dynamic.ExpandoObject()
                    With obj
                        .UploadData = upldjsonString
                        .cpid = UploaderName
                        .hash = djwt
                    End With
                    Dim json As String = JsonConvert.SerializeObject(obj, jsonSetting)
                    _client.DefaultRequestHeaders.Accept.Clear()
                    _client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                    response = Await _client.PostAsync(String.Format("https://{0}/FileManagement2.svc/SaveCPUILog", domain), New StringContent(json, Encoding.UTF8, "application/json"))
                    ' The flag is cleared as soon as the POST returns, before the status check, so
                    ' a failed status still lets a later entry trigger the next upload; a
                    ' successful body is read and discarded.
                    UIUploading = False
                    If response.IsSuccessStatusCode Then
                        Await response.Content.ReadAsStringAsync
                    Else
                        WriteError($"UploadUILog: Fehler beim HTTPClient, Fehlermeldung: {response.StatusCode.ToString}", True)
                    End If
                Else
                    UIUploading = False
                End If
            Else
                ' Every branch that skips the POST clears the flag too, otherwise UpdUILog would
                ' never start another upload.
                UIUploading = False
                JobMessageL.Content = "Bitte geben Sie einen Namen für den connectSchool Uploader ein"
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller("UploadUILog")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}", True)
                Else
                    WriteError($"{GetCaller("UploadUILog")}: Fehlermeldung: {ex.Message}", True)
                End If
            End If
            ' Also cleared on any exception, for the same reason.
            UIUploading = False
        Finally
            response.Dispose()
            _client.Dispose()
        End Try
        Return sentBlocks
    End Function

    ''' <summary>
    ''' Overwrites lastuilog.rtf with the current pane and logs any error instead of throwing it.
    ''' </summary>
    Private Async Sub SaveUILog()
        Try
            Dim logrtfFn As String
            If Not Directory.Exists(ExeDir & "\Log") Then
                Directory.CreateDirectory(ExeDir & "\Log")
            End If
            logrtfFn = ExeDir & "\Log\lastuilog.rtf"
            If File.Exists(logrtfFn) Then
                File.Delete(logrtfFn)
            End If
            ' The RichTextBox belongs to the UI thread, so the save runs through its dispatcher.
            Await Application.Current.Dispatcher.InvokeAsync(Sub()
                                                                 SaveRichTextBox(logRTB, logrtfFn)
                                                             End Sub)
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller("SaveUILog")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}", True)
                Else
                    WriteError($"{GetCaller("SaveUILog")}: Fehlermeldung: {ex.Message}", True)
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes the whole document of rtb to path as RTF, the form that LoadLastUILog reads back.
    ''' Errors reach the callers, which log them.
    ''' </summary>
    Private Sub SaveRichTextBox(rtb As RichTextBox, path As String)
        ' FileMode.Create creates the file or truncates an existing one. Both callers invoke this
        ' method inside a Dispatcher callback, because the RichTextBox document may only be read
        ' on its own thread.
        Using fs As New FileStream(path, FileMode.Create)
            Dim range As New TextRange(rtb.Document.ContentStart, rtb.Document.ContentEnd)
            range.Save(fs, DataFormats.Rtf)
        End Using
    End Sub
End Class
