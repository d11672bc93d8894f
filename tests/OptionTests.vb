''' <summary>
''' One test for each option tag of Cmd200, run as a user runs it: a command string, the exit
''' code, and the output opened and checked. Pages are made at 100 dpi unless said otherwise.
''' </summary>
Public Class OptionTests

    ''' <summary>Runs "ERR=OFF|options|FILE=input;output" in the folder.</summary>
    Private Shared Function Convert(ByVal f As Folder, ByVal options As String, ByVal input As String, ByVal output As String) As Integer
        ' Both names become full paths in the folder. Cmd returns the exit code, which is why
        ' error codes are compared with "And 255" below.
        Return f.Cmd("ERR=OFF|" & options & "|FILE=" & f.File(input) & ";" & f.File(output))
    End Function

    Private Shared Function Black(ByVal width As Integer, ByVal height As Integer) As Bitmap
        ' A page that is black all over makes any move, crop or border show as a clear black-white
        ' edge.
        Return Page(width, height, 100, Sub(g) g.Clear(Color.Black))
    End Function

    Private Shared Function Size(ByVal file As String) As Size
        ' Only the size is kept, so the bitmap can be disposed before the caller uses the value.
        Using b As Bitmap = Load(file)
            Return b.Size
        End Using
    End Function

    <Fact>
    Public Sub TextIsDrawnAtItsLocationWithFieldsReplaced()
        Using f As New Folder()
            SavePage(f.File("in.tif"), Page(300, 200, 100))
            Assert.Equal(0, Convert(f, "TEXT=1;Page [*p] of [*pp] no [+001]", "in.tif", "fields.png"))
            Assert.Equal(0, Convert(f, "TEXT=1;Page 1 of 1 no 001", "in.tif", "literal.png"))
            ' With TEXT=6 and these TEXTOPS the checks below expect red text in the bottom-right
            ' 150 by 50 pixels and nothing above it.
            Assert.Equal(0, Convert(f, "TEXT=6;Note|TEXTOPS=0;0;2;11;1", "in.tif", "red.png"))
            Using fields As Bitmap = Load(f.File("fields.png")), literal As Bitmap = Load(f.File("literal.png")), red As Bitmap = Load(f.File("red.png"))
                Assert.True(SamePicture(literal, fields, 0))
                ' Location 1 keeps the text in the top-left 150 by 50 pixels, and below row 50 the
                ' page stays white.
                Assert.True(DarkPixels(fields, New Rectangle(0, 0, 150, 50)) > 0)
                Assert.Equal(0, DarkPixels(fields, New Rectangle(0, 50, 300, 150)))
                Assert.Equal(0, DarkPixels(red, New Rectangle(0, 0, 300, 150)))
                Dim reds As Integer = 0
                For y As Integer = 150 To 199
                    For x As Integer = 150 To 299
                        Dim c As Color = red.GetPixel(x, y)
                        ' Red is counted with margins (R above 200, G and B below 80), so
                        ' anti-aliased edge pixels still count.
                        If c.R > 200 AndAlso c.G < 80 AndAlso c.B < 80 Then reds += 1
                    Next
                Next
                Assert.True(reds > 0)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ResizeTakesInchesPixelsAndRelativeSizes()
        Using f As New Folder()
            SavePage(f.File("in.tif"), Page(200, 100, 100))
            ' A 200 by 100 page at 100 dpi: 3 inches wide is 300 pixels, and a height of 0 keeps
            ' the proportions, giving 150.
            Assert.Equal(0, Convert(f, "SIZE=3;0", "in.tif", "inches.png"))
            Assert.Equal(New Size(300, 150), Size(f.File("inches.png")))
            ' With these fields the numbers are pixels, so the output is exactly 50 by 40 and not
            ' proportional.
            Assert.Equal(0, Convert(f, "SZ=50;40;0;0;1", "in.tif", "pixels.png"))
            Assert.Equal(New Size(50, 40), Size(f.File("pixels.png")))
            ' With the fourth field set the numbers are added to the current size: 200+20 by
            ' 100+10.
            Assert.Equal(0, Convert(f, "SIZE=20;10;0;1;1", "in.tif", "relative.png"))
            Assert.Equal(New Size(220, 110), Size(f.File("relative.png")))
            ' At 50 dpi after the adjustment, a 3 by 1 inch canvas is 150 by 50 pixels.
            Assert.Equal(0, Convert(f, "SIZE=100;0;1;0;1|CANVAS=3;1", "in.tif", "adjusted.png"))
            ' The 200-pixel page becomes 100 pixels across the same 2 inches, which is 50 dpi, and
            ' the canvas is measured at that dpi.
            Assert.Equal(New Size(150, 50), Size(f.File("adjusted.png")))
        End Using
    End Sub

    <Fact>
    Public Sub ResolutionChangesTheDpiAndResamplesOnRequest()
        Using f As New Folder()
            SavePage(f.File("in.tif"), Page(200, 100, 100))
            ' The dpi is seen through a canvas in inches that follows it.
            Assert.Equal(0, Convert(f, "RES=200;200|CANVAS=2;1", "in.tif", "tag.png"))
            ' RES alone changes only the dpi tag. The page stays 200 by 100 pixels, but a 2 by 1
            ' inch canvas at 200 dpi is 400 by 200.
            Assert.Equal(New Size(400, 200), Size(f.File("tag.png")))
            Assert.Equal(0, Convert(f, "RES=150;150;1", "in.tif", "resampled.png"))
            ' Resampling keeps the 2 by 1 inch size at the new dpi: 150 by 2 = 300 and 150 by 1 =
            ' 150.
            Assert.Equal(New Size(300, 150), Size(f.File("resampled.png")))
            Assert.Equal(0, Convert(f, "RES=150;150;0;8", "in.tif", "parity.png"))
            ' The fourth field rounds each side down to a multiple of 8: 300 becomes 296 and 150
            ' becomes 144.
            Assert.Equal(New Size(296, 144), Size(f.File("parity.png")))
        End Using
    End Sub

    <Fact>
    Public Sub RotateTurnsThePageAndOnlyWhenItsConditionHolds()
        Using f As New Folder()
            ' 32-bit ARGB pages: libgdiplus aborts on RotateFlip of a 24-bit page with a Graphics.
            Dim mark As Action(Of Graphics) = Sub(g) g.FillRectangle(Brushes.Red, 0, 0, 20, 20)
            ' The red square in the top-left corner shows where that corner ends up after a turn.
            SavePage(f.File("wide.png"), Page(200, 100, 100, mark, PixelFormat.Format32bppArgb), ImageFormat.Png)
            SavePage(f.File("tall.png"), Page(100, 200, 100, mark, PixelFormat.Format32bppArgb), ImageFormat.Png)
            Assert.Equal(0, Convert(f, "ROTATE=1", "wide.png", "turned.png"))
            ' The same ROTATE=4 is applied to a wide page and to a tall page, and the checks below
            ' expect only the wide one to turn.
            Assert.Equal(0, Convert(f, "ROTATE=4", "wide.png", "wide-out.png"))
            Assert.Equal(0, Convert(f, "ROTATE=4", "tall.png", "tall-out.png"))
            For Each turned As String In {"turned.png", "wide-out.png"}
                Using b As Bitmap = Load(f.File(turned))
                    Assert.Equal(New Size(100, 200), b.Size)
                    ' Red at top-right and white at top-left means the old top-left corner moved
                    ' to the top-right: a quarter turn clockwise.
                    Assert.True(Near(b.GetPixel(95, 5), Color.Red) AndAlso Near(b.GetPixel(5, 5), Color.White))
                End Using
            Next
            Using b As Bitmap = Load(f.File("tall-out.png"))
                Assert.Equal(New Size(100, 200), b.Size)
                ' The tall page keeps its size and its mark, so the condition of ROTATE=4 did not
                ' hold for it.
                Assert.True(Near(b.GetPixel(5, 5), Color.Red))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub CanvasShiftBorderAndCropPlaceTheOldContent()
        Using f As New Folder()
            SavePage(f.File("in.tif"), Black(200, 100))
            ' A 3 by 2 inch canvas at 100 dpi is 300 by 200. The third field places the old 200 by
            ' 100 page in the middle, at (50,50).
            Assert.Equal(0, Convert(f, "CANVAS=3;2;1", "in.tif", "canvas.png"))
            Assert.Equal(0, Convert(f, "SHIFT=0.5;0.2", "in.tif", "shift.png"))
            Assert.Equal(0, Convert(f, "BORDER=0.1;0.2;0.3;0.4", "in.tif", "border.png"))
            Assert.Equal(0, Convert(f, "CROP=1.5;0;1;0.5", "in.tif", "crop.png"))
            Using b As Bitmap = Load(f.File("canvas.png"))
                Assert.Equal(New Size(300, 200), b.Size)
                Assert.True(Filled(b, New Rectangle(50, 50, 200, 100), Color.Black))
                ' The dark count equals the old page's area, so all the added canvas is white.
                Assert.Equal(200 * 100, DarkPixels(b, New Rectangle(0, 0, 300, 200)))
            End Using
            Using b As Bitmap = Load(f.File("shift.png"))
                Assert.Equal(New Size(200, 100), b.Size)
                ' SHIFT moves the content 50 pixels right and 20 down on a page of unchanged size,
                ' so only 150 by 80 of the black stays on it.
                Assert.True(Filled(b, New Rectangle(50, 20, 150, 80), Color.Black))
                Assert.Equal(150 * 80, DarkPixels(b, New Rectangle(0, 0, 200, 100)))
            End Using
            Using b As Bitmap = Load(f.File("border.png"))
                Assert.Equal(New Size(200, 100), b.Size)
                ' Borders of 0.1, 0.2, 0.3 and 0.4 inch whiten 10 pixels left, 20 top, 30 right
                ' and 40 bottom: 200-10-30 = 160 by 100-20-40 = 40 black.
                Assert.True(Filled(b, New Rectangle(10, 20, 160, 40), Color.Black))
                Assert.Equal(160 * 40, DarkPixels(b, New Rectangle(0, 0, 200, 100)))
            End Using
            Using b As Bitmap = Load(f.File("crop.png"))
                ' CROP from x = 1.5 inch, 1 by 0.5 inch, is 100 by 50 pixels starting at column
                ' 150. The page ends at 200, so 50 columns are black and the rest outside the page
                ' is white.
                Assert.Equal(New Size(100, 50), b.Size)
                Assert.True(Filled(b, New Rectangle(0, 0, 50, 50), Color.Black))
                Assert.True(Filled(b, New Rectangle(50, 0, 50, 50), Color.White))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub HighlightBlendsAndRedactionCovers()
        Using f As New Folder()
            SavePage(f.File("in.tif"), Page(200, 100, 100))
            ' The rectangle is 0.5 inch from the left and top, 1 by 0.3 inch: pixels 50 to 149 and
            ' 50 to 79.
            Assert.Equal(0, Convert(f, "HIGH=0.5;0.5;1;0.3", "in.tif", "high.png"))
            Assert.Equal(0, Convert(f, "REDACT=0.5;0.5;1;0.3;4", "in.tif", "redact.png"))
            Assert.Equal(0, Convert(f, "HIGH=0.5;0.5;0;0.3", "in.tif", "none.png"))
            Using b As Bitmap = Load(f.File("high.png"))
                ' Yellow at alpha 128 over white.
                Assert.True(Filled(b, New Rectangle(50, 50, 100, 30), Color.FromArgb(255, 255, 127)))
                Assert.True(Filled(b, New Rectangle(0, 0, 200, 50), Color.White))
            End Using
            Using b As Bitmap = Load(f.File("redact.png"))
                ' REDACT covers the same rectangle opaquely; with 4 as its last field the check
                ' expects pure red.
                Assert.True(Filled(b, New Rectangle(50, 50, 100, 30), Color.Red))
                Assert.True(Filled(b, New Rectangle(0, 0, 200, 50), Color.White))
            End Using
            Using b As Bitmap = Load(f.File("none.png"))
                ' With a width of 0 the highlight draws nothing, and the whole page stays white.
                Assert.True(Filled(b, New Rectangle(0, 0, 200, 100), Color.White))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub WatermarksDarkenTheMiddle()
        Using f As New Folder()
            SavePage(f.File("in.tif"), Page(600, 400, 100))
            ' The two jobs differ only in the second field, and the file names call them solid and
            ' outline; both must mark the middle of the page.
            Assert.Equal(0, Convert(f, "WM=DRAFT;2;2;2", "in.tif", "solid.png"))
            Assert.Equal(0, Convert(f, "WM=DRAFT;1;2;2", "in.tif", "outline.png"))
            For Each file As String In {"solid.png", "outline.png"}
                Using b As Bitmap = Load(f.File(file))
                    Dim marked As Integer = 0
                    For y As Integer = 0 To 399
                        For x As Integer = 100 To 499
                            ' A brightness limit of 0.9 also counts light grey watermark pixels,
                            ' not only black ones.
                            If b.GetPixel(x, y).GetBrightness() < 0.9 Then marked += 1
                        Next
                    Next
                    Assert.True(marked > 500, file)
                    ' The left 60 columns stay white, so the mark is kept near the middle and not
                    ' spread over the whole width.
                    Assert.True(Filled(b, New Rectangle(0, 0, 60, 400), Color.White), file)
                End Using
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ImageInsertIsPlacedBlendedAndKeepsThePageUnderItsWhite()
        Using f As New Folder()
            SavePage(f.File("in.tif"), Black(300, 200))
            SavePage(f.File("red.png"), Page(50, 50, 100, Sub(g) g.Clear(Color.Red)), ImageFormat.Png)
            ' libgdiplus makes white transparent only in a 32-bit ARGB picture.
            SavePage(f.File("framed.png"), Page(50, 50, 100, Sub(g) g.FillRectangle(Brushes.Red, 20, 20, 10, 10), PixelFormat.Format32bppArgb), ImageFormat.Png)
            ' A width alone keeps the insert's proportions: 1 inch square.
            Assert.Equal(0, Convert(f, "IMAGE=" & f.File("red.png") & ";1;0.5;1", "in.tif", "placed.png"))
            ' The sixth field blends the insert at 50 percent, so red over black gives about half
            ' of 255 in red: (128,0,0).
            Assert.Equal(0, Convert(f, "IMAGE=" & f.File("red.png") & ";1;0.5;1;1;50", "in.tif", "half.png"))
            ' The 50 by 50 insert is placed at 0.5 by 0.5 inch, so it is not scaled. The last
            ' field makes its white transparent, so only its red square at (120,70) covers the
            ' black page.
            Assert.Equal(0, Convert(f, "IMAGE=" & f.File("framed.png") & ";1;0.5;0.5;0.5;0;1", "in.tif", "clear.png"))
            Using b As Bitmap = Load(f.File("placed.png"))
                ' The scaled edges are blended with the page, so the checks keep 2 pixels off them.
                Assert.True(Filled(b, New Rectangle(102, 52, 96, 96), Color.Red))
                Assert.True(Filled(b, New Rectangle(0, 0, 98, 200), Color.Black))
                ' The page on both sides of the insert stays black.
                Assert.True(Filled(b, New Rectangle(202, 0, 98, 200), Color.Black))
            End Using
            Using b As Bitmap = Load(f.File("half.png"))
                ' The same placement at half opacity over black.
                Assert.True(Filled(b, New Rectangle(102, 52, 96, 96), Color.FromArgb(128, 0, 0)))
            End Using
            Using b As Bitmap = Load(f.File("clear.png"))
                Assert.True(Filled(b, New Rectangle(120, 70, 10, 10), Color.Red))
                ' The top 15 rows of the insert were white and must show the black page under
                ' them.
                Assert.True(Filled(b, New Rectangle(100, 50, 50, 15), Color.Black))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub InvertTurnsBlackWhite()
        Using f As New Folder()
            SavePage(f.File("in.tif"), Page(100, 100, 100, Sub(g) g.FillRectangle(Brushes.Black, 0, 0, 50, 100)))
            Assert.Equal(0, Convert(f, "INVERT=1", "in.tif", "out.png"))
            Using b As Bitmap = Load(f.File("out.png"))
                Assert.True(Filled(b, New Rectangle(0, 0, 50, 100), Color.White))
                ' Both halves swap colour.
                Assert.True(Filled(b, New Rectangle(50, 0, 50, 100), Color.Black))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub BrightnessAppliesItsGamma()
        Using f As New Folder()
            Dim grey As Action(Of Graphics) = Sub(g) g.Clear(Color.FromArgb(128, 128, 128))
            SavePage(f.File("in.tif"), Page(40, 40, 100, grey))
            Assert.Equal(0, Convert(f, "BRIGHT=2", "in.tif", "out.png"))
            ' The expected picture is the same grey page drawn through GDI+ with
            ' ImageAttributes.SetGamma(2), so BRIGHT=2 is checked against that gamma within 2 per
            ' channel.
            Using source As Bitmap = Page(40, 40, 100, grey), expected As New Bitmap(40, 40, PixelFormat.Format24bppRgb)
                Using g As Graphics = Graphics.FromImage(expected), attributes As New ImageAttributes()
                    attributes.SetGamma(2)
                    g.DrawImage(source, New Rectangle(0, 0, 40, 40), 0, 0, 40, 40, GraphicsUnit.Pixel, attributes)
                End Using
                Using b As Bitmap = Load(f.File("out.png"))
                    ' The output must differ from the input grey, so a BRIGHT that changes nothing
                    ' fails here.
                    Assert.False(Near(b.GetPixel(20, 20), Color.FromArgb(128, 128, 128)))
                    Assert.True(Near(b.GetPixel(20, 20), expected.GetPixel(20, 20), 2))
                End Using
            End Using
            ' A value that is not a number is error 1005; the exit code carries only its low byte,
            ' 1005 And 255 = 237.
            Assert.Equal(1005 And 255, Convert(f, "BRIGHT=1abc", "in.tif", "bad.png"))
        End Using
    End Sub

    <Fact>
    Public Sub CentimetresCutFewerPixelsThanInches()
        Using f As New Folder()
            SavePage(f.File("in.tif"), Page(600, 400, 100))
            Assert.Equal(0, Convert(f, "CROP=0;0;2.54;2", "in.tif", "inch.png"))
            Assert.Equal(0, Convert(f, "MET=CM|CROP=0;0;2.54;2", "in.tif", "cm.png"))
            ' In inches the crop is 2.54 by 2 inches at 100 dpi: 254 by 200 pixels.
            Assert.Equal(New Size(254, 200), Size(f.File("inch.png")))
            ' In centimetres 2.54 cm is 1 inch, or 100 pixels, and 2 cm is 78.74 pixels, which
            ' becomes 79.
            Assert.Equal(New Size(100, 79), Size(f.File("cm.png")))
        End Using
    End Sub

    <Fact>
    Public Sub FormatDepthAndCompressionSettingsKeepThePicture()
        Using f As New Folder()
            Dim drawing As Action(Of Graphics) = Sub(g) g.FillRectangle(Brushes.Blue, 10, 10, 40, 20)
            SavePage(f.File("in.tif"), Page(80, 60, 100, drawing))
            ' FORMAT decides the format whatever the extension is, as the PNG written to out.img
            ' shows.
            Assert.Equal(0, Convert(f, "FORMAT=JPEG", "in.tif", "out.jpg"))
            Assert.Equal(0, Convert(f, "FORMAT=PNG", "in.tif", "out.img"))
            Assert.Equal(0, Convert(f, "BITS=24", "in.tif", "bits.tif"))
            Assert.Equal(0, Convert(f, "TIFF=5", "in.tif", "lzw.tif"))
            Using expected As Bitmap = Page(80, 60, 100, drawing)
                Using b As Bitmap = Load(f.File("out.jpg"))
                    ' JPEG is lossy, so the JPEG output only needs a mean difference of at most 6.
                    Assert.InRange(MeanDifference(expected, b), 0, 6)
                End Using
                For Each file As String In {"out.img", "bits.tif", "lzw.tif"}
                    Using b As Bitmap = Load(f.File(file))
                        ' PNG, 24-bit and compressed TIFF output must match the drawing exactly.
                        Assert.True(SamePicture(expected, b), file)
                    End Using
                Next
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub OneBitMakesThePageBlackAndWhite()
        Using f As New Folder()
            SavePage(f.File("in.tif"), Page(60, 40, 100, Sub(g)
                                                             g.Clear(Color.FromArgb(200, 200, 200))
                                                             g.FillRectangle(New SolidBrush(Color.FromArgb(40, 40, 40)), 0, 0, 30, 40)
                                                         End Sub))
            ' The light grey of 200 must come out white and the dark grey of 40 black.
            Assert.Equal(0, Convert(f, "BITS=1", "in.tif", "out.png"))
            Using b As Bitmap = Load(f.File("out.png"))
                Assert.True(Filled(b, New Rectangle(0, 0, 30, 40), Color.Black))
                Assert.True(Filled(b, New Rectangle(30, 0, 30, 40), Color.White))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub OneBitWithoutTheSystemEncoderMakesThePageBlackAndWhite()
        Using f As New Folder()
            ' A folder in the place of checksyscompatibility's test TIFF makes that save fail, so
            ' BITS=1 takes the pre-Win7 conversion.
            Directory.CreateDirectory(f.File("config\compatibilitytest.tif"))
            ' 97 pixels wide: the last byte of each row holds a single pixel.
            SavePage(f.File("in.tif"), Page(97, 40, 100, Sub(g) g.FillEllipse(Brushes.Green, 4, 4, 32, 32)))
            ' Each row has 97 pixels, which is 12 full bytes and 1 pixel, so the last byte of each
            ' row holds a single pixel.
            Assert.Equal(0, Convert(f, "BITS=1", "in.tif", "out.png"))
            Using b As Bitmap = Load(f.File("out.png"))
                ' The white area runs to the last column, 96, so that single pixel of the last
                ' byte is checked in every row.
                Assert.True(Filled(b, New Rectangle(40, 0, 57, 40), Color.White))
                ' The 16 by 16 middle of the green circle, whose centre is (20,20) and radius 16,
                ' must come out black.
                Assert.True(Filled(b, New Rectangle(12, 12, 16, 16), Color.Black))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ExistingOutputIsReplacedOnlyWithOverwrite()
        Using f As New Folder()
            SavePage(f.File("in.tif"), Page(40, 30, 100))
            IO.File.WriteAllText(f.File("out.png"), "kept")
            ' Without overwrite an existing output gives -7 (exit code 249), and the file keeps
            ' its text.
            Assert.Equal(-7 And 255, Convert(f, "OW=0", "in.tif", "out.png"))
            Assert.Equal("kept", IO.File.ReadAllText(f.File("out.png")))
            Assert.Equal(0, Convert(f, "OW=1", "in.tif", "out.png"))
            ' With OW=1 the text file is replaced by the converted 40 by 30 page.
            Assert.Equal(New Size(40, 30), Size(f.File("out.png")))
        End Using
    End Sub

    Private Shared Sub ThreePages(ByVal f As Folder)
        Dim colours As Color() = {Color.Red, Color.Black, Color.Blue}
        For i As Integer = 0 To 2
            ' c is declared inside the loop, so each drawing lambda captures its own colour and
            ' not the last one.
            Dim c As Color = colours(i)
            SavePage(f.File("p" & i & ".tif"), Page(40, 30, 100, Sub(g) g.Clear(c)))
        Next
        ' three.tif holds red, black and blue as pages 1, 2 and 3.
        JoinTiff(f.File("three.tif"), f.File("p0.tif"), f.File("p1.tif"), f.File("p2.tif"))
    End Sub

    ''' <summary>The colours of the PNG files in a folder, in the order of their names.</summary>
    Private Shared Function Colours(ByVal folder As String) As String
        Dim files As String() = Directory.GetFiles(folder)
        ' Sorting by name puts numbered outputs in order, so the string lists them in the order
        ' they were written.
        Array.Sort(files)
        Return String.Join(",", Array.ConvertAll(files, Function(file)
                                                          Using b As Bitmap = Load(file)
                                                              ' Pixel (20,15) is the middle of a 40 by 30 page,
                                                              ' and Name gives the ARGB hex, such as ffff0000 for
                                                              ' red.
                                                              Return b.GetPixel(20, 15).Name
                                                          End Using
                                                      End Function))
    End Function

    <Fact>
    Public Sub PageListsPickPagesInOrderAndOptionPagesChangeOnlyThose()
        Using f As New Folder()
            ThreePages(f)
            ' Each page list is paired with the colours expected in file-name order; "2,1" gives
            ' black then red, so files are numbered in list order and not page order.
            Dim expected As New Dictionary(Of String, String) From {
                {"2,1", "ff000000,ffff0000"}, {"E", "ff0000ff"}, {"EE-1", "ff000000,ffff0000"}, {"1-E", "ffff0000,ff000000,ff0000ff"}}
            For Each pages As String In expected.Keys
                Dim folder As String = f.File("list" & pages.Replace(",", "_"))
                Directory.CreateDirectory(folder)
                ' The third FILE field is the page list, and each list writes into its own folder
                ' so Colours sees only its files.
                Assert.Equal(0, f.Cmd("ERR=OFF|FILE=" & f.File("three.tif") & ";" & Path.Combine(folder, "out.png") & ";" & pages))
                Assert.Equal(expected(pages), Colours(folder))
            Next
            Directory.CreateDirectory(f.File("option"))
            ' The page list is left empty and 2 goes in the next field: INVERT changes only page
            ' 2, black to white, and red and blue stay.
            Assert.Equal(0, f.Cmd("ERR=OFF|INVERT=1|FILE=" & f.File("three.tif") & ";" & Path.Combine(f.File("option"), "out.png") & ";;2"))
            Assert.Equal("ffff0000,ffffffff,ff0000ff", Colours(f.File("option")))
        End Using
    End Sub

    <Fact>
    Public Sub SerialSuffixNumbersTheFiles()
        Using f As New Folder()
            ThreePages(f)
            Directory.CreateDirectory(f.File("out"))
            Assert.Equal(0, f.Cmd("ERR=OFF|FILE=" & f.File("three.tif") & ";" & Path.Combine(f.File("out"), "page.tif") & ";;;001"))
            ' The fifth FILE field "001" names the three pages page001.tif to page003.tif.
            Assert.Equal({"page001.tif", "page002.tif", "page003.tif"}, Array.ConvertAll(Directory.GetFiles(f.File("out")), Function(file) Path.GetFileName(file)).OrderBy(Function(n) n).ToArray())
            ' The same split with suffix 1 into one.tif is rejected with -2, exit code 254.
            Assert.Equal(-2 And 255, f.Cmd("ERR=OFF|FILE=" & f.File("three.tif") & ";" & f.File("one.tif") & ";;;1"))
        End Using
    End Sub

    <Fact>
    Public Sub SyntaxAndInputErrorsGiveTheirCodes()
        Using f As New Folder()
            SavePage(f.File("in.tif"), Page(40, 30, 100))
            IO.File.WriteAllText(f.File("junk.png"), "no picture")
            ' An unknown tag is 1004 (exit 236), an empty input name 1001, and MERGEFILES with
            ' this field list 1006.
            Assert.Equal(1004 And 255, f.Cmd("ERR=OFF|COLOUR=1|FILE=" & f.File("in.tif") & ";" & f.File("a.png")))
            Assert.Equal(1001 And 255, f.Cmd("ERR=OFF|FILE=;" & f.File("b.png")))
            Assert.Equal(1006 And 255, f.Cmd("ERR=OFF|MERGEFILES=" & f.File("m.tif") & ";" & f.File("in.tif") & ";" & f.File("in.tif")))
            ' An output of c.pdf gives -8, an insert that is no picture gives -19, and a read-only
            ' input with OW=0 gives -10.
            Assert.Equal(-8 And 255, Convert(f, "OW=0", "in.tif", "c.pdf"))
            Assert.Equal(-19 And 255, Convert(f, "IMAGE=" & f.File("junk.png"), "in.tif", "d.png"))
            IO.File.SetAttributes(f.File("in.tif"), FileAttributes.ReadOnly)
            Assert.Equal(-10 And 255, Convert(f, "OW=0", "in.tif", "e.png"))
            ' The pattern "?.*" matches only one-letter names such as a.png to e.png, so none of
            ' the failed jobs left an output; in.tif and junk.png do not match it.
            Assert.Empty(Directory.GetFiles(f.Root, "?.*"))
        End Using
    End Sub

    <Fact>
    Public Sub MergeRulesStopBeforeSaving()
        Using f As New Folder()
            ' merge() logs into the folder that an earlier run() created.
            Directory.CreateDirectory(Path.GetDirectoryName(f.ErrorLog))
            Directory.CreateDirectory(f.File("empty"))
            Dim a As String = f.File("a.tif"), b As String = f.File("b.tif")
            ' The four rules are a non-TIFF output, a single input, an empty entry in the list and
            ' a folder with no matching files.
            Dim cases As New Dictionary(Of String, String) From {
                {"MERGEFILES=" & f.File("m.png") & ";" & a & "," & b, "Output file must be a TIFF file"},
                {"MERGEFILES=" & f.File("m.tif") & ";" & a, "At least two (2) files must be listed"},
                {"MERGEFILES=" & f.File("m.tif") & ";" & a & "," & b & ",," & b, "File list must not have a gap"},
                {"MERGEFOLDER=" & f.File("empty") & ";*.tif;" & f.File("m.tif"), "No files in the folder."}}
            For Each command As String In cases.Keys
                ' Each rule stops the merge with -71 (exit 185), and its message is the last line
                ' of the log.
                Assert.Equal(-71 And 255, f.Cmd("ERR=OFF|" & command))
                Assert.Contains("Error: " & cases(command), IO.File.ReadAllLines(f.ErrorLog).Last())
            Next
            ' BITS=24 redraws a 32-bit page at its own dpi; libgdiplus then stops at the flush.
            Directory.CreateDirectory(f.File("argb"))
            ' A 32-bit ARGB page is saved as PNG data under a .tif name, so the folder merge reads
            ' it as its only page.
            SavePage(Path.Combine(f.File("argb"), "a.tif"), Page(40, 30, 100, Nothing, PixelFormat.Format32bppArgb), ImageFormat.Png)
            Assert.Equal(-71 And 255, f.Cmd("ERR=OFF|BITS=24|MERGEFOLDER=" & f.File("argb") & ";*.tif;" & f.File("m.tif")))
            ' The log must not mention the 24-bit conversion, so the job failed after the redraw
            ' and not in it.
            Assert.DoesNotContain("conversion to 24-bit", IO.File.ReadAllText(f.ErrorLog))
        End Using
    End Sub
End Class
