Imports System.Windows

''' <summary>
''' Times are nullable, so an untimed word stays Nothing rather than becoming zero.
''' </summary>
Public Class LyricWordDto
    Public Property Text As String = ""
    Public Property StartMs As Long?
    Public Property EndMs As Long?
End Class

Public Class LyricLineDto
    Public Property Text As String = ""
    Public Property StartMs As Long?
    Public Property EndMs As Long?
    Public Property Color As String = ""
    Public Property Words As List(Of LyricWordDto)
End Class

' On-disk format: the media paths, the settings and an ordered list of
' caption lines.
Public Class ProjectDocument
    ''' <summary>
    ''' New documents are stamped with version 4.
    ''' </summary>
    Public Property Version As Integer = 4
    Public Property MediaKind As String = "video"
    Public Property VideoPath As String = ""
    Public Property AudioPath As String = ""
    ''' <summary>
    ''' Settings and Lines start as Nothing, so a document built without them leaves both
    ''' Nothing, and readers must check before use.
    ''' </summary>
    Public Property Settings As ProjectSettings
    Public Property Lines As List(Of LyricLineDto)
End Class

' Pixel size of a source video.
Public Class VideoSize
    Public Property Width As Integer
    Public Property Height As Integer
End Class

' One export quality preset (resolution cap + bitrate targets).
' Height 0 = Original size.
Public Class ExportPreset
    Public Property Key As String
    Public Property Label As String
    Public Property Height As Integer
    Public Property VideoBitrateK As Integer
    Public Property AudioBitrateK As Integer

    ''' <summary>
    ''' Builds fresh presets on every call, so changing a returned preset does not affect later
    ''' calls.
    ''' </summary>
    Public Shared Function All() As ExportPreset()
        Return {
            New ExportPreset With {.Key = "480", .Label = "480p", .Height = 480,
                .VideoBitrateK = 2000, .AudioBitrateK = 128},
            New ExportPreset With {.Key = "720", .Label = "720p", .Height = 720,
                .VideoBitrateK = 5000, .AudioBitrateK = 160},
            New ExportPreset With {.Key = "1080", .Label = "1080p", .Height = 1080,
                .VideoBitrateK = 8000, .AudioBitrateK = 192},
            New ExportPreset With {.Key = "original", .Label = "Original", .Height = 0,
                .VideoBitrateK = 8000, .AudioBitrateK = 192}}
    End Function

    ''' <summary>
    ''' Matching ignores case, so "ORIGINAL" finds Original. An unknown or Nothing key falls
    ''' back to All()(1), the 720p preset.
    ''' </summary>
    Public Shared Function ByKey(key As String) As ExportPreset
        For Each p In All()
            If String.Equals(p.Key, key, StringComparison.OrdinalIgnoreCase) Then Return p
        Next
        Return All()(1) ' 720p default
    End Function

    ' H.264 video bitrate target (kbps) for an output height. Height 0
    ' gets the 1080p-class rate; otherwise the tier at or below the
    ' output height.
    Public Shared Function BitrateForHeight(height As Integer) As Integer
        ' Tiers round down: a 900-pixel output gets the 720 tier's 5000, and 1440 gets 16000.
        If height >= 2160 Then Return 35000
        If height >= 1440 Then Return 16000
        If height >= 1080 Then Return 8000
        If height >= 720 Then Return 5000
        If height >= 480 Then Return 2000
        ' Heights from 1 to 479 get 1200. Zero or negative means Original size and gets 8000.
        Return If(height > 0, 1200, 8000)
    End Function

    ' Audio bitrate target (kbps) for an output height.
    Public Shared Function AudioBitrateForHeight(height As Integer) As Integer
        ' Zero or negative heights count as Original and get 192. Every positive height below
        ' 720 gets 128.
        If height >= 720 OrElse height <= 0 Then Return 192
        If height >= 480 Then Return 128
        Return 128
    End Function
End Class

