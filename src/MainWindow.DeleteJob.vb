' Handles two window events: on becoming visible it updates the sign-in controls and rebinds the
' job grid, and the delete button removes the selected job. Deletion works on shared state: the
' AllJobs list, the AllRunningJobDT timers and the djwt token. It first stops the job's timer and
' drops the job from AllJobs. It then rewrites the local jobs file and refreshes the grid. Only
' for a job whose isDB is False does it then upload a small JSON description of the deleted job to
' the server.
Imports System.Net
Imports System.Collections.Specialized
Imports System.IO
Imports Newtonsoft.Json
Imports System.Net.Http.Headers
Imports System.Windows.Threading
Imports HtmlAgilityPack
Imports System.Windows
Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Acts only when the window turns visible. With no djwt it awaits Logon(False) and skips the
    ''' button toggling. Otherwise an empty ujwt shows the sign-in button, and a set one shows the
    ''' sign-out button and the Username.
    ''' </summary>
    Private Async Sub Window_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        Try
            If Me.IsVisible Then
                If String.IsNullOrEmpty(djwt) Then
                    Await Logon(False)
                Else
                    If String.IsNullOrEmpty(ujwt) Then
                        AbmeldenB.Visibility = Visibility.Collapsed : AnmeldenB.Visibility = Visibility.Visible : usernameL.Content = "nicht angemeldet"
                    Else
                        AbmeldenB.Visibility = Visibility.Visible : AnmeldenB.Visibility = Visibility.Collapsed : usernameL.Content = Username
                    End If
                End If

                ' Clearing ItemsSource before assigning the same AllJobs list makes the grid
                ' reread rows that were changed in place.
                JobsDG.ItemsSource = Nothing
                JobsDG.ItemsSource = AllJobs
            End If

        Catch ex As Exception
            ' Logs nothing for an empty message. For the inner part it prefers the second-level
            ' inner exception's message when there is one.
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller(NameOf(Window_IsVisibleChanged))}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}", True)
                Else
                    WriteError($"{GetCaller(NameOf(Window_IsVisibleChanged))}: Fehlermeldung: {ex.Message}", True)
                End If
            End If
        End Try
    End Sub

    Private Async Sub DelJobB_Click(sender As Object, e As RoutedEventArgs) Handles DelJobB.Click
        Try
            ' The job id is taken from the idL label, which the form fills when a job is selected.
            If Not String.IsNullOrEmpty(idL.Content) Then
                Dim foundjob As Job = AllJobs.Find(Function(x) x.id = idL.Content)
                If foundjob IsNot Nothing Then
                    ' Running timers are matched to jobs through their Tag holding the job id.
                    ' Stopping the timer before removing it keeps it from firing for a job that no
                    ' longer exists.
                    Dim myrjt As DispatcherTimer = AllRunningJobDT.Find(Function(x) Equals(x.Tag, foundjob.id))
                    If myrjt IsNot Nothing Then
                        myrjt.Stop()
                        AllRunningJobDT.Remove(myrjt)
                    End If
                    AllJobs.Remove(foundjob)

                    ' Null properties are left out. The same settings serialise the upload payload
                    ' below.
                    Dim jss As New JsonSerializerSettings With {.NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore, .Formatting = Formatting.Indented}
                    Dim json As String = JsonConvert.SerializeObject(AllJobs, jss)
                    ' The jobs file is rewritten before any server call, so the local deletion
                    ' persists even if the upload later fails.
                    IO.File.WriteAllText(jobsjsonFFP, json)

                    Me.JobsDG.ItemsSource = Nothing
                    Me.JobsDG.ItemsSource = AllJobs

                    If foundjob.isDB = False Then
                        ' The payload carries only the id and isscrollable of the removed job.
                        Dim delbackjob As Job = New Job
                        With delbackjob
                            .id = foundjob.id
                            .isscrollable = foundjob.isscrollable
                        End With
                        Dim queryString As New Specialized.NameValueCollection
                        Dim wc As New WebClient
                        If Not String.IsNullOrEmpty(Proxy) Then
                            wc.Proxy = New WebProxy(Me.Proxy, True)
                        End If
                        Try
                            Dim postUrl As New Uri($"https://{domain}/cybeTra.ashx")
                            ' The server reads these as query-string values: subtype names the
                            ' operation and hash carries djwt.
                            queryString.Add("id", "")
                            queryString.Add("subtype", "deljobjson")
                            queryString.Add("fftype", "")
                            queryString.Add("folder", "")
                            queryString.Add("hash", djwt)
                            queryString.Add("isstart", "false")
                            wc.QueryString = queryString

                            Dim deljobserialized As String = JsonConvert.SerializeObject(delbackjob, jss)
                            ' The payload is written to deljobsjsonFFP, overwriting its previous
                            ' content, and that file is then posted.
                            IO.File.WriteAllText(deljobsjsonFFP, deljobserialized, System.Text.Encoding.UTF8)
                            Await wc.UploadFileTaskAsync(postUrl, deljobsjsonFFP)
                            UpdUILog($"Der Job {foundjob.name} wurde erfolgreich gelöscht", UIInfoLevel.info)

                        Catch ex As Exception
                            If Not String.IsNullOrEmpty(ex.Message) Then
                                If ex.InnerException IsNot Nothing Then
                                    WriteError($"{GetCaller(NameOf(DelJobB_Click))}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}", True)
                                Else
                                    WriteError($"{GetCaller(NameOf(DelJobB_Click))}: Fehlermeldung: {ex.Message}", True)
                                End If
                            End If
                            ' By this point the job is already gone locally and from the file;
                            ' only the server notification failed.
                            UpdUILog($"Fehler beim Ausführen des Jobs {foundjob.name}. Fehlermeldung: {ex.Message}", UIInfoLevel.info)
                        Finally
                            wc.Dispose()
                        End Try
                    Else
                        UpdUILog($"Der Job {foundjob.name} wurde erfolgreich gelöscht. Aber die Datenbank wurde nicht gelöscht.", UIInfoLevel.info)
                    End If
                Else
                    WriteError("Die Job wurde nicht gefunden", True)
                End If
            Else
                WriteError("Die JobID ist leer oder null", True)
            End If
            ' This reset runs on every path that does not throw, including the not-found and
            ' empty-id cases. It clears the form and re-enables the pickers.
            JobnameTB.Text = "" : IntervallTB.Text = "" : idL.Content = "" : SelectedJob = Nothing : FFTB.Text = "" : SCB.IsChecked = False : SCB.IsEnabled = True : FilePickerB.IsEnabled = True : FolderPickerB.IsEnabled = True
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError($"{GetCaller(NameOf(DelJobB_Click))}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}", True)
                Else
                    WriteError($"{GetCaller(NameOf(DelJobB_Click))}: Fehlermeldung: {ex.Message}", True)
                End If
            End If
        End Try
    End Sub
End Class
