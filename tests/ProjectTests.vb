Imports System.IO
Imports System.Text.Json
Imports Xunit

''' <summary>
''' Save and open, as WriteProject and OpenProject call ProjectStore.
''' </summary>
Public Class ProjectTests
    Inherits TestMedia

    <Fact>
    Public Sub OpensAMovedProjectWithTheMediaBesideIt()
        Dim first = Path.Combine(Folder, "first")
        Directory.CreateDirectory(first)
        ' The media files only need to exist; their contents are never read as media.
        File.WriteAllText(Path.Combine(first, "clip.mp4"), "video")
        File.WriteAllText(Path.Combine(first, "song.mp3"), "audio")
        ' One timed line and one untimed line are saved, so both cases can be checked after
        ' loading.
        Dim lines As New List(Of LyricLine) From {TimedLine("sing along", 1000, 400), LyricTiming.LineFromText("later")}
        ProjectStore.Save(Path.Combine(first, "song.ids"), Path.Combine(first, "clip.mp4"), Path.Combine(first, "song.mp3"),
                          "audio", New ProjectSettings() With {.FontFamily = "Georgia"}, lines)
        Dim moved = Path.Combine(Folder, "moved")
        ' The whole folder is moved, so the folder the media was saved from no longer exists.
        Directory.Move(first, moved)

        Dim project = ProjectStore.Load(Path.Combine(moved, "song.ids"))

        ' Load must find the media beside the moved project file.
        Assert.Equal(Path.Combine(moved, "clip.mp4"), project.VideoPath)
        Assert.Equal(Path.Combine(moved, "song.mp3"), project.AudioPath)
        Assert.Equal({"sing", "along"}, project.Lines(0).Words.Select(Function(w) w.Text))
        ' The 400 passed to TimedLine spaces the words 400 ms apart: they start at 1000 and 1400,
        ' and the last one ends at 1800.
        Assert.Equal({1000L, 1400L}, project.Lines(0).Words.Select(Function(w) w.StartMs.Value))
        Assert.Equal(1800L, project.Lines(0).Words(1).EndMs)
        ' The untimed line must still have no start time after the round trip.
        Assert.Null(project.Lines(1).Words(0).StartMs)
    End Sub

    <Fact>
    Public Sub RefusesFilesThatHoldNoProject()
        Dim nullFile = Path.Combine(Folder, "null.ids")
        ' "null" is valid JSON but holds no project, so it gets its own exception type.
        File.WriteAllText(nullFile, "null")
        Assert.Throws(Of InvalidDataException)(Function() ProjectStore.Load(nullFile))

        Dim textFile = Path.Combine(Folder, "text.ids")
        File.WriteAllText(textFile, "these are lyrics, not a project")
        ' ThrowsAny also accepts exceptions derived from JsonException.
        Assert.ThrowsAny(Of JsonException)(Function() ProjectStore.Load(textFile))
    End Sub

End Class
