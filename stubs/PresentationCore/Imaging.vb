' Stand-in for the WPF imaging classes of PresentationCore that TiffDLL200 calls (Mono has no
' WPF). Only those members exist; the decoding and encoding are handed on to System.Drawing.
' The enum numbers are those of the reference assemblies that TiffDLL200 is compiled against.

Namespace System.Windows.Media.Imaging

    Public Enum BitmapCreateOptions
        None = 0
    End Enum

    Public Enum BitmapCacheOption
        None = 2
    End Enum

    Public Enum TiffCompressOption
        Ccitt4 = 3
    End Enum

    ''' <summary>A decoded picture, kept as a System.Drawing bitmap.</summary>
    Public MustInherit Class BitmapSource
        Friend Picture As Bitmap

        Public ReadOnly Property PixelWidth As Integer
            Get
                Return Picture.Width
            End Get
        End Property

        Public ReadOnly Property PixelHeight As Integer
            Get
                Return Picture.Height
            End Get
        End Property
    End Class

    Public Class BitmapFrame
        Inherits BitmapSource

        Public Shared Function Create(ByVal source As BitmapSource) As BitmapFrame
            Return New BitmapFrame With {.Picture = source.Picture}
        End Function
    End Class

    Public MustInherit Class BitmapDecoder
        Protected ReadOnly pages As New List(Of BitmapFrame)

        Public ReadOnly Property Frames As ReadOnlyCollection(Of BitmapFrame)
            Get
                Return pages.AsReadOnly()
            End Get
        End Property
    End Class

    ''' <summary>Decodes every page of a TIFF stream.</summary>
    Public Class TiffBitmapDecoder
        Inherits BitmapDecoder

        Public Sub New(ByVal stream As IO.Stream, ByVal createOptions As BitmapCreateOptions, ByVal cacheOption As BitmapCacheOption)
            Using tiff As Image = Image.FromStream(stream)
                For page As Integer = 0 To tiff.GetFrameCount(FrameDimension.Page) - 1
                    tiff.SelectActiveFrame(FrameDimension.Page, page)
                    ' New Bitmap copies the active page; Clone would give page 1.
                    Dim copy As New Bitmap(tiff)
                    ' A page without a resolution tag reads as 0 dpi; it keeps the default then.
                    If tiff.HorizontalResolution > 0 AndAlso tiff.VerticalResolution > 0 Then copy.SetResolution(tiff.HorizontalResolution, tiff.VerticalResolution)
                    pages.Add(New BitmapFrame With {.Picture = copy})
                Next
            End Using
        End Sub
    End Class

    ''' <summary>Reads a picture from StreamSource when EndInit is called.</summary>
    Public Class BitmapImage
        Inherits BitmapSource

        Public Property StreamSource As IO.Stream
        Public Property DecodePixelWidth As Integer
        Public Property DecodePixelHeight As Integer

        Public Sub BeginInit()
        End Sub

        Public Sub EndInit()
            Using decoded As New Bitmap(StreamSource)
                Picture = New Bitmap(decoded)
                Picture.SetResolution(decoded.HorizontalResolution, decoded.VerticalResolution)
            End Using
        End Sub
    End Class

    Public MustInherit Class BitmapEncoder
        Public Property Frames As IList(Of BitmapFrame) = New List(Of BitmapFrame)

        ''' <summary>Writes the first frame.</summary>
        Public Sub Save(ByVal stream As IO.Stream)
            Encode(Frames(0).Picture, stream)
        End Sub

        Protected MustOverride Sub Encode(ByVal picture As Bitmap, ByVal stream As IO.Stream)
    End Class

    Public Class BmpBitmapEncoder
        Inherits BitmapEncoder

        ''' <summary>
        ''' TiffDLL reads the stream back with New Bitmap(stream), and the page must keep its dpi
        ''' there, as it does on Windows. libgdiplus reads no resolution from a BMP and writes
        ''' none into a PNG, so the frame is written as a PNG with a pHYs chunk (pixels per
        ''' metre) after its IHDR chunk.
        ''' </summary>
        Protected Overrides Sub Encode(ByVal picture As Bitmap, ByVal stream As IO.Stream)
            Using png As New IO.MemoryStream()
                picture.Save(png, ImageFormat.Png)
                Dim data As Byte() = png.ToArray()
                Dim chunk As New List(Of Byte)(New Byte() {0, 0, 0, 9, AscW("p"c), AscW("H"c), AscW("Y"c), AscW("s"c)})
                chunk.AddRange(BigEndian(CUInt(Math.Round(picture.HorizontalResolution / 0.0254))))
                chunk.AddRange(BigEndian(CUInt(Math.Round(picture.VerticalResolution / 0.0254))))
                chunk.Add(1)
                chunk.AddRange(BigEndian(Crc32(chunk.GetRange(4, 13).ToArray())))
                ' The signature (8 bytes) and IHDR (25 bytes) come first.
                stream.Write(data, 0, 33)
                stream.Write(chunk.ToArray(), 0, chunk.Count)
                stream.Write(data, 33, data.Length - 33)
            End Using
        End Sub

        Private Shared Function BigEndian(ByVal value As UInteger) As Byte()
            Return {CByte(value >> 24), CByte((value >> 16) And &HFFUI), CByte((value >> 8) And &HFFUI), CByte(value And &HFFUI)}
        End Function

        Private Shared Function Crc32(ByVal bytes As Byte()) As UInteger
            Dim crc As UInteger = &HFFFFFFFFUI
            For Each b As Byte In bytes
                crc = crc Xor b
                For k As Integer = 1 To 8
                    crc = If((crc And 1UI) <> 0, (crc >> 1) Xor &HEDB88320UI, crc >> 1)
                Next
            Next
            Return Not crc
        End Function
    End Class

    ''' <summary>
    ''' Writes a TIFF. With Ccitt4 the page is first made black and white, as a bilevel encoder
    ''' does; it is stored at 24 bits, the depth libgdiplus can write.
    ''' </summary>
    Public Class TiffBitmapEncoder
        Inherits BitmapEncoder

        Public Property Compression As TiffCompressOption

        Protected Overrides Sub Encode(ByVal picture As Bitmap, ByVal stream As IO.Stream)
            If Compression <> TiffCompressOption.Ccitt4 Then
                picture.Save(stream, ImageFormat.Tiff)
                Return
            End If
            Using mono As New Bitmap(picture)
                mono.SetResolution(picture.HorizontalResolution, picture.VerticalResolution)
                Dim area As New Rectangle(0, 0, mono.Width, mono.Height)
                Dim data As BitmapData = mono.LockBits(area, ImageLockMode.ReadWrite, PixelFormat.Format24bppRgb)
                Dim row(data.Stride - 1) As Byte
                For y As Integer = 0 To mono.Height - 1
                    Dim line As IntPtr = IntPtr.Add(data.Scan0, y * data.Stride)
                    Runtime.InteropServices.Marshal.Copy(line, row, 0, row.Length)
                    For x As Integer = 0 To mono.Width * 3 - 1 Step 3
                        Dim luminance As Integer = (row(x + 2) * 299 + row(x + 1) * 587 + row(x) * 114) \ 1000
                        Dim level As Byte = If(luminance < 128, CByte(0), CByte(255))
                        row(x) = level
                        row(x + 1) = level
                        row(x + 2) = level
                    Next
                    Runtime.InteropServices.Marshal.Copy(row, 0, line, row.Length)
                Next
                mono.UnlockBits(data)
                mono.Save(stream, ImageFormat.Tiff)
            End Using
        End Sub
    End Class

End Namespace
