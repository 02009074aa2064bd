' Sets up the upload client's main window: at startup it reads the stored domain and user
' settings, loads the domain's job list, wildcard directory, schedules and proxy from files next
' to the executable, and then either starts a sign-in or starts the background jobs. After
' startup, the click and selection handlers edit one shared job in SelectedJob. The file and
' folder pickers fill its entries, start pages and type. Selecting a grid row loads an existing
' job into it, Clear sets it to Nothing, and the database dialog works on it. Current exposes the
' window to other code once the constructor has assigned it.
Imports System.Reflection
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports Microsoft.WindowsAPICodePack.Dialogs
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Net

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Stays Nothing until the constructor gets past loading settings and building paths, so code
    ''' running earlier in startup cannot use it.
    ''' </summary>
    Public Shared Current As MainWindow = Nothing
    ''' <summary>
    ''' Empty when no domain is stored; the constructor uses an empty value to force a sign-in.
    ''' </summary>
    Public domain As String = ""
    Public Username As String = ""
    Public UserID As String = ""
    Public ExeDir As String
    Public ScrollerOrderControlFFP As String
    ''' <summary>
    ''' Loaded from djwtFFP through Login.GetUnprotected; when it is empty at startup, a sign-in
    ''' starts instead of the background jobs.
    ''' </summary>
    Public djwt As String
    Public djwtFFP As String
    ''' <summary>
    ''' Checked in the constructor to choose between the sign-out and sign-in buttons when a token
    ''' exists but no jobs do.
    ''' </summary>
    Public ujwt As String
    Public urjwt As String
    Public jobsjsonFFP As String
    Public deljobsjsonFFP As String
    Private UIUploading As Boolean
    Private UploaderName As String = ""
    Private HaveUploadedFile As Boolean
    Private ForceUpload As Boolean
    Private ForceAndIgnoreTS As Boolean
    Private BGJobsStarting As Boolean
    ''' <summary>
    ''' Replaced by the deserialized file contents and reset to an empty list if the file holds JSON
    ''' null, so later Count and Find calls never see Nothing. Its count decides the argument passed
    ''' to Logon and whether background jobs start.
    ''' </summary>
    Public AllJobs As New List(Of Job)
    ''' <summary>
    ''' The job being edited. ClearDetails sets it to Nothing, and both pickers create a new Job in
    ''' that case. A grid selection replaces it with the grid's item.
    ''' </summary>
    Public SelectedJob As New Job
    ''' <summary>
    ''' Used as the pickers' initial directory, and updated by each pick and by grid selection.
    ''' </summary>
    Public SelectedRootFolder As String
    Private Version As String
    Public WildCardDirFFP As String
    Public WildCardDir As New cosWildCard
    Public PFFP As String
    Public Proxy As String = ""
    Public JobTS As New List(Of costs)
    Public JobTSFFP As String
    Private AllRunningJobDT As New List(Of DispatcherTimer)
    ''' <summary>
    ''' Entries are upper case and have no leading dot, and List.Contains compares case-sensitively,
    ''' so an extension must be stripped of its dot and upper-cased before it is looked up.
    ''' </summary>
    Public BLExtension As New List(Of String)(New String() {"COMMAND", "APP", "APK", "ACTION", "BAT", "BIN", "CMD", "COM", "CPL", "EXE", "GADGET", "INF1", "INS", "INX", "ISU", "JOB", "JSE", "LNK", "MSC", "MSI", "MSP", "MST", "PAF", "PIF", "PS1", "REG", "RGS", "SCR", "SCT", "SHB", "SHS", "U3P", "VB", "VBE", "VBS", "VBSCRIPT", "WS", "WSF", "WSH"})
    Public Const SW_RESTORE As Integer = 9

    ''' <summary>
    ''' InitializeComponent runs first because the later steps write to controls such as DomainTB
    ''' and UploadernameTB. Everything else is wrapped in one Try, so a failure is logged and skips
    ''' the remaining startup steps.
    ''' </summary>
    Public Sub New()
        Try
            InitializeComponent()
            Dim AvailableLogon As Boolean
            Try
                ' check if already started
                Dim pp = Process.GetProcessesByName("cybeTra")
                If pp IsNot Nothing Then
                    If pp.Count > 1 Then
                        Application.Current.Shutdown()
                        ' Nothing more is loaded, signed in or started in this copy.
                        Exit Sub
                    End If
                End If

            Catch ex As Exception

            End Try
            ' Set process-wide before any request, so later HTTPS connections from this process
            ' use TLS 1.2.
            ServicePointManager.Expect100Continue = True
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
            ' A missing and an empty setting both give an empty domain, so the job file becomes
            ' ".alljobs.json". A domain of "d1" gives "d1.alljobs.json".
            If Not String.IsNullOrEmpty(My.MySettings.Default.domain) Then
                domain = My.MySettings.Default.domain
                DomainTB.Text = domain
            Else
                domain = ""
                DomainTB.Text = ""
            End If
            ' Every data file is looked up in the executable's folder rather than the working
            ' directory.
            ExeDir = IO.Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly.Location)
            Version = Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString
            ' These file names begin with the domain, so each domain keeps its own job list,
            ' deleted-job list and token file. The paths are built here from the stored domain;
            ' a sign-in at another domain points them at that domain (Login).
            jobsjsonFFP = IO.Path.Combine(ExeDir, domain & ".alljobs.json")
            deljobsjsonFFP = IO.Path.Combine(ExeDir, domain & ".deljobs.json")
            djwtFFP = IO.Path.Combine(ExeDir, domain & ".d")
            ScrollerOrderControlFFP = IO.Path.Combine(ExeDir, "scrollerorder.txt")
            WildCardDirFFP = IO.Path.Combine(ExeDir, "wildcarddir.txt")
            JobTSFFP = IO.Path.Combine(ExeDir, "jobts.json")
            PFFP = IO.Path.Combine(ExeDir, "proxy.txt")
            Current = Me
            Current.Title = "cosUploader Version: " & Version
            If Not String.IsNullOrEmpty(My.MySettings.Default.Username) Then
                Username = My.MySettings.Default.Username
            End If
            ' Falls back to the fixed name when no uploader name was ever saved.
            If Not String.IsNullOrEmpty(My.MySettings.Default.uploadername) Then
                UploaderName = My.MySettings.Default.uploadername
            Else
                UploaderName = "cosUploader1"
            End If
            UploadernameTB.Text = UploaderName
            ' With no job file, AllJobs keeps the empty list from its field initializer.
            If IO.File.Exists(jobsjsonFFP) Then
                Dim ajs = IO.File.ReadAllText(jobsjsonFFP)
                AllJobs = JsonConvert.DeserializeObject(Of List(Of Job))(ajs)
                If AllJobs Is Nothing Then
                    AllJobs = New List(Of Job)
                End If
            End If
            ' The raw text is shown unchanged in the textbox and parsed separately into
            ' WildCardDir.
            If IO.File.Exists(WildCardDirFFP) Then
                Dim wcds = IO.File.ReadAllText(WildCardDirFFP)
                WildCardDirTB.Text = wcds
                WildCardDir = ConvertWildCardString(wcds)
            End If
            If IO.File.Exists(JobTSFFP) Then
                Try
                    Dim jts As String = IO.File.ReadAllText(JobTSFFP)

                    ' Dates in the schedule file are read as day.month.four-digit-year rather than
                    ' ISO form.
                    Dim jsoncnverter As JsonConverter() = New JsonConverter(0) {}
                    jsoncnverter(0) = New IsoDateTimeConverter() With {.DateTimeFormat = "dd.MM.yyyy"}
                    JobTS = JsonConvert.DeserializeObject(Of List(Of costs))(jts, jsoncnverter)
                    If JobTS Is Nothing Then
                        JobTS = New List(Of costs)
                    End If
                    ' Entries are sorted by name in ascending order, as the schedules dialog
                    ' sorts them, so the order in the file does not matter.
                    JobTS = JobTS.OrderBy(Function(x) x.name).ToList
                Catch ex As Exception
                    ' Only the innermost of at most two inner-exception levels is added to the
                    ' message. A broken schedule file is logged here, and startup continues with
                    ' JobTS still the empty list from its initializer.
                    If Not String.IsNullOrEmpty(ex.Message) Then
                        If ex.InnerException IsNot Nothing Then
                            WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException Is Nothing, ex.InnerException.Message, ex.InnerException.InnerException.Message), GetCaller(".ctor")), True)
                        Else
                            WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller(".ctor")), True)
                        End If
                    End If
                End Try

            End If
            If IO.File.Exists(PFFP) Then
                Proxy = IO.File.ReadAllText(PFFP)
                If Not String.IsNullOrEmpty(Proxy) Then
                    If Not Proxy.ToLower.StartsWith("http") Then
                        Proxy = "http://" & Proxy
                    End If
                End If
            End If
            ' Loads the previous UI log before any sign-in step.
            LoadLastUILog()
            ' Sign-in choice: no domain, no token file or an empty token starts Logon, with True
            ' when jobs exist. A readable token with jobs marks the session usable. A token
            ' without jobs only shows the window with matching buttons.
            If Not String.IsNullOrEmpty(domain) Then
                ' djwtFFP is already a full path, and Path.Combine returns a rooted second
                ' argument unchanged, so this tests djwtFFP itself.
                If IO.File.Exists(IO.Path.Combine(ExeDir, djwtFFP)) Then
                    djwt = Login.GetUnprotected(djwtFFP)
                    If String.IsNullOrEmpty(djwt) Then
                        If AllJobs.Count > 0 Then
                            ' The returned task is not awaited, so the constructor finishes at
                            ' once, and an exception inside Logon does not reach this method's
                            ' Catch.
                            Logon(True).ConfigureAwait(True)
                        Else
                            Logon(False).ConfigureAwait(True)
                        End If
                    Else
                        If AllJobs.Count > 0 Then
                            AvailableLogon = True
                        Else
                            If String.IsNullOrEmpty(ujwt) Then
                                AbmeldenB.Visibility = Visibility.Collapsed
                                AnmeldenB.Visibility = Visibility.Visible
                                usernameL.Content = "nicht angemeldet"
                            Else
                                AbmeldenB.Visibility = Visibility.Visible
                                AnmeldenB.Visibility = Visibility.Collapsed
                                usernameL.Content = Username
                            End If
                            Me.WindowState = WindowState.Normal
                            Me.Show()
                        End If

                    End If
                Else
                    If AllJobs.Count > 0 Then
                        Logon(True).ConfigureAwait(True)
                    Else
                        Logon(False).ConfigureAwait(True)
                    End If
                End If
            Else
                If AllJobs.Count > 0 Then
                    Logon(True).ConfigureAwait(True)
                Else
                    Logon(False).ConfigureAwait(True)
                End If
            End If

            ' Background jobs start only on the path where a stored token was read and jobs were
            ' loaded. StartBGJobs is likewise not awaited.
            If AvailableLogon Then
                If AllJobs.Count > 0 Then
                    StartBGJobs.ConfigureAwait(True)
                Else
                    UpdUILog("keine Jobs vorhanden", UIInfoLevel.info)
                End If
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException Is Nothing, ex.InnerException.Message, ex.InnerException.InnerException.Message), GetCaller(".ctor")), True)
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller(".ctor")), True)
                End If
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Empties the editor fields and drops SelectedJob, so the next pick builds a new Job instead
    ''' of changing the job last taken from the grid. The pickers and the scroll checkbox are
    ''' re-enabled because a database job disables them.
    ''' </summary>
    Private Sub ClearDetails_Click(sender As Object, e As RoutedEventArgs) Handles ClearDetailsB.Click
        Try
            JobnameTB.Text = ""
            IntervallTB.Text = ""
            idL.Content = ""
            SelectedJob = Nothing
            FFTB.Text = ""
            SCB.IsChecked = False
            SCB.IsEnabled = True
            FilePickerB.IsEnabled = True
            FolderPickerB.IsEnabled = True
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{0}: Fehlermeldung: {1}, InnerException: {2}", GetCaller(NameOf(ClearDetails_Click)), ex.Message, If(ex.InnerException.InnerException Is Nothing, ex.InnerException.Message, ex.InnerException.InnerException.Message)), True)
                Else
                    WriteError(String.Format("{0}: Fehlermeldung: {1}", GetCaller(NameOf(ClearDetails_Click)), ex.Message), True)
                End If
            End If
        End Try
    End Sub

    Private Sub FilePickerB_Click(sender As Object, e As RoutedEventArgs) Handles FilePickerB.Click
        Try
            ' The database button starts disabled. It is enabled again only when a .csv or .json
            ' file is picked while a job name is entered.
            DBB.IsEnabled = False
            Dim dialog As New CommonOpenFileDialog("Bitte eine Datei auswählen...")
            dialog.IsFolderPicker = False
            dialog.Multiselect = True
            dialog.EnsurePathExists = True

            If Not String.IsNullOrEmpty(SelectedRootFolder) Then
                dialog.InitialDirectory = SelectedRootFolder
            End If
            If SelectedJob Is Nothing Then
                SelectedJob = New Job
            End If

            If dialog.ShowDialog() = CommonFileDialogResult.Ok Then
                ' Previous entries are discarded, so a pick always replaces the job's whole file
                ' list.
                SelectedJob.FFData.Clear()
                SelectedJob.isscrollable = SCB.IsChecked
                For Each fpath As String In dialog.FileNames
                    ' Duplicate paths in one selection are skipped.
                    If SelectedJob.FFData.Find(Function(x) x.path = fpath) Is Nothing Then
                        Dim ffd As New JobFFData With {.type = JobFFData.FFDataType.Datei, .path = fpath, .filename = IO.Path.GetFileName(fpath), .rootfolder = IO.Path.GetDirectoryName(fpath), .lastwrite = ""}
                        ' Type, start page, path and FFTB are overwritten for each file, so the
                        ' last file decides them. For example, picking a.html and then b.png
                        ' leaves startpage empty, because it is cleared again for b.png.
                        SelectedJob.type = GetFileType(fpath)
                        SelectedJob.startpage.Clear()
                        If IO.Path.GetExtension(fpath).ToLower = ".html" OrElse IO.Path.GetExtension(fpath).ToLower = ".htm" Then
                            SelectedJob.startpage.Add(IO.Path.GetFileName(fpath))
                        End If
                        SelectedRootFolder = ffd.rootfolder
                        SelectedJob.FFData.Add(ffd)
                        SelectedJob.path = ffd.path
                        FFTB.Text = ffd.path
                        If IO.Path.GetExtension(fpath).ToLower = ".csv" OrElse IO.Path.GetExtension(fpath).ToLower = ".json" Then
                            If Not String.IsNullOrEmpty(JobnameTB.Text) Then
                                DBB.IsEnabled = True
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{0}: Fehlermeldung: {1}, InnerException: {2}", GetCaller(NameOf(FilePickerB_Click)), ex.Message, If(ex.InnerException.InnerException Is Nothing, ex.InnerException.Message, ex.InnerException.InnerException.Message)), True)
                Else
                    WriteError(String.Format("{0}: Fehlermeldung: {1}", GetCaller(NameOf(FilePickerB_Click)), ex.Message), True)
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds a folder job: each .html/.htm file directly in the folder (not in subfolders) becomes
    ''' a start page, and the folder is stored as a single Ordner entry.
    ''' </summary>
    Private Sub FolderPickerB_Click(sender As Object, e As RoutedEventArgs) Handles FolderPickerB.Click
        Try
            DBB.IsEnabled = False
            Dim dialog As New CommonOpenFileDialog("Bitte einen Ordner auswählen...")
            dialog.IsFolderPicker = True
            dialog.Multiselect = False
            dialog.EnsurePathExists = True
            If Not String.IsNullOrEmpty(SelectedRootFolder) Then
                dialog.InitialDirectory = SelectedRootFolder
            End If
            If SelectedJob Is Nothing Then
                SelectedJob = New Job
            End If

            If dialog.ShowDialog() = CommonFileDialogResult.Ok Then
                ' Start pages and entries are cleared first so a re-pick does not mix in the old
                ' folder's files.
                SelectedJob.startpage.Clear()
                SelectedJob.FFData.Clear()
                SelectedJob.isscrollable = SCB.IsChecked

                Dim htmlexist As Boolean = False
                For Each fpaths As String In dialog.FileNames
                    Dim starfiles = IO.Directory.GetFiles(fpaths)
                    For Each s In starfiles
                        If IO.Path.GetExtension(s).ToLower = ".html" OrElse IO.Path.GetExtension(s).ToLower = ".htm" Then
                            SelectedJob.startpage.Add(IO.Path.GetFileName(s))
                            htmlexist = True
                        End If
                    Next
                    If SelectedJob.FFData.Find(Function(x) x.path = fpaths) Is Nothing Then
                        Dim ffd As New JobFFData With {.type = JobFFData.FFDataType.Ordner, .path = fpaths, .rootfolder = fpaths, .mediaversion = "", .pagecount = "", .lastwrite = ""}
                        SelectedJob.FFData.Add(ffd)
                        SelectedRootFolder = ffd.rootfolder
                        SelectedJob.path = ffd.path
                        FFTB.Text = ffd.path
                    End If
                Next
                'wenn eine html datei vorhanden ist, bedeutet webseite, 
                If SelectedJob.isscrollable Then
                    SelectedJob.type = "medias"
                ElseIf htmlexist Then
                    SelectedJob.type = "html"
                Else
                    SelectedJob.type = "smedias"
                End If
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{0}: Fehlermeldung: {1}, InnerException: {2}", GetCaller(NameOf(FolderPickerB_Click)), ex.Message, If(ex.InnerException.InnerException Is Nothing, ex.InnerException.Message, ex.InnerException.InnerException.Message)), True)
                Else
                    WriteError(String.Format("{0}: Fehlermeldung: {1}", GetCaller(NameOf(FolderPickerB_Click)), ex.Message), True)
                End If
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Loads the grid's selected job into the editor. SelectedJob then refers to the grid item
    ''' itself, so later picks change that job in place.
    ''' </summary>
    Private Sub DataGridCell_Selected(sender As Object, e As RoutedEventArgs)
        Try
            SelectedJob = JobsDG.SelectedItem
            JobnameTB.Text = SelectedJob.name
            IntervallTB.Text = SelectedJob.intervall.ToString
            idL.Content = SelectedJob.id
            ' Database jobs get no file or folder source and no scrolling, so those controls are
            ' locked.
            If SelectedJob.isDB Then
                SCB.IsEnabled = False
                SCB.IsChecked = False
                FilePickerB.IsEnabled = False
                FolderPickerB.IsEnabled = False
            Else
                SCB.IsEnabled = True
                SCB.IsChecked = SelectedJob.isscrollable
                FilePickerB.IsEnabled = True
                FolderPickerB.IsEnabled = True
            End If

            ' The id match ignores case. An empty FFData makes FirstOrDefault return Nothing; the
            ' access then throws into the Catch, and FFTB keeps its previous text.
            If AllJobs.Find(Function(x) x.id.ToLower = SelectedJob.id.ToLower) IsNot Nothing Then
                If SelectedJob.FFData.FirstOrDefault.type = JobFFData.FFDataType.Datei Then
                    FFTB.Text = SelectedJob.FFData.FirstOrDefault.path
                Else
                    ' A folder job shows its root folder and also makes it the next picker's
                    ' starting directory.
                    SelectedRootFolder = If(Not String.IsNullOrEmpty(SelectedJob.FFData?.FirstOrDefault?.rootfolder), SelectedJob.FFData?.FirstOrDefault?.rootfolder, "")
                    FFTB.Text = SelectedRootFolder
                End If
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{0}: Fehlermeldung: {1}, InnerException: {2}", GetCaller(NameOf(DataGridCell_Selected)), ex.Message, If(ex.InnerException.InnerException Is Nothing, ex.InnerException.Message, ex.InnerException.InnerException.Message)), True)
                Else
                    WriteError(String.Format("{0}: Fehlermeldung: {1}", GetCaller(NameOf(DataGridCell_Selected)), ex.Message), True)
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Shows the database dialog modally. The dialog's settings end up in SelectedJob, and the
    ''' controls are locked or unlocked to match isDB afterwards.
    ''' </summary>
    Private Sub DBB_Click(sender As Object, e As RoutedEventArgs) Handles DBB.Click
        Try
            Try
                Dim db As New DB
                db.ShowDialog()
                ' After a modal close, DialogResult holds True or False, so this refresh runs
                ' whether the dialog was accepted or cancelled.
                If db.DialogResult.HasValue Then
                    ' die dbinfos sind in der selectedjobb
                    If SelectedJob.isDB Then
                        SCB.IsEnabled = False
                        SCB.IsChecked = False
                        FilePickerB.IsEnabled = False
                        FolderPickerB.IsEnabled = False
                    Else
                        SCB.IsEnabled = True
                        FilePickerB.IsEnabled = True
                        FolderPickerB.IsEnabled = True
                    End If
                End If
            Catch ex As Exception
                ' The inner Catch logs failures from the dialog or a missing SelectedJob, so the
                ' outer handler only sees errors thrown while logging.
                If Not String.IsNullOrEmpty(ex.Message) Then
                    If ex.InnerException IsNot Nothing Then
                        WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException Is Nothing, ex.InnerException.Message, ex.InnerException.InnerException.Message), GetCaller(NameOf(DBB_Click))), True)
                    Else
                        WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller(NameOf(DBB_Click))), True)
                    End If
                End If
            End Try
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException IsNot Nothing Then
                    WriteError(String.Format("{0}: Fehlermeldung: {1}, InnerException: {2}", GetCaller(NameOf(DBB_Click)), ex.Message, If(ex.InnerException.InnerException Is Nothing, ex.InnerException.Message, ex.InnerException.InnerException.Message)), True)
                Else
                    WriteError(String.Format("{0}: Fehlermeldung: {1}", GetCaller(NameOf(DBB_Click)), ex.Message), True)
                End If
            End If
        End Try
    End Sub

End Class
