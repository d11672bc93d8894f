Imports System.Drawing.Printing
Public Class Form1
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            ' When an error message is pending, it is shown once and then cleared so it is not
            ' shown again.
            If errstring <> "" Then
                MessageBox.Show(errstring, "Syntax Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                errstring = ""
            End If
            GC.Collect()
            ' The process exit code is taken from excode, so whatever status was stored there is
            ' what the caller sees.
            Environment.ExitCode = excode

            Application.DoEvents()
        Catch ex As Exception

        End Try

    End Sub

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            ' The form closes as soon as it loads, which runs the closing handler that reports
            ' errors and sets the exit code.
            Me.Close()
        Catch ex As Exception

        End Try

    End Sub

    Private Sub PrintDocument1_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDocument1.PrintPage
        Dim pagehr, pagevr, pagescalefactor, paperwidth, imagewidthdp, paperheight, imageheightdp, rectscalefactor As Single
        Dim rect As RectangleF
        ' A value of -1 means no page was chosen yet, so printing starts from the first entry of
        ' pagesarray.
        If selectedpage = -1 Then
            selectedpage = pagesarray(0)
        End If
        ' Page numbers are one-based, while frame indexes are zero-based.
        printimage.SelectActiveFrame(oFDimension, selectedpage - 1)
        pagehr = printimage.HorizontalResolution
        pagevr = printimage.VerticalResolution
        pagescalefactor = pagehr / pagevr
        paperwidth = PrintDocument1.DefaultPageSettings.PaperSize.Width
        paperheight = PrintDocument1.DefaultPageSettings.PaperSize.Height

        imagewidthdp = printimage.Width
        ' For example, at 200 by 100 dpi the factor is 2, so a 1000-pixel height is treated as
        ' 2000.
        imageheightdp = printimage.Height * pagescalefactor 'this is adjusted in image height direction in tiff image.

        rectscalefactor = 1

        If imagewidthdp > paperwidth Or imageheightdp > paperheight Then
            Dim scalefactorwidth As Single = paperwidth / imagewidthdp
            Dim scalefactorheight As Single = paperheight / imageheightdp

            ' The smaller factor fits both sides, and 0.97 leaves a margin; width 1700 on 850
            ' paper with a fitting height gives 0.5 × 0.97 = 0.485.
            If scalefactorwidth > scalefactorheight Then
                rectscalefactor = scalefactorheight
            Else
                rectscalefactor = scalefactorwidth
            End If
            rectscalefactor = rectscalefactor * 0.97

        End If

        rect = New Rectangle(0, 0, imagewidthdp * rectscalefactor, imageheightdp * rectscalefactor)

        e.Graphics.DrawImage(printimage, rect)

        ' Each event prints one page, and pagecounter indexes pagesarray; until the last index is
        ' reached, another PrintPage event is requested for the next listed page.
        If pagecounter = pagesarray.GetUpperBound(0) Then
            e.HasMorePages = False
        Else

            pagecounter = pagecounter + 1
            selectedpage = pagesarray(pagecounter)
            e.HasMorePages = True
        End If
    End Sub
End Class
