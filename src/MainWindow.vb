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
    Implements IComponentConnector
    Private Async Function UploadRecursive(job As Job, ff As JobFFData, dir As String, isstart As Boolean, retAU As allUse) As Task(Of Job)
        Try
            If Not String.IsNullOrEmpty(retAU?.renameFolder) Then
                If (retAU.renameFolder = "true") Then
                    HaveUploadedFile = True
                    ff.rootfolder = retAU.rootFolder
                    ff.path = retAU.relPath
                    job.path = retAU.relPath
                End If
            End If
            Dim files() As String = Directory.GetFiles(dir)
            For Each file In files
                Try
                    If IO.File.Exists(file) Then
                        Dim filename As String = Path.GetFileName(file).ToLower
                        Dim ext As String = Path.GetExtension(file).Trim("."c).ToUpper
                        Dim isBlockedExtension As Boolean = False
                        For Each f In BLExtension
                            If ext = f Then
                                isBlockedExtension = True
                                Exit For
                            End If
                        Next
                        If isBlockedExtension Then
                            WriteError($"UploadJob: Die Datei {file} darf nicht hochgeladen werden. Diese Extension ist nicht erlaubt.", True)
                            Continue For
                        End If
                        Dim updatedog As Boolean = False
                        Dim fi As New FileInfo(file)
                        'Überprüfung ob die Datei schon hochgeladen wurde

                        Dim hff As JobFFData.FolderFiles = ff.allfolderfiles.Find(Function(c) Path.GetFileName(c.filename).ToLower = filename)
                        If hff IsNot Nothing Then
                            If Not String.IsNullOrEmpty(hff.lastwrite) Then
                                Dim [cdate] As DateTime = Convert.ToDateTime(hff.lastwrite)
                                Dim fdiff = fi.LastWriteTime.Subtract([cdate])
                                If fdiff.TotalMilliseconds > 1000 OrElse fdiff.TotalMilliseconds < -1000 OrElse ForceUpload Then
                                    'Datei wurde noch nicht hochgeladen
                                    hff.lastwrite = fi.LastWriteTime.ToString
                                    updatedog = True
                                End If
                            Else
                                hff.lastwrite = fi.LastWriteTime.ToString
                                updatedog = True
                            End If

                            If Not String.IsNullOrEmpty(retAU?.renameFolder) Then
                                If (retAU.renameFolder = "true") Then
                                    hff.filename = file
                                End If
                            End If
                            hff.checked = True
                        Else
                            hff = New JobFFData.FolderFiles()
                            hff.filename = file
                            hff.lastwrite = fi.LastWriteTime.ToString
                            hff.checked = True
                            ff.allfolderfiles.Add(hff)
                            updatedog = True
                        End If

                        If Not updatedog Then
                            Continue For
                        End If
                        HaveUploadedFile = True
                        Dim compareFolder As String = ff.rootfolder
                        If Not String.IsNullOrEmpty(retAU?.rootFolder) Then
                            compareFolder = retAU.rootFolder
                        End If
                        Dim UploadPath As String = GetRelativePath(file, compareFolder)
                        Dim nvc As New NameValueCollection
                        nvc.Add("id", job.id)
                        nvc.Add("subtype", job.type)
                        nvc.Add("fftype", ff.type.ToString)
                        nvc.Add("folder", UploadPath)
                        nvc.Add("hash", djwt)
                        nvc.Add("isstart", isstart.ToString.ToLower)
                        nvc.Add("isscrollable", job.isscrollable.ToString)
                        Dim wc As New WebClient
                        If Not String.IsNullOrEmpty(Proxy) Then
                            Dim proxi As New WebProxy(Proxy, True)
                            wc.Proxy = proxi
                        End If
                        Dim hasError As Boolean = False
                        Dim u As New Uri($"https://{domain}/cybeTra.ashx")
                        Try
                            wc.QueryString = nvc
                            Await wc.UploadFileTaskAsync(u, file)
                            If isstart Then
                                isstart = False
                            End If
                            UpdUILog($"Die Datei {file} aus dem Job {job.name} wurde erfolgreich hochgeladen", UIInfoLevel.info)
                            job.retryUpload = False
                        Catch ex As Exception
                            hasError = True
                        End Try
                        If hasError Then
                            Try
                                Dim tempfile As String = IO.Path.Combine(ExeDir, "Temp", Path.GetFileName(file))
                                If Not Directory.Exists(Path.GetDirectoryName(tempfile)) Then
                                    Directory.CreateDirectory(Path.GetDirectoryName(tempfile))
                                End If
                                If IO.File.Exists(tempfile) Then
                                    IO.File.Delete(tempfile)
                                End If
                                IO.File.Copy(file, tempfile)
                                Await wc.UploadFileTaskAsync(u, tempfile)
                                If IO.File.Exists(tempfile) Then
                                    IO.File.Delete(tempfile)
                                End If
                                If isstart Then
                                    isstart = False
                                End If
                                UpdUILog($"Die Datei {file} aus dem Job {job.name} wurde erfolgreich hochgeladen", UIInfoLevel.info)
                                job.retryUpload = False
                            Catch ex As Exception
                                If Not String.IsNullOrEmpty(ex.Message) Then
                                    If ex.InnerException IsNot Nothing Then
                                        WriteError($"{GetCaller("UploadRecursive")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex.InnerException.InnerException.Message, ex.InnerException.Message)}", True)
                                    Else
                                        WriteError($"{GetCaller("UploadRecursive")}: Fehlermeldung: {ex.Message}", True)
                                    End If
                                End If
                                UpdUILog($"Fehler beim Ausführen des Jobs {job.name}. Fehlermeldung: {ex.Message}", UIInfoLevel.info)
                                job.retryUpload = True
                            End Try

                        End If
                        Try
                            wc.Dispose()
                        Catch ex As Exception
                        End Try
                    Else
                        WriteError($"UploadJob: Die Datei {file} existiert nicht. Der Upload für diese Datei wird nicht durchgeführt", True)
                    End If
                Catch ex As Exception
                    WriteError($"UploadJob: Fehler beim Upload der Datei {file}, Fehlermeldung: {ex.Message}", True)
                End Try

            Next
            Dim dirs() As String = Directory.GetDirectories(dir)
            For Each subdir In dirs
                job = Await UploadRecursive(job, ff, subdir, isstart, retAU)
            Next
        Catch ex As Exception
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

End Class
