' Decides whether a schedule entry of type costs is active at the current moment and keeps the
' jobs grid's schedule label in step with each job's entries. checkJobTime applies three filters
' in turn: date range, then day rule, then time window. A later filter is only reached when the
' earlier one passes. TSB_Click opens the TS window modally and then rebinds JobsDG, so that
' JobsDG_LoadingRow runs again for every row. Each method catches its own exceptions and reports
' them through WriteError with a German message prefix.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Newtonsoft.Json
Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Returns True only if today lies in the entry's date range, today matches its day rule and
    ''' the current time lies in its time window. It writes default bounds back into jts's date and
    ''' time fields while checking. Any exception, for example from a null weekdays or specialday
    ''' value, makes it return False.
    ''' </summary>
    Public Function checkJobTime(jts As costs) As Boolean
        Try
            ' Sets the return value to False first, so every path that does not reach an explicit
            ' True returns False.
            checkJobTime = False
            Dim ok As Boolean = False
            Dim date_ok As Boolean = False
            If jts.datetype = "everydate" Then
                date_ok = True
            Else
                ' An unset Date compares equal to Nothing, so each missing bound is widened to a
                ' far past or far future sentinel. The open side is overwritten even if it is set:
                ' "start" always resets enddate and "end" always resets startdate. An unknown
                ' datetype changes nothing and compares the stored dates as they are.
                If jts.datetype = "start" Then
                    If jts.startdate = Nothing Then
                        jts.startdate = New Date(1970, 1, 1)
                    End If
                    jts.enddate = New Date(3000, 12, 31)
                ElseIf jts.datetype = "end" Then
                    jts.startdate = New Date(1970, 1, 1)
                    If jts.enddate = Nothing Then
                        jts.enddate = New Date(3000, 12, 31)
                    End If
                ElseIf jts.datetype = "startend" Then
                    If jts.startdate = Nothing Then
                        jts.startdate = New Date(1970, 1, 1)
                    End If
                    If jts.enddate = Nothing Then
                        jts.enddate = New Date(3000, 12, 31)
                    End If
                End If
                ' Both bounds are inclusive, and today is taken at midnight. A startdate that
                ' carries a time later than midnight therefore excludes its own day.
                If Date.Now.Date >= jts.startdate Then
                    If Date.Now.Date <= jts.enddate Then
                        date_ok = True
                    End If
                End If
            End If
            If date_ok Then
                If jts.daytype = "everyday" Then
                    ok = True
                ElseIf jts.daytype = "weekday" Then
                    ' Stops at the first code that matches today.
                    For Each wd As String In jts.weekdays
                        If ok Then
                            Exit For
                        End If
                        ' Day codes are German abbreviations or the English day names that the
                        ' schedules dialog saves, compared case-insensitively, and "all" matches
                        ' every day. A null weekdays list throws and ends in False.
                        Select Case wd.ToLower
                            Case "all"
                                ok = True
                            Case "mo", "monday"
                                If Date.Now.DayOfWeek = DayOfWeek.Monday Then
                                    ok = True
                                End If
                            Case "di", "tuesday"
                                If Date.Now.DayOfWeek = DayOfWeek.Tuesday Then
                                    ok = True
                                End If
                            Case "mi", "wednesday"
                                If Date.Now.DayOfWeek = DayOfWeek.Wednesday Then
                                    ok = True
                                End If
                            Case "do", "thursday"
                                If Date.Now.DayOfWeek = DayOfWeek.Thursday Then
                                    ok = True
                                End If
                            Case "fr", "friday"
                                If Date.Now.DayOfWeek = DayOfWeek.Friday Then
                                    ok = True
                                End If
                            Case "sa", "saturday"
                                If Date.Now.DayOfWeek = DayOfWeek.Saturday Then
                                    ok = True
                                End If
                            Case "so", "sunday"
                                If Date.Now.DayOfWeek = DayOfWeek.Sunday Then
                                    ok = True
                                End If
                        End Select
                    Next
                ElseIf jts.daytype = "firstday" Then
                    If Date.Now.Day = 1 Then
                        ok = True
                    End If
                ElseIf jts.daytype = "lastday" Then
                    ' Compares against the current month's length, so in a 30-day month only day
                    ' 30 matches.
                    Dim diy As Integer = Date.DaysInMonth(Date.Now.Year, Date.Now.Month)
                    If Date.Now.Day = diy Then
                        ok = True
                    End If
                ElseIf jts.daytype = "midday" Then
                    If Date.Now.Day = 15 Then
                        ok = True
                    End If
                ElseIf jts.daytype = "specialday" Then
                    ' specialday is a comma-separated list of day numbers. For "1, 15,31", the
                    ' 15th matches, because TryParse accepts the surrounding spaces. Entries that
                    ' are not numbers are skipped, and numbers no month reaches never match.
                    Dim sdl As List(Of String) = jts.specialday.Split({","c}, StringSplitOptions.RemoveEmptyEntries).ToList
                    For Each sd As String In sdl
                        Dim sdi As Integer = 0
                        If Integer.TryParse(sd, sdi) Then
                            If Date.Now.Day = sdi Then
                                ok = True
                            End If
                        End If
                    Next
                End If
            End If
            If ok Then
                If jts.timetype = "everytime" Then
                    checkJobTime = True
                Else
                    ' Fills in only the open side of the window, the same way the date range does.
                    ' Any other timetype uses starttime and endtime as stored.
                    If jts.timetype = "end" Then
                        jts.starttime = New TimeSpan(0, 0, 0)
                    ElseIf jts.timetype = "start" Then
                        jts.endtime = New TimeSpan(23, 59, 59)
                    End If
                    Dim tt As TimeSpan = Date.Now.TimeOfDay
                    ' Both ends are inclusive. For example, with a window of 08:00 to 17:00, a
                    ' check at 17:00:00 exactly still returns True.
                    If tt >= jts.starttime Then
                        If tt <= jts.endtime Then
                            checkJobTime = True
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Logs the message and, when there is an inner exception, the message of the innermost
            ' of up to two nested levels. The method name comes from reflection.
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException Is Nothing Then
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, System.Reflection.MethodBase.GetCurrentMethod().Name), True)
                Else
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), System.Reflection.MethodBase.GetCurrentMethod().Name), True)
                End If
            End If
            ' Guarantees a False result after any failure, so a broken entry never counts as
            ' active.
            checkJobTime = False
        End Try
    End Function

