Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports LibVLCSharp.Shared

''' <summary>
''' The picture layer of the editor: the video file plays, pauses wherever
''' it is told to, and jumps to any point.
''' </summary>
''' <remarks>
''' It plays the file with <b>VLC</b> (through LibVLCSharp). The picture
''' is not shown in a plain video box: each frame is copied into a bitmap
''' that the editor shows like the rest of the screen.
'''
''' It writes down nothing and changes no file on disk.
''' </remarks>
Partial Public Class VideoSession
    Implements IDisposable

    Public Delegate Sub FrameReadyEventHandler(ByVal bitmap As BitmapSource)
    Public Delegate Sub PlaybackFailedEventHandler(ByVal message As String)

    ''' <summary>
    ''' Hands over the bitmap (BGR32) that the video's frames are drawn
    ''' into, each time a new one is made for a new picture size.
    ''' </summary>
    Public Event FrameReady As FrameReadyEventHandler

    ''' <summary>
    ''' Tells the person using the editor that playback stopped because
    ''' of a problem (for example, the file could not be played at all),
    ''' with a short message fit to show them.
    ''' </summary>
    Public Event PlaybackFailed As PlaybackFailedEventHandler

    ' Events and bitmap updates are handed to this dispatcher so they
    ' happen on the interface thread; the video engine calls in from its
    ' own thread.
    Private ReadOnly _dispatcher As Dispatcher

    ' A lock that makes sure the engine's call-backs and the interface
    ' thread never modify the buffer and picture at the same time.
    Private ReadOnly _gate As New Object()

    Private _lib As LibVLC
    Private _player As MediaPlayer
    Private _media As Media

    ' Hold on to the engine call-backs. If the garbage collector clears
    ' them early, the engine calls into freed-up spots in memory and the
    ' program crashes without a clue.
    Private _formatCb As MediaPlayer.LibVLCVideoFormatCb
    Private _cleanupCb As MediaPlayer.LibVLCVideoCleanupCb
    Private _lockCb As MediaPlayer.LibVLCVideoLockCb
    Private _displayCb As MediaPlayer.LibVLCVideoDisplayCb

    ' The memory as allocated, and the aligned address inside it that the
    ' engine fills with frames.
    Private _raw As IntPtr = IntPtr.Zero
    Private _buffer As IntPtr = IntPtr.Zero
    Private _width As Integer
    Private _height As Integer
    Private _pitch As Integer

    ' The picture to be shown, and a scratch copy of the frame so we
    ' can copy it right out of the engine's memory.
    Private _bitmap As WriteableBitmap
    Private _pixels As Byte()

    ' Whether we are already waiting for the interface thread to pick up
    ' a frame. Only ever goes to 1 when we compare it and swap it from 0,
    ' indivisibly. If a frame shows up while we are still waiting, we drop
    ' it.
    Private _framePending As Integer

    ' Rises by one each time the engine sets up a new picture format, so a
    ' frame or bitmap still on its way for an older format notices it is
    ' late and drops it.
    Private _generation As Integer

    ' Whether this object has already had its resources let go of.
    Private _disposed As Boolean

    ' Whether a file is loaded and it is safe to play and to position.
    Private _hasMedia As Boolean

    ' The last error VLC wrote in its log, for context.
    Private _lastError As String = ""

    ''' <summary>
    ''' Creates the playing engine and gears it so it draws its frames
    ''' into our buffer. Must be called on the interface thread.
    ''' </summary>
    Public Sub New(ByVal dispatcher As Dispatcher)
        ' Every event and bitmap update goes through this dispatcher, so it must belong to the
        ' interface thread.
        _dispatcher = dispatcher

        ' Load LibVLC's native libraries and start it up. "--no-osd"
        ' stops VLC from writing its own text on the picture.
        LibVLCSharp.Shared.Core.Initialize()
        ' "--avcodec-hw=none" turns off hardware decoding, so frames are decoded in software.
        _lib = New LibVLC(New String() {"--no-osd", "--no-video-title-show", "--avcodec-hw=none", "--quiet"})
        AddHandler _lib.Log, AddressOf OnLog

        _player = New MediaPlayer(_lib)

        _formatCb = AddressOf OnFormat
        _cleanupCb = AddressOf OnCleanup
        _lockCb = AddressOf OnLock
        _displayCb = AddressOf OnDisplay

        ' Tell the engine to ask us for the picture format and to hand
        ' each new frame to us.
        _player.SetVideoFormatCallbacks(_formatCb, _cleanupCb)
        ' No unlock call-back is passed.
        _player.SetVideoCallbacks(_lockCb, Nothing, _displayCb)

        ' Find out when VLC says playback failed.
        AddHandler _player.EncounteredError, AddressOf OnEncounteredError
    End Sub

    ''' <summary>
    ''' True when a file is loaded and it is safe to play and to position.
    ''' </summary>
    Public ReadOnly Property HasMedia() As Boolean
        Get
            Return _hasMedia
        End Get
    End Property

    ''' <summary>
    ''' True while the video is playing right now.
    ''' </summary>
    Public ReadOnly Property IsPlaying() As Boolean
        Get
            Return _player IsNot Nothing AndAlso _player.IsPlaying
        End Get
    End Property

    ''' <summary>
    ''' The present time of the video in milliseconds.
    ''' </summary>
    ''' <remarks>
    ''' It asks VLC each time it is read; it is meant to be polled on the
    ''' interface thread to show the present time as it goes along.
    ''' </remarks>
    Public ReadOnly Property ClockMs() As Long
        Get
            If _player Is Nothing Then Return 0L
            Dim t As Long = _player.Time
            ' A negative time reads as 0, so callers never see a negative clock.
            If t < 0 Then Return 0L
            Return t
        End Get
    End Property

    ''' <summary>
    ''' The length of the file in milliseconds, or zero when it is unknown.
    ''' </summary>
    Public ReadOnly Property DurationMs() As Long
        Get
            If _player Is Nothing Then Return 0L
            Dim l As Long = _player.Length
            ' A negative length reads as 0, meaning unknown.
            If l < 0 Then Return 0L
            Return l
        End Get
    End Property

    ''' <summary>
    ''' The last error VLC logged, to describe why playback failed
    ''' (usually "").
    ''' </summary>
    Public ReadOnly Property LastError() As String
        Get
            Return _lastError
        End Get
    End Property

    ''' <summary>
    ''' Loads the file to put up as the video and starts playing it
    ''' straight away.
    ''' </summary>
    Public Sub Open(ByVal path As String)
        If _disposed Then Return
        ' The check runs before anything is stopped, so a missing path leaves the current
        ' video playing.
        If Not File.Exists(path) Then Throw New FileNotFoundException("The media file was not found.", path)

        _lastError = ""
        ' The flag drops before the switch, so Play and Seek refuse while the old file is
        ' being released.
        _hasMedia = False

        ' Start clean: stop playback and free the last file.
        _player.Stop()

        ' The old media is freed only after Stop, when the player no longer uses it.
        If _media IsNot Nothing Then
            _media.Dispose()
            _media = Nothing
        End If

        ' ":file-caching=300" sets a 300 ms read-ahead for this file only.
        Dim media As New Media(_lib, path, FromType.FromPath, New String() {":no-video-title-show", ":avcodec-hw=none", ":file-caching=300"})
        _media = media

        Dim started As Boolean = _player.Play(media)

        ' On failure HasMedia stays False. The media is kept and freed on the next Open or on
        ' Dispose.
        If Not started Then Throw New InvalidOperationException("This file could not be opened.")

        ' Every Open resets the volume to 80, overriding an earlier SetVolume.
        _player.Volume = 80
        _hasMedia = True
    End Sub

    ''' <summary>
    ''' Starts the video playing. Once it has played to the end, it plays
    ''' again from the start.
    ''' </summary>
    Public Sub Play()
        If _player Is Nothing OrElse Not _hasMedia Then Return

        ' An ended player is stopped first so that Play starts again instead of staying at the
        ' end.
        If _player.State = VLCState.Ended Then
            ' Halt playback and replay from the top (going back to the start).
            _player.Stop()
        End If

        _player.Play()
    End Sub

    ''' <summary>
    ''' Suspends video playback at its present time.
    ''' </summary>
    Public Sub Pause()
        If _player Is Nothing Then Return

        ' Unlike Play, this does not check HasMedia.
        _player.SetPause(True)
    End Sub

    ''' <summary>
    ''' Starts and stops when the video plays or pauses, based on its
    ''' present state.
    ''' </summary>
    Public Sub Toggle()
        If _player Is Nothing OrElse Not _hasMedia Then Return

        If _player.IsPlaying Then
            _player.SetPause(True)
        Else
            Play()
        End If
    End Sub

    ''' <summary>
    ''' Goes to a spot on the video timeline (in milliseconds).
    ''' </summary>
    Public Sub Seek(ByVal ms As Long)
        If _player Is Nothing OrElse Not _hasMedia Then Return

        If ms < 0 Then ms = 0

        Dim length As Long = _player.Length

        ' A length of 0 or less is unknown, so only the lower bound applies. With a length of
        ' 90 000, a request for 120 000 becomes 90 000.
        If length > 0 AndAlso ms > length Then ms = length

        ' A stopped or ended player is started first so the new time applies to running
        ' playback. Play stops an ended player before starting it again. A seek from these states
        ' therefore leaves the video playing.
        If _player.State = VLCState.Ended OrElse _player.State = VLCState.Stopped OrElse _player.State = VLCState.NothingSpecial Then Play()

        _player.Time = ms
    End Sub

    ''' <summary>
    ''' Ends the video that is on its way without ending the engine, so you
    ''' can open another file.
    ''' </summary>
    Public Sub CloseMedia()
        ' The flag is cleared first so that Play and Seek refuse at once.
        _hasMedia = False

        If _player IsNot Nothing Then
            _player.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Sets the sound volume, between 0 and 100 percent, the same
    ''' way as in VLC.
    ''' </summary>
    Public Sub SetVolume(ByVal volume As Integer)
        If _player Is Nothing Then Return

        If volume < 0 Then volume = 0
        If volume > 100 Then volume = 100

        _player.Volume = volume
    End Sub

    ''' <summary>
    ''' Halt playback, let go of the file and the engine and free the
    ''' frame buffer. Safe to call more than once.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        ' The flag is set before any release, so a second call returns straight away.
        _disposed = True

        ' Each release sits in its own Try, so one failure does not skip the rest.
        Try
            If _player IsNot Nothing Then
                ' The handler is removed before Stop, so errors raised while stopping are not
                ' reported.
                RemoveHandler _player.EncounteredError, AddressOf OnEncounteredError
                _player.Stop()
                _player.Dispose()
                _player = Nothing
            End If
        Catch

        End Try

        Try
            If _media IsNot Nothing Then
                _media.Dispose()
                _media = Nothing
            End If
        Catch

        End Try

        ' The player is gone, so the engine no longer writes into the
        ' frame buffer; free it.
        FreeBuffer()

        Try
            If _lib IsNot Nothing Then
                RemoveHandler _lib.Log, AddressOf OnLog
                _lib.Dispose()
                _lib = Nothing
            End If
        Catch

        End Try
    End Sub

#Region "Engine events"

    ' Keep the last error from the engine's log, to explain a failure.
    Private Sub OnLog(ByVal sender As Object, ByVal e As LogEventArgs)
        If e.Level = LogLevel.Error Then
            ' This runs on the engine's thread. Each Error-level message replaces the previous
            ' one.
            _lastError = e.FormattedLog
        End If
    End Sub

    ' The engine says playback failed on this file. Tell the editor on the
    ' interface thread, with the last logged error as the message.
    Private Sub OnEncounteredError(ByVal sender As Object, ByVal e As EventArgs)
        ' The message is read now, so a later log line cannot change what the editor is shown.
        Dim message As String = _lastError

        If String.IsNullOrWhiteSpace(message) Then message = "This file could not be played."

        ' BeginInvoke does not wait, so the engine's thread is never blocked by the interface.
        _dispatcher.BeginInvoke(Sub() RaiseEvent PlaybackFailed(message))
    End Sub

#End Region

#Region "Frame buffer"

    ' The engine calls here before frames of a new size come. Returning 1
    ' accepts the format we set: RV32 (BGRA, 4 bytes per pixel), so the
    ' frames copy over to WPF exactly as they are. Sizes below 16 or above
    ' 8192 pixels are refused.
    '   (BGRA = Blue, Green, Red, Alpha)
    Private Function OnFormat(ByRef opaque As IntPtr, ByVal chroma As IntPtr,
                              ByRef width As UInteger, ByRef height As UInteger,
                              ByRef pitches As UInteger, ByRef lines As UInteger) As UInteger
        Try
            If _disposed Then Return 0
            If width < 16 OrElse height < 16 OrElse width > 8192 OrElse height > 8192 Then Return 0

            ' Each row is padded to a multiple of 32 bytes. For a width of 1001, the row needs
            ' 4004 bytes, (4004 + 31) \ 32 * 32 gives 4032, so 28 bytes of padding are added.
            Dim pitch As Integer = CInt((CLng(width) * 4 + 31) \ 32 * 32)
            ' The 8192 limit keeps this within Integer: 32768 * 8192 = 268,435,456 bytes at
            ' most.
            Dim size As Integer = pitch * CInt(height)

            ' Allocate with room to spare and align the buffer to 32 bytes.
            Dim raw As IntPtr = Marshal.AllocHGlobal(size + 64)
            ' &HFFFFFFE0 is the Integer -32, so the Long mask clears only the low five bits,
            ' even for addresses above 4 GB. Rounding up skips at most 31 bytes, which the 64
            ' spare bytes cover.
            Dim aligned As Long = (raw.ToInt64() + 31) And CLng(&HFFFFFFE0)

            ' Tell the engine to deliver RV32 (BGRA) with our pitch and
            ' line count.
            Dim format() As Byte = Encoding.ASCII.GetBytes("RV32")
            ' These four ASCII bytes overwrite the chroma the engine proposed.
            Marshal.Copy(format, 0, chroma, 4)
            pitches = CUInt(pitch)
            ' The line count must match the height, because the buffer holds exactly pitch *
            ' height bytes.
            lines = height

            ' Swap in the new buffer under the lock; the other call-backs
            ' run on the engine's own threads and use it.
            SyncLock _gate
                FreeBuffer()
                _raw = raw
                _buffer = New IntPtr(aligned)
                _width = CInt(width)
                _height = CInt(height)
                _pitch = pitch
                ' The scratch copy is sized to the full buffer, padding included, so the
                ' length check in OnDisplay passes for this format.
                _pixels = New Byte(size - 1) {}
            End SyncLock

            ' Make the bitmap on the interface thread and hand it to the
            ' editor, unless a newer format came in or the session was
            ' disposed in the meantime.
            Dim generation As Integer = Interlocked.Increment(_generation)
            ' ByRef parameters cannot be used inside a lambda, so the size is copied into
            ' locals first.
            Dim w As Integer = CInt(width)
            Dim h As Integer = CInt(height)
            _dispatcher.BeginInvoke(Sub()
                                        ' Only the newest format may build the bitmap. An
                                        ' older queued call sees a higher generation and
                                        ' stops.
                                        If generation <> _generation OrElse _disposed Then Return
                                        ' Bgr32 has the same byte order as RV32, and the
                                        ' fourth byte is ignored.
                                        _bitmap = New WriteableBitmap(w, h, 96, 96, System.Windows.Media.PixelFormats.Bgr32, Nothing)
                                        RaiseEvent FrameReady(_bitmap)
                                    End Sub)

            Return 1
        Catch
            Return 0
        End Try
    End Function

    ' The engine is done with this format; drop the bitmap and the buffer.
    Private Sub OnCleanup(ByRef opaque As IntPtr)
        SyncLock _gate
            _bitmap = Nothing
            FreeBuffer()
        End SyncLock
    End Sub

    ' The engine calls here before it decodes a frame: hand it the
    ' buffer to draw into. No picture id is needed, as OnDisplay reads
    ' the buffer itself.
    Private Function OnLock(ByVal opaque As IntPtr, ByVal planes As IntPtr) As IntPtr
        SyncLock _gate
            Marshal.WriteIntPtr(planes, _buffer)
        End SyncLock
        Return IntPtr.Zero
    End Function

    ' Let go of the frame buffer. Callers already hold the lock, or the
    ' player is gone and no call-back can run any more.
    Private Sub FreeBuffer()
        If _raw <> IntPtr.Zero Then Marshal.FreeHGlobal(_raw)
        _raw = IntPtr.Zero
        _buffer = IntPtr.Zero
    End Sub

    ' The engine calls here when a frame is ready in the buffer. Copy it
    ' out and have the interface thread draw it.
    Private Sub OnDisplay(ByVal opaque As IntPtr, ByVal picture As IntPtr)
        ' Frames arriving after Dispose are ignored.
        If _disposed Then Return

        ' If the last frame has not been drawn yet, drop this one: the
        ' picture lags behind, playback does not.
        If Interlocked.CompareExchange(_framePending, 1, 0) <> 0 Then Return

        ' Copy the frame out of the buffer under the lock.
        Dim generation As Integer
        Dim width As Integer
        Dim height As Integer
        Dim pitch As Integer
        Dim pixels As Byte()

        SyncLock _gate
            generation = _generation
            ' The format is snapshotted under the lock, so the dispatched draw uses one
            ' consistent set of values.
            width = _width
            height = _height
            pitch = _pitch
            pixels = _pixels

            ' The buffer is gone (cleanup ran) or not yet set. The flag is cleared here,
            ' because otherwise every later frame would be dropped.
            If _buffer = IntPtr.Zero OrElse pixels Is Nothing OrElse pixels.Length < pitch * height Then
                Interlocked.Exchange(_framePending, 0)
                Return
            End If

            ' The copy includes row padding. The scratch array is shared across frames, and
            ' this is safe only because the pending flag keeps a second copy out until the
            ' queued draw finishes.
            Marshal.Copy(_buffer, pixels, 0, pitch * height)
        End SyncLock

        ' Draw on the interface thread; if the format changed in the
        ' meantime, the generation differs and the frame is dropped.
        _dispatcher.BeginInvoke(DispatcherPriority.Render, DirectCast(Sub()
                                                                           Try
                                                                               ' The field is read once, because OnCleanup may
                                                                               ' clear it on the engine's thread meanwhile.
                                                                               Dim bitmap As WriteableBitmap = _bitmap
                                                                               ' The size check rejects a bitmap made for a
                                                                               ' different format, even when the generation
                                                                               ' matches.
                                                                               If generation = _generation AndAlso bitmap IsNot Nothing AndAlso bitmap.PixelWidth = width AndAlso bitmap.PixelHeight = height Then bitmap.WritePixels(New System.Windows.Int32Rect(0, 0, width, height), pixels, pitch, 0)
                                                                           Finally
                                                                               ' This is in Finally so that a failing WritePixels
                                                                               ' does not leave the flag at 1 and stop all drawing.
                                                                               Interlocked.Exchange(_framePending, 0)
                                                                           End Try
                                                                       End Sub, Action))
    End Sub

#End Region

End Class