Public Module LyricColor

    ' Quick-pick palette offered in the rich-lyrics color control.
    Public ReadOnly Swatches As String() =
        {"#FFFFFF", "#E6C27A", "#FF4D6A", "#7EE0FF", "#8DFFB0",
         "#FFB020", "#C9A6FF", "#FF8AD4"}

    ' Normalize a user-entered color to canonical "#RRGGBB" uppercase.
    ' Accepts with or without '#', trims whitespace, and tolerates a
    ' leading alpha group ("#AARRGGBB" -> "#RRGGBB"). Empty for anything
    ' that isn't six or eight hex digits.
    Public Function Normalize(value As String) As String
        If String.IsNullOrWhiteSpace(value) Then Return ""
        Dim v = value.Trim()
        ' Only one leading '#' is removed, so "##FF8800" stays seven characters long and is
        ' rejected.
        If v.StartsWith("#", StringComparison.Ordinal) Then v = v.Substring(1)
        ' With eight digits the first pair is taken as alpha, so "80FF8800" becomes "FF8800".
        If v.Length = 8 Then v = v.Substring(2) ' drop AA
        If v.Length <> 6 Then Return ""
        For Each c In v
            ' Uri.IsHexDigit accepts 0-9 and a-f in either case; ToUpperInvariant below makes
            ' the case uniform.
            If Not Uri.IsHexDigit(c) Then Return ""
        Next
        Return "#" & v.ToUpperInvariant()
    End Function

    ' The color a line resolves to at render time: its normalized
    ' override when valid, else the project default, else white.
    Public Function Resolve(lineColor As String, defaultColor As String) As String
        ' An invalid override falls back instead of failing, and the result is never "".
        Dim line = Normalize(lineColor)
        If line.Length > 0 Then Return line
        Dim def = Normalize(defaultColor)
        If def.Length > 0 Then Return def
        Return "#FFFFFF"
    End Function

    Public Function Brush(hex As String, fallback As String) As Media.SolidColorBrush
        ' Resolve always yields a valid "#RRGGBB", so the conversion gets parseable input even
        ' when both arguments are bad. Freezing makes the brush immutable and usable from any
        ' thread.
        Dim value = CType(Media.ColorConverter.ConvertFromString(Resolve(hex, fallback)), Media.Color)
        Dim b As New Media.SolidColorBrush(value)
        b.Freeze()
        Return b
    End Function

    ''' <summary>
    ''' These three functions match case-insensitively and return lowercase names. Nothing or an
    ''' unknown value yields the default: "bottom", "left" or "scroll".
    ''' </summary>
    Public Function NormalizePosition(value As String) As String
        If String.Equals(value, "top", StringComparison.OrdinalIgnoreCase) Then Return "top"
        If String.Equals(value, "center", StringComparison.OrdinalIgnoreCase) Then Return "center"
        Return "bottom"
    End Function

    Public Function NormalizeAlign(value As String) As String
        If String.Equals(value, "center", StringComparison.OrdinalIgnoreCase) Then Return "center"
        If String.Equals(value, "right", StringComparison.OrdinalIgnoreCase) Then Return "right"
        Return "left"
    End Function

    Public Function NormalizeStyle(value As String) As String
        If String.Equals(value, "static", StringComparison.OrdinalIgnoreCase) Then Return "static"
        If String.Equals(value, "dynamic", StringComparison.OrdinalIgnoreCase) Then Return "dynamic"
        Return "scroll"
    End Function

    Public Function NormalizeVisibleLines(value As Integer) As Integer
        ' Out-of-range values are reset to 2, not clamped, so 0 and 9 both give 2.
        If value < 1 OrElse value > 8 Then Return 2
        Return value
    End Function

    Public Function NormalizeShadowSize(value As Double) As Double
        ' NaN, infinities and values below 1 become 8, and values above 24 are clamped to 24,
        ' so 30 gives 24 and 0.5 gives 8.
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) OrElse value < 1 Then Return 8
        If value > 24 Then Return 24
        Return value
    End Function

End Module
