Imports Xunit

''' <summary>
''' Lyric editing (PasteLines, OnWordChanged) and the live preview (RefreshPreview) through LyricTiming.
''' </summary>
Public Class LyricTimingTests

    Private Shared Function Word(text As String, startMs As Long?, endMs As Long?) As LyricWord
        Return New LyricWord() With {.Text = text, .StartMs = startMs, .EndMs = endMs}
    End Function

    Private Shared Function Line(ParamArray words As LyricWord()) As LyricLine
        Dim result As New LyricLine()
        result.Words.AddRange(words)
        Return result
    End Function

    <Fact>
    Public Sub PastedAndEditedTextSplitsIntoWords()
        Assert.Equal({"sing", "along", "now"}, LyricTiming.Tokens("sing" & vbTab & "along" & vbCrLf & "now"))
        Assert.Equal({"hold", "on"}, LyricTiming.LineFromText("hold" & vbTab & " on").Words.Select(Function(w) w.Text))

        Dim blank = LyricTiming.LineFromText(" " & vbTab)
        Assert.Single(blank.Words)
        Assert.Equal("", blank.Words(0).Text)
    End Sub

    <Fact>
    Public Sub PreviewFindsTheWordAndLineBeingSung()
        ' "long" still runs when "short" starts: the later start wins.
        Dim overlapping As New List(Of LyricLine) From {Line(Word("long", 1000, 3000), Word("short", 2000, 2500))}
        Assert.Equal(1, LyricTiming.WordIndexAt(LyricTiming.Places(overlapping), 2200, 10000))

        ' Between the end of the second line and the next start, the focus stays on the second line.
        Dim gap As New List(Of LyricLine) From {
            Line(Word("one", 0, 1000)), Line(Word("two", 2000, 2500)), Line(Word("three", 5000, 5500))}
        Assert.Equal(-1, LyricTiming.WordIndexAt(LyricTiming.Places(gap), 3000, 10000))
        Assert.Equal(1, LyricTiming.FocusLine(gap, 3000, 10000))

        ' A word without an end ends at the next start that is later than its own.
        Dim open = LyricTiming.Places(New List(Of LyricLine) From {
            Line(Word("open", 1000, Nothing), Word("same", 1000, Nothing)), Line(Word("next", 1800, Nothing))})
        Assert.Equal(1800L, LyricTiming.EffectiveEnd(open, 0, 10000))
    End Sub

End Class
