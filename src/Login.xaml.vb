Public Class Login

    ''' <summary>
    ''' Signs in at https://&lt;DomainTB&gt;/FileManagement2.svc/Login. On success the user data go
    ''' to MainWindow.Current and the dialog closes with DialogResult True; otherwise a message is
    ''' shown and the dialog stays open.
    ''' </summary>
    Private Async Sub LoginB_Click(sender As Object, e As RoutedEventArgs) Handles LoginB.Click
        If String.IsNullOrEmpty(DomainTB.Text) OrElse String.IsNullOrEmpty(UsernameTB.Text) OrElse String.IsNullOrEmpty(PasswordPB.Password) Then
            MessageL.Text = "Bitte Server, Benutzername und Passwort angeben"
            Return
        End If
        Dim mw As MainWindow = MainWindow.Current
        Dim client As New Http.HttpClient
        If Not String.IsNullOrEmpty(mw.Proxy) Then
            client.Dispose()
            client = New Http.HttpClient(New Http.HttpClientHandler With {.Proxy = New WebProxy(mw.Proxy, True), .UseProxy = True})
        End If
        Try
            LoginB.IsEnabled = False
            MessageL.Text = "Anmeldung läuft. Bitte warten..."
            Dim json As String = JsonConvert.SerializeObject(New With {.username = UsernameTB.Text, .password = PasswordPB.Password})
            Using response = Await client.PostAsync($"https://{DomainTB.Text}/FileManagement2.svc/Login", New Http.StringContent(json, Text.Encoding.UTF8, "application/json"))
                If response.IsSuccessStatusCode Then
                    Dim ret As RespString = JsonConvert.DeserializeObject(Of RespString)(Await response.Content.ReadAsStringAsync)
                    Dim ud As UserDatas = If(String.IsNullOrEmpty(ret?.d), Nothing, JsonConvert.DeserializeObject(Of UserDatas)(ret.d))
                    If Not String.IsNullOrEmpty(ud?.jwt) Then
                        mw.domain = DomainTB.Text
                        ' The files named after the domain follow it, so the token and the jobs
                        ' saved from now on are found at the next start.
                        mw.jobsjsonFFP = IO.Path.Combine(mw.ExeDir, mw.domain & ".alljobs.json")
                        mw.deljobsjsonFFP = IO.Path.Combine(mw.ExeDir, mw.domain & ".deljobs.json")
                        mw.djwtFFP = IO.Path.Combine(mw.ExeDir, mw.domain & ".d")
                        mw.DomainTB.Text = mw.domain
                        mw.Username = ud.username
                        mw.UserID = ud.userid
                        mw.ujwt = ud.jwt
                        mw.urjwt = ud.rjwt
                        My.Settings.domain = mw.domain
                        My.Settings.Username = mw.Username
                        My.Settings.Save()
                        DialogResult = True
                        Return
                    End If
                    MessageL.Text = "Die Anmeldung ist fehlgeschlagen. Bitte Benutzername und Passwort prüfen"
                Else
                    MessageL.Text = $"Die Anmeldung ist fehlgeschlagen: {response.StatusCode}"
                End If
            End Using
        Catch ex As Exception
            MessageL.Text = $"Fehler bei der Anmeldung: {If(ex.InnerException?.Message, ex.Message)}"
        Finally
            client.Dispose()
        End Try
        LoginB.IsEnabled = True
    End Sub

    Private Sub CancelB_Click(sender As Object, e As RoutedEventArgs) Handles CancelB.Click
        DialogResult = False
    End Sub

    ''' <summary>
    ''' Returns the text stored by ProtectSave at path, or "" when there is none or it cannot be
    ''' read.
    ''' </summary>
    Public Shared Function GetUnprotected(path As String) As String
        Try
            If IO.File.Exists(path) Then
                Return Text.Encoding.UTF8.GetString(ProtectedData.Unprotect(IO.File.ReadAllBytes(path), Nothing, DataProtectionScope.CurrentUser))
            End If
        Catch ex As Exception
            MainWindow.WriteError($"{MainWindow.GetCaller()}: Fehlermeldung: {ex.Message}", True)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Stores text at path, protected for the current Windows user.
    ''' </summary>
    Public Shared Sub ProtectSave(text As String, path As String)
        IO.File.WriteAllBytes(path, ProtectedData.Protect(System.Text.Encoding.UTF8.GetBytes(text), Nothing, DataProtectionScope.CurrentUser))
    End Sub

End Class
