' Joins the program's command-line arguments into one pipe-separated command string. It parses
' each TAG=value command into settings on a TiffDLL object, then either merges files or runs the
' batch job with those settings. A PRINT command works differently: it loads a multi-page image,
' expands its page list into pagesarray through createpagearray, and prints at once through
' Form1's PrintDocument1. Every outcome of run ends in closingprogram, which shows Form1 modally,
' and excode and errstring are set before that call. Command errors give codes from 1001 to 1006
' and a return value of -1.
Option Strict Off
Imports System.Drawing.Imaging
Imports TiffDLL200

Module ModuleStart
#Region "Declarations"
    ''' <summary>
    ''' Multi-page image opened by the PRINT command; it is disposed and reset to Nothing only after
    ''' the print job and the closing window have finished.
    ''' </summary>
    Public printimage As Bitmap = Nothing
    ''' <summary>
    ''' Frame dimension taken from the first entry of printimage.FrameDimensionsList, used to count
    ''' the image's pages.
    ''' </summary>
    Public oFDimension As FrameDimension = Nothing
    ''' <summary>
    ''' Page count of printimage; createpagearray uses it to resolve E-style page names and to clamp
    ''' page numbers that run past the end.
    ''' </summary>
    Public nrpages As Integer = 0
    Public selectedpage As Integer = -1
    Public pagecounter As Integer = 0
    ''' <summary>
    ''' Pages to print, in the order given, held as strings; createpagearray shrinks it to exactly
    ''' the number of entries it produced.
    ''' </summary>
    Public pagesarray() As String
    ''' <summary>
    ''' Message for the closing window; it stays unset when ERR= has switched messages off, although
    ''' excode is still set in that case.
    ''' </summary>
    Public errstring As String
    ''' <summary>
    ''' Result code: 0 by default and after a print, the nonzero result of the tiff run or merge, or
    ''' 1001 to 1006 for command errors.
    ''' </summary>
    Public excode As Integer
