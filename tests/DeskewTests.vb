''' <summary>DESKEW=1: gmseDeskew measures the skew and run() levels the page.</summary>
Public Class DeskewTests

    Private Shared Function Lines(ByVal degrees As Double) As Bitmap
        ' At 3 degrees the slope is about 0.0524, so each line drops about 26 pixels across its
        ' 500-pixel run.
        Dim slope As Double = Math.Tan(degrees * Math.PI / 180)
        Return Page(600, 400, 100, Sub(g)
                                       For Each y0 As Integer In {80, 140, 200, 260}
                                           ' Each line is a parallelogram 3 pixels thick from x=50
                                           ' to x=550, with its left end at y0.
                                           g.FillPolygon(Brushes.Black, {New PointF(50, CSng(y0)), New PointF(550, CSng(y0 + 500 * slope)),
                                                                        New PointF(550, CSng(y0 + 500 * slope + 3)), New PointF(50, CSng(y0 + 3))})
                                       Next
                                   End Sub)
    End Function

    ''' <summary>The centre row of the first dark run from the top in a column.</summary>
    Private Shared Function LineCentre(ByVal b As Bitmap, ByVal x As Integer) As Double
        Dim y As Integer = 0
        While b.GetPixel(x, y).GetBrightness() >= 0.5
            y += 1
        End While
        Dim top As Integer = y
        While b.GetPixel(x, y).GetBrightness() < 0.5
            y += 1
        End While
        ' y stops on the first light row below the run, so y - 1 is its last dark row; for
        ' example, top 80 and y 83 give 81.0.
        Return (top + y - 1) / 2.0
    End Function

    <Fact>
    Public Sub SkewedLinesComeOutLevel()
        For Each degrees As Double In {3.0, -3.0}
            Using f As New Folder()
                ' Saved as PNG, so no tiffset pass is needed to add the 100 dpi.
                SavePage(f.File("in.png"), Lines(degrees), ImageFormat.Png)
                Assert.Equal(0, f.Cmd("ERR=OFF|DESKEW=1|FILE=" & f.File("in.png") & ";" & f.File("out.png")))
                Using result As Bitmap = Load(f.File("out.png"))
                    ' The centres are measured 300 pixels apart; a difference of 1.5 pixels gives
                    ' atan(0.005), about 0.29 degrees, just inside the limit.
                    Dim slope As Double = Math.Atan((LineCentre(result, 450) - LineCentre(result, 150)) / 300) * 180 / Math.PI
                    Assert.InRange(slope, -0.3, 0.3)
                End Using
            End Using
        Next
    End Sub

    <Fact>
    Public Sub LevelPageStaysAsItWas()
        Using f As New Folder()
            SavePage(f.File("in.png"), Lines(0), ImageFormat.Png)
            Assert.Equal(0, f.Cmd("ERR=OFF|DESKEW=1|FILE=" & f.File("in.png") & ";" & f.File("out.png")))
            Using expected As Bitmap = Lines(0), result As Bitmap = Load(f.File("out.png"))
                ' A tolerance of 0 requires that a level page come back unchanged in every pixel.
                Assert.True(SamePicture(expected, result, 0))
            End Using
        End Using
    End Sub
End Class
