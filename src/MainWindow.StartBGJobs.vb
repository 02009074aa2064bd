' Restarts all background upload jobs. It stops and discards every existing DispatcherTimer and
' locks the job-editing buttons. Then, for each job in AllJobs, it builds a timer tagged with the
' job id, runs one upload right away if the job is allowed now, and starts the timer. The
' BGJobsStarting flag guards against re-entry, and both the flag and the buttons are released on
' the success path and on the error path.
Imports System.Net.Http
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Imports Microsoft.WindowsAPICodePack.Dialogs
Imports Newtonsoft.Json

Partial Public Class MainWindow
    Inherits Window

    Public Async Function StartBGJobs() As Task

        Try

            ' A second call made while an earlier run is still awaiting uploads returns here
            ' without touching any timers.
            If Me.BGJobsStarting = True Then Exit Function
            Me.BGJobsStarting = True
            UpdUILog("Background Jobs werden gestartet...Die Modifikation der Jobs wird solange gesperrt", UIInfoLevel.info)

            ' Stop all running Dispatchers and remove them from DT
            For Each timer As DispatcherTimer In Me.AllRunningJobDT

                timer?.Stop()

            Next
            ' Old timers are stopped before the list is cleared, so no previous timer keeps firing
            ' once it is no longer tracked.
            Me.AllRunningJobDT.Clear()

            'Lock out some Buttons
            Me.DelJobB.IsEnabled = False
            Me.SaveJobB.IsEnabled = False
            Me.TSB.IsEnabled = False
            Me.FilePickerB.IsEnabled = False
            Me.FolderPickerB.IsEnabled = False

            ' Now start all Jobs
            Dim CurrJobCounter As Integer = 0
            For Each curjob As Job In Me.AllJobs

                Dim UploadJobDT As New DispatcherTimer
                UploadJobDT.Interval = Me.GetJobTimeSpan(curjob.intervall, CurrJobCounter)

                AddHandler UploadJobDT.Tick, AddressOf Me.DTjob_Tick
                ' The job id is stored on the timer because the timer itself is what gets passed
                ' as sender to UploadJob and to the Tick handler.
                UploadJobDT.Tag = curjob.id

                Dim ok As Boolean = True

                ' Ignore Timespan issue and start job anyway
                If Me.ForceAndIgnoreTS = False Then

                    ' When ForceAndIgnoreTS is set, this check is skipped and ok stays True.
                    ok = Me.isJobInTime(curjob)

                End If

                If ok = True Then
                    UpdUILog($"Der Job {curjob.name} wird gestartet", UIInfoLevel.info)
                    ' Uploads are awaited one by one, so jobs run in sequence. The timer is
                    ' started afterwards either way, so a job outside its allowed time is still
                    ' scheduled for later ticks.
                    Await Me.UploadJob(UploadJobDT, Nothing)
                    UpdUILog($"Der Job {curjob.name} ist ausgführt worden", UIInfoLevel.info)
                Else
                    UpdUILog($"Der Job {curjob.name} ist zum aktuellen Zeitpunkt nicht erlaubt. Er wird in die Warteschlange gestellt", UIInfoLevel.info)
                End If

                ' Start UploadJobDT in Queue and add to list
                UploadJobDT.Start()

                Me.AllRunningJobDT.Add(UploadJobDT)

            Next

            ' Enable Buttons
            Me.DelJobB.IsEnabled = True
            Me.SaveJobB.IsEnabled = True
            Me.FilePickerB.IsEnabled = True
            Me.FolderPickerB.IsEnabled = True
            Me.BGJobsStarting = False
            Me.TSB.IsEnabled = True
            CurrJobCounter = 0

            ' An empty ujwt switches to the message that also asks the user to log in.
            If Not String.IsNullOrEmpty(Me.ujwt) Then
                UpdUILog("Background Jobs wurden ausgeführt. Die Modifikation der Jobs ist wieder freigegeben.", UIInfoLevel.info)
            Else
                UpdUILog("Background Jobs wurden ausgeführt. Die Modifikation der Jobs ist wieder freigegeben. Bitte melden sie sich dafür an.", UIInfoLevel.info)
            End If

        Catch ex As Exception

            ' If error is raised, write it
            If Not String.IsNullOrEmpty(ex.Message) Then

                If ex.InnerException IsNot Nothing Then
                    ' Reports the second-level inner exception if one exists, otherwise the
                    ' first-level one.
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message), GetCaller()), True)

                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller()), True)

                End If

            End If

            ' The buttons and the flag are released, so that jobs can be started again.
            Me.DelJobB.IsEnabled = True
            Me.SaveJobB.IsEnabled = True
            Me.FilePickerB.IsEnabled = True
            Me.FolderPickerB.IsEnabled = True
            ' Clearing the flag here allows another start after a failure. Timers already added
            ' stay in AllRunningJobDT and keep running.
            Me.BGJobsStarting = False
            Me.TSB.IsEnabled = True

        End Try

    End Function

End Class