#End Region

    ''' <summary>
    ''' Joins every argument after the executable path with single spaces, so the quoting and
    ''' repeated blanks of the original command line are lost before run parses it. With no
    ''' arguments, or only blank ones, the program ends without showing any window.
    ''' </summary>
    Public Sub main()
        Dim pos As Integer
        Application.EnableVisualStyles()
        Application.DoEvents()
        Dim commands As String = ""
        For Each arg As String In System.Environment.GetCommandLineArgs()
            ' pos counts the arguments; index 0 is the program itself and is skipped.
            If pos > 0 Then commands = commands & arg & " "
            pos = pos + 1
        Next

        If commands <> "" Then
            commands = commands.Trim
            If commands <> "" Then
                run(commands)
            Else
                End
            End If
        Else
            End
        End If
    End Sub

    ''' <summary>
    ''' Parses "TAG=value" commands separated by "|", fills the tiff settings, then runs either a
    ''' merge or the normal batch job and returns its code. Every path shows the closing window
    ''' once. Syntax errors set excode and errstring and return -1.
    ''' </summary>
    Public Function run(ByVal cmd As String) As Integer
        ' One TiffDLL instance collects the settings from all commands and finally performs the
        ' merge or the run.
        Dim tiff As New TiffDLL()
        cmd = cmd.Trim
        Dim cc() As String
        Dim commandline() As String
        Dim merging As Boolean
        Dim purposeline As String = ""
        Dim pr As Integer 'pos command string
        Dim pat As Integer ' position tag in command string
        Dim s As String ' help variable
        Dim lastfolder As String ' folder of the last full path in a file list
        Dim formatname As String
        Dim licensestring As String


        ' Parse sngle or multiple commands
        If cmd.EndsWith("|") Then
            ' Trailing pipes are removed first, because an empty last command would otherwise
            ' reuse the previous tag with an empty value; for example, 'FILE=a.tif|' would then
            ' fail with 1001.
            Do While cmd.EndsWith("|")
                cmd = cmd.Substring(0, cmd.Length - 1)
            Loop
        End If
        ' Commands are split on '|' with no escaping, so no value can contain a pipe.
        commandline = cmd.Split("|") ' split into commands
        merging = False

        ' The log path is set before any command is parsed; LOGOFF= can still switch logging off
        ' afterwards.
        tiff.init.ErrorLogfile = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "TiffDLL200", "errorlog.txt")
        Try
            For pr = 0 To commandline.GetUpperBound(0)
                Dim cmdl As String = commandline(pr).Trim
                ' The tag is everything up to and including the first '=', so a value may itself
                ' contain '='. A command with no '=', or one that starts with '=', keeps
                ' purposeline from the previous command, and its whole text becomes that tag's
                ' value. Before any tag has been seen, such text is ignored.
                pat = cmdl.IndexOf("=")
                If pat > 0 Then
                    purposeline = cmdl.Substring(0, pat + 1)
                    commandline(pr) = cmdl.Substring(pat + 1)
                End If

                If purposeline <> "" Then
                    '**** Analyze first part of function string: purpose=
                    Select Case purposeline
                        '********************** General tags functions *********************
                        Case "ERR="
                            ' The on/off tags can only switch their option on; any other value,
                            ' including an empty one, leaves the default untouched.
                            s = commandline(pr).Trim.ToUpper
                            If s = "OFF" Or s = "NO" Or s = "0" Then
                                tiff.init.ErrorMessage_off = True
                            End If
                        Case "LOGOFF="
                            s = commandline(pr).Trim.ToUpper
                            If s = "YES" Or s = "TRUE" Or s = "1" Then
                                tiff.init.Errorlog_off = True
                            End If
                        Case "OW="
                            s = commandline(pr).Trim.ToUpper
                            If s = "YES" Or s = "TRUE" Or s = "1" Then
                                tiff.init.OverwriteFile = True
                            End If
                        Case "MERGEFILES="
                            ' The two extra semicolons make cc(1) and cc(2) always exist.
                            ' 'out.tif;a.tif,b.tif' gives cc = {out.tif, a.tif,b.tif, "", ""}.
                            ' 'out.tif;a.tif;b.tif' puts b.tif in cc(2), and the list is rejected
                            ' below.
                            commandline(pr) &= ";;"
                            cc = commandline(pr).Split(";")
                            tiff.op.Merge.File_out = cc(0)
                            s = ""
                            lastfolder = ""
                            Dim mf As Integer = 0
                            ' Each comma-separated entry fills the next Mergefiles slot, starting
                            ' at 0; blank entries are stored too, just without path completion.
                            For Each s In cc(1).Split(",")
                                If s.Trim <> "" Then
                                    ' A name that is not rooted takes the folder of the last
                                    ' full path seen. For "/in/a.tif,b.tif" (on Windows
                                    ' "C:\in\a.tif,b.tif"), b.tif becomes "/in/b.tif". Until a
                                    ' full path appears lastfolder is empty, so a bare name
                                    ' becomes "/name".
                                    If System.IO.Path.IsPathRooted(s) Then
                                        lastfolder = System.IO.Path.GetDirectoryName(s)
                                    Else
                                        s = lastfolder & System.IO.Path.DirectorySeparatorChar & s
                                    End If
                                End If
                                tiff.Mergefiles(mf) = s
                                mf += 1
                            Next
                            ' The check runs after the entries are already stored in Mergefiles,
                            ' so a rejected list still leaves them set.
                            If cc(2) <> "" Then
                                ' error in syntax, wrong separator in file list (comma must be used)
                                excode = 1006
                                If tiff.init.ErrorMessage_off = False Then errstring = "Syntax error: Separate the merge files with a comma"
                                closingprogram()
                                Return -1
                            End If
                            ' Selects tiff.merge instead of tiff.run at the end; commands after
                            ' this one are still parsed and applied.
                            merging = True

                        Case "MERGEFOLDER="
                            ' The value is folder;filter;output file, and thanks to the padding
                            ' any missing part becomes an empty string.
                            commandline(pr) &= ";;"
                            cc = commandline(pr).Split(";")
                            tiff.op.Merge.Directory_in = cc(0)
                            tiff.op.Merge.Directory_Filter = cc(1)
                            tiff.op.Merge.File_out = cc(2)

                            merging = True
                            '********************** Annotation functions *********************
                        Case "TEXT="
                            ' With a semicolon, the part before it is a location number and the
                            ' rest is the text. The split happens at most once, so the text may
                            ' contain more semicolons: '3;a;b' gives location 3 and text 'a;b'.
                            If commandline(pr).IndexOf(";") <> -1 Then
                                cc = commandline(pr).Split(";", 2, StringSplitOptions.None)
                                tiff.op.Annotation.FixedLocation = CInt(Val(cc(0)))
                                tiff.op.Annotation.Text = cc(1)
                            Else
                                tiff.op.Annotation.Text = commandline(pr)
                            End If

                        Case "TEXTOPS="
                            Dim idfont As Integer = 0
                            Dim idcolor As Integer = 0
                            Dim csize As Integer = 11

                            ' The fields are x;y;font;size;color;alignment; the padding guarantees
                            ' six entries, and Val reads a missing number as 0.
                            commandline(pr) &= ";;;;;"
                            cc = commandline(pr).Split(";")

                            tiff.op.Annotation.Location.X = Val(cc(0))
                            tiff.op.Annotation.Location.Y = Val(cc(1))
                            idfont = CInt(Val(cc(2)))
                            csize = CInt(Val(cc(3)))
                            idcolor = CInt(Val(cc(4)))
                            tiff.op.Annotation.Alignment = CInt(Val(cc(5)))

                            ' A size of 0, from a missing or non-numeric field, falls back to 11.
                            If csize = 0 Then csize = 11
                            ' In the font code, the tens digit picks the style (0 regular, 1 bold,
                            ' 2 italic, 3 underline) and the units digit picks the family (0 Times
                            ' New Roman, 1 Courier New, 2 Arial). For example, 21 is Courier New
                            ' italic. Any other code leaves the font unchanged.
                            Select Case idfont
                                Case 0
                                    tiff.op.Annotation.Font = New Font("Times New Roman", csize, FontStyle.Regular)
                                Case 1
                                    tiff.op.Annotation.Font = New Font("Courier New", csize, FontStyle.Regular)
                                Case 2
                                    tiff.op.Annotation.Font = New Font("Arial", csize, FontStyle.Regular)

                                Case 10
                                    tiff.op.Annotation.Font = New Font("Times New Roman", csize, FontStyle.Bold)
                                Case 11
                                    tiff.op.Annotation.Font = New Font("Courier New", csize, FontStyle.Bold)
                                Case 12
                                    tiff.op.Annotation.Font = New Font("Arial", csize, FontStyle.Bold)

                                Case 20
                                    tiff.op.Annotation.Font = New Font("Times New Roman", csize, FontStyle.Italic)
                                Case 21
                                    tiff.op.Annotation.Font = New Font("Courier New", csize, FontStyle.Italic)
                                Case 22
                                    tiff.op.Annotation.Font = New Font("Arial", csize, FontStyle.Italic)

                                Case 30
                                    tiff.op.Annotation.Font = New Font("Times New Roman", csize, FontStyle.Underline)
                                Case 31
                                    tiff.op.Annotation.Font = New Font("Courier New", csize, FontStyle.Underline)
                                Case 32
                                    tiff.op.Annotation.Font = New Font("Arial", csize, FontStyle.Underline)
                            End Select

                            ' Codes 1 to 4 pick red, green, blue or white; anything else,
                            ' including 0 or a missing value, gives black.
                            Select Case idcolor
                                Case 1
                                    tiff.op.Annotation.ColorText = Color.Red
                                Case 2
                                    tiff.op.Annotation.ColorText = Color.Green
                                Case 3
                                    tiff.op.Annotation.ColorText = Color.Blue
                                Case 4
                                    tiff.op.Annotation.ColorText = Color.White
                                Case Else
                                    tiff.op.Annotation.ColorText = Color.Black
                            End Select

                            '********************** Image transformation tags *********************
                        Case "SIZE=", "SZ="
                            ' The fields are width;height;adjust;relative;pixels. The padding
                            ' keeps cc(0) through cc(4) present, and Val reads an empty entry or
                            ' the appended ')' as 0. For example, '50;50;0;1' gives 50 by 50,
                            ' relative.
                            commandline(pr) &= ";;;;)"
                            cc = commandline(pr).Split(";")
                            tiff.op.Resize.SizeF.Width = Val(cc(0))
                            tiff.op.Resize.SizeF.Height = Val(cc(1))
                            ' These flags can only be switched on; a 0 or missing flag leaves the
                            ' library default.
                            If Val(cc(2)) <> 0 Then tiff.op.Resize.AdjustResolution = True
                            If Val(cc(3)) <> 0 Then tiff.op.Resize.Relative = True
                            If Val(cc(4)) <> 0 Then tiff.op.Resize.asPixels = True

                        Case "RES="
                            ' The fields are horizontal;vertical;resample;parity, padded the same
                            ' way as SIZE=.
                            commandline(pr) &= ";;;)"
                            cc = commandline(pr).Split(";")
                            tiff.op.Resolution.Horizontal = CInt(Val(cc(0)))
                            tiff.op.Resolution.Vertical = CInt(Val(cc(1)))
                            If Val(cc(2)) <> 0 Then tiff.op.Resolution.Resample = True
                            tiff.op.Resolution.Parity = CInt(Val(cc(3)))
                        Case "ROTATE="
                            ' Only a positive angle is passed on; a value of 0, a negative value
                            ' or text leaves the rotation unset.
                            If Val(commandline(pr)) > 0 Then tiff.op.Rotation = CInt(Val(commandline(pr)))

                        Case "CANVAS="
                            commandline(pr) &= ";;;;)"
                            cc = commandline(pr).Split(";")
                            tiff.op.Canvas.SizeF.Width = Val(cc(0))
                            tiff.op.Canvas.SizeF.Height = Val(cc(1))
                            ' Alignment is passed only when it is nonzero, so 0 keeps the
                            ' library's own default.
                            If Val(cc(2)) <> 0 Then tiff.op.Canvas.Alignment = CInt(Val(cc(2)))
                            If Val(cc(3)) <> 0 Then tiff.op.Canvas.Relative = True
                            If Val(cc(4)) <> 0 Then tiff.op.Canvas.asPixels = True


                        Case "SHIFT="
                            commandline(pr) &= ";)"
                            cc = commandline(pr).Split(";")
                            tiff.op.Shift.PointF.X = Val(cc(0))
                            tiff.op.Shift.PointF.Y = Val(cc(1))

                        Case "BORDER="
                            commandline(pr) &= ";;;)"
                            cc = commandline(pr).Split(";")
                            ' The four values are left;top;right;bottom.
                            tiff.op.Borders.Left = Val(cc(0))
                            tiff.op.Borders.Top = Val(cc(1))
                            tiff.op.Borders.Right = Val(cc(2))
                            tiff.op.Borders.Bottom = Val(cc(3))

                        Case "DESKEW="
                            s = commandline(pr).Trim.ToUpper
                            If s = "YES" Or s = "TRUE" Or s = "1" Then
                                tiff.op.Deskew = True
                            End If

                        Case "CROP="
                            commandline(pr) &= ";;;)"
                            cc = commandline(pr).Split(";")
                            tiff.op.Crop.RectangleF.X = Val(cc(0))
                            tiff.op.Crop.RectangleF.Y = Val(cc(1))
                            tiff.op.Crop.RectangleF.Width = Val(cc(2))
                            tiff.op.Crop.RectangleF.Height = Val(cc(3))

                        Case "HIGH="
                            Dim idcolor As Integer = 0
                            commandline(pr) &= ";;;;)"
                            cc = commandline(pr).Split(";")
                            tiff.op.Highlight.RectangleF.X = Val(cc(0))
                            tiff.op.Highlight.RectangleF.Y = Val(cc(1))
                            tiff.op.Highlight.RectangleF.Width = Val(cc(2))
                            tiff.op.Highlight.RectangleF.Height = Val(cc(3))
                            idcolor = CInt(Val(cc(4)))
                            ' Code 1 gives orange, 2 light blue, 3 light green, and anything else
                            ' yellow.
                            Select Case idcolor
                                Case 1
                                    tiff.op.Highlight.Color = Color.Orange
                                Case 2
                                    tiff.op.Highlight.Color = Color.LightBlue
                                Case 3
                                    tiff.op.Highlight.Color = Color.LightGreen
                                Case Else
                                    tiff.op.Highlight.Color = Color.Yellow
                            End Select
                        Case "REDACT="
                            Dim idcolor As Integer = 0
                            commandline(pr) &= ";;;;)"
                            cc = commandline(pr).Split(";")
                            tiff.op.Redaction.RectangleF.X = Val(cc(0))
                            tiff.op.Redaction.RectangleF.Y = Val(cc(1))
                            tiff.op.Redaction.RectangleF.Width = Val(cc(2))
                            tiff.op.Redaction.RectangleF.Height = Val(cc(3))
                            idcolor = CInt(Val(cc(4)))
                            ' Codes 1 to 5 give white, blue, green, red or yellow; any other code
                            ' gives black.
                            Select Case idcolor
                                Case 1
                                    tiff.op.Redaction.OtherColor = Color.White
                                Case 2
                                    tiff.op.Redaction.OtherColor = Color.Blue
                                Case 3
                                    tiff.op.Redaction.OtherColor = Color.Green
                                Case 4
                                    tiff.op.Redaction.OtherColor = Color.Red
                                Case 5
                                    tiff.op.Redaction.OtherColor = Color.Yellow
                                Case Else
                                    tiff.op.Redaction.OtherColor = Color.Black
                            End Select

                        Case "FLIP="
                            If Val(commandline(pr)) > 0 Then tiff.op.Flip = CInt(Val(commandline(pr)))

                            '********************** Framework tags ******************************
                        Case "BITS="
                            ' Numeric format settings are applied only when they are positive; 0
                            ' or text keeps the default.
                            If Val(commandline(pr)) > 0 Then tiff.init.Format.Colordepth = CInt(Val(commandline(pr)))
                        Case "JPEGQ="
                            If Val(commandline(pr)) > 0 Then tiff.init.Format.JPEGQuality = CInt(Val(commandline(pr)))
                        Case "TIFF="
                            If Val(commandline(pr)) > 0 Then tiff.init.Format.TiffCompression = CInt(Val(commandline(pr)))
                        Case "FORMAT="
                            ' A blank FORMAT= keeps the current format, while any unrecognised
                            ' name selects GraphicsFormat.Original.
                            If commandline(pr).Trim <> "" Then
                                formatname = commandline(pr).Trim.ToUpper
                                Select Case formatname
                                    Case "BMP"
                                        tiff.init.Format.Graphicsformat = GraphicsFormat.BMP
                                    Case "GIF"
                                        tiff.init.Format.Graphicsformat = GraphicsFormat.GIF
                                    Case "PNG"
                                        tiff.init.Format.Graphicsformat = GraphicsFormat.PNG
                                    Case "JPG"
                                        tiff.init.Format.Graphicsformat = GraphicsFormat.JPEG
                                    Case "JPEG"
                                        tiff.init.Format.Graphicsformat = GraphicsFormat.JPEG
                                    Case "TIF"
                                        tiff.init.Format.Graphicsformat = GraphicsFormat.TIFF
                                    Case "TIFF"
                                        tiff.init.Format.Graphicsformat = GraphicsFormat.TIFF
                                    Case Else
                                        tiff.init.Format.Graphicsformat = GraphicsFormat.Original
                                End Select
                            End If
                        Case "MET="
                            ' Anything other than CM or INCH, even an empty value, selects pixels.
                            s = commandline(pr).Trim.ToUpper
                            If s = "CM" Then
                                tiff.init.Metrics = InchCentimeter.Centimeter
                            ElseIf s = "INCH" Then
                                tiff.init.Metrics = InchCentimeter.Inch
                            Else
                                tiff.init.Metrics = InchCentimeter.Pixel
                            End If
                            '********************** Watermark and other tags *********************

                        Case "WM="
                            commandline(pr) &= ";;;"
                            cc = commandline(pr).Split(";")
                            tiff.op.Watermark.Text = cc(0)
                            ' Three numbers fold into one type value: 'DRAFT;1;2;3' gives 1*100 +
                            ' 2*10 + 3 = 123. Larger parts overlap, so '1;12;0' gives 220, the
                            ' same as '2;2;0'.
                            tiff.op.Watermark.Type = CInt(Val(cc(1)) * 100 + Val(cc(2)) * 10 + Val(cc(3)))
                        Case "IMAGE="
                            commandline(pr) &= ";;;;;;)"
                            cc = commandline(pr).Split(";")
                            tiff.op.Image.File = cc(0)
                            tiff.op.Image.PointF.X = Val(cc(1))
                            tiff.op.Image.PointF.Y = Val(cc(2))
                            tiff.op.Image.SizeF.Width = Val(cc(3))
                            tiff.op.Image.SizeF.Height = Val(cc(4))
                            ' Opacity is given as a percentage and scaled by 2.55. For example, 50
                            ' gives 127.5, which CInt rounds to the even 128, and 100 gives 255.
                            If Val(cc(5)) > 0 Then tiff.op.Image.Opacity = CInt(Val(cc(5)) * 2.55)
                            If Val(cc(6)) <> 0 Then tiff.op.Image.MakeWhiteTransparent = True

                        Case "INVERT="
                            s = commandline(pr).Trim.ToUpper
                            If s = "YES" Or s = "TRUE" Or s = "1" Then
                                tiff.op.Invert = True
                            End If

                            '********************** Pixel flooding *********************
                        Case "FLOOD="
                            commandline(pr) &= ";;;;;;;)"
                            ' Eight numbers give four points in order; the flood colour is always
                            ' white here.
                            cc = commandline(pr).Split(";")
                            tiff.op.Flooding.Point1.X = Val(cc(0))
                            tiff.op.Flooding.Point1.Y = Val(cc(1))
                            tiff.op.Flooding.Point2.X = Val(cc(2))
                            tiff.op.Flooding.Point2.Y = Val(cc(3))
                            tiff.op.Flooding.Point3.X = Val(cc(4))
                            tiff.op.Flooding.Point3.Y = Val(cc(5))
                            tiff.op.Flooding.Point4.X = Val(cc(6))
                            tiff.op.Flooding.Point4.Y = Val(cc(7))

                            tiff.op.Flooding.FloodColor = Color.White

                            '********************** Batch tags ************************
                        Case "FILE="
                            ' The fields are input;output;pages to include;pages to change;serial
                            ' suffix.
                            commandline(pr) &= ";;;;"
                            cc = commandline(pr).Split(";")
                            ' An empty input name ends the whole run with 1001 before any later
                            ' command is read.
                            If cc(0).Trim = "" Then
                                excode = 1001
                                If tiff.init.ErrorMessage_off = False Then errstring = "Syntax error: Input file name not specified"
                                closingprogram()
                                Return -1
                            End If

                            tiff.init.File_in = cc(0)
                            If cc(1).Trim = "" Then
                                ' With no output name the input is overwritten under its own name,
                                ' taken as given without trimming.
                                tiff.init.File_out = cc(0)
                            Else
                                tiff.init.File_out = cc(1).Trim
                            End If
                            tiff.init.Pages_include = cc(2).Trim
                            tiff.init.Pages_change = cc(3).Trim
                            tiff.init.SerialSuffix = cc(4).Trim

                            '********************** Brightness tag ********************
                        Case "BRIGHT="
                            ' Val decides whether the value is applied, but CSng converts the
                            ' whole text using the current culture. If that conversion fails, the
                            ' outer Catch reports code 1005.
                            If Val(commandline(pr)) > 0 Then tiff.op.Brightness = CSng(commandline(pr))

                            '********************** Printing *********************
                        Case "PRINT="
                            ' The fields are file;pages;printer;orientation;duplex. Printing
                            ' happens right here, so no command after PRINT= is processed, and
                            ' neither run nor merge is called.
                            commandline(pr) &= ";;;;)"
                            cc = commandline(pr).Split(";")
                            ' Loading throws for a missing or unreadable file, and the outer Catch
                            ' turns that into 1005.
                            printimage = New Bitmap(cc(0))
                            oFDimension = New FrameDimension(printimage.FrameDimensionsList(0))
                            nrpages = printimage.GetFrameCount(oFDimension)
                            ' An empty page list means all pages, written as '1-n'.
                            If cc(1).Trim = "" Then cc(1) = "1-" & nrpages
                            If Not createpagearray(cc(1), nrpages) Then
                                excode = 1002
                                If tiff.init.ErrorMessage_off = False Then errstring = "Syntax error: Invalid page list"
                                closingprogram()
                                Return -1
                            End If
                            If cc(2).Trim <> "" Then
                                Form1.PrintDocument1.PrinterSettings.PrinterName = cc(2)
                            End If
                            ' Only '1' or '0' change orientation or duplex; any other value keeps
                            ' the printer's setting.
                            If cc(3).Trim = "1" Then
                                Form1.PrintDocument1.DefaultPageSettings.Landscape = True
                            ElseIf cc(3).Trim = "0" Then
                                Form1.PrintDocument1.DefaultPageSettings.Landscape = False
                            End If
                            If cc(4).Trim = "1" Then
                                Form1.PrintDocument1.PrinterSettings.Duplex = Printing.Duplex.Vertical
                            ElseIf cc(4).Trim = "0" Then
                                Form1.PrintDocument1.PrinterSettings.Duplex = Printing.Duplex.Simplex
                            End If
                            ' Print blocks until the job has been sent, and printimage is disposed
                            ' only after the closing window has been closed.
                            Form1.PrintDocument1.Print()
                            excode = 0
                            closingprogram()
                            printimage.Dispose()
                            printimage = Nothing
                            Return 0

                        Case Else
                            ' An unknown tag with a non-blank value is an error (1004); an unknown
                            ' tag with a blank value is skipped silently.
                            If commandline(pr).Trim <> "" Then
                                If tiff.init.ErrorMessage_off = False Then errstring = "Syntax error: " & purposeline & " is not a recognized function tag."
                                excode = 1004
                                closingprogram()
                                Return -1
                            End If
                    End Select
                End If
            Next

            'license
            Dim licensefilename As String = System.Windows.Forms.Application.StartupPath & "\license.txt"
            ' Only the last line of license.txt in the startup folder counts, because each
            ' ReadLine overwrites licensestring. If that last line is empty, no license code is
            ' set.
            licensestring = ""
            If System.IO.File.Exists(licensefilename) = True Then
                Dim reader As New System.IO.StreamReader(licensefilename)
                Do While reader.Peek <> -1
                    licensestring = reader.ReadLine
                Loop
                reader.Close()
                If licensestring <> "" Then tiff.init.Licensecode = licensestring
            End If
        Catch ex As Exception
            ' Any exception during parsing or license reading ends here with 1005, for example an
            ' unreadable print file or a failed conversion. The message includes the exception
            ' text.
            If tiff.init.ErrorMessage_off = False Then errstring = "Unspecified syntax error: " & ex.Message
            excode = 1005
            closingprogram()
            Return -1
        End Try

        ' direct to the right function

        Dim retval As Integer = 0
        ' A nonzero result from merge or run is copied into excode; a zero result leaves excode as
        ' it was before the window opens.
        If merging = True Then
            retval = tiff.merge()
        Else
            retval = tiff.run()
        End If
        If retval <> 0 Then
            excode = retval
        End If
        closingprogram()
        Return retval
    End Function


    ''' <summary>
    ''' Shows Form1 through Application.Run, which blocks until the window closes, so every caller
    ''' resumes only after that; the function always returns True.
    ''' </summary>
    Public Function closingprogram() As Boolean
        Application.Run(New Form1)
        Return True
    End Function

    ''' <summary>
    ''' Expands a page list such as '1,3-5,E' into pagesarray and returns False for any entry it
    ''' cannot read. Entries are separated by commas; each is a single page or a from-to range, and
    ''' a range may run backwards. E stands for the last page, EE for the one before it, and so on
    ''' up to EEEEE. With 10 pages, '3-5,E-EE' gives 3,4,5,10,9.
    ''' </summary>
    Private Function createpagearray(ByVal str As String, ByVal nrpages As Integer) As Boolean
        Dim arr0() As String
        Dim c As Integer
        Dim arr1() As String
        Dim pb As String

        Dim pi As Integer
        Dim pj As Integer
        Dim nr1 As String
        Dim nr2 As String
        Dim nrr1 As Integer
        Dim nrr2 As Integer

        Try
            ' Upper-casing lets 'e' work like 'E'; an empty list or a document with no pages is
            ' rejected.
            If str <> "" Then str = str.ToUpper Else Return False
            If nrpages < 1 Then Return False

            ' There is room for 100000 entries; a longer expansion overflows the index, and the
            ' Catch turns that into False.
            ReDim pagesarray(99999)
            c = 0
            If str.IndexOf(",") = -1 And str.IndexOf("-") = -1 Then str = str & "-" & str

            arr0 = str.Split(",")
            For Each pb In arr0
                ' A lone page p is read as the range p-p. In 'a-b-c' only a and b are read.
                If pb.IndexOf("-") = -1 Then pb = pb & "-" & pb
                arr1 = pb.Split("-")
                Try
                    nr1 = arr1(0).Trim
                    nr2 = arr1(1).Trim
                    ' An empty side, as in '5-' or an empty entry between two commas, rejects the
                    ' whole list.
                    If nr1 = "" Or nr2 = "" Then Return False
                Catch ex As Exception
                    Return False
                End Try

                ' E names count back from the last page. With 3 pages, EEEE gives 0, which the
                ' lower-bound check below rejects. Any other text containing E, such as '1E2', is
                ' rejected.
                If nr1.IndexOf("E") > -1 Then
                    If nr1 = "E" Then
                        ' The page number is stored back into the string variable, which Option
                        ' Strict Off allows, and Val reads it again below.
                        nr1 = nrpages
                    ElseIf nr1 = "EE" Then
                        nr1 = nrpages - 1
                    ElseIf nr1 = "EEE" Then
                        nr1 = nrpages - 2
                    ElseIf nr1 = "EEEE" Then
                        nr1 = nrpages - 3
                    ElseIf nr1 = "EEEEE" Then
                        nr1 = nrpages - 4
                    Else
                        Return False
                    End If
                End If

                If nr2.IndexOf("E") > -1 Then
                    If nr2 = "E" Then
                        nr2 = nrpages
                    ElseIf nr2 = "EE" Then
                        nr2 = nrpages - 1
                    ElseIf nr2 = "EEE" Then
                        nr2 = nrpages - 2
                    ElseIf nr2 = "EEEE" Then
                        nr2 = nrpages - 3
                    ElseIf nr2 = "EEEEE" Then
                        nr2 = nrpages - 4
                    Else
                        Return False
                    End If
                End If


                ' Val reads only the leading number, so 'x' gives 0 and is rejected, while '2.6'
                ' becomes 3 after CInt.
                nrr1 = CInt(Val(nr1))
                nrr2 = CInt(Val(nr2))
                If nrr1 < 1 Then Return False
                If nrr2 < 1 Then Return False
                ' Numbers past the end are clamped, not rejected: with 10 pages, '8-20' gives
                ' 8,9,10.
                If nrr1 > nrpages Then nrr1 = nrpages
                If nrr2 > nrpages Then nrr2 = nrpages

                If nrr1 = nrr2 Then
                    pagesarray(c) = nrr1
                    c = c + 1
                ElseIf nrr2 > nrr1 Then
                    For pi = nrr1 To nrr2 Step +1
                        pagesarray(c) = pi
                        c = c + 1
                    Next
                ElseIf nrr2 < nrr1 Then
                    ' A descending range lists pages in reverse order; for example, '5-3' gives
                    ' 5,4,3.
                    For pj = nrr1 To nrr2 Step -1
                        pagesarray(c) = pj
                        c = c + 1
                    Next
                End If
            Next
            ' Trims the array to the c entries written. c is at least 1 here, because every entry
            ' that gets this far adds at least one page.
            ReDim Preserve pagesarray(0 To c - 1)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


End Module
