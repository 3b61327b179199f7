' Produces timed lyric lines from a local media file by running two external tools in turn. ffmpeg
' extracts a mono 16 kHz WAV into a fresh temporary folder, then whisper.cpp writes a full JSON
' file with per-token offsets, which is parsed into lines and words. Align is the entry point: it
' checks every prerequisite first and throws InvalidOperationException with a user-facing message
' for whichever one is missing. Tools are found through an environment override, then PATH, then
' folders climbing up from the app directory. The temporary folder is removed whatever the
' outcome.
Imports System.Globalization
Imports System.IO
Imports System.Text.Json

''' <summary>
''' Optional local whisper.cpp word aligner that gives the lyric view real word timing.
''' It runs offline and throws a readable message if ffmpeg, the binary or the model is absent.
''' </summary>
Public Module LyricAligner
    ''' <summary>
    ''' Pairs the aligner binary with its model. Model stays empty when no model file was found,
    ''' which Align reports separately from a missing binary.
    ''' </summary>
    Private Class AlignerInstall
        Public Property Executable As String = ""
        Public Property Model As String = ""
    End Class

    ''' <summary>
    ''' The checks run before anything is spawned or written. The returned lines come only from what
    ''' whisper.cpp recognises in the audio.
    ''' </summary>
    Public Function Align(mediaPath As String, progress As Action(Of String)) As List(Of LyricLine)
        If String.IsNullOrWhiteSpace(mediaPath) OrElse Not File.Exists(mediaPath) Then
            Throw New InvalidOperationException("Add a video or an audio file before auto sync. The file has to be on this PC.")
        End If

        Dim ffmpeg = FfmpegLocator.Find()
        If ffmpeg Is Nothing Then
            Throw New InvalidOperationException("Auto sync needs ffmpeg to read the song, and it was not found." &
                               Environment.NewLine & Environment.NewLine & FfmpegLocator.MissingMessage())
        End If

        ' FindInstall gives Nothing when no binary exists, but a found binary may still carry an
        ' empty Model, hence two checks and two messages.
        Dim install As AlignerInstall = FindInstall()
        If install Is Nothing OrElse String.IsNullOrWhiteSpace(install.Executable) Then
            Throw New InvalidOperationException(MissingMessage())
        End If
        If String.IsNullOrWhiteSpace(install.Model) OrElse Not File.Exists(install.Model) Then
            Throw New InvalidOperationException("whisper.cpp was found, but no ggml model (ggml-base.bin) is beside it." &
                               Environment.NewLine & Environment.NewLine & MissingMessage())
        End If

        ' A GUID in "N" format gives each call its own folder, so separate runs never share
        ' song.wav or lyrics.json.
        Dim tempDir = Path.Combine(Path.GetTempPath(), "lordetro-karaoke-align-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(tempDir)
        Try
            Dim wavPath = Path.Combine(tempDir, "song.wav")
            Dim outBase = Path.Combine(tempDir, "lyrics")

            Report(progress, "Reading audio from the song…")
            ' -vn drops any video stream, and -ac 1, -ar 16000 with pcm_s16le produce mono 16 kHz
            ' 16-bit WAV. -y overwrites without prompting, so ffmpeg never waits for input.
            RunTool(ffmpeg, Path.GetDirectoryName(ffmpeg),
                    {"-hide_banner", "-y", "-i", mediaPath, "-vn",
                     "-ac", "1", "-ar", "16000", "-c:a", "pcm_s16le", wavPath},
                    "ffmpeg could not read audio from this file.")

            ' A clean exit can still leave a missing or near-empty WAV when the input has no audio
            ' stream; anything under 1000 bytes is treated as that case.
            If Not File.Exists(wavPath) OrElse New FileInfo(wavPath).Length < 1000 Then
                Throw New InvalidOperationException("ffmpeg did not produce audio to align. The file may have no audio track.")
            End If

            Report(progress, "Aligning each word… this can take a few minutes.")
            ' -of sets the output base, so the JSON written by -ojf lands at outBase plus ".json",
            ' the path read after the run. The thread count is the processor count kept within 1
            ' to 8: 16 cores give 8, one core gives 1.
            Dim args As New List(Of String) From {
                "-m", install.Model,
                "-f", wavPath,
                "-ojf",
                "-of", outBase,
                "-sow",
                "-ng",
                "-nfa",
                "-t", Math.Min(8, Math.Max(1, Environment.ProcessorCount)).ToString(CultureInfo.InvariantCulture)
            }
            ' The preset is passed only for a recognised model name. An empty preset also leaves
            ' the language at "auto" below, and only presets ending in ".en" force "en".
            Dim preset = DtwPreset(install.Model)
            If preset.Length > 0 Then
                args.Add("-dtw")
                args.Add(preset)
            End If
            args.Add("-l")
            args.Add(If(preset.EndsWith(".en", StringComparison.OrdinalIgnoreCase), "en", "auto"))

            RunTool(install.Executable, Path.GetDirectoryName(install.Executable),
                    args.ToArray(),
                    "whisper.cpp could not align this song.")

            ' The tool can exit with code 0 without writing the JSON, so a missing file is a
            ' failure rather than an empty result.
            Dim jsonPath = outBase & ".json"
            If Not File.Exists(jsonPath) Then
                Throw New InvalidOperationException("whisper.cpp finished without a word-timing file, so the lyrics were not replaced.")
            End If
            Return LinesFromWhisperJson(File.ReadAllText(jsonPath))
        Finally
            Try
                Directory.Delete(tempDir, True)
            Catch
                ' Leave anything Windows is still holding open.
            End Try
        End Try
    End Function

    ''' <summary>Parse whisper.cpp's full JSON into ordinary lyric lines and words.</summary>
    Public Function LinesFromWhisperJson(json As String) As List(Of LyricLine)
        If String.IsNullOrWhiteSpace(json) Then Throw New InvalidDataException("The aligner returned an empty result.")

        ' Each transcription segment becomes one LyricLine and its tokens are merged into words.
        ' Segments without a tokens array, or yielding no words, are dropped.
        Dim result As New List(Of LyricLine)()
        ' The flag is checked only after the whole document is read, so one untimed token rejects
        ' the entire result instead of leaving gaps.
        Dim missingOffset As Boolean = False

        Using document = JsonDocument.Parse(json)
            Dim root = document.RootElement
            Dim transcription As JsonElement = Nothing
            If Not root.TryGetProperty("transcription", transcription) OrElse
               transcription.ValueKind <> JsonValueKind.Array Then
                Throw New InvalidDataException("The aligner result has no transcription.")
            End If

            For Each segment In transcription.EnumerateArray()
                Dim line As New LyricLine()
                Dim tokens As JsonElement = Nothing
                If Not segment.TryGetProperty("tokens", tokens) OrElse
                   tokens.ValueKind <> JsonValueKind.Array Then
                    Continue For
                End If

                Dim current As LyricWord = Nothing
                For Each token In tokens.EnumerateArray()
                    Dim rawText As String = ""
                    Dim tokenText As JsonElement = Nothing
                    If token.TryGetProperty("text", tokenText) AndAlso tokenText.ValueKind = JsonValueKind.String Then
                        rawText = tokenText.GetString() & ""
                    End If

                    ' Markers and whitespace-only tokens are skipped before the offset check, so
                    ' they never count as untimed words.
                    If IsIgnoredToken(rawText) Then Continue For

                    Dim startMs As Long = 0
                    Dim endMs As Long = 0
                    If Not TryTokenRange(token, startMs, endMs) Then
                        missingOffset = True
                        Continue For
                    End If

                    ' A leading space starts a new word, and a token without one continues the
                    ' current word. Tokens " hel" (100–180), "lo" (180–260), " world" (300–500)
                    ' give "hello" 100–260 and "world" 300–500.
                    Dim startsWord = rawText.Length > 0 AndAlso Char.IsWhiteSpace(rawText(0))
                    Dim piece = rawText.Trim()
                    If piece.Length = 0 Then Continue For

                    ' The first timed token of a segment opens a word even without a leading
                    ' space, and a new word's end is never before its start.
                    If current Is Nothing OrElse startsWord Then
                        If current IsNot Nothing Then line.Words.Add(current)
                        current = New LyricWord() With {
                            .Text = piece,
                            .StartMs = startMs,
                            .EndMs = Math.Max(startMs, endMs)
                        }
                    Else
                        current.Text &= piece
                        ' A later piece extends the end only when it does not end before the
                        ' word's start, so odd offsets cannot give a negative span.
                        If endMs >= current.StartMs.Value Then current.EndMs = endMs
                    End If
                Next

                If current IsNot Nothing Then line.Words.Add(current)
                If line.Words.Count > 0 Then result.Add(line)
            Next
        End Using

        If missingOffset Then
            Throw New InvalidDataException("The aligner did not return a time for every word, so the lyrics were not replaced.")
        End If
        If result.Count = 0 Then Throw New InvalidDataException("No words were recognized in this audio.")
        Return result
    End Function

    Public Function MissingMessage() As String
        Return "Auto sync needs a local whisper.cpp aligner, and it was not found." &
               Environment.NewLine & Environment.NewLine &
               "Place whisper-cli.exe (with its DLLs) and ggml-base.bin in:" &
               Environment.NewLine & "F:\lordetro Karaoke Maker\tools\whisper" &
               Environment.NewLine & Environment.NewLine &
               "The app also checks PATH, LORDETRO_WHISPER, and LORDETRO_WHISPER_MODEL." &
               Environment.NewLine & Environment.NewLine &
               "Windows binary: https://github.com/ggml-org/whisper.cpp/releases (whisper-bin-x64.zip)" &
               Environment.NewLine & "Model: https://huggingface.co/ggerganov/whisper.cpp (ggml-base.bin)"
    End Function

    Private Function FindInstall() As AlignerInstall
        Dim executable = FindExecutable()
        If executable Is Nothing Then Return Nothing
        Return New AlignerInstall() With {
            .Executable = executable,
            .Model = FindModel(Path.GetDirectoryName(executable))
        }
    End Function

    ''' <summary>
    ''' The override variable is used only if its file exists. Next comes PATH, searched for
    ''' whisper-cli.exe and then whisper.exe. Last come the app folder and up to six ancestors, with
    ''' three fixed spots checked at each level.
    ''' </summary>
    Private Function FindExecutable() As String
        Dim overridePath = Environment.GetEnvironmentVariable("LORDETRO_WHISPER")
        If Not String.IsNullOrWhiteSpace(overridePath) AndAlso File.Exists(overridePath) Then
            Return Path.GetFullPath(overridePath)
        End If

        Dim onPath = FindOnPath("whisper-cli.exe")
        If onPath Is Nothing Then onPath = FindOnPath("whisper.exe")
        If onPath IsNot Nothing Then Return onPath

        Dim base = AppContext.BaseDirectory
        For i = 0 To 6
            Dim found = FirstExisting(
                Path.Combine(base, "whisper-cli.exe"),
                Path.Combine(base, "tools", "whisper", "whisper-cli.exe"),
                Path.Combine(base, "tools", "whisper-cli.exe"))
            If found IsNot Nothing Then Return found
            ' Trailing separators are trimmed first, because GetDirectoryName of a path ending in
            ' a separator returns that same folder. At a drive root the parent is empty or
            ' unchanged, and the climb stops.
            Dim parent = Path.GetDirectoryName(base.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar))
            If String.IsNullOrEmpty(parent) OrElse String.Equals(parent, base, StringComparison.OrdinalIgnoreCase) Then Exit For
            base = parent
        Next
        Return Nothing
    End Function

    Private Function FindModel(exeDir As String) As String
        Dim overridePath = Environment.GetEnvironmentVariable("LORDETRO_WHISPER_MODEL")
        If Not String.IsNullOrWhiteSpace(overridePath) AndAlso File.Exists(overridePath) Then
            Return Path.GetFullPath(overridePath)
        End If

        ' The names are tried in this order at each folder, so a base model wins over small,
        ' medium or tiny in the same place.
        Dim names As String() = {
            "ggml-base.bin", "ggml-base.en.bin",
            "ggml-small.bin", "ggml-small.en.bin",
            "ggml-medium.bin", "ggml-tiny.bin", "ggml-tiny.en.bin"
        }

        ' Climbs from the binary's folder like FindExecutable, checking each level directly and
        ' under tools\whisper. An empty result makes Align report the missing model.
        Dim dir = If(exeDir, "")
        For i = 0 To 6
            If dir.Length > 0 Then
                For Each name In names
                    Dim beside = Path.Combine(dir, name)
                    If File.Exists(beside) Then Return Path.GetFullPath(beside)
                    Dim model = Path.Combine(dir, "tools", "whisper", name)
                    If File.Exists(model) Then Return Path.GetFullPath(model)
                Next
            End If
            Dim parent = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar))
            If String.IsNullOrEmpty(parent) OrElse String.Equals(parent, dir, StringComparison.OrdinalIgnoreCase) Then Exit For
            dir = parent
        Next
        Return ""
    End Function

    ''' <summary>Choose whisper.cpp's DTW timing preset from the downloaded model name.</summary>
    Private Function DtwPreset(modelPath As String) As String
        ' The file name is reduced to preset spelling. "ggml-base.en.bin" becomes "base.en", and
        ' "ggml-large-v3-turbo.bin" becomes "large-v3-turbo", then "large.v3.turbo" once dashes
        ' turn into dots. A name matching no preset gives an empty string.
        Dim model = Path.GetFileName(modelPath)
        If model.StartsWith("ggml-", StringComparison.OrdinalIgnoreCase) Then model = model.Substring(5)
        If model.EndsWith(".bin", StringComparison.OrdinalIgnoreCase) Then model = model.Substring(0, model.Length - 4)
        model = model.Replace("-"c, "."c)

        For Each preset In {
            "tiny", "tiny.en", "base", "base.en",
            "small", "small.en", "medium", "medium.en",
            "large.v1", "large.v2", "large.v3", "large.v3.turbo"
        }
            If String.Equals(model, preset, StringComparison.OrdinalIgnoreCase) Then Return preset
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Empty or whitespace-only text, anything starting "&lt;|", and bracketed text starting "[_"
    ''' are all treated as non-lyric markers.
    ''' </summary>
    Private Function IsIgnoredToken(raw As String) As Boolean
        If String.IsNullOrWhiteSpace(raw) Then Return True
        Dim text = raw.Trim()
        If text.StartsWith("<|", StringComparison.Ordinal) Then Return True
        If text.StartsWith("[_", StringComparison.Ordinal) AndAlso text.EndsWith("]", StringComparison.Ordinal) Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Both "from" and "to" must sit under an "offsets" object and be readable as milliseconds, or
    ''' the token counts as untimed; negative values become 0.
    ''' </summary>
    Private Function TryTokenRange(token As JsonElement,
                                   ByRef startMs As Long,
                                   ByRef endMs As Long) As Boolean
        startMs = 0
        endMs = 0

        Dim offsets As JsonElement = Nothing
        If Not token.TryGetProperty("offsets", offsets) OrElse
           offsets.ValueKind <> JsonValueKind.Object Then
            Return False
        End If

        Dim fromElement As JsonElement = Nothing
        Dim toElement As JsonElement = Nothing
        If Not offsets.TryGetProperty("from", fromElement) OrElse
           Not offsets.TryGetProperty("to", toElement) OrElse
           Not TryReadMs(fromElement, startMs) OrElse
           Not TryReadMs(toElement, endMs) Then
            Return False
        End If

        If startMs < 0 Then startMs = 0
        If endMs < 0 Then endMs = 0
        Return True
    End Function

    ''' <summary>
    ''' Accepts a JSON integer, a fractional number rounded half away from zero (1234.5 gives 1235),
    ''' or a string holding an invariant-culture integer. Any other kind fails.
    ''' </summary>
    Private Function TryReadMs(element As JsonElement, ByRef value As Long) As Boolean
        value = 0
        If element.ValueKind = JsonValueKind.Number Then
            Dim whole As Long
            If element.TryGetInt64(whole) Then
                value = whole
            Else
                value = CLng(Math.Round(element.GetDouble(), MidpointRounding.AwayFromZero))
            End If
            Return True
        End If
        If element.ValueKind = JsonValueKind.String Then
            Return Long.TryParse(element.GetString(), NumberStyles.Integer, CultureInfo.InvariantCulture, value)
        End If
        Return False
    End Function

    ''' <summary>
    ''' ArgumentList passes each argument separately, so paths containing spaces reach the tool
    ''' intact without manual quoting.
    ''' </summary>
    Private Sub RunTool(fileName As String, workingDir As String, args As String(), failure As String)
        Dim psi As New ProcessStartInfo() With {
            .FileName = fileName,
            .WorkingDirectory = If(workingDir, ""),
            .UseShellExecute = False,
            .CreateNoWindow = True,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True
        }
        For Each arg In args
            psi.ArgumentList.Add(arg)
        Next

        Using proc As New Process()
            proc.StartInfo = psi
            ' Both streams feed one buffer. Their handlers can fire on different threads, so every
            ' append and the final read share one lock.
            Dim output As New Text.StringBuilder()
            Dim gate As New Object()
            AddHandler proc.OutputDataReceived, Sub(sender, eventArgs)
                                                    If eventArgs.Data Is Nothing Then Return
                                                    SyncLock gate
                                                        output.AppendLine(eventArgs.Data)
                                                    End SyncLock
                                                End Sub
            AddHandler proc.ErrorDataReceived, Sub(sender, eventArgs)
                                                   If eventArgs.Data Is Nothing Then Return
                                                   SyncLock gate
                                                       output.AppendLine(eventArgs.Data)
                                                   End SyncLock
                                               End Sub

            If Not proc.Start() Then Throw New InvalidOperationException(failure)
            proc.BeginOutputReadLine()
            proc.BeginErrorReadLine()

            ' A 30-minute cap keeps a stuck local process from hanging forever.
            Dim finished = proc.WaitForExit(30 * 60 * 1000)
            If Not finished Then
                Try
                    ' Kill(True) ends the whole process tree. A failed kill is ignored so the
                    ' timeout message still surfaces.
                    proc.Kill(True)
                Catch
                End Try
                Throw New InvalidOperationException(failure & " It was still running after 30 minutes.")
            End If
            ' The parameterless wait also lets the redirected output finish draining, so the
            ' buffer is complete before it is read.
            proc.WaitForExit()

            Dim text As String
            SyncLock gate
                text = output.ToString()
            End SyncLock
            ' A nonzero exit code fails with the end of the combined output appended.
            If proc.ExitCode <> 0 Then
                Throw New InvalidOperationException(failure & Environment.NewLine & Tail(text))
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Keeps at most the last 700 characters after trimming; blank text gives an empty string.
    ''' </summary>
    Private Function Tail(text As String) As String
        If String.IsNullOrWhiteSpace(text) Then Return ""
        Dim trimmed = text.Trim()
        If trimmed.Length > 700 Then trimmed = trimmed.Substring(trimmed.Length - 700)
        Return trimmed
    End Function

    Private Sub Report(progress As Action(Of String), message As String)
        If progress Is Nothing OrElse String.IsNullOrWhiteSpace(message) Then Return
        progress(message)
    End Sub

    ''' <summary>
    ''' PATH is split on semicolons with quotes removed. An entry that Path.Combine rejects is
    ''' skipped instead of ending the search.
    ''' </summary>
    Private Function FindOnPath(fileName As String) As String
        Dim pathValue = Environment.GetEnvironmentVariable("PATH")
        If String.IsNullOrEmpty(pathValue) Then Return Nothing
        For Each dir As String In pathValue.Split(";"c)
            Dim clean = dir.Trim().Trim(""""c)
            If clean.Length = 0 Then Continue For
            Try
                Dim candidate = Path.Combine(clean, fileName)
                If File.Exists(candidate) Then Return Path.GetFullPath(candidate)
            Catch
            End Try
        Next
        Return Nothing
    End Function

    Private Function FirstExisting(ParamArray candidates As String()) As String
        For Each candidate In candidates
            If File.Exists(candidate) Then Return Path.GetFullPath(candidate)
        Next
        Return Nothing
    End Function
End Module
