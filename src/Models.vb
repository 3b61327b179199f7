Imports System.ComponentModel
Imports System.Windows

''' <summary>
''' Shows a modal OK-only warning under the application title, and blocks until the user
''' dismisses it.
''' </summary>
Friend Module Dialogs
    Public Sub Warn(message As String)
        MessageBox.Show(message, "lordeTro Karaoke Maker",
            MessageBoxButton.OK, MessageBoxImage.Warning)
    End Sub
End Module

' One caption word: text, start/end timecodes, and the two labels shown
' on its card. LineLabel/WordLabel are derived display labels.
' StartText/EndText are timecode projections of StartMs/EndMs — setting
' a parseable value updates the number; a bad one reverts.
Public Class LyricWord
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler _
        Implements INotifyPropertyChanged.PropertyChanged

    Public Property Line As LyricLine

    Private _text As String = ""
    Public Property Text As String
        Get
            Return _text
        End Get
        Set(value As String)
            ' Nothing is stored as "", so Text is never Nothing, and setting the same value
            ' again raises no change notification.
            Dim v = value
            If v Is Nothing Then v = ""
            If _text = v Then Return
            _text = v
            Notify("Text")
        End Set
    End Property

    Private _startMs As Long? = Nothing
    Public Property StartMs As Long?
        Get
            Return _startMs
        End Get
        Set(value As Long?)
            ' Nullable.Equals treats two Nothing values as equal, so clearing a time that is
            ' already empty raises nothing.
            If Nullable.Equals(_startMs, value) Then Return
            _startMs = value
            Notify("StartMs")
            ' StartText has no field of its own; it is formatted from _startMs, so bindings on
            ' it must be told it changed too.
            Notify("StartText")
        End Set
    End Property

    Private _endMs As Long? = Nothing
    Public Property EndMs As Long?
        Get
            Return _endMs
        End Get
        Set(value As Long?)
            If Nullable.Equals(_endMs, value) Then Return
            _endMs = value
            Notify("EndMs")
            Notify("EndText")
        End Set
    End Property

    Public Property StartText As String
        Get
            Return TimeFormat.Format(_startMs)
        End Get
        Set(value As String)
            ' A failed parse leaves StartMs untouched. Raising StartText again makes the bound
            ' box read back the previous timecode, which is how a bad entry reverts.
            Dim ms As Long? = Nothing
            If TimeFormat.TryParse(value, ms) Then
                Me.StartMs = ms
            Else
                Notify("StartText")
            End If
        End Set
    End Property

    Public Property EndText As String
        Get
            Return TimeFormat.Format(_endMs)
        End Get
        Set(value As String)
            ' Same rule as StartText: only a parseable entry changes EndMs.
            Dim ms As Long? = Nothing
            If TimeFormat.TryParse(value, ms) Then
                Me.EndMs = ms
            Else
                Notify("EndText")
            End If
        End Set
    End Property

    Private _lineLabel As String = ""
    Public Property LineLabel As String
        Get
            Return _lineLabel
        End Get
        Set(value As String)
            Dim v = value
            If v Is Nothing Then v = ""
            If _lineLabel = v Then Return
            _lineLabel = v
            Notify("LineLabel")
        End Set
    End Property

    Private _wordLabel As String = ""
    Public Property WordLabel As String
        Get
            Return _wordLabel
        End Get
        Set(value As String)
            Dim v = value
            If v Is Nothing Then v = ""
            If _wordLabel = v Then Return
            _wordLabel = v
            Notify("WordLabel")
        End Set
    End Property

    ' Transient UI flags.
    Private _isArmed As Boolean
    ''' <summary>
    ''' LyricWordDto has no fields for IsArmed or IsCurrent.
    ''' </summary>
    Public Property IsArmed As Boolean
        Get
            Return _isArmed
        End Get
        Set(value As Boolean)
            If _isArmed = value Then Return
            _isArmed = value
            Notify("IsArmed")
        End Set
    End Property

    Private _isCurrent As Boolean
    Public Property IsCurrent As Boolean
        Get
            Return _isCurrent
        End Get
        Set(value As Boolean)
            If _isCurrent = value Then Return
            _isCurrent = value
            Notify("IsCurrent")
        End Set
    End Property

    ''' <summary>
    ''' The name must match a property name exactly, or bindings on that property will not
    ''' refresh.
    ''' </summary>
    Private Sub Notify(name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub
End Class

' One caption line: the words making it up (card order) plus an optional
' color override (#RRGGBB; "" = inherit the project default).
Public Class LyricLine
    ''' <summary>
    ''' Card order is also the order in which Text joins the words.
    ''' </summary>
    Public Property Words As New List(Of LyricWord)
    Public Property Color As String = ""

    ''' <summary>
    ''' Skips Nothing and blank words and trims the rest, so words " la", "  " and "di " give
    ''' "la di". A Nothing or empty Words list gives "".
    ''' </summary>
    ReadOnly Property Text As String
        Get
            If Words Is Nothing Then Return ""
            Dim parts As New List(Of String)
            For Each w In Words
                If w Is Nothing Then Continue For
                Dim t = If(w.Text, "").Trim()
                If t.Length > 0 Then parts.Add(t)
            Next
            Return String.Join(" ", parts)
        End Get
    End Property
End Class

' Where a word sits in the flattened overview: the word, its line, index.
Public Class WordPlace
    Public Property Word As LyricWord
    Public Property LineIndex As Integer
    Public Property WordIndex As Integer
End Class

' Project-wide caption appearance.
Public Class ProjectSettings
    Public Property FontFamily As String = "Segoe UI"
    Public Property ActiveFontSize As Double = 48
    ' Default text color for lines without an override (#RRGGBB).
    Public Property DefaultColor As String = "#FFFFFF"
    ' Color of the passive (already-sung) words.
    Public Property BaseColor As String = "#C9A6FF"
    ' Color of the active (currently singing) word.
    Public Property HighlightColor As String = "#FFFFFF"
    ' Caption placement and alignment.
    Public Property Position As String = "bottom"
    Public Property VerticalOffset As Double = 0
    Public Property Align As String = "left"
    ' How the active word is revealed and how many lines are visible.
    Public Property HighlightStyle As String = "scroll"
    Public Property VisibleLines As Integer = 2
    ' Optional text shadow.
    Public Property ShadowEnabled As Boolean = False
    Public Property ShadowSize As Double = 8
    Public Property ShadowColor As String = "#000000"
End Class
