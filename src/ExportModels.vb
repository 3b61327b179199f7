''' <summary>
''' Progress report passed from the export engine back to its caller, holding a fraction and a text
''' message.
''' </summary>
Public Class ExportProgress
    Public Property Fraction As Double
    Public Property Message As String
End Class

' Everything the export engine needs; carried by value so the engine has
' no reference to the GUI. Media sources (video/image/audio) are already
' normalized (audio album art = a still image) by the caller.
Public Class ExportRequest
    Public Property FfmpegPath As String
    Public Property VideoPath As String
    Public Property OutputPath As String
    Public Property Lines As List(Of LyricLine)
    Public Property Preset As ExportPreset
    Public Property SourceWidth As Integer
    Public Property SourceHeight As Integer
    Public Property MediaLengthMs As Long
    Public Property ActiveFontSize As Double
    Public Property IsAudio As Boolean
    Public Property AudioPath As String
    Public Property Settings As ProjectSettings
End Class
