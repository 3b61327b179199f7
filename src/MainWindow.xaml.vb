' Runs the main editor window of a karaoke lyric tool. Lyrics live in Lines as lines of timed
' words, and RebuildRows flattens them into WordRows for the grid. Words are timed against a
' VideoSession clock: by marking each word with Space, by nudging it, or by a background aligner.
' Line and word change events funnel into RebuildRows, MarkDirty and RefreshPreview, which redraws
' the lyric overlay only when a key built from clock, settings and visible text changes. A 50 ms
' DispatcherTimer polls the media clock to drive the seek slider, play icon and preview.
' _suppressDirty must wrap bulk loads so the UI writes they make don't flag the project unsaved.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports Microsoft.Win32

Public Class MainWindow
    ''' <summary>
    ''' Source of truth for the lyrics; every structural change here raises CollectionChanged, which
    ''' rebuilds WordRows and the preview.
    ''' </summary>
    Private ReadOnly Lines As New ObservableCollection(Of LyricLine)()
    ''' <summary>
    ''' Flat, derived view of every word in Lines, in line order, bound to the grid; only
    ''' RebuildRows fills it, and _syncIndex and SelectWord index into it.
    ''' </summary>
    Private ReadOnly WordRows As New ObservableCollection(Of LyricWord)()
    ''' <summary>
    ''' Polls playback every 50 ms; OnTick also re-checks the date for the watermark.
    ''' </summary>
    Private ReadOnly _timer As DispatcherTimer
    ''' <summary>
    ''' MinValue never equals Date.Today, so the first tick always runs the watermark and expiry
    ''' refresh.
    ''' </summary>
    Private _licenseDay As Date = Date.MinValue
    ''' <summary>
    ''' Stays Nothing when the session could not be created in Window_Loaded; every playback path
    ''' checks for that before use.
    ''' </summary>
    Private _video As VideoSession
    ''' <summary>
    ''' Message from the failed session construction, shown when playback or sync is requested
    ''' later.
    ''' </summary>
    Private _videoError As String = ""
    Private _projectPath As String = ""
    Private _videoPath As String = ""
    Private _dirty As Boolean
    ''' <summary>
    ''' Starts True so the settings and control writes made during Window_Loaded don't mark the new
    ''' project dirty; Window_Loaded clears it once setup is done.
    ''' </summary>
    Private _suppressDirty As Boolean = True
    ''' <summary>
    ''' True while Space marks word starts; _syncIndex is then the WordRows row the next mark writes
    ''' to, or -1 for none.
    ''' </summary>
    Private _syncActive As Boolean
    Private _syncIndex As Integer = -1
    ''' <summary>
    ''' Index into the timing places of the word under the clock, as last found by RefreshPreview;
    ''' -1 means none.
    ''' </summary>
    Private _currentIndex As Integer = -1
    ''' <summary>
    ''' Set while the seek slider thumb is held, so OnTick stops moving the slider under the user.
    ''' </summary>
    Private _seeking As Boolean
    ''' <summary>
    ''' Set while OnTick writes the slider, so SeekSlider_Changed doesn't echo that write back as a
    ''' seek.
    ''' </summary>
    Private _updatingSlider As Boolean
    ''' <summary>
    ''' Set during programmatic selection changes, so LyricsGrid_SelectionChanged doesn't move the
    ''' sync position.
    ''' </summary>
    Private _selecting As Boolean
    ''' <summary>
    ''' TickCount64 of the last drag seek, used to throttle seeks to one per 80 ms.
    ''' </summary>
    Private _lastSeek As Long
    Private _smoke As Boolean
    Private _audioPath As String = ""
    ''' <summary>
    ''' "video" or "audio"; kept in step with the mode radio buttons by ApplyKind and Mode_Checked.
    ''' </summary>
    Private _mediaKind As String = "video"
    ''' <summary>
    ''' Set while ApplyKind checks a mode button, so Mode_Checked doesn't treat that as a user
    ''' switch.
    ''' </summary>
    Private _suppressMode As Boolean
    ''' <summary>
    ''' Set by LoadMedia; OnTick clears it once a positive duration is known and runs WarnIfShorter
    ''' once.
    ''' </summary>
    Private _pendingLengthCheck As Boolean
    Private _lengthWarned As Boolean
    ''' <summary>
    ''' Guards AutoSync_Click against a second run while the aligner is still working.
    ''' </summary>
    Private _aligning As Boolean

    Public Sub New()
        InitializeComponent()
        ' The grid shows the flattened words, not the lines, so each row is one LyricWord.
        LyricsGrid.ItemsSource = WordRows
        AddHandler Lines.CollectionChanged, AddressOf OnLinesChanged
        ' 50 ms is the refresh rate for the clock text, the slider and the preview overlay.
        _timer = New DispatcherTimer() With {.Interval = TimeSpan.FromMilliseconds(50)}
        AddHandler _timer.Tick, AddressOf OnTick
    End Sub

    ''' <summary>
    ''' Setup order matters: the session is created first, then the controls are filled with
    ''' defaults while _suppressDirty is still True, and only then are command-line files opened so
    ''' they mark the project dirty as usual.
    ''' </summary>
    Private Sub Window_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Try
            ' The session receives this window's Dispatcher; if construction throws, playback
            ' stays off, but the editor still works on lyrics alone.
            _video = New VideoSession(Dispatcher)
            AddHandler _video.FrameReady, AddressOf OnFrame
            AddHandler _video.PlaybackFailed, AddressOf OnPlaybackFailed
        Catch ex As Exception
            _videoError = ex.Message
            VideoEmptyTitle.Text = "Playback is unavailable"
            VideoEmptyBody.Text = ex.Message
            StatusVideo.Text = "Playback unavailable"
        End Try

        ' Fonts and swatches must exist before ApplySettingsToUi, which selects a font and writes
        ' colour boxes.
        FillFonts()
        FillColourSwatches()
        ApplySettingsToUi(New ProjectSettings())
        ApplyModeChrome()

        ' From here on, control changes count as user edits.
        _suppressDirty = False

        UpdateChrome()
        UpdateLyricChrome()
        UpdateSyncCaption()
        ApplyWatermark()
        _timer.Start()

        ' Index 0 of GetCommandLineArgs is the executable path, so scanning starts at 1. Arguments
        ' that start with "-" are flags; any other existing file is opened as if dropped.
        Dim args As String() = Environment.GetCommandLineArgs()
        For index As Integer = 1 To args.Length - 1
            Dim arg As String = args(index)
            If String.Equals(arg, "--smoke", StringComparison.OrdinalIgnoreCase) Then
                _smoke = True
            ElseIf Not arg.StartsWith("-", StringComparison.Ordinal) AndAlso File.Exists(arg) Then
                HandleIncomingFile(arg)
            End If
        Next

        ' Smoke mode closes the window 1.2 s after loading, and Window_Closing skips the
        ' unsaved-changes prompt for it.
        If _smoke Then
            Dim closeTimer As New DispatcherTimer() With {.Interval = TimeSpan.FromMilliseconds(1200)}
            AddHandler closeTimer.Tick, Sub()
                                            closeTimer.Stop()
                                            Me.Close()
                                        End Sub
            closeTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Cancelling the close keeps the window open when the user picks Cancel or a save fails.
    ''' </summary>
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As CancelEventArgs)
        If _smoke Then Return
        If Not ConfirmDiscard() Then e.Cancel = True
    End Sub

    ''' <summary>
    ''' Stops the timer before disposing the session, so no tick touches a disposed session.
    ''' </summary>
    Protected Overrides Sub OnClosed(ByVal e As EventArgs)
        _timer.Stop()
        If _video IsNot Nothing Then _video.Dispose()
        MyBase.OnClosed(e)
    End Sub

    ''' <summary>
    ''' Adds a 7-unit inset around the shell while maximized and swaps the maximize button glyph to
    ''' match the state.
    ''' </summary>
    Private Sub Window_StateChanged(ByVal sender As Object, ByVal e As EventArgs)
        If Me.WindowState = WindowState.Maximized Then
            Shell.Margin = New Thickness(7)
            MaxIcon.Text = ChrW(&HE923).ToString()
        Else
            Shell.Margin = New Thickness(0)
            MaxIcon.Text = ChrW(&HE922).ToString()
        End If
    End Sub

    ''' <summary>
    ''' The clip rectangle depends on the current size, so it is rebuilt on every resize to keep the
    ''' 16-unit rounded corners.
    ''' </summary>
    Private Sub StageHost_SizeChanged(ByVal sender As Object, ByVal e As SizeChangedEventArgs)
        StageHost.Clip = New RectangleGeometry(New Rect(0, 0, StageHost.ActualWidth, StageHost.ActualHeight), 16, 16)
    End Sub

    Private Sub Min_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.WindowState = WindowState.Minimized
    End Sub

    Private Sub Max_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.WindowState = If(Me.WindowState = WindowState.Maximized, WindowState.Normal, WindowState.Maximized)
    End Sub

    Private Sub Close_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Swallows the key-up of a Space that marked a word, so the paired release doesn't reach the
    ''' focused control.
    ''' </summary>
    Private Sub Window_PreviewKeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
        If IsSyncMarkKey(e) Then e.Handled = True
    End Sub

    ''' <summary>
    ''' Space counts as a mark only while sync is on and neither Ctrl nor Alt is held; Shift doesn't
    ''' block it.
    ''' </summary>
    Private Function IsSyncMarkKey(ByVal e As KeyEventArgs) As Boolean
        If e Is Nothing OrElse e.Key <> Key.Space OrElse Not _syncActive Then Return False

        Dim modifiers As ModifierKeys = Keyboard.Modifiers
        If modifiers.HasFlag(ModifierKeys.Control) OrElse modifiers.HasFlag(ModifierKeys.Alt) Then Return False

        Return True
    End Function

    Private Sub Window_DragOver(ByVal sender As Object, ByVal e As DragEventArgs)
        ' Accepts only file drops and shows the copy cursor for them.
        e.Effects = If(e.Data.GetDataPresent(DataFormats.FileDrop), DragDropEffects.Copy, DragDropEffects.None)
        e.Handled = True
    End Sub

    Private Sub Window_Drop(ByVal sender As Object, ByVal e As DragEventArgs)
        Dim files As String() = TryCast(e.Data.GetData(DataFormats.FileDrop), String())
        ' A multi-file drop handles just the first file.
        If files Is Nothing OrElse files.Length = 0 Then Return
        HandleIncomingFile(files(0))
    End Sub

    ''' <summary>
    ''' The order of checks matters. Ctrl+Shift+S is tested first because the later shortcuts
    ''' require Control alone. The sync mark comes before the text-entry test, so Space marks a word
    ''' even while a grid cell is being edited. Plain Space, Delete and the arrow keys act only when
    ''' no TextBox has focus.
    ''' </summary>
    Private Sub Window_PreviewKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Dim modifiers As ModifierKeys = Keyboard.Modifiers

        ' HasFlag accepts extra modifiers, so Ctrl+Shift+Alt+S also reaches SaveAs.
        If e.Key = Key.S AndAlso modifiers.HasFlag(ModifierKeys.Control) AndAlso modifiers.HasFlag(ModifierKeys.Shift) Then
            SaveAs()
            e.Handled = True
            Return
        End If

        ' Exact comparison: Ctrl with Shift or Alt doesn't trigger these shortcuts.
        If modifiers = ModifierKeys.Control Then
            If e.Key = Key.S Then
                SaveProject()
                e.Handled = True
                Return
            ElseIf e.Key = Key.N Then
                NewProject()
                e.Handled = True
                Return
            ElseIf e.Key = Key.O Then
                OpenProjectDialog()
                e.Handled = True
                Return
            ElseIf e.Key = Key.E Then
                ExportProject()
                e.Handled = True
                Return
            End If
        End If

        If IsSyncMarkKey(e) Then
            ' Auto-repeat is ignored, so holding Space marks one word, not a run of them.
            If Not e.IsRepeat Then MarkWord()
            e.Handled = True
            Return
        End If

        ' Keys typed into a TextBox, including a grid cell editor, are left to that box.
        If IsTextEntry() Then Return

        If e.Key = Key.V AndAlso modifiers = ModifierKeys.Control Then
            PasteLines()
            e.Handled = True
        ElseIf e.Key = Key.Space Then
            TogglePlay()
            e.Handled = True
        ElseIf e.Key = Key.Delete AndAlso LyricsGrid.IsKeyboardFocusWithin Then
            DeleteSelected()
            e.Handled = True
        ElseIf Not LyricsGrid.IsKeyboardFocusWithin Then
            If e.Key = Key.Left Then
                SeekRelative(-5000)
                e.Handled = True
            ElseIf e.Key = Key.Right Then
                SeekRelative(5000)
                e.Handled = True
            End If
        End If
    End Sub

    Private Sub New_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        NewProject()
    End Sub

    ''' <summary>
    ''' The About dialog can change the watermark state, so the watermark is re-applied and the
    ''' preview cache key is cleared to force a full redraw.
    ''' </summary>
    Private Sub About_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim window As New AboutWindow()
        window.Owner = Me
        window.ShowDialog()
        ApplyWatermark()
        _previewKey = ""
        RefreshPreview()
    End Sub

    Private Sub Open_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        OpenProjectDialog()
    End Sub

    Private Sub Save_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        SaveProject()
    End Sub

    Private Sub SaveAs_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        SaveAs()
    End Sub

    ''' <summary>
    ''' Picks the file filter and dialog title from the current mode and whether a file of that kind
    ''' is already set.
    ''' </summary>
    Private Sub Media_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If IsAudioMode() Then
            Dim dialog As New OpenFileDialog()
            dialog.Filter = "Audio files|*.mp3;*.wav;*.flac;*.m4a;*.aac|All files|*.*"
            dialog.Title = If(String.IsNullOrWhiteSpace(_audioPath), "Add audio", "Replace audio")
            If dialog.ShowDialog(Me) = True Then
                LoadMedia(dialog.FileName)
            End If
            Return
        End If

        Dim picker As New OpenFileDialog()
        picker.Filter = "Video files|*.mp4;*.mkv;*.avi;*.mov;*.wmv|All files|*.*"
        picker.Title = If(String.IsNullOrWhiteSpace(_videoPath), "Add a video", "Replace video")
        If picker.ShowDialog(Me) = True Then
            LoadMedia(picker.FileName)
        End If
    End Sub

    ''' <summary>
    ''' Runs only for a real user switch. It skips calls during loading (_suppressDirty), calls made
    ''' by ApplyKind (_suppressMode), early calls before both buttons exist, and re-checks of the
    ''' current kind.
    ''' </summary>
    Private Sub Mode_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If _suppressDirty OrElse _suppressMode OrElse ModeVideo Is Nothing OrElse ModeAudio Is Nothing Then Return

        Dim newKind As String = If(IsAudioMode(), "audio", "video")
        If newKind = _mediaKind Then Return

        _mediaKind = newKind
        ' The mode switch itself dirties the project; the reload below passes setDirty False, so
        ' it doesn't mark a second time.
        MarkDirty()
        ApplyModeChrome()

        ' Closes the other kind's media and clears the last frame, then opens the path stored for
        ' the new kind, or shows the empty or missing-file panel.
        If _video IsNot Nothing Then _video.CloseMedia()
        VideoImage.Source = Nothing

        Dim media As String = ActiveMediaPath()
        If String.IsNullOrWhiteSpace(media) Then
            ShowEmptyForMode()
        ElseIf Not File.Exists(media) Then
            ShowMissingMedia(media)
        Else
            LoadMedia(media, False)
        End If

        UpdateVideoChrome()
        RefreshPreview()
    End Sub
    ''' <summary>
    ''' The style handlers below share one pattern: ignore changes made during loading or before the
    ''' named control exists, otherwise mark dirty and redraw the preview.
    ''' </summary>
    Private Sub FontBox_Changed(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        If _suppressDirty OrElse FontBox Is Nothing Then Return
        MarkDirty()
        RefreshPreview()
    End Sub

    Private Sub Position_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If _suppressDirty OrElse LyricOverlay Is Nothing Then Return
        MarkDirty()
        RefreshPreview()
    End Sub

    Private Sub Align_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If _suppressDirty OrElse LyricOverlay Is Nothing Then Return
        MarkDirty()
        RefreshPreview()
    End Sub

    Private Sub Style_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If _suppressDirty OrElse LyricOverlay Is Nothing Then Return
        MarkDirty()
        RefreshPreview()
    End Sub

    ''' <summary>
    ''' The value label is updated even during loading so it always shows the slider's integer
    ''' value; only the dirty marking is suppressed.
    ''' </summary>
    Private Sub LineWindow_Changed(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Double))
        If LineWindowText IsNot Nothing AndAlso LineWindowSlider IsNot Nothing Then
            LineWindowText.Text = CInt(LineWindowSlider.Value).ToString(System.Globalization.CultureInfo.InvariantCulture)
        End If
        If _suppressDirty OrElse LineWindowSlider Is Nothing Then Return
        MarkDirty()
        RefreshPreview()
    End Sub

    ''' <summary>
    ''' The toggle's caption tracks its state before the load guard, so a loaded project shows the
    ''' right On or Off text.
    ''' </summary>
    Private Sub Shadow_Changed(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If ShadowToggle IsNot Nothing Then ShadowToggle.Content = If(ShadowToggle.IsChecked.GetValueOrDefault(), "On", "Off")
        If _suppressDirty OrElse ShadowToggle Is Nothing Then Return
        MarkDirty()
        RefreshPreview()
    End Sub

    Private Sub ShadowSize_Changed(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Double))
        If ShadowSizeText IsNot Nothing AndAlso ShadowSlider IsNot Nothing Then
            ShadowSizeText.Text = CInt(ShadowSlider.Value).ToString(System.Globalization.CultureInfo.InvariantCulture)
        End If
        If _suppressDirty OrElse ShadowSlider Is Nothing Then Return
        MarkDirty()
        RefreshPreview()
    End Sub

    ''' <summary>
    ''' Passed to the aligner, which runs on a worker thread, so status text is posted through the
    ''' Dispatcher instead of set directly; blank messages are dropped.
    ''' </summary>
    Private Sub ReportAlign(ByVal message As String)
        If String.IsNullOrWhiteSpace(message) Then Return
        Dispatcher.BeginInvoke(New Action(Sub() StatusVideo.Text = message))
    End Sub

    Private Sub Offset_Changed(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Double))
        If _suppressDirty OrElse OffsetSlider Is Nothing Then Return
        MarkDirty()
        RefreshPreview()
    End Sub

    Private Sub BaseBox_LostFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ApplyColourBox(BaseBox, "#C9A6FF")
    End Sub

    Private Sub HighlightBox_LostFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ApplyColourBox(HighlightBox, "#FFFFFF")
    End Sub

    Private Sub ShadowBox_LostFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ApplyColourBox(ShadowBox, "#000000")
    End Sub

    ''' <summary>
    ''' Shared by the three colour boxes on losing focus. It normalizes the typed text, falls back
    ''' to the given default when normalization yields an empty string, writes the result back so
    ''' the box shows the stored form, and forces a preview redraw.
    ''' </summary>
    Private Sub ApplyColourBox(ByVal box As TextBox, ByVal fallback As String)
        If box Is Nothing Then Return
        Dim value As String = LyricColor.Normalize(box.Text)
        If value.Length = 0 Then value = fallback
        box.Text = value
        ' Dirty marking is skipped while loading, but the redraw below still runs.
        If Not _suppressDirty Then MarkDirty()
        _previewKey = ""
        RefreshPreview()
    End Sub

    Private Sub FillColourSwatches()
        FillSwatchRow(BaseSwatches, AddressOf SetBaseColour)
        FillSwatchRow(HighlightSwatches, AddressOf SetHighlightColour)
        FillSwatchRow(ShadowSwatches, AddressOf SetShadowColour)
    End Sub

    ''' <summary>
    ''' Rebuilds one row of 16x16 swatch buttons from LyricColor.Swatches. Each button paints its
    ''' own colour and, on click, passes that hex string to the given setter.
    ''' </summary>
    Private Sub FillSwatchRow(ByVal panel As Panel, ByVal apply As Action(Of String))
        If panel Is Nothing Then Return
        panel.Children.Clear()
        ' Throws if the SwatchButton style resource is absent.
        Dim swatchStyle As Style = CType(FindResource("SwatchButton"), Style)
        For Each hex As String In LyricColor.Swatches
            ' Copied into a variable scoped to this pass, so each click lambda captures its own
            ' colour.
            Dim shade As String = hex
            Dim swatch As New Button()
            swatch.Style = swatchStyle
            swatch.Width = 16
            swatch.Height = 16
            swatch.Background = LyricColor.Brush(shade, shade)
            swatch.Tag = shade
            swatch.ToolTip = shade
            swatch.Margin = New Thickness(0, 0, 3, 0)
            AddHandler swatch.Click, Sub(sender, args) apply(shade)
            panel.Children.Add(swatch)
        Next
    End Sub

    ''' <summary>
    ''' The three swatch setters write the box text directly without normalizing, since the swatch
    ''' list supplies the value; they clear the preview key because colours always change the drawn
    ''' text.
    ''' </summary>
    Private Sub SetBaseColour(ByVal hex As String)
        BaseBox.Text = hex
        If Not _suppressDirty Then MarkDirty()
        _previewKey = ""
        RefreshPreview()
    End Sub

    Private Sub SetHighlightColour(ByVal hex As String)
        HighlightBox.Text = hex
        If Not _suppressDirty Then MarkDirty()
        _previewKey = ""
        RefreshPreview()
    End Sub

    Private Sub SetShadowColour(ByVal hex As String)
        ShadowBox.Text = hex
        If Not _suppressDirty Then MarkDirty()
        _previewKey = ""
        RefreshPreview()
    End Sub

    Private Sub Export_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ExportProject()
    End Sub

    ''' <summary>
    ''' Adds a line holding one empty word. It is placed just after the line of the selected word,
    ''' or at the end when nothing is selected, and its word cell opens for editing.
    ''' </summary>
    Private Sub Add_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim line As New LyricLine()
        Dim first As New LyricWord()
        line.Words.Add(first)
        Dim index As Integer = Lines.Count
        Dim chosen As LyricWord = TryCast(LyricsGrid.SelectedItem, LyricWord)
        If chosen IsNot Nothing AndAlso chosen.Line IsNot Nothing Then
            Dim at As Integer = Lines.IndexOf(chosen.Line)
            If at >= 0 Then index = at + 1
        End If
        ' InsertLine raises CollectionChanged, which rebuilds WordRows, so the new word can be
        ' found by row afterwards.
        InsertLine(line, index)
        Dim row As Integer = WordRows.IndexOf(first)
        SelectWord(row)
        LyricsGrid.CurrentCell = New DataGridCellInfo(first, WordColumn)
        LyricsGrid.Focus()
        ' BeginEdit can fail if the grid isn't ready for editing; the new line still exists, so
        ' the error is ignored.
        Try
            LyricsGrid.BeginEdit()
        Catch
        End Try
    End Sub

    Private Sub Paste_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        PasteLines()
    End Sub

    Private Sub Delete_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        DeleteSelected()
    End Sub

    Private Sub Up_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        MoveSelected(-1)
    End Sub

    Private Sub Down_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        MoveSelected(1)
    End Sub

    ''' <summary>
    ''' The nudge amount in milliseconds comes from the button's Tag, parsed with the invariant
    ''' culture; a Tag of "-100" moves the selected word 100 ms earlier, and a Tag that doesn't
    ''' parse does nothing.
    ''' </summary>
    Private Sub Nudge_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim clicked As Button = TryCast(sender, Button)
        If clicked Is Nothing OrElse clicked.Tag Is Nothing Then Return
        Dim amount As Long
        If Long.TryParse(clicked.Tag.ToString(), System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture, amount) Then
            Nudge(amount)
        End If
    End Sub

    ''' <summary>
    ''' Plays from 200 ms before the selected word's start so its onset is heard; a word starting at
    ''' 150 ms plays from 0, because the seek is clamped.
    ''' </summary>
    Private Sub PlayFrom_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim word As LyricWord = TryCast(LyricsGrid.SelectedItem, LyricWord)
        If word Is Nothing OrElse Not word.StartMs.HasValue Then
            StatusVideo.Text = "Select a timed word to play from."
        ElseIf _video Is Nothing OrElse Not _video.HasMedia Then
            StatusVideo.Text = "Add " & MediaPhrase() & " first."
        Else
            _video.Seek(Math.Max(0L, word.StartMs.Value - 200L))
            _video.Play()
        End If
    End Sub

    ''' <summary>
    ''' Unlike the other style handlers, this one redraws even during loading and has no null guard
    ''' on the control.
    ''' </summary>
    Private Sub FontSlider_Changed(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Double))
        If Not _suppressDirty Then MarkDirty()
        RefreshPreview()
    End Sub

    Private Sub Play_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        TogglePlay()
    End Sub

    Private Sub Back_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        SeekRelative(-5000)
    End Sub

    Private Sub Forward_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        SeekRelative(5000)
    End Sub

    ''' <summary>
    ''' Seek_Down and Seek_Up bracket a thumb drag. While held, the slider shows the drag position,
    ''' and release performs the final exact seek.
    ''' </summary>
    Private Sub Seek_Down(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        _seeking = True
    End Sub

    Private Sub Seek_Up(ByVal sender As Object, ByVal e As MouseEventArgs)
        If Not _seeking Then Return
        _seeking = False
        If _video IsNot Nothing AndAlso _video.HasMedia Then
            _video.Seek(CLng(SeekSlider.Value))
        End If
    End Sub

    ''' <summary>
    ''' Seeks live during a drag, but at most once per 80 ms of TickCount64 time. Changes made by
    ''' OnTick (_updatingSlider) and clicks that didn't start a drag are ignored.
    ''' </summary>
    Private Sub SeekSlider_Changed(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Double))
        If _updatingSlider OrElse _video Is Nothing Then Return
        If Not _seeking Then Return
        Dim tick As Long = Environment.TickCount64
        If tick - _lastSeek < 80 Then Return
        _lastSeek = tick
        _video.Seek(CLng(SeekSlider.Value))
    End Sub

    ''' <summary>
    ''' Forwards the slider value to the session as an integer volume.
    ''' </summary>
    Private Sub VolumeSlider_Changed(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Double))
        If _video Is Nothing Then Return
        _video.SetVolume(CInt(VolumeSlider.Value))
    End Sub

    ''' <summary>
    ''' Turning sync on is refused, and the toggle set back off, when there are no words or no
    ''' playable media. Otherwise it starts at the selected row or the first untimed word, arms that
    ''' row, and starts playback if paused.
    ''' </summary>
    Private Sub SyncToggle_Changed(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If SyncToggle.IsChecked = True Then
            If WordRows.Count = 0 Then
                SyncToggle.IsChecked = False
                Dialogs.Warn("Add lyrics before syncing.")
                Return
            End If
            If _video Is Nothing OrElse Not _video.HasMedia Then
                SyncToggle.IsChecked = False
                Dialogs.Warn(If(_video Is Nothing, "Playback is unavailable." & Environment.NewLine & _videoError, "Add " & MediaPhrase() & " before syncing."))
                Return
            End If
            _syncActive = True
            If LyricsGrid.SelectedIndex >= 0 Then
                _syncIndex = LyricsGrid.SelectedIndex
            Else
                ' FirstUntimed returns 0 when every word is timed, so syncing then re-marks from
                ' the top.
                _syncIndex = FirstUntimed()
            End If
            ApplyArmed()
            SelectWord(_syncIndex)
            If Not _video.IsPlaying Then _video.Play()
        Else
            _syncActive = False
            ApplyArmed()
        End If
        UpdateSyncCaption()
    End Sub

    Private Sub Mark_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        MarkWord()
    End Sub

    Private Sub End_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        MarkEnd()
    End Sub

    ''' <summary>
    ''' A user selection in the grid moves the sync position while sync is on; programmatic
    ''' selections (_selecting) are ignored.
    ''' </summary>
    Private Sub LyricsGrid_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        If _selecting OrElse Not _syncActive Then Return
        If LyricsGrid.SelectedIndex >= 0 Then
            _syncIndex = LyricsGrid.SelectedIndex
            ApplyArmed()
            UpdateSyncCaption()
        End If
    End Sub

    ''' <summary>
    ''' Runs every 50 ms. It first handles a change of calendar day, then bails out with the play
    ''' glyph when no media is loaded. Otherwise it reads the clock, updates the slider and time
    ''' text, swaps the play/pause glyph, and refreshes the preview.
    ''' </summary>
    Private Sub OnTick(ByVal sender As Object, ByVal e As EventArgs)
        If _licenseDay <> Date.Today Then
            _licenseDay = Date.Today
            ApplyWatermark()
            ' Any open About windows are told to refresh their expiry display on the same day
            ' change.
            For Each win As Window In Application.Current.Windows
                Dim about As AboutWindow = TryCast(win, AboutWindow)
                If about IsNot Nothing Then about.RefreshExpiry()
            Next
        End If

        If _video Is Nothing OrElse Not _video.HasMedia Then
            PlayIcon.Text = ChrW(&HE768).ToString()
            Return
        End If

        Dim ms As Long = _video.ClockMs
        Dim duration As Long = _video.DurationMs

        ' Duration may read 0 right after opening, so the shorter-than-lyrics check waits for the
        ' first positive value and then runs only once.
        If _pendingLengthCheck AndAlso duration > 0 Then
            _pendingLengthCheck = False
            WarnIfShorter(duration)
        End If

        ' While the user drags, the slider keeps the drag position and the time text shows that
        ' position instead of the clock.
        If Not _seeking Then
            _updatingSlider = True
            ' A maximum of at least 1 keeps the slider range valid while the duration is still 0.
            SeekSlider.Maximum = Math.Max(1, duration)
            Dim position As Double = Math.Min(SeekSlider.Maximum, ms)
            ' Writes only on a change of more than half a millisecond, avoiding needless
            ' value-changed events on every tick.
            If Math.Abs(SeekSlider.Value - position) > 0.5 Then SeekSlider.Value = position
            _updatingSlider = False
            TimeText.Text = TimeFormat.Format(ms) & " / " & TimeFormat.Format(duration)
        Else
            TimeText.Text = TimeFormat.Format(CLng(SeekSlider.Value)) & " / " & TimeFormat.Format(duration)
        End If

        Dim playing As Boolean = _video.IsPlaying
        PlayIcon.Text = If(playing, ChrW(&HE769).ToString(), ChrW(&HE768).ToString())
        ' The play glyph is nudged 2 units right when paused; the pause glyph sits at zero margin.
        PlayIcon.Margin = If(playing, New Thickness(0), New Thickness(2, 0, 0, 0))

        RefreshPreview()
    End Sub

    ''' <summary>
    ''' Frames are shown only in video mode with a video path set, so audio mode keeps its backdrop
    ''' instead of stray frames.
    ''' </summary>
    Private Sub OnFrame(ByVal bitmap As BitmapSource)
        If IsAudioMode() OrElse String.IsNullOrEmpty(_videoPath) Then Return
        VideoImage.Source = bitmap
        VideoEmpty.Visibility = Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Reported by the session when playback breaks; it replaces the stage with the failure panel
    ''' and the session's message.
    ''' </summary>
    Private Sub OnPlaybackFailed(ByVal message As String)
        AudioBackdrop.Visibility = Visibility.Collapsed
        VideoEmpty.Visibility = Visibility.Visible
        VideoEmptyTitle.Text = If(IsAudioMode(), "This audio could not be played", "This video could not be played")
        VideoEmptyBody.Text = message
        StatusVideo.Text = "Playback failed"
    End Sub

    ''' <summary>
    ''' Any add, remove or move of lines rebuilds the rows, dirties the project, and forces a
    ''' preview redraw by clearing the cache key.
    ''' </summary>
    Private Sub OnLinesChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        RebuildRows()
        MarkDirty()
        UpdateLyricChrome()
        _previewKey = ""
        RefreshPreview()
    End Sub

    ''' <summary>
    ''' Per-word change handler. Display-only properties (armed, current, labels) are ignored so
    ''' that setting them during rebuilds or redraws doesn't mark the project dirty.
    ''' </summary>
    Private Sub OnWordChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        If e.PropertyName = "IsArmed" OrElse e.PropertyName = "IsCurrent" OrElse e.PropertyName = "LineLabel" Then Return
        If e.PropertyName = "WordLabel" Then Return

        Dim word As LyricWord = TryCast(sender, LyricWord)
        ' Text that now holds more than one token is split into separate words; SplitWord does its
        ' own dirty marking and refresh, so this handler returns.
        If word IsNot Nothing AndAlso e.PropertyName = "Text" AndAlso LyricTiming.Tokens(word.Text).Count > 1 Then
            SplitWord(word)
            Return
        End If

        MarkDirty()
        UpdateLyricChrome()
        _previewKey = ""
        RefreshPreview()
        If _syncActive Then UpdateSyncCaption()
    End Sub

    ''' <summary>
    ''' Resets every project field inside a _suppressDirty block, so the resets don't mark the
    ''' project dirty, then clears _dirty explicitly. The chrome is refreshed after the block, once
    ''' suppression is lifted.
    ''' </summary>
    Private Sub NewProject()
        If Not ConfirmDiscard() Then Return
        _suppressDirty = True
        Try
            _projectPath = ""
            _videoPath = ""
            _audioPath = ""
            _mediaKind = "video"
            _pendingLengthCheck = False
            _lengthWarned = False
            ' ApplyKind checks the video button with _suppressMode set, so Mode_Checked doesn't
            ' reload media mid-reset.
            ApplyKind("video")
            ReplaceLines(Array.Empty(Of LyricLine)())
            _currentIndex = -1
            _syncActive = False
            _syncIndex = -1
            SyncToggle.IsChecked = False
            ApplySettingsToUi(New ProjectSettings())
            If _video IsNot Nothing Then _video.CloseMedia()
            VideoImage.Source = Nothing
            ShowEmptyForMode()
            ' Cleared inside the Try so the new project starts clean even though ReplaceLines
            ' raised change events.
            _dirty = False
        Finally
            _suppressDirty = False
        End Try
        UpdateChrome()
        UpdateVideoChrome()
        UpdateLyricChrome()
        UpdateSyncCaption()
        RefreshPreview()
    End Sub

    ''' <summary>
    ''' Opens the chosen file through OpenProject, which handles the unsaved-changes prompt.
    ''' </summary>
    Private Sub OpenProjectDialog()
        Dim dialog As New OpenFileDialog()
        dialog.Filter = "lordeTro Karaoke project (*.ids)|*.ids|All files|*.*"
        dialog.Title = "Open project"
        If dialog.ShowDialog(Me) = True Then OpenProject(dialog.FileName)
    End Sub

    ''' <summary>
    ''' The unsaved prompt comes first, and a load failure leaves the current project untouched. The
    ''' loaded data is applied under _suppressDirty and then marked clean. Media is reopened only
    ''' after suppression ends, with setDirty False, so a missing media file warns but keeps the
    ''' loaded timings.
    ''' </summary>
    Private Sub OpenProject(ByVal filePath As String)
        If Not ConfirmDiscard() Then Return
        ' Lines are rebuilt from the stored records into fresh LyricLine and LyricWord objects so
        ' they can be attached to this window's handlers.
        Dim document As ProjectDocument
        Try
            document = ProjectStore.Load(filePath)
        Catch ex As Exception
            Dialogs.Warn("Could not open this project." & Environment.NewLine & ex.Message)
            Return
        End Try
        _suppressDirty = True
        Try
            _projectPath = filePath
            ' Null paths from the file become empty strings, and any media kind other than "audio"
            ' is treated as video.
            _videoPath = If(document.VideoPath, "")
            _audioPath = If(document.AudioPath, "")
            _mediaKind = If(document.MediaKind = "audio", "audio", "video")
            _pendingLengthCheck = False
            _lengthWarned = False
            ApplyKind(_mediaKind)
            Dim loaded As New List(Of LyricLine)()
            For Each dtoLine As LyricLineDto In document.Lines
                Dim line As New LyricLine() With {.Color = LyricColor.Normalize(dtoLine.Color)}
                If dtoLine.Words IsNot Nothing Then
                    For Each dtoWord As LyricWordDto In dtoLine.Words
                        ' Null word entries are skipped rather than failing the load.
                        If dtoWord Is Nothing Then Continue For
                        line.Words.Add(New LyricWord() With {.Text = If(dtoWord.Text, ""), .StartMs = dtoWord.StartMs, .EndMs = dtoWord.EndMs})
                    Next
                End If
                ' A line with no stored words becomes a single word holding the line's Text, so
                ' every loaded line has at least one row.
                If line.Words.Count = 0 Then line.Words.Add(New LyricWord() With {.Text = If(dtoLine.Text, "")})
                loaded.Add(line)
            Next
            ReplaceLines(loaded)
            _currentIndex = -1
            _syncActive = False
            _syncIndex = -1
            SyncToggle.IsChecked = False
            ' Settings are applied after the lines so the control writes made here also fall under
            ' suppression.
            ApplySettingsToUi(document.Settings)
            _dirty = False
        Finally
            _suppressDirty = False
        End Try
        UpdateChrome()
        UpdateLyricChrome()
        UpdateSyncCaption()
        ' Any media from the previous project is closed before the new project's media path is
        ' checked.
        If _video IsNot Nothing Then _video.CloseMedia()
        VideoImage.Source = Nothing
        Dim media As String = ActiveMediaPath()
        If String.IsNullOrWhiteSpace(media) Then
            ShowEmptyForMode()
        ElseIf Not File.Exists(media) Then
            ShowMissingMedia(media)
            Dialogs.Warn("The " & MediaNoun() & " for this project was not found:" & Environment.NewLine & media)
        Else
            LoadMedia(media, False)
        End If
        UpdateVideoChrome()
        RefreshPreview()
    End Sub

    ''' <summary>
    ''' Returns whether the project was written. ConfirmDiscard relies on this, so a cancelled Save
    ''' As also cancels the close or open that asked.
    ''' </summary>
    Private Function SaveProject() As Boolean
        If String.IsNullOrEmpty(_projectPath) Then Return SaveAs()
        Return WriteProject(_projectPath)
    End Function

    ''' <summary>
    ''' Suggests a file name: the current project's name and folder, else the active media's base
    ''' name with ".ids", else "Untitled.ids". Returns False when the dialog is dismissed.
    ''' </summary>
    Private Function SaveAs() As Boolean
        Dim dialog As New SaveFileDialog()
        dialog.Filter = "lordeTro Karaoke project (*.ids)|*.ids"
        dialog.DefaultExt = ".ids"
        dialog.AddExtension = True
        dialog.Title = "Save project"
        If Not String.IsNullOrEmpty(_projectPath) Then
            dialog.FileName = Path.GetFileName(_projectPath)
            dialog.InitialDirectory = Path.GetDirectoryName(_projectPath)
        ElseIf Not String.IsNullOrEmpty(PreferredNameSource()) Then
            dialog.FileName = Path.GetFileNameWithoutExtension(PreferredNameSource()) & ".ids"
        Else
            dialog.FileName = "Untitled.ids"
        End If
        If dialog.ShowDialog(Me) <> True Then Return False
        Return WriteProject(dialog.FileName)
    End Function

    ''' <summary>
    ''' On success, the path becomes the current project and the dirty flag clears; on failure a
    ''' warning is shown, nothing changes, and False is returned.
    ''' </summary>
    Private Function WriteProject(ByVal filePath As String) As Boolean
        Try
            ' The media kind is read from the mode button at save time, not from _mediaKind.
            ProjectStore.Save(filePath, _videoPath, _audioPath, If(IsAudioMode(), "audio", "video"), CurrentSettings(), Lines)
            _projectPath = filePath
            _dirty = False
            UpdateChrome()
            Return True
        Catch ex As Exception
            Dialogs.Warn("Could not save the project." & Environment.NewLine & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when it is fine to proceed. Clean projects pass straight through; Yes saves and
    ''' proceeds only if the save succeeds; No discards; Cancel stops.
    ''' </summary>
    Private Function ConfirmDiscard() As Boolean
        If Not _dirty Then Return True
        Dim projectName As String = If(String.IsNullOrEmpty(_projectPath), "Untitled", Path.GetFileName(_projectPath))
        Dim result As MessageBoxResult = MessageBox.Show("Save changes to " & projectName & "?", "lordeTro Karaoke Maker", MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
        If result = MessageBoxResult.Cancel Then Return False
        If result = MessageBoxResult.No Then Return True
        Return SaveProject()
    End Function

    ''' <summary>
    ''' Export needs the active media file on disk and at least one timed word. Blank words are left
    ''' out of both counts.
    ''' </summary>
    Private Sub ExportProject()
        Dim media As String = ActiveMediaPath()
        If String.IsNullOrWhiteSpace(media) OrElse Not File.Exists(media) Then
            Dialogs.Warn("Add " & MediaPhrase() & " before exporting. The file has to be on this PC.")
            Return
        End If

        Dim timed As Integer = 0
        Dim words As Integer = 0
        For Each word As LyricWord In WordRows
            If String.IsNullOrWhiteSpace(word.Text) Then Continue For
            words += 1
            If word.StartMs.HasValue Then timed += 1
        Next

        ' With 10 non-blank words of which 7 are timed, the prompt reports 3 untimed and asks to
        ' export the 7.
        If timed = 0 Then
            Dialogs.Warn("Give the words start times before exporting. Turn on Sync and press Space as each word is sung, or use Auto sync.")
            Return
        End If

        If timed < words Then
            Dim untimed As Integer = words - timed
            Dim choice As MessageBoxResult = MessageBox.Show(untimed.ToString() & " word(s) have no start time, so they stay in the base colour. Export the " & timed.ToString() & " timed word(s)?", "lordeTro Karaoke Maker", MessageBoxButton.OKCancel, MessageBoxImage.Question)
            If choice <> MessageBoxResult.OK Then Return
        End If

        ' The export window gets copied lines from SnapshotLines, not the live collection, plus
        ' the current settings and duration, which is 0 with no session.
        Dim export As New ExportWindow(media, SnapshotLines(), CurrentSettings(), If(_video Is Nothing, 0L, _video.DurationMs), IsAudioMode())
        export.Owner = Me
        export.ShowDialog()
    End Sub

    ''' <summary>
    ''' Records the path and opens it in the session; setDirty False is used when reopening a
    ''' project's own media. With no session, the path is still stored so it is saved with the
    ''' project.
    ''' </summary>
    Private Sub LoadMedia(ByVal filePath As String, Optional ByVal setDirty As Boolean = True)
        ' Arms a single shorter-than-lyrics check that OnTick runs once the duration is known.
        _pendingLengthCheck = True
        _lengthWarned = False

        If _video Is Nothing Then
            If IsAudioMode() Then
                _audioPath = filePath
            Else
                _videoPath = filePath
            End If
            If setDirty Then MarkDirty()
            ShowVideoEmpty("Playback is unavailable", _videoError)
            UpdateVideoChrome()
            Return
        End If

        ' The path fields are assigned only after Open succeeds, so a file that fails to open
        ' leaves the previous path stored.
        Try
            VideoImage.Source = Nothing
            Dim title As String = If(IsAudioMode(), "Opening audio", "Opening video")
            ShowVideoEmpty(title, Path.GetFileName(filePath))
            _video.Open(filePath)
            _video.SetVolume(CInt(VolumeSlider.Value))
            ' Audio mode hides the video image and shows the backdrop; video mode shows the image
            ' and leaves the empty panel up until the first frame arrives in OnFrame.
            If IsAudioMode() Then
                _audioPath = filePath
                VideoImage.Visibility = Visibility.Collapsed
                AudioBackdrop.Visibility = Visibility.Visible
                VideoEmpty.Visibility = Visibility.Collapsed
            Else
                _videoPath = filePath
                VideoImage.Visibility = Visibility.Visible
                AudioBackdrop.Visibility = Visibility.Collapsed
            End If
            If setDirty Then MarkDirty()
            UpdateVideoChrome()
            RefreshPreview()
        Catch ex As Exception
            AudioBackdrop.Visibility = Visibility.Collapsed
            ShowVideoEmpty(If(IsAudioMode(), "This audio could not be opened", "This video could not be opened"), ex.Message)
            Dialogs.Warn("Could not open this " & MediaNoun() & "." & Environment.NewLine & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Routes dropped or command-line files by extension: .ids opens as a project, while video and
    ''' audio extensions switch the mode first so LoadMedia stores the path in the matching field.
    ''' </summary>
    Private Sub HandleIncomingFile(ByVal filePath As String)
        If filePath.EndsWith(".ids", StringComparison.OrdinalIgnoreCase) Then
            OpenProject(filePath)
        ElseIf IsVideoFile(filePath) Then
            ApplyKind("video")
            LoadMedia(filePath, True)
        ElseIf IsAudioFile(filePath) Then
            ApplyKind("audio")
            LoadMedia(filePath, True)
        Else
            Dialogs.Warn("Drop a video (mp4, mkv, avi, mov, wmv), an audio file (mp3, wav, flac, m4a, aac), or an lordeTro project (.ids).")
        End If
    End Sub

    ''' <summary>
    ''' Appends one lyric line per non-blank clipboard line, then selects the first pasted word.
    ''' Clipboard access can throw, so both the check and the read sit in the Try.
    ''' </summary>
    Private Sub PasteLines()
        Dim raw As String
        Try
            If Not Clipboard.ContainsText() Then
                StatusVideo.Text = "The clipboard has no text to paste."
                Return
            End If
            raw = Clipboard.GetText()
        Catch
            StatusVideo.Text = "The clipboard could not be read."
            Return
        End Try

        ' CRLF and lone CR are both folded to LF before splitting, so text from any line-ending
        ' style yields one part per line.
        Dim parts As String() = raw.Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Split(vbLf)
        Dim added As Integer = 0
        Dim first As LyricLine = Nothing
        For Each part As String In parts
            Dim text As String = part.Trim()
            If text.Length = 0 Then Continue For
            Dim line As LyricLine = LyricTiming.LineFromText(text)
            ' Each insert raises CollectionChanged and rebuilds WordRows, so the first line's word
            ' is in WordRows by the time it is selected below.
            InsertLine(line, Lines.Count)
            If first Is Nothing Then first = line
            added += 1
        Next

        If added = 0 Then
            StatusVideo.Text = "The clipboard did not contain any lyric lines."
            Return
        End If

        If first IsNot Nothing AndAlso first.Words.Count > 0 Then
            SelectWord(WordRows.IndexOf(first.Words(0)))
        End If
        StatusVideo.Text = "Pasted " & added.ToString() & " line" & If(added = 1, "", "s") & "."
    End Sub

    ''' <summary>
    ''' Removes the selected words and drops lines left with no words. Removing a whole line
    ''' rebuilds rows through CollectionChanged; otherwise only Words changed, so the rows are
    ''' rebuilt directly.
    ''' </summary>
    Private Sub DeleteSelected()
        ' The selection is copied to a list first because removing words changes it.
        Dim words As List(Of LyricWord) = LyricsGrid.SelectedItems.Cast(Of LyricWord)().ToList()
        If words.Count = 0 Then Return
        Dim emptied As New List(Of LyricLine)()
        For Each word As LyricWord In words
            DetachWord(word)
            If word.Line IsNot Nothing Then
                word.Line.Words.Remove(word)
                If word.Line.Words.Count = 0 Then emptied.Add(word.Line)
            End If
        Next
        For Each line As LyricLine In emptied.Distinct()
            Lines.Remove(line)
        Next
        If emptied.Count = 0 Then RebuildRows()
        MarkDirty()
        ' The current-word index is reset since row positions shifted; the next preview recomputes
        ' it.
        _currentIndex = -1
        _previewKey = ""
        UpdateLyricChrome()
        RefreshPreview()
    End Sub

    ''' <summary>
    ''' Moves the selected word's whole line up (-1) or down (+1); moves past the first or last line
    ''' are ignored.
    ''' </summary>
    Private Sub MoveSelected(ByVal delta As Integer)
        Dim word As LyricWord = TryCast(LyricsGrid.SelectedItem, LyricWord)
        If word Is Nothing OrElse word.Line Is Nothing Then Return
        Dim index As Integer = Lines.IndexOf(word.Line)
        Dim target As Integer = index + delta
        If index < 0 OrElse target < 0 OrElse target >= Lines.Count Then Return
        ' Move raises CollectionChanged, which rebuilds the rows, so the word's new row is found
        ' afterwards.
        Lines.Move(index, target)
        SelectWord(WordRows.IndexOf(word))
    End Sub

    ''' <summary>
    ''' Shifts the selected word's start by delta ms, clamped at 0, and moves its end by the same
    ''' applied shift while keeping it at least 40 ms after the start.
    ''' </summary>
    Private Sub Nudge(ByVal delta As Long)
        Dim word As LyricWord = TryCast(LyricsGrid.SelectedItem, LyricWord)
        If word Is Nothing Then
            StatusVideo.Text = "Select a word to nudge."
            Return
        End If
        If Not word.StartMs.HasValue Then
            StatusVideo.Text = "This word has no start time yet."
            Return
        End If
        Dim value As Long = Math.Max(0L, word.StartMs.Value + delta)
        ' The applied shift can be smaller than delta after clamping: start 1000, end 1500 and
        ' delta -2000 give start 0, shift -1000, end 500.
        Dim shift As Long = value - word.StartMs.Value
        word.StartMs = value
        ' Start 1000, end 1030 and delta +100 give start 1100; the end would be 1130 but is raised
        ' to 1140.
        If word.EndMs.HasValue Then word.EndMs = Math.Max(value + 40, word.EndMs.Value + shift)
        StatusVideo.Text = "Line " & word.LineLabel & " word " & word.WordLabel & " is now " & TimeFormat.Format(word.StartMs) & "."
    End Sub

    ''' <summary>
    ''' Core of Space syncing. It writes the clock time as the armed word's start, closes the
    ''' previous word's end at the same moment, and advances the armed row.
    ''' </summary>
    Private Sub MarkWord()
        If WordRows.Count = 0 Then
            Dialogs.Warn("Add lyrics before syncing.")
            Return
        End If
        If _video Is Nothing OrElse Not _video.HasMedia Then
            Dialogs.Warn("Add " & MediaPhrase() & " before marking times.")
            Return
        End If
        ' Checking the toggle runs SyncToggle_Changed; if that refuses, sync is still off and
        ' marking stops.
        If Not _syncActive Then
            SyncToggle.IsChecked = True
            If Not _syncActive Then Return
        End If
        ' An out-of-range sync position restarts at the first row.
        If _syncIndex < 0 OrElse _syncIndex >= WordRows.Count Then _syncIndex = 0

        Dim clockMs As Long = _video.ClockMs
        ' The previous word gets an end only if it has a start before the clock. With the previous
        ' word starting at 11500 and the clock at 12000, its end becomes 12000; with a start at
        ' 12500 it is left alone.
        If _syncIndex > 0 Then
            Dim previous As LyricWord = WordRows(_syncIndex - 1)
            If previous.StartMs.HasValue AndAlso clockMs > previous.StartMs.Value Then
                previous.EndMs = clockMs
            End If
        End If

        Dim word As LyricWord = WordRows(_syncIndex)
        word.StartMs = clockMs
        ' The position stays on the last row after it is marked, so further presses re-mark that
        ' word.
        If _syncIndex < WordRows.Count - 1 Then _syncIndex += 1
        ApplyArmed()
        SelectWord(_syncIndex)
        UpdateSyncCaption()
        StatusVideo.Text = "Marked """ & word.Text & """ at " & TimeFormat.Format(clockMs) & "."
    End Sub

    ''' <summary>
    ''' Sets an end time on the word just marked. After MarkWord advances to an untimed row, the end
    ''' goes to the row before it.
    ''' </summary>
    Private Sub MarkEnd()
        If Not _syncActive Then
            SyncToggle.IsChecked = True
            If Not _syncActive Then Return
        End If
        If _video Is Nothing OrElse Not _video.HasMedia Then
            Dialogs.Warn("Add " & MediaPhrase() & " before marking times.")
            Return
        End If
        If _syncIndex < 0 OrElse WordRows.Count = 0 Then Return
        Dim index As Integer = _syncIndex
        ' Row 5 untimed after row 4 was marked sends the end to row 4; an untimed first row stays
        ' and is rejected below.
        If Not WordRows(index).StartMs.HasValue AndAlso index > 0 Then index -= 1
        Dim word As LyricWord = WordRows(index)
        If Not word.StartMs.HasValue Then
            StatusVideo.Text = "Mark a word start first."
            Return
        End If
        Dim clockMs As Long = _video.ClockMs
        ' The end must be strictly after the start; an equal or earlier clock is refused without
        ' changing anything.
        If clockMs <= word.StartMs.Value Then
            StatusVideo.Text = "The end time has to be after the start."
            Return
        End If
        word.EndMs = clockMs
        StatusVideo.Text = "Line " & word.LineLabel & " word """ & word.Text & """ ends at " & TimeFormat.Format(clockMs) & "."
    End Sub

    Private Sub TogglePlay()
        If _video Is Nothing OrElse Not _video.HasMedia Then
            StatusVideo.Text = "Add " & MediaPhrase() & " first."
            Return
        End If
        _video.Toggle()
    End Sub

    ''' <summary>
    ''' Seeks by delta ms from the current clock, never below 0; seeking past the end is left to the
    ''' session.
    ''' </summary>
    Private Sub SeekRelative(ByVal delta As Long)
        If _video Is Nothing OrElse Not _video.HasMedia Then Return
        _video.Seek(Math.Max(0L, _video.ClockMs + delta))
    End Sub

    ''' <summary>
    ''' Attaches the word handlers before inserting, so the rebuild triggered by the insert already
    ''' sees attached words. An index outside 0..Count-1 appends.
    ''' </summary>
    Private Sub InsertLine(ByVal line As LyricLine, ByVal index As Integer)
        AttachLine(line)
        If index < 0 OrElse index >= Lines.Count Then
            Lines.Add(line)
        Else
            Lines.Insert(index, line)
        End If
    End Sub

    ''' <summary>
    ''' Each removal and each insert raises CollectionChanged, so the rows are rebuilt once per
    ''' line; handlers are detached from the old words first.
    ''' </summary>
    Private Sub ReplaceLines(ByVal items As IEnumerable(Of LyricLine))
        ' Loops over a copy because Lines is modified inside the loop.
        For Each existing As LyricLine In Lines.ToList()
            DetachLine(existing)
            Lines.Remove(existing)
        Next
        For Each line As LyricLine In items
            InsertLine(line, Lines.Count)
        Next
    End Sub

    Private Sub AttachLine(ByVal line As LyricLine)
        If line Is Nothing OrElse line.Words Is Nothing Then Return
        For Each word As LyricWord In line.Words
            AttachWord(word, line)
        Next
    End Sub

    ''' <summary>
    ''' Sets the back-reference to the owning line used by moves, deletes and splits.
    ''' </summary>
    Private Sub AttachWord(ByVal word As LyricWord, ByVal line As LyricLine)
        If word Is Nothing Then Return
        word.Line = line
        ' Removing before adding keeps exactly one subscription even if a word is attached twice.
        RemoveHandler word.PropertyChanged, AddressOf OnWordChanged
        AddHandler word.PropertyChanged, AddressOf OnWordChanged
    End Sub

    Private Sub DetachLine(ByVal line As LyricLine)
        If line Is Nothing OrElse line.Words Is Nothing Then Return
        For Each word As LyricWord In line.Words
            DetachWord(word)
        Next
    End Sub

    ''' <summary>
    ''' Detaching stops edits to removed words from dirtying the project or reaching the preview.
    ''' </summary>
    Private Sub DetachWord(ByVal word As LyricWord)
        If word Is Nothing Then Return
        RemoveHandler word.PropertyChanged, AddressOf OnWordChanged
    End Sub

    ''' <summary>
    ''' Flattens Lines into WordRows, assigning each word its owning line and 1-based line and word
    ''' labels. It restores the previous selection if that word survives and keeps the sync position
    ''' in range.
    ''' </summary>
    Private Sub RebuildRows()
        ' The clear and refill fire grid selection changes that must not move the sync position.
        _selecting = True
        Dim chosen As LyricWord = TryCast(LyricsGrid.SelectedItem, LyricWord)
        WordRows.Clear()
        For lineIndex As Integer = 0 To Lines.Count - 1
            Dim line As LyricLine = Lines(lineIndex)
            If line.Words Is Nothing Then
                Continue For
            End If
            Dim label As String = (lineIndex + 1).ToString(System.Globalization.CultureInfo.InvariantCulture)
            For wordIndex As Integer = 0 To line.Words.Count - 1
                Dim word As LyricWord = line.Words(wordIndex)
                If word Is Nothing Then
                    Continue For
                End If
                ' Re-setting Line here keeps the back-reference right after words are moved or
                ' inserted directly into line.Words.
                word.Line = line
                word.LineLabel = label
                word.WordLabel = (wordIndex + 1).ToString(System.Globalization.CultureInfo.InvariantCulture)
                WordRows.Add(word)
            Next
        Next
        If chosen IsNot Nothing AndAlso WordRows.Contains(chosen) Then
            LyricsGrid.SelectedItem = chosen
        End If
        _selecting = False
        ' The sync position is clamped to the last row or set to -1 when empty, then re-armed; a
        ' position past a shrunk list such as 9 with 6 rows becomes 5.
        If _syncActive Then
            If WordRows.Count = 0 Then
                _syncIndex = -1
            ElseIf _syncIndex >= WordRows.Count Then
                _syncIndex = WordRows.Count - 1
            End If
            ApplyArmed()
            UpdateSyncCaption()
        End If
    End Sub

    ''' <summary>
    ''' Re-entry guard for SplitWord while it is replacing words in a line.
    ''' </summary>
    Private _splitting As Boolean

    ''' <summary>
    ''' Replaces one word whose text holds several tokens with one word per token, in place. The
    ''' first piece keeps the original start and the last piece keeps its end, so for pieces A and B
    ''' of a word timed 1000 to 2000, A starts at 1000 and B ends at 2000.
    ''' </summary>
    Private Sub SplitWord(ByVal word As LyricWord)
        If _splitting OrElse word Is Nothing OrElse word.Line Is Nothing Then Return
        Dim pieces As List(Of String) = LyricTiming.Tokens(word.Text)
        If pieces.Count <= 1 Then Return
        _splitting = True
        Try
            Dim line As LyricLine = word.Line
            Dim index As Integer = line.Words.IndexOf(word)
            If index < 0 Then Return
            Dim built As New List(Of LyricWord)()
            For i As Integer = 0 To pieces.Count - 1
                Dim piece As New LyricWord() With {.Text = pieces(i)}
                If i = 0 Then piece.StartMs = word.StartMs
                If i = pieces.Count - 1 Then piece.EndMs = word.EndMs
                built.Add(piece)
            Next
            ' The old word is detached before removal so it raises no more change events.
            DetachWord(word)
            line.Words.RemoveAt(index)
            For i As Integer = 0 To built.Count - 1
                AttachWord(built(i), line)
                line.Words.Insert(index + i, built(i))
            Next
        Finally
            _splitting = False
        End Try
        ' Only line.Words changed, not Lines, so the rows and chrome are refreshed here
        ' explicitly.
        RebuildRows()
        MarkDirty()
        UpdateLyricChrome()
        _previewKey = ""
        RefreshPreview()
    End Sub

    ''' <summary>
    ''' Out-of-range indexes, including -1 from IndexOf, are ignored. The selection is made under
    ''' _selecting so it doesn't move the sync position.
    ''' </summary>
    Private Sub SelectWord(ByVal index As Integer)
        If index < 0 OrElse index >= WordRows.Count Then Return
        _selecting = True
        LyricsGrid.SelectedIndex = index
        LyricsGrid.ScrollIntoView(WordRows(index))
        _selecting = False
    End Sub

    ''' <summary>
    ''' At most one row is armed: the sync position, and only while sync is active.
    ''' </summary>
    Private Sub ApplyArmed()
        For index As Integer = 0 To WordRows.Count - 1
            WordRows(index).IsArmed = _syncActive AndAlso index = _syncIndex
        Next
    End Sub

    ''' <summary>
    ''' Returns 0 when every word is timed or when there are no rows.
    ''' </summary>
    Private Function FirstUntimed() As Integer
        For index As Integer = 0 To WordRows.Count - 1
            If Not WordRows(index).StartMs.HasValue Then Return index
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Draws a word as two stacked copies, the base colour under and the highlight over, with the
    ''' top copy clipped to the sung fraction of the measured width. A 120-unit-wide word at
    ''' fraction 0.25 shows 30 units of highlight.
    ''' </summary>
    Private Function DynamicFill(ByVal text As String, ByVal fraction As Double, ByVal baseBrush As Brush, ByVal highBrush As Brush, ByVal family As FontFamily, ByVal textSize As Double) As Inline
        Dim f As Double = fraction
        ' Fractions outside 0..1 are clamped, so early or late clocks show none or all of the
        ' fill.
        If f < 0 Then f = 0
        If f > 1 Then f = 1

        Dim under As New TextBlock() With {.Text = text, .Foreground = baseBrush, .FontFamily = family, .FontSize = textSize, .FontWeight = FontWeights.SemiBold}
        Dim over As New TextBlock() With {.Text = text, .Foreground = highBrush, .FontFamily = family, .FontSize = textSize, .FontWeight = FontWeights.SemiBold}
        ' Measured with unlimited space to get the single-line width; the height is kept at least
        ' 1 so the clip is never empty.
        under.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
        Dim fillWidth As Double = Math.Max(0.0, under.DesiredSize.Width)
        Dim fillHeight As Double = Math.Max(1.0, under.DesiredSize.Height)
        over.Clip = New RectangleGeometry(New Rect(0, 0, fillWidth * f, fillHeight))

        Dim host As New Grid() With {.Width = fillWidth, .Height = fillHeight}
        host.Children.Add(under)
        host.Children.Add(over)

        Dim container As New InlineUIContainer(host)
        ' Centres the inline on the baseline so the filled word sits level with neighbouring Run
        ' text.
        container.BaselineAlignment = BaselineAlignment.Center
        Return container
    End Function

    ''' <summary>
    ''' Cache key of the last drawn overlay; setting it to "" forces the next RefreshPreview to
    ''' redraw.
    ''' </summary>
    Private _previewKey As String = ""

    ''' <summary>
    ''' Redraws the lyric overlay from the clock, lines and settings. It first marks the current
    ''' word in the grid, then builds a key from everything that affects the drawing and returns
    ''' early when the key matches the last one. Because OnTick calls this every 50 ms, the key
    ''' check is what keeps redraws rare outside dynamic fills.
    ''' </summary>
    Private Sub RefreshPreview()
        If LyricOverlay Is Nothing OrElse Not Me.IsLoaded Then Return

        ' With no media the clock reads 0, so the preview shows the opening lines.
        Dim clock As Long = If(_video IsNot Nothing AndAlso _video.HasMedia, _video.ClockMs, 0L)
        Dim duration As Long = If(_video Is Nothing, 0L, _video.DurationMs)

        Dim places As List(Of WordPlace) = LyricTiming.Places(Lines)

        Dim current As Integer = LyricTiming.WordIndexAt(places, clock, duration)
        Dim currentWord As LyricWord = Nothing
        If current >= 0 Then currentWord = places(current).Word

        ' Only words whose flag actually changes are written, limiting change notifications per
        ' tick.
        For Each word As LyricWord In WordRows
            Dim highlight As Boolean = word Is currentWord
            If word.IsCurrent <> highlight Then word.IsCurrent = highlight
        Next
        _currentIndex = current

        Dim settings As ProjectSettings = CurrentSettings()
        Dim focusLine As Integer = LyricTiming.FocusLine(Lines, clock, duration)
        ' With no lines, focusLine is 0 and lastLine becomes -1, which clears the overlay below.
        If Lines.Count = 0 Then focusLine = 0
        Dim visible As Integer = LyricColor.NormalizeVisibleLines(settings.VisibleLines)
        Dim lastLine As Integer = Math.Min(Lines.Count - 1, focusLine + visible - 1)
        Dim align As String = LyricColor.NormalizeAlign(settings.Align)
        Dim highlightStyle As String = LyricColor.NormalizeStyle(settings.HighlightStyle)
        ' The shadow is drawn only when enabled and its size is above 0.
        Dim shadow As Boolean = settings.ShadowEnabled AndAlso settings.ShadowSize > 0
        Dim fraction As Double = 0.0
        Dim fillEnd As Long? = Nothing
        ' The partial fill applies only in dynamic style and only when the timing code gives the
        ' current word a fill end.
        If highlightStyle = "dynamic" Then fillEnd = LyricTiming.FillEnd(currentWord)
        If fillEnd.HasValue Then fraction = LyricTiming.SungFraction(currentWord.StartMs.Value, fillEnd.Value, clock)

        Dim key As String = focusLine.ToString() & "|" & current.ToString() & "|" & settings.BaseColor & "|" & settings.HighlightColor & "|" & settings.FontFamily & "|" & settings.ActiveFontSize.ToString(System.Globalization.CultureInfo.InvariantCulture) & "|" & settings.Position & "|" & settings.VerticalOffset.ToString(System.Globalization.CultureInfo.InvariantCulture) & "|" & align & "|" & highlightStyle & "|" & visible.ToString(System.Globalization.CultureInfo.InvariantCulture) & "|" & shadow.ToString() & "|" & settings.ShadowSize.ToString(System.Globalization.CultureInfo.InvariantCulture) & "|" & settings.ShadowColor
        ' In dynamic style the key also carries the clock while a word is filling, so the fill
        ' redraws every tick, plus the index of each finished word, so finishing a word triggers a
        ' redraw.
        If highlightStyle = "dynamic" Then
            If fillEnd.HasValue Then key &= "|" & clock.ToString(System.Globalization.CultureInfo.InvariantCulture)
            For index As Integer = 0 To places.Count - 1
                If LyricTiming.HasFinished(places, index, clock, duration) Then key &= "|" & index.ToString(System.Globalization.CultureInfo.InvariantCulture)
            Next
        End If
        ' The text of each visible line is part of the key, so edits to on-screen lines redraw.
        For i As Integer = Math.Max(0, focusLine) To lastLine
            key &= "|" & Lines(i).Text
        Next
        ' Layout runs before the cache check, so position, offset and watermark spacing update
        ' even when the text is unchanged.
        ApplyLyricLayout(settings)
        If key = _previewKey Then Return
        _previewKey = key

        LyricOverlay.Children.Clear()
        ' After the key is stored, an empty lyric list or window leaves the overlay blank.
        If Lines.Count = 0 OrElse lastLine < focusLine Then Return

        Dim base As SolidColorBrush = LyricColor.Brush(settings.BaseColor, "#C9A6FF")
        Dim highlightBrush As SolidColorBrush = LyricColor.Brush(settings.HighlightColor, "#FFFFFF")
        Dim textAlign As TextAlignment = TextAlignment.Left
        If align = "center" Then textAlign = TextAlignment.Center
        If align = "right" Then textAlign = TextAlignment.Right
        Dim family As FontFamily
        ' A font name the system can't build falls back to Segoe UI.
        Try
            family = New FontFamily(settings.FontFamily)
        Catch
            family = New FontFamily("Segoe UI")
        End Try

        For index As Integer = focusLine To lastLine
            Dim lineBlock As New TextBlock() With {.TextAlignment = textAlign, .TextWrapping = TextWrapping.Wrap, .FontFamily = family, .FontSize = settings.ActiveFontSize, .FontWeight = FontWeights.SemiBold, .Margin = New Thickness(0, 0, 0, 8)}
            ' Example shadow size 8 gives blur radius 12 and depth 2.8; small sizes are raised to
            ' at least blur 2 and depth 1.
            If shadow Then
                Dim shadowSize As Double = LyricColor.NormalizeShadowSize(settings.ShadowSize)
                lineBlock.Effect = New System.Windows.Media.Effects.DropShadowEffect() With {.BlurRadius = Math.Max(2.0, shadowSize * 1.5), .ShadowDepth = Math.Max(1.0, shadowSize * 0.35), .Direction = 315, .Color = LyricColor.Brush(settings.ShadowColor, "#000000").Color, .Opacity = 0.9}
            End If
            Dim line As LyricLine = Lines(index)
            Dim hasWord As Boolean = False
            If line.Words IsNot Nothing Then
                For Each word As LyricWord In line.Words
                    If word Is Nothing OrElse String.IsNullOrWhiteSpace(word.Text) Then Continue For
                    ' Words are joined with single spaces; null and blank words are skipped
                    ' without adding a gap.
                    If hasWord Then lineBlock.Inlines.Add(New Run(" "))

                    ' Only the current word gets the two-layer fill.
                    If fillEnd.HasValue AndAlso word Is currentWord Then
                        lineBlock.Inlines.Add(DynamicFill(word.Text, fraction, base, highlightBrush, family, settings.ActiveFontSize))
                    Else
                        Dim wordBrush As SolidColorBrush = base
                        Dim useHighlight As Boolean = False
                        ' Colour rules for other words: static highlights every word; scroll
                        ' highlights only the current word; dynamic highlights words that have
                        ' finished; anything else stays in the base colour.
                        If highlightStyle = "static" Then
                            useHighlight = True
                        ElseIf highlightStyle = "scroll" AndAlso word Is currentWord Then
                            useHighlight = True
                        ElseIf highlightStyle = "dynamic" AndAlso LyricTiming.WordHasFinished(places, word, clock, duration) Then
                            useHighlight = True
                        End If
                        If useHighlight Then wordBrush = highlightBrush
                        lineBlock.Inlines.Add(New Run(word.Text) With {.Foreground = wordBrush})
                    End If

                    hasWord = True
                Next
            End If
            ' Lines with no visible words add no block, so they take up no space in the overlay.
            If hasWord Then LyricOverlay.Children.Add(lineBlock)
        Next
    End Sub

    ''' <summary>
    ''' Shows line, word and timed-word counts and shows the empty-lyrics hint when there are no
    ''' lines.
    ''' </summary>
    Private Sub UpdateLyricChrome()
        If LineCountText Is Nothing Then Return
        Dim timed As Integer = 0
        For Each word As LyricWord In WordRows
            If word.StartMs.HasValue Then timed += 1
        Next
        LineCountText.Text = Lines.Count.ToString() & " lines  ·  " & WordRows.Count.ToString() & " words  ·  " & timed.ToString() & " timed"
        LyricsEmpty.Visibility = If(Lines.Count = 0, Visibility.Visible, Visibility.Collapsed)
    End Sub

    ''' <summary>
    ''' Shows the media chip and status for the active mode's path; a stored path with no file on
    ''' disk gets a "(file not found)" suffix.
    ''' </summary>
    Private Sub UpdateVideoChrome()
        Dim media As String = ActiveMediaPath()
        Dim hasMedia As Boolean = Not String.IsNullOrWhiteSpace(media)
        VideoChip.Visibility = If(hasMedia, Visibility.Visible, Visibility.Collapsed)
        ApplyModeChrome()
        If Not hasMedia Then
            StatusVideo.Text = If(IsAudioMode(), "No audio", "No video")
        Else
            Dim fileName As String = Path.GetFileName(media)
            VideoChipText.Text = fileName
            If File.Exists(media) Then
                StatusVideo.Text = fileName
            Else
                StatusVideo.Text = fileName & " (file not found)"
            End If
        End If
    End Sub

    Private Sub ShowVideoEmpty(ByVal title As String, ByVal body As String)
        VideoEmpty.Visibility = Visibility.Visible
        VideoEmptyTitle.Text = title
        VideoEmptyBody.Text = body
    End Sub

    ''' <summary>
    ''' Shows the usage hint unless sync is on with a valid position. Otherwise it names the armed
    ''' word and says "Re-mark" when that word already has a start.
    ''' </summary>
    Private Sub UpdateSyncCaption()
        If SyncCaption Is Nothing Then Return
        If Not _syncActive OrElse WordRows.Count = 0 OrElse _syncIndex < 0 OrElse _syncIndex >= WordRows.Count Then
            SyncCaption.Text = "Turn on Sync, play, and press Space as each word is sung. Space sets that word's start, and the previous word ends at that moment."
            Return
        End If
        Dim word As LyricWord = WordRows(_syncIndex)
        Dim mode As String = If(word.StartMs.HasValue, "Re-mark", "Next")
        SyncCaption.Text = mode & "  ·  line " & word.LineLabel & "  ·  word " & word.WordLabel & "  ·  " & word.Text
    End Sub

    ''' <summary>
    ''' Title and status show the project file name, or "Untitled", with an unsaved marker while
    ''' dirty.
    ''' </summary>
    Private Sub UpdateChrome()
        Dim caption As String = If(String.IsNullOrEmpty(_projectPath), "Untitled", Path.GetFileName(_projectPath))
        If _dirty Then caption &= "  ·  Unsaved"
        StatusProject.Text = caption
        Me.Title = "lordeTro Karaoke Maker - " & caption
    End Sub

    ''' <summary>
    ''' Ignored during loads; the chrome is updated only on the first change, so repeated edits
    ''' don't rewrite the title.
    ''' </summary>
    Private Sub MarkDirty()
        If _suppressDirty OrElse _dirty Then Return
        _dirty = True
        UpdateChrome()
    End Sub

    ''' <summary>
    ''' Deep copy of lines and words with text and times only; the copies have no owning-line link
    ''' or handlers, so later grid edits don't reach the exported data.
    ''' </summary>
    Private Function SnapshotLines() As List(Of LyricLine)
        Dim copy As New List(Of LyricLine)()
        For Each source As LyricLine In Lines
            Dim line As New LyricLine() With {.Color = source.Color}
            If source.Words IsNot Nothing Then
                For Each word As LyricWord In source.Words
                    line.Words.Add(New LyricWord() With {.Text = word.Text, .StartMs = word.StartMs, .EndMs = word.EndMs})
                Next
            End If
            copy.Add(line)
        Next
        Return copy
    End Function

    ''' <summary>
    ''' Walks up the visual tree from the focused element; any TextBox ancestor, such as a grid cell
    ''' editor, counts as text entry.
    ''' </summary>
    Private Function IsTextEntry() As Boolean
        Dim element As DependencyObject = TryCast(Keyboard.FocusedElement, DependencyObject)
        While element IsNot Nothing
            If TypeOf element Is TextBox Then Return True
            element = VisualTreeHelper.GetParent(element)
        End While
        Return False
    End Function

    ''' <summary>
    ''' Extension checks are case-insensitive; IsVideoFile and IsAudioFile list the same formats as
    ''' the dialog filters and drop message.
    ''' </summary>
    Private Function IsVideoFile(ByVal filePath As String) As Boolean
        Dim ext As String = Path.GetExtension(filePath)
        Return ext.Equals(".mp4", StringComparison.OrdinalIgnoreCase) OrElse ext.Equals(".mkv", StringComparison.OrdinalIgnoreCase) OrElse ext.Equals(".avi", StringComparison.OrdinalIgnoreCase) OrElse ext.Equals(".mov", StringComparison.OrdinalIgnoreCase) OrElse ext.Equals(".wmv", StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function IsAudioFile(ByVal filePath As String) As Boolean
        Dim ext As String = Path.GetExtension(filePath)
        Return ext.Equals(".mp3", StringComparison.OrdinalIgnoreCase) OrElse ext.Equals(".wav", StringComparison.OrdinalIgnoreCase) OrElse ext.Equals(".flac", StringComparison.OrdinalIgnoreCase) OrElse ext.Equals(".m4a", StringComparison.OrdinalIgnoreCase) OrElse ext.Equals(".aac", StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Audio mode is read from the radio button, and is False before the button exists.
    ''' </summary>
    Private Function IsAudioMode() As Boolean
        Return ModeAudio IsNot Nothing AndAlso ModeAudio.IsChecked.GetValueOrDefault()
    End Function

    ''' <summary>
    ''' Each project keeps both a video and an audio path; the mode decides which one is active.
    ''' </summary>
    Private Function ActiveMediaPath() As String
        Return If(IsAudioMode(), _audioPath, _videoPath)
    End Function

    Private Function MediaNoun() As String
        Return If(IsAudioMode(), "audio", "video")
    End Function

    Private Function MediaPhrase() As String
        Return If(IsAudioMode(), "an audio file", "a video")
    End Function

    ''' <summary>
    ''' Name source for Save As: the active media, then the video path, then the audio path.
    ''' </summary>
    Private Function PreferredNameSource() As String
        Dim media As String = ActiveMediaPath()
        If Not String.IsNullOrWhiteSpace(media) Then Return media
        If Not String.IsNullOrWhiteSpace(_videoPath) Then Return _videoPath
        Return _audioPath
    End Function

    ''' <summary>
    ''' Sets the mode from code. _suppressMode stops Mode_Checked from treating the check as a user
    ''' switch.
    ''' </summary>
    Private Sub ApplyKind(ByVal kind As String)
        _mediaKind = If(kind = "audio", "audio", "video")
        _suppressMode = True
        Try
            If _mediaKind = "audio" Then
                ModeAudio.IsChecked = True
            Else
                ModeVideo.IsChecked = True
            End If
        Finally
            _suppressMode = False
        End Try
        ApplyModeChrome()
    End Sub

    ''' <summary>
    ''' Mode-dependent labels, icon glyph and hints; the button text says Replace or Add depending
    ''' on whether the active mode has a path.
    ''' </summary>
    Private Sub ApplyModeChrome()
        If MediaButtonText Is Nothing OrElse ModeHint Is Nothing Then Return
        Dim hasMedia As Boolean = Not String.IsNullOrWhiteSpace(ActiveMediaPath())
        If IsAudioMode() Then
            MediaButtonIcon.Text = ChrW(&HE8D6).ToString()
            MediaButtonText.Text = If(hasMedia, "Replace audio", "Add audio")
            EmptyMediaButton.Content = If(hasMedia, "Replace audio", "Add audio")
            ModeHint.Text = "Sync lyrics to an audio file, then export an MP4 with those lyrics."
            MediaButton.ToolTip = "Choose an mp3, wav, flac, m4a, or aac file. Lyric timings stay in place."
        Else
            MediaButtonIcon.Text = ChrW(&HE714).ToString()
            MediaButtonText.Text = If(hasMedia, "Replace video", "Add video")
            EmptyMediaButton.Content = If(hasMedia, "Replace video", "Add video")
            ModeHint.Text = "Burn lyrics onto a video you already have."
            MediaButton.ToolTip = "Choose an mp4, mkv, avi, mov, or wmv video. Lyric timings stay in place."
        End If
    End Sub

    ''' <summary>
    ''' Empty stage for the current mode: audio hides the video image, video shows it, and the
    ''' backdrop stays hidden until media opens.
    ''' </summary>
    Private Sub ShowEmptyForMode()
        AudioBackdrop.Visibility = Visibility.Collapsed
        VideoImage.Visibility = If(IsAudioMode(), Visibility.Collapsed, Visibility.Visible)
        If IsAudioMode() Then
            ShowVideoEmpty("Add an audio file", "Open an mp3, wav, flac, m4a, or aac file. Sync the lyrics while it plays, then export an MP4. You can also drop the audio file on this window.")
        Else
            ShowVideoEmpty("Add a video to begin", "Open an mp4, mkv, avi, mov, or wmv file. You can also drop a video or a .ids project anywhere on this window.")
        End If
        ApplyModeChrome()
    End Sub

    ''' <summary>
    ''' Shows the stored path with a hint, keeping the lyrics and timings untouched.
    ''' </summary>
    Private Sub ShowMissingMedia(ByVal mediaPath As String)
        AudioBackdrop.Visibility = Visibility.Collapsed
        Dim title As String = If(IsAudioMode(), "Audio file not found", "Video file not found")
        Dim hint As String = If(IsAudioMode(), "Use Replace audio to point at the file. Lyric timings were kept.", "Use Replace video to point at the file. Lyric timings were kept.")
        ShowVideoEmpty(title, mediaPath & Environment.NewLine & hint)
    End Sub

    ''' <summary>
    ''' Warns once per load when the media ends more than 400 ms before the last lyric time. A
    ''' 180000 ms file with a last lyric at 180300 passes; a last lyric at 181000 warns.
    ''' </summary>
    Private Sub WarnIfShorter(ByVal durationMs As Long)
        If _lengthWarned Then Return
        Dim lastLyric As Long = LyricTiming.LastTimestamp(Lines)
        ' Projects with no lyric times skip the check.
        If lastLyric <= 0 Then Return
        If durationMs + 400 < lastLyric Then
            _lengthWarned = True
            Dialogs.Warn("This " & MediaNoun() & " is shorter than the last lyric time (" & TimeFormat.Format(lastLyric) & "). The timings were kept.")
        End If
    End Sub

    ''' <summary>
    ''' Lists a fixed set of common fonts, keeping those installed. If the system reports no
    ''' families at all, every candidate is listed, and the list is never left empty.
    ''' </summary>
    Private Sub FillFonts()
        Dim wanted As String() = {"Segoe UI", "Arial", "Calibri", "Cambria", "Georgia", "Verdana", "Tahoma", "Trebuchet MS", "Impact", "Times New Roman", "Consolas"}
        Dim installed As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each family As FontFamily In Fonts.SystemFontFamilies
            installed.Add(family.Source)
        Next

        FontBox.Items.Clear()
        For Each candidate As String In wanted
            If installed.Count = 0 OrElse installed.Contains(candidate) Then
                FontBox.Items.Add(candidate)
            End If
        Next
        If FontBox.Items.Count = 0 Then FontBox.Items.Add("Segoe UI")
    End Sub

    ''' <summary>
    ''' Selects the named font without regard to case, adding it to the list when absent so a
    ''' project's font survives even if it isn't installed. A blank name selects Segoe UI.
    ''' </summary>
    Private Sub SelectFont(ByVal fontName As String)
        Dim target As String = If(String.IsNullOrWhiteSpace(fontName), "Segoe UI", fontName.Trim())
        Dim index As Integer = -1
        For i As Integer = 0 To FontBox.Items.Count - 1
            If String.Equals(FontBox.Items(i).ToString(), target, StringComparison.OrdinalIgnoreCase) Then
                index = i
                Exit For
            End If
        Next
        If index < 0 Then
            FontBox.Items.Add(target)
            index = FontBox.Items.Count - 1
        End If
        FontBox.SelectedIndex = index
    End Sub

    ''' <summary>
    ''' Writes stored settings into the controls, clamping values to the control ranges: font size
    ''' 28 to 76, offset 0 to 180. A Nothing settings object acts as defaults. Callers wrap this in
    ''' _suppressDirty, since every write fires change handlers.
    ''' </summary>
    Private Sub ApplySettingsToUi(ByVal settings As ProjectSettings)
        Dim safe As ProjectSettings = If(settings, New ProjectSettings())

        Dim activeSize As Double = safe.ActiveFontSize
        If activeSize < 28 Then activeSize = 28
        If activeSize > 76 Then activeSize = 76
        FontSlider.Value = activeSize

        SelectFont(safe.FontFamily)

        Dim offset As Double = safe.VerticalOffset
        If offset < 0 Then offset = 0
        If offset > 180 Then offset = 180
        OffsetSlider.Value = offset

        Dim baseColor As String = LyricColor.Normalize(safe.BaseColor)
        BaseBox.Text = If(baseColor.Length = 0, "#C9A6FF", baseColor)

        Dim highlightColor As String = LyricColor.Normalize(safe.HighlightColor)
        ' The highlight falls back to DefaultColor, then white; CurrentSettings writes the
        ' highlight into both fields.
        If highlightColor.Length = 0 Then highlightColor = LyricColor.Normalize(safe.DefaultColor)
        HighlightBox.Text = If(highlightColor.Length = 0, "#FFFFFF", highlightColor)

        Dim position As String = LyricColor.NormalizePosition(safe.Position)
        PosTop.IsChecked = (position = "top")
        PosCenter.IsChecked = (position = "center")
        PosBottom.IsChecked = (position = "bottom")

        Dim align As String = LyricColor.NormalizeAlign(safe.Align)
        AlignLeft.IsChecked = (align = "left")
        AlignCenter.IsChecked = (align = "center")
        AlignRight.IsChecked = (align = "right")

        Dim highlightStyle As String = LyricColor.NormalizeStyle(safe.HighlightStyle)
        If highlightStyle = "static" Then
            StyleStatic.IsChecked = True
        ElseIf highlightStyle = "dynamic" Then
            StyleDynamic.IsChecked = True
        Else
            StyleScroll.IsChecked = True
        End If

        LineWindowSlider.Value = LyricColor.NormalizeVisibleLines(safe.VisibleLines)

        ShadowSlider.Value = LyricColor.NormalizeShadowSize(safe.ShadowSize)
        ShadowToggle.IsChecked = safe.ShadowEnabled
        ShadowToggle.Content = If(safe.ShadowEnabled, "On", "Off")

        Dim shadowColor As String = LyricColor.Normalize(safe.ShadowColor)
        ShadowBox.Text = If(shadowColor.Length = 0, "#000000", shadowColor)
    End Sub

    ''' <summary>
    ''' Reads the controls back into a settings object, using defaults for any control not yet
    ''' created. Colours that normalize to empty become the default colour.
    ''' </summary>
    Private Function CurrentSettings() As ProjectSettings
        Dim fontName As String = "Segoe UI"
        If FontBox IsNot Nothing AndAlso FontBox.SelectedItem IsNot Nothing Then
            fontName = FontBox.SelectedItem.ToString()
        End If

        ' Bottom is the default; if more than one position is checked, center wins because it is
        ' tested last.
        Dim position As String = "bottom"
        If PosTop IsNot Nothing AndAlso PosTop.IsChecked = True Then position = "top"
        If PosCenter IsNot Nothing AndAlso PosCenter.IsChecked = True Then position = "center"

        Dim baseColor As String = "#C9A6FF"
        If BaseBox IsNot Nothing Then
            Dim normalized As String = LyricColor.Normalize(BaseBox.Text)
            If normalized.Length > 0 Then baseColor = normalized
        End If

        Dim highlightColor As String = "#FFFFFF"
        If HighlightBox IsNot Nothing Then
            Dim normalized As String = LyricColor.Normalize(HighlightBox.Text)
            If normalized.Length > 0 Then highlightColor = normalized
        End If

        Dim activeSize As Double = 48
        If FontSlider IsNot Nothing Then activeSize = FontSlider.Value

        Dim offset As Double = 0
        If OffsetSlider IsNot Nothing Then offset = OffsetSlider.Value

        Dim align As String = "left"
        If AlignCenter IsNot Nothing AndAlso AlignCenter.IsChecked = True Then align = "center"
        If AlignRight IsNot Nothing AndAlso AlignRight.IsChecked = True Then align = "right"

        Dim highlightStyle As String = "scroll"
        If StyleStatic IsNot Nothing AndAlso StyleStatic.IsChecked = True Then highlightStyle = "static"
        If StyleDynamic IsNot Nothing AndAlso StyleDynamic.IsChecked = True Then highlightStyle = "dynamic"

        Dim visibleLines As Integer = 2
        If LineWindowSlider IsNot Nothing Then visibleLines = CInt(LineWindowSlider.Value)

        Dim shadowEnabled As Boolean = If(ShadowToggle IsNot Nothing, ShadowToggle.IsChecked.GetValueOrDefault(), False)

        Dim shadowSize As Double = 8
        If ShadowSlider IsNot Nothing Then shadowSize = ShadowSlider.Value

        Dim shadowColor As String = "#000000"
        If ShadowBox IsNot Nothing Then
            Dim normalized As String = LyricColor.Normalize(ShadowBox.Text)
            If normalized.Length > 0 Then shadowColor = normalized
        End If

        ' DefaultColor repeats the highlight colour so files reading either field agree.
        Return New ProjectSettings() With {.FontFamily = fontName, .ActiveFontSize = activeSize, .DefaultColor = highlightColor, .BaseColor = baseColor, .HighlightColor = highlightColor, .Position = position, .VerticalOffset = offset, .Align = align, .HighlightStyle = highlightStyle, .VisibleLines = visibleLines, .ShadowEnabled = shadowEnabled, .ShadowSize = shadowSize, .ShadowColor = shadowColor}
    End Function

    ''' <summary>
    ''' Shows the preview watermark unless WatermarkLicense reports it removed.
    ''' </summary>
    Private Sub ApplyWatermark()
        If PreviewWatermark Is Nothing Then Return
        PreviewWatermark.Visibility = If(WatermarkLicense.IsRemoved(), Visibility.Collapsed, Visibility.Visible)
    End Sub

    ''' <summary>
    ''' Places the overlay for the chosen position: the offset pushes it away from the top or bottom
    ''' edge and the matching scrim is shown. Top placement with offset 20 and the watermark visible
    ''' gives a top margin of 28+20+26 = 74.
    ''' </summary>
    Private Sub ApplyLyricLayout(ByVal settings As ProjectSettings)
        If LyricOverlay Is Nothing Then Return
        Dim offset As Double = 0
        If settings IsNot Nothing Then offset = settings.VerticalOffset

        LyricOverlay.HorizontalAlignment = HorizontalAlignment.Stretch

        Dim watermark As Double = 0
        ' A visible watermark pushes top-placed lyrics down 26 units more.
        If PreviewWatermark IsNot Nothing AndAlso PreviewWatermark.Visibility = Visibility.Visible Then watermark = 26

        If PosTop IsNot Nothing AndAlso PosTop.IsChecked = True Then
            LyricOverlay.VerticalAlignment = VerticalAlignment.Top
            LyricOverlay.Margin = New Thickness(36, 28 + offset + watermark, 48, 0)
            TopScrim.Visibility = Visibility.Visible
            BottomScrim.Visibility = Visibility.Collapsed
        ElseIf PosCenter IsNot Nothing AndAlso PosCenter.IsChecked = True Then
            LyricOverlay.VerticalAlignment = VerticalAlignment.Center
            LyricOverlay.Margin = New Thickness(36, 0, 48, offset)
            TopScrim.Visibility = Visibility.Collapsed
            BottomScrim.Visibility = Visibility.Collapsed
        Else
            LyricOverlay.VerticalAlignment = VerticalAlignment.Bottom
            LyricOverlay.Margin = New Thickness(36, 0, 48, 28 + offset)
            TopScrim.Visibility = Visibility.Collapsed
            BottomScrim.Visibility = Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Runs the aligner on a worker thread and replaces all lyrics with its result. The _aligning
    ''' flag and the disabled button keep it to one run at a time, and the Finally restores both on
    ''' success or failure.
    ''' </summary>
    Private Async Sub AutoSync_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If _aligning Then Return
        Dim media As String = ActiveMediaPath()
        If String.IsNullOrWhiteSpace(media) OrElse Not File.Exists(media) Then
            Dialogs.Warn("Add " & MediaPhrase() & " before auto sync. The file has to be on this PC.")
            Return
        End If
        ' Asks before replacing when words already exist; an empty lyric list starts without a
        ' prompt.
        If WordRows.Count > 0 Then
            Dim answer As MessageBoxResult = MessageBox.Show("Auto sync replaces the current lyrics with words timed from this song. Continue?", "lordeTro Karaoke Maker", MessageBoxButton.OKCancel, MessageBoxImage.Question)
            If answer <> MessageBoxResult.OK Then Return
        End If
        _aligning = True
        AutoSyncButton.IsEnabled = False
        ' The status text is saved so a failure can restore it after the aligner's progress
        ' messages.
        Dim saved As String = StatusVideo.Text
        Try
            ' ReplaceLines runs back on the UI thread after the Await, so the collection and grid
            ' are touched only from there; progress comes through ReportAlign.
            Dim aligned As List(Of LyricLine) = Await Task.Run(Function() LyricAligner.Align(media, AddressOf ReportAlign))
            ReplaceLines(aligned)
            _syncActive = False
            SyncToggle.IsChecked = False
            _syncIndex = 0
            ApplyArmed()
            UpdateSyncCaption()
            StatusVideo.Text = "Auto sync placed " & WordRows.Count.ToString() & " words."
        Catch ex As Exception
            StatusVideo.Text = saved
            Dialogs.Warn(ex.Message)
        Finally
            _aligning = False
            AutoSyncButton.IsEnabled = True
        End Try
    End Sub
End Class
