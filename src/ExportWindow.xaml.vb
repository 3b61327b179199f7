' Drives one export from a dialog: the constructor fixes whether the media is the video or the
' audio source and suggests an output path, and Window_Loaded checks for ffmpeg and, for video,
' probes the source size off the UI thread. Every quality or path change rebuilds an ExportRequest
' through BuildRequest to refresh the summary line. Start_Click passes the same kind of request to
' VideoExporter.RunAsync with a Progress callback and a fresh CancellationTokenSource, then shows
' the result panel. _running, _cancel and _closeAfter link Start_Click, Cancel_Click and
' Window_Closing, so closing during a run cancels first and closes once the run has unwound.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Microsoft.Win32

''' <summary>
''' The export dialog. It picks the target quality, asks where to save, runs
''' the export through ffmpeg, and reflects the progress. It only watches and
''' reports, and can cancel the run.
''' </summary>
Public Partial Class ExportWindow
    Inherits Window

    Private ReadOnly _videoPath As String
    Private ReadOnly _audioPath As String
    Private ReadOnly _lines As List(Of LyricLine)
    Private ReadOnly _settings As ProjectSettings
    Private ReadOnly _durationMs As Long
    Private ReadOnly _ffmpeg As String
    Private ReadOnly _isAudio As Boolean

    ''' <summary>
    ''' Stay 0 until the probe in Window_Loaded finishes, and for audio they are never set, so
    ''' BuildRequest can hand ResolveTarget a zero size.
    ''' </summary>
    Private _sourceWidth As Integer
    Private _sourceHeight As Integer
    Private _running As Boolean
    Private _closeAfter As Boolean
    ''' <summary>
    ''' Set only after RunAsync returns without throwing, and ShowFile_Click re-checks that the file
    ''' exists before opening Explorer.
    ''' </summary>
    Private _succeededPath As String = ""
    Private _cancel As CancellationTokenSource

    Public Sub New(mediaPath As String, lines As List(Of LyricLine), settings As ProjectSettings,
                   durationMs As Long, isAudio As Boolean)
        InitializeComponent()
        _isAudio = isAudio
        ' A missing settings object falls back to defaults here, so later reads of _settings do
        ' not need a null check.
        _settings = If(settings, New ProjectSettings())
        _lines = lines
        _durationMs = durationMs
        _ffmpeg = FfmpegLocator.Find()

        If isAudio Then
            _audioPath = mediaPath
            _videoPath = ""
            IntroText.Text = "Combine this audio with the synced lyrics into a new MP4. The picture is a solid background with the lyrics drawn from the timestamps. The audio file is not changed."
        Else
            _videoPath = mediaPath
            _audioPath = ""
            IntroText.Text = "Burn the synced lyrics into a new MP4. The original video is not changed."
        End If

        ' Suggest an output name beside the media so the first export needs no browsing.
        Dim dir = IO.Path.GetDirectoryName(mediaPath)
        ' For a file named song.mkv the suggestion is song-karaoke.mp4 in the same folder, and if
        ' no folder can be taken from the path the combined result is just the file name.
        Dim fileName = IO.Path.GetFileNameWithoutExtension(mediaPath) & "-karaoke.mp4"
        OutputBox.Text = IO.Path.Combine(If(dir, ""), fileName)
    End Sub

    Private Sub Quality_Checked(sender As Object, e As RoutedEventArgs)
        UpdateSummary()
    End Sub

    ''' <summary>Shows the target resolution and bitrates so the quality choice is concrete.</summary>
    Private Sub UpdateSummary()
        ' Returns quietly if called before the summary control exists, for example from a Checked
        ' handler raised while InitializeComponent is still building the controls.
        If SummaryText Is Nothing Then Return
        Dim target = VideoExporter.ResolveTarget(BuildRequest(OutputBox.Text))
        ' A target height of 720 shows as "720p", and a height of 0 or less is shown as the
        ' source's own size.
        Dim size = If(target.Height > 0, $"{target.Height}p", "original size")
        ' An audio file keeps no picture, so Original still yields 1080p canvas.
        If _isAudio AndAlso SelectedPreset().Key = "original" Then size = "1080p canvas"
        SummaryText.Text = $"{size}  ·  {target.VideoBitrateK:N0} kbps video  ·  {target.AudioBitrateK} kbps audio"
    End Sub

    ''' <summary>
    ''' The 720 preset is the fallback when none of the other three buttons is checked, so it needs
    ''' no test of its own.
    ''' </summary>
    Private Function SelectedPreset() As ExportPreset
        If Quality480.IsChecked = True Then Return ExportPreset.ByKey("480")
        If Quality1080.IsChecked = True Then Return ExportPreset.ByKey("1080")
        If QualityOriginal.IsChecked = True Then Return ExportPreset.ByKey("original")
        Return ExportPreset.ByKey("720")
    End Function

    Private Function BuildRequest(outputPath As String) As ExportRequest
        Return New ExportRequest With {
            .FfmpegPath = _ffmpeg,
            .VideoPath = _videoPath,
            .AudioPath = _audioPath,
            .IsAudio = _isAudio,
            .OutputPath = outputPath,
            .Lines = _lines,
            .Preset = SelectedPreset(),
            .SourceWidth = _sourceWidth,
            .SourceHeight = _sourceHeight,
            .MediaLengthMs = _durationMs,
            .ActiveFontSize = (If(_settings, New ProjectSettings())).ActiveFontSize,
            .Settings = If(_settings, New ProjectSettings())
        }
    End Function

    Private Sub Browse_Click(sender As Object, e As RoutedEventArgs)
        Dim dialog As New SaveFileDialog With {
            .Filter = "MP4 video (*.mp4)|*.mp4",
            .DefaultExt = ".mp4",
            .AddExtension = True,
            .OverwritePrompt = True,
            .Title = "Export MP4",
            .FileName = IO.Path.GetFileName(OutputBox.Text)
        }
        ' The folder is used as the starting directory only if it exists, otherwise the dialog
        ' picks its own.
        Dim folder = IO.Path.GetDirectoryName(OutputBox.Text)
        If Not String.IsNullOrEmpty(folder) AndAlso IO.Directory.Exists(folder) Then
            dialog.InitialDirectory = folder
        End If
        If dialog.ShowDialog(Me) = True Then
            OutputBox.Text = dialog.FileName
            UpdateSummary()
        End If
    End Sub

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        ' This only signals the token, and the run ends through the OperationCanceledException
        ' branch in Start_Click, so the text is just an interim status.
        If _cancel IsNot Nothing Then _cancel.Cancel()
        RunningText.Text = "Stopping ffmpeg..."
    End Sub

    Private Sub ShowFile_Click(sender As Object, e As RoutedEventArgs)
        If Not IO.File.Exists(_succeededPath) Then Return
        ' The /select switch opens Explorer with the file highlighted, and the quotes keep a path
        ' with spaces as one argument.
        Process.Start(New ProcessStartInfo("explorer.exe", $"/select,""{_succeededPath}""") With {.UseShellExecute = True})
    End Sub

    Private Sub Close_Click(sender As Object, e As RoutedEventArgs)
        Close()
    End Sub

    ''' <summary>Cancels a running export first rather than leaving ffmpeg running unobserved.</summary>
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
        ' While a run is active the close is refused and remembered, the token is cancelled, and
        ' the Finally block in Start_Click calls Close again once _running is false, which then
        ' passes this check.
        If Not _running Then Return
        e.Cancel = True
        _closeAfter = True
        If _cancel IsNot Nothing Then _cancel.Cancel()
    End Sub

    Private Sub ShowPanel(panel As Panel)
        SetupPanel.Visibility = Visibility.Collapsed
        MissingPanel.Visibility = Visibility.Collapsed
        RunningPanel.Visibility = Visibility.Collapsed
        ResultPanel.Visibility = Visibility.Collapsed
        panel.Visibility = Visibility.Visible
    End Sub

    Private Async Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        If String.IsNullOrEmpty(_ffmpeg) Then
            MissingText.Text = FfmpegLocator.MissingMessage()
            ShowPanel(MissingPanel)
            Return
        End If

        If _isAudio Then
            SourceText.Text = "Audio karaoke draws the lyrics on a 16:9 canvas. Original is 1920 x 1080 because an audio file has no picture. The video ends when the audio ends."
            ' Audio has no source height to derive a rate from, so the Original label shows a
            ' fixed figure.
            OriginalRateText.Text = "8,000 kbps"
            UpdateSummary()
            Return
        End If

        ' Source dimensions are probed off the UI thread so opening the dialog
        ' cannot block.
        UpdateSummary()
        ' The Await resumes on the UI thread, so the fields and text below are set directly, and
        ' UpdateSummary runs again afterwards because the first call saw a zero source size.
        Dim source = Await Task.Run(Function() VideoExporter.Probe(_ffmpeg, _videoPath))
        _sourceWidth = source.Width
        _sourceHeight = source.Height
        If _sourceHeight > 0 Then
            SourceText.Text = $"Source is {_sourceWidth} x {_sourceHeight}. A preset taller than the source is capped so the picture is not upscaled."
            ' The Original rate is derived from the probed height, and an unreadable size falls
            ' back to the fixed label below.
            OriginalRateText.Text = $"{ExportPreset.BitrateForHeight(_sourceHeight):N0} kbps"
        Else
            SourceText.Text = "The source size could not be read. Original keeps the video's own dimensions."
            OriginalRateText.Text = "8,000 kbps"
        End If
        UpdateSummary()
    End Sub

    Private Async Sub Start_Click(sender As Object, e As RoutedEventArgs)
        Dim outputPath = OutputBox.Text.Trim()
        If outputPath.Length = 0 Then
            MessageBox.Show("Choose where to save the MP4.", "lordeTro Karaoke Maker", MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If
        ' A name such as "song" becomes "song.mp4", while "Song.MP4" is kept as typed because the
        ' check ignores case.
        If Not outputPath.EndsWith(".mp4", StringComparison.OrdinalIgnoreCase) Then outputPath &= ".mp4"

        ShowPanel(RunningPanel)
        ' With no duration we cannot compute a fraction, so the bar runs
        ' indeterminate with the live ffmpeg detail as the only feedback.
        ExportBar.IsIndeterminate = _durationMs <= 0
        ExportBar.Value = 0
        RunningText.Text = "Starting ffmpeg..."
        _running = True
        ' A new source is created per run, so a cancel from an earlier run cannot affect this one.
        _cancel = New CancellationTokenSource()

        Dim progress As New Progress(Of ExportProgress)(
            Sub(update)
                ' A negative fraction or an unknown duration leaves the bar indeterminate, and the
                ' Progress object was created on the UI thread, so this callback can touch the
                ' controls.
                If update.Fraction >= 0 AndAlso _durationMs > 0 Then
                    ExportBar.IsIndeterminate = False
                    ExportBar.Value = update.Fraction
                End If
                RunningText.Text = update.Message
            End Sub)

        Try
            Await VideoExporter.RunAsync(BuildRequest(outputPath), progress, _cancel.Token)
            _succeededPath = outputPath
            ResultTitle.Text = "Export finished"
            ResultTitle.Foreground = DirectCast(FindResource("TextBrush"), Brush)
            ResultText.Text = outputPath
            ShowFileButton.Visibility = Visibility.Visible
            ShowPanel(ResultPanel)
        Catch ex As OperationCanceledException
            ResultTitle.Text = "Export canceled"
            ResultText.Text = "No MP4 was written."
            ShowFileButton.Visibility = Visibility.Collapsed
            ShowPanel(ResultPanel)
        Catch ex As Exception
            ResultTitle.Text = "Export failed"
            ResultTitle.Foreground = DirectCast(FindResource("DangerBrush"), Brush)
            ResultText.Text = ex.Message
            ShowFileButton.Visibility = Visibility.Collapsed
            ShowPanel(ResultPanel)
        Finally
            ' Cleared before Close so that Window_Closing lets the deferred close through instead
            ' of deferring it again.
            _running = False
            If _closeAfter Then Close()
        End Try
    End Sub
End Class
