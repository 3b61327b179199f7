' Finds an ffmpeg executable for MP4 export and writes lyric timing as a 1920x1080 Advanced
' SubStation Alpha (ASS) subtitle script. Find checks PATH, then the LORDETRO_FFMPEG variable,
' then fixed folders from the app directory upward, and returns a full path or Nothing.
' MissingMessage supplies the text to show when Find fails. AssWriter.Write turns project settings
' into one style, splits the timeline at each timed word's start and effective end, and emits one
' positioned Dialogue event per visible lyric line per segment. Timing lookups come from
' LyricTiming and colour normalisation from LyricColor, while the private helpers convert #RRGGBB
' colours to ASS byte order and escape text.
Option Strict On
Option Explicit On

Imports System.IO

Public Module FfmpegLocator

    ''' <summary>
    ''' Search order is PATH, then LORDETRO_FFMPEG, then folders around the app, so an ffmpeg on
    ''' PATH wins over the variable. Returns a full path, or Nothing when none is found.
    ''' </summary>
    Public Function Find() As String
        Dim pathHit = FindOnPath()
        If pathHit IsNot Nothing Then
            Return pathHit
        End If

        Dim env = Environment.GetEnvironmentVariable("LORDETRO_FFMPEG")
        If Not String.IsNullOrWhiteSpace(env) AndAlso File.Exists(env) Then
            Return Path.GetFullPath(env)
        End If

        ' Walks from the app base directory up through at most seven levels (the directory itself
        ' plus six parents) and checks four fixed layouts at each level; the first existing file
        ' wins.
        Dim dir = AppContext.BaseDirectory
        For i As Integer = 0 To 6
            Dim hit = FirstExisting(
                Path.Combine(dir, "ffmpeg.exe"),
                Path.Combine(dir, "tools", "ffmpeg.exe"),
                Path.Combine(dir, "tools", "ffmpeg", "bin", "ffmpeg.exe"),
                Path.Combine(dir, "ffmpeg", "bin", "ffmpeg.exe"))
            If hit IsNot Nothing Then
                Return hit
            End If

            ' Trailing separators are trimmed first because GetDirectoryName of "C:\app\" returns
            ' "C:\app" itself rather than its parent.
            Dim parent = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar))
            ' Stops when there is no parent, or when the parent equals the current folder, since
            ' the climb has then reached the top.
            If String.IsNullOrEmpty(parent) OrElse String.Equals(parent, dir, StringComparison.OrdinalIgnoreCase) Then
                Exit For
            End If
            dir = parent
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the user-facing text shown when Find returns Nothing; the folder it names is the
    ''' tools subfolder of the app base directory, which Find checks at the first level of its
    ''' upward walk.
    ''' </summary>
    Public Function MissingMessage() As String
        Dim toolsDir = Path.Combine(AppContext.BaseDirectory, "tools")
        Return "MP4 export needs ffmpeg, and it was not found on this PC." & Environment.NewLine & Environment.NewLine &
            "Saving a .ids project does not need ffmpeg. To export, install ffmpeg and either add it to PATH or place ffmpeg.exe in:" & Environment.NewLine &
            toolsDir & Environment.NewLine & Environment.NewLine &
            "You can also set the LORDETRO_FFMPEG environment variable to the full path of ffmpeg.exe." & Environment.NewLine & Environment.NewLine &
            "Download: https://ffmpeg.org/download.html" & Environment.NewLine &
            "Windows builds: https://www.gyan.dev/ffmpeg/builds/"
    End Function

    Private Function FindOnPath() As String
        Dim pathVar = Environment.GetEnvironmentVariable("PATH")
        If String.IsNullOrEmpty(pathVar) Then
            Return Nothing
        End If

        ' Splits on semicolons, the Windows PATH separator; spaces and quotes around an entry are
        ' stripped, and empty entries such as those from ";;" or a trailing ";" are skipped.
        For Each part In pathVar.Split(";"c)
            Dim folder = part.Trim().Trim(""""c)
            If folder.Length = 0 Then
                Continue For
            End If

            ' Any exception from a malformed entry while building or resolving the path is
            ' swallowed, so one bad entry only skips that folder instead of ending the search.
            Try
                Dim exe = Path.Combine(folder, "ffmpeg.exe")
                If File.Exists(exe) Then
                    Return Path.GetFullPath(exe)
                End If
            Catch
            End Try
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Checks candidates in the given order and returns the full path of the first one that exists,
    ''' or Nothing when none exists or the list is empty.
    ''' </summary>
    Private Function FirstExisting(ParamArray candidates As String()) As String
        For Each candidate In candidates
            If File.Exists(candidate) Then
                Return Path.GetFullPath(candidate)
            End If
        Next
        Return Nothing
    End Function

End Module

Public Module AssWriter

    ''' <summary>
    ''' Returns the number of timed words, meaning words with a StartMs whose text is non-empty
    ''' after escaping. The file is written even when that count is zero.
    ''' </summary>
    Public Function Write(path As String, lines As IList(Of LyricLine), mediaLengthMs As Long, settings As ProjectSettings, includeWatermark As Boolean) As Integer
        ' A missing settings object falls back to defaults, so the property reads below never
        ' dereference Nothing.
        Dim activeSettings = If(settings, New ProjectSettings())

        ' Font size is scaled against a 48-point baseline, clamped to 0.55–1.35, then applied to
        ' 54. ActiveFontSize 48 gives 54; 24 gives 0.5, which is clamped to 0.55, and CInt(29.7) =
        ' 30; 96 is clamped to 1.35 and gives CInt(72.9) = 73.
        Dim scale = activeSettings.ActiveFontSize / 48R
        If scale < 0.55 Then
            scale = 0.55
        End If
        If scale > 1.35 Then
            scale = 1.35
        End If
        Dim fontSize = CInt(54R * scale)
        Dim position As String = LyricColor.NormalizePosition(activeSettings.Position)
        ' The vertical offset is clamped to 0–240 pixels of the 1080 canvas before it is rounded
        ' to whole pixels.
        Dim verticalOffset As Double = activeSettings.VerticalOffset
        If verticalOffset < 0R Then
            verticalOffset = 0R
        End If
        If verticalOffset > 240R Then
            verticalOffset = 240R
        End If
        Dim offsetPx As Integer = CInt(verticalOffset)
        Dim fontName As String = SafeFont(activeSettings.FontFamily)
        Dim baseHex = LyricColor.Resolve(activeSettings.BaseColor, "#C9A6FF")
        Dim highHex = LyricColor.Resolve(activeSettings.HighlightColor, "#FFFFFF")
        Dim alignment = LyricColor.NormalizeAlign(activeSettings.Align)
        Dim highlightStyle = LyricColor.NormalizeStyle(activeSettings.HighlightStyle)
        Dim visibleLines = LyricColor.NormalizeVisibleLines(activeSettings.VisibleLines)

        ' Shadow is driven by the ShadowEnabled toggle; when off it
        ' resolves to zero.
        Dim shadowSize As Integer = 0
        If activeSettings.ShadowEnabled Then
            shadowSize = CInt(LyricColor.NormalizeShadowSize(activeSettings.ShadowSize))
        End If
        ' The shadow colour is resolved even with shadows off because it also fills the style's
        ' BackColour field; only the per-line \4c override depends on shadowSize.
        Dim shadowHex = LyricColor.Resolve(activeSettings.ShadowColor, "#000000")
        Dim shadowAss As String = AssColour(shadowHex, "00")

        ' ASS \an7, \an8 and \an9 are top-left, top-centre and top-right, so each event's \pos Y
        ' is the top of its line; X anchors at the left margin 80, the centre 960, or 1920 minus
        ' 80.
        Dim assAlignment As Integer = 7
        Dim assAnchorX As Integer = 80
        If alignment = "center" Then
            assAlignment = 8
            assAnchorX = 960
        ElseIf alignment = "right" Then
            assAlignment = 9
            assAnchorX = 1840
        End If

        ' Each stacked line moves down by font size plus 18 px, so a 54-point font gives a 72 px
        ' step.
        Dim lineGap As Integer = fontSize + 18

        Dim ass As New System.Text.StringBuilder()
        ass.AppendLine("[Script Info]")
        ass.AppendLine("ScriptType: v4.00+")
        ass.AppendLine("PlayResX: 1920")
        ass.AppendLine("PlayResY: 1080")
        ass.AppendLine("WrapStyle: 0")
        ass.AppendLine("ScaledBorderAndShadow: yes")
        ass.AppendLine()
        ass.AppendLine("[V4+ Styles]")
        ass.AppendLine(
            "Format: Name, Fontname, Fontsize, PrimaryColour, SecondaryColour, OutlineColour, BackColour, " &
            "Bold, Italic, Underline, StrikeOut, ScaleX, ScaleY, Spacing, Angle, BorderStyle, Outline, " &
            "Shadow, Alignment, MarginL, MarginR, MarginV, Encoding")
        ' ASS colours are &HAABBGGRR. The Words style carries the base colour as primary, bold on
        ' (-1), an outline of 3 and the shadow depth, while each Dialogue line overrides alignment
        ' and position.
        ass.AppendLine(
            "Style: Words," & fontName & "," & fontSize.ToString(Globalization.CultureInfo.InvariantCulture) & "," &
            AssColour(baseHex, "00") & ",&H000000FF,&H00000000," &
            shadowAss & ",-1,0,0,0,100,100,0,0,1,3," &
            shadowSize.ToString(Globalization.CultureInfo.InvariantCulture) & "," &
            assAlignment.ToString(Globalization.CultureInfo.InvariantCulture) & ",80,80,40,1")
        ' The watermark style is fixed at 32 points with top-centre alignment.
        ass.AppendLine(
            "Style: Brand," & fontName & ",32," &
            "&H007AC2E6,&H000000FF,&H00000000,&H64000000,-1,0,0,0,100,100,0,0,1,2,0,8,80,80,36,1")
        ass.AppendLine()
        ass.AppendLine("[Events]")
        ass.AppendLine("Format: Layer, Start, End, Style, Name, MarginL, MarginR, MarginV, Effect, Text")

        Dim places = LyricTiming.Places(lines)

        ' Counted up front because both the return value and the early exit depend on it.
        Dim timedWords = 0
        For Each place In places
            If place.Word IsNot Nothing AndAlso
               place.Word.StartMs IsNot Nothing AndAlso
               Escape(place.Word.Text).Length > 0 Then
                timedWords += 1
            End If
        Next

        ' The script ends at the larger of media length and the last timestamp. Anything under one
        ' second, such as a zero length, becomes one hour so the watermark and final segment still
        ' have a span.
        Dim assEnd = mediaLengthMs
        Dim lastTimestamp = LyricTiming.LastTimestamp(lines)
        If lastTimestamp > assEnd Then
            assEnd = lastTimestamp
        End If
        If assEnd < 1000 Then
            assEnd = 3600000
        End If

        If includeWatermark Then
            ' Layer 2 draws the watermark above the lyric events on layer 0, across the whole
            ' script.
            ass.AppendLine("Dialogue: 2," & TimeFormat.FormatAss(0) & "," & TimeFormat.FormatAss(assEnd) & ",Brand,,0,0,0,,lordeTro Karaoke")
        End If

        ' With no lines or no timed words, only the header and any watermark are written, as UTF-8
        ' without a byte-order mark.
        If lines Is Nothing OrElse lines.Count = 0 OrElse timedWords = 0 Then
            File.WriteAllText(path, ass.ToString(), New System.Text.UTF8Encoding(False))
            Return timedWords
        End If

        ' Each timed word's start and effective end becomes a cut point; the sorted set orders
        ' them and drops duplicates, so adjacent pairs form non-overlapping segments. Words at
        ' 1000–1500 and 1500–2200 with an end of 5000 give cuts 0, 1000, 1500, 2200 and 5000,
        ' which make four segments.
        Dim cuts = New SortedSet(Of Long)()
        cuts.Add(0)
        cuts.Add(assEnd)
        For index = 0 To places.Count - 1
            Dim word = places(index).Word
            If word Is Nothing OrElse word.StartMs Is Nothing Then
                Continue For
            End If
            cuts.Add(CLng(word.StartMs))
            cuts.Add(LyricTiming.EffectiveEnd(places, index, mediaLengthMs))
        Next

        Dim boundaries = cuts.ToList()

        Dim visibleHeight As Integer = Math.Min(visibleLines, lines.Count) * lineGap

        ' Holds the end of the last dynamic sweep emitted. Segments that begin inside it are
        ' already covered by that sweep's single event, so they are skipped.
        Dim emittedThrough As Long = -1
        For k = 0 To boundaries.Count - 2
            Dim segStart = boundaries(k)
            Dim segEnd = boundaries(k + 1)
            If segEnd <= segStart Then
                Continue For
            End If
            If segStart < emittedThrough Then
                Continue For
            End If

            ' A negative index means no word is active at segStart, so the focus line comes from
            ' FocusLine instead.
            Dim activeIndex = LyricTiming.WordIndexAt(places, segStart, mediaLengthMs)
            Dim focusWord As LyricWord = Nothing
            Dim focusLine As Integer = 0
            Dim sweepCs As Integer = 0

            If activeIndex >= 0 Then
                focusWord = places(activeIndex).Word
                focusLine = places(activeIndex).LineIndex

                ' Only the dynamic style can produce a sweep. When the segment lies inside the
                ' word's fill window, the event is widened to the whole window so one \kf tag
                ' animates the fill. sweepCs is in centiseconds, rounded half away from zero: a
                ' 1235 ms fill gives 124, and anything under 5 ms is raised to 1.
                Dim fillEnd = If(highlightStyle = "dynamic", LyricTiming.FillEnd(focusWord), Nothing)
                If fillEnd IsNot Nothing Then
                    Dim sweepStart = CLng(focusWord.StartMs)
                    Dim sweepEnd = CLng(fillEnd)
                    If segStart >= sweepStart AndAlso segStart < sweepEnd Then
                        segStart = sweepStart
                        segEnd = sweepEnd
                        emittedThrough = sweepEnd
                        sweepCs = CInt(Math.Round((sweepEnd - sweepStart) / 10R, MidpointRounding.AwayFromZero))
                        If sweepCs < 1 Then
                            sweepCs = 1
                        End If
                    End If
                End If
            Else
                focusLine = LyricTiming.FocusLine(lines, segStart, mediaLengthMs)
            End If

            If segEnd <= segStart Then
                Continue For
            End If

            Dim lastVisible = Math.Min(lines.Count - 1, focusLine + visibleLines - 1)
            Dim stackCount = Math.Max(1, lastVisible - focusLine + 1)
            Dim blockHeight = stackCount * lineGap
            ' This is the Y of the stack's first line; each later line adds lineGap.
            Dim stackTop = BlockTop(position, offsetPx, blockHeight, includeWatermark, visibleHeight)

            For li = focusLine To lastVisible
                Dim taggedLine = ColourLine(lines(li), places, segStart, mediaLengthMs, focusWord, baseHex, highHex, highlightStyle, sweepCs)
                ' A line with no printable words gets no event, but its slot still takes space
                ' because lineTop uses the line's offset from focusLine.
                If taggedLine.Length = 0 Then
                    Continue For
                End If

                Dim lineTop = stackTop + ((li - focusLine) * lineGap)
                ' \shad sets the shadow depth per event, and when the depth is non-zero \4c
                ' repeats the shadow colour.
                Dim shadowTag As String = If(shadowSize > 0, ShadowOverride(shadowHex), "")
                Dim textWithPosition = "{\an" & assAlignment.ToString(Globalization.CultureInfo.InvariantCulture) &
                    "\pos(" & assAnchorX.ToString(Globalization.CultureInfo.InvariantCulture) & "," &
                    lineTop.ToString(Globalization.CultureInfo.InvariantCulture) & ")" &
                    "\shad" & shadowSize.ToString(Globalization.CultureInfo.InvariantCulture) &
                    shadowTag & "}" & taggedLine
                ass.AppendLine(
                    "Dialogue: 0," & TimeFormat.FormatAss(segStart) & "," & TimeFormat.FormatAss(segEnd) &
                    ",Words,,0,0,0,," & textWithPosition)
            Next
        Next

        File.WriteAllText(path, ass.ToString(), New System.Text.UTF8Encoding(False))
        Return timedWords
    End Function

    ' Resolve the top Y for a bottom, center, or top anchored lyric stack.
    Private Function BlockTop(position As String, offset As Integer, blockHeight As Integer, includeWatermark As Boolean, pageHeight As Integer) As Integer
        ' Bottom anchoring is the default: the block ends 48 px above the canvas bottom and is
        ' raised by the offset, so offset 0 and a 144 px block give 888. Top anchoring starts at
        ' 48, or at 96 to clear the watermark, plus the offset. Center gives (1080 − 144) / 2 =
        ' 468 minus the offset. The result is clamped to 36–1000.
        Dim top As Integer = 1032 - offset - blockHeight

        If position = "top" Then
            top = (If(includeWatermark, 96, 48)) + offset
        ElseIf position = "center" Then
            top = CInt((1080 - blockHeight) / 2R) - offset
        End If

        If top < 36 Then
            top = 36
        End If
        If top > 1000 Then
            top = 1000
        End If

        Return top
    End Function

    ' Colour each word according to the active highlight style.
    Private Function ColourLine(line As LyricLine, places As IList(Of WordPlace), clock As Long, mediaLengthMs As Long,
                                active As LyricWord, baseHex As String, highHex As String,
                                styleName As String, sweepCs As Integer) As String
        ' A missing line or word list yields an empty string, which Write treats as nothing to
        ' draw.
        If line Is Nothing OrElse line.Words Is Nothing Then
            Return ""
        End If

        Dim baseTag = ColourTag(baseHex)
        Dim highTag = ColourTag(highHex)
        Dim baseBgr = Bgr(baseHex)
        Dim highBgr = Bgr(highHex)
        Dim parts As New List(Of String)()

        For Each word In line.Words
            If word Is Nothing Then
                Continue For
            End If
            Dim t = Escape(word.Text)
            If t.Length = 0 Then
                Continue For
            End If

            ' During a sweep, the active word takes the base colour as secondary and the highlight
            ' as primary, so \kf fills it from base to highlight over sweepCs. Other words get
            ' equal colours with \k0: the highlight if they have finished, otherwise the base.
            ' Without a sweep, finished words use the highlight tag and the rest use the base tag.
            If styleName = "dynamic" Then
                Dim isDone = (word IsNot active AndAlso LyricTiming.WordHasFinished(places, word, clock, mediaLengthMs))
                If sweepCs > 0 AndAlso word Is active Then
                    parts.Add("{\2c&H" & baseBgr & "&\1c&H" & highBgr & "&\kf" &
                        sweepCs.ToString(Globalization.CultureInfo.InvariantCulture) & "}" & t)
                ElseIf sweepCs > 0 Then
                    Dim fillColor = If(isDone, highBgr, baseBgr)
                    parts.Add("{\1c&H" & fillColor & "&\2c&H" & fillColor & "&\k0}" & t)
                Else
                    parts.Add((If(isDone, highTag, baseTag)) & t)
                End If
            Else
                ' static: whole line in the highlight colour;
                ' scroll (default): active word highlighted, rest in the base colour
                Dim colored = If(styleName = "static" OrElse word Is active, highTag, baseTag)
                parts.Add(colored & t)
            End If
        Next

        ' Words are rejoined with single spaces, so the original spacing between words is not
        ' kept.
        Return String.Join(" ", parts)
    End Function

    ''' <summary>
    ''' Reorders #RRGGBB into the BBGGRR byte order that ASS uses, so "#C9A6FF" becomes "FFA6C9". A
    ''' colour that does not normalise to seven characters becomes white.
    ''' </summary>
    Private Function Bgr(hex As String) As String
        Dim c = LyricColor.Normalize(hex)
        If c.Length <> 7 Then
            c = "#FFFFFF"
        End If

        Return c.Substring(5, 2) & c.Substring(3, 2) & c.Substring(1, 2)
    End Function

    ''' <summary>
    ''' \4c sets the shadow (back) colour in BGR order; a bad colour falls back to black rather than
    ''' white.
    ''' </summary>
    Private Function ShadowOverride(hex As String) As String
        Dim c = LyricColor.Normalize(hex)
        If c.Length <> 7 Then
            c = "#000000"
        End If

        Dim r = c.Substring(1, 2)
        Dim g = c.Substring(3, 2)
        Dim b = c.Substring(5, 2)

        Return "\4c&H" & b & g & r & "&"
    End Function

    Private Function ColourTag(hex As String) As String
        Dim c = LyricColor.Normalize(hex)
        If c.Length <> 7 Then
            c = "#FFFFFF"
        End If

        Dim r = c.Substring(1, 2)
        Dim g = c.Substring(3, 2)
        Dim b = c.Substring(5, 2)

        ' \1a&H00& sets full opacity on the primary colour set alongside it.
        Return "{\1c&H" & b & g & r & "&\1a&H00&}"
    End Function

    ''' <summary>
    ''' Prefixes the two-digit alpha, so "#C9A6FF" with "00" gives "&amp;H00FFA6C9&amp;".
    ''' </summary>
    Private Function AssColour(hex As String, alpha As String) As String
        Dim c = LyricColor.Normalize(hex)
        If c.Length <> 7 Then
            c = "#FFFFFF"
        End If

        Dim r = c.Substring(1, 2)
        Dim g = c.Substring(3, 2)
        Dim b = c.Substring(5, 2)

        Return "&H" & alpha & b & g & r & "&"
    End Function

    ''' <summary>
    ''' Commas would split the comma-separated Style fields and braces would open override blocks,
    ''' so commas become spaces and braces are removed; a null or blank name falls back to Arial.
    ''' </summary>
    Private Function SafeFont(name As String) As String
        Dim result = If(name, "Arial")
        result = result.Replace(",", " ").Replace("{", "").Replace("}", "").Trim()
        If result.Length = 0 Then
            Return "Arial"
        End If

        Return result
    End Function

    ''' <summary>
    ''' Blank text becomes empty, which callers use to skip the word. Line breaks become spaces.
    ''' Backslashes are doubled before braces are escaped, because otherwise the backslashes added
    ''' for the braces would be doubled too.
    ''' </summary>
    Private Function Escape(text As String) As String
        If String.IsNullOrWhiteSpace(text) Then
            Return ""
        End If

        Dim value = text.Replace(vbCr, " ").Replace(vbLf, " ").Trim()
        value = value.Replace("\", "\\")
        value = value.Replace("{", "\{").Replace("}", "\}")
        Return value
    End Function

End Module
