Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Permissions
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Threading
Imports HtmlAgilityPack
Imports MediaToolkit
Imports MediaToolkit.Model
Imports MediaToolkit.Options
Imports Microsoft.VisualBasic.Logging
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports Microsoft.WindowsAPICodePack.Shell
Imports System.Windows.Markup
Imports Newtonsoft.Json

Partial Public Class MainWindow
    Inherits Window
    ''' <summary>
    ''' Walks dir depth-first: the files of this folder first, then each subfolder through a
    ''' recursive call with the same ff and retAU, so every level shares ff.allfolderfiles and the
    ''' HaveUploadedFile flag. isstart is passed by value, so a success inside one subfolder does
    ''' not clear it for the caller's later subfolders. The job that came in is returned, with its
    ''' path changed only by a folder rename.
    ''' </summary>
    Private Async Function UploadRecursive(job As Job, ff As JobFFData, dir As String, isstart As Boolean, retAU As allUse) As Task(Of Job)
        Try
            ' When the wildcard lookup reports a renamed folder, ff and the job are pointed at the
            ' matched folder. HaveUploadedFile is set so that Check4D sees the change even if no
            ' file is sent. Each recursive level repeats this with the same retAU values.
            If Not String.IsNullOrEmpty(retAU?.renameFolder) Then
                If (retAU.renameFolder = "true") Then
                    HaveUploadedFile = True
                    ff.rootfolder = retAU.rootFolder
                    ff.path = retAU.matchedFolder
                    job.path = retAU.matchedFolder
                End If
            End If
            ' GetFiles lists only this level; subfolders are handled by the loop after the files.
            Dim files() As String = Directory.GetFiles(dir)
            ' Kept files are matched by their path below the job's folder, whose own name may change
            ' with the wildcard, so equal names in two subfolders stay apart.
            Dim rootDepth As Integer = If(String.IsNullOrEmpty(retAU?.rootFolder), ff.rootfolder, retAU.rootFolder).TrimEnd("\"c).Split("\"c).Length
            For Each file In files
                Try
                    ' A file that vanished between listing and processing is logged and skipped.
                    If IO.File.Exists(file) Then
                        ' Example: "report.pdf" gives ".pdf", then "pdf", then "PDF"; BLExtension
                        ' entries are compared against this uppercase form without the dot. A file
                        ' with no extension yields an empty string.
                        Dim ext As String = Path.GetExtension(file).Trim("."c).ToUpper
                        Dim isBlockedExtension As Boolean = False
                        For Each f In BLExtension
                            If ext = f Then
                                isBlockedExtension = True
                                Exit For
                            End If
                        Next
                        ' Blocked files are skipped before the record lookup, so they never enter
                        ' allfolderfiles and are never marked checked.
                        If isBlockedExtension Then
                            WriteError($"UploadJob: Die Datei {file} darf nicht hochgeladen werden. Diese Extension ist nicht erlaubt.", True)
                            Continue For
                        End If
                        Dim changed As Boolean = False
                        Dim fi As New FileInfo(file)
                        'Überprüfung ob die Datei schon hochgeladen wurde
                        Dim belowRoot As String = String.Join("\", file.ToLower.Split("\"c).Skip(rootDepth))
                        ' Example: with root "C:\Data\Job", rootDepth is 3, and
                        ' "C:\Data\Job\a\b.txt" becomes "a\b.txt". Stored names are cut the same
                        ' way and both sides are lowercased, so the same file is still found after
                        ' the job folder itself is renamed.
                        Dim hff As JobFFData.FolderFiles = ff.allfolderfiles.Find(Function(c) String.Join("\", c.filename.ToLower.Split("\"c).Skip(rootDepth)) = belowRoot)
                        If hff IsNot Nothing Then
                            ' A known file is sent again only when IsNewerWrite sees a different
                            ' write time; the new time is recorded here.
                            If IsNewerWrite(hff.lastwrite, fi.LastWriteTime) Then
                                'Datei wurde noch nicht hochgeladen
                                hff.lastwrite = fi.LastWriteTime.ToString
                                changed = True
                            End If

                            ' After a folder rename, the stored path follows the file into its new
                            ' folder.
                            If Not String.IsNullOrEmpty(retAU?.renameFolder) Then
                                If (retAU.renameFolder = "true") Then
                                    hff.filename = file
                                End If
                            End If
                            ' Set whether or not the file changed, so Check4D does not count this
                            ' file as deleted.
                            hff.checked = True
                        Else
                            ' A file with no record is new: it gets a record and is always
                            ' uploaded.
                            hff = New JobFFData.FolderFiles()
                            hff.filename = file
                            hff.lastwrite = fi.LastWriteTime.ToString
                            hff.checked = True
                            ff.allfolderfiles.Add(hff)
                            changed = True
                        End If

                        If Not changed Then
                            Continue For
                        End If
                        HaveUploadedFile = True
                        ' The server folder is the file's path relative to the matched root when
                        ' the wildcard gave one, otherwise relative to the job's configured root.
                        Dim compareFolder As String = ff.rootfolder
                        If Not String.IsNullOrEmpty(retAU?.rootFolder) Then
                            compareFolder = retAU.rootFolder
                        End If
                        Dim UploadPath As String = GetRelativePath(file, compareFolder)
                        ' isstart stays True until the first upload in this call succeeds, so a
                        ' failed file leaves it set for the next one.
                        If Await UploadJobFile(job, ff, file, UploadPath, isstart) Then
                            isstart = False
                        End If
                    Else
                        WriteError($"UploadJob: Die Datei {file} existiert nicht. Der Upload für diese Datei wird nicht durchgeführt", True)
                    End If
                Catch ex As Exception
                    ' This per-file catch means that one failing file does not stop the rest of
                    ' the folder.
                    WriteError($"UploadJob: Fehler beim Upload der Datei {file}, Fehlermeldung: {ex.Message}", True)
                End Try

            Next
            ' Subfolders come after this folder's files, and each receives isstart as it stands at
            ' this point.
            Dim dirs() As String = Directory.GetDirectories(dir)
            For Each subdir In dirs
                job = Await UploadRecursive(job, ff, subdir, isstart, retAU)
            Next
        Catch ex As Exception
            ' An error in listing dir ends this level and its subfolders; it is logged, and the
            ' job is returned as it is.
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller("UploadRecursive")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}", True)
                Else
                    WriteError($"{GetCaller("UploadRecursive")}: Fehlermeldung: {ex.Message}", True)
                End If
            End If
        End Try
        Return job
    End Function

    ''' <summary>
    ''' Uploads one file of a job to cybeTra.ashx into the given folder, once more from a copy in
    ''' Temp when the first try fails. Returns True when the file reached the server.
    ''' </summary>
    Private Async Function UploadJobFile(job As Job, ff As JobFFData, file As String, UploadPath As String, isstart As Boolean) As Task(Of Boolean)
        ' Every upload of the file carries these query values; djwt is the token obtained by
        ' GetdJWT. Both tries share this WebClient and its query.
        Dim nvc As New NameValueCollection
        nvc.Add("id", job.id)
        nvc.Add("subtype", job.type)
        nvc.Add("fftype", ff.type.ToString)
        nvc.Add("folder", UploadPath)
        nvc.Add("hash", djwt)
        nvc.Add("isstart", isstart.ToString.ToLower)
        nvc.Add("isscrollable", job.isscrollable.ToString)
        ' The proxy is set up like the HttpClient ones, bypassing it for local addresses.
        Dim wc As New WebClient
        If Not String.IsNullOrEmpty(Proxy) Then
            wc.Proxy = New WebProxy(Proxy, True)
        End If
        Dim hasError As Boolean = False
        Dim u As New Uri($"https://{domain}/cybeTra.ashx")
        Try
            wc.QueryString = nvc
            ' UploadFileTaskAsync sends the file with POST as multipart form data.
            Await wc.UploadFileTaskAsync(u, file)
            UpdUILog($"Die Datei {file} aus dem Job {job.name} wurde erfolgreich hochgeladen", UIInfoLevel.info)
            job.retryUpload = False
        Catch ex As Exception
            ' The first exception is dropped; only the retry's error is logged.
            hasError = True
        End Try
        If hasError Then
            Try
                ' The copy is named by file name alone in ExeDir\Temp, so any earlier copy with
                ' that name is deleted first.
                Dim tempfile As String = IO.Path.Combine(ExeDir, "Temp", Path.GetFileName(file))
                If Not Directory.Exists(Path.GetDirectoryName(tempfile)) Then
                    Directory.CreateDirectory(Path.GetDirectoryName(tempfile))
                End If
                If IO.File.Exists(tempfile) Then
                    IO.File.Delete(tempfile)
                End If
                IO.File.Copy(file, tempfile)
                Await wc.UploadFileTaskAsync(u, tempfile)
                ' The copy is removed only after a successful retry. When the retry fails it stays
                ' until a later retry of a file with the same name deletes it.
                If IO.File.Exists(tempfile) Then
                    IO.File.Delete(tempfile)
                End If
                UpdUILog($"Die Datei {file} aus dem Job {job.name} wurde erfolgreich hochgeladen", UIInfoLevel.info)
                job.retryUpload = False
                hasError = False
            Catch ex As Exception
                If Not String.IsNullOrEmpty(ex.Message) Then
                    If ex.InnerException IsNot Nothing Then
                        WriteError($"{GetCaller("UploadJobFile")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}", True)
                    Else
                        WriteError($"{GetCaller("UploadJobFile")}: Fehlermeldung: {ex.Message}", True)
                    End If
                End If
                UpdUILog($"Fehler beim Ausführen des Jobs {job.name}. Fehlermeldung: {ex.Message}", UIInfoLevel.info)
                ' Set only when both tries have failed.
                job.retryUpload = True
            End Try

        End If
        ' An error while disposing is ignored, so it cannot change the result.
        Try
            wc.Dispose()
        Catch ex As Exception
        End Try
        Return Not hasError
    End Function

    ''' <summary>
    ''' Runs one upload of the job whose id is the Tag of the timer passed as sender. A database
    ''' job feeds its database from its file; any other job uploads its folders and changed files.
    ''' Check4D then reports deleted files, raises the version and uploads the job list.
    ''' </summary>
    Public Async Function UploadJob(sender As Object, e As EventArgs) As Task
        Try
            ' A sender of Nothing yields a jobid of Nothing, and the lookup below then fails and
            ' is logged. A sender of any other type throws here and is caught at the end.
            Dim jobid As String = CType(sender, DispatcherTimer)?.Tag
            Dim job As Job = AllJobs.Find(Function(x) x.id = jobid)
            If job Is Nothing Then
                WriteError($"UploadJob: Der Job mit der ID: {jobid} konnte nicht gefunden werden", True)
                Return
            End If
            ' Reset for each run; the folder walk and the single-file branch set it, and Check4D
            ' receives it.
            HaveUploadedFile = False
            ' True for the first file of this run; it is cleared after the first successful
            ' single-file upload.
            Dim isstart As Boolean = True
            If job.isDB Then
                ' A database job uses only its first FFData entry. An empty list gives Nothing,
                ' and reading ff.path then throws into the catch below.
                Dim ff As JobFFData = job.FFData.FirstOrDefault
                Dim lastwrite As Date = File.GetLastWriteTime(ff.path)
                If IsNewerWrite(ff.lastwrite, lastwrite) Then
                    ' uploadCSVFile sends the .csv beside a .json file, so that is made first.
                    Dim state As String = "true"
                    If Path.GetExtension(ff.path).ToLower = ".json" Then
                        state = MakeCSVFromJSON(ff.path)
                    End If
                    ' AndAlso runs the steps in order, so a failed conversion skips the CSV upload
                    ' and a failed upload skips updateDB. lastwrite advances only when all three
                    ' succeed, so the next tick tries again.
                    If state = "true" AndAlso Await uploadCSVFile(job) AndAlso Await updateDB(job) Then
                        ff.lastwrite = lastwrite.ToString
                        UpdUILog($"Die Datenbank des Jobs {job.name} wurde erfolgreich aktualisiert", UIInfoLevel.info)
                    Else
                        ' When the conversion failed, state holds its error text, and that text is
                        ' appended.
                        WriteError($"UploadJob: Die Datenbank des Jobs {job.name} konnte nicht aktualisiert werden. {If(state = "true", "", state)}", True)
                    End If
                    Dim jss As New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore, .Formatting = Formatting.Indented}
                    ' The whole job list is written again after each attempt on a changed file,
                    ' successful or not.
                    File.WriteAllText(jobsjsonFFP, JsonConvert.SerializeObject(AllJobs, jss))
                End If
            Else
                For Each ff As JobFFData In job.FFData
                    If ff.type = JobFFData.FFDataType.Ordner Then
                        ' GetWildCardDir resolves the configured root; the value "nodir" means
                        ' that no folder matched.
                        Dim au As allUse = GetWildCardDir(ff.rootfolder)
                        If au.succeeded = "true" AndAlso au.rootFolder <> "nodir" Then
                            ' Entries that UploadRecursive does not find again stay unchecked, and
                            ' Check4D reports them as deleted files.
                            ff.allfolderfiles.ForEach(Sub(x) x.checked = False)
                            ' Each folder entry starts its walk with isstart True, whatever
                            ' happened in earlier entries.
                            Await UploadRecursive(job, ff, au.rootFolder, True, au)
                        Else
                            WriteError($"UploadJob: Der Ordner {ff.rootfolder} aus dem Job {job.name} wurde nicht gefunden", True)
                        End If
                    ElseIf Not File.Exists(ff.path) Then
                        ' A missing single file is logged, and the loop goes on with the next
                        ' entry.
                        WriteError($"UploadJob: Die Datei {ff.path} existiert nicht. Der Upload für diese Datei wird nicht durchgeführt", True)
                    Else
                        Dim lastwrite As Date = File.GetLastWriteTime(ff.path)
                        If Not IsNewerWrite(ff.lastwrite, lastwrite) Then
                            Continue For
                        End If
                        ' A CSV job sends its data as JSON, or the file itself when that fails.
                        Dim upload As String = ff.path
                        If job.type = "csv" Then
                            ' MakeJSONFromData returns "false" on failure, and the original file
                            ' is sent instead.
                            Dim jsonpath As String = MakeJSONFromData(job)
                            If jsonpath <> "false" Then
                                upload = jsonpath
                            End If
                        End If
                        ' Single files go to the top folder (empty UploadPath). lastwrite advances
                        ' only on success, so a failed file is tried again on the next tick.
                        If Await UploadJobFile(job, ff, upload, "", isstart) Then
                            ff.lastwrite = lastwrite.ToString
                            HaveUploadedFile = True
                            isstart = False
                        End If
                    End If
                Next
            End If
            ' Runs even when nothing was uploaded; the flag tells Check4D whether anything was
            ' sent.
            Await Check4D(job, HaveUploadedFile)
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller("UploadJob")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}", True)
                Else
                    WriteError($"{GetCaller("UploadJob")}: Fehlermeldung: {ex.Message}", True)
                End If
            End If
        End Try
    End Function

    ''' <summary>
    ''' A file counts as changed, and is uploaded again, when its last write time differs by more
    ''' than one second from the recorded one, when none is recorded, or when ForceUpload is set.
    ''' </summary>
    Private Function IsNewerWrite(recorded As String, lastwrite As Date) As Boolean
        ' ForceUpload makes every file count as changed.
        If ForceUpload OrElse String.IsNullOrEmpty(recorded) Then
            Return True
        End If
        ' The recorded value was written with Date.ToString and is parsed back with the same
        ' current culture. ToString drops milliseconds, and the one-second margin absorbs that
        ' loss. Example: recorded 10:00:00, file 10:00:01.5 gives 1500 ms, so the file counts as
        ' changed; 10:00:00.8 gives 800 ms, so it does not.
        Dim fdiff = lastwrite.Subtract(Convert.ToDateTime(recorded))
        Return fdiff.TotalMilliseconds > 1000 OrElse fdiff.TotalMilliseconds < -1000
    End Function

    ''' <summary>
    ''' Tick handler of the job timers: runs UploadJob for the timer's job when its schedules allow
    ''' it now or ForceAndIgnoreTS is set. Job_Tick (new jobs) and DeletedUpld_Tick (edited jobs)
    ''' do the same.
    ''' </summary>
    Private Async Sub DTjob_Tick(sender As Object, e As EventArgs)
        ' Equals compares the timer's Tag, an Object, with the job id.
        Dim job As Job = AllJobs.Find(Function(x) Equals(x.id, CType(sender, DispatcherTimer).Tag))
        ' When no job matches, UploadJob still runs and logs the unknown id. ForceAndIgnoreTS
        ' bypasses the schedule check.
        If job Is Nothing OrElse ForceAndIgnoreTS OrElse isJobInTime(job) Then
            Await UploadJob(sender, e)
        End If
    End Sub

    ''' <summary>
    ''' DTjob_Tick is an Async Sub, so this call returns at its first Await and any upload continues
    ''' without the caller.
    ''' </summary>
    Private Sub Job_Tick(sender As Object, e As EventArgs)
        DTjob_Tick(sender, e)
    End Sub

    ''' <summary>
    ''' Same behaviour as Job_Tick; the timer's Tag selects the job.
    ''' </summary>
    Private Sub DeletedUpld_Tick(sender As Object, e As EventArgs)
        DTjob_Tick(sender, e)
    End Sub

End Class
