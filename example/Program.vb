''' <summary>
''' TiffDLL200 used as a library: two Specs lines and a framed, opaque annotation on a TIFF.
''' Usage: mono Example.exe in.tif out.png
''' </summary>
Public Module Program

    Public Function Main(ByVal args As String()) As Integer
        Dim tiff As TiffDLL = Prepare(args(0), args(1))
        Dim result As Integer = tiff.run()
        Console.WriteLine("run() returned " & result)
        Console.WriteLine("pages: " & tiff.info.pages)
        Console.WriteLine("last error: " & tiff.info.lasterror)
        Return If(result = 0, 0, 1)
    End Function

    Public Function Prepare(ByVal input As String, ByVal output As String) As TiffDLL
        Dim tiff As New TiffDLL()
        tiff.init.File_in = input
        tiff.init.File_out = output
        tiff.init.ErrorMessage_off = True
        tiff.init.Errorlog_off = True
        tiff.init.OverwriteFile = True
        ' run() empties its temp folder, so it gets one of its own.
        tiff.init.TemporaryFileFolder = IO.Path.Combine(IO.Path.GetTempPath(), "TiffDLL200-example")

        ' Each line is "x;y;font;colour;align;text", x and y in inches, font 1 to 3 as below.
        tiff.op.MultilineAnnotation.Font1 = New Font("Arial", 14)
        tiff.op.MultilineAnnotation.Font2 = New Font("Courier New", 10)
        tiff.Specs(0) = "0.5;0.5;1;0;0;First line"
        tiff.Specs(1) = "0.5;2;2;0;0;Second line"

        tiff.op.Annotation.Text = "Framed note"
        tiff.op.Annotation.Location = New PointF(3.5, 3)
        tiff.op.Annotation.Font = New Font("Arial", 12)
        tiff.op.Annotation.Framed = True
        tiff.op.Annotation.Opaque = True
        tiff.op.Annotation.ColorBackground = Color.LightYellow
        Return tiff
    End Function
End Module
