''' <summary>Cmd200's first job: FILE= converts a single-page TIFF into another format.</summary>
Public Class ConvertTests

    ''' <summary>
    ''' The picture is 120 by 80 pixels at 100 dpi. A fresh copy is drawn for each use, since
    ''' SavePage disposes the bitmap it is given.
    ''' </summary>
    Private Shared Function Drawing() As Bitmap
        Return Page(120, 80, 100, Sub(g)
                                      g.FillRectangle(Brushes.Red, 10, 10, 40, 30)
                                      g.FillRectangle(Brushes.Black, 60, 40, 50, 30)
                                  End Sub)
    End Function

    <Fact>
    Public Sub ConvertsTiffToEachFormatWithTheSamePicture()
        Using f As New Folder()
            SavePage(f.File("in.tif"), Drawing())
            Using expected As Bitmap = Drawing()
                ' Each lossless format must match the drawing in every pixel, within 8 per
                ' channel.
                For Each ext As String In {"png", "bmp", "gif", "tif"}
                    Assert.Equal(0, f.Cmd("ERR=OFF|FILE=" & f.File("in.tif") & ";" & f.File("out." & ext)))
                    Using result As Bitmap = Load(f.File("out." & ext))
                        Assert.True(SamePicture(expected, result), ext)
                    End Using
                Next
                ' JPEG is lossy, so the default quality only has to stay within a mean difference
                ' of 6, and JPEGQ=20 has to give different bytes.
                Assert.Equal(0, f.Cmd("ERR=OFF|FILE=" & f.File("in.tif") & ";" & f.File("q90.jpg")))
                Assert.Equal(0, f.Cmd("ERR=OFF|JPEGQ=20|FILE=" & f.File("in.tif") & ";" & f.File("q20.jpg")))
                Using result As Bitmap = Load(f.File("q90.jpg"))
                    Assert.InRange(MeanDifference(expected, result), 0, 6)
                End Using
                Assert.NotEqual(IO.File.ReadAllBytes(f.File("q90.jpg")), IO.File.ReadAllBytes(f.File("q20.jpg")))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub FormatThatClashesWithTheExtensionWritesNothing()
        Using f As New Folder()
            SavePage(f.File("in.tif"), Drawing())
            ' Cmd masks the exit code with And 255, so a negative code such as -4 would read as
            ' 252.
            Assert.Equal(252, f.Cmd("ERR=OFF|FORMAT=PNG|FILE=" & f.File("in.tif") & ";" & f.File("out.jpg")))
            Assert.False(IO.File.Exists(f.File("out.jpg")))
        End Using
    End Sub
End Class
