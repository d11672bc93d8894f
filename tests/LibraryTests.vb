''' <summary>TiffDLL200 called as a library, set up as the example program does.</summary>
Public Class LibraryTests

    ''' <summary>Calls run(), again after a demo run (which writes NAME_DEMOMESSAGE.png only).</summary>
    Private Shared Function Run(ByVal tiff As TiffDLL) As Integer
        ' The demo file sits beside File_out, named from its base name plus "_DEMOMESSAGE.png";
        ' for out.png that is out_DEMOMESSAGE.png in the same folder.
        Dim demo As String = Path.Combine(Path.GetDirectoryName(tiff.init.File_out), Path.GetFileNameWithoutExtension(tiff.init.File_out) & "_DEMOMESSAGE.png")
        Do
            Dim result As Integer = tiff.run()
            ' A run that leaves no demo file is returned as is. Otherwise the demo file is deleted
            ' and run() is called again, so an old demo file never ends a later check early.
            If Not IO.File.Exists(demo) Then Return result
            IO.File.Delete(demo)
        Loop
    End Function

    <Fact>
    Public Sub SpecsLinesAndFramedBoxAreDrawnWhereTheySay()
        Using f As New Folder()
            SavePage(f.File("in.tif"), Page(600, 400, 100))
            Dim tiff As TiffDLL = Example.Program.Prepare(f.File("in.tif"), f.File("out.png"))
            Assert.Equal(0, Run(tiff))
            Assert.Equal(1, tiff.info.pages)
            Assert.Equal("", tiff.info.lasterror)
            Using result As Bitmap = Load(f.File("out.png"))
                Dim first As Integer = DarkPixels(result, New Rectangle(40, 40, 200, 45))
                Dim second As Integer = DarkPixels(result, New Rectangle(40, 190, 200, 40))
                Dim box As Integer = DarkPixels(result, New Rectangle(340, 290, 150, 40))
                Assert.True(first > 50 AndAlso second > 50 AndAlso box > 100)
                ' The whole page must hold exactly the dark pixels of the three regions, so
                ' nothing is drawn outside them.
                Assert.Equal(first + second + box, DarkPixels(result, New Rectangle(0, 0, 600, 400)))
            End Using

            tiff.Specs(0) = "1;1"
            ' Run returns run()'s own value, so -22 is compared unmasked, unlike the exit codes of
            ' Cmd.
            Assert.Equal(-22, Run(tiff))
        End Using
    End Sub
End Class
