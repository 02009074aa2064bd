' Saves the job described by the edit form, either by updating the matching entry in AllJobs or by
' creating a new one, and then pushes the change to the server. The form is checked first:
' interval, name and selection, in that order. The matching job's DispatcherTimer is replaced, and
' the whole AllJobs list is written to jobsjsonFFP. The uploads then run in a fixed order: a
' delete request if an edit changed the scroll flag, the full job list for scrollable jobs,
' UploadJob with the job's timer, and finally the old selection as files to delete if its path
' changed. The form and SelectedJob are cleared before the uploads, so the job is found again
' through the saved id.
Option Explicit On
Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Windows
Imports System.Windows.Threading
Imports Microsoft.WindowsAPICodePack.Shell
Imports Newtonsoft.Json

Partial Public Class MainWindow

    ''' <summary>
    ''' Because this is an Async Sub, control returns to WPF at the first Await. The outer Try still
    ''' wraps every awaited upload, so a failure after a resume is logged and not thrown.
    ''' </summary>
    Private Async Sub SaveJobB_Click(sender As Object, e As RoutedEventArgs) Handles SaveJobB.Click
        Try
            ' Set to True when idL is empty, and also when the id in idL has no match in AllJobs.
            ' Either way the job is built from scratch with a fresh Guid.
            Dim newjob As Boolean = False

            ' Only emptiness is checked here. An empty interval shows the message at the end.
            If Not String.IsNullOrEmpty(IntervallTB.Text) Then

                If Not String.IsNullOrEmpty(JobnameTB.Text) Then

                    ' The job's id is kept here because findjob and SelectedJob are set to Nothing
                    ' before the uploads, and the job is looked up again by this id.
                    Dim jobid As String = ""

                    ' One settings object is used for all three serializations: the delete job,
                    ' the full AllJobs list and the list of files to delete. Ignoring nulls leaves
                    ' out properties that were never set, such as on the sparse deljob.
                    Dim settingsjson As New JsonSerializerSettings
                    settingsjson.NullValueHandling = NullValueHandling.Ignore
                    settingsjson.Formatting = Newtonsoft.Json.Formatting.Indented

                    ' A null FFData makes the lifted comparison Nothing, which counts as False, so
                    ' both null and empty selections show the message below. Because of this
                    ' check, the FirstOrDefault calls below always get an entry.
                    If SelectedJob IsNot Nothing AndAlso SelectedJob.FFData?.Count > 0 Then

                        ' Stays Nothing for new jobs, for an unchanged first path, and when the
                        ' job is missing from the file. The final delete-files upload is then
                        ' skipped.
                        Dim OldFFData As List(Of JobFFData) = Nothing

                        ' Clears a validation message left over from an earlier failed save.
                        JobMessageL.Content = ""

                        Dim findjob As Job = Nothing

                        ' The name is captured before the text box is cleared further down.
                        Dim jobname As String = JobnameTB.Text

                        ' An empty id label means a new job. A non-empty id that is not found in
                        ' AllJobs is also treated as new below.
                        If String.IsNullOrEmpty(idL.Content) Then

                            newjob = True
                        Else

                            ' Find returns the first job whose id matches the label, or Nothing.
                            findjob = AllJobs.Find(Function(a) a.id = idL.Content)

                            If findjob IsNot Nothing Then

                                ' The job list is read fresh from disk, so these objects are
                                ' separate from AllJobs; changing them, as the delete list below
                                ' does, does not touch the in-memory jobs.
                                Dim jobs As List(Of Job) = JsonConvert.DeserializeObject(Of List(Of Job))(File.ReadAllText(jobsjsonFFP))

                                ' If the saved file lacks this id, filejob is Nothing and no path
                                ' comparison is made, so no old files are queued for deletion.
                                Dim filejob As Job = jobs.Find(Function(a) a.id = findjob.id)


                                If filejob IsNot Nothing Then

                                    ' Only the first FFData entry is compared, case-insensitively.
                                    ' OldFFData is set only when the saved path differs from the
                                    ' new selection, and its old entry is later sent as files to
                                    ' remove.
                                    If filejob.FFData.FirstOrDefault().path.ToLower() <> SelectedJob.FFData.FirstOrDefault().path.ToLower() Then
                                        OldFFData = filejob.FFData
                                    End If

                                End If

                                ' IsChecked is a nullable Boolean, so an undetermined checkbox
                                ' makes this comparison Nothing and the branch is skipped.
                                ' Example: a job saved with the flag False that is now checked
                                ' goes through the delete request.
                                If SCB.IsChecked <> findjob.isscrollable Then

                                    ' The old flag is captured here because findjob.isscrollable
                                    ' is overwritten below, and the delete request must carry the
                                    ' state the job was uploaded with.
                                    Dim isScrollActive As Boolean = findjob.isscrollable

                                    ''löschen                      

                                    Dim deljob As New Job
                                    ' The delete job carries only the id and the old scroll flag.
                                    ' With nulls ignored, the serialized JSON holds little more
                                    ' than these two values.
                                    deljob.id = findjob.id

                                    Dim values As New NameValueCollection
                                    Using client As New WebClient


                                        ' The second argument makes local addresses bypass the
                                        ' proxy. With no proxy configured, WebClient uses its
                                        ' default proxy settings.
                                        If Not String.IsNullOrEmpty(Proxy) Then
                                            client.Proxy = New WebProxy(Proxy, True)
                                        End If


                                        Try


                                            ' All three uploads in this handler go to the same
                                            ' handler URL on the configured domain. The subtype
                                            ' query value selects the server-side operation.
                                            Dim uriString As New Uri(String.Format("https://{0}/cybeTra.ashx", domain))

                                            values.Add("id", "")
                                            values.Add("subtype", "deljobjson")
                                            values.Add("fftype", "")
                                            values.Add("folder", "")
                                            values.Add("hash", djwt)
                                            ' The hash parameter carries the djwt value on every
                                            ' request. Empty id, fftype and folder keep the same
                                            ' parameter set as the other requests.
                                            values.Add("isstart", "false")


                                            ' WebClient appends these values as the query string
                                            ' of the upload URL.
                                            client.QueryString = values

                                            ' This amounts to deljob.isscrollable =
                                            ' isScrollActive, the flag the job had before the
                                            ' edit.
                                            If isScrollActive Then
                                                deljob.isscrollable = True
                                            Else
                                                deljob.isscrollable = False
                                            End If

                                            Dim jsonstring As String = JsonConvert.SerializeObject(deljob, settingsjson)

                                            ' The JSON goes to disk first because
                                            ' UploadFileTaskAsync takes a file path, not a string.
                                            File.WriteAllText(deljobsjsonFFP, jsonstring, System.Text.Encoding.UTF8)

                                            ' UploadFileTaskAsync sends the file with a POST by
                                            ' default. The handler awaits it before the job fields
                                            ' are overwritten.
                                            Await client.UploadFileTaskAsync(uriString, deljobsjsonFFP)

                                        Catch ex As Exception

                                            ' The logged detail goes at most two levels deep. If
                                            ' an inner exception has its own inner exception, that
                                            ' message is used; otherwise the first inner
                                            ' exception's message is used.
                                            If Not String.IsNullOrEmpty(ex.Message) Then

                                                If ex.InnerException IsNot Nothing Then
                                                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}", True)
                                                Else
                                                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}", True)
                                                End If

                                            End If

                                            ' A failed delete request is only logged. The save
                                            ' goes on and overwrites the job below.
                                            UpdUILog($"Fehler beim Ausführen des Jobs {findjob.name}. Fehlermeldung: {ex.Message}", UIInfoLevel.info)

                                        End Try

                                    End Using


                                End If

                                ' The fields are written onto the object held in AllJobs, so the
                                ' grid and the saved file both show the edit. The DB fields are
                                ' copied only for new jobs, not here.
                                findjob.name = jobname
                                findjob.intervall = IntervallTB.Text
                                findjob.FFData = SelectedJob.FFData
                                findjob.type = SelectedJob.type
                                findjob.startpage = SelectedJob.startpage
                                findjob.path = SelectedJob.path
                                findjob.isscrollable = SCB.IsChecked

                                ' Saved before findjob is cleared, for the lookup before the
                                ' uploads.
                                jobid = findjob.id

                                ' The type rules for a folder selection are: scrollable gives
                                ' medias; otherwise smedias, or html when the folder contains an
                                ' .html or .htm file. File selections keep SelectedJob.type.
                                If findjob.isscrollable Then
                                    ' If FFData is Nothing, the null-conditional makes the
                                    ' comparison Nothing, which counts as False, so the type is
                                    ' left alone.
                                    If findjob.FFData?.FirstOrDefault().type = JobFFData.FFDataType.Ordner Then
                                        ' für Scrollablejobs muss der Typ auf medias stehen
                                        findjob.type = "medias"
                                    End If
                                End If

                                If Not findjob.isscrollable Then
                                    If findjob.FFData?.FirstOrDefault().type = JobFFData.FFDataType.Ordner Then

                                        findjob.type = "smedias"

                                        ' prüfen ob html datei im order , wenn ja dann muss type "html" werden
                                        Dim ishtml As Boolean = False


                                        ' GetFiles lists only the top level of the folder, so an
                                        ' HTML file in a subfolder does not make the job html.
                                        ' Example: a folder holding a.jpg and index.htm gives
                                        ' html.
                                        For Each filePath As String In Directory.GetFiles(SelectedJob.path)

                                            ' The extension is lowercased first, so .HTML and .Htm
                                            ' match as well.
                                            If Path.GetExtension(filePath).ToLower() = ".html" OrElse Path.GetExtension(filePath).ToLower() = ".htm" Then

                                                ishtml = True
                                                Exit For

                                            End If

                                        Next

                                        If ishtml Then
                                            findjob.type = "html"
                                        End If

                                    End If
                                End If

                                ''stoppen des dispatchetimer

                                Dim runningjobdt As DispatcherTimer = AllRunningJobDT.Find(Function(a) a.Tag = findjob.id)
                                ' The old timer is stopped and removed so that no two timers carry
                                ' the same job id. A replacement is created below.
                                If runningjobdt IsNot Nothing Then

                                    ' Stopping the timer first keeps it from raising Tick after it
                                    ' leaves the list.
                                    runningjobdt.Stop()

                                    AllRunningJobDT.Remove(runningjobdt)


                                End If
                            Else
                                ' The id in the label is not in AllJobs, so the job is created
                                ' from scratch instead of edited.
                                newjob = True
                            End If
                        End If

                        ' Passed with the interval text to GetJobTimeSpan for both the new and the
                        ' replacement timer.
                        Dim timerdelaysec As Integer = 15

                        If newjob Then

                            ' ein neuen Job anlegen

                            findjob = New Job
                            findjob.name = jobname
                            findjob.intervall = IntervallTB.Text
                            ' Each new job gets a fresh Guid string as its id, even when idL held
                            ' an unknown id.
                            findjob.id = Guid.NewGuid.ToString
                            findjob.FFData = SelectedJob.FFData
                            findjob.type = SelectedJob.type
                            findjob.startpage = SelectedJob.startpage
                            findjob.path = SelectedJob.path
                            findjob.isscrollable = SCB.IsChecked

                            If findjob.isscrollable Then
                                If findjob.FFData?.FirstOrDefault().type = JobFFData.FFDataType.Ordner Then
                                    ' für Scrollablejobs muss der Typ auf medias stehen
                                    findjob.type = "medias"
                                End If
                            End If

                            ' DB settings are carried over only when a job is created. An edit
                            ' keeps the job's existing DB fields.
                            If SelectedJob.isDB Then
                                findjob.isDB = True
                                findjob.DBAutoSlide = SelectedJob.DBAutoSlide
                                findjob.DBId = SelectedJob.DBId
                                findjob.DBIndex = SelectedJob.DBIndex
                                findjob.DBname = SelectedJob.DBname
                                findjob.DBSeparator = SelectedJob.DBSeparator
                                findjob.DBUserFFPath = SelectedJob.DBUserFFPath
                                ' DB jobs always end as type DB, overriding medias set above.
                                findjob.type = "DB"
                            End If

                            ' Added before the list is serialized, so the new job is written to
                            ' jobsjsonFFP.
                            AllJobs.Add(findjob)
                            jobid = findjob.id
                            ' neuen Job im DispatcherTimer anlegen
                            Dim jobdt As New DispatcherTimer
                            ' The timer period comes from the interval text the user entered.
                            jobdt.Interval = GetJobTimeSpan(findjob.intervall, timerdelaysec)
                            AddHandler jobdt.Tick, AddressOf Job_Tick
                            ' The Tag holds the job id. Every lookup in AllRunningJobDT matches on
                            ' this Tag.
                            jobdt.Tag = findjob.id
                            jobdt.Start()

                            AllRunningJobDT.Add(jobdt)

                        Else
                            ''für vorherige gelöschte Jobs den timer wieder starten
                            Dim jobdt As New DispatcherTimer
                            ' The replacement timer for the edited job uses the interval that was
                            ' just written to findjob.
                            jobdt.Interval = GetJobTimeSpan(findjob.intervall, timerdelaysec)
                            ' Edited jobs get DeletedUpld_Tick, while new jobs, including an id
                            ' not found in AllJobs, get Job_Tick.
                            AddHandler jobdt.Tick, AddressOf DeletedUpld_Tick
                            ' Uses the same id Tag as the stopped timer, so the lookup before
                            ' UploadJob finds this one.
                            jobdt.Tag = findjob.id
                            jobdt.Start()
                            AllRunningJobDT.Add(jobdt)

                        End If

                        ' speichern, dazu kodieren
                        Dim json As String = JsonConvert.SerializeObject(AllJobs, settingsjson)

                        ' This must run before the upload below, which sends this file as the
                        ' full job list.
                        File.WriteAllText(jobsjsonFFP, json)

                        ' The messages read JobnameTB before it is cleared below.
                        If newjob Then
                            UpdUILog($"Der neue Job {JobnameTB.Text} wurde erfolgreich angelegt", UIInfoLevel.info)
                        Else
                            UpdUILog($"Der Job {JobnameTB.Text} wurde erfolgreich geändert", UIInfoLevel.info)
                        End If

                        ' AllJobs is a plain List, which raises no change events. Setting
                        ' ItemsSource to Nothing and back makes the grid show the new or changed
                        ' row.
                        JobsDG.ItemsSource = Nothing
                        JobsDG.ItemsSource = AllJobs
                        JobnameTB.Text = ""
                        findjob.name = jobname
                        IntervallTB.Text = ""
                        ' With idL empty, the next save creates a new job unless another job is
                        ' loaded into the form.
                        idL.Content = ""

                        ' From here on, only jobid identifies the saved job.
                        SelectedJob = Nothing
                        findjob = Nothing
                        FFTB.Text = ""
                        ' Puts the scroll checkbox and the pickers back to their default state for
                        ' the next entry.
                        SCB.IsChecked = False
                        SCB.IsEnabled = True
                        FilePickerB.IsEnabled = True
                        FolderPickerB.IsEnabled = True

                        ' The flag stays set for the UploadJob call and the delete upload, and is
                        ' cleared after the uploads below.
                        ForceUpload = True

                        ' Normally found, because the job was either edited in place or added
                        ' above. The error branch covers the case where it is missing.
                        Dim Job As Job = AllJobs.Find(Function(a) a.id = jobid)

                        If Job IsNot Nothing Then

                            ' Only scrollable jobs also upload the full job list file, under the
                            ' alljobsjson subtype.
                            If Job.isscrollable Then

                                'muss ich Löschen
                                Dim values As New NameValueCollection
                                Using client As New WebClient

                                    If Not String.IsNullOrEmpty(Proxy) Then
                                        client.Proxy = New WebProxy(Proxy, True)
                                    End If


                                    Try

                                        Dim uriString As New Uri(String.Format("https://{0}/cybeTra.ashx", domain))

                                        ' Replaces the collection created just above with a fresh
                                        ' one before it is filled.
                                        values = New NameValueCollection
                                        values.Add("id", "")
                                        values.Add("subtype", "alljobsjson")
                                        values.Add("fftype", "")
                                        values.Add("folder", "")
                                        values.Add("hash", djwt)
                                        values.Add("isstart", "false")


                                        client.QueryString = values

                                        ' Uploads the jobs file written earlier in this handler,
                                        ' which includes this job.
                                        Await client.UploadFileTaskAsync(uriString, jobsjsonFFP)

                                    Catch ex As Exception

                                        If Not String.IsNullOrEmpty(ex.Message) Then


                                            If ex.InnerException IsNot Nothing Then
                                                WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}", True)
                                            Else
                                                WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}", True)
                                            End If

                                        End If

                                        ' As with the delete request, a failure is logged and the
                                        ' handler goes on to UploadJob.
                                        UpdUILog($"Fehler beim Ausführen des Jobs {Job.name}. Fehlermeldung: {ex.Message}", UIInfoLevel.info)


                                    End Try

                                End Using

                            End If


                            ' upload job 
                            Dim timer As DispatcherTimer = AllRunningJobDT.Find(Function(a) a.Tag = Job.id)
                            ' This is the timer added above for this id. It is passed as
                            ' the sender with no event args.
                            Await UploadJob(timer, Nothing)


                            ' Set only when an edit changed the first selected path. The old entry
                            ' is then sent as files to delete.
                            If OldFFData IsNot Nothing Then

                                Dim oldFFDataJobs As New List(Of Job)

                                ' A sparse job with only the id, the current scroll flag and the
                                ' old first FFData entry.
                                Dim oldffdatajob As New Job
                                oldffdatajob.id = Job.id
                                oldffdatajob.isscrollable = Job.isscrollable

                                ' Only the first old entry is checked and sent. Any further
                                ' entries in OldFFData are ignored.
                                If OldFFData.FirstOrDefault.type = JobFFData.FFDataType.Ordner Then


                                    ' For a folder, the folder path itself is added to its file
                                    ' list, so the delete list also names the folder. This changes
                                    ' the list read from disk, not AllJobs.
                                    OldFFData.FirstOrDefault.allfolderfiles.Add(New JobFFData.FolderFiles With {.filename = OldFFData.FirstOrDefault.path})


                                End If

                                oldffdatajob.FFData.Add(OldFFData.FirstOrDefault())

                                oldFFDataJobs.Add(oldffdatajob)


                                Dim values2del As New NameValueCollection
                                Using client As New WebClient

                                    If Not String.IsNullOrEmpty(Proxy) Then
                                        client.Proxy = New WebProxy(Proxy, True)
                                    End If

                                    Try

                                        Dim uriString As New Uri(String.Format("https://{0}/cybeTra.ashx", domain))

                                        values2del.Add("id", "")
                                        values2del.Add("subtype", "allfiles2deljson")
                                        values2del.Add("fftype", "")
                                        values2del.Add("folder", "")
                                        values2del.Add("hash", djwt)
                                        values2del.Add("isstart", "false")
                                        ' Unlike the other requests, this one also sends the
                                        ' scroll flag, as Boolean text such as True.
                                        values2del.Add("isscrollable", Job.isscrollable.ToString)

                                        client.QueryString = values2del


                                        ' Serialized as a list that holds a single job.
                                        Dim jsonstring As String = JsonConvert.SerializeObject(oldFFDataJobs, settingsjson)

                                        ' The same file as for the delete request above is reused
                                        ' and overwritten with the list of files to delete.
                                        File.WriteAllText(deljobsjsonFFP, jsonstring, System.Text.Encoding.UTF8)

                                        Await client.UploadFileTaskAsync(uriString, deljobsjsonFFP)

                                    Catch ex As Exception

                                        If Not String.IsNullOrEmpty(ex.Message) Then


                                            If ex.InnerException IsNot Nothing Then
                                                WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}", True)
                                            Else
                                                WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}", True)
                                            End If

                                        End If

                                        UpdUILog($"Fehler beim Ausführen des Jobs {Job.name}. Fehlermeldung: {ex.Message}", UIInfoLevel.info)


                                    End Try

                                End Using

                            End If


                            ' Reached after all the uploads have run, whether or not a logged
                            ' request failed.
                            ForceUpload = False

                        Else
                            ' Logged with the id saved before the form was cleared.
                            WriteError($"UploadJob: Der Job mit der ID: {jobid.ToString} konnte nicht gefunden werden", True)
                        End If

                    Else
                        ' Shown when no job is selected or the selection has no FFData entries.
                        JobMessageL.Content = "Es ist noch keine Datei oder Ordner ausgewählt worden."
                    End If

                Else
                    ' Shown only once the interval has passed its check and the name is empty.
                    JobMessageL.Content = "Bitte vergeben Sie einen Namen für den Job"
                End If

            Else
                JobMessageL.Content = "Als Intervall muss eine Zahl auch kommagetrennt mit Dezimalstellen angegeben werden"
            End If


        Catch ex As Exception

            ' Logs the same two-level inner exception detail as the inner handlers.
            If Not String.IsNullOrEmpty(ex.Message) Then


                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}", True)
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}", True)
                End If

            End If

        End Try

    End Sub

End Class