#Region "JOBSlist"

    Private Sub TSB_Click(sender As Object, e As RoutedEventArgs) Handles TSB.Click
        Try
            Dim tsDialog As New TS
            ' ShowDialog blocks until the window closes, so the grid is only refreshed after any
            ' edits made there.
            tsDialog.ShowDialog()
            ' Clearing ItemsSource first matters because assigning the same collection again would
            ' not rebuild the rows. The rebuild raises LoadingRow again, so each job's tsused
            ' label is recomputed.
            JobsDG.ItemsSource = Nothing
            JobsDG.ItemsSource = AllJobs
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException Is Nothing Then
                    WriteError(String.Format("{0}: Fehlermeldung: {1}", GetCaller("TSB_Click"), ex.Message), True)
                Else
                    WriteError(String.Format("{0}: Fehlermeldung: {1}, InnerException: {2}", GetCaller("TSB_Click"), ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)), True)
                End If
            End If
        End Try
    End Sub

    Private Sub JobsDG_LoadingRow(sender As Object, e As DataGridRowEventArgs) Handles JobsDG.LoadingRow
        Try
            Dim r As DataGridRow = e.Row
            If r IsNot Nothing Then
                Dim rowJob As Job = r.Item
                If rowJob IsNot Nothing Then
                    ' When ts is Nothing, the null-conditional yields Nothing and the comparison
                    ' is not True, so a job without a schedule list is labelled "immer" like one
                    ' with an empty list.
                    If rowJob.ts?.Count > 0 Then
                        rowJob.tsused = "Zeitplan"
                    Else
                        rowJob.tsused = "immer"
                    End If
                End If
            End If

        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If ex.InnerException Is Nothing Then
                    WriteError(String.Format("{0}: Fehlermeldung: {1}", GetCaller("JobsDG_LoadingRow"), ex.Message), True)
                Else
                    WriteError(String.Format("{0}: Fehlermeldung: {1}, InnerException: {2}", GetCaller("JobsDG_LoadingRow"), ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)), True)
                End If
            End If
        End Try
    End Sub

#End Region


End Class
