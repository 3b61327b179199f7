Imports System.IO
Imports Xunit

''' <summary>
''' Auto sync as AutoSync_Click runs it: LyricAligner.Align on the media, with a progress callback.
''' </summary>
Public Class AutoSyncTests
    Inherits TestMedia

    ''' <summary>
    ''' Three phrases are spoken with 1.5 s breaks between them. "-m" lets espeak-ng read the SSML
    ''' tags, and "-w" writes the speech to speech.wav.
    ''' </summary>
    <Fact>
    Public Sub TimesTheWordsOfSpokenLyrics()
        RunTool("espeak-ng", "-m", "-w", "speech.wav",
                "<speak>sing along with me<break time=""1500ms""/>hold the light<break time=""1500ms""/>and never let go</speak>")
        ' Padded to a known length of 8 seconds.
        Dim song = Path.Combine(Folder, "song.wav")
        ' The apad filter adds silence after the speech and "-t 8" cuts the output at 8 s, so
        ' every word end must fall inside 0–8000 ms.
        RunTool(FfmpegLocator.Find(), "-hide_banner", "-i", "speech.wav", "-af", "apad", "-t", "8", song)
        Dim messages As New List(Of String)()

        Dim lines = LyricAligner.Align(song, Sub(message) messages.Add(message))

        Assert.NotEmpty(lines)
        Dim previousStart As Long = 0
        ' Words are checked in line order. Each start must be no earlier than the previous word's
        ' start and no later than its own end.
        For Each word In lines.SelectMany(Function(line) line.Words)
            Assert.False(String.IsNullOrWhiteSpace(word.Text))
            Assert.InRange(word.StartMs.Value, previousStart, word.EndMs.Value)
            Assert.InRange(word.EndMs.Value, 0L, 8000L)
            previousStart = word.StartMs.Value
        Next
        ' The callback must be called exactly twice during one Align run.
        Assert.Equal(2, messages.Count)
    End Sub

    <Fact>
    Public Sub AsksForMediaThatIsNotThere()
        ' The callback is Nothing here, so this test only checks that Align refuses a media path
        ' that does not exist.
        Dim ex = Assert.Throws(Of InvalidOperationException)(
            Function() LyricAligner.Align(Path.Combine(Folder, "missing.mp3"), Nothing))
        Assert.StartsWith("Add a video or an audio file before auto sync", ex.Message)
    End Sub

End Class
