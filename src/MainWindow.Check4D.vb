' Check4D publishes a job's changes to the server. It sends the files whose checked flag is false
' as a deletion list and removes them from the job once that upload succeeds. When a file was
' uploaded or deletions were found, it raises the job's version, writes all jobs to the local jobs
' JSON, and then either uploads that JSON (non-scrollable jobs) or builds, sorts and uploads a
' media list for scrollable folder jobs. Every upload posts a file to cybeTra.ashx on domain, told
' apart by the subtype query value and carrying djwt as hash. The restart button handler reruns
' the background jobs with ForceUpload raised for that run.
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Threading
Imports HtmlAgilityPack
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports Newtonsoft.Json

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' CurJob is changed in place and also returned. HaveUploadedFile forces the version bump and
    ''' republishing even when nothing was deleted. Every exception is caught, so the caller always
    ''' gets CurJob back, possibly only partly updated.
    ''' </summary>
    Private Async Function Check4D(CurJob As Job, HaveUploadedFile As Boolean) As Task(Of Job)
        Try
            Dim DelJobs As New List(Of Job)
            ' DelJob copies only id and isscrollable, plus below the filenames, so the deletion
            ' payload carries no other job data.
            Dim DelJob As New Job
            DelJob.id = CurJob.id
            DelJob.isscrollable = CurJob.isscrollable

            Dim dels As Boolean = False
            ' Only Ordner entries are scanned, and an entry joins DelJob only when it has an
            ' unchecked file. For example, a folder with a (checked) and b (unchecked) yields one
            ' FFD listing only b.
            For Each SubJob As JobFFData In CurJob.FFData
                If SubJob.type = JobFFData.FFDataType.Ordner Then
                    Dim FFD As New JobFFData
                    FFD.path = SubJob.path
                    Dim IsDel As Boolean = False
                    For Each FileData As JobFFData.FolderFiles In SubJob.allfolderfiles
                        If Not FileData.checked Then
                            FFD.allfolderfiles.Add(New JobFFData.FolderFiles With {.filename = FileData.filename})
                            UpdUILog(String.Format("Die Datei {0} aus dem Job {1} wurde gelöscht", Path.GetFileName(FileData.filename), CurJob.name), UIInfoLevel.info)
                            dels = True
                            IsDel = True
                        End If
                    Next

                    If IsDel Then
                        DelJob.FFData.Add(FFD)
                    End If
                End If
            Next

            ' DelJobs holds at most this one job, so Count > 0 below means at least one unchecked
            ' file was found.
            If dels Then
                DelJobs.Add(DelJob)
            End If

            Dim querystring As New Specialized.NameValueCollection
            ' The client is created before the branch, and each path below disposes it.
            Dim VersionClient = New WebClient()
            If Not String.IsNullOrEmpty(Proxy) Then
                VersionClient.Proxy = New WebProxy(Proxy, True)
            End If

            Dim PostUrl As New Uri(String.Format("https://{0}/cybeTra.ashx", domain))

            ' These settings serve both the DelJobs and the AllJobs serialization; null members
            ' are left out of both.
            Dim newsets As New JsonSerializerSettings()
            newsets.NullValueHandling = NullValueHandling.Ignore
            newsets.Formatting = Formatting.Indented

            If DelJobs.Count > 0 Then
                ' The query values travel with the uploaded file; subtype names the kind of
                ' payload and id stays empty for this one.
                querystring.Add("id", "")
                querystring.Add("subtype", "allfiles2deljson")
                querystring.Add("fftype", "")
                querystring.Add("folder", "")
                querystring.Add("hash", djwt)
                querystring.Add("isstart", "false")

                VersionClient.QueryString = querystring

                Dim json As String = JsonConvert.SerializeObject(DelJobs, newsets)
                File.WriteAllText(deljobsjsonFFP, json, Encoding.UTF8)

                Try
                    ' Files leave CurJob only after the await finishes without an exception. A
                    ' failed upload leaves the unchecked files in the job, so the next call
                    ' reports them again.
                    Await VersionClient.UploadFileTaskAsync(PostUrl, deljobsjsonFFP)

                    ' This pass covers every FFData entry, not only Ordner ones.
                    For Each SFD As JobFFData In CurJob.FFData
                        Dim dellist As New List(Of JobFFData.FolderFiles)
                        For Each removeFiles As JobFFData.FolderFiles In SFD.allfolderfiles
                            If Not removeFiles.checked Then
                                dellist.Add(removeFiles)
                            End If
                        Next

                        ' Removal runs as a second pass because changing a list while a For Each
                        ' enumerates it throws InvalidOperationException.
                        For Each de As JobFFData.FolderFiles In dellist
                            SFD.allfolderfiles.Remove(de)
                        Next
                    Next
                Catch ex As Exception
                    ' Nothing is written when the message is empty. Otherwise the log shows the
                    ' outer message and the deepest of at most two inner exception levels.
                    If Not String.IsNullOrEmpty(ex.Message) Then
                        If Not ex.InnerException Is Nothing Then
                            WriteError(String.Format("{0}: Fehlermeldung: {1}, InnerException: {2}", GetCaller("Check4D"), ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)), True)
                        Else
                            WriteError(String.Format("{0}: Fehlermeldung: {1}", GetCaller("Check4D"), ex.Message), True)
                        End If
                    End If

                    UpdUILog(String.Format("Fehler beim Ausführen des Jobs {0}. Fehlermeldung: {1}", CurJob.name, ex.Message), UIInfoLevel.info)
                Finally
                    VersionClient.Dispose()
                End Try
            Else
                VersionClient.Dispose()
            End If

            ' This also runs when the deletion upload above failed, because DelJobs was filled
            ' before the upload was tried.
            If HaveUploadedFile OrElse DelJobs.Count > 0 Then
                Dim ver As Integer = 0
                If Not String.IsNullOrEmpty(CurJob.version) Then
                    ' TryParse leaves ver at 0 when parsing fails, so "7" becomes "8", and an
                    ' empty or non-numeric version becomes "1".
                    Integer.TryParse(CurJob.version, ver)
                End If

                ver += 1
                CurJob.version = ver.ToString
                ' The whole AllJobs collection is written, so the new version reaches the file
                ' only when CurJob is one of its items. This overload writes UTF-8 without a BOM,
                ' unlike the deletion file written with Encoding.UTF8.
                Dim json As String = JsonConvert.SerializeObject(AllJobs, newsets)
                File.WriteAllText(jobsjsonFFP, json)

                'UploadNewJson
                If Not CurJob.isscrollable Then
                    querystring = New Specialized.NameValueCollection
                    querystring.Add("id", "")
                    querystring.Add("subtype", "alljobsjson")
                    querystring.Add("fftype", "")
                    querystring.Add("folder", "")
                    querystring.Add("hash", djwt)
                    querystring.Add("isstart", "false")
                    ' teid comes from the first FFData entry, with an empty string in place of a
                    ' null.
                    querystring.Add("teid", If(String.IsNullOrEmpty(CurJob.FFData.FirstOrDefault().teid), "", CurJob.FFData.FirstOrDefault().teid))
                    ' A fresh client is needed because the earlier one was already disposed.
                    VersionClient = New WebClient()
                    If Not String.IsNullOrEmpty(Proxy) Then
                        VersionClient.Proxy = New WebProxy(Proxy, True)
                    End If

                    Try
                        VersionClient.QueryString = querystring

                        Await VersionClient.UploadFileTaskAsync(PostUrl, jobsjsonFFP)
                    Catch ex As Exception
                        If Not String.IsNullOrEmpty(ex.Message) Then
                            If Not ex.InnerException Is Nothing Then
                                WriteError(String.Format("{0}: Fehlermeldung: {1}, InnerException: {2}", GetCaller("Check4D"), ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)), True)
                            Else
                                WriteError(String.Format("{0}: Fehlermeldung: {1}", GetCaller("Check4D"), ex.Message), True)
                            End If
                        End If

                        UpdUILog(String.Format("Fehler beim Ausführen des Jobs {0}. Fehlermeldung: {1}", CurJob.name, ex.Message), UIInfoLevel.info)
                    Finally
                        VersionClient.Dispose()
                    End Try
                End If

                ' The media list is built only for scrollable jobs whose first FFData entry is a
                ' folder, and only that entry's files are listed.
                If CurJob.isscrollable AndAlso CurJob.FFData.Count > 0 AndAlso CurJob.FFData.FirstOrDefault.type = JobFFData.FFDataType.Ordner Then
                    Dim mediaposts As New List(Of SoMePost)
                    Dim medialistFFP As String = String.Format("{0}\{1}.json", ExeDir, CurJob.id)
                    Dim prelink As String = String.Format("https://{0}/Info/{1}/", domain, CurJob.id)
                    Dim folderfiles As List(Of JobFFData.FolderFiles) = CurJob.FFData.FirstOrDefault()?.allfolderfiles

                    For Each ffs As JobFFData.FolderFiles In folderfiles
                        ' Files that no longer exist are skipped without a log entry.
                        If File.Exists(ffs.filename) Then
                            Try
                                Dim ftype As String = GetFileType(ffs.filename)
                                ' GetFileType results other than these five are ignored, so such
                                ' files never appear in the list.
                                Select Case ftype
                                    Case "movie", "image", "gif"
                                        Dim spb As New SoMePost
                                        Dim mediatype As String = "img"
                                        ' Media src links are HTML-encoded; the office/pdf
                                        ' linktostory below is not.
                                        Dim link As String = WebUtility.HtmlEncode(prelink & Path.GetFileName(ffs.filename))

                                        ' Movies are typed "video" and get tts from
                                        ' GetVideoDuration; image and gif both become "img" with
                                        ' no tts.
                                        If ftype = "movie" Then
                                            mediatype = "video"
                                            Dim tts As String = GetVideoDuration(ffs.filename)
                                            spb.medias.Add(New MediaData With {.src = link, .type = mediatype, .provider = "mis", .tts = tts})
                                        Else
                                            spb.medias.Add(New MediaData With {.src = link, .type = mediatype, .provider = "mis"})
                                        End If

                                        ' Side files sit next to the media. For C:\x\clip.mp4, the
                                        ' title comes from C:\x\clip_t.txt and the description
                                        ' from C:\x\clip_d.txt. The same text fills both the html
                                        ' and text fields, and an empty side file changes nothing.
                                        If File.Exists(String.Format("{0}\{1}_t.txt", Path.GetDirectoryName(ffs.filename), Path.GetFileNameWithoutExtension(ffs.filename))) Then
                                            Dim str As String = File.ReadAllText(String.Format("{0}\{1}_t.txt", Path.GetDirectoryName(ffs.filename), Path.GetFileNameWithoutExtension(ffs.filename)))
                                            If Not String.IsNullOrEmpty(str) Then
                                                spb.titlehtml = str
                                                spb.titletext = str
                                            End If
                                        End If

                                        If File.Exists(String.Format("{0}\{1}_d.txt", Path.GetDirectoryName(ffs.filename), Path.GetFileNameWithoutExtension(ffs.filename))) Then
                                            Dim str As String = File.ReadAllText(String.Format("{0}\{1}_d.txt", Path.GetDirectoryName(ffs.filename), Path.GetFileNameWithoutExtension(ffs.filename)))
                                            If Not String.IsNullOrEmpty(str) Then
                                                spb.descriptionhtml = str
                                                spb.descriptiontext = str
                                            End If
                                        End If

                                        ' Only the bare file name is kept, so the post holds no
                                        ' local directory.
                                        spb.filename = Path.GetFileName(ffs.filename)
                                        spb.lastwrite = ffs.lastwrite

                                        mediaposts.Add(spb)
                                    Case "office", "pdf"
                                        Dim spb As New SoMePost
                                        spb.linktostory = prelink & Path.GetFileName(ffs.filename)
                                        spb.filename = Path.GetFileName(ffs.filename)
                                        spb.filenameoext = Path.GetFileNameWithoutExtension(ffs.filename)
                                        spb.lastwrite = ffs.lastwrite
                                        ' foldername is the last segment of the containing
                                        ' directory, e.g. C:\docs\Reports\a.pdf gives Reports.
                                        Dim dir = New DirectoryInfo(Path.GetDirectoryName(ffs.filename))
                                        If dir IsNot Nothing Then
                                            spb.foldername = dir.Name
                                        End If
                                        mediaposts.Add(spb)
                                End Select
                            Catch ex As Exception
                                ' A failure on one file is logged and only that file is left out;
                                ' the loop goes on with the rest.
                                If Not String.IsNullOrEmpty(ex.Message) Then
                                    If Not ex.InnerException Is Nothing Then
                                        WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("Check4D")), True)
                                    Else
                                        WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("Check4D")), True)
                                    End If
                                End If
                            End Try
                        End If
                    Next

                    ' The previous list is removed first, so no stale entries survive into the new
                    ' one.
                    If File.Exists(medialistFFP) Then
                        File.Delete(medialistFFP)
                    End If

                    If mediaposts.Count = 0 Then
                        ' With no posts, a zero-byte file is still created and uploaded. Close
                        ' releases the handle File.Create returns so the upload can read the file.
                        File.Create(medialistFFP).Close()
                    Else
                        ' einholen der zeit
                        Dim sortedposts As New List(Of SoMePost)
                        Try
                            ' The default order is newest lastwrite first. An unparsable lastwrite
                            ' leaves dt at Date.MinValue, so such posts sort last.
                            sortedposts = mediaposts.OrderByDescending(Function(x)
                                                                           Dim dt As Date
                                                                           Date.TryParse(x.lastwrite, dt)
                                                                           Return dt
                                                                       End Function).ToList
                            If File.Exists(ScrollerOrderControlFFP) Then
                                Dim ord As String = File.ReadAllText(ScrollerOrderControlFFP)
                                If Not String.IsNullOrEmpty(ord) Then

                                    ' Only the exact trimmed values "filename,asc" and
                                    ' "filename,desc" override the date order, re-sorting
                                    ' mediaposts by filename; any other content keeps the date
                                    ' order.
                                    Select Case ord.Trim
                                        Case "filename,asc"
                                            sortedposts = mediaposts.OrderBy(Function(x) x.filename).ToList()
                                        Case "filename,desc"
                                            sortedposts = mediaposts.OrderByDescending(Function(x) x.filename).ToList()
                                    End Select
                                End If
                            End If
                        Catch ex As Exception
                            ' On any sorting or reading failure, the posts go out in the order
                            ' they were collected.
                            sortedposts = mediaposts
                        End Try

                        Try
                            Using sw As StreamWriter = File.CreateText(medialistFFP)
                                Dim serializer As New JsonSerializer
                                ' Unlike newsets, this serializer keeps null members in the media
                                ' list.
                                serializer.NullValueHandling = NullValueHandling.Include
                                serializer.Formatting = Formatting.Indented
                                serializer.Serialize(sw, sortedposts)
                            End Using
                        Catch ex As Exception
                            If Not String.IsNullOrEmpty(ex.Message) Then
                                If Not ex.InnerException Is Nothing Then
                                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("Check4D")), True)
                                Else
                                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("Check4D")), True)
                                End If
                            End If
                        End Try

                    End If

                    ' The media upload is the only one that sends the job id and
                    ' isscrollable=true.
                    querystring = New Specialized.NameValueCollection
                    querystring.Add("id", CurJob.id)
                    querystring.Add("subtype", "medias")
                    querystring.Add("fftype", "")
                    querystring.Add("folder", "")
                    querystring.Add("hash", djwt)
                    querystring.Add("isstart", "false")
                    querystring.Add("isscrollable", "true")

                    VersionClient = New WebClient()
                    If Not String.IsNullOrEmpty(Proxy) Then
                        VersionClient.Proxy = New WebProxy(Proxy, True)
                    End If

                    Try
                        VersionClient.QueryString = querystring
                        Await VersionClient.UploadFileTaskAsync(PostUrl, medialistFFP)

                        ' retryUpload is cleared only when the upload completed and set on
                        ' failure, so the job records whether the media list reached the server.
                        CurJob.retryUpload = False
                    Catch ex As Exception
                        If Not String.IsNullOrEmpty(ex.Message) Then
                            If Not ex.InnerException Is Nothing Then
                                WriteError(String.Format("{0}: Fehlermeldung: {1}, InnerException: {2}", GetCaller("Check4D"), ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)), True)
                            Else
                                WriteError(String.Format("{0}: Fehlermeldung: {1}", GetCaller("Check4D"), ex.Message), True)
                            End If
                        End If

                        UpdUILog(String.Format("Fehler beim Ausführen des Jobs {0}. Fehlermeldung: {1}", CurJob.name, ex.Message), UIInfoLevel.info)

                        CurJob.retryUpload = True
                    Finally
                        VersionClient.Dispose()
                    End Try

                    Try
                        ' The local list is removed whatever the upload outcome, and any error
                        ' while deleting it is ignored.
                        File.Delete(medialistFFP)
                    Catch ex As Exception

                    End Try
                End If

                ' Assigning the same instance again would not refresh the grid, so clearing
                ' ItemsSource first forces the DataGrid to rebuild its rows with the new versions.
                JobsDG.ItemsSource = Nothing
                JobsDG.ItemsSource = AllJobs
            End If
        Catch ex As Exception
            ' This catch covers failures outside the inner handlers, such as local file writes. It
            ' uses the same logging pattern, and the method still returns CurJob.
            If Not String.IsNullOrEmpty(ex.Message) Then
                If Not ex.InnerException Is Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller("Check4D")), True)
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("Check4D")), True)
                End If
            End If
        End Try

        Return CurJob
    End Function

    ''' <summary>
    ''' ForceUpload is true only while the awaited StartBGJobs call runs and is reset after it
    ''' returns.
    ''' </summary>
    Private Async Sub ReStartJobsB_Click(sender As Object, e As RoutedEventArgs) Handles ReStartJobsB.Click
        If AllJobs.Count > 0 Then
            ForceUpload = True
            Await StartBGJobs()
            ForceUpload = False
        Else
            ' With no jobs, nothing starts and only this log line is produced.
            UpdUILog("keine Jobs vorhanden", UIInfoLevel.info)
        End If
    End Sub
End Class
