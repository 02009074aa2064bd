' Stand-in for the MediaToolkit library, which no registry reachable here serves. It holds only
' what cybeTra calls (GetVideoDuration): MediaFile, its Metadata.Duration and Engine.GetMetadata.
' The duration is read by FFMpegCore's FFProbe, so ffprobe (from ffmpeg) must be on the PATH.

Namespace MediaToolkit.Model

    Public Class Metadata
        Public Property Duration As TimeSpan
    End Class

    Public Class MediaFile
        Public Sub New(filename As String)
            Me.Filename = filename
        End Sub

        Public Property Filename As String
        Public Property Metadata As New Metadata
    End Class

End Namespace

Namespace MediaToolkit

    Public Class Engine
        Implements IDisposable

        ''' <summary>
        ''' Reads the media file with ffprobe and fills its Metadata. Throws when ffprobe is
        ''' missing or cannot read the file.
        ''' </summary>
        Public Sub GetMetadata(file As Model.MediaFile)
            file.Metadata.Duration = FFMpegCore.FFProbe.Analyse(file.Filename).Duration
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
