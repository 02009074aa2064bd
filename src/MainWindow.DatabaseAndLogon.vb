' Holds the main window's handlers for restarting jobs, uploading a job's CSV data, updating the
' job's database record and logging the user on. Each network call is built from the shared fields
' Proxy, domain, UserID, Username and djwt, and djwt is sent as the hash value. Logon shows the
' Login dialog and then loads that token through GetdJWT before it enables the job UI or starts
' background jobs, so uploads and updates depend on Logon having run first. Both network helpers
' log failures through WriteError and report success only as a Boolean.
Imports System.ComponentModel
Imports System.Net
Imports System.Text
Imports System.Windows
Imports Microsoft.Win32
Imports Newtonsoft.Json

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Sets both shared force flags for the whole run of StartBGJobs and clears them afterwards.
    ''' The Catch block clears them too, so an exception cannot leave later runs forced.
    ''' </summary>
    Private Async Sub ReStartAllJobsB_Click(sender As Object, e As RoutedEventArgs) Handles ReStartAllJobsB.Click
        'Alle Jobs werden wieder auf Offen gesetzt
        'und ausgeführt
        Try
            ' With an empty job list, nothing is started and only an info line is logged.
            If AllJobs.Count > 0 Then
                'Alle Jobs forcieren
                ForceUpload = True
                ForceAndIgnoreTS = True
                Await StartBGJobs()
                ForceUpload = False
                ForceAndIgnoreTS = False
            Else
                UpdUILog("keine Jobs vorhanden", UIInfoLevel.info)
            End If
        Catch ex As Exception
            ForceUpload = False
            ForceAndIgnoreTS = False
            WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}", True)
        End Try

    End Sub
    ''' <summary>
    ''' Returns True only when the server's JSON reply carries state "OK". A non-OK reply, a null
    ''' reply or any exception yields False, and exceptions are logged rather than rethrown.
    ''' </summary>
    Private Async Function uploadCSVFile(job As Job) As Task(Of Boolean)
        Dim uploaded As Boolean = False
        Using cli As New WebClient
            ' The True argument makes the proxy bypass local addresses.
            If Not String.IsNullOrEmpty(Proxy) Then
                cli.Proxy = New WebProxy(Proxy, True)
            End If
            Try

                Dim _QS As Specialized.NameValueCollection = New Specialized.NameValueCollection

                Dim _UserID As String = UserID
                ' An empty UserID falls back to a fixed GUID string, so the userid parameter is
                ' always sent.
                If String.IsNullOrEmpty(_UserID) Then _UserID = "00000000-0000-0000-0000-000000000000"
                _QS.Add("userid", _UserID)
                _QS.Add("hash", djwt)
                _QS.Add("maxFileSize", "0")
                _QS.Add("getHeader", "false")

                cli.QueryString = _QS
                Dim uri = New Uri($"https://{domain}/UploadDMDB.ashx")
                'Datei
                Dim fn As String = job.FFData.FirstOrDefault.path
                'Bei Meta- und StandardJobs ist das aktuelle
                'File immer JSON, bei TOPX aber z.T auch XML
                If IO.Path.GetExtension(fn).ToLower = ".json" Then
                    'Dann muss die CSV-Datei übertragen
                    'werden. Die liegt im gleichen Verzeichnis,
                    'hat aber den gleichen Dateinamen nur mit
                    'Extension csv
                    Dim dn As String = IO.Path.GetDirectoryName(fn)
                    ' For a JSON job file the sibling CSV is uploaded instead; for example
                    ' C:\data\job1.json becomes C:\data\job1.csv. Any other extension, such as
                    ' XML, is uploaded unchanged.
                    Dim f As String = IO.Path.GetFileNameWithoutExtension(fn)
                    fn = IO.Path.Combine(dn, f & ".csv")
                End If

                ' UploadFileTaskAsync sends the file as a multipart POST, with the query string
                ' above attached to the URI.
                Dim response As Byte() = Await cli.UploadFileTaskAsync(uri, fn)
                ' Encoding.Default decodes the reply with the system's default encoding.
                ' Deserializing to Object yields a JSON object, and state is then read from it by
                ' late binding.
                Dim res As Object = JsonConvert.DeserializeObject(Of Object)(Encoding.Default.GetString(response))
                If res IsNot Nothing Then
                    If res("state") = "OK" Then
                        uploaded = True
                    End If
                End If
            Catch ex As Exception
                ' The log line includes the inner exception, or that exception's own inner one
                ' when present, so the deepest of up to two levels is shown.
                If Not String.IsNullOrEmpty(ex.Message) Then
                    If ex.InnerException IsNot Nothing Then
                        WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}", True)
                    Else
                        WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}", True)
                    End If
                End If
            End Try
        End Using
        Return uploaded
    End Function
    ''' <summary>
    ''' Sends the job's record as a JSON body of the form {"UploadData":{...}} to ManageDMDB. It
    ''' returns True only when the reply's d field equals "true" in any letter case. A non-success
    ''' status returns False without logging.
    ''' </summary>
    Private Async Function updateDB(job As Job) As Task(Of Boolean)

        Dim updated As Boolean = False
        Dim response As Http.HttpResponseMessage
        Dim client As Http.HttpClient

        Try
            Dim dbclasses As New WebData
            Dim request As String = ""

            Dim AbsName As String = ""
            If Not String.IsNullOrEmpty(Username) Then
                AbsName = Username
            End If

            Dim UseID As String = UserID
            If String.IsNullOrEmpty(UserID) Then
                UseID = "00000000-0000-0000-0000-000000000000"
            End If

            dbclasses.DisplayName = "update"
            dbclasses.AbsenderName = AbsName

            dbclasses.RSSFeedID = job.DBId
            dbclasses.UserID = UseID
            dbclasses.UserName = AbsName
            ' DBAutoSlide is carried to the server as text in UserSortOrder.
            dbclasses.UserSortOrder = CStr(job.DBAutoSlide)
            dbclasses.hash = djwt

            'Unbedingt diesen Text ersetzen, denn dann bekommt der User eine neue ID und alles ist weg.
            If Not String.IsNullOrEmpty(UseID) Then
                ' The placeholder _mis_user_ is swapped for the user id, so "/files/_mis_user_/a"
                ' becomes "/files/<UseID>/a".
                dbclasses.RSSFeedPath = job.DBUserFFPath.Replace("_mis_user_", UseID)
            Else
                dbclasses.RSSFeedPath = job.DBUserFFPath.Replace("_mis_user_", "00000000-0000-0000-0000-000000000000")
            End If

            Dim jsonSerializerSettings As JsonSerializerSettings = New JsonSerializerSettings()
            ' Null properties are left out and the JSON is written on one line.
            jsonSerializerSettings.NullValueHandling = NullValueHandling.Ignore
            jsonSerializerSettings.Formatting = Formatting.None

            Dim UploadData As Object = New System.Dynamic.ExpandoObject()

            UploadData.UploadData = dbclasses

            request = JsonConvert.SerializeObject(UploadData, jsonSerializerSettings)

            ' When a proxy is set, this default client is disposed and replaced by one built on a
            ' proxy-enabled handler.
            client = New Http.HttpClient

            If Not String.IsNullOrEmpty(Proxy) Then
                Dim clientHandler As New Http.HttpClientHandler
                clientHandler.Proxy = New WebProxy(Proxy, True)
                clientHandler.UseProxy = True
                client.Dispose()
                client = New Http.HttpClient(clientHandler)
            End If


            ' Gives the Finally block a response object to dispose even when PostAsync throws
            ' before assigning one.
            response = New Http.HttpResponseMessage
            Try
                ' ConfigureAwait(False) lets the following code resume without returning to the UI
                ' context.
                response = Await client.PostAsync($"https://{domain}/FileManagement2.svc/ManageDMDB", New Http.StringContent(request, Encoding.UTF8, "application/json")).ConfigureAwait(False)

                If response.IsSuccessStatusCode Then
                    Dim responseBody As String = Await response.Content.ReadAsStringAsync.ConfigureAwait(False)

                    Dim result As RespString = JsonConvert.DeserializeObject(Of RespString)(responseBody)

                    If Not String.IsNullOrEmpty(result?.d) Then
                        If result.d.ToLower = "true" Then
                            updated = True
                        End If
                    End If


                End If

            Catch ex As Exception
                If Not String.IsNullOrEmpty(ex.Message) Then
                    If ex.InnerException IsNot Nothing Then
                        WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}", True)
                    Else
                        WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}", True)
                    End If
                End If
            Finally
                ' The response and client are disposed whether the post succeeded, failed or
                ' threw. The outer Catch handles errors raised while the request was being built.
                If response IsNot Nothing Then
                    response.Dispose()
                End If
                If client IsNot Nothing Then
                    client.Dispose()
                End If
            End Try

        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}", True)
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}", True)
                End If
            End If
        End Try

        Return updated
    End Function

    ''' <summary>
    ''' Passes False, so a successful sign-in from this button does not start background jobs.
    ''' </summary>
    Private Async Sub AnmeldenB_Click(sender As Object, e As RoutedEventArgs) Handles AnmeldenB.Click
        Await Logon(False)
    End Sub

    ''' <summary>
    ''' Shows the Login dialog prefilled with the current user name and domain. On success it loads
    ''' the token, restores the window and enables the job UI. On cancel it closes the window when
    ''' no token exists yet, and otherwise minimizes it and keeps jobs running with the existing
    ''' token.
    ''' </summary>
    Private Async Function Logon(CanStartBGJobs As Boolean) As Task
        Try

            Dim li As New Login
            li.UsernameTB.Text = Username
            li.DomainTB.Text = domain
            li.ShowDialog()

            ' DialogResult is nullable, so only an explicit True counts as a successful sign-in.
            If li.DialogResult.HasValue AndAlso li.DialogResult.Value Then

                usernameL.Content = Username

                AbmeldenB.Visibility = Windows.Visibility.Visible
                AnmeldenB.Visibility = Windows.Visibility.Collapsed

                UpdUILog($"Benutzer {Username} erfolgreich angemeldet", UIInfoLevel.info)

                ' The job UI is enabled only when the token loads; otherwise the error is logged
                ' and the UI stays as it was.
                If Await GetdJWT() Then

                    Me.WindowState = WindowState.Normal
                    Me.Show()
                    Me.JobDetailsDP.IsEnabled = True
                    TSB.IsEnabled = True
                    If CanStartBGJobs Then
                        Await StartBGJobs()
                    End If
                Else
                    WriteError("Logon: Fehler beim Laden des Sicherheitstokens", True)
                End If
            Else
                Me.JobDetailsDP.IsEnabled = False
                Me.TSB.IsEnabled = False
                ' With no token there is nothing to run jobs with, so the window is closed.
                If String.IsNullOrEmpty(djwt) Then
                    Me.Close()
                Else
                    Me.WindowState = Windows.WindowState.Minimized
                    Me.JobDetailsDP.IsEnabled = False
                    Me.TSB.IsEnabled = False
                    Await StartBGJobs()
                End If
            End If

        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}", True)
                Else
                    WriteError($"{GetCaller()}: Fehlermeldung: {ex.Message}", True)
                End If
            End If
            ' After any exception the job details and toolbar are left disabled.
            Me.JobDetailsDP.IsEnabled = False
            Me.TSB.IsEnabled = False
        End Try

    End Function

End Class
