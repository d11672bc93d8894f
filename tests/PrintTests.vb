''' <summary>PRINT= through Form1.PrintDocument1 to the CUPS queue of stubs/printer.</summary>
Public Class PrintTests
    Private Const Queue As String = "TiffPrinter"
    Private Const Output As String = "/var/tmp/TiffPrinter.ps"

    ''' <summary>Prints, waits for CUPS to finish the job and returns its pages as pictures.</summary>
    Private Shared Function Print(ByVal f As Folder, ByVal tiff As String, ByVal pages As String, ByVal landscape As String) As List(Of Bitmap)
        ' Emptying the output first lets the wait loop detect this job's output, since a file left
        ' over from an earlier job would end the wait at once.
        IO.File.WriteAllText(Output, "")
        Assert.Equal(0, f.Cmd("ERR=OFF|PRINT=" & tiff & ";" & pages & ";" & Queue & ";" & landscape & ";0"))
        Dim waited As Integer = 0
        ' Polls every 200 ms until the queue has no pending jobs and the output file has content,
        ' failing after 60 seconds.
        While Tool("lpstat", "-o " & Queue).Trim() <> "" OrElse New FileInfo(Output).Length = 0
            Threading.Thread.Sleep(200)
            waited += 200
            Assert.True(waited < 60000, "CUPS did not finish the job")
        End While
        ' Commas become underscores, so job "2,1" renders into its own folder "printed-2_1" and
        ' its pages never mix with another job's.
        Dim rendered As String = f.File("printed-" & pages.Replace(",", "_"))
        Directory.CreateDirectory(rendered)
        ' Ghostscript writes one PNG per page as 1.png, 2.png and so on, at a low 20 dpi.
        Tool("gs", "-q -dNOPAUSE -dBATCH -sDEVICE=png16m -r20 -sOutputFile=" & rendered & "/%d.png " & Output)
        Dim result As New List(Of Bitmap)
        ' Files are loaded by number rather than in GetFiles order, so the list keeps page order.
        For i As Integer = 1 To Directory.GetFiles(rendered).Length
            result.Add(Load(Path.Combine(rendered, i & ".png")))
        Next
        Return result
    End Function

    ''' <summary>The colour of the first pixel that is not white.</summary>
    Private Shared Function Ink(ByVal b As Bitmap) As Integer
        For y As Integer = 0 To b.Height - 1
            For x As Integer = 0 To b.Width - 1
                If Not Near(b.GetPixel(x, y), Color.White, 30) Then Return b.GetPixel(x, y).ToArgb()
            Next
        Next
        ' A page with no ink reports white.
        Return Color.White.ToArgb()
    End Function

    <Fact>
    Public Sub PrintsTheListedPagesInTheirOrder()
        Using f As New Folder()
            SavePage(f.File("p1.tif"), Page(200, 150, 100, Sub(g) g.Clear(Color.Red)))
            SavePage(f.File("p2.tif"), Page(200, 150, 100, Sub(g) g.Clear(Color.Blue)))
            JoinTiff(f.File("two.tif"), f.File("p1.tif"), f.File("p2.tif"))
            For Each job As String() In {New String() {"2,1", "0"}, New String() {"E-1", "1"}}
                Dim printed As List(Of Bitmap) = Print(f, f.File("two.tif"), job(0), job(1))
                Assert.Equal(2, printed.Count)
                Assert.Equal(Color.Blue.ToArgb(), Ink(printed(0)))
                Assert.Equal(Color.Red.ToArgb(), Ink(printed(1)))
                ' Landscape flag "1" must give pages wider than tall; "0" must not.
                Assert.Equal(job(1) = "1", printed(0).Width > printed(0).Height)
            Next
            ' A page below 1 makes the list invalid: nothing is printed.
            Assert.Equal(1002 And 255, f.Cmd("ERR=OFF|PRINT=" & f.File("two.tif") & ";1,0;" & Queue & ";0;0"))
        End Using
    End Sub
End Class
