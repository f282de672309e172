' Produces a licence watermark and burns it into a raw four-byte-per-pixel buffer. Apply asks
' Overlay for a full-size premultiplied BGRA layer and composites it over the caller's pixels with
' the over operator. Overlay runs Draw in place on an STA thread, or else on a dedicated STA
' worker that it joins before returning. Draw lays a rotated, semi-transparent grid of the tiled
' text over the whole frame and then a dark centred band that holds the banner text.
Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Namespace Core.Rendering.Output

    ''' <summary>
    ''' Draws the banner into the PNG frames, when the export runs without a license.
    ''' </summary>
    Public Module RenderWatermark

        ''' <summary>
        ''' Repeated across the whole picture as the rotated grid behind the band.
        ''' </summary>
        Public Const TiledText As String = "BRADEZO  ·  UNLICENSED"

        '---   After every render the free version has to tell the user that a license   ---
        '---   is missing. The banner is a solid strip across the middle.                  ---

        ''' <summary>
        ''' Burns the banner into the pixels of a picture over the middle. With a
        ''' transparent picture the banner keeps the correct transparency.
        ''' </summary>
        Public Sub Apply(pixels As Byte(), width As Integer, height As Integer, hasAlpha As Boolean, banner As String)
            ' The buffer must hold exactly four bytes for each pixel, so a 4x2 picture needs 32
            ' bytes.
            If pixels Is Nothing OrElse width < 1 OrElse height < 1 OrElse pixels.Length <> width * height * 4 Then Throw New ArgumentException("The picture does not match its size.")
            Dim watermark As Byte() = Overlay(width, height, banner)
            For i As Integer = 0 To width * height - 1
                Dim p As Integer = i * 4
                ' Overlay bytes are premultiplied, so their colour already includes their alpha;
                ' pixels the overlay leaves fully clear stay unchanged.
                Dim wa As Single = watermark(p + 3) / 255.0F
                If wa <= 0.0F Then Continue For
                ' Without alpha the picture counts as opaque, so outAlpha is always 1 and the
                ' colour needs no rescaling.
                Dim a As Single = If(hasAlpha, pixels(p + 3) / 255.0F, 1.0F)
                Dim outAlpha As Single = wa + a * (1.0F - wa)
                For c As Integer = 0 To 2
                    ' This is the over blend in premultiplied form, divided by outAlpha to give
                    ' straight colour again. Example: an opaque black pixel under premultiplied
                    ' white 128 with alpha 0.5 gives (128 + 0) / 1 = 128.
                    Dim value As Single = (watermark(p + c) + pixels(p + c) * a * (1.0F - wa)) / outAlpha
                    pixels(p + c) = CByte(Math.Clamp(CInt(MathF.Round(value)), 0, 255))
                Next
                ' Alpha is written back only when the picture carries it.
                If hasAlpha Then pixels(p + 3) = CByte(Math.Clamp(CInt(MathF.Round(outAlpha * 255.0F)), 0, 255))
            Next
        End Sub

        ''' <summary>The banner as own picture, pbgra32 with the real transparency.</summary>
        Public Function Overlay(width As Integer, height As Integer, banner As String) As Byte()
            ' WPF drawing needs an STA thread, so a caller already on one draws directly.
            If Thread.CurrentThread.GetApartmentState() = ApartmentState.STA Then Return Draw(width, height, banner)

            '---   WPF can only draw in an STA thread, therefore any other thread   ---
            '---   has the overlay drawn in an own STA thread                       ---

            Dim result As Byte() = Nothing
            Dim [error] As Exception = Nothing
            Dim worker As New Thread(Sub()
                                         Try
                                             result = Draw(width, height, banner)
                                         Catch ex As Exception
                                             [error] = ex
                                         End Try
                                     End Sub) With {
                .IsBackground = True
            }
            worker.SetApartmentState(ApartmentState.STA)
            worker.Start()
            ' Join blocks until drawing ends, and result and error are read only after it.
            worker.Join()
            ' The worker's exception is kept as the inner exception.
            If [error] IsNot Nothing Then Throw New InvalidOperationException("The watermark could not be drawn: " & [error].Message, [error])
            Return result
        End Function

        Private Function Draw(width As Integer, height As Integer, banner As String) As Byte()

            ' Text scales with the shorter side and has a floor of 14. A 1920x1080 picture gives
            ' 67.5, with a stroke of about 4.8.
            Dim fontSize As Double = Math.Max(14.0R, Math.Min(width, height) / 16.0R)
            Dim face As Typeface = New Typeface(New FontFamily("Segoe UI"), FontStyles.Normal, FontWeights.Black, FontStretches.Normal)
            Dim tile As FormattedText = New FormattedText(TiledText, CultureInfo.InvariantCulture, FlowDirection.LeftToRight, face, fontSize, Brushes.White, 1.0R)
            ' The outline is built once and reused for every tile by translating it.
            Dim glyphs As Geometry = tile.BuildGeometry(New Point(0, 0))
            Dim fill As SolidColorBrush = New SolidColorBrush(Color.FromArgb(255, 255, 255, 255))
            Dim stroke As Pen = New Pen(New SolidColorBrush(Color.FromArgb(255, 0, 0, 0)), Math.Max(1.0R, fontSize / 14.0R))
            ' Frozen brushes and pens cannot be changed and are cheaper to render.
            fill.Freeze()
            stroke.Freeze()

            Dim scene As DrawingVisual = New DrawingVisual()
            Using context As DrawingContext = scene.RenderOpen()
                context.PushTransform(New RotateTransform(-28.0R, width / 2.0R, height / 2.0R))
                context.PushOpacity(0.35R)
                Dim stepX As Double = tile.WidthIncludingTrailingWhitespace + fontSize * 1.5R
                Dim stepY As Double = fontSize * 2.8R
                ' The diagonal serves as the radius, so the grid spans the centre plus or minus it
                ' and still covers every corner after the turn. 1920x1080 gives about 2203.
                Dim radius As Double = Math.Sqrt(CDbl(width) * width + CDbl(height) * height)
                Dim row As Integer = 0
                Dim y As Double = height / 2.0R - radius

                '---   The rotation always turns about the middle, a long diagonal strip   ---
                '---   would only fill the picture in the middle                           ---

                Do While y < height / 2.0R + radius
                    ' Odd rows start half a step earlier, which staggers the tiles like bricks.
                    Dim x As Double = width / 2.0R - radius - (If(row Mod 2 = 0, 0.0R, stepX / 2.0R))
                    Do While x < width / 2.0R + radius
                        context.PushTransform(New TranslateTransform(x, y))
                        context.DrawGeometry(fill, stroke, glyphs)
                        context.Pop()
                        x += stepX
                    Loop
                    y += stepY
                    row += 1
                Loop
                ' These pops undo the opacity and the rotation, so the band is drawn level and
                ' only with its own alpha of 205.
                context.Pop()
                context.Pop()

                ' A null banner becomes empty text. A wrap width of 94% and an x of 3% leave equal
                ' margins, so the centred lines sit in the middle.
                Dim banderole As FormattedText = New FormattedText(If(banner, ""), CultureInfo.InvariantCulture, FlowDirection.LeftToRight, face, fontSize * 0.8R, Brushes.White, 1.0R) With {
                    .MaxTextWidth = Math.Max(1.0R, width * 0.94R),
                    .TextAlignment = TextAlignment.Center
                }
                Dim bandHeight As Double = banderole.Height + fontSize * 1.2R
                context.DrawRectangle(New SolidColorBrush(Color.FromArgb(205, 12, 12, 16)), Nothing, New Rect(0.0R, (height - bandHeight) / 2.0R, width, bandHeight))
                context.DrawText(banderole, New Point(width * 0.03R, (height - banderole.Height) / 2.0R))
            End Using

            ' At 96 DPI one drawing unit is one pixel, so the layer matches width and height
            ' exactly. A stride of width * 4 gives the layout that Apply reads.
            Dim bitmap As RenderTargetBitmap = New RenderTargetBitmap(width, height, 96.0R, 96.0R, PixelFormats.Pbgra32)
            bitmap.Render(scene)
            Dim pixels As Byte() = New Byte(width * height * 4 - 1) {}
            bitmap.CopyPixels(pixels, width * 4, 0)
            Return pixels
        End Function

    End Module

End Namespace
