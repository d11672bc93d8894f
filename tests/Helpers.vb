''' <summary>
''' Runs Cmd200.exe under Mono as a user does and makes the pages the tests read. Each test works
''' in a folder of its own, which is also the child's XDG_CONFIG_HOME, so its error log and temp
''' copies stay apart from other tests.
''' </summary>
Public Class Folder
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "tiffdll-test-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Root)
    End Sub

    Public Function File(ByVal name As String) As String
        Return Path.Combine(Root, name)
    End Function

    ''' <summary>The error log that Cmd200 names under the application-data folder.</summary>
    Public ReadOnly Property ErrorLog As String
        Get
            Return Path.Combine(Root, "config", "TiffDLL200", "errorlog.txt")
        End Get
    End Property

    ''' <summary>
    ''' Runs Cmd200 with one command string and returns the exit code as the shell sees it
    ''' (modulo 256). A demo run, which writes NAME_DEMOMESSAGE.png and no output, is run again.
    ''' </summary>
    Public Function Cmd(ByVal command As String) As Integer
        Do
            Using p As Process = Process.Start(StartInfo(command, ""))
                If Not p.WaitForExit(180000) Then
                    p.Kill()
                    Throw New TimeoutException("Cmd200 did not end: " & command)
                End If
                Dim demo As String() = Directory.GetFiles(Root, "*_DEMOMESSAGE.png", SearchOption.AllDirectories)
                If demo.Length = 0 Then Return p.ExitCode And 255
                For Each f As String In demo
                    IO.File.Delete(f)
                Next
            End Using
        Loop
    End Function

    ''' <summary>
    ''' How many times a run of Cmd200 shows its closing window, counted in Mono's trace of
    ''' Form1_Load.
    ''' </summary>
    Public Function ClosingWindows(ByVal command As String) As Integer
        Dim info As ProcessStartInfo = StartInfo(command, "--trace=M:Cmd200.Form1:Form1_Load ")
        info.RedirectStandardOutput = True
        Using p As Process = Process.Start(info)
            Dim trace As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return Text.RegularExpressions.Regex.Matches(trace, "ENTER: Cmd200\.Form1:Form1_Load").Count
        End Using
    End Function

    Private Function StartInfo(ByVal command As String, ByVal monoOptions As String) As ProcessStartInfo
        Dim info As New ProcessStartInfo("mono", monoOptions & """" & Path.Combine(Program.OutDir, "Cmd200.exe") & """ """ & command & """")
        info.UseShellExecute = False
        info.EnvironmentVariables("XDG_CONFIG_HOME") = Path.Combine(Root, "config")
        Return info
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Root, True)
        Catch ex As IOException
        End Try
    End Sub
End Class

Public Module Program
    Public ReadOnly Property OutDir As String
        Get
            Return Path.GetDirectoryName(GetType(Folder).Assembly.Location)
        End Get
    End Property

    ''' <summary>A white page (24-bit unless a format is given) with the given dpi, drawn on by draw.</summary>
    Public Function Page(ByVal width As Integer, ByVal height As Integer, ByVal dpi As Single, Optional ByVal draw As Action(Of Graphics) = Nothing, Optional ByVal format As PixelFormat = PixelFormat.Format24bppRgb) As Bitmap
        Dim bmp As New Bitmap(width, height, format)
        bmp.SetResolution(dpi, dpi)
        Using g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            If draw IsNot Nothing Then draw(g)
        End Using
        Return bmp
    End Function

    ''' <summary>
    ''' Saves a page, as a TIFF unless a format is given. libgdiplus writes no resolution into a
    ''' TIFF, so tiffset adds the page's dpi.
    ''' </summary>
    Public Sub SavePage(ByVal file As String, ByVal page As Bitmap, Optional ByVal format As ImageFormat = Nothing)
        page.Save(file, If(format, ImageFormat.Tiff))
        If format Is Nothing Then
            For Each tag As String In {"282 " & page.HorizontalResolution, "283 " & page.VerticalResolution, "296 2"}
                Tool("tiffset", "-s " & tag & " """ & file & """")
            Next
        End If
        page.Dispose()
    End Sub

    ''' <summary>Runs a command-line tool, checks that it succeeded and returns what it printed.</summary>
    Public Function Tool(ByVal name As String, ByVal args As String) As String
        Dim info As New ProcessStartInfo(name, args) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using p As Process = Process.Start(info)
            Dim output As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Assert.True(p.ExitCode = 0, name & " " & args)
            Return output
        End Using
    End Function

    ''' <summary>Joins single-page TIFFs into one multi-page TIFF with tiffcp.</summary>
    Public Sub JoinTiff(ByVal output As String, ParamArray pages As String())
        Tool("tiffcp", String.Join(" ", Array.ConvertAll(pages, Function(f) """" & f & """")) & " """ & output & """")
    End Sub

    ''' <summary>Loads a picture without keeping its file open.</summary>
    Public Function Load(ByVal file As String) As Bitmap
        Using b As New Bitmap(file)
            Return New Bitmap(b)
        End Using
    End Function

    Public Function Near(ByVal a As Color, ByVal b As Color, Optional ByVal tolerance As Integer = 8) As Boolean
        Return Math.Abs(CInt(a.R) - b.R) <= tolerance AndAlso Math.Abs(CInt(a.G) - b.G) <= tolerance AndAlso Math.Abs(CInt(a.B) - b.B) <= tolerance
    End Function

    ''' <summary>True when every pixel of a matches b within the tolerance.</summary>
    Public Function SamePicture(ByVal a As Bitmap, ByVal b As Bitmap, Optional ByVal tolerance As Integer = 8) As Boolean
        If a.Width <> b.Width OrElse a.Height <> b.Height Then Return False
        For y As Integer = 0 To a.Height - 1
            For x As Integer = 0 To a.Width - 1
                If Not Near(a.GetPixel(x, y), b.GetPixel(x, y), tolerance) Then Return False
            Next
        Next
        Return True
    End Function

    ''' <summary>The mean difference of two same-sized pictures per channel, 0 to 255.</summary>
    Public Function MeanDifference(ByVal a As Bitmap, ByVal b As Bitmap) As Double
        Dim sum As Double = 0
        For y As Integer = 0 To a.Height - 1
            For x As Integer = 0 To a.Width - 1
                Dim p As Color = a.GetPixel(x, y), q As Color = b.GetPixel(x, y)
                sum += Math.Abs(CInt(p.R) - q.R) + Math.Abs(CInt(p.G) - q.G) + Math.Abs(CInt(p.B) - q.B)
            Next
        Next
        Return sum / (3.0 * a.Width * a.Height)
    End Function

    ''' <summary>True when every pixel of the area is near the colour c.</summary>
    Public Function Filled(ByVal b As Bitmap, ByVal area As Rectangle, ByVal c As Color) As Boolean
        For y As Integer = area.Top To area.Bottom - 1
            For x As Integer = area.Left To area.Right - 1
                If Not Near(b.GetPixel(x, y), c) Then Return False
            Next
        Next
        Return True
    End Function

    ''' <summary>Counts the pixels darker than mid grey in a rectangle.</summary>
    Public Function DarkPixels(ByVal b As Bitmap, ByVal area As Rectangle) As Integer
        Dim n As Integer = 0
        For y As Integer = Math.Max(0, area.Top) To Math.Min(b.Height, area.Bottom) - 1
            For x As Integer = Math.Max(0, area.Left) To Math.Min(b.Width, area.Right) - 1
                If b.GetPixel(x, y).GetBrightness() < 0.5 Then n += 1
            Next
        Next
        Return n
    End Function
End Module
