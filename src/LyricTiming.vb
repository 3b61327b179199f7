''' <summary>
''' Géométrie de timing des paroles, partagée par tous les formats : tokenisation, calcul des bornes de mot, localisation de la ligne centrée, fractions
''' de remplissage, et bornes d'affichage des mots (chevauchement affiché entre la fin originale et le début suivant). Aucune dépendance d&apos;UI.
''' </summary>
Public Module LyricTiming

    ''' <summary>
    ''' Turns CR and LF into spaces, then splits on spaces and tabs and drops empty pieces. Null or
    ''' blank input gives an empty list, and "a\r\n b" gives "a" and "b".
    ''' </summary>
    Public Function Tokens(text As String) As List(Of String)
        Dim result As New List(Of String)()
        If String.IsNullOrWhiteSpace(text) Then Return result
        Dim normalized As String = text.Replace(vbCr, " ").Replace(vbLf, " ")
        Dim parts() As String = normalized.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries)
        For Each part In parts
            Dim w As String = part.Trim()
            If w.Length > 0 Then result.Add(w)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Each token becomes one untimed word. A blank text still gets a single empty word, so the
    ''' returned line always has at least one word.
    ''' </summary>
    Public Function LineFromText(text As String) As LyricLine
        Dim line As New LyricLine()
        For Each w In Tokens(text)
            line.Words.Add(New LyricWord With {.Text = w})
        Next
        If line.Words.Count = 0 Then line.Words.Add(New LyricWord())
        Return line
    End Function

    ''' <summary>
    ''' When words already exist, the only change is replacing a null Text with "". Null entries are
    ''' skipped and timings are left untouched. Otherwise words are rebuilt from Text, and if no
    ''' token is found, the whole Text (or "") becomes the single word.
    ''' </summary>
    Public Sub EnsureWords(line As LyricLineDto)
        If line Is Nothing Then Return
        If line.Words IsNot Nothing AndAlso line.Words.Count > 0 Then
            For Each w In line.Words
                If w Is Nothing Then Continue For
                w.Text = If(w.Text, "")
            Next
            Return
        End If
        Dim tokenList As List(Of String) = Tokens(line.Text)
        If tokenList.Count = 0 Then tokenList.Add(If(line.Text, ""))
        line.Words = New List(Of LyricWordDto)()
        Dim lineStart As Long? = line.StartMs
        Dim lineFinish As Long? = line.EndMs
        ' Timings are spread only when both line bounds are known, the end is after the start, and
        ' there are at least two tokens. Otherwise the first word takes the line start and the
        ' last word takes the line end, so a single word gets both.
        Dim spread As Boolean = lineStart.HasValue AndAlso lineFinish.HasValue AndAlso
                                lineFinish.Value > lineStart.Value AndAlso tokenList.Count > 1
        For i As Integer = 0 To tokenList.Count - 1
            Dim w As New LyricWordDto With {.Text = tokenList(i)}
            If spread Then
                Dim span As Long = lineFinish.Value - lineStart.Value
                ' Start and end use the same formula at i and i+1, so neighbouring words share a
                ' boundary and the last word ends exactly at the line end. For example, 1000–2000
                ' ms with 3 tokens gives 1000–1333, 1333–1667 and 1667–2000.
                w.StartMs = lineStart.Value + CLng(Math.Round(span * i / tokenList.Count, MidpointRounding.AwayFromZero))
                w.EndMs = lineStart.Value + CLng(Math.Round(span * (i + 1) / tokenList.Count, MidpointRounding.AwayFromZero))
            Else
                If i = 0 Then w.StartMs = lineStart
                If i = tokenList.Count - 1 Then w.EndMs = lineFinish
            End If
            line.Words.Add(w)
        Next
    End Sub

    ''' <summary>
    ''' Words are flattened in reading order. Null lines, null word lists and null words are
    ''' skipped, but LineIndex and WordIndex still count original positions, so they point back into
    ''' the source lists.
    ''' </summary>
    Public Function Places(lines As IList(Of LyricLine)) As List(Of WordPlace)
        Dim result As New List(Of WordPlace)()
        If lines Is Nothing Then Return result
        For lineIndex As Integer = 0 To lines.Count - 1
            Dim line As LyricLine = lines(lineIndex)
            If line Is Nothing OrElse line.Words Is Nothing Then Continue For
            For wordIndex As Integer = 0 To line.Words.Count - 1
                Dim w As LyricWord = line.Words(wordIndex)
                If w Is Nothing Then Continue For
                result.Add(New WordPlace With {.Word = w, .LineIndex = lineIndex, .WordIndex = wordIndex})
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' An untimed word gives 0. Otherwise an explicit end after the start wins. Failing that, the
    ''' result is the first later place whose start is strictly after this one. As a last resort it
    ''' is the media length if that is past the start, else start + 2000. For example, start 5000
    ''' with no end, followed by starts 5000 and 6200, gives 6200.
    ''' </summary>
    Public Function EffectiveEnd(places As IList(Of WordPlace), index As Integer, mediaLengthMs As Long) As Long
        Dim place As WordPlace = places(index)
        If place Is Nothing OrElse place.Word Is Nothing OrElse Not place.Word.StartMs.HasValue Then Return 0
        Dim start As Long = place.Word.StartMs.Value
        If place.Word.EndMs.HasValue AndAlso place.Word.EndMs.Value > start Then Return place.Word.EndMs.Value
        For i As Integer = index + 1 To places.Count - 1
            Dim other As WordPlace = places(i)
            If other Is Nothing OrElse other.Word Is Nothing OrElse Not other.Word.StartMs.HasValue Then Continue For
            If other.Word.StartMs.Value > start Then Return other.Word.StartMs.Value
        Next
        Return If(mediaLengthMs > start, mediaLengthMs, start + 2000)
    End Function

    ''' <summary>
    ''' The result is the place whose range from start to EffectiveEnd (end excluded) contains
    ''' timeMs, or -1 if there is none. When ranges overlap, the latest start wins, and because of
    ''' &gt;= a tie goes to the later place.
    ''' </summary>
    Public Function WordIndexAt(places As IList(Of WordPlace), timeMs As Long, mediaLengthMs As Long) As Integer
        Dim bestIndex As Integer = -1, bestStart As Long = -1
        If places Is Nothing Then Return -1
        For i As Integer = 0 To places.Count - 1
            Dim wp As WordPlace = places(i)
            If wp Is Nothing OrElse wp.Word Is Nothing OrElse Not wp.Word.StartMs.HasValue Then Continue For
            Dim start As Long = wp.Word.StartMs.Value
            If timeMs < start Then Continue For
            If timeMs >= EffectiveEnd(places, i, mediaLengthMs) Then Continue For
            If start >= bestStart Then bestIndex = i : bestStart = start
        Next
        Return bestIndex
    End Function

    ''' <summary>
    ''' In a gap with no active word, the result falls back to the line of the last place in list
    ''' order that has started by timeMs. It is 0 when nothing has started yet.
    ''' </summary>
    Public Function FocusLine(lines As IList(Of LyricLine), timeMs As Long, mediaLengthMs As Long) As Integer
        Dim all As List(Of WordPlace) = Places(lines), index As Integer = WordIndexAt(all, timeMs, mediaLengthMs)
        If index >= 0 Then Return all(index).LineIndex
        Dim line As Integer = 0
        For Each p In all
            If Not p.Word.StartMs.HasValue OrElse p.Word.StartMs.Value > timeMs Then Continue For
            line = p.LineIndex
        Next
        Return line
    End Function

    ''' <summary>
    ''' Progress is linear and clamped to 0..1, and a zero or negative duration counts as fully
    ''' sung. For example, 1000–2000 at clock 1250 gives 0.25.
    ''' </summary>
    Public Function SungFraction(startMs As Long, endMs As Long, clock As Long) As Double
        If endMs <= startMs Then Return 1
        If clock <= startMs Then Return 0
        If clock >= endMs Then Return 1
        Return (clock - startMs) / (endMs - startMs)
    End Function

    ''' <summary>
    ''' Only an explicit end strictly after an explicit start counts. Unlike EffectiveEnd, nothing
    ''' is inferred from neighbouring words.
    ''' </summary>
    Public Function FillEnd(word As LyricWord) As Long?
        If word Is Nothing OrElse Not word.StartMs.HasValue OrElse Not word.EndMs.HasValue OrElse word.EndMs.Value <= word.StartMs.Value Then Return Nothing
        Return word.EndMs.Value
    End Function

    ''' <summary>
    ''' The result is true only once the clock reaches the word's FillEnd. Words without a valid
    ''' explicit end, an out-of-range index, or a null place give False.
    ''' </summary>
    Public Function HasFinished(places As IList(Of WordPlace), index As Integer, clock As Long, mediaLengthMs As Long) As Boolean
        If places Is Nothing OrElse index < 0 OrElse index >= places.Count Then Return False
        Dim place As WordPlace = places(index)
        If place Is Nothing OrElse place.Word Is Nothing Then Return False
        Dim finish As Long? = FillEnd(place.Word)
        Return finish.HasValue AndAlso clock >= finish.Value
    End Function

    ''' <summary>
    ''' The word is matched by reference, not by text, and only the first place holding that
    ''' instance is checked. A word that is not present gives False.
    ''' </summary>
    Public Function WordHasFinished(places As IList(Of WordPlace), word As LyricWord, clock As Long, mediaLengthMs As Long) As Boolean
        If places Is Nothing OrElse word Is Nothing Then Return False
        For i As Integer = 0 To places.Count - 1
            If places(i)?.Word Is word Then Return HasFinished(places, i, clock, mediaLengthMs)
        Next
        Return False
    End Function

    ''' <summary>
    ''' The result is the largest start or end over all words. It is 0 for null or untimed input,
    ''' and negative values never beat the initial 0.
    ''' </summary>
    Public Function LastTimestamp(lines As IEnumerable(Of LyricLine)) As Long
        Dim last As Long = 0
        If lines Is Nothing Then Return 0
        For Each line As LyricLine In lines
            If line?.Words Is Nothing Then Continue For
            For Each w As LyricWord In line.Words
                If w Is Nothing Then Continue For
                If w.StartMs.HasValue AndAlso w.StartMs.Value > last Then last = w.StartMs.Value
                If w.EndMs.HasValue AndAlso w.EndMs.Value > last Then last = w.EndMs.Value
            Next
        Next
        Return last
    End Function

End Module
