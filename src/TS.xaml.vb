' Loads a JSON list of costs entries from the path held by the main window, shows it in a grid,
' and lets the user create, edit or delete entries whose day, time, date and job rules are chosen
' through tagged combo boxes. Selecting a grid row copies an entry into the form. Saving copies
' the form back, links the entry's id into the ts list of each affected Job, and rewrites the
' costs file after MakeBackup moves the old one aside. The jobs file is rewritten only when a
' job's links changed. JobTS and AllJobs live on MainWindow.Current rather than on this window,
' and after each save or delete the form is reset through NewTSJobB_Click.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Newtonsoft.Json

Public Class TS
  ''' <summary>
  ''' Shared initializer, so MainWindow.Current is read once, when TS is first used, and must
  ''' already be set by then. Otherwise every handler fails on a Nothing reference, and the failure
  ''' is only logged by its catch block.
  ''' </summary>
  Private Shared MyMainPage As MainWindow = MainWindow.Current
  ''' <summary>
  ''' Reads the file only if it exists; if not, the grid shows whatever JobTS already holds. The
  ''' converter reads dates written as day.month.four-digit-year.
  ''' </summary>
  Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
    Try
      If File.Exists(MyMainPage.JobTSFFP) Then
        Try
          Dim json As String = File.ReadAllText(MyMainPage.JobTSFFP)
          ' A file holding only null, or an empty file, deserializes to Nothing, which the next
          ' check turns into an empty list.
          MyMainPage.JobTS = JsonConvert.DeserializeObject(Of List(Of costs))(json, New JsonConverter() {New Newtonsoft.Json.Converters.IsoDateTimeConverter With {.DateTimeFormat = "dd.MM.yyyy"}})
          If MyMainPage.JobTS Is Nothing Then
            MyMainPage.JobTS = New List(Of costs)
          End If
          'costs
          MyMainPage.JobTS = MyMainPage.JobTS.OrderBy(Function(x) x.name).ToList
        Catch ex As Exception
          ' The list stays as it was loaded; a save keeps a backup of the file (MakeBackup).
          MainWindow.WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, System.Reflection.MethodBase.GetCurrentMethod.Name), True)
        End Try
      End If
      ' ItemsSource is cleared before being set again because List(Of T) raises no change
      ' notifications. Rebinding is the only way the grid shows a replaced or changed list.
      JobsTSDG.ItemsSource = Nothing
      JobsTSDG.ItemsSource = MyMainPage.JobTS

    Catch ex As Exception
      If Not String.IsNullOrEmpty(ex.Message) Then
        If ex.InnerException IsNot Nothing Then
          ' Logs the outer message plus the second-level inner message if there is one, else the
          ' first-level one; deeper inner exceptions are not reported.
          MainWindow.WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException Is Nothing, ex.InnerException.Message, ex.InnerException.InnerException.Message), System.Reflection.MethodBase.GetCurrentMethod.Name), True)
        Else
          MainWindow.WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, System.Reflection.MethodBase.GetCurrentMethod.Name), True)
        End If
      End If
    End Try
  End Sub
  ''' <summary>
  ''' Puts every control back to the defaults for a new entry, also called with Nothing arguments
  ''' after a save or delete. Clearing the grid selection matters because SaveTSJobB_Click treats
  ''' "no row selected" as "create a new entry".
  ''' </summary>
  Private Sub NewTSJobB_Click(sender As Object, e As RoutedEventArgs) Handles NewTSJobB.Click
    Try
      ' UnselectAll raises JobsTSDG_SelectionChanged with no selected item, which leaves the form
      ' alone, so each control is cleared explicitly below.
      JobsTSDG.UnselectAll()
      JobNameTSTB.Text = ""
      JobDescrTSTB.Text = ""
      ' The loop variable's type casts every DayCB item to ComboBoxItem; any other item type
      ' throws, and the rest of the reset is skipped.
      For Each Cat As ComboBoxItem In DayCB.Items
        Cat.IsSelected = False
      Next
      ' Selecting the item tagged everyday raises DayCB_SelectionChanged, which collapses both the
      ' weekday panel and the special-day panel.
      Dim cbil As IEnumerable(Of ComboBoxItem) = DayCB.Items.Cast(Of Object)().Select(Function(i) DirectCast(i, ComboBoxItem)).Where(Function(i) i.Tag = "everyday")
      If cbil IsNot Nothing Then
        If cbil.Count > 0 Then
          cbil.FirstOrDefault().IsSelected = True
        End If
      End If
      SpDTB.Text = ""
      ' WDLB's first item must be a StackPanel whose children are all CheckBoxes, one per weekday.
      ' SaveTSJobB_Click and JobsTSDG_SelectionChanged read the same layout.
      Dim WDList As StackPanel = WDLB.Items(0)
      For Each Day As CheckBox In WDList.Children
        Day.IsChecked = False
      Next
      For Each Cat As ComboBoxItem In DateCB.Items
        Cat.IsSelected = False
      Next
      ' Selecting everydate collapses both date panels through DateCB_SelectionChanged.
      Dim datecbil As IEnumerable(Of ComboBoxItem) = DateCB.Items.Cast(Of Object)().Select(Function(i) DirectCast(i, ComboBoxItem)).Where(Function(i) i.Tag = "everydate")
      If datecbil IsNot Nothing Then
        If datecbil.Count > 0 Then
          datecbil.FirstOrDefault().IsSelected = True
        End If
      End If
      SDDP.SelectedDate = Nothing
      EDDP.SelectedDate = Nothing

      For Each Cat As ComboBoxItem In TimeCB.Items
        Cat.IsSelected = False
      Next
      ' Selecting everytime collapses both time panels through TimeCB_SelectionChanged.
      Dim timecbil As IEnumerable(Of ComboBoxItem) = TimeCB.Items.Cast(Of Object)().Select(Function(i) DirectCast(i, ComboBoxItem)).Where(Function(i) i.Tag = "everytime")
      If timecbil IsNot Nothing Then
        If timecbil.Count > 0 Then
          timecbil.FirstOrDefault().IsSelected = True
        End If
      End If

      STTB.Text = ""

      ETTB.Text = ""

      For Each Cat As ComboBoxItem In JobsCB.Items
        Cat.IsSelected = False
      Next
      ' Selecting alljobs collapses the JobsDG panel (JDP) through JobsCB_SelectionChanged.
      Dim jobcbil As IEnumerable(Of ComboBoxItem) = JobsCB.Items.Cast(Of Object)().Select(Function(i) DirectCast(i, ComboBoxItem)).Where(Function(i) i.Tag = "alljobs")
      If jobcbil IsNot Nothing Then
        If jobcbil.Count > 0 Then
          jobcbil.FirstOrDefault().IsSelected = True
        End If
      End If
      JobsDG.UnselectAll()
    Catch ex As Exception
      If Not String.IsNullOrEmpty(ex.Message) Then
        If ex.InnerException IsNot Nothing Then
          MainWindow.WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException Is Nothing, ex.InnerException.Message, ex.InnerException.InnerException.Message), System.Reflection.MethodBase.GetCurrentMethod.Name), True)
        Else
          MainWindow.WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, System.Reflection.MethodBase.GetCurrentMethod.Name), True)
        End If
      End If
    End Try
  End Sub
  ''' <summary>
  ''' Unlinks the selected entry from every job, removes it from JobTS, then writes the costs file
  ''' and, only if some link was removed, the jobs file.
  ''' </summary>
  Private Sub DelTSJobB_Click(sender As Object, e As RoutedEventArgs) Handles DelTSJobB.Click
    'kopiert aus jobs.xaml.vb kein unterscheidung nach kostenstelle und jobs
    Try
      ' With no row selected this is Nothing and only a red message is shown.
      Dim costs As costs = JobsTSDG.SelectedItem
      If costs IsNot Nothing Then
        Dim jobchanged As Boolean = False
        For Each job As Job In MyMainPage.AllJobs
          ' Schedule ids are compared case-insensitively. Find and Remove each act on the first
          ' match only, so a duplicate id in ts would survive.
          Dim id As String = job.ts.Find(Function(x) x.ToLower = costs.id.ToLower)
          If id IsNot Nothing Then
            job.ts.Remove(id)
            jobchanged = True
          End If
        Next
        ' The name is read before removal so the message can still show it.
        Dim jobName As String = costs.name
        MyMainPage.JobTS.Remove(costs)
        ' Properties that are Nothing are left out of the written JSON. The indented output is the
        ' same form SaveTSJobB_Click writes.
        Dim settings As New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore, .Formatting = Formatting.Indented}
        Dim jsonString As String = JsonConvert.SerializeObject(MyMainPage.JobTS, settings)
        ' The current file is moved to a timestamped backup first, so WriteAllText creates a fresh
        ' file. If the move fails, WriteAllText simply overwrites the old file.
        MakeBackup(MyMainPage.JobTSFFP, 10)
        File.WriteAllText(MyMainPage.JobTSFFP, jsonString)
        If jobchanged Then
          Dim jsonstring2 As String = JsonConvert.SerializeObject(MyMainPage.AllJobs, settings)
          ' The jobs file is overwritten without a backup.
          File.WriteAllText(MyMainPage.jobsjsonFFP, jsonstring2)
        End If
        JobsTSDG.ItemsSource = Nothing
        JobsTSDG.ItemsSource = MyMainPage.JobTS
        DisplayMSG(String.Format("Der Job {0} wurde erfolgreich gelöscht.", jobName))
      Else
        DisplayMSG("Bitte wählen sie den zu löschenden Job aus.", True)
      End If
      ' Runs on both branches, so the form and grid selection are cleared even after the "select a
      ' job" message; that message stays visible because the reset does not touch MSGTB.
      NewTSJobB_Click(Nothing, Nothing)
    Catch ex As Exception
      If Not String.IsNullOrEmpty(ex.Message) Then
        If ex.InnerException IsNot Nothing Then
          MainWindow.WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException Is Nothing, ex.InnerException.Message, ex.InnerException.InnerException.Message), System.Reflection.MethodBase.GetCurrentMethod.Name), True)
        Else
          MainWindow.WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, System.Reflection.MethodBase.GetCurrentMethod.Name), True)
        End If
      End If
    End Try
  End Sub
  ''' <summary>
  ''' Creates an entry when no row is selected, otherwise edits the selected one in place. Each rule
  ''' block below changes its fields only when its combo box has an item with a non-empty tag;
  ''' otherwise the entry keeps its earlier values.
  ''' </summary>
  Private Sub SaveTSJobB_Click(sender As Object, e As RoutedEventArgs) Handles SaveTSJobB.Click
    Try
      Dim costs As costs = JobsTSDG.SelectedItem 'Namen checken gibt es ihn schon? oder in der liste ersetzen
      Dim isnew As Boolean = False
      If costs Is Nothing Then
        isnew = True
        costs = New costs
        ' The GUID string is the key that Job.ts lists refer to; it is never changed for an
        ' existing entry.
        costs.id = Guid.NewGuid.ToString()
      End If
      With costs
        ' For an existing entry these assignments change the very object in JobTS. If a later step
        ' throws, the list in memory differs from the file until the next successful save.
        .name = JobNameTSTB.Text
        .description = JobDescrTSTB.Text
        'Daytype
        Dim DayTypeCBI As ComboBoxItem = DayCB.SelectedItem
        If DayTypeCBI IsNot Nothing Then
          Dim daytype As String = DayTypeCBI.Tag
          If Not String.IsNullOrEmpty(daytype) Then

            ' The tag is stored with its original casing. JobsTSDG_SelectionChanged later finds
            ' the combo item by exact tag equality, while the Select Case below lowercases only
            ' for matching.
            costs.daytype = daytype
            Select Case daytype.ToLower
              Case "everyday"
                ' Relies on weekdays being a non-Nothing list on every costs object, including one
                ' just created with New.
                costs.weekdays.Clear()
                costs.specialday = ""
              Case "weekday"
                costs.specialday = ""
                costs.weekdays.Clear()
                Dim WDList As StackPanel = WDLB.Items(0)
                For Each Day As CheckBox In WDList.Children
                  If Day.IsChecked Then
                    ' Stores the checkbox Content. JobsTSDG_SelectionChanged re-checks boxes by
                    ' comparing Content.ToString with these values, so the stored text must equal
                    ' the caption.
                    costs.weekdays.Add(Day.Content)
                  End If
                Next
              Case "firstday", "lastday", "midday"
                costs.weekdays.Clear()
                costs.specialday = ""
              Case "specialday"
                costs.weekdays.Clear()
                ' The special-day text is stored as typed, with no format check.
                costs.specialday = SpDTB.Text
            End Select
          End If
        End If
        'timetype
        Dim TimeTypeCBI As ComboBoxItem = TimeCB.SelectedItem
        If TimeTypeCBI IsNot Nothing Then
          Dim timetype As String = TimeTypeCBI.Tag
          If Not String.IsNullOrEmpty(timetype) Then
            costs.timetype = timetype
            Select Case timetype.ToLower
              Case "everytime"
                ' "everytime" is stored as the whole day, 00:00:00 through 23:59:59.
                costs.starttime = New TimeSpan(0, 0, 0)
                costs.endtime = New TimeSpan(23, 59, 59)
              Case "end"
                costs.starttime = New TimeSpan(0, 0, 0)
                Dim _time As TimeSpan
                ' If parsing fails the old endtime is kept. "17:30" parses to 17 h 30 min, but a
                ' bare "8" parses as 8 days, not 8 hours.
                If TimeSpan.TryParse(ETTB.Text, _time) Then
                  costs.endtime = _time
                End If
              Case "start"
                costs.endtime = New TimeSpan(23, 59, 59)
                Dim _time As TimeSpan
                If TimeSpan.TryParse(STTB.Text, _time) Then
                  costs.starttime = _time
                End If
              ' Start and end are parsed independently and not compared, so a start of 22:00 with
              ' an end of 06:00 is stored as entered.
              Case "startend"
                Dim _time As TimeSpan
                If TimeSpan.TryParse(STTB.Text, _time) Then
                  costs.starttime = _time
                End If
                If TimeSpan.TryParse(ETTB.Text, _time) Then
                  costs.endtime = _time
                End If
            End Select
          End If
        End If
        'DateType
        Dim DateTypeCBI As ComboBoxItem = DateCB.SelectedItem
        If DateTypeCBI IsNot Nothing Then
          Dim dateType As String = DateTypeCBI.Tag
          If Not String.IsNullOrEmpty(dateType) Then
            costs.datetype = dateType
            Select Case dateType.ToLower
              Case "everydate"
                costs.startdate = Nothing
                costs.enddate = Nothing
              Case "end"
                costs.startdate = Nothing
                ' SelectedDate is nullable, so an empty picker stores Nothing here even for the
                ' "end" type.
                costs.enddate = EDDP.SelectedDate
              Case "start"
                costs.startdate = SDDP.SelectedDate
                costs.enddate = Nothing
              Case "startend"
                costs.startdate = SDDP.SelectedDate
                costs.enddate = EDDP.SelectedDate
            End Select
          End If
        End If
        Dim serializesettings As New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore, .Formatting = Formatting.Indented}
        Dim jobcostschanged As Boolean = False
        ' For both job types, jobcostschanged records whether any Job.ts list changed, which
        ' decides whether the jobs file is rewritten.
        Dim JobTypeCBI As ComboBoxItem = JobsCB.SelectedItem
        If JobTypeCBI IsNot Nothing Then
          Dim jobslist As String = JobTypeCBI.Tag
          If Not String.IsNullOrEmpty(jobslist) Then
            costs.jobtype = jobslist
            Select Case jobslist.ToLower
              Case "alljobs"
                ' For alljobs the stored job list is emptied and the entry is linked into every
                ' job in AllJobs that lacks it; the JobsDG selection is ignored.
                costs.jobids.Clear()
                'alle hinzufügen
                For Each _job In MyMainPage.AllJobs
                  ' The case-insensitive lookup keeps an already linked job from getting the id
                  ' twice.
                  If _job.ts.Find(Function(x) x.ToLower = costs.id.ToLower) Is Nothing Then
                    _job.ts.Add(costs.id)
                    jobcostschanged = True
                  End If
                Next
              Case "selection"
                'get selection from jobdg
                Dim selectedjobs As New List(Of String)
                Dim mySelectedItems As IList = JobsDG.SelectedItems
                ' Each selected row must be a Job; JobsCB_SelectionChanged binds JobsDG to AllJobs
                ' when "selection" is chosen.
                For Each myItem As Job In mySelectedItems
                  selectedjobs.Add(myItem.id)
                Next
                ' jobids is replaced by a new list instead of being modified in place.
                costs.jobids = selectedjobs
                'alle andern entfernen
                For Each _job In MyMainPage.AllJobs
                  ' Links are first removed from every job and then re-added for the selection, so
                  ' the jobs file is rewritten whenever any link existed. Example: linked to A and
                  ' B, selection A and C gives unlink A and B, link A and C, so A is unchanged, B
                  ' is dropped and C is added.
                  Dim id As String = _job.ts.Find(Function(x) x.ToLower = costs.id.ToLower)
                  If id IsNot Nothing Then
                    _job.ts.Remove(id)
                    jobcostschanged = True
                  End If
                Next
                'und die selection hinzufügen
                For Each _jobid As String In selectedjobs
                  ' Ids are matched case-insensitively against AllJobs; an id with no matching job
                  ' gets no link but still stays in jobids.
                  Dim selectedjob As Job = MyMainPage.AllJobs.Find(Function(x) x.id.ToLower = _jobid.ToLower)
                  If selectedjob IsNot Nothing Then
                    If selectedjob.ts.Find(Function(x) x.ToLower = costs.id.ToLower) Is Nothing Then
                      selectedjob.ts.Add(costs.id)
                      jobcostschanged = True
                    End If
                  End If
                Next
            End Select
          End If
        End If
        If isnew Then
          MyMainPage.JobTS.Add(costs)
          ' Only new entries cause a re-sort. An existing entry whose name was edited keeps its
          ' place until the next Window_Loaded sorts the list. Reassigning JobTS here also makes
          ' it a new list object, hence the rebind below.
          MyMainPage.JobTS = MyMainPage.JobTS.OrderBy(Function(x) x.name).ToList
        End If
        Dim jobName As String = costs.name
        Dim jsonString As String = JsonConvert.SerializeObject(MyMainPage.JobTS, serializesettings)
        ' Backup and write follow the same order as in DelTSJobB_Click.
        MakeBackup(MyMainPage.JobTSFFP, 10)
        File.WriteAllText(MyMainPage.JobTSFFP, jsonString)
        If jobcostschanged = True Then
          Dim jobsstring As String = JsonConvert.SerializeObject(MyMainPage.AllJobs, serializesettings)
          File.WriteAllText(MyMainPage.jobsjsonFFP, jobsstring)
        End If

        JobsTSDG.ItemsSource = Nothing
        JobsTSDG.ItemsSource = MyMainPage.JobTS
        If isnew Then
          DisplayMSG(String.Format("Der Job {0} wurde erfolgreich hinzugefügt.", jobName))
        Else
          DisplayMSG(String.Format("Der Job {0} wurde erfolgreich geändert.", jobName))
        End If

      End With
      ' Clearing the selection here means the next Save creates a new entry unless a row is picked
      ' again.
      NewTSJobB_Click(Nothing, Nothing)
    Catch ex As Exception
      If Not String.IsNullOrEmpty(ex.Message) Then
        If ex.InnerException IsNot Nothing Then
          MainWindow.WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException Is Nothing, ex.InnerException.Message, ex.InnerException.InnerException.Message), System.Reflection.MethodBase.GetCurrentMethod.Name), True)
        Else
          MainWindow.WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, System.Reflection.MethodBase.GetCurrentMethod.Name), True)
        End If
      End If
    End Try
  End Sub
  Private Sub CloseTSJobB_Click(sender As Object, e As RoutedEventArgs) Handles CloseTSJobB.Click
    Try
      ' Setting DialogResult closes a window opened with ShowDialog. If the window was opened with
      ' Show, WPF throws InvalidOperationException, which the catch block logs.
      DialogResult = False
    Catch ex As Exception
      If Not String.IsNullOrEmpty(ex.Message) Then
        If ex.InnerException IsNot Nothing Then
          MainWindow.WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException Is Nothing, ex.InnerException.Message, ex.InnerException.InnerException.Message), System.Reflection.MethodBase.GetCurrentMethod.Name), True)
        Else
          MainWindow.WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, System.Reflection.MethodBase.GetCurrentMethod.Name), True)
        End If
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Copies the selected entry into the form. When the selection becomes Nothing, as after
  ''' UnselectAll or a rebind, nothing changes. Selecting the combo items here raises their
  ''' SelectionChanged handlers, which show the panels that match the stored types.
  ''' </summary>
  Private Sub JobsTSDG_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles JobsTSDG.SelectionChanged
    'costs
    Try
      Dim costs As costs = JobsTSDG.SelectedItem
      If costs IsNot Nothing Then
        'get job data
        JobNameTSTB.Text = costs.name
        JobDescrTSTB.Text = costs.description

        'get everything else
        For Each Cat As ComboBoxItem In DayCB.Items
          Cat.IsSelected = False
        Next
        ' Matching is by exact equality with the stored tag. If no item matches, the combo is left
        ' with nothing selected and the panels keep their previous visibility.
        Dim cbil As IEnumerable(Of ComboBoxItem) = DayCB.Items.Cast(Of Object)().Select(Function(i) DirectCast(i, ComboBoxItem)).Where(Function(i) i.Tag = costs.daytype)
        If cbil IsNot Nothing Then
          If cbil.Count > 0 Then
            cbil.FirstOrDefault().IsSelected = True
          End If
        End If

        SpDTB.Text = If(String.IsNullOrEmpty(costs.specialday), "", costs.specialday)

        Dim WDList As StackPanel = WDLB.Items(0)
        ' Both branches start from all boxes unchecked; only the first branch then checks the
        ' stored days.
        If costs.weekdays.Count > 0 Then
          For Each Day As CheckBox In WDList.Children
            Day.IsChecked = False
          Next
          For Each _day In costs.weekdays
            For Each Day As CheckBox In WDList.Children
              ' Exit For stops at the first box whose caption matches; a day listed twice only
              ' checks the same box again.
              If Day.Content.ToString = _day Then
                Day.IsChecked = True
                Exit For
              End If
            Next
          Next
        Else
          For Each Day As CheckBox In WDList.Children
            Day.IsChecked = False
          Next
        End If

        For Each Cat As ComboBoxItem In DateCB.Items
          Cat.IsSelected = False
        Next
        Dim datecbil As IEnumerable(Of ComboBoxItem) = DateCB.Items.Cast(Of Object)().Select(Function(i) DirectCast(i, ComboBoxItem)).Where(Function(i) i.Tag = costs.datetype)
        If datecbil IsNot Nothing Then
          If datecbil.Count > 0 Then
            datecbil.FirstOrDefault().IsSelected = True
          End If
        End If

        ' Dates are copied even when the date type hides their pickers; SaveTSJobB_Click reads
        ' each picker only for the types that use it.
        SDDP.SelectedDate = costs.startdate

        EDDP.SelectedDate = costs.enddate

        For Each Cat As ComboBoxItem In TimeCB.Items
          Cat.IsSelected = False
        Next
        Dim timecbil As IEnumerable(Of ComboBoxItem) = TimeCB.Items.Cast(Of Object)().Select(Function(i) DirectCast(i, ComboBoxItem)).Where(Function(i) i.Tag = costs.timetype)
        If timecbil IsNot Nothing Then
          If timecbil.Count > 0 Then
            timecbil.FirstOrDefault().IsSelected = True
          End If
        End If

        ' TimeSpan.ToString writes the form 17:30:00, which TimeSpan.TryParse in SaveTSJobB_Click
        ' reads back unchanged.
        STTB.Text = costs.starttime.ToString

        ETTB.Text = costs.endtime.ToString

        For Each Cat As ComboBoxItem In JobsCB.Items
          Cat.IsSelected = False
        Next
        ' Deselecting and then selecting the item raises JobsCB_SelectionChanged. For "selection",
        ' that rebinds JobsDG to AllJobs before the rows below are selected, and the rebind clears
        ' JobsDG's previous selection.
        Dim jobcbil As IEnumerable(Of ComboBoxItem) = JobsCB.Items.Cast(Of Object)().Select(Function(i) DirectCast(i, ComboBoxItem)).Where(Function(i) i.Tag = costs.jobtype)
        If jobcbil IsNot Nothing Then
          If jobcbil.Count > 0 Then
            jobcbil.FirstOrDefault().IsSelected = True
          End If
        End If
        'depends on type
        JobsDG.UnselectAll()
        ' This comparison is exact, unlike the lowercased Select Case in SaveTSJobB_Click; any
        ' other casing of jobtype takes the Else branch.
        If costs.jobtype = "alljobs" Then
          JobsDG.SelectAll()
        Else
          For Each jobid As String In costs.jobids
            ' Every stored id is checked against every row, case-insensitively. ScrollIntoView
            ' runs for each match, so the last matched row is the one left in view.
            For Each Job As Job In JobsDG.Items
              If Job.id.ToLower = jobid.ToLower Then
                JobsDG.SelectedItems.Add(Job)
                JobsDG.ScrollIntoView(Job)
              End If
            Next
          Next
        End If
      End If
    Catch ex As Exception
      If Not String.IsNullOrEmpty(ex.Message) Then
        If ex.InnerException IsNot Nothing Then
          MainWindow.WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException Is Nothing, ex.InnerException.Message, ex.InnerException.InnerException.Message), System.Reflection.MethodBase.GetCurrentMethod.Name), True)
        Else
          MainWindow.WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, System.Reflection.MethodBase.GetCurrentMethod.Name), True)
        End If
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Shows the weekday panel only for "weekday" and the special-day text panel only for
  ''' "specialday". The Nothing checks let the handler run while the window is still being built,
  ''' because a selection set in XAML can raise this event before the later panels exist. A Nothing
  ''' Tag throws on ToString and is only logged.
  ''' </summary>
  Private Sub DayCB_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles DayCB.SelectionChanged
    'in xaml selection wird je nach tag eingestellt
    Try
      Dim DayTypeCBI As ComboBoxItem = DayCB.SelectedItem
      If DayTypeCBI IsNot Nothing Then
        Select Case DayTypeCBI.Tag.ToString.ToLower
          Case "weekday"
            If SpDSP IsNot Nothing Then
              SpDSP.Visibility = Visibility.Collapsed
            End If
            If WDSP IsNot Nothing Then
              WDSP.Visibility = Visibility.Visible
            End If
          Case "firstday", "lastday", "midday", "everyday"
            If SpDSP IsNot Nothing Then
              SpDSP.Visibility = Visibility.Collapsed
            End If
            If WDSP IsNot Nothing Then
              WDSP.Visibility = Visibility.Collapsed
            End If
          Case "specialday"
            If SpDSP IsNot Nothing Then
              SpDSP.Visibility = Visibility.Visible
            End If
            If WDSP IsNot Nothing Then
              WDSP.Visibility = Visibility.Collapsed
            End If
        End Select
      End If
    Catch ex As Exception
      If Not String.IsNullOrEmpty(ex.Message) Then
        If ex.InnerException IsNot Nothing Then
          MainWindow.WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException Is Nothing, ex.InnerException.Message, ex.InnerException.InnerException.Message), System.Reflection.MethodBase.GetCurrentMethod.Name), True)
        Else
          MainWindow.WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, System.Reflection.MethodBase.GetCurrentMethod.Name), True)
        End If
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Same pattern for the date panels: "start" shows the start picker, "end" shows the end picker,
  ''' "startend" shows both, and "everydate" hides both.
  ''' </summary>
  Private Sub DateCB_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles DateCB.SelectionChanged
    Try
      Dim DateTypeCBI As ComboBoxItem = DateCB.SelectedItem
      If DateTypeCBI IsNot Nothing Then
        Select Case DateTypeCBI.Tag.ToString.ToLower
          Case "end"
            If SDSP IsNot Nothing Then
              SDSP.Visibility = Visibility.Collapsed
            End If
            If EDSP IsNot Nothing Then
              EDSP.Visibility = Visibility.Visible
            End If
          Case "start"
            If SDSP IsNot Nothing Then
              SDSP.Visibility = Visibility.Visible
            End If
            If EDSP IsNot Nothing Then
              EDSP.Visibility = Visibility.Collapsed
            End If
          Case "startend"
            If SDSP IsNot Nothing Then
              SDSP.Visibility = Visibility.Visible
            End If
            If EDSP IsNot Nothing Then
              EDSP.Visibility = Visibility.Visible
            End If
          Case "everydate"
            If SDSP IsNot Nothing Then
              SDSP.Visibility = Visibility.Collapsed
            End If
            If EDSP IsNot Nothing Then
              EDSP.Visibility = Visibility.Collapsed
            End If
        End Select
      End If
    Catch ex As Exception
      If Not String.IsNullOrEmpty(ex.Message) Then
        If ex.InnerException IsNot Nothing Then
          MainWindow.WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException Is Nothing, ex.InnerException.Message, ex.InnerException.InnerException.Message), System.Reflection.MethodBase.GetCurrentMethod.Name), True)
        Else
          MainWindow.WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, System.Reflection.MethodBase.GetCurrentMethod.Name), True)
        End If
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Same pattern for the time text boxes, with the tags everytime, start, end and startend.
  ''' </summary>
  Private Sub TimeCB_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles TimeCB.SelectionChanged
    Try
      Dim TimeTypeCBI As ComboBoxItem = TimeCB.SelectedItem
      If TimeTypeCBI IsNot Nothing Then
        Select Case TimeTypeCBI.Tag.ToString.ToLower
          Case "end"
            If STSP IsNot Nothing Then
              STSP.Visibility = Visibility.Collapsed
            End If
            If ETSP IsNot Nothing Then
              ETSP.Visibility = Visibility.Visible
            End If
          Case "start"
            If STSP IsNot Nothing Then
              STSP.Visibility = Visibility.Visible
            End If
            If ETSP IsNot Nothing Then
              ETSP.Visibility = Visibility.Collapsed
            End If
          Case "startend"
            If STSP IsNot Nothing Then
              STSP.Visibility = Visibility.Visible
            End If
            If ETSP IsNot Nothing Then
              ETSP.Visibility = Visibility.Visible
            End If
          Case "everytime"
            If STSP IsNot Nothing Then
              STSP.Visibility = Visibility.Collapsed
            End If
            If ETSP IsNot Nothing Then
              ETSP.Visibility = Visibility.Collapsed
            End If
        End Select
      End If
    Catch ex As Exception
      If Not String.IsNullOrEmpty(ex.Message) Then
        If ex.InnerException IsNot Nothing Then
          MainWindow.WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException Is Nothing, ex.InnerException.Message, ex.InnerException.InnerException.Message), System.Reflection.MethodBase.GetCurrentMethod.Name), True)
        Else
          MainWindow.WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, System.Reflection.MethodBase.GetCurrentMethod.Name), True)
        End If
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Only "selection" binds JobsDG, and rebinding resets its selection; "alljobs" merely hides the
  ''' panel and leaves the grid as it was.
  ''' </summary>
  Private Sub JobsCB_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles JobsCB.SelectionChanged
    Try
      Dim JobTypeCBI As ComboBoxItem = JobsCB.SelectedItem
      If JobTypeCBI IsNot Nothing Then
        Select Case JobTypeCBI.Tag.ToString.ToLower
          Case "alljobs"
            If JDP IsNot Nothing Then
              JDP.Visibility = Visibility.Collapsed
            End If
          Case "selection"
            JobsDG.ItemsSource = Nothing
            JobsDG.ItemsSource = MyMainPage.AllJobs
            If JDP IsNot Nothing Then
              JDP.Visibility = Visibility.Visible
            End If
        End Select
      End If
    Catch ex As Exception
      If Not String.IsNullOrEmpty(ex.Message) Then
        If ex.InnerException IsNot Nothing Then
          MainWindow.WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException Is Nothing, ex.InnerException.Message, ex.InnerException.InnerException.Message), System.Reflection.MethodBase.GetCurrentMethod.Name), True)
        Else
          MainWindow.WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, System.Reflection.MethodBase.GetCurrentMethod.Name), True)
        End If
      End If
    End Try
  End Sub

  ''' <summary>
  ''' Red text for errors, black otherwise; the message stays until the next call.
  ''' </summary>
  Private Sub DisplayMSG(msg As String, Optional isError As Boolean = False)
    Try
      If isError = True Then
        MSGTB.Foreground = New Media.SolidColorBrush(Media.Colors.Red)
      Else
        MSGTB.Foreground = New Media.SolidColorBrush(Media.Colors.Black)
      End If
      MSGTB.Text = msg
    Catch ex As Exception
      If Not String.IsNullOrEmpty(ex.Message) Then
        If ex.InnerException IsNot Nothing Then
          MainWindow.WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException Is Nothing, ex.InnerException.Message, ex.InnerException.InnerException.Message), System.Reflection.MethodBase.GetCurrentMethod.Name), True)
        Else
          MainWindow.WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, System.Reflection.MethodBase.GetCurrentMethod.Name), True)
        End If
      End If
    End Try
  End Sub
  ''' <summary>
  ''' Renames FFP to FFP_timestamp, first deleting the oldest backups so that at most maxbackup
  ''' exist afterwards. Example: with maxbackup 10 and 12 backups, todelete = 12 - 10 + 1 = 3,
  ''' leaving 9 plus the new one. With 9 backups nothing is deleted and the move makes 10.
  ''' </summary>
  Private Sub MakeBackup(FFP As String, Optional maxbackup As Integer = 10)
    Try
      ' Fixed-width, zero-padded fields make alphabetical order equal time order, and the
      ' milliseconds keep two saves within one second apart.
      Dim timestr As String = Date.Now.ToString("yyyy_MM_dd_HH_mm_ss_fff")
      Dim newFFP As String = String.Format("{0}_{1}", FFP, timestr)
      If IO.File.Exists(FFP) Then
        Dim filename As String = Path.GetFileName(FFP)
        Dim finfo = New FileInfo(FFP)

        ' The _2 prefix matches only names whose timestamp year starts with 2, so other files
        ' named filename_something stay out of the rotation.
        Dim files As String() = IO.Directory.GetFiles(finfo.Directory.FullName, String.Format("{0}_2*", filename))
        ' Ascending order puts the oldest backups first, and those are the ones the loop deletes.
        Dim filterdFiles As String() = files.OrderBy(Function(x) x).ToArray
        If filterdFiles.Length >= maxbackup Then
          Dim todelete As Integer = filterdFiles.Count - maxbackup + 1
          Dim x As Integer = 1
          For Each myFile As String In filterdFiles
            If x > todelete Then
              Exit For
            End If
            Try
              ' A failed delete is ignored, so the backup count can then exceed maxbackup.
              IO.File.Delete(myFile)
            Catch ex As Exception

            End Try
            x += 1
          Next
        End If

        Try
          ' A failed move is ignored; the caller's WriteAllText then overwrites FFP, and no backup
          ' is made for that save.
          IO.File.Move(FFP, newFFP)
        Catch ex As Exception

        End Try

      End If
    Catch ex As Exception
      If Not String.IsNullOrEmpty(ex.Message) Then
        If ex.InnerException IsNot Nothing Then
          MainWindow.WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException Is Nothing, ex.InnerException.Message, ex.InnerException.InnerException.Message), System.Reflection.MethodBase.GetCurrentMethod.Name), True)
        Else
          MainWindow.WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, System.Reflection.MethodBase.GetCurrentMethod.Name), True)
        End If
      End If
    End Try
  End Sub
End Class
