' Converts between millisecond counts and text for player display, ASS subtitles and typed time
' fields. Format shows hours only from one hour upward, while FormatAss always shows hours and
' rounds to centiseconds. TryParse accepts an "ms" suffix, colon forms or a bare integer of
' milliseconds, and treats blank input or a dash as no value. Everything uses the invariant
' culture, so output and parsing do not depend on system locale. Negative values are clamped to
' zero when formatting and rejected when parsing.
Imports System.Globalization
''' <summary>
''' Parsing and formatting de temps, partagés par tous les formats de sous-titres,
''' l'UI du fichier FC et les champs temps temps-réel.
''' </summary>
Public Module TimeFormat

    ''' <summary>Affichage lecteur : <c>M:SS.mmm</c>, <c>H:MM:SS.mmm</c> à partir d&apos;1 h. « - » si aucune valeur.</summary>
    Public Function Format(value As Long?) As String
        ' The "-" written for no value is read back as empty by TryParse.
        Return If(value.HasValue, Format(value.Value), "-")
    End Function

    Public Function Format(ms As Long) As String
        If ms < 0 Then ms = 0
        Dim span As TimeSpan = TimeSpan.FromMilliseconds(ms)
        ' Hours come from TotalHours, so times beyond a day keep counting hours instead of
        ' wrapping into days. For example, 3723456 gives "1:02:03.456".
        Dim hours As Integer = CInt(Math.Floor(span.TotalHours))
        If hours > 0 Then
            Return String.Format(CultureInfo.InvariantCulture, "{0}:{1:00}:{2:00}.{3:000}", hours, span.Minutes, span.Seconds, span.Milliseconds)
        Else
            ' Below one hour the minutes are not padded: 65000 gives "1:05.000".
            Dim minutes As Integer = CInt(Math.Floor(span.TotalMinutes))
            Return String.Format(CultureInfo.InvariantCulture, "{0}:{1:00}.{2:000}", minutes, span.Seconds, span.Milliseconds)
        End If
    End Function

    ''' <summary>Format ASS : <c>H:MM:SS.cs</c> (centièmes), toujours.</summary>
    Public Function FormatAss(ms As Long) As String
        If ms < 0 Then ms = 0
        ' Rounding to centiseconds happens before splitting into fields, so carries propagate. For
        ' example, 59995 rounds to 6000 cs and gives "0:01:00.00".
        Dim cs As Long = CLng(Math.Round(ms / 10.0, MidpointRounding.AwayFromZero))
        Dim fraction As Integer = CInt(cs Mod 100)
        Dim secondsTotal As Long = cs \ 100
        Dim seconds As Integer = CInt(secondsTotal Mod 60)
        Dim minutesTotal As Long = secondsTotal \ 60
        Dim minutes As Integer = CInt(minutesTotal Mod 60)
        Dim hours As Integer = CInt(minutesTotal \ 60)
        Return String.Format(CultureInfo.InvariantCulture, "{0}:{1:00}:{2:00}.{3:00}", hours, minutes, seconds, fraction)
    End Function

    ''' <summary>
    ''' Parse un texte de temps (<c>S</c>, <c>M:SS.mmm</c>, <c>H:MM:SS.mmm</c>, avec « , » admis comme séparateur décimal). Une saisie 
    ''' vide → <paramref name="result"/> = Nothing, valeur attendue sur la réinitialisation d&apos;une case. Signale un échec
    ''' uniquement sur saisie manifestement invalide.
    ''' </summary>
    Public Function TryParse(text As String, ByRef result As Long?) As Boolean
        ' The result is cleared first, so every False path leaves it Nothing.
        result = Nothing
        If text Is Nothing Then Return True
        Dim value As String = text.Trim()
        ' An empty value, "-", or the em dash all succeed with no value.
        If value.Length = 0 OrElse value = "-" OrElse value = "—" Then Return True
        ' Commas become dots before any parsing, so "1:02,5" is read as 62500.
        Dim normalized As String = value.Replace(","c, "."c)
        ' The "ms" form takes whole milliseconds only: "250 ms" gives 250, but "1.5ms" fails.
        If normalized.EndsWith("ms", StringComparison.OrdinalIgnoreCase) Then
            Dim msPart As String = normalized.Substring(0, normalized.Length - 2).Trim()
            Dim ms As Long
            If Long.TryParse(msPart, NumberStyles.Integer, CultureInfo.InvariantCulture, ms) AndAlso ms >= 0 Then
                result = ms
                Return True
            End If
            Return False
        End If
        ' Two parts mean M:SS and three mean H:MM:SS, and the seconds may be fractional. Fields
        ' are not capped at 59, so "1:75" gives 135000.
        If normalized.Contains(":"c) Then
            Dim parts() As String = normalized.Split(":"c)
            Dim hours As Integer = 0
            Dim minutes As Integer
            Dim seconds As Double
            If parts.Length = 2 Then
                If Not Integer.TryParse(parts(0), NumberStyles.Integer, CultureInfo.InvariantCulture, minutes) Then Return False
                If Not Double.TryParse(parts(1), NumberStyles.Float, CultureInfo.InvariantCulture, seconds) Then Return False
            ElseIf parts.Length = 3 Then
                If Not Integer.TryParse(parts(0), NumberStyles.Integer, CultureInfo.InvariantCulture, hours) Then Return False
                If Not Integer.TryParse(parts(1), NumberStyles.Integer, CultureInfo.InvariantCulture, minutes) Then Return False
                If Not Double.TryParse(parts(2), NumberStyles.Float, CultureInfo.InvariantCulture, seconds) Then Return False
            Else
                Return False
            End If
            If hours < 0 OrElse minutes < 0 OrElse seconds < 0 Then Return False
            ' For example, "1:02:03.5" gives (3600 + 120 + 3.5) × 1000 = 3723500.
            result = CLng(Math.Round((hours * 3600.0 + minutes * 60.0 + seconds) * 1000.0, MidpointRounding.AwayFromZero))
            Return True
        End If
        Dim bareMs As Long
        ' Without a colon or suffix, the text is read as whole milliseconds: "1500" gives 1500,
        ' while "1.5" fails.
        If Long.TryParse(normalized, NumberStyles.Integer, CultureInfo.InvariantCulture, bareMs) AndAlso bareMs >= 0 Then
            result = bareMs
            Return True
        End If
        Return False
    End Function

End Module
