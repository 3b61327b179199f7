' Saves and loads a project as one indented JSON document. Save copies the lyric lines into
' transfer objects, deriving each line's start and end from its words, and Load reverses that and
' repairs the result. Both directions pass settings through NormalizeSettings, so missing or
' out-of-range values become defaults either way. On load, colour properties absent from the file
' are cleared before normalisation, and stored media paths are re-resolved against the project's
' folder.
Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports System.Text.Json.Serialization

''' <summary>
''' Reads and writes the <c>.ids</c> files, JSON on disk - the whole project is one
''' indented text file.
''' </summary>
Public Module ProjectStore
    ''' <summary>
    ''' Names are written in camelCase but matched without regard to case on read, so PascalCase
    ''' files still load. Never writes null values instead of omitting them.
    ''' </summary>
    Private ReadOnly Options As New JsonSerializerOptions() With {
        .WriteIndented = True,
        .PropertyNamingPolicy = JsonNamingPolicy.CamelCase,
        .PropertyNameCaseInsensitive = True,
        .DefaultIgnoreCondition = JsonIgnoreCondition.Never
    }

    ''' <summary>Serialise a project and write it to <paramref name="path"/>.</summary>
    Public Sub Save(path As String, videoPath As String, audioPath As String, mediaKind As String, settings As ProjectSettings, lines As IEnumerable(Of LyricLine))
        ' Any media kind other than "audio", including Nothing, is stored as "video".
        Dim doc As New ProjectDocument() With {
            .Version = 4,
            .MediaKind = If(String.Equals(mediaKind, "audio", StringComparison.OrdinalIgnoreCase), "audio", "video"),
            .VideoPath = If(videoPath, ""),
            .AudioPath = If(audioPath, ""),
            .Settings = NormalizeSettings(settings),
            .Lines = New List(Of LyricLineDto)()
        }

        If lines IsNot Nothing Then
            For Each line As LyricLine In lines
                Dim words As New List(Of LyricWordDto)()
                Dim first As Long? = Nothing
                Dim last As Long? = Nothing
                If line IsNot Nothing AndAlso line.Words IsNot Nothing Then
                    For Each word In line.Words
                        If word Is Nothing Then Continue For
                        words.Add(New LyricWordDto() With {
                            .Text = If(word.Text, ""),
                            .StartMs = word.StartMs,
                            .EndMs = word.EndMs
                        })
                        If word.StartMs.HasValue AndAlso Not first.HasValue Then first = word.StartMs
                        If word.EndMs.HasValue Then last = word.EndMs
                    Next
                End If

                ' A Nothing line still produces an entry with empty text and no words, so line
                ' order is kept.
                doc.Lines.Add(New LyricLineDto() With {
                    .Text = If(line?.Text, ""),
                    .StartMs = first,
                    .EndMs = last,
                    .Color = LyricColor.Normalize(If(line?.Color, "")),
                    .Words = words
                })
            Next
        End If

        Dim json = JsonSerializer.Serialize(doc, Options)

        ' UTF-8, no BOM - a clean, versionable plain-text file.
        File.WriteAllText(path, json, New UTF8Encoding(encoderShouldEmitUTF8Identifier:=False))
    End Sub

    ''' <summary>Read an <c>.ids</c> file from disk.</summary>
    Public Function Load(path As String) As ProjectDocument
        Dim json = File.ReadAllText(path)
        Dim doc = JsonSerializer.Deserialize(Of ProjectDocument)(json, Options)

        ' Deserialize gives Nothing when the file's JSON is the literal null.
        If doc Is Nothing Then Throw New InvalidDataException("This .ids file is empty.")

        If doc.Lines Is Nothing Then doc.Lines = New List(Of LyricLineDto)()
        ' Must run before NormalizeSettings. An unstored highlight is then filled from
        ' DefaultColor, and an unstored base gets the built-in base colour.
        ClearColoursThatWereNotStored(json, doc)
        doc.Settings = NormalizeSettings(doc.Settings)
        doc.MediaKind = If(String.Equals(doc.MediaKind, "audio", StringComparison.OrdinalIgnoreCase), "audio", "video")
        doc.VideoPath = ResolveMediaPath(path, doc.VideoPath)
        doc.AudioPath = ResolveMediaPath(path, doc.AudioPath)
        For Each line In doc.Lines
            line.Color = LyricColor.Normalize(line.Color)
            LyricTiming.EnsureWords(line)
        Next

        Return doc
    End Function

    ''' <summary>
    ''' Resolve a media reference from a project. Absolute paths and media sitting
    ''' beside the project resolve directly. Otherwise look for a file of the same
    ''' name in the project's folder.
    ''' </summary>
    Public Function ResolveMediaPath(projectPath As String, mediaPath As String) As String
        ' Tried in order: the path as stored (relative to the current directory), then joined to
        ' the project folder, then just its file name in that folder. For "media\song.mp3" in
        ' project folder P that means P\media\song.mp3, then P\song.mp3. If none exists, the
        ' stored value comes back unchanged.
        If String.IsNullOrWhiteSpace(mediaPath) Then Return ""
        If File.Exists(mediaPath) Then Return Path.GetFullPath(mediaPath)

        Dim dir = Path.GetDirectoryName(projectPath)
        If String.IsNullOrEmpty(dir) Then Return mediaPath

        Dim beside = Path.GetFullPath(Path.Combine(dir, mediaPath))
        If File.Exists(beside) Then Return beside

        Dim byName = Path.Combine(dir, Path.GetFileName(mediaPath))
        If File.Exists(byName) Then Return Path.GetFullPath(byName)

        Return mediaPath
    End Function

    ''' <summary>
    ''' Projects written before manual colours existed carry only the legacy
    ''' <c>defaultColor</c>. Leave highlight/base empty unless those refined
    ''' properties were actually present, so preset palettes stay live.
    ''' </summary>
    Private Sub ClearColoursThatWereNotStored(json As String, document As ProjectDocument)
        If document Is Nothing OrElse document.Settings Is Nothing OrElse
           String.IsNullOrWhiteSpace(json) Then
            Return
        End If

        ' The text is parsed again because the typed object cannot tell an absent property from
        ' one left at its default.
        Using parsed = JsonDocument.Parse(json)
            Dim settings As JsonElement = Nothing
            ' A settings member that is absent or not an object clears both colours.
            If Not parsed.RootElement.TryGetProperty("settings", settings) AndAlso
               Not parsed.RootElement.TryGetProperty("Settings", settings) OrElse
               settings.ValueKind <> JsonValueKind.Object Then
                document.Settings.HighlightColor = ""
                document.Settings.BaseColor = ""
                Return
            End If

            If Not HasProperty(settings, "highlightColor") Then
                document.Settings.HighlightColor = ""
            End If
            If Not HasProperty(settings, "baseColor") Then
                document.Settings.BaseColor = ""
            End If
        End Using
    End Sub

    Private Function HasProperty(element As JsonElement, camelName As String) As Boolean
        Dim ignored As JsonElement = Nothing
        If element.TryGetProperty(camelName, ignored) Then Return True
        Dim pascal = Char.ToUpperInvariant(camelName(0)) & camelName.Substring(1)
        Return element.TryGetProperty(pascal, ignored)
    End Function

    ''' <summary>
    ''' Always returns a new object. Font sizes outside 8 to 200 reset to 48 rather than being
    ''' clamped, so 300 gives 48. The vertical offset is clamped: NaN or negative gives 0, and above
    ''' 240 gives 240.
    ''' </summary>
    Private Function NormalizeSettings(settings As ProjectSettings) As ProjectSettings
        Dim s = If(settings, New ProjectSettings())

        Dim fontSize = s.ActiveFontSize
        If fontSize < 8 OrElse fontSize > 200 Then fontSize = 48
        Dim verticalOffset = s.VerticalOffset
        If Double.IsNaN(verticalOffset) OrElse verticalOffset < 0 Then verticalOffset = 0
        If verticalOffset > 240 Then verticalOffset = 240

        ' HighlightColor takes precedence over DefaultColor, and the chosen value is written to
        ' both, so after normalisation they are always equal.
        Dim defaultColor = LyricColor.Normalize(s.HighlightColor)
        If defaultColor.Length = 0 Then defaultColor = LyricColor.Normalize(s.DefaultColor)
        If defaultColor.Length = 0 Then defaultColor = "#FFFFFF"

        Dim baseColor = LyricColor.Normalize(s.BaseColor)
        If baseColor.Length = 0 Then baseColor = "#C9A6FF"

        Dim fontFamily = If(s.FontFamily, "").Trim()
        If fontFamily.Length = 0 Then fontFamily = "Segoe UI"

        Return New ProjectSettings() With {
            .FontFamily = fontFamily,
            .ActiveFontSize = fontSize,
            .DefaultColor = defaultColor,
            .BaseColor = baseColor,
            .HighlightColor = defaultColor,
            .Position = LyricColor.NormalizePosition(s.Position),
            .VerticalOffset = verticalOffset,
            .Align = LyricColor.NormalizeAlign(s.Align),
            .HighlightStyle = LyricColor.NormalizeStyle(s.HighlightStyle),
            .VisibleLines = LyricColor.NormalizeVisibleLines(s.VisibleLines),
            .ShadowEnabled = s.ShadowEnabled,
            .ShadowSize = LyricColor.NormalizeShadowSize(s.ShadowSize),
            .ShadowColor = If(LyricColor.Normalize(s.ShadowColor).Length = 0, "#000000",
                              LyricColor.Normalize(s.ShadowColor))
        }
    End Function
End Module
