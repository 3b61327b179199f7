Option Strict On
Option Explicit On

Imports System.Diagnostics
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>Encodes a requested project clip into a new MP4 file.</summary>
Public Module VideoExporter

    'Reads the frame size that ffmpeg reports for the video and stores it in a new VideoSize variable.
    Public Function Probe(ffmpegPath As String, videoPath As String) As VideoSize
        ' If no video line matches, this is returned with its width and height never set.
        Dim CurrentVideoSize = New VideoSize()
        'configures a new process start info object on ffmpeg and assigns it to a variable.
        Dim startinfo = New ProcessStartInfo With {
            .FileName = ffmpegPath,
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .RedirectStandardError = True,
            .RedirectStandardOutput = True
        }
        'Passes the input file to ffmpeg.
        startinfo.ArgumentList.Add("-hide_banner")
        startinfo.ArgumentList.Add("-i")
        startinfo.ArgumentList.Add(videoPath)

        'starts the process, reads errors, and ends the process.
        Using currentProcess As New Process()
            currentProcess.StartInfo = startinfo

            currentProcess.Start()

            ' Standard error is read to its end before waiting, so ffmpeg cannot block on a full
            ' pipe. Given only an input, ffmpeg prints the stream details here and exits without
            ' encoding, so the exit code is not checked.
            Dim stderr As String = currentProcess.StandardError.ReadToEnd()
            ' The wait is capped at 15 seconds and its result is not checked.
            currentProcess.WaitForExit(15000)

            'Checks for information located within the error report.
            Dim sizeMatch As Match = Regex.Match(
                stderr, "Video:.*?(\d{2,5})x(\d{2,5})")
            'If it finds a match, it assigns the values.
            If sizeMatch.Success Then
                ' Only the first size after "Video:" is used; "Video: h264 ..., 1920x1080 [SAR
                ' 1:1]" gives width 1920 and height 1080.
                CurrentVideoSize.Width = Integer.Parse(sizeMatch.Groups(1).Value,
                                                       CultureInfo.InvariantCulture)
                CurrentVideoSize.Height = Integer.Parse(sizeMatch.Groups(2).Value,
                                                        CultureInfo.InvariantCulture)
            End If
        End Using
        Return CurrentVideoSize

    End Function

    'Resolves the target height and bitrates for the export.
    'A preset height of zero means the original size was requested.
    Public Function ResolveTarget(request As ExportRequest) As ExportPreset
        Dim height = request.Preset.Height
        Dim VideoBitrateK = request.Preset.VideoBitrateK
        Dim AudioBitrateK = request.Preset.AudioBitrateK
        'Checks if the request is from an audio file or a video file.
        If request.IsAudio Then
            'Watchout for "native size" as it always emits 0 here; an audio export has no source frame, so 1080p is used.
            If height = 0 Then
                ' Applies only to the native preset; any other height keeps the preset's own
                ' bitrates.
                height = 1080
                VideoBitrateK = 8000
                AudioBitrateK = 192
            End If

            ' Returns before the source-height checks, so an audio request never consults
            ' SourceHeight.
            Return New ExportPreset With {.Key = request.Preset.Key, .Label = request.Preset.Label, .Height = height, .VideoBitrateK = VideoBitrateK, .AudioBitrateK = AudioBitrateK}
        End If

        'If the passed size is native height, the frame keeps its size and the bitrates follow the source height.
        'A target taller than the source is lowered to the source height, so the video is never upscaled.
        If height = 0 Then
            ' Height stays 0 in the returned preset, so BuildFilter adds no scale and Describe
            ' reports the original size.
            VideoBitrateK = ExportPreset.BitrateForHeight(request.SourceHeight)
            AudioBitrateK = ExportPreset.AudioBitrateForHeight(request.SourceHeight)
        ElseIf request.SourceHeight > 0 AndAlso request.SourceHeight < height Then
            ' Applies only when the source height is known; with 0 the preset height is kept. A
            ' 719-line source under a 1080 preset becomes 718.
            height = request.SourceHeight
            'Makes sure the newly resolved height is even.
            If height Mod 2 = 1 Then height -= 1
            ' Keeps a floor of 2 lines, the smallest even height.
            If height < 2 Then height = 2
            'Applies the new height to the VideoBitrateK and AudioBitrateK variables.
            VideoBitrateK = ExportPreset.BitrateForHeight(height)
            AudioBitrateK = ExportPreset.AudioBitrateForHeight(height)
        End If
        'if neither check has passed then the target height is used and encoder settings match it.

        'Return the confirmed - or revised - values.
        Return New ExportPreset With {.Key = request.Preset.Key, .Label = request.Preset.Label, .Height = height, .VideoBitrateK = VideoBitrateK, .AudioBitrateK = AudioBitrateK}
    End Function

    'Builds the ffmpeg arguments as a list, one value per argument.
    Public Function BuildArguments(request As ExportRequest, assPath As String,
                                   target As ExportPreset) As List(Of String)
        'calls up our target bitrates for both video and audio and converts them to strings for creating the argument collections.
        Dim bitrate = target.VideoBitrateK.ToString(CultureInfo.InvariantCulture) & "k"
        ' Both branches set -maxrate to the bitrate and -bufsize to twice it; 8000 gives 8000k and
        ' 16000k. The color source never ends, so the audio branch needs -shortest to stop at the
        ' end of the recording. The "0:a:0?" mapping lets a video without sound still export.
        Dim audioBitrate = target.AudioBitrateK.ToString(CultureInfo.InvariantCulture) & "k"

        'If the current request is an audio recording, a video must be created first.
        'We use ffmpeg's lavfi virtual device to create a color source which we can
        'then compose the rest of our video upon.
        If request.IsAudio Then
            'The inputs are the color source, declared with "lavfi", and the recording file.
            'The color source video is mapped with the recording audio, the subtitles filter is applied,
            'and the output stops at the end of the shortest stream.
            Return New List(Of String) From
            {"-y", "-hide_banner",
             "-f", "lavfi", "-i",
             "color=c=0x0C0F14:size=" &
             CanvasSize(target.Height) & ":rate=30",
             "-i", If(request.AudioPath, ""),
             "-vf", BuildFilter(assPath, 0),
             "-map", "0:v:0", "-map", "1:a:0", "-shortest",
             "-c:v", "libx264", "-preset", "medium",
             "-b:v", bitrate,
             "-maxrate", bitrate,
             "-bufsize", (target.VideoBitrateK * 2).ToString(
                CultureInfo.InvariantCulture) & "k",
             "-pix_fmt", "yuv420p",
             "-c:a", "aac", "-b:a", audioBitrate,
             "-sn", "-dn",
             "-movflags", "+faststart", request.OutputPath}
        End If

        'If the current request is for a video and not an audio recording,
        'the request video is the input and the filter is applied to it.
        'Its video and optional audio are mapped, and the codecs, presets, bitrates and pixel format are set.
        Return New List(Of String) From
        {"-y", "-hide_banner",
         "-i", request.VideoPath,
         "-vf", BuildFilter(assPath, target.Height),
         "-map", "0:v:0", "-map", "0:a:0?",
         "-c:v", "libx264", "-preset", "medium",
         "-b:v", bitrate,
         "-maxrate", bitrate,
         "-bufsize", (target.VideoBitrateK * 2) _
            .ToString(CultureInfo.InvariantCulture) & "k",
         "-pix_fmt", "yuv420p",
         "-c:a", "aac", "-b:a", audioBitrate,
         "-sn", "-dn",
         "-movflags", "+faststart",
         request.OutputPath}
    End Function

    'This is just a small tool for building the canvas frame size for the lavfi color source video.
    Public Function CanvasSize(height As Integer) As String
        ' The audio branch passes 0 to BuildFilter, so this canvas alone sets the output frame
        ' size.
        Dim resolvedHeight = height
        ' Zero or negative heights fall back to a 1080-line canvas.
        If Not resolvedHeight > 0 Then
            resolvedHeight = 1080
        End If
        If resolvedHeight Mod 2 = 1 Then resolvedHeight -= 1

        Dim width = 854
        Select Case resolvedHeight
            ' 480 * 16 / 9 is 853.33, which Case Else would round to 853 and trim to 852, so the
            ' usual widths are listed directly.
            Case 480
                width = 854
            Case 720
                width = 1280
            Case 1080
                width = 1920
            Case Else
                ' CInt rounds before the odd check; height 600 gives 1066.67, rounded to 1067,
                ' trimmed to 1066. Height 540 gives 960.
                width = CInt(resolvedHeight * 16 / 9)
                If width Mod 2 = 1 Then width -= 1
        End Select

        'The width follows the height at a 16:9 aspect ratio.
        Return width.ToString(CultureInfo.InvariantCulture) & "x" &
               resolvedHeight.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The filter used to scale video and render the ass file.</summary>
    Public Function BuildFilter(assPath As String, targetHeight As Integer) As String
        'The ass file needs its fonts present when renders happen,
        'so the computer's font folder is passed to the filter.
        Dim fontsDir As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Windows), "Fonts")
        'Places the subtitles filter value correctly into the filter
        Dim filter As String = "subtitles='" & EscapeFilterPath(assPath) & "'"

        If IO.Directory.Exists(fontsDir) Then
            'Declares the fonts path for the subtitle fonts
            filter &= ":fontsdir='" & EscapeFilterPath(fontsDir) & "'"
        End If

        'When a target height is given, the video is scaled to it first.
        '-2 is used so ffmpeg scales the width based upon its height, and always keeps it even,
        'because odd widths cannot be encoded in yuv420p.
        If targetHeight > 0 Then Return "scale=-2:" & targetHeight.ToString(CultureInfo.InvariantCulture) &
                                        ":flags=lanczos," & filter
        'with no target height, ffmpeg only applies the subtitles filter.
        Return filter
    End Function

    'Tidies the paths into ffmpeg's filter syntax.
    Public Function EscapeFilterPath(path As String) As String
        ' Backslashes become forward slashes before any escaping; doing it afterwards would turn
        ' the added escape backslashes into slashes. C:\Temp\a.ass becomes C\:/Temp/a.ass.
        Dim escaped = path.Replace("\"c, "/"c)
        ' In filter syntax a colon separates options, so an unescaped drive letter would end the
        ' path value.
        escaped = escaped.Replace(":", "\:")
        ' Inside the single quotes a backslash is literal, so an apostrophe closes the quotes, adds
        ' an escaped \' for the option parser and opens them again: O'Brien becomes O'\\\''Brien.
        escaped = escaped.Replace("'", "'\\\''")
        ' Commas separate filters, semicolons separate filter chains and square brackets mark
        ' stream labels, so each is escaped.
        escaped = escaped.Replace(",", "\,")
        escaped = escaped.Replace("[", "\[")
        escaped = escaped.Replace("]", "\]")
        escaped = escaped.Replace(";", "\;")
        Return escaped
    End Function

    'This is so the user knows what height and bitrate the encoder will be using.
    Private Function Describe(target As ExportPreset) As String
        ' Height is 0 only for a native-size video request; audio resolves to 1080 first.
        If target.Height > 0 Then
            Return "Encoding " & target.Height.ToString(CultureInfo.InvariantCulture) & "p at " &
                   target.VideoBitrateK.ToString(CultureInfo.InvariantCulture) & " kbps"
        End If
        Return "Encoding original size at " & target.VideoBitrateK.ToString(CultureInfo.InvariantCulture) &
               " kbps"
    End Function

    'Passes the current progress and message on, so that the user knows what is going on.
    Private Sub Report(progress As IProgress(Of ExportProgress), fraction As Double, message As String)
        ' A Nothing progress is allowed and makes every report a no-op.
        If progress Is Nothing Then Return
        progress.Report(New ExportProgress With {.Fraction = fraction, .Message = message})
    End Sub

    'Reads the position from an ffmpeg progress line and turns it into a fraction of the media length.
    Private Function ParseFraction(line As String, durationMs As Long) As Double
        ' -1 means no usable position, and callers report only values of 0 or more. A line such as
        ' time=N/A does not match.
        If durationMs <= 0 OrElse line Is Nothing Then Return -1
        'ffmpeg reports a time such as time=00:01:23.45 as it encodes the frames.
        Dim timeMatch As Match = Regex.Match(line, "time=(\d+):(\d+):(\d+(?:\.\d+)?)")
        If Not timeMatch.Success Then Return -1

        Dim hours = Double.Parse(timeMatch.Groups(1).Value, CultureInfo.InvariantCulture)
        Dim minutes = Double.Parse(timeMatch.Groups(2).Value, CultureInfo.InvariantCulture)
        Dim seconds = Double.Parse(timeMatch.Groups(3).Value, CultureInfo.InvariantCulture)
        ' time=00:01:23.45 gives 83450 ms; over a 200000 ms media length that is 0.41725, shown as
        ' "Encoding 42%".
        Dim positionMs = ((hours * 3600.0) + (minutes * 60.0) + seconds) * 1000.0
        'Sets a var for what fraction of the media ffmpeg is at
        Dim fraction = positionMs / durationMs

        'Returns a value between 0 and 0.99.
        '1.00 is never reported here as the last step is the actual completion of the process.
        If fraction < 0 Then Return 0
        If fraction > 0.99 Then Return 0.99
        Return fraction
    End Function

    'If the export is cancelled, this forces the stop by killing the render.
    Private Sub KillProcess(exportProcess As Process)
        Try
            If exportProcess IsNot Nothing AndAlso Not exportProcess.HasExited Then
                ' Kill(True) ends ffmpeg and any child processes. Errors are ignored because the
                ' process can exit between the check and the kill.
                exportProcess.Kill(True)
            End If
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Compares full paths ignoring case, so a relative path and its absolute form match. Blank or
    ''' unresolvable paths count as different.
    ''' </summary>
    Private Function SameFile(left As String, right As String) As Boolean
        If String.IsNullOrWhiteSpace(left) OrElse String.IsNullOrWhiteSpace(right) Then Return False
        Try
            Return String.Equals(IO.Path.GetFullPath(left), IO.Path.GetFullPath(right),
                                 StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    Private Sub TryDelete(path As String)
        Try
            ' Failures are ignored, and a locked file is left in place.
            If IO.File.Exists(path) Then IO.File.Delete(path)
        Catch

        End Try
    End Sub

    ' ********************************************************** RUN Async *************************************************

    'Renders the requested clip with ffmpeg, then writes the result to the MP4 file.
    Public Async Function RunAsync(request As ExportRequest, progress As IProgress(Of ExportProgress),
                                   cancel As CancellationToken) As Task
        'Checks that the ffmpeg path is set and exists, or lets the user know it wasn't found.
        If String.IsNullOrWhiteSpace(request.FfmpegPath) OrElse Not IO.File.Exists(request.FfmpegPath) Then
            Throw New InvalidOperationException(FfmpegLocator.MissingMessage())
        End If

        'Checks that the file intended for render exists;
        'if it is missing then we tell the user and abort the render.
        Dim input = If(request.IsAudio, request.AudioPath, request.VideoPath)
        If String.IsNullOrWhiteSpace(input) OrElse Not IO.File.Exists(input) Then
            Throw New IO.FileNotFoundException(
                If(request.IsAudio, "The audio file was not found.", "The video file was not found."),
                If(input, ""))
        End If
        'Next check if the input file is the same as the output file,
        'if so warn the user with an actionable fix instruction.

        If SameFile(input, request.OutputPath) Then
            Throw New InvalidOperationException(
                If(request.IsAudio, "Choose an export file that is not the source audio.",
                   "Choose an export file that is not the source video."))
        End If

        'Now, any existing file is replaced, but we will have to create a new output folder if there isn't one.
        Dim outputFolder = IO.Path.GetDirectoryName(request.OutputPath)
        ' A bare file name gives no folder, so the file goes to the current directory.
        ' CreateDirectory does nothing when the folder exists.
        If Not String.IsNullOrEmpty(outputFolder) Then IO.Directory.CreateDirectory(outputFolder)

        'Resolves the target height and bitrates.
        Dim target = ResolveTarget(request)

        'if we supply no styling data then default settings are used with the active font size

        Dim settings = request.Settings
        ' Font sizes below 8 fall back to 48; 6 becomes 48, 8 stays 8.
        If settings Is Nothing Then settings = New ProjectSettings With {
            .ActiveFontSize = If(request.ActiveFontSize < 8, 48, request.ActiveFontSize)
        }

        'The lyrics are written to a temporary .ass file that ffmpeg burns into the video.
        Dim assPath = IO.Path.Combine(IO.Path.GetTempPath(),
                                      "lordetro-karaoke-" & Guid.NewGuid().ToString("N") & ".ass")
        Try
            ' The watermark is written unless WatermarkLicense reports it removed.
            Dim written = AssWriter.Write(assPath, request.Lines, request.MediaLengthMs,
                                          settings,
                                          Not WatermarkLicense.IsRemoved())
            ' A zero count stops the export before ffmpeg starts; the Finally still deletes the
            ' temporary file.
            If written = 0 Then Throw New InvalidOperationException("None of the lyric lines have a start time to burn in.")
            'Now that we have the ass file ready to go, tell the user we are encoding and what to expect.
            Report(progress, 0, Describe(target))
            Await EncodeAsync(request, assPath, target, progress, cancel).ConfigureAwait(False)
        Finally
            ' Runs on success, failure and cancel alike. Since EncodeAsync also deletes the file
            ' on success, this may find nothing to delete.
            TryDelete(assPath)
        End Try

        Report(progress, 1, "Export finished.")
    End Function

    'Runs ffmpeg with the built arguments and waits for it to finish.
    Private Async Function EncodeAsync(request As ExportRequest, assPath As String,
                                       target As ExportPreset,
                                       progress As IProgress(Of ExportProgress),
                                       cancel As CancellationToken) As Task
        Report(progress, 0, Describe(target))

        'Starts ffmpeg hidden, with its standard error and standard output redirected.
        Dim startinfo = New ProcessStartInfo With {
            .FileName = request.FfmpegPath,
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .RedirectStandardError = True,
            .RedirectStandardOutput = True
        }
        'Adds each of the built arguments.
        For Each arg In BuildArguments(request, assPath, target)
            ' ArgumentList passes each item as one argument and quotes it as needed, so paths with
            ' spaces need no manual quoting.
            startinfo.ArgumentList.Add(arg)
        Next

        ' Written from the event handler thread and read after exit, so every access takes the
        ' lock.
        Dim stderr = New System.Text.StringBuilder()
        Using CurrentExport As New Process()
            CurrentExport.StartInfo = startinfo
            CurrentExport.EnableRaisingEvents = True
            ' ffmpeg writes its progress lines to standard error, so both the progress and the
            ' failure tail come from here.
            AddHandler CurrentExport.ErrorDataReceived,
                Sub(sender, e)
                    If e.Data Is Nothing Then Return
                    SyncLock stderr
                        stderr.AppendLine(e.Data)
                        'Keeps the tail, where the useful information lives, and drops the rest.
                        If stderr.Length > 24000 Then stderr.Remove(0, stderr.Length - 12000)
                    End SyncLock
                    Dim fraction = ParseFraction(e.Data, request.MediaLengthMs)
                    If fraction >= 0 Then
                        Report(progress, fraction, "Encoding " &
                               CInt(Math.Min(0.99, fraction) * 100) & "%")
                    End If
                End Sub

            ' Standard output is redirected, so it is read and discarded to keep its pipe from
            ' filling and stalling ffmpeg.
            AddHandler CurrentExport.OutputDataReceived,
                Sub(sender, e)
                End Sub

            CurrentExport.Start()
            CurrentExport.BeginErrorReadLine()
            'This routine is for standard output.
            CurrentExport.BeginOutputReadLine()

            'When the export is cancelled, the ffmpeg process is killed.
            Using cancel.Register(Sub() KillProcess(CurrentExport))
                ' Cancelling kills the process tree through this registration; leaving the Using
                ' removes it, so a cancel after ffmpeg has exited does nothing to the process.
                Await CurrentExport.WaitForExitAsync(cancel).ConfigureAwait(False)
            End Using

            ' Checked before the exit code, because a killed ffmpeg exits non-zero and would
            ' otherwise be reported as a failed encode.
            If cancel.IsCancellationRequested Then Throw New OperationCanceledException(cancel)

            If CurrentExport.ExitCode <> 0 Then
                Dim detail As String
                SyncLock stderr
                    detail = stderr.ToString()
                End SyncLock
                ' The message carries at most the last 1400 characters of the kept tail.
                If detail.Length > 1400 Then detail = detail.Substring(detail.Length - 1400)
                Throw New InvalidOperationException(
                    "ffmpeg could not write the MP4." & Environment.NewLine & Environment.NewLine & detail.Trim())
            End If
        End Using

        'Removes the temporary ass file.
        TryDelete(assPath)
        'Checks that ffmpeg actually wrote the output file.

        If Not IO.File.Exists(request.OutputPath) Then _
            Throw New InvalidOperationException("ffmpeg finished without creating the MP4.")
        Report(progress, 1, "Export finished.")
    End Function

End Module
