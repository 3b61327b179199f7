' Runs a fixed sequence of self-checks against the app's time formatting, serial keys, project
' storage, ASS subtitle writing, lyric alignment and export argument building, then confirms that
' LibVLC can be created. Each Check routine builds its own inputs, calls the real code and throws
' InvalidOperationException on the first mismatch, so one failure stops every later check. Each
' passing check appends a short tag to a shared StringBuilder. Run writes "OK" plus those tags to
' LogPath, or the exception text instead, and returns 0 or 1. Several checks write scratch files
' under the temp folder and read them back.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Headless checks of the serial key, time formatting, project files,
''' subtitle writing, lyric alignment and export arguments.
''' </summary>
Public Module SelfCheck

    ''' <summary>The log written by <see cref="Run"/>.</summary>
    Public ReadOnly Property LogPath As String
        Get
            ' The name is fixed inside the user temp folder, so each run overwrites the previous
            ' log.
            Return Path.Combine(Path.GetTempPath(), "lordetro-karaoke-selfcheck.txt")
        End Get
    End Property

    ''' <summary>Executes every check and records the result.</summary>
    ''' <returns>Zero when every check passes, otherwise one.</returns>
    Public Function Run() As Integer
        ' The Try covers every check, so any exception thrown by a check or by the code under test
        ' becomes exit code 1, with its full text in the log.
        Try
            Dim report As New StringBuilder()
            ' Order only decides the order of tags in the log, but a throw in any check skips all
            ' later ones.
            CheckTimes(report)
            CheckSerial(report)
            CheckProject(report)
            CheckAss(report)
            CheckAlign(report)
            CheckExportArguments(report)
            ' LibVLC is touched last, after the pure-logic checks, so a native-library failure is
            ' reported only once everything else has passed. Creating and disposing one instance
            ' with --quiet is the whole check.
            LibVLCSharp.Shared.Core.Initialize(Nothing)
            Using vlc As New LibVLCSharp.Shared.LibVLC("--quiet")
                report.AppendLine("libvlc-ok")
            End Using
            ' The report is written only on success. On failure the log holds just the exception,
            ' not the tags of checks that had already passed.
            File.WriteAllText(LogPath, "OK" & Environment.NewLine & report.ToString())
            Return 0
        Catch ex As Exception
            ' Plain exception text, with no "OK" header, marks a failed run.
            File.WriteAllText(LogPath, ex.ToString())
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Format renders milliseconds as minutes:seconds.milliseconds, so 65250 is 65 seconds and 250
    ''' ms, giving "1:05.250". TryParse must invert that, treat blank input as a successful clear to
    ''' Nothing, and reject text.
    ''' </summary>
    Private Sub CheckTimes(report As StringBuilder)
        AssertEqual("0:00.000", TimeFormat.Format(0), "zero")
        AssertEqual("0:01.250", TimeFormat.Format(1250), "1250")
        AssertEqual("1:05.250", TimeFormat.Format(65250), "65250")
        ' The value is nullable so the blank case can prove that TryParse reports success while
        ' leaving no value.
        Dim ms As Long? = Nothing
        If Not TimeFormat.TryParse("1:05.250", ms) OrElse Not ms.HasValue OrElse ms.Value <> 65250 Then
            Throw New InvalidOperationException("Clock parse failed.")
        End If
        If Not TimeFormat.TryParse("", ms) OrElse ms.HasValue Then
            Throw New InvalidOperationException("Blank time should clear.")
        End If
        If TimeFormat.TryParse("nope", ms) Then
            Throw New InvalidOperationException("Invalid time was accepted.")
        End If
        ' ASS times carry hours and centiseconds, so 1250 ms becomes 1.25 seconds, written
        ' "0:00:01.25".
        If TimeFormat.FormatAss(1250) <> "0:00:01.25" Then
            Throw New InvalidOperationException("ASS time was " & TimeFormat.FormatAss(1250))
        End If
        report.AppendLine("times-ok")
    End Sub

    ''' <summary>
    ''' Keys must be 24 characters long, carry a creation date, and expire six months later, with
    ''' the final day still counting as valid.
    ''' </summary>
    Private Sub CheckSerial(report As StringBuilder)
        Dim key = SerialKey.Create()
        Dim createdAt As Date
        Dim expiresAt As Date
        If key.Length <> 24 OrElse Not SerialKey.IsValid(key) OrElse Not SerialKey.TryRead(key, createdAt, expiresAt) Then
            Throw New InvalidOperationException("A new serial key did not verify.")
        End If
        ' Both dates are compared by day only, so the time of day when Create ran has no effect.
        If createdAt.Date <> Date.Today OrElse expiresAt.Date <> Date.Today.AddMonths(6) Then
            Throw New InvalidOperationException("The key was not valid for 6 months from its creation date.")
        End If
        ' IsValid must ignore a hyphen inserted after the fourth character, so keys typed in
        ' groups still pass.
        If Not SerialKey.IsValid(key.Substring(0, 4) & "-" & key.Substring(4)) Then
            Throw New InvalidOperationException("A spaced serial key was rejected.")
        End If
        ' This key was created exactly six months ago, so today is its expiry date, which must
        ' still count as valid and not expired.
        Dim lastDay = SerialKey.Create(Date.Today.AddMonths(-6))
        If Not SerialKey.IsValid(lastDay) OrElse SerialKey.IsExpired(lastDay) Then
            Throw New InvalidOperationException("A key was rejected on its last valid day.")
        End If
        ' This key is one day older than the last-day key, so it must be both invalid and reported
        ' as expired.
        Dim expired = SerialKey.Create(Date.Today.AddMonths(-6).AddDays(-1))
        If SerialKey.IsValid(expired) OrElse Not SerialKey.IsExpired(expired) Then
            Throw New InvalidOperationException("An expired key was accepted.")
        End If
        ' Only the final character changes, so length and format stay right and only the signature
        ' check can reject the key.
        Dim forged = key.Substring(0, 23) & If(key.Chars(23) = "A"c, "B"c, "A"c)
        ' Replacing the first four characters must not make IsExpired report expiry. A short word,
        ' or a 24-character run of one letter, must fail IsValid.
        If SerialKey.IsValid(forged) OrElse SerialKey.IsExpired("2222" & key.Substring(4)) OrElse
           SerialKey.IsValid("HELLO") OrElse SerialKey.IsValid("AAAAAAAAAAAAAAAAAAAAAAAA") Then
            Throw New InvalidOperationException("A serial key was accepted without the signature.")
        End If
        report.AppendLine("serial-ok")
    End Sub

    ''' <summary>
    ''' Saves a version 4 project with non-default settings and reads it back. It then loads
    ''' handwritten version 1, 2 and 3 files to check upgrades and defaults. The media paths point
    ''' at a folder that is not expected to exist, so Save and Load must not depend on the media
    ''' files.
    ''' </summary>
    Private Sub CheckProject(report As StringBuilder)
        Dim folder = Path.Combine(Path.GetTempPath(), "lordetro-karaoke-check")
        Directory.CreateDirectory(folder)
        Dim projectPath = Path.Combine(folder, "song.ids")
        ' The colour is lower case on purpose, because the load must return it upper-cased as
        ' "#FF4D6A".
        Dim firstLine As New LyricLine() With {.Color = "#ff4d6a"}
        firstLine.Words.Add(New LyricWord() With {.Text = "Line", .StartMs = 1000, .EndMs = 1600})
        firstLine.Words.Add(New LyricWord() With {.Text = "one", .StartMs = 1600, .EndMs = 2000})
        Dim secondLine As New LyricLine()
        ' The first word of the second line has a start but no end, and its last word has no times
        ' at all. Loading must keep the missing end as Nothing.
        secondLine.Words.Add(New LyricWord() With {.Text = "Line", .StartMs = 2000})
        secondLine.Words.Add(New LyricWord() With {.Text = "two"})
        Dim lines As New List(Of LyricLine) From {firstLine, secondLine}
        ProjectStore.Save(projectPath, "D:\missing\video.mp4", "D:\missing\song.mp3", "audio", New ProjectSettings() With {
            .ActiveFontSize = 52,
            .FontFamily = "Georgia",
            .BaseColor = "#C9A6FF",
            .HighlightColor = "#FFFFFF",
            .Position = "top",
            .VerticalOffset = 24,
            .Align = "right",
            .HighlightStyle = "static",
            .VisibleLines = 3,
            .ShadowEnabled = True,
            .ShadowSize = 12,
            .ShadowColor = "#FF4D6A"}, lines)
        Dim project = ProjectStore.Load(projectPath)
        ' Save writes version 4, and Load must report it unchanged.
        If project.Version <> 4 Then Throw New InvalidOperationException("Version was not kept.")
        If project.MediaKind <> "audio" Then Throw New InvalidOperationException("Media kind was not stored.")
        If project.Lines.Count <> 2 Then Throw New InvalidOperationException("Line count changed.")
        If project.Lines(0).Words.Count <> 2 OrElse
           project.Lines(0).Words(0).StartMs <> 1000 Then
            Throw New InvalidOperationException("Word start changed.")
        End If
        If project.Lines(0).Words(1).EndMs <> 2000 Then
            Throw New InvalidOperationException("Word end changed.")
        End If
        If project.Lines(0).Color <> "#FF4D6A" Then
            Throw New InvalidOperationException("Line colour was " & project.Lines(0).Color)
        End If
        If project.Lines(1).Words(1).EndMs IsNot Nothing Then
            Throw New InvalidOperationException("Missing word end was stored.")
        End If
        If project.Settings.ActiveFontSize <> 52 Then
            Throw New InvalidOperationException("Font size changed.")
        End If
        If project.Settings.FontFamily <> "Georgia" Then
            Throw New InvalidOperationException("Font family changed.")
        End If
        If project.Settings.BaseColor <> "#C9A6FF" OrElse project.Settings.HighlightColor <> "#FFFFFF" Then
            Throw New InvalidOperationException("Word colours changed.")
        End If
        If project.Settings.Position <> "top" OrElse project.Settings.VerticalOffset <> 24 Then
            Throw New InvalidOperationException("Position changed.")
        End If
        If project.Settings.Align <> "right" OrElse project.Settings.HighlightStyle <> "static" OrElse
           project.Settings.VisibleLines <> 3 Then
            Throw New InvalidOperationException("Lyric layout settings changed.")
        End If
        If Not project.Settings.ShadowEnabled OrElse project.Settings.ShadowSize <> 12 OrElse
           project.Settings.ShadowColor <> "#FF4D6A" Then
            Throw New InvalidOperationException("Shadow settings changed.")
        End If
        If Not project.VideoPath.EndsWith("video.mp4", StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("Video path changed.")
        End If
        If Not project.AudioPath.EndsWith("song.mp3", StringComparison.OrdinalIgnoreCase) Then
            Throw New InvalidOperationException("Audio path changed.")
        End If

        ' Version 1 stored times per line, with no mediaKind and few settings. Loading must assume
        ' video, wrap each line's text in a single word at the line's start, and fill in the
        ' appearance and layout defaults.
        Dim legacyPath = Path.Combine(folder, "legacy.ids")
        File.WriteAllText(legacyPath, "{""version"":1,""videoPath"":""D:\\missing\\clip.mp4"",""settings"":{""fontFamily"":""Segoe UI"",""activeFontSize"":40},""lines"":[{""text"":""Old"",""startMs"":10}]}")
        Dim legacy = ProjectStore.Load(legacyPath)
        If legacy.Version <> 1 OrElse legacy.MediaKind <> "video" Then
            Throw New InvalidOperationException("Version 1 project was not read as video.")
        End If
        ' An absent line colour loads as an empty string, not Nothing.
        If legacy.Lines.Count <> 1 OrElse legacy.Lines(0).StartMs <> 10 OrElse legacy.Lines(0).Color <> "" Then
            Throw New InvalidOperationException("Version 1 lyrics changed.")
        End If
        If legacy.Lines(0).Words Is Nothing OrElse legacy.Lines(0).Words.Count <> 1 OrElse
           legacy.Lines(0).Words(0).StartMs <> 10 Then
            Throw New InvalidOperationException("Version 1 line was not opened as a word.")
        End If
        If legacy.Settings.Position <> "bottom" OrElse legacy.Settings.HighlightColor <> "#FFFFFF" OrElse
           legacy.Settings.BaseColor <> "#C9A6FF" Then
            Throw New InvalidOperationException("Version 1 appearance defaults were not applied.")
        End If
        If legacy.Settings.Align <> "left" OrElse legacy.Settings.HighlightStyle <> "scroll" OrElse
           legacy.Settings.VisibleLines <> 2 OrElse legacy.Settings.ShadowEnabled OrElse
           legacy.Settings.ShadowColor <> "#000000" Then
            Throw New InvalidOperationException("Version 1 layout defaults were not applied.")
        End If

        Dim intermediatePath = Path.Combine(folder, "version2.ids")
        ' This version 2 line has start 0 and end 1000 but no words, and the file holds a single
        ' defaultColor. Load must split "Hello world" into two words, with the second starting at
        ' 500 for this input. It must also map defaultColor to the highlight colour, while base
        ' takes its default.
        File.WriteAllText(intermediatePath, "{""version"":2,""mediaKind"":""video"",""videoPath"":""D:\\missing\\clip.mp4"",""settings"":{""fontFamily"":""Arial"",""activeFontSize"":48,""defaultColor"":""#E6C27A"",""position"":""bottom""},""lines"":[{""text"":""Hello world"",""startMs"":0,""endMs"":1000}]}")
        Dim intermediate = ProjectStore.Load(intermediatePath)
        If intermediate.Lines(0).Words.Count <> 2 OrElse intermediate.Lines(0).Words(0).StartMs <> 0 OrElse
           intermediate.Lines(0).Words(1).StartMs <> 500 Then
            Throw New InvalidOperationException("Version 2 line was not split into words.")
        End If
        If intermediate.Settings.HighlightColor <> "#E6C27A" OrElse intermediate.Settings.BaseColor <> "#C9A6FF" Then
            ' The message includes all three colours, so a mapping mistake is visible in the log.
            Throw New InvalidOperationException("Version 2 colours were not mapped. highlight=" & intermediate.Settings.HighlightColor & " base=" & intermediate.Settings.BaseColor & " default=" & intermediate.Settings.DefaultColor)
        End If

        Dim audioProjectPath = Path.Combine(folder, "version3.ids")
        ' Version 3 already stores words, so their times must survive. Only the newer layout
        ' settings are missing and must take defaults, while the stored "center" position stays.
        File.WriteAllText(audioProjectPath, "{""version"":3,""mediaKind"":""audio"",""audioPath"":""D:\\missing\\song.mp3"",""settings"":{""baseColor"":""#C9A6FF"",""highlightColor"":""#FFFFFF"",""position"":""center""},""lines"":[{""text"":""Hi"",""words"":[{""text"":""Hi"",""startMs"":5,""endMs"":9}]}]}")
        Dim audio = ProjectStore.Load(audioProjectPath)
        If audio.Version <> 3 OrElse audio.Lines(0).Words(0).StartMs <> 5 OrElse audio.Lines(0).Words(0).EndMs <> 9 Then
            Throw New InvalidOperationException("Version 3 words were not kept.")
        End If
        If audio.Settings.Align <> "left" OrElse audio.Settings.HighlightStyle <> "scroll" OrElse
           audio.Settings.VisibleLines <> 2 OrElse audio.Settings.ShadowEnabled OrElse
           audio.Settings.ShadowColor <> "#000000" OrElse audio.Settings.Position <> "center" Then
            Throw New InvalidOperationException("Version 3 layout defaults were not applied.")
        End If

        Dim dynamicPath = Path.Combine(folder, "dynamic.ids")
        ' Only HighlightStyle is set here, which proves that "dynamic" round-trips. The other
        ' settings take whatever ProjectSettings defaults to.
        ProjectStore.Save(dynamicPath, "D:\missing\video.mp4", "", "video", New ProjectSettings() With {.HighlightStyle = "dynamic"}, lines)
        Dim dynamic = ProjectStore.Load(dynamicPath)
        If dynamic.Settings.HighlightStyle <> "dynamic" Then
            Throw New InvalidOperationException("Dynamic colour was not stored.")
        End If
        report.AppendLine("project-ok")
    End Sub

    ''' <summary>
    ''' Writes three ASS files from the same two lines, one per highlight style, and a fourth from
    ''' lines with uneven word timing, then checks the output text for override tags. ASS colours
    ''' are written &amp;HBBGGRR&amp;, so the #C9A6FF base appears as &amp;HFFA6C9&amp; and #FF4D6A
    ''' appears as &amp;H6A4DFF&amp;.
    ''' </summary>
    Private Sub CheckAss(report As StringBuilder)
        Dim firstLine As New LyricLine()
        firstLine.Words.Add(New LyricWord() With {.Text = "Hello", .StartMs = 0, .EndMs = 800})
        ' Braces open override blocks in ASS, so the writer must escape this word as \{world\}.
        firstLine.Words.Add(New LyricWord() With {.Text = "{world}", .StartMs = 800, .EndMs = 1500})
        Dim secondLine As New LyricLine()
        secondLine.Words.Add(New LyricWord() With {.Text = "Next", .StartMs = 1500, .EndMs = 2200})
        Dim lines As New List(Of LyricLine) From {firstLine, secondLine}
        Dim assPath = Path.Combine(Path.GetTempPath(), "lordetro-karaoke-check.ass")
        ' 4000 is passed as the media length, and the final True turns the watermark on. The
        ' return value is the number of words written, three here.
        Dim words = AssWriter.Write(assPath, lines, 4000, New ProjectSettings() With {
            .FontFamily = "Georgia",
            .ActiveFontSize = 48,
            .BaseColor = "#C9A6FF",
            .HighlightColor = "#FFFFFF",
            .Position = "bottom"}, True)
        If words <> 3 Then Throw New InvalidOperationException("ASS cue count was " & words.ToString())
        Dim ass = File.ReadAllText(assPath)
        If Not ass.Contains("Dialogue:") Then Throw New InvalidOperationException("ASS has no dialogue.")
        If Not ass.Contains("\{world\}") Then Throw New InvalidOperationException("ASS text was not escaped.")
        ' With only font, colours and a bottom position set, the defaults must give left anchoring
        ' (\an7), no shadow, and the scroll style, which changes colour per word without \kf
        ' sweeps.
        If Not ass.Contains("\an7\pos(") Then Throw New InvalidOperationException("ASS lyrics are not left aligned.")
        If Not ass.Contains("\shad0") Then Throw New InvalidOperationException("ASS shadow was not off.")
        If Not ass.Contains("Georgia") Then Throw New InvalidOperationException("ASS is missing the font.")
        If ass.Contains("\kf") OrElse ass.Contains("\k0") Then
            Throw New InvalidOperationException("Scroll colour used a dynamic fill.")
        End If
        If Not ass.Contains("\1c&HFFFFFF&") OrElse Not ass.Contains("\1c&HFFA6C9&") Then
            Throw New InvalidOperationException("ASS is missing the base or highlight colour.")
        End If
        If Not ass.Contains("lordeTro Karaoke") Then Throw New InvalidOperationException("ASS is missing the watermark.")

        Dim styledPath = Path.Combine(Path.GetTempPath(), "lordetro-karaoke-styled.ass")
        ' Same lines, but with right alignment, static highlight, one visible line, a coloured
        ' shadow, and the watermark flag False.
        AssWriter.Write(styledPath, lines, 4000, New ProjectSettings() With {
            .FontFamily = "Georgia",
            .ActiveFontSize = 48,
            .BaseColor = "#C9A6FF",
            .HighlightColor = "#FFFFFF",
            .Position = "bottom",
            .Align = "right",
            .HighlightStyle = "static",
            .VisibleLines = 1,
            .ShadowEnabled = True,
            .ShadowSize = 12,
            .ShadowColor = "#FF4D6A"}, False)
        Dim styled = File.ReadAllText(styledPath)
        ' \an9 anchors the text at its top right corner, placed at x 1840 for this output.
        If Not styled.Contains("\an9\pos(1840,") Then Throw New InvalidOperationException("ASS lyrics are not right aligned.")
        If Not styled.Contains("\shad12") Then Throw New InvalidOperationException("ASS shadow size was not applied.")
        If Not styled.Contains("\4c&H6A4DFF&") Then Throw New InvalidOperationException("ASS shadow colour was not applied.")
        ' The static style fills every word with the highlight colour and never uses the base
        ' colour.
        If Not styled.Contains("\1c&HFFFFFF&") Then Throw New InvalidOperationException("Static colour did not fill the highlight colour.")
        If styled.Contains("\1c&HFFA6C9&") Then Throw New InvalidOperationException("Static colour still used the base colour.")
        If styled.Contains("\kf") OrElse styled.Contains("\k0") Then Throw New InvalidOperationException("Static colour used a dynamic fill.")
        If styled.Contains("lordeTro Karaoke") Then Throw New InvalidOperationException("The watermark was burned in when it was turned off.")

        Dim dynamicPath = Path.Combine(Path.GetTempPath(), "lordetro-karaoke-dynamic.ass")
        AssWriter.Write(dynamicPath, lines, 4000, New ProjectSettings() With {
            .FontFamily = "Georgia",
            .ActiveFontSize = 48,
            .BaseColor = "#C9A6FF",
            .HighlightColor = "#FFFFFF",
            .HighlightStyle = "dynamic"}, False)
        Dim dynamic = File.ReadAllText(dynamicPath)
        ' In ASS karaoke, \kf sweeps from the secondary (\2c) colour to the primary (\1c) colour
        ' over a time given in centiseconds. So Hello (0 to 800 ms) gives \kf80, and {world} (800
        ' to 1500 ms) gives \kf70.
        If Not dynamic.Contains("\kf80") OrElse Not dynamic.Contains("\kf70") Then Throw New InvalidOperationException("Dynamic colour did not sweep the current word.")
        If Not dynamic.Contains("\1c&HFFFFFF&") OrElse Not dynamic.Contains("\2c&HFFA6C9&") Then Throw New InvalidOperationException("Dynamic colour is missing the highlight or base colour.")
        ' While Hello fills, the not-yet-sung word is pinned to the base colour in both slots with
        ' \k0, so it cannot change before its own event.
        If Not dynamic.Contains("{\2c&HFFA6C9&\1c&HFFFFFF&\kf80}Hello {\1c&HFFA6C9&\2c&HFFA6C9&\k0}\{world\}") Then
            Throw New InvalidOperationException("Dynamic colour filled a word that has not been sung.")
        End If
        ' In the next event the finished word carries the highlight colour in both slots with \k0,
        ' so it stays lit while {world} sweeps.
        If Not dynamic.Contains("{\1c&HFFFFFF&\2c&HFFFFFF&\k0}Hello {\2c&HFFA6C9&\1c&HFFFFFF&\kf70}") Then Throw New InvalidOperationException("A sung word did not stay in the highlight colour.")
        ' SungFraction(start, end, position) must give elapsed time over word length. 200 of 2000
        ' ms is 0.1, while 200 of 400 ms is 0.5, so shorter words fill faster.
        If Math.Abs(LyricTiming.SungFraction(0, 2000, 200) - 0.1) > 0.0000001 Then
            Throw New InvalidOperationException("The fill did not follow the word length.")
        End If
        If LyricTiming.SungFraction(0, 2000, 200) >= LyricTiming.SungFraction(0, 400, 200) Then
            Throw New InvalidOperationException("A shorter word did not fill faster.")
        End If

        ' Slow ends half a second before Fast starts, and Open has a start but no end, with the
        ' next line starting at 4000. These gaps catch fills that end at the next word's start
        ' instead of the word's own end.
        Dim pacedLine As New LyricLine()
        pacedLine.Words.Add(New LyricWord() With {.Text = "Slow", .StartMs = 0, .EndMs = 2000})
        pacedLine.Words.Add(New LyricWord() With {.Text = "Fast", .StartMs = 2500, .EndMs = 2700})
        pacedLine.Words.Add(New LyricWord() With {.Text = "Open", .StartMs = 3000})
        Dim pacedNext As New LyricLine()
        pacedNext.Words.Add(New LyricWord() With {.Text = "Later", .StartMs = 4000, .EndMs = 4200})
        Dim pacedLines As New List(Of LyricLine) From {pacedLine, pacedNext}
        ' Places is built once and then queried by word index across both lines, with 10000 as the
        ' media length.
        Dim pacedPlaces = LyricTiming.Places(pacedLines)
        ' Index 0 is Slow, which ends at 2000, so it must count as finished at exactly 2000 ms but
        ' not at 1999.
        If Not LyricTiming.HasFinished(pacedPlaces, 0, 2000, 10000) OrElse
           LyricTiming.HasFinished(pacedPlaces, 0, 1999, 10000) Then
            Throw New InvalidOperationException("A word did not finish on its own end time.")
        End If
        ' Index 2 is Open, which has no end time, so it must not be closed at 4000 where the next
        ' line starts.
        If LyricTiming.HasFinished(pacedPlaces, 2, 4000, 10000) Then
            Throw New InvalidOperationException("A word with no end was closed at the next word.")
        End If
        Dim pacedPath = Path.Combine(Path.GetTempPath(), "lordetro-karaoke-pace.ass")
        AssWriter.Write(pacedPath, pacedLines, 10000, New ProjectSettings() With {
            .HighlightStyle = "dynamic",
            .BaseColor = "#C9A6FF",
            .HighlightColor = "#FFFFFF"}, False)
        Dim paced = File.ReadAllText(pacedPath)
        ' Slow's event must span 0 to 2 s with \kf200 (2000 ms). Running to 2.5 s, where Fast
        ' starts, would give \kf250 instead.
        If Not paced.Contains("0:00:00.00,0:00:02.00") OrElse Not paced.Contains("\kf200}Slow") Then
            Throw New InvalidOperationException("A long word did not fill across its own start and end.")
        End If
        If paced.Contains("\kf250") OrElse paced.Contains("0:00:00.00,0:00:02.50") Then
            Throw New InvalidOperationException("Dynamic colour used the next word's start as the fill end.")
        End If
        ' Fast runs from 2500 to 2700 ms, which gives \kf20.
        If Not paced.Contains("0:00:02.50,0:00:02.70") OrElse Not paced.Contains("\kf20}Fast") Then
            Throw New InvalidOperationException("A short word did not fill across its own end.")
        End If
        ' Open must get no \kf at all. \kf100 would be the 1000 ms gap from 3000 to the next
        ' line's start at 4000.
        If paced.Contains("\kf100") OrElse Regex.IsMatch(paced, "\\kf\d+\}Open") Then
            Throw New InvalidOperationException("A word with no end borrowed another time.")
        End If
        If Not paced.Contains("{\1c&HFFFFFF&\2c&HFFFFFF&\k0}Slow {\2c&HFFA6C9&\1c&HFFFFFF&\kf20}Fast") Then
            Throw New InvalidOperationException("A finished word did not stay highlighted while the next word filled.")
        End If

        ' Splitting on both CR and LF, with empty entries removed, gives one string per output
        ' line whatever line ending the writer used. With one visible line, no line naming Next
        ' may contain the zero start time.
        Dim events = styled.Split({vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)
        For Each evt In events
            If evt.Contains("Next") AndAlso evt.Contains("0:00:00.00") Then
                Throw New InvalidOperationException("The line window showed the next line too early.")
            End If
        Next
        report.AppendLine("ass-ok")
    End Sub

    ''' <summary>
    ''' The Whisper JSON holds segments whose tokens carry offsets. A token without a leading space
    ''' joins the previous word, so " Hel" (100 to 300) and "lo" (300 to 600) become Hello from 100
    ''' to 600. The bracketed token in the first segment must not become a word, which leaves that
    ''' line with two words.
    ''' </summary>
    Private Sub CheckAlign(report As StringBuilder)
        Dim whisper = "{""transcription"":[{""offsets"":{""from"":0,""to"":1800},""text"":"" Hello world"",""tokens"":[{""text"":"" Hel"",""offsets"":{""from"":100,""to"":300}},{""text"":""lo"",""offsets"":{""from"":300,""to"":600}},{""text"":"" world"",""offsets"":{""from"":600,""to"":1400}},{""text"":""[_TT_550]"",""offsets"":{""from"":0,""to"":10}}]},{""offsets"":{""from"":2000,""to"":3000},""text"":"" Next"",""tokens"":[{""text"":"" Next"",""offsets"":{""from"":2000,""to"":2600}}]}]}"
        Dim lines = LyricAligner.LinesFromWhisperJson(whisper)
        If lines.Count <> 2 OrElse lines(0).Words.Count <> 2 Then
            Throw New InvalidOperationException("Whisper lines were not grouped.")
        End If
        If lines(0).Words(0).Text <> "Hello" OrElse lines(0).Words(0).StartMs <> 100 OrElse
           lines(0).Words(0).EndMs <> 600 Then
            Throw New InvalidOperationException("The first word time was not kept.")
        End If
        If lines(0).Words(1).Text <> "world" OrElse lines(0).Words(1).StartMs <> 600 OrElse
           lines(0).Words(1).EndMs <> 1400 Then
            Throw New InvalidOperationException("The second word time was not kept.")
        End If
        If lines(1).Words(0).Text <> "Next" OrElse lines(1).Words(0).StartMs <> 2000 Then
            Throw New InvalidOperationException("The second line was not kept.")
        End If
        Dim blocked = False
        Try
            ' A token with no offsets must raise InvalidDataException. Any other exception type
            ' escapes this Catch and fails the whole run.
            LyricAligner.LinesFromWhisperJson("{""transcription"":[{""text"":""Hi"",""tokens"":[{""text"":"" Hi""}]}]}")
        Catch ex As InvalidDataException
            blocked = True
        End Try
        If Not blocked Then Throw New InvalidOperationException("A word without a time was accepted.")
        report.AppendLine("align-ok")
    End Sub

    Private Sub CheckExportArguments(report As StringBuilder)
        ' The source is 1920x1080, and the 720 preset is passed both in the request and as the
        ' target.
        Dim request As New ExportRequest() With {
            .VideoPath = "C:\Songs\My Song.mp4",
            .OutputPath = "C:\Songs\My Song-karaoke.mp4",
            .Preset = ExportPreset.ByKey("720"),
            .SourceWidth = 1920,
            .SourceHeight = 1080,
            .ActiveFontSize = 48,
            .MediaLengthMs = 10000,
            .Lines = New List(Of LyricLine)()
        }
        Dim args = VideoExporter.BuildArguments(request, "C:\Temp\lyrics.ass", ExportPreset.ByKey("720"))
        ' Contains tests whole argument elements here, so "-i" and the path with a space must each
        ' appear as one unsplit element.
        If Not args.Contains("-i") OrElse Not args.Contains(request.VideoPath) Then
            Throw New InvalidOperationException("Export arguments dropped the video path.")
        End If
        If Not args.Contains("libx264") OrElse Not args.Contains("5000k") Then
            Throw New InvalidOperationException("720p bitrate was not applied.")
        End If
        ' The filter must scale to height 720 with an even width (-2). Inside the quotes, the
        ' subtitle path must have its drive colon escaped and its backslashes turned into forward
        ' slashes, as ffmpeg filter syntax needs.
        Dim filter = VideoExporter.BuildFilter("C:\Temp\lyrics.ass", 720)
        If Not filter.Contains("scale=-2:720") OrElse Not filter.Contains("subtitles='C\:/Temp/lyrics.ass'") Then
            Throw New InvalidOperationException("Filter was " & filter)
        End If
        ' A 1080 preset on a 720 source must not upscale. The target stays 720 high and takes the
        ' 5000 kbit/s bitrate already seen for 720.
        Dim sameSize = VideoExporter.ResolveTarget(New ExportRequest() With {
            .Preset = ExportPreset.ByKey("1080"), .SourceHeight = 720, .SourceWidth = 1280})
        If sameSize.Height <> 720 OrElse sameSize.VideoBitrateK <> 5000 Then
            Throw New InvalidOperationException("Upscale cap failed.")
        End If
        ' An audio export has no video and no source size, so the original preset must fall back
        ' to a 1920x1080 canvas at 8000 kbit/s.
        Dim audioRequest As New ExportRequest() With {
            .IsAudio = True,
            .AudioPath = "C:\Songs\track.mp3",
            .OutputPath = "C:\Songs\track-karaoke.mp4",
            .Preset = ExportPreset.ByKey("original"),
            .Settings = New ProjectSettings(),
            .Lines = New List(Of LyricLine)()
        }
        Dim audioTarget = VideoExporter.ResolveTarget(audioRequest)
        If audioTarget.Height <> 1080 OrElse audioTarget.VideoBitrateK <> 8000 Then
            Throw New InvalidOperationException("Audio original canvas was not 1080p.")
        End If
        Dim audioArgs = VideoExporter.BuildArguments(audioRequest, "C:\Temp\lyrics.ass", audioTarget)
        Dim audioText = String.Join(" ", audioArgs)
        ' The canvas comes from a colour source sized to the target. -shortest makes ffmpeg stop
        ' the output when the shortest input, here the audio, ends.
        If Not audioText.Contains("color=c=0x0C0F14") OrElse Not audioText.Contains("size=1920x1080") Then
            Throw New InvalidOperationException("Audio canvas was " & audioText)
        End If
        If Not audioArgs.Contains(audioRequest.AudioPath) OrElse Not audioArgs.Contains("-shortest") Then
            Throw New InvalidOperationException("Audio export is missing the audio path or -shortest.")
        End If
        report.AppendLine("export-ok")
    End Sub

    ''' <summary>
    ''' Reports the label, the expected text and the actual text, and is used for the Format checks.
    ''' </summary>
    Private Sub AssertEqual(expected As String, actual As String, name As String)
        If expected <> actual Then
            Throw New InvalidOperationException(name & " expected " & expected & " but was " & actual)
        End If
    End Sub

End Module
