Imports System.IO
Imports System.Runtime.InteropServices.WindowsRuntime
Imports System.Windows.Media.Imaging

Namespace Core.Rendering.Output

    ''' <summary>
    ''' This turns a list of PNG frames into a video file.
    ''' </summary>
    Public Module VideoWriter

        ''' <summary>
        ''' Reads one PNG frame and gives back its raw pixels in top down order.
        ''' It also sets the width and the height, that way the first frame tells the
        ''' size of the video. The BitmapFrame can hold the decoder with it, therefore
        ''' the stream is kept open for the whole reading with Using.
        ''' </summary>
        Public Function ReadImage(path As String, ByRef width As Integer, ByRef height As Integer) As Byte()
            ' The file is opened for reading with FileShare.Read, so other readers of the same
            ' frame are not blocked.
            Using input As FileStream = New FileStream(path, FileMode.Open, FileAccess.Read, FileShare.Read)
                ' Converting to Bgra32 gives every PNG the same 4 bytes a pixel, whatever its own
                ' format.
                Dim frame As BitmapSource = New FormatConvertedBitmap(BitmapFrame.Create(input, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.OnLoad), System.Windows.Media.PixelFormats.Bgra32, Nothing, 0)
                width = frame.PixelWidth
                height = frame.PixelHeight
                ' The stride is width * 4 with no row padding, so a 3x2 frame fills exactly 24
                ' bytes.
                Dim pixels As Byte() = New Byte(width * height * 4 - 1) {}
                frame.CopyPixels(pixels, width * 4, 0)
                Return pixels
            End Using
        End Function

        ''' <summary>Writes the frames into a mp4 file on the hard drive.</summary>
        Public Sub Write(frames As IReadOnlyList(Of String), framesPerSecond As Integer, path As String, Optional progress As Action(Of Single) = Nothing)
            If frames Is Nothing OrElse frames.Count = 0 Then Throw New ArgumentException("A video needs at least one frame.", NameOf(frames))
            If framesPerSecond < 1 OrElse framesPerSecond > 240 Then Throw New ArgumentOutOfRangeException(NameOf(framesPerSecond), "Frames a second must be from 1 to 240.")
            If String.IsNullOrWhiteSpace(path) Then Throw New ArgumentException("A file to write is needed.", NameOf(path))

            '---   The size of the video comes from the first frame, h264 only accepts even sizes   ---

            Dim firstWidth As Integer = 0, firstHeight As Integer = 0
            ' Only the size is used here; the pixels of the first frame are read again when it is
            ' encoded.
            ReadImage(frames(0), firstWidth, firstHeight)
            ' Clearing the lowest bit drops an odd last column or row, for example 1921x1081
            ' becomes 1920x1080.
            Dim width As Integer = firstWidth And Not 1, height As Integer = firstHeight And Not 1
            If width < 16 OrElse height < 16 Then Throw New InvalidDataException("The frames are too small for a video.")

            ' On the thread pool the awaits do not come back to the caller's synchronization
            ' context, which GetResult would keep blocked.
            Task.Run(Function() WriteAsync(frames, framesPerSecond, path, width, height, firstWidth, firstHeight, progress)).GetAwaiter().GetResult()
        End Sub

        '---   The MediaTranscoder from Windows does the h264 encoding itself, it reads the   ---
        '---   frames one by one from the sample request, therefore this works at any length   ---

        Private Async Function WriteAsync(frames As IReadOnlyList(Of String), framesPerSecond As Integer, path As String,
                                          width As Integer, height As Integer, firstWidth As Integer, firstHeight As Integer,
                                          progress As Action(Of Single)) As Task

            ' The stream is declared as raw Bgra8 at the even size, which must match the bytes
            ' each sample carries.
            Dim properties As Windows.Media.MediaProperties.VideoEncodingProperties = Windows.Media.MediaProperties.VideoEncodingProperties.CreateUncompressed(Windows.Media.MediaProperties.MediaEncodingSubtypes.Bgra8, CUInt(width), CUInt(height))
            properties.FrameRate.Numerator = CUInt(framesPerSecond)
            properties.FrameRate.Denominator = 1
            properties.PixelAspectRatio.Numerator = 1
            properties.PixelAspectRatio.Denominator = 1

            Dim mediaSource As New Windows.Media.Core.MediaStreamSource(New Windows.Media.Core.VideoStreamDescriptor(properties))
            ' FrameDuration is in 100 ns ticks and the division truncates, so 30 fps gives 333,333
            ' and 30 frames last 9,999,990 ticks.
            Dim source As New FrameSampleSource(frames, width, height, firstWidth, firstHeight, progress) With {
                .FrameDuration = 10000000L \ framesPerSecond
            }
            mediaSource.Duration = TimeSpan.FromTicks(source.FrameDuration * frames.Count)
            ' The source can only go forward, so seeking is turned off.
            mediaSource.CanSeek = False
            AddHandler mediaSource.SampleRequested, AddressOf source.OnSampleRequested

            Dim profile As Windows.Media.MediaProperties.MediaEncodingProfile = Windows.Media.MediaProperties.MediaEncodingProfile.CreateMp4(Windows.Media.MediaProperties.VideoEncodingQuality.HD1080p)
            ' The source has only a video stream.
            profile.Audio = Nothing
            profile.Video.Width = CUInt(width)
            profile.Video.Height = CUInt(height)
            profile.Video.FrameRate.Numerator = CUInt(framesPerSecond)
            profile.Video.FrameRate.Denominator = 1
            profile.Video.PixelAspectRatio.Numerator = 1
            profile.Video.PixelAspectRatio.Denominator = 1
            ' This is a pixel rate divided by 5, clamped to 1 to 120 Mbit/s, for example
            ' 1920*1080*30/5 = 12,441,600. CLng keeps the product from overflowing Integer.
            profile.Video.Bitrate = CUInt(Math.Max(1000000L, Math.Min(120000000L, CLng(width) * height * framesPerSecond \ 5)))

            '---   The video is first written on the side and only at the end moved over   ---
            '---   the target, so a broken file can never be left in its place             ---

            Dim fullPath As String = IO.Path.GetFullPath(path)
            Dim folder As String = IO.Path.GetDirectoryName(fullPath)
            Directory.CreateDirectory(folder)
            ' The temporary file sits in the target folder, so the move stays on the same volume.
            ' The Guid keeps parallel writes apart, and CreateNew fails rather than reuse a file.
            Dim tempPath As String = IO.Path.Combine(folder, ".phantom-video-" & Guid.NewGuid().ToString("N") & ".tmp")

            Try
                Using tempFileStream As New FileStream(tempPath, FileMode.CreateNew, FileAccess.ReadWrite)
                    Using randomAccessStream As Windows.Storage.Streams.IRandomAccessStream = tempFileStream.AsRandomAccessStream()
                        Dim prepared As Windows.Media.Transcoding.PrepareTranscodeResult = Await (New Windows.Media.Transcoding.MediaTranscoder() With {
                            .HardwareAccelerationEnabled = True
                        }).PrepareMediaStreamSourceTranscodeAsync(mediaSource, randomAccessStream, profile)
                        ' When the profile cannot be prepared, nothing is encoded and the target
                        ' stays as it was.
                        If Not prepared.CanTranscode Then Throw New InvalidOperationException("Windows cannot encode this video: " & prepared.FailureReason.ToString())
                        Await prepared.TranscodeAsync()
                    End Using
                End Using
                ' A failed frame only ends the stream early, which the transcoder takes as a
                ' normal end, so the error is raised here before the short video could replace the
                ' target.
                If source.Failure IsNot Nothing Then Throw source.Failure
                ' This runs after both Using blocks, because an open handle on the temporary file
                ' would block the move.
                File.Move(tempPath, fullPath, True)
            Finally
                ' After a successful move the temporary file no longer exists; on any failure it
                ' is removed here.
                If File.Exists(tempPath) Then File.Delete(tempPath)
            End Try
        End Function

        '---   It gives every frame in the order of the recording, it never jumps back   ---
        '---   therefore not seekable encoding can never meet the same frame again      ---

        Private Class FrameSampleSource
            Public FrameDuration As Long
            Public Failure As Exception
            Public ReadOnly Frames As IReadOnlyList(Of String)
            Public ReadOnly Width, Height, FirstWidth, FirstHeight As Integer
            Public ReadOnly Progress As Action(Of Single)
            Public FrameIndex As Integer

            Public Sub New(frames As IReadOnlyList(Of String), width As Integer, height As Integer, firstWidth As Integer, firstHeight As Integer, progress As Action(Of Single))
                Me.Frames = frames
                Me.Width = width
                Me.Height = height
                Me.FirstWidth = firstWidth
                Me.FirstHeight = firstHeight
                Me.Progress = progress
            End Sub

            Public Sub OnSampleRequested(sender As Windows.Media.Core.MediaStreamSource, e As Windows.Media.Core.MediaStreamSourceSampleRequestedEventArgs)
                ' A sample of Nothing ends the stream, both after the last frame and after a
                ' failure.
                If FrameIndex >= Frames.Count OrElse Failure IsNot Nothing Then
                    e.Request.Sample = Nothing
                    Return
                End If
                Try
                    Dim frameWidth As Integer = 0, frameHeight As Integer = 0
                    Dim pixels As Byte() = ReadImage(Frames(FrameIndex), frameWidth, frameHeight)
                    ' The frame is compared with the uncropped first size, because the row copy
                    ' below assumes that row length and height.
                    If frameWidth <> FirstWidth OrElse frameHeight <> FirstHeight Then Throw New InvalidDataException($"'{Path.GetFileName(Frames(FrameIndex))}' is not the size of the first frame.")

                    '---   MediaStreamSample has nothing for the orientation, therefore the    ---
                    '---   frame is turned over the horizontal middle (y) here manually        ---

                    Dim turned As Byte() = New Byte(Width * Height * 4 - 1) {}
                    For y As Integer = 0 To Height - 1
                        ' Rows are read with the source stride and written with the even width, so
                        ' an odd last column and row are left out.
                        Buffer.BlockCopy(pixels, y * frameWidth * 4, turned, (Height - 1 - y) * Width * 4, Width * 4)
                    Next
                    pixels = turned

                    ' The timestamp is index times duration, so at 25 fps frame 3 starts at
                    ' 1,200,000 ticks.
                    Dim sample As Windows.Media.Core.MediaStreamSample = Windows.Media.Core.MediaStreamSample.CreateFromBuffer(pixels.AsBuffer(), TimeSpan.FromTicks(FrameDuration * FrameIndex))
                    sample.Duration = TimeSpan.FromTicks(FrameDuration)
                    ' Every uncompressed frame stands alone.
                    sample.KeyFrame = True
                    e.Request.Sample = sample
                    FrameIndex += 1
                    ' The index is already increased, so the last frame reports exactly 1.
                    Progress?.Invoke(CSng(FrameIndex) / Frames.Count)
                Catch ex As Exception
                    ' The exception is kept instead of thrown into the transcoder, and WriteAsync
                    ' rethrows it.
                    Failure = ex
                    e.Request.Sample = Nothing
                End Try
            End Sub
        End Class

    End Module

End Namespace
