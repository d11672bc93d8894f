''' <summary>
''' Finds the skew of a page from its dark pixels with projection profiles: for each trial angle
''' the dark pixels are projected along lines of that slope, and the angle whose profile has the
''' sharpest peaks (largest sum of squared bin counts) is the slope of the text lines or rules.
''' </summary>
Public Class gmseDeskew
    Private Const MaxAngle As Double = 20
    Private Const AngleStep As Double = 0.1
    ' Pixels darker than this (0 to 255 luminance) count as ink.
    Private Const DarkLimit As Integer = 140
    ' Larger pages are sampled so that no more than this many dark pixels are projected.
    Private Const MaxSamples As Integer = 200000

    Private ReadOnly page As Bitmap

    Public Sub New(ByVal bmp As Bitmap)
        page = bmp
    End Sub

    ''' <summary>
    ''' Returns the slope of the page's lines in degrees, positive when a line runs down to the
    ''' right, so RotateImage(page, -angle) levels it. detected is False when the page has no dark
    ''' pixels or no angle stands out, and 0 is returned then.
    ''' </summary>
    Public Function GetSkewAngle(ByRef detected As Boolean) As Double
        detected = False
        Dim xs As New List(Of Integer)
        Dim ys As New List(Of Integer)
        collectdarkpixels(xs, ys)
        If xs.Count < 2 Then Return 0

        Dim steps As Integer = CInt(MaxAngle / AngleStep)
        Dim diagonal As Integer = CInt(Math.Ceiling(Math.Sqrt(CDbl(page.Width) ^ 2 + CDbl(page.Height) ^ 2)))
        Dim bins(2 * diagonal + 1) As Integer
        Dim bestscore As Double = -1
        Dim worstscore As Double = Double.MaxValue
        Dim bestangle As Double = 0
        For s As Integer = -steps To steps
            Dim angle As Double = s * AngleStep
            Dim rad As Double = angle * Math.PI / 180
            Dim sn As Double = Math.Sin(rad)
            Dim cs As Double = Math.Cos(rad)
            Array.Clear(bins, 0, bins.Length)
            For i As Integer = 0 To xs.Count - 1
                ' Distance of the pixel from a line through the origin at this angle.
                Dim d As Integer = CInt(ys(i) * cs - xs(i) * sn) + diagonal
                bins(d) += 1
            Next
            Dim score As Double = 0
            For Each b As Integer In bins
                score += CDbl(b) * b
            Next
            If score > bestscore Then
                bestscore = score
                bestangle = angle
            End If
            If score < worstscore Then worstscore = score
        Next
        ' A page without lines scores about the same at every angle.
        If bestscore <= worstscore * 1.05 Then Return 0
        detected = True
        Return bestangle
    End Function

    Private Sub collectdarkpixels(ByVal xs As List(Of Integer), ByVal ys As List(Of Integer))
        Dim w As Integer = page.Width
        Dim h As Integer = page.Height
        Dim data As BitmapData = page.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.ReadOnly, PixelFormat.Format24bppRgb)
        Try
            Dim row(Math.Abs(data.Stride) - 1) As Byte
            For y As Integer = 0 To h - 1
                System.Runtime.InteropServices.Marshal.Copy(IntPtr.Add(data.Scan0, y * data.Stride), row, 0, row.Length)
                For x As Integer = 0 To w - 1
                    Dim p As Integer = x * 3
                    Dim lum As Integer = (CInt(row(p + 2)) * 299 + CInt(row(p + 1)) * 587 + CInt(row(p)) * 114) \ 1000
                    If lum < DarkLimit Then
                        xs.Add(x)
                        ys.Add(y)
                    End If
                Next
            Next
        Finally
            page.UnlockBits(data)
        End Try
        If xs.Count > MaxSamples Then
            Dim keep As Integer = xs.Count \ MaxSamples + 1
            Dim n As Integer = 0
            For i As Integer = 0 To xs.Count - 1 Step keep
                xs(n) = xs(i)
                ys(n) = ys(i)
                n += 1
            Next
            xs.RemoveRange(n, xs.Count - n)
            ys.RemoveRange(n, ys.Count - n)
        End If
    End Sub
End Class
