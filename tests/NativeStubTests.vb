''' <summary>The jobs that run through the gdi32/user32 stand-in: FLOOD= and BITS=8.</summary>
Public Class NativeStubTests

    <Fact>
    Public Sub FloodWhitensOnlyTheSquareAroundTheSeed()
        Using f As New Folder()
            SavePage(f.File("in.png"), Page(300, 200, 100, Sub(g)
                                                               g.FillRectangle(Brushes.Black, 20, 20, 60, 60)
                                                               g.FillRectangle(Brushes.Black, 150, 20, 60, 60)
                                                           End Sub), ImageFormat.Png)
            ' At 100 dpi the seed 0.5;0.5 inch is pixel (50,50), inside the left black square,
            ' which covers 20 to 79 on both axes.
            Assert.Equal(0, f.Cmd("ERR=OFF|FLOOD=0.5;0.5|FILE=" & f.File("in.png") & ";" & f.File("out.png")))
            Using result As Bitmap = Load(f.File("out.png"))
                ' The whole left square, within the first 120 columns, must turn white, so the
                ' flood reaches each of its pixels.
                Assert.Equal(0, DarkPixels(result, New Rectangle(0, 0, 120, 200)))
                ' The right square is untouched: 60 by 60 is 3600 dark pixels.
                Assert.Equal(3600, DarkPixels(result, New Rectangle(120, 0, 180, 200)))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub EightBitsGivesTheNearestColoursOfTheTable()
        Using f As New Folder()
            SavePage(f.File("in.png"), Page(200, 100, 100, Sub(g)
                                                               g.FillRectangle(Brushes.Red, 0, 0, 100, 100)
                                                               g.FillRectangle(New SolidBrush(Color.FromArgb(140, 140, 140)), 100, 0, 100, 100)
                                                           End Sub), ImageFormat.Png)
            ' One half is pure red and the other is a grey of 140 that is not in the table, so the
            ' test covers an exact colour and the nearest colour.
            Assert.Equal(0, f.Cmd("ERR=OFF|BITS=8|FILE=" & f.File("in.png") & ";" & f.File("out.png")))
            Using result As New Bitmap(f.File("out.png"))
                ' The output keeps 8-bit indexed form, so GetPixel reads colours from its palette.
                Assert.Equal(PixelFormat.Format8bppIndexed, result.PixelFormat)
                ' Pure red is taken over unchanged.
                Assert.Equal(Color.FromArgb(255, 0, 0).ToArgb(), result.GetPixel(50, 50).ToArgb())
                ' The table's nearest grey to 140 is &H888888.
                Assert.Equal(Color.FromArgb(136, 136, 136).ToArgb(), result.GetPixel(150, 50).ToArgb())
            End Using
        End Using
    End Sub
End Class
