Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

Namespace Core.Rendering.Output

    ''' <summary>
    ''' Saves a floating-point picture as an uncompressed scan-line OpenEXR file. The values are
    ''' stored as 16-bit half floats, with the colour premultiplied by alpha.
    ''' </summary>
    Public Module ExrWriter

        ''' <summary>
        ''' Save a floating-point picture as an EXR file. It needs <paramref name="values"/>
        ''' (width × height RGBA pixels) and the picture <paramref name="width"/> and
        ''' <paramref name="height"/>.
        ''' </summary>
        Public Sub Write(path As String, values As Single(), width As Integer, height As Integer)
            If values Is Nothing Then Throw New ArgumentNullException(NameOf(values))
            If width < 1 OrElse height < 1 OrElse values.Length < width * height * 4 Then _
                Throw New ArgumentException("The picture does not match its size.", NameOf(values))

            Using stream = New FileStream(path, FileMode.Create, FileAccess.Write)
                Using out = New BinaryWriter(stream)
                    ' 20000630 is the OpenEXR magic number and 2 the version for a single-part
                    ' scan-line file. BinaryWriter always writes these values little-endian, as
                    ' the format requires.
                    out.Write(20000630)
                    out.Write(2)
                    ' One 16-bit half channel each for alpha, blue, green and red.
                    Attribute(out, "channels", "chlist", 73)
                    ' OpenEXR expects the channel names in alphabetical order. The pixel data
                    ' below is written in this same A, B, G, R order.
                    For Each name In {"A", "B", "G", "R"}
                        out.Write(Encoding.ASCII.GetBytes(name))
                        out.Write(CByte(0))
                        ' Pixel type 1 is HALF. It must agree with the 2 bytes per value that
                        ' rowBytes assumes.
                        out.Write(1)
                        out.Write(CByte(0)) : out.Write(New Byte(2) {})
                        out.Write(1) : out.Write(1)
                    Next
                    out.Write(CByte(0))
                    Attribute(out, "compression", "compression", 1) : out.Write(CByte(0)) ' no compression
                    Attribute(out, "dataWindow", "box2i", 16)
                    out.Write(0) : out.Write(0) : out.Write(width - 1) : out.Write(height - 1)
                    Attribute(out, "displayWindow", "box2i", 16)
                    out.Write(0) : out.Write(0) : out.Write(width - 1) : out.Write(height - 1)
                    Attribute(out, "lineOrder", "lineOrder", 1) : out.Write(CByte(0)) ' top to bottom
                    Attribute(out, "pixelAspectRatio", "float", 4) : out.Write(1.0F)
                    Attribute(out, "screenWindowCenter", "v2f", 8)
                    out.Write(0.0F) : out.Write(0.0F)
                    Attribute(out, "screenWindowWidth", "float", 4) : out.Write(1.0F)
                    out.Write(CByte(0)) ' end of the header

                    Dim rowBytes = width * 4 * 2
                    ' The offset table holds one 8-byte offset per scan line. Each chunk is a
                    ' 4-byte y, a 4-byte size and then the row. For width 2 that is 8 + 16 = 24
                    ' bytes per chunk.
                    Dim firstRow = stream.Position + 8L * height
                    For y = 0 To height - 1 : out.Write(firstRow + CLng(y) * (8 + rowBytes)) : Next

                    ' OpenEXR stores each channel of a scan line separately.
                    Dim row = New Byte(rowBytes - 1) {}
                    For y = 0 To height - 1
                        out.Write(y) : out.Write(rowBytes)
                        For x = 0 To width - 1
                            Dim index = (y * width + x) * 4
                            ' Premultiply the colour by alpha.
                            Dim weight = Finite(values(index + 3))
                            ' The input is RGBA, so index + 2 is blue. This order must match the
                            ' channel list above.
                            Dim channels = New Single() {weight, Finite(values(index + 2)) * weight,
                                                          Finite(values(index + 1)) * weight, Finite(values(index)) * weight}
                            For c = 0 To 3
                                Dim half = BitConverter.HalfToUInt16Bits(CType(channels(c), Half))
                                ' Channel c occupies the row from byte c × width × 2 onward, low
                                ' byte first.
                                Dim i = (c * width + x) * 2
                                row(i) = CByte(half And &HFFUS) : row(i + 1) = CByte(half >> 8)
                            Next
                        Next
                        out.Write(row)
                    Next
                End Using
            End Using
        End Sub

        Private Function Finite(value As Single) As Single
            ' A NaN or infinite value becomes 0. For alpha, that zeroes the whole pixel.
            If Not Single.IsFinite(value) Then Return 0
            Return Math.Clamp(value, -65504.0F, 65504.0F) ' keep within what a 16-bit half holds
        End Function

        Private Sub Attribute(out As BinaryWriter, name As String, kind As String, size As Integer)
            out.Write(Encoding.ASCII.GetBytes(name)) : out.Write(CByte(0))
            out.Write(Encoding.ASCII.GetBytes(kind)) : out.Write(CByte(0))
            out.Write(size)
        End Sub

    End Module

End Namespace
