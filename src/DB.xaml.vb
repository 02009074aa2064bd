' Lets the user turn the selected job's CSV or JSON file into a cloud database, or shows the
' stored settings when the job already is one. Window_Loaded and the name, separator and index
' handlers check that the name is free through isDBNameUnique, which lists the existing databases.
' They then upload the file through getHeader to get the column names that fill the index list.
' DBAddB_Click calls addDB to create the database and writes the result back into
' MyMainPage.SelectedJob. The WinLoaded flag keeps the handlers idle until setup is done, and
' savedCSVFFPath carries the uploaded file's server path from getHeader to addDB.
Imports System.Collections.Specialized
Imports System.IO
Imports System.Net.Http
Imports System.Windows
Imports System.Windows.Controls
Imports Newtonsoft.Json

Public Class DB
    ''' <summary>
    ''' Shared, so every DB window uses the MainWindow.Current value that was read when the class's
    ''' shared fields were first set up. The user ID, token, proxy, domain, file path textbox and
    ''' SelectedJob are all read through it.
    ''' </summary>
    Private Shared MyMainPage As MainWindow = MainWindow.Current
    ''' <summary>
    ''' Stays False while Window_Loaded fills the controls, so the SelectionChanged and TextChanged
    ''' events raised by that setup are ignored. If Window_Loaded throws, it is never set and the
    ''' handlers stay inert.
    ''' </summary>
    Private WinLoaded As Boolean = False
    ''' <summary>
    ''' Server path of the last uploaded CSV, with the user ID replaced by "_mis_user_". getHeader
    ''' sets it on success, addDB turns it back into a real path, and DBAddB_Click stores it on the
    ''' job. It stays empty until a header upload succeeds.
    ''' </summary>
    Private savedCSVFFPath As String = ""
    ''' <summary>
    ''' Enables the add button only when a real column is selected. Whenever the index list is
    ''' rebuilt, the "bitte Index auswählen" placeholder is selected first, which also disables the
    ''' button again.
    ''' </summary>
    Private Sub DBFieldsCoB_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles DBFieldsCoB.SelectionChanged
        Try
            If WinLoaded Then
                Dim selItem As ComboBoxItem = DBFieldsCoB.SelectedItem
                ' Content is an Object compared to a String, so this relies on late-bound
                ' comparison. The placeholder item is the one that must never enable adding.
                If selItem IsNot Nothing AndAlso selItem.Content <> "bitte Index auswählen" Then
                    DBAddB.IsEnabled = True
                Else
                    DBAddB.IsEnabled = False
                End If
            End If
        Catch ex As Exception
            ' The first assignment already sets the label when this runs on the UI thread. The
            ' dispatcher call repeats it for the case where it does not.
            If Not String.IsNullOrEmpty(ex.Message) Then
                MessageL.Text = ex.Message
                Application.Current.Dispatcher.Invoke(Sub()
                                                          MessageL.Text = ex.Message
                                                      End Sub)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Asks ManageDMDB for all databases ("getalldmdbs") and compares names without regard to case.
    ''' The result starts as True and only a matching name sets it to False, so a failed request, a
    ''' bad response or an exception all return True after showing a message.
    ''' </summary>
    Private Async Function isDBNameUnique(dbname As String) As Task(Of Boolean)
        Dim uniqueName As Boolean = True
        Try
            Dim reqdata As New WebData With {.DisplayName = "getalldmdbs",
                                                .UserID = MyMainPage.UserID,
                                                .hash = MyMainPage.ujwt
                                            }
            Dim json_reqdata As String = ""
            ' Null properties of the request object are left out of the JSON, so only the fields
            ' set here are sent.
            Dim serializersettings = New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore,
                                                                      .Formatting = Formatting.None
                                                                        }
            ' The ExpandoObject wraps the request, so the body is serialised as {"UploadData":
            ' {...}}.
            Dim totaldata As Object = New System.Dynamic.ExpandoObject()
            totaldata.UploadData = reqdata
            json_reqdata = JsonConvert.SerializeObject(totaldata, serializersettings)
            ' When a proxy is set, the plain client is disposed and replaced by one built on a
            ' handler that uses that proxy and bypasses it for local addresses.
            Dim http As New HttpClient()
            If Not String.IsNullOrEmpty(MyMainPage.Proxy) Then
                Dim httpClientHandler = New HttpClientHandler With {.Proxy = New System.Net.WebProxy(MyMainPage.Proxy, True),
                                                                        .UseProxy = True
                                                                    }
                Dim client = New HttpClient(httpClientHandler)
                http.Dispose()
                http = client
            End If
            ' Created up front so the Finally block can always dispose it, even when PostAsync
            ' throws before assigning a real response.
            Dim resp As New HttpResponseMessage
            Try
                resp = Await http.PostAsync($"https://{MyMainPage.domain}/FileManagement2.svc/ManageDMDB", New StringContent(json_reqdata, System.Text.Encoding.UTF8, "application/json")).ConfigureAwait(False)
                If resp.IsSuccessStatusCode Then
                    Dim responseText As String = Await resp.Content.ReadAsStringAsync().ConfigureAwait(False)
                    Dim respobj As RespString = JsonConvert.DeserializeObject(Of RespString)(responseText)
                    ' The reply carries its payload as a JSON string in the d property, which is
                    ' deserialised a second time here into a list of name-bearing objects.
                    If Not String.IsNullOrEmpty(respobj?.d) Then
                        Dim dblist = JsonConvert.DeserializeObject(Of List(Of Object))(respobj.d)
                        ' dblist?.Count > 0 evaluates to Nothing when dblist is Nothing, and If
                        ' treats that as False, so a null list is skipped without error.
                        If dblist?.Count > 0 Then
                            For Each jdb In dblist
                                If Not String.IsNullOrEmpty(jdb("name")) Then
                                    ' Both sides are lowercased, so "Kunden" and "kunden" count as
                                    ' the same name and the loop stops at the first match.
                                    If jdb("name").ToString.ToLower = dbname.ToLower Then
                                        uniqueName = False
                                        Exit For
                                    End If
                                End If
                            Next
                        End If
                    Else
                        Await Application.Current.Dispatcher.InvokeAsync(Sub()
                                                                             MessageL.Text = "Fehlerhafte Antwort der Cloud"
                                                                         End Sub)
                    End If
                Else
                    Await Application.Current.Dispatcher.InvokeAsync(Sub()
                                                                         MessageL.Text = "Fehler beim Verbinden mit der Cloud"
                                                                     End Sub)
                End If
            Catch ex As Exception
                ' After ConfigureAwait(False) this may run off the UI thread, so the message goes
                ' through the dispatcher.
                Application.Current.Dispatcher.Invoke(Sub()
                                                          MessageL.Text = ex.Message
                                                      End Sub)
            Finally
                resp.Dispose()
                http.Dispose()
            End Try
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                MessageL.Text = ex.Message
                Application.Current.Dispatcher.Invoke(Sub()
                                                          MessageL.Text = ex.Message
                                                      End Sub)
            End If
        End Try
        Return uniqueName
    End Function
    ''' <summary>
    ''' Uploads the file to UploadDMDB.ashx with getHeader=true and returns the server's header line
    ''' split by the chosen separator. Failures are signalled to callers in two ways: a list holding
    ''' only "miserror", or an empty list when the upload itself throws. That is why every caller
    ''' checks both Count and FirstOrDefault.
    ''' </summary>
    Private Async Function getHeader(FFpath As String) As Task(Of List(Of String))
        Dim header As New List(Of String)
        Try
            ' For JSON input the upload uses the .csv with the same base name in the same folder.
            ' That file must already exist, which is why Window_Loaded and DBnameTB_TextChanged run
            ' MakeCSVFromJSON before they call getHeader.
            If Path.GetExtension(FFpath).ToLower = ".json" Then
                Dim direc As String = Path.GetDirectoryName(FFpath)
                Dim filename As String = Path.GetFileNameWithoutExtension(FFpath)
                FFpath = Path.Combine(direc, filename & ".csv")
            End If
            Dim formdata As New NameValueCollection
            formdata.Add("userid", MyMainPage.UserID)
            formdata.Add("hash", MyMainPage.ujwt)
            formdata.Add("maxFileSize", "0")
            formdata.Add("getHeader", "true")
            ' Falls back to ";" when no separator item is selected or its Tag cannot be read. In
            ' an existing-database window the separator items are built without a Tag.
            Dim separator As String = ";"
            Try
                Dim SelSep As ComboBoxItem = DBSepCoB.SelectedItem
                separator = SelSep.Tag
            Catch ex As Exception

            End Try
            ' The query string key keeps this spelling, since the handler reads the parameters by
            ' name.
            formdata.Add("seperator", separator)
            Dim wc As New System.Net.WebClient()
            If Not String.IsNullOrEmpty(MyMainPage.Proxy) Then
                wc.Proxy = New System.Net.WebProxy(MyMainPage.Proxy, True)
            End If
            Try
                ' User ID, token and options travel as query string parameters, and the file
                ' itself goes in the multipart body sent by UploadFileTaskAsync.
                wc.QueryString = formdata
                Dim adress As New Uri($"https://{MyMainPage.domain}/UploadDMDB.ashx")
                Dim responsebytes = Await wc.UploadFileTaskAsync(adress, FFpath)
                ' The response bytes are decoded with the platform default encoding before
                ' parsing, and the fields are then read by late-bound indexing on the parsed
                ' object.
                Dim respjson = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Object)(System.Text.Encoding.Default.GetString(responsebytes))
                If respjson IsNot Nothing Then
                    Dim retstate = respjson("state")
                    If retstate = "OK" Then
                        Dim savedCSVPath As String = respjson("fullfilepath")
                        savedCSVFFPath = savedCSVPath.ToLower.Replace(MyMainPage.UserID.ToLower, "_mis_user_")
                        Dim returnheader As String = respjson("header")
                        ' For example, header "Name;Ort;PLZ" with separator ";" gives the three
                        ' entries Name, Ort and PLZ, and each one becomes an item in the index
                        ' list.
                        header = returnheader.Split(separator).ToList
                    Else
                        header.Add("miserror")
                    End If
                Else
                    header.Add("miserror")
                End If
            Catch ex As Exception
                If Not String.IsNullOrEmpty(ex.Message) Then
                    MessageL.Text = ex.Message
                    Application.Current.Dispatcher.Invoke(Sub()
                                                              MessageL.Text = ex.Message
                                                          End Sub)
                End If
            Finally
                wc.Dispose()
            End Try
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                MessageL.Text = ex.Message
                Application.Current.Dispatcher.Invoke(Sub()
                                                          MessageL.Text = ex.Message
                                                      End Sub)
            End If
            ' Only this outer failure adds the sentinel. The inner catch above leaves the list
            ' empty.
            header.Add("miserror")
        End Try
        Return header
    End Function
    ''' <summary>
    ''' Sends an "add" request to ManageDMDB built from the current control values and the stored
    ''' CSV path. It returns the reply's d text unchanged, or "" when the call fails. All control
    ''' reads happen before the first ConfigureAwait(False) await, while still on the UI thread, so
    ''' any new control access must stay above PostAsync.
    ''' </summary>
    Private Async Function addDB() As Task(Of String)
        Dim ret As String = ""
        Try
            ' No ConfigureAwait here, so execution comes back on the UI thread and the control
            ' reads below are allowed.
            Await Application.Current.Dispatcher.InvokeAsync(Sub()
                                                                 MessageL.Text = "Die Datenbank wird angelegt. Bitte warten... "
                                                             End Sub)
            Dim SepSel As ComboBoxItem = DBSepCoB.SelectedItem
            Dim IndSel As ComboBoxItem = DBFieldsCoB.SelectedItem
            Dim useSortOrder As String = "true"
            ' IsChecked is nullable. An indeterminate checkbox makes the comparison Nothing, which
            ' If treats as False, so useSortOrder then stays "true".
            If DBAutoSlideCB.IsChecked = False Then
                useSortOrder = "false"
            End If
            ' The request reuses general-purpose WebData fields: the index column goes in Betreff,
            ' the separator tag in CC, the database name in RSSFeedName and the restored file path
            ' in RSSFeedPath.
            Dim reqdata As New WebData With {.DisplayName = "add",
                                                .Betreff = IndSel.Content,
                                                .CC = SepSel.Tag,
                                                .RSSFeedName = DBnameTB.Text,
                                                .UserSortOrder = useSortOrder,
                                                .UserID = MyMainPage.UserID,
                                                .hash = MyMainPage.ujwt
                                            }
            If Not String.IsNullOrEmpty(MyMainPage.UserID) Then
                ' Reverses the placeholder substitution made in getHeader so the server receives
                ' the path with the real user ID.
                reqdata.RSSFeedPath = savedCSVFFPath.Replace("_mis_user_", MyMainPage.UserID)
            Else
                ' With no user ID, the fixed all-zero GUID string is put in place of the
                ' placeholder.
                reqdata.RSSFeedPath = savedCSVFFPath.Replace("_mis_user_", "00000000-0000-0000-0000-000000000000")
            End If
            Dim json_reqdata As String = ""
            Dim serializersettings = New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore,
                                                                      .Formatting = Formatting.None
                                                                     }
            Dim totaldata As Object = New System.Dynamic.ExpandoObject()
            totaldata.UploadData = reqdata
            json_reqdata = JsonConvert.SerializeObject(totaldata, serializersettings)
            Dim http As New HttpClient()
            If Not String.IsNullOrEmpty(MyMainPage.Proxy) Then
                Dim httpClientHandler = New HttpClientHandler With {.Proxy = New System.Net.WebProxy(MyMainPage.Proxy, True),
                                                                        .UseProxy = True
                                                                    }
                Dim client = New HttpClient(httpClientHandler)
                http.Dispose()
                http = client
            End If
            Dim resp As New HttpResponseMessage
            Try
                resp = Await http.PostAsync($"https://{MyMainPage.domain}/FileManagement2.svc/ManageDMDB", New StringContent(json_reqdata, System.Text.Encoding.UTF8, "application/json")).ConfigureAwait(False)
                If resp.IsSuccessStatusCode Then
                    Dim responseText As String = Await resp.Content.ReadAsStringAsync().ConfigureAwait(False)
                    Dim respobj As RespString = JsonConvert.DeserializeObject(Of RespString)(responseText)
                    ' Any non-empty d is returned as is. DBAddB_Click decides from its "true"
                    ' prefix whether creation worked.
                    If Not String.IsNullOrEmpty(respobj?.d) Then
                        ret = respobj.d
                    Else
                        Await Application.Current.Dispatcher.InvokeAsync(Sub()
                                                                             MessageL.Text = "Fehlerhafte Antwort der Cloud"
                                                                         End Sub)
                    End If
                Else
                    Await Application.Current.Dispatcher.InvokeAsync(Sub()
                                                                         MessageL.Text = "Fehler beim Verbinden mit der Cloud"
                                                                     End Sub)
                End If
            Catch ex As Exception
                ' After ConfigureAwait(False) this may run off the UI thread, so the message goes
                ' through the dispatcher.
                Application.Current.Dispatcher.Invoke(Sub()
                                                          MessageL.Text = ex.Message
                                                      End Sub)
            Finally
                resp.Dispose()
                http.Dispose()
            End Try
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                MessageL.Text = ex.Message
                Application.Current.Dispatcher.Invoke(Sub()
                                                          MessageL.Text = ex.Message
                                                      End Sub)
            End If
        End Try
        Return ret
    End Function
    ''' <summary>
    ''' Two modes, chosen by SelectedJob.isDB. An existing database is shown read-only with one
    ''' separator item and one index item. A new job starts with the placeholder index and, if the
    ''' name is non-empty and free, converts JSON input to CSV and loads the column names into the
    ''' index list.
    ''' </summary>
    Private Async Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        Try
            ' Setting the text raises DBnameTB_TextChanged, which does nothing yet because
            ' WinLoaded is still False.
            DBnameTB.Text = MyMainPage.JobnameTB.Text
            ' Set User-Sort-Order Checkbox
            If MyMainPage.SelectedJob.isDB Then
                DBnameTB.IsReadOnly = True
                DBDetailsSP.Visibility = Visibility.Visible
                DBAutoSlideCB.IsChecked = MyMainPage.SelectedJob.DBAutoSlide
                DBAutoSlideCB.IsEnabled = False
                DBSepCoB.Items.Clear()
                Dim SeperatorText As String = "Semikolon"
                ' Maps the stored separator to its display text. Any value not listed keeps the
                ' "Semikolon" default.
                Select Case MyMainPage.SelectedJob.DBSeparator
                    Case ";"
                        SeperatorText = "Semikolon"
                    Case ":"
                        SeperatorText = "Doppelpunkt"
                    Case ","
                        SeperatorText = "Komma"
                    Case "tab"
                        SeperatorText = "Tab"
                End Select
                ' The item is marked selected before being added, and WinLoaded is still False, so
                ' DBSepCoB_SelectionChanged does not trigger a header upload.
                Dim csb = New ComboBoxItem With {.Content = SeperatorText, .IsSelected = True}
                DBSepCoB.Items.Add(csb)
                DBFieldsCoB.Items.Clear()
                Dim cfb As New ComboBoxItem With {.Content = MyMainPage.SelectedJob.DBIndex, .IsSelected = True}
                DBFieldsCoB.Items.Add(cfb)
            Else
                DBDetailsSP.Visibility = Visibility.Hidden
                DBnameTB.IsReadOnly = False
                DBAutoSlideCB.IsChecked = True
                DBAutoSlideCB.IsEnabled = True
                DBFieldsCoB.Items.Clear()
                Dim csb = New ComboBoxItem With {.Content = "bitte Index auswählen", .IsSelected = True}
                DBFieldsCoB.Items.Add(csb)
                If Not String.IsNullOrEmpty(DBnameTB.Text) Then
                    If Await isDBNameUnique(DBnameTB.Text) Then
                        Dim fftb As String = MyMainPage.FFTB.Text
                        Dim extension As String = Path.GetExtension(fftb)
                        Dim isvalid As Boolean = True
                        Dim convErrMess As String = ""
                        ' MakeCSVFromJSON answers "true" on success, "false" on a failure without
                        ' details, or error text. Only error text is kept for the message, and
                        ' comparisons ignore case.
                        If extension.ToLower() = ".json" Then
                            Dim reval = MyMainPage.MakeCSVFromJSON(fftb)
                            If reval.ToLower <> "true" Then
                                If reval.ToLower <> "false" Then
                                    convErrMess = reval
                                End If
                                isvalid = False
                            End If
                        End If
                        If isvalid Then
                            ' Passes the original path. getHeader itself swaps a .json extension
                            ' for the .csv that was just created.
                            Dim headerl As List(Of String) = Await getHeader(MyMainPage.FFTB.Text)
                            If headerl.Count > 0 Then
                                If headerl.FirstOrDefault <> "miserror" Then
                                    For Each hdg As String In headerl
                                        Dim cb = New ComboBoxItem With {.Content = hdg}
                                        DBFieldsCoB.Items.Add(cb)
                                    Next
                                    ' The details panel appears only after the column names have
                                    ' loaded, so the user cannot pick an index or separator before
                                    ' then.
                                    DBDetailsSP.Visibility = Visibility.Visible
                                Else
                                    Await Application.Current.Dispatcher.InvokeAsync(Sub()
                                                                                         MessageL.Text = "Fehler beim Lesen der Header der csv Datei"
                                                                                     End Sub)
                                End If
                            Else
                                Await Application.Current.Dispatcher.InvokeAsync(Sub()
                                                                                     MessageL.Text = "Fehler beim Lesen der Header der csv Datei"
                                                                                 End Sub)
                            End If
                        Else
                            Await Application.Current.Dispatcher.InvokeAsync(Sub()
                                                                                 If String.IsNullOrEmpty(convErrMess) Then
                                                                                     MessageL.Text = $"Fehler beim Konvertieren der Datei {fftb} in eine CSV Datei"
                                                                                 Else
                                                                                     MessageL.Text = $"Fehler beim Konvertieren der Datei {fftb} in eine CSV Datei. Fehlermeldung: {convErrMess}"
                                                                                 End If
                                                                             End Sub)
                        End If
                    Else
                        Await Application.Current.Dispatcher.InvokeAsync(Sub()
                                                                             MessageL.Text = $"Die Datenbank mit dem Namen {DBnameTB.Text} existiert bereits. Bitte geben sie einen anderen Namen an"
                                                                         End Sub)
                    End If
                Else
                    Await Application.Current.Dispatcher.InvokeAsync(Sub()
                                                                         MessageL.Text = "Der Datenbank Name darf nicht leer sein"
                                                                     End Sub)
                End If
            End If

            ' Set after every branch, including the error messages, so later edits to the name can
            ' retry the checks through DBnameTB_TextChanged.
            WinLoaded = True
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                MessageL.Text = ex.Message
                Application.Current.Dispatcher.Invoke(Sub()
                                                          MessageL.Text = ex.Message
                                                      End Sub)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Runs for every edit of the name once loading is done, but only for jobs that are not yet
    ''' databases. Each keystroke can cause a name lookup and a full file upload, and the panel is
    ''' hidden whenever a check fails.
    ''' </summary>
    Private Async Sub DBnameTB_TextChanged(sender As Object, e As TextChangedEventArgs) Handles DBnameTB.TextChanged
        Try
            If WinLoaded AndAlso Not MyMainPage.SelectedJob.isDB Then
                If Not String.IsNullOrEmpty(DBnameTB.Text) Then
                    Await Application.Current.Dispatcher.InvokeAsync(Sub()
                                                                         MessageL.Text = ""
                                                                     End Sub)
                    If Await isDBNameUnique(DBnameTB.Text) Then
                        ' The new name is copied to the main window and the job only once it is
                        ' known to be free.
                        MyMainPage.JobnameTB.Text = DBnameTB.Text
                        MyMainPage.SelectedJob.name = DBnameTB.Text
                        ' Window_Loaded skips the JSON to CSV conversion for an empty or taken
                        ' name, so getHeader's .csv is made here.
                        Dim convMess As String = "true"
                        ' Non-JSON files keep "true" and skip conversion. Any other conversion
                        ' result, including a plain "false", stops here with that text shown as
                        ' the error.
                        If Path.GetExtension(MyMainPage.FFTB.Text).ToLower = ".json" Then convMess = MyMainPage.MakeCSVFromJSON(MyMainPage.FFTB.Text)
                        If convMess.ToLower <> "true" Then
                            DBDetailsSP.Visibility = Visibility.Hidden
                            Await Application.Current.Dispatcher.InvokeAsync(Sub()
                                                                                 MessageL.Text = $"Fehler beim Konvertieren der Datei {MyMainPage.FFTB.Text} in eine CSV Datei. Fehlermeldung: {convMess}"
                                                                             End Sub)
                            Exit Sub
                        End If
                        Dim headerl As List(Of String) = Await getHeader(MyMainPage.FFTB.Text)
                        If headerl.Count > 0 Then
                            If headerl.FirstOrDefault <> "miserror" Then
                                ' The index list is rebuilt with the placeholder selected, which
                                ' through DBFieldsCoB_SelectionChanged disables the add button
                                ' until a column is chosen again.
                                DBFieldsCoB.Items.Clear()
                                Dim csb = New ComboBoxItem With {.Content = "bitte Index auswählen", .IsSelected = True}
                                DBFieldsCoB.Items.Add(csb)
                                For Each hdg As String In headerl
                                    Dim cb = New ComboBoxItem With {.Content = hdg}
                                    DBFieldsCoB.Items.Add(cb)
                                Next
                                DBDetailsSP.Visibility = Visibility.Visible
                            Else
                                DBDetailsSP.Visibility = Visibility.Hidden
                                Await Application.Current.Dispatcher.InvokeAsync(Sub()
                                                                                     MessageL.Text = "Fehler beim Lesen der Header der csv Datei"
                                                                                 End Sub)
                            End If
                        Else
                            DBDetailsSP.Visibility = Visibility.Hidden
                            Await Application.Current.Dispatcher.InvokeAsync(Sub()
                                                                                 MessageL.Text = "Fehler beim Lesen der Header der csv Datei"
                                                                             End Sub)
                        End If
                    Else
                        DBDetailsSP.Visibility = Visibility.Hidden
                        Await Application.Current.Dispatcher.InvokeAsync(Sub()
                                                                             MessageL.Text = $"Die Datenbank mit dem Namen {DBnameTB.Text} existiert bereits. Bitte geben sie einen anderen Namen an"
                                                                         End Sub)
                    End If
                Else
                    DBDetailsSP.Visibility = Visibility.Hidden
                    Await Application.Current.Dispatcher.InvokeAsync(Sub()
                                                                         MessageL.Text = "Der Datenbank Name darf nicht leer sein"
                                                                     End Sub)
                End If
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                MessageL.Text = ex.Message
                Application.Current.Dispatcher.Invoke(Sub()
                                                          MessageL.Text = ex.Message
                                                      End Sub)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' A new separator changes how the header line splits, so the file is uploaded again and the
    ''' index list rebuilt. This also refreshes savedCSVFFPath from the new upload.
    ''' </summary>
    Private Async Sub DBSepCoB_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles DBSepCoB.SelectionChanged
        Try
            If WinLoaded Then
                ' Assumes any JSON file was already converted by Window_Loaded or
                ' DBnameTB_TextChanged, because getHeader uploads the .csv beside it.
                Dim headerl As List(Of String) = Await getHeader(MyMainPage.FFTB.Text)
                If headerl.Count > 0 Then
                    If headerl.FirstOrDefault <> "miserror" Then
                        DBFieldsCoB.Items.Clear()
                        Dim csb = New ComboBoxItem With {.Content = "bitte Index auswählen", .IsSelected = True}
                        DBFieldsCoB.Items.Add(csb)
                        For Each hdg As String In headerl
                            Dim cb = New ComboBoxItem With {.Content = hdg}
                            DBFieldsCoB.Items.Add(cb)
                        Next
                        DBDetailsSP.Visibility = Visibility.Visible
                    Else
                        DBDetailsSP.Visibility = Visibility.Hidden
                        Await Application.Current.Dispatcher.InvokeAsync(Sub()
                                                                             MessageL.Text = "Fehler beim Lesen der Header der csv Datei"
                                                                         End Sub)
                    End If
                Else
                    DBDetailsSP.Visibility = Visibility.Hidden
                    Await Application.Current.Dispatcher.InvokeAsync(Sub()
                                                                         MessageL.Text = "Fehler beim Lesen der Header der csv Datei"
                                                                     End Sub)
                End If
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                MessageL.Text = ex.Message
                Application.Current.Dispatcher.Invoke(Sub()
                                                          MessageL.Text = ex.Message
                                                      End Sub)
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Creates the database and, on a reply of the form "true|&lt;id&gt;", stores the id and the
    ''' chosen settings on SelectedJob and shows the success panel. For example, "True|57" gives
    ''' DBId "57", since the prefix check ignores case.
    ''' </summary>
    Private Async Sub DBAddB_Click(sender As Object, e As RoutedEventArgs) Handles DBAddB.Click
        Try
            Dim retstring = Await addDB()
            If Not String.IsNullOrEmpty(retstring) Then
                If retstring.ToLower.StartsWith("true") Then
                    Dim splitret = retstring.Split("|"c)
                    ' A reply starting with "true" but with no "|" part changes nothing and shows
                    ' no message.
                    If splitret.Count > 1 Then
                        MyMainPage.SelectedJob.DBId = splitret(1)
                        Dim SepComboBox As ComboBoxItem = DBSepCoB.SelectedItem
                        Dim FieldsCoB As ComboBoxItem = DBFieldsCoB.SelectedItem
                        MyMainPage.SelectedJob.isDB = True
                        MyMainPage.SelectedJob.DBAutoSlide = DBAutoSlideCB.IsChecked
                        MyMainPage.SelectedJob.DBSeparator = SepComboBox.Tag
                        MyMainPage.SelectedJob.DBIndex = FieldsCoB.Content
                        MyMainPage.SelectedJob.DBname = DBnameTB.Text
                        ' Keeps the placeholder form of the path, not the restored one sent in
                        ' addDB.
                        MyMainPage.SelectedJob.DBUserFFPath = savedCSVFFPath
                        DBAddSP.Visibility = Visibility.Collapsed
                        DBSuccessSP.Visibility = Visibility.Visible
                    End If
                Else
                    Await Application.Current.Dispatcher.InvokeAsync(Sub()
                                                                         MessageL.Text = "Fehler beim Anlegen der Datenbank. " & vbCrLf & retstring
                                                                     End Sub)
                End If
            End If
            ' Disabled after every attempt, successful or not, and only re-enabled by choosing an
            ' index item again.
            DBAddB.IsEnabled = False
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                MessageL.Text = ex.Message
                Application.Current.Dispatcher.Invoke(Sub()
                                                          MessageL.Text = ex.Message
                                                      End Sub)
            End If
            DBAddB.IsEnabled = False
        End Try
    End Sub

End Class
