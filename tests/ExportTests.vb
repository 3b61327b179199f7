Imports System.IO
Imports System.Threading
Imports Xunit

''' <summary>
''' The two export jobs, with their requests built the way ExportWindow.BuildRequest builds them.
''' </summary>
Public Class ExportTests
    Inherits TestMedia

    ''' <summary>
    ''' Every progress report is kept in arrival order so the test can read the final one. SyncLock
    ''' guards the list in case Report is called from more than one thread.
    ''' </summary>
    Private Class Reports
        Implements IProgress(Of ExportProgress)

        Public ReadOnly Items As New List(Of ExportProgress)()

        Public Sub Report(value As ExportProgress) Implements IProgress(Of ExportProgress).Report
            SyncLock Items
                Items.Add(value)
            End SyncLock
        End Sub
    End Class

    ''' <summary>
    ''' Both lines start well inside the 2000 ms media length that BuildRequest sets.
    ''' </summary>
    Private Shared ReadOnly Lyrics As New List(Of LyricLine) From {TimedLine("sing along", 100, 600), TimedLine("with me", 1300, 300)}

    Private Shared Function BuildRequest(ffmpeg As String, media As String, isAudio As Boolean, presetKey As String,
                                         lines As List(Of LyricLine), outputPath As String) As ExportRequest
        ' An audio source has no picture, so it gets an empty VideoSize. A video source is probed
        ' for its real width and height.
        Dim source = If(isAudio, New VideoSize(), VideoExporter.Probe(ffmpeg, media))
        Dim settings As New ProjectSettings()
        Return New ExportRequest With {
            .FfmpegPath = ffmpeg,
            .VideoPath = If(isAudio, "", media),
            .AudioPath = If(isAudio, media, ""),
            .IsAudio = isAudio,
            .OutputPath = outputPath,
            .Lines = lines,
            .Preset = ExportPreset.ByKey(presetKey),
            .SourceWidth = source.Width,
            .SourceHeight = source.Height,
            .MediaLengthMs = 2000,
            .ActiveFontSize = settings.ActiveFontSize,
            .Settings = settings
        }
    End Function

    <Fact>
    Public Async Function ExportsVideoCappedAtTheSourceHeight() As Task
        Dim ffmpeg = FfmpegLocator.Find()
        Dim clip = Path.Combine(Folder, "clip.mp4")
        ' lavfi makes a 320x240, 15 fps test pattern and a sine tone, both 2 s long. "-shortest"
        ' ends the file with the shorter stream.
        RunTool(ffmpeg, "-hide_banner", "-f", "lavfi", "-i", "testsrc=size=320x240:rate=15:duration=2",
                "-f", "lavfi", "-i", "sine=duration=2", "-c:v", "libx264", "-pix_fmt", "yuv420p", "-shortest", clip)
        Dim output = Path.Combine(Folder, "clip-karaoke.mp4")
        Dim request = BuildRequest(ffmpeg, clip, False, "480", Lyrics, output)
        Dim reports As New Reports()

        Await VideoExporter.RunAsync(request, reports, CancellationToken.None)

        Assert.True(File.Exists(output))
        ' The source is only 240 px tall, so the expected height is the smaller of the preset's
        ' height and the source's height.
        Assert.Equal(Math.Min(request.Preset.Height, request.SourceHeight), VideoExporter.Probe(ffmpeg, output).Height)
        ' The final report must show a fraction of 1.0 and the finished message.
        Dim last = reports.Items.Last()
        Assert.Equal(1.0, last.Fraction)
        Assert.Equal("Export finished.", last.Message)

        ' An apostrophe in the temporary folder, as in a user name such as O'Brien, reaches the filter.
        Dim quoted = Directory.CreateDirectory(Path.Combine(Folder, "O'Brien")).FullName
        ' An ASS file with the brand line is written into the folder whose name contains an
        ' apostrophe. Then ffmpeg is run directly with the exporter's own arguments, so the
        ' subtitle path must survive being quoted.
        Dim assPath = Path.Combine(quoted, "lyrics.ass")
        AssWriter.Write(assPath, Lyrics, 2000, request.Settings, True)
        request.OutputPath = Path.Combine(quoted, "named.mp4")
        RunTool(ffmpeg, VideoExporter.BuildArguments(request, assPath, VideoExporter.ResolveTarget(request)).ToArray())
        Assert.True(File.Exists(request.OutputPath))
    End Function

    <Fact>
    Public Async Function ExportsAudioOnThePresetCanvas() As Task
        Dim ffmpeg = FfmpegLocator.Find()
        Dim song = Path.Combine(Folder, "song.wav")
        RunTool(ffmpeg, "-hide_banner", "-f", "lavfi", "-i", "sine=frequency=440:duration=2", song)
        Dim output = Path.Combine(Folder, "song-karaoke.mp4")

        Await VideoExporter.RunAsync(BuildRequest(ffmpeg, song, True, "480", Lyrics, output), New Reports(), CancellationToken.None)

        Assert.True(File.Exists(output))
        ' An audio export has no source height to cap against, so the output must be exactly the
        ' preset's height.
        Assert.Equal(ExportPreset.ByKey("480").Height, VideoExporter.Probe(ffmpeg, output).Height)
    End Function

    <Fact>
    Public Async Function RefusesUntimedLyricsTheSourceAsOutputAndAMissingFfmpeg() As Task
        Dim ffmpeg = FfmpegLocator.Find()
        Dim clip = Path.Combine(Folder, "clip.mp4")
        ' The clip holds only sixteen zero bytes.
        File.WriteAllBytes(clip, New Byte(15) {})
        Dim output = Path.Combine(Folder, "clip-karaoke.mp4")

        ' LineFromText leaves the word without a start time, so no line is timed. The export must
        ' refuse and must not leave an output file behind.
        Dim untimed = New List(Of LyricLine) From {LyricTiming.LineFromText("no times yet")}
        Dim noStart = Await Assert.ThrowsAsync(Of InvalidOperationException)(
            Function() VideoExporter.RunAsync(BuildRequest(ffmpeg, clip, False, "720", untimed, output), Nothing, CancellationToken.None))
        Assert.StartsWith("None of the lyric lines have a start time", noStart.Message)
        Assert.False(File.Exists(output))

        Dim sameFile = Await Assert.ThrowsAsync(Of InvalidOperationException)(
            Function() VideoExporter.RunAsync(BuildRequest(ffmpeg, clip, False, "720", Lyrics, clip), Nothing, CancellationToken.None))
        Assert.Equal("Choose an export file that is not the source video.", sameFile.Message)

        Dim request = BuildRequest(ffmpeg, clip, False, "720", Lyrics, output)
        ' With no ffmpeg path, the error text must equal MissingMessage word for word.
        request.FfmpegPath = Nothing
        Dim missing = Await Assert.ThrowsAsync(Of InvalidOperationException)(
            Function() VideoExporter.RunAsync(request, Nothing, CancellationToken.None))
        Assert.Equal(FfmpegLocator.MissingMessage(), missing.Message)
    End Function

End Class
