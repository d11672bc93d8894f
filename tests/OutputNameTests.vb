''' <summary>Output and log names that run() and Cmd200 build from a folder and a file name.</summary>
Public Class OutputNameTests

    Friend Shared Sub TwoPages(ByVal f As Folder, ByVal file As String)
        SavePage(f.File("p1.tif"), Page(40, 30, 100, Sub(g) g.Clear(Color.Red)))
        SavePage(f.File("p2.tif"), Page(40, 30, 100, Sub(g) g.Clear(Color.Blue)))
        JoinTiff(file, f.File("p1.tif"), f.File("p2.tif"))
    End Sub

    Private Shared Function Colour(ByVal file As String) As Color
        Using b As Bitmap = Load(file)
            Return b.GetPixel(20, 15)
        End Using
    End Function

    <Fact>
    Public Sub PagesOfATiffLandInTheOutputFolder()
        Using f As New Folder()
            Dim outdir As String = f.File("out")
            Directory.CreateDirectory(outdir)
            TwoPages(f, f.File("multi.tif"))
            Assert.Equal(0, f.Cmd("ERR=OFF|FILE=" & f.File("multi.tif") & ";" & Path.Combine(outdir, "out.png")))
            Assert.Equal(Color.Red.ToArgb(), Colour(Path.Combine(outdir, "out001.png")).ToArgb())
            Assert.Equal(Color.Blue.ToArgb(), Colour(Path.Combine(outdir, "out002.png")).ToArgb())

            Assert.Equal(0, f.Cmd("ERR=OFF|FILE=" & f.File("multi.tif") & ";" & Path.Combine(outdir, "page.png") & ";2"))
            Assert.Equal(Color.Blue.ToArgb(), Colour(Path.Combine(outdir, "page.png")).ToArgb())
            Assert.Equal(3, Directory.GetFiles(outdir).Length)

            ' One page with an option is still written as a PNG, not as a multi-page TIFF.
            Assert.Equal(0, f.Cmd("ERR=OFF|INVERT=1|FILE=" & f.File("multi.tif") & ";" & f.File("inverted.png") & ";2"))
            Using b As New Bitmap(f.File("inverted.png"))
                Assert.Equal(ImageFormat.Png.Guid, b.RawFormat.Guid)
                Assert.Equal(Color.Yellow.ToArgb(), b.GetPixel(20, 15).ToArgb())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub FailingRunIsLoggedUnlessLogIsOff()
        Using f As New Folder()
            Dim command As String = "ERR=OFF|FILE=" & f.File("missing.tif") & ";" & f.File("out.png")
            Assert.Equal(255, f.Cmd(command))
            ' The closing window is shown once, after a failed job too.
            Assert.Equal(1, f.ClosingWindows(command))
            Dim log As String = IO.File.ReadAllText(f.ErrorLog)
            Assert.Contains("missing.tif", log)
            Assert.Equal(255, f.Cmd("LOGOFF=1|" & command))
            Assert.Equal(log, IO.File.ReadAllText(f.ErrorLog))
        End Using
    End Sub

    <Fact>
    Public Sub MergeFilesGivesABareNameTheFolderOfTheLastFullPath()
        Using f As New Folder()
            ' merge() logs into the folder that an earlier run() created.
            Directory.CreateDirectory(Path.GetDirectoryName(f.ErrorLog))
            Dim dir As String = f.File("in")
            Directory.CreateDirectory(dir)
            ' libgdiplus can start a TIFF from a BMP page; b.tif is no picture, which merge()
            ' reports with the name it was given.
            SavePage(Path.Combine(dir, "a.tif"), Page(40, 30, 100), ImageFormat.Bmp)
            IO.File.WriteAllText(Path.Combine(dir, "b.tif"), "no picture")
            Assert.Equal(185, f.Cmd("ERR=OFF|MERGEFILES=" & f.File("out.tif") & ";" & Path.Combine(dir, "a.tif") & ",b.tif"))
            Assert.Contains("Unsupported file. " & Path.Combine(dir, "b.tif"), IO.File.ReadAllText(f.ErrorLog))
        End Using
    End Sub
End Class
