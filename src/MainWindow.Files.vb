' Holds the window's file helpers, plus two text-box handlers and the closing handler. Most
' helpers catch their own exceptions, log them through WriteError and return a fallback value
' instead of throwing. GetEncoding reads from the path returned by GetUnlockedFFP, so a file that
' another process holds open is sniffed from a temporary copy. Neither uploader-name setting is
' ever left empty. isJobInTime checks a job's slot ids against the shared JobTS list and calls
' checkJobTime for each slot it finds.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Windows.Controls
Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Maps the extension to a category name, which is returned in lower case; for example
    ''' "clip.MKV" gives "movie" and a file with no extension falls to Case Else and gives "rest".
    ''' If an exception is caught, Type is still "" and an empty string is returned.
    ''' </summary>
    Private Function GetFileType(file As String) As String
        Dim Type As String = ""
        Try
            ' GetExtension keeps the leading dot, which Trim removes; only the last extension
            ' counts, so "data.tar.gz" is matched as "GZ".
            Select Case UCase(Path.GetExtension(file).Trim("."c))
                Case "PNG", "JPG", "JPEG", "BMP"
                    Type = "IMAGE"
                Case "GIF"
                    Type = "GIF"
                Case "PDF"
                    Type = "PDF"
                Case "MP4", "OGV", "WEBM", "AVI", "MPG", "MPEG", "WMV", "VOB", "MOV", "XESC", "M4V", "3GP", "3G2", "DV", "MP2", "AVS", "FLV", "ASF", "H264", "M1V", "TS", "M2V", "MKV", "OGG"
                    Type = "MOVIE"
                Case "DOC", "DOCX", "XLS", "XLSX", "PPT", "PPTX", "XPS", "OXPS", "ODT", "ODS", "ODP"
                    Type = "OFFICE"
                Case "WAV", "MP3", "3GPP", "AMR"
                    Type = "AUDIO"
                Case "EPS", "SVG", "SVGZ"
                    Type = "ABCRAW"
                Case "HTM", "HTML"
                    Type = "HTML"
                Case "JSON"
                    Type = "JSON"
                Case "CSV"
                    Type = "CSV"
                Case Else
                    Type = "REST"
            End Select

        Catch ex As Exception
            ' Logs the outer message together with the innermost message, looking at most two
            ' levels down.
            If Not String.IsNullOrEmpty(ex.Message) Then
                If Not ex.InnerException Is Nothing Then
                    WriteError($"{GetCaller("GetFileType")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex?.InnerException.InnerException?.Message, ex?.InnerException?.Message)}", True)
                Else
                    WriteError($"{GetCaller("GetFileType")}: Fehlermeldung: {ex.Message}", True)
                End If
            End If
        End Try
        Return Type.ToLower
    End Function

    ''' <summary>
    ''' Returns the original path with "false" in _2 when the file can be opened with
    ''' FileShare.None, meaning no other handle is open. Otherwise it tries to copy the file into
    ''' ExeDir\Temp and returns the copy's path with "true". A missing file also fails the open, and
    ''' then the copy fails too, so the original path comes back with "false".
    ''' </summary>
    Private Function GetUnlockedFFP(ffp As String) As uploadjson
        Dim returnjson As New uploadjson With {._1 = ffp, ._2 = "false"}
        Try
            Dim locked As Boolean = False
            Try
                Using fs As FileStream = File.Open(ffp, FileMode.Open, FileAccess.Read, FileShare.None)
                    fs.Close()
                End Using
            Catch ex As Exception
                locked = True
            End Try
            If locked = True Then
                Dim copyFFP As String
                Try
                    ' The copy is named only by the file name, so locked files with the same name
                    ' from different folders reuse one temp path and overwrite each other.
                    copyFFP = Path.Combine(ExeDir, "Temp", Path.GetFileName(ffp))
                    If Not (Directory.Exists(Path.GetDirectoryName(copyFFP))) Then
                        Directory.CreateDirectory(Path.GetDirectoryName(copyFFP))
                    End If
                    ' File.Copy without the overwrite flag throws if the target exists, so an
                    ' older copy is deleted first.
                    If (File.Exists(copyFFP)) Then
                        File.Delete(copyFFP)
                    End If
                    File.Copy(ffp, copyFFP)
                    returnjson._1 = copyFFP
                    returnjson._2 = "true"
                Catch ex As Exception
                    'Nothing
                End Try
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If Not ex.InnerException Is Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex?.InnerException.InnerException?.Message, ex?.InnerException?.Message), GetCaller("GetUnlockedFFP")), True)
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, GetCaller("GetUnlockedFFP")), True)
                End If
            End If
        End Try
        Return returnjson
    End Function

    ''' <summary>
    ''' Returns the length in whole and fractional seconds as text, or "" when the file is missing
    ''' or reading the metadata fails.
    ''' </summary>
    Private Function GetVideoDuration(videoFilePath As String) As String
        Dim duration As String = ""
        Try

            If File.Exists(videoFilePath) = True Then
                Dim VideoFile As New MediaToolkit.Model.MediaFile(videoFilePath)
                Using Engine As New MediaToolkit.Engine
                    Engine.GetMetadata(VideoFile)
                End Using
                ' A comma decimal separator from the current culture is replaced with a period, so
                ' "12,5" becomes "12.5".
                duration = VideoFile.Metadata.Duration.TotalSeconds.ToString.Replace(",", ".")
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If Not ex.InnerException Is Nothing Then
                    WriteError($"{GetCaller("GetVideoDuration")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex?.InnerException.InnerException?.Message, ex?.InnerException?.Message)}", True)
                Else
                    WriteError($"{GetCaller("GetVideoDuration")}: Fehlermeldung: {ex.Message}", True)
                End If
            End If
        End Try
        Return duration
    End Function

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)
        SaveUILog()
    End Sub

    ''' <summary>
    ''' Saves the setting on every text change. An emptied box is refilled with the saved name, or
    ''' with "cosUploader1" if none is saved.
    ''' </summary>
    Private Sub UploadernameTB_TextChanged(sender As Object, e As TextChangedEventArgs) Handles UploadernameTB.TextChanged
        If Not String.IsNullOrEmpty(UploadernameTB.Text) Then
            ' Strips all whitespace, for example "my uploader" becomes "myuploader".
            UploaderName = Regex.Replace(UploadernameTB.Text, "\s+", "")
            UploadernameTB.Text = UploaderName
            My.Settings.uploadername = UploaderName
            My.Settings.Save()
            If Not (JobMessageL.Content Is Nothing) Then
                JobMessageL.Content = ""
            End If
        Else
            If Not String.IsNullOrEmpty(My.Settings.uploadername) Then
                UploaderName = My.Settings.uploadername
            Else
                UploaderName = "cosUploader1"
            End If
            UploadernameTB.Text = UploaderName
            My.Settings.uploadername = UploaderName
            My.Settings.Save()
        End If
    End Sub
    ''' <summary>
    ''' The name is stored only when the selected job's first FFData entry is a Datei whose file is
    ''' a .csv. An empty name clears it and disables DBB. A null SelectedJob makes the first
    ''' condition Nothing, which If treats as False.
    ''' </summary>
    Private Sub JobnameTB_TextChanged(sender As Object, e As TextChangedEventArgs) Handles JobnameTB.TextChanged
        If SelectedJob?.FFData.Count > 0 Then
            If Not String.IsNullOrEmpty(SelectedJob?.FFData.FirstOrDefault.filename) Then
                If SelectedJob?.FFData.FirstOrDefault.type = JobFFData.FFDataType.Datei Then
                    If Path.GetExtension(SelectedJob.FFData.FirstOrDefault.filename).ToLower = ".csv" Then
                        If Not String.IsNullOrEmpty(JobnameTB.Text) Then
                            SelectedJob.name = JobnameTB.Text
                            DBB.IsEnabled = True
                        Else
                            SelectedJob.name = ""
                            DBB.IsEnabled = False
                        End If
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Checks byte-order marks first, then tries a strict UTF-8 decode, then asks StreamReader to
    ''' detect the encoding. Falls back to code page 1252 on errors.
    ''' </summary>
    Public Function GetEncoding(ffp As String) As System.Text.Encoding
        Dim returnEoncoding As System.Text.Encoding
        Dim filename As String = GetUnlockedFFP(ffp)._1
        Try
            ' Declares four bytes, indexes 0 to 3. A file shorter than four bytes leaves the rest
            ' at zero.
            Dim bom(3) As Byte
            Using fs As New FileStream(filename, FileMode.Open, FileAccess.Read)
                fs.Read(bom, 0, 4)
            End Using

            If bom(0) = &H2B AndAlso bom(1) = &H2F AndAlso bom(2) = &H76 Then
                returnEoncoding = Encoding.UTF7
            ElseIf bom(0) = &HEF AndAlso bom(1) = &HBB AndAlso bom(2) = &HBF Then
                returnEoncoding = Encoding.UTF8
            ElseIf bom(0) = &HFF AndAlso bom(1) = &HFE AndAlso bom(2) = 0 AndAlso bom(3) = 0 Then
                returnEoncoding = Encoding.UTF32
            ElseIf bom(0) = &HFF AndAlso bom(1) = &HFE Then
                returnEoncoding = Encoding.Unicode
            ElseIf bom(0) = &HFE AndAlso bom(1) = &HFF Then
                returnEoncoding = Encoding.BigEndianUnicode
            ElseIf bom(0) = 0 AndAlso bom(1) = 0 AndAlso bom(2) = &HFE AndAlso bom(3) = &HFF Then
                returnEoncoding = New UTF32Encoding(True, True)
            Else
                ' This decoder throws on any invalid byte sequence, so a successful decode of the
                ' whole file means it is valid UTF-8; pure ASCII files also pass.
                Dim strictUtf8 = New Text.UTF8Encoding(encoderShouldEmitUTF8Identifier:=False, throwOnInvalidBytes:=True)
                Try
                    Dim allBytes = System.IO.File.ReadAllBytes(filename)
                    strictUtf8.GetString(allBytes)
                    returnEoncoding = Encoding.UTF8
                    Return returnEoncoding
                Catch ex As Exception
                End Try
                ' CurrentEncoding is only settled after the first read, which is why one character
                ' is read before asking for it. Exit Try returns that encoding and skips the 1252
                ' assignment below.
                Using reader As New StreamReader(filename, System.Text.Encoding.Default, True)
                    If reader.Peek() >= 0 Then
                        reader.Read()
                    End If

                    'Read the BOM
                    Dim currentEncoding As System.Text.Encoding = reader.CurrentEncoding
                    If Not currentEncoding Is Nothing Then
                        returnEoncoding = currentEncoding
                        Exit Try
                    End If
                End Using
                returnEoncoding = Encoding.GetEncoding(1252)
            End If

        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If Not ex.InnerException Is Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex?.InnerException.InnerException?.Message, ex?.InnerException?.Message), MethodBase.GetCurrentMethod.Name), True)
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, MethodBase.GetCurrentMethod.Name), True)
                End If
            End If
            returnEoncoding = Encoding.GetEncoding(1252)
        End Try
        Return returnEoncoding
    End Function

    ''' <summary>
    ''' A whole-minute interval gives minutes plus delay seconds. A fractional interval turns the
    ''' fraction into seconds and ignores delay. For example, (3, 10) gives 3:10 and (2.5, any)
    ''' gives 2:30.
    ''' </summary>
    Private Function GetJobTimeSpan(intervall As Decimal, delay As Integer) As TimeSpan
        Dim ts As New TimeSpan
        Try
            If Math.Truncate(intervall) = intervall Then
                Dim min As Integer = Convert.ToInt32(intervall)
                ts = New TimeSpan(0, min, delay)

            Else
                Dim min As Integer = Convert.ToInt32(Math.Truncate(intervall))
                Dim rest As Decimal = intervall - min
                ' Convert.ToInt32 rounds to the nearest integer, so 60 seconds can result, for
                ' example from a fraction of 0.995. TimeSpan carries those 60 seconds into the
                ' next minute. On overflow the error is logged and a zero TimeSpan is returned.
                Dim sec As Integer = Convert.ToInt32(60 * rest)

                ts = New TimeSpan(0, min, sec)
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If Not ex.InnerException Is Nothing Then
                    WriteError($"{GetCaller("GetJobTimeSpan")}: Fehlermeldung: {ex.Message}, InnerException: {If(ex.InnerException.InnerException IsNot Nothing, ex?.InnerException.InnerException?.Message, ex?.InnerException?.Message)}", True)
                Else
                    WriteError($"{GetCaller("GetJobTimeSpan")}: Fehlermeldung: {ex.Message}", True)
                End If
            End If
        End Try
        Return ts

    End Function

    ''' <summary>
    ''' Returns True when JobTS is empty or the job lists no slot ids; a Nothing ts also leads to
    ''' True. Otherwise it returns True once checkJobTime accepts any found slot, and False if none
    ''' does or an exception occurs.
    ''' </summary>
    Public Function isJobInTime(ijob As Job) As Boolean
        Dim ReturnValue As Boolean = True
        Try
            If Not JobTS.Count > 0 Then
                Return True
            End If
            If (ijob.ts?.Count > 0) Then
                ReturnValue = False
                For Each tsId In ijob.ts
                    ' The check sits at the top of the loop, so the loop stops on the iteration
                    ' after a slot returns True.
                    If (ReturnValue = True) Then Exit For
                    ' Takes the first slot whose id equals the job's id. Ids not found are logged
                    ' and leave the result unchanged.
                    Dim foundts As costs = JobTS.Find(Function(p As costs) p.id.Equals(tsId))
                    If Not (foundts Is Nothing) Then
                        ReturnValue = checkJobTime(foundts)
                        Continue For
                    Else
                        WriteError($"die im Job eingetragene TSID: {tsId} ist in der Liste der JobTS nicht vorhanden", True)
                    End If
                Next
            Else
                Return True
            End If
        Catch ex As Exception
            If Not String.IsNullOrEmpty(ex.Message) Then
                If Not ex.InnerException Is Nothing Then
                    WriteError(String.Format("{2}: Fehlermeldung: {0}, InnerException: {1}", ex.Message, If(ex.InnerException.InnerException IsNot Nothing, ex?.InnerException.InnerException?.Message, ex?.InnerException?.Message), System.Reflection.MethodBase.GetCurrentMethod().Name), True)
                Else
                    WriteError(String.Format("{1}: Fehlermeldung: {0}", ex.Message, System.Reflection.MethodBase.GetCurrentMethod().Name), True)
                End If
            End If
            Return False
        End Try
        Return ReturnValue
    End Function

End Class
