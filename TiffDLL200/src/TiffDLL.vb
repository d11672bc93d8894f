' Converts and edits raster images page by page with GDI+, and uses WPF imaging for some decoding
' and bilevel encoding. run copies the input twice to a temp folder and takes each page from imgx
' or from a WPF TiffBitmapDecoder. It applies the options that checkifoptions enabled to the
' shared img and g, then writes through savesingle or savemultipageTiff, which let initiate_save
' choose compression and convert depth. merge appends every page of several files to one temporary
' TIFF and then copies it out. Page state (img, g, bits, minbits, xres, yres, rebuilt) lives in
' fields, so call order matters: checksyscompatibility must run before saves, and errorhandling
' disposes the shared objects.
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Windows.Media.Imaging

Public Class TiffDLL
    ''' <summary>
    ''' Frame dimension taken from the first entry of imgx.FrameDimensionsList. GetFrameCount and
    ''' SelectActiveFrame both use it, so it has to be reset whenever imgx is reloaded, as run does
    ''' once and merge does for each file.
    ''' </summary>
    Private oFDimension As FrameDimension
    Private codec_info As ImageCodecInfo
    ''' <summary>
    ''' TIFF encoder found by scanning GetImageEncoders for the MIME type image/tiff; the scan keeps
    ''' the last match. checksyscompatibility, the option path of run and merge all fill it, and
    ''' every TIFF Save with explicit parameters passes it.
    ''' </summary>
    Private codecinfo As ImageCodecInfo
    ''' <summary>
    ''' SaveFlag encoder. Its values MultiFrame, FrameDimensionPage and Flush open, extend and close
    ''' a multi-page TIFF.
    ''' </summary>
    Private encSave As New Encoder(Encoder.SaveFlag.Guid)
    Private encCompress As New Encoder(Encoder.Compression.Guid)
    ''' <summary>
    ''' Slot 0 holds the FrameDimensionPage flag and slot 1 holds the compression of the page being
    ''' appended. Both are rewritten before each SaveAdd.
    ''' </summary>
    Private encParamsAddFrame As New EncoderParameters(2)
    ''' <summary>
    ''' Single Flush parameter passed to SaveAdd to finish a multi-page file. It is used after the
    ''' last page and also after a failed append.
    ''' </summary>
    Private encParamsCloseFrame As New EncoderParameters(1)
    ''' <summary>
    ''' Slot 0 holds the first page's compression and slot 1 the MultiFrame flag. run and merge
    ''' create it anew before their page loops, so savemultipageTiff only works after one of them
    ''' has set it up.
    ''' </summary>
    Private encParamsMulti As EncoderParameters
    ''' <summary>
    ''' One compression parameter for single-page TIFF saves. checksyscompatibility replaces the
    ''' whole object, and each save overwrites slot 0 before use.
    ''' </summary>
    Private eps As New EncoderParameters(1)
    ''' <summary>
    ''' info receives the page count, the unit name and the last error text; init carries file
    ''' names, output format and page selection; op carries the editing options. run and the options
    ''' read all three and write some values back into them.
    ''' </summary>
    Public info As Imageinfo
    Public op As specifications
    Public init As Initiate
    ''' <summary>
    ''' Entries for annotation_multi, which visits all 101 indices. Only a non-empty entry 0
    ''' switches the feature on in checkifoptions.
    ''' </summary>
    Public Specs(100) As String
    ''' <summary>
    ''' Input list for merge. merge shrinks it with ReDim Preserve to the used length, and on a
    ''' failed page save it reallocates it to 5001 empty slots, so callers need to refill it before
    ''' every merge.
    ''' </summary>
    Public Mergefiles(32002) As String
    ''' <summary>
    ''' When True, run shows a message box and forces syscompatible to False. This makes
    ''' convertto1bit_preWin7 and the LZW fallback for multi-bit CCITT pages apply on any system.
    ''' </summary>
    Public xptest As Boolean = False
    ''' <summary>
    ''' GDI and user32 imports used by flood (ExtFloodFill with a solid brush on a memory DC) and by
    ''' convertto8bit (DC creation, DIB section and BitBlt).
    ''' </summary>
    Public Declare Function ExtFloodFill Lib "gdi32.dll" (ByVal hDC As Integer, ByVal x As Integer, ByVal y As Integer, ByVal crColor As Integer, ByVal wFillType As Integer) As Integer
    Public Declare Function CreateSolidBrush Lib "gdi32.dll" (ByVal crColor As Integer) As IntPtr
    Public Declare Function DeleteObject _
    Lib "gdi32.dll" (ByVal hObject As IntPtr) As Boolean
    Public Declare Function GetDC Lib "user32.dll" (ByVal hwnd As IntPtr) As IntPtr
    Public Declare Function CreateCompatibleDC Lib "gdi32.dll" (ByVal hdc As IntPtr) As IntPtr
    Public Declare Function ReleaseDC Lib "user32.dll" (ByVal hwnd As IntPtr, ByVal hdc As IntPtr) As Integer
    Public Declare Function DeleteDC Lib "gdi32.dll" (ByVal hdc As IntPtr) As Integer
    Public Declare Function SelectObject Lib "gdi32.dll" (ByVal hdc As IntPtr, ByVal hgdiobj As IntPtr) As IntPtr
    Public Declare Function BitBlt Lib "gdi32.dll" (ByVal hdcDst As IntPtr, ByVal xDst As Integer, ByVal yDst As Integer, ByVal w As Integer, ByVal h As Integer, ByVal hdcSrc As IntPtr, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal rop As Integer) As Integer


    ''' <summary>
    ''' Standard BitBlt raster operation that copies source pixels unchanged; convertto8bit uses it
    ''' when blitting into the 8-bit DIB section.
    ''' </summary>
    Private Shared SRCCOPY As Integer = &HCC0020
    ''' <summary>
    ''' BI_RGB marks the DIB as uncompressed, and DIB_RGB_COLORS tells CreateDIBSection that the
    ''' colour table holds RGB values rather than palette indices.
    ''' </summary>
    Private Shared BI_RGB As UInteger = 0
    Private Shared DIB_RGB_COLORS As UInteger = 0
    Private Declare Function CreateDIBSection Lib "gdi32.dll" (ByVal hdc As IntPtr, ByRef bmi As BITMAPINFO, ByVal Usage As UInteger, ByRef bits As IntPtr, ByVal hSection As IntPtr, ByVal dwOffset As UInteger) As IntPtr
    ''' <summary>
    ''' Win32 bitmap header fields in declaration order, followed by a 256-entry colour table. The
    ''' sequential layout and fixed array size let it be passed ByRef to CreateDIBSection, and cols
    ''' must hold 256 elements before that call.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Public Structure BITMAPINFO
        Dim biSize As UInteger
        Dim biWidth As Integer
        Dim biHeight As Integer
        Dim biPlanes As Short
        Dim biBitCount As Short
        Dim biCompression As UInteger
        Dim biSizeImage As UInteger
        Dim biXPelsPerMeter As Integer
        Dim biYPelsPerMeter As Integer
        Dim biClrUsed As UInteger
        Dim biClrImportant As UInteger
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256)> Dim cols() As UInteger
    End Structure

    ''' <summary>
    ''' 1-based page numbers in output order, filled by createpagearray and trimmed to its length.
    ''' Duplicates and descending runs are kept, so one page can be written more than once.
    ''' </summary>
    Dim pagesarray(99999) As Integer
    ''' <summary>
    ''' 1-based pages that receive options, filled by createpagearray_options. Only membership is
    ''' tested, through Array.IndexOf, and the initial 100000 zeros never match because page numbers
    ''' start at 1.
    ''' </summary>
    Dim pagesarray_options(99999) As Integer
    Dim img_source As Bitmap
    ''' <summary>
    ''' 1-based number of the page in progress. It is 0 before the page loop, which makes
    ''' errorhandling leave the page out of the message, and it is the value inserted for [*p] in
    ''' annotations.
    ''' </summary>
    Dim currentpage As Integer
    Dim icompression As Integer
    ''' <summary>
    ''' Extra text that errorhandling appends on a new line of the message. run clears it first so
    ''' text from a previous call is not carried into a new error.
    ''' </summary>
    Dim errordetail As String
    ''' <summary>
    ''' Target depth and compression read by initiate_save. run resets both to UseDefault for every
    ''' page and copies init.Format into them only for pages whose options run, so all other pages
    ''' get the automatic choice.
    ''' </summary>
    Dim coldepth As Colordepth = Colordepth.UseDefault
    Dim tiffcompr As TiffCompression = TiffCompression.UseDefault
    ''' <summary>
    ''' Graphics bound to img. It is created only for pages of 24 bits or more, because GDI+ cannot
    ''' create a Graphics on an indexed format, and it has to be disposed and recreated whenever img
    ''' is replaced.
    ''' </summary>
    Dim g As Drawing.Graphics
    ''' <summary>
    ''' Bits per pixel of img. It is refreshed on load and by every conversion, and initiate_save
    ''' and both save methods decide on it.
    ''' </summary>
    Dim bits As Integer
    ''' <summary>
    ''' Divisor that turns option values into inches: 1 for inches and 2.54 for centimetres. A value
    ''' v becomes v × resolution / metric pixels, so 2 cm at 300 dpi gives 2 × 300 / 2.54 ≈ 236 px.
    ''' </summary>
    Dim metric As Double = 1
    ''' <summary>
    ''' Lowest depth that still keeps what the options drew. It starts at the page depth, with 4
    ''' counted as 8, and options raise it with Math.Max: to 8 for a coloured stamp, or to 4 for
    ''' grey. initiate_save converts img down to it when neither depth nor compression is requested.
    ''' </summary>
    Dim minbits As Integer = 1
    ''' <summary>
    ''' True once convertTo24bit has made the 24-bit copy of the current page, so later option calls
    ''' reuse that copy. run resets it for each page and before annotations, and rotate resets it
    ''' too, which forces a fresh copy with a new g.
    ''' </summary>
    Dim rebuilt As Boolean = False
    ''' <summary>
    ''' True when the pages of the current source come from TiffDecoder rather than from
    ''' SelectActiveFrame on imgx.
    ''' </summary>
    Dim TiffdecoderON As Boolean = False
    Dim runoption As Boolean = False
    ''' <summary>
    ''' Result of the CCITT test save in checksyscompatibility. When it is False, multi-bit pages
    ''' are thresholded by convertto1bit_preWin7, and a CCITT choice on a multi-bit image is
    ''' downgraded to LZW.
    ''' </summary>
    Dim syscompatible As Boolean = True
    ''' <summary>
    ''' Image for the insert option. checkifoptions opens it once, imageinsert draws it on every
    ''' selected page, and errorhandling disposes it.
    ''' </summary>
    Dim bmp_insert As Bitmap
    ''' <summary>
    ''' 1×1 bitmap and its Graphics, used only for MeasureString in annotation.
    ''' </summary>
    Dim bmp_textmeasure As Bitmap
    Dim g_textmeasure As Drawing.Graphics
    ''' <summary>
    ''' Current page. Each option either replaces it or draws into it, and the save methods read it.
    ''' </summary>
    Dim img As Bitmap
    ''' <summary>
    ''' GDI+ image over the first temp copy, which it keeps open. It supplies frames when the WPF
    ''' decoder is off, and in the single-page no-option case it is saved directly.
    ''' </summary>
    Dim imgx As Bitmap
    ''' <summary>
    ''' Temp copies of the input. Both names share one tick stamp, and errorhandling deletes both.
    ''' </summary>
    Dim tempsourcefile As String = ""
    Dim tempsourcefile2 As String = ""
    ''' <summary>
    ''' 1-based count of the pages written in the current loop; the serial suffix of each output
    ''' name is computed from it.
    ''' </summary>
    Dim internalcounter As Integer = 0
    ''' <summary>
    ''' Size and resolution of img as cached by the current step. Resolution is stored as whole
    ''' numbers, so a 299.99 dpi page is handled as 300 dpi.
    ''' </summary>
    Dim imgwidth As Integer
    Dim imgheight As Integer
    Dim xres As Integer
    Dim yres As Integer
    ''' <summary>
    ''' Clone of the first page that owns the open multi-page TIFF; later pages are appended through
    ''' SaveAdd on it. It is disposed at the start of run, at the end of merge and by errorhandling.
    ''' </summary>
    Dim bmpmultipage As Bitmap
    ''' <summary>
    ''' Option switches. checkifoptions resets them and sets them from op and Specs, and run tests
    ''' them in its fixed option order.
    ''' </summary>
    Dim _annotation As Boolean = False
    Dim _annotation_multi As Boolean = False
    Dim _watermark As Boolean = False
    Dim _image As Boolean = False
    Dim _resolution As Boolean = False
    Dim _resize As Boolean = False
    Dim _shift As Boolean = False
    Dim _rotation As Boolean = False
    Dim _highlight As Boolean = False
    Dim _redaction As Boolean = False
    Dim _canvas As Boolean = False
    Dim _flood As Boolean = False
    Dim _borders As Boolean = False
    Dim _crop As Boolean = False
    Dim _tag As Boolean = False
    Dim _flip As Boolean = False
    Dim _invert As Boolean = False
    Dim _deskew As Boolean = False
    Dim _brightness As Boolean = False
    Dim winversion7 As Boolean = False
    ''' <summary>
    ''' True when pages go through the option path with initiate_save. run clears it;
    ''' checkifoptions, a requested depth or compression, and TIF output without serial names set
    ''' it.
    ''' </summary>
    Dim hasoptions As Boolean = False
    ''' <summary>
    ''' Set by checklicense and read only in the one-in-forty check inside run.
    ''' </summary>
    Dim demoversion As Boolean = False
    Dim icounter As Integer = 0
    ''' <summary>
    ''' WPF decoder over the second temp copy. With BitmapCacheOption.None it reads frames from
    ''' bitmapStream on demand, so the stream stays open until the page loop ends.
    ''' </summary>
    Private TiffDecoder As TiffBitmapDecoder
    Private bitmapStream As FileStream

    ''' <summary>
    ''' Converts init.File_in into init.File_out and applies the op options. Returns 0, including in
    ''' demo mode, or a negative code: -1 missing input or output, -2 serial spec, -3 page list, -4
    ''' extension/format clash, -5 page open, -6 temp name taken, -7 unreadable input or overwrite
    ''' refused, -8 PDF, -9 log path, -10 read-only input, -11 page conversion, -19 insert image,
    ''' -21 to -39 the failing option, -51/-52 save, -99 anything else with the stage letter in stage.
    ''' The message is left in info.lasterror.
    ''' </summary>
    Public Function run() As Integer
        ' Letter of the last stage reached. It is appended to the -99 message so a general failure
        ' can be located.
        Dim stage As String = "A"
        errordetail = ""
        Dim sweeptempfolder As Boolean = True
        Dim overwritechecked As Boolean = False
        Dim pg As Integer = 0
        Dim saved As Boolean = False
        Dim saveFirstTime As Boolean = False
        Dim savelast As Boolean = False
        Dim k As Long
        ' No page is current yet, so errors raised before the page loop carry no page number.
        currentpage = 0
        Try
            ' Left over from an earlier multi-page run; disposing it releases the earlier output
            ' file.
            If Not bmpmultipage Is Nothing Then
                bmpmultipage.Dispose()
                bmpmultipage = Nothing
            End If
            Try
                ' Only prepares the log folder. A log name without a folder part gives an empty
                ' directory, CreateDirectory throws on it, and the call ends with -9.
                If init.ErrorLogfile <> "" Then
                    Dim logdir As String
                    init.ErrorLogfile = init.ErrorLogfile.Trim
                    Dim fileErr As String = init.ErrorLogfile
                    logdir = System.IO.Path.GetDirectoryName(fileErr)
                    If Not System.IO.Directory.Exists(logdir) Then
                        System.IO.Directory.CreateDirectory(logdir)
                    End If
                End If
            Catch ex As Exception
                errordetail = ex.Message
                errorhandling("Incorrect errorlog specification (9)")
                Return -9
            End Try
            ' The input is checked before the output name, and both failures share -1.
            If Not System.IO.File.Exists(init.File_in) Then
                errorhandling("Source file: " & init.File_in & vbCrLf & "Source file does not exist")
                Return -1
            End If

            If init.File_out = "" Then
                errorhandling("Output file has not been specified")
                Return -1
            End If
            Dim filein As System.IO.FileInfo = My.Computer.FileSystem.GetFileInfo(init.File_in)
            Dim attr As IO.FileAttributes
            attr = filein.Attributes
            ' A read-only input is refused with -10 even though run only copies it.
            If (attr And System.IO.FileAttributes.ReadOnly) > 0 Then
                errordetail = ""
                errorhandling("Input file is Read-only (10)")
                Return -10
            End If
            'Get a unique filename for the temporary file that holds the converted bitmap
            Dim tempfolder As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\ZalroLin\TiffDLL200"
            ' A temp folder setting of 2 characters or fewer is ignored. If the setting is
            ' Nothing, Length throws, the empty Catch swallows it, and the default folder under
            ' application data stays.
            Try
                If init.TemporaryFileFolder.Length > 2 Then tempfolder = init.TemporaryFileFolder
            Catch ex As Exception

            End Try
            If Not System.IO.Directory.Exists(tempfolder) Then System.IO.Directory.CreateDirectory(tempfolder)
            ' Both copies share one tick stamp. If A already exists, run waits 100 ms and takes a
            ' new stamp once, and stage C rejects any clash that remains with -6.
            Dim filetime As String = Now.Ticks.ToString
            tempsourcefile = tempfolder & "\A" & filetime & ".tif"
            tempsourcefile2 = tempfolder & "\B" & filetime & ".tif"
            If System.IO.File.Exists(tempsourcefile) Then
                Thread.Sleep(100)
                filetime = Now.Ticks.ToString
                tempsourcefile = tempfolder & "\A" & filetime & ".tif"
                tempsourcefile2 = tempfolder & "\B" & filetime & ".tif"
            End If
            stage = "B"
            ' The .tif placeholder is swapped for the input's own extension, so input.png becomes
            ' A<ticks>.png.
            tempsourcefile = System.IO.Path.ChangeExtension(tempsourcefile, System.IO.Path.GetExtension(init.File_in))
            tempsourcefile2 = System.IO.Path.ChangeExtension(tempsourcefile2, System.IO.Path.GetExtension(init.File_in))
            ' Releases images left from a previous call before new copies are opened.
            If Not imgx Is Nothing Then
                imgx.Dispose()
                imgx = Nothing
            End If
            If Not img Is Nothing Then
                img.Dispose()
                img = Nothing
            End If
            stage = "C"
            ' A remaining name clash is reported as -6 rather than overwriting a copy made by
            ' another call.
            If System.IO.File.Exists(tempsourcefile) Then
                errordetail = tempsourcefile & "temp file already exists"
                errorhandling("Temp source file (6) ")
                Return -6
            End If
            If System.IO.File.Exists(tempsourcefile2) Then
                errordetail = ""
                errorhandling("Temp source file (6) ")
                Return -6
            End If

            ' Must run before any choice that reads syscompatible, codecinfo or eps.
            checksyscompatibility()

            If xptest Then
                MsgBox("Running in XP test mode")
                syscompatible = False
            End If

            ' Reset so that a decoder from an earlier call is never used for this file.
            TiffdecoderON = False

            Try
                ' Two copies are made because Image.FromFile keeps the first one locked while imgx
                ' lives and the FileStream for the WPF decoder holds the second. The input file
                ' itself is never held open.
                System.IO.File.Copy(init.File_in, tempsourcefile)
                System.IO.File.Copy(init.File_in, tempsourcefile2)
                imgx = Image.FromFile(tempsourcefile)
                oFDimension = New FrameDimension(imgx.FrameDimensionsList(0))
                ' Page count from the first frame dimension; a single-frame format such as PNG
                ' gives 1.
                info.pages = imgx.GetFrameCount(oFDimension)
                ' The WPF decoder is used only for multi-page sources on a compatible system. If
                ' it cannot be built, pages silently come from SelectActiveFrame instead.
                If syscompatible And info.pages > 1 Then
                    Try
                        bitmapStream = New FileStream(tempsourcefile2, FileMode.Open)
                        Dim createOptions As BitmapCreateOptions = BitmapCreateOptions.None
                        Dim cacheOption As BitmapCacheOption = BitmapCacheOption.None
                        TiffDecoder = New TiffBitmapDecoder(bitmapStream, createOptions, cacheOption)
                        TiffdecoderON = True
                    Catch ex As Exception
                        TiffdecoderON = False
                    End Try
                End If
            Catch ex As Exception
                errordetail = ""
                ' Any failure to copy or open the input ends here with -7, the same code as a
                ' refused overwrite.
                errorhandling("Error opening of file; incompatible/unsupported file format (7)")
                Return -7
            End Try

            Dim ext As String
            Dim outformat As String
            outformat = "TIF"
            ' Only the exact extension .TIF skips format detection. .tiff fails this test, and
            ' with no requested format it matches nothing below and ends as TIF as well.
            ext = System.IO.Path.GetExtension(init.File_out).ToUpper()
            If ext <> ".TIF" Then
                If ext = ".PDF" Then
                    errorhandling("No support for PDF.  Use separate utility.")
                    Return -8
                End If
                ' A requested format wins over the extension, tested in the order BMP, PNG, JPG,
                ' GIF. With Unspecified the extension alone decides, so out.png gives PNG and
                ' out.xyz gives TIF.
                If init.Format.Graphicsformat = GraphicsFormat.BMP Or ext = ".BMP" Then
                    outformat = "BMP"
                ElseIf init.Format.Graphicsformat = GraphicsFormat.PNG Or ext = ".PNG" Then
                    outformat = "PNG"
                ElseIf init.Format.Graphicsformat = GraphicsFormat.JPG Or ext = ".JPG" Or ext = ".JPEG" Then
                    outformat = "JPG"
                ElseIf init.Format.Graphicsformat = GraphicsFormat.GIF Or ext = ".GIF" Then
                    outformat = "GIF"
                Else
                    outformat = "TIF"
                End If
            End If

            ' The clash check runs only when a format is requested. Format PNG with out.bmp first
            ' chose BMP above and now fails with -4. A .TIF name never clashes, because that
            ' extension skipped the block above and stays TIF.
            If Not (init.Format.Graphicsformat = GraphicsFormat.Unspecified) Then
                Dim error4 As Boolean = False
                If ext = ".BMP" And Not (init.Format.Graphicsformat = GraphicsFormat.BMP) Then
                    error4 = True
                ElseIf ext = ".PNG" And Not (init.Format.Graphicsformat = GraphicsFormat.PNG) Then
                    error4 = True
                ElseIf ext = ".GIF" And Not (init.Format.Graphicsformat = GraphicsFormat.GIF) Then
                    error4 = True
                ElseIf ext = ".JPG" And Not (init.Format.Graphicsformat = GraphicsFormat.JPG) Then
                    error4 = True
                ElseIf ext = ".JPEG" And Not (init.Format.Graphicsformat = GraphicsFormat.JPG) Then
                    error4 = True
                End If
                If error4 Then
                    errorhandling("Incompatible save file extension name")
                    Return -4
                End If
            End If
            stage = "D"
            hasoptions = False
            ' Resets all option switches and opens the insert image. A returned message means the
            ' insert image is missing or unusable, reported as -19.
            Dim s As String = checkifoptions()
            If s <> "" Then
                errorhandling(s)
                Return -19
            End If
            ' A positive depth or compression request on its own routes pages through
            ' initiate_save.
            If init.Format.TiffCompression > 0 Or init.Format.Colordepth > 0 Then hasoptions = True

            Dim pages_change As Boolean = False
            ' Pages_change limits which pages receive options. An unparsable list returns -3
            ' before any output is written.
            If init.Pages_change <> "" AndAlso init.Pages_change.Trim <> "" Then
                If Not createpagearray_options(init.Pages_change, info.pages) Then
                    errorhandling("Incorrect page specification (3)")
                    Return -3
                End If
                pages_change = True
            End If
            stage = "E"
            Dim first_page As Integer = 0
            Dim last_page As Integer = info.pages - 1
            Dim multipagesetting As Boolean = False
            ' Pages_include replaces the natural order. With 5 pages, "3,1" gives pagesarray {3,
            ' 1} and last_page 1, so loop indices 0 and 1 write page 3 and then page 1.
            If init.Pages_include <> "" AndAlso init.Pages_include.Trim <> "" Then
                If Not createpagearray(init.Pages_include, info.pages) Then
                    errorhandling("Incorrect page specification (3)")
                    Return -3
                End If
                multipagesetting = True
                last_page = pagesarray.GetUpperBound(0)
            End If
            ' Counts selected pages with duplicates included: "1,1,2" gives 3.
            Dim page_count As Integer = last_page - first_page + 1
            stage = "F"
            Dim serialrequired As Boolean = False
            Dim newsuffix As String = ""
            ' The suffix is read as a number behind a leading 1, so "001" gives 1001, plus
            ' internalcounter as it stands before the loop resets it. With internalcounter 0,
            ' "001" yields 1000 and refuses a range of 1000 or more pages. A one-digit suffix such
            ' as "5" yields 14 and is refused outright, and non-digits make CLng throw, which also
            ' returns -2.
            If init.SerialSuffix <> "" Then
                Try
                    If init.SerialSuffix.Trim <> "" Then
                        serialrequired = True
                        Dim iserialtest As Long = CLng("1" & init.SerialSuffix) + internalcounter - 1
                        If last_page - first_page >= iserialtest - 1 Then
                            errorhandling("Incorrect serialization specification")
                            Return -2
                        End If
                        If iserialtest < 100 Then
                            errorhandling("Incorrect serialization specification")
                            Return -2
                        End If
                    End If
                Catch ex As Exception
                    errordetail = ex.Message
                    errorhandling("Incorrect serialization specification (2)")
                    Return -2
                End Try
            End If

            ' Without a serial suffix, a multi-page selection saved as PNG, BMP, GIF or JPG gets
            ' one: "001" below 1000 pages, "0001" below 10000, otherwise "00001", so 250 pages
            ' become name001 to name250. TIF output without a suffix instead forces the option
            ' path, the only path that writes a multi-page TIFF.
            If Not serialrequired Then
                If Not outformat = "TIF" Then
                    If page_count > 1 Then
                        If page_count < 1000 Then
                            init.SerialSuffix = "001"
                        ElseIf page_count < 10000 Then
                            init.SerialSuffix = "0001"
                        Else
                            init.SerialSuffix = "00001"
                        End If
                        serialrequired = True
                    End If

                Else
                    hasoptions = True
                End If

            End If
            stage = "G"

            ' The original name is kept so that each serial name is rebuilt from the base, not
            ' from the previous page's name.
            Dim save_filename_original As String
            Dim save_filename As String
            save_filename = init.File_out
            save_filename_original = save_filename
            'Demo mode 
            Try
                Dim rxy As Integer
                ' About one call in forty draws the value 30 and runs the licence check. In demo
                ' mode it writes <name>_DEMOMESSAGE.png beside the output, waits two seconds and
                ' returns 0 without converting anything. Exceptions here are ignored and
                ' conversion continues.
                Dim rx As System.Random = New System.Random(CInt(DateTime.Now.Ticks Mod 2147483647))
                rxy = rx.Next(0, 40)
                If rxy = 30 Then
                    Call checklicense(init.Licensecode, 29, 43)
                    If demoversion Then
                        Dim bmpmessage As Bitmap
                        Dim demotext As String
                        Dim g_message As Drawing.Graphics
                        bmpmessage = New Bitmap(500, 200, PixelFormat.Format24bppRgb)
                        g_message = Graphics.FromImage(bmpmessage)
                        g_message.Clear(Color.White)
                        demotext = "This is a demo version of the TiffDLL200." & Chr(13) & Chr(10) & "This file is created only in DEMO mode." & Chr(13) & Chr(10) & "The file is created at random 1:40."
                        g_message.DrawString(demotext, New Font("Arial", 12), Brushes.Black, 8, 16)
                        Dim demomessagefile As String = Path.GetDirectoryName(save_filename) & Path.DirectorySeparatorChar & System.IO.Path.GetFileNameWithoutExtension(save_filename) & "_DEMOMESSAGE.png"
                        bmpmessage.Save(demomessagefile, ImageFormat.Png)
                        g_message.Dispose()
                        g_message = Nothing
                        bmpmessage.Dispose()
                        bmpmessage = Nothing
                        Thread.Sleep(2000)
                        Return 0
                    End If
                End If
            Catch ex As Exception

            End Try

            ' A single output name is checked here; serial names are checked per page inside the
            ' loops.
            If Not serialrequired Then
                If System.IO.File.Exists(save_filename) Then
                    If Not init.OverwriteFile Then
                        errorhandling("File already exists. Overwrite not permitted*")
                        Return -7
                    End If
                End If
            End If
            stage = "H"

            'No options set
            'Start no-options set
            If Not hasoptions Then
                ' Fast path for a single-page source with no options: imgx is saved whole without
                ' selecting pages, and TIF uses the encoder's default settings.
                If info.pages < 2 Then
                    Select Case outformat
                        Case "PNG"
                            imgx.Save(save_filename, ImageFormat.Png)
                        Case "BMP"
                            imgx.Save(save_filename, ImageFormat.Bmp)
                        Case "GIF"
                            imgx.Save(save_filename, ImageFormat.Gif)
                        Case "JPG"
                            ' Quality 0 means unset and becomes 70. If no encoder reports
                            ' image/jpeg, ImgCodecInfo stays Nothing, Save throws, and the Catch
                            ' saves with default JPEG settings.
                            Dim jpegquality As Integer
                            jpegquality = init.Format.JPEGQuality
                            If jpegquality = 0 Then jpegquality = 70
                            Try
                                Dim ImgCodecInfo As ImageCodecInfo = Nothing
                                Dim j As Integer
                                Dim CodecInfo As ImageCodecInfo() = ImageCodecInfo.GetImageEncoders
                                For j = 0 To CodecInfo.Length - 1
                                    If CodecInfo(j).MimeType = "image/jpeg" Then
                                        ImgCodecInfo = CodecInfo(j)
                                    End If
                                Next
                                Dim M_enc As System.Drawing.Imaging.Encoder = System.Drawing.Imaging.Encoder.Quality
                                Dim M_params As New EncoderParameters(1)
                                Dim M_param As New EncoderParameter(M_enc, jpegquality)
                                M_params.Param(0) = M_param
                                imgx.Save(save_filename, ImgCodecInfo, M_params)

                            Catch ex As Exception
                                'The JPEG is forced compressed. 
                                'For high quality jpeg use the one in the utility only.
                                imgx.Save(save_filename, ImageFormat.Jpeg)
                            End Try
                        Case Else
                            imgx.Save(save_filename, ImageFormat.Tiff)
                    End Select
                    ' Besides clearing lasterror, this disposes imgx and deletes both temp copies,
                    ' so nothing may touch them afterwards.
                    errorhandling("")
                    Return 0
                End If

                stage = "K"
                '*************  regular multi-page save start  ********************************************************

                internalcounter = 0
                ' No-option multi-page path. Each selected page is written on its own, either as a
                ' serial image file or, for TIF, as a single-page TIFF.
                icounter = 0
                For i As Integer = first_page To last_page
                    If multipagesetting Then
                        ' pagesarray holds 1-based page numbers, while frames are 0-based.
                        pg = pagesarray(i) - 1
                    Else
                        pg = i
                    End If
                    internalcounter += 1
                    icounter += 1
                    currentpage = pg + 1
                    ' With no extension the suffix becomes the extension, so out plus "001" gives
                    ' out.001; otherwise it goes before the extension, so out.png gives
                    ' out001.png. Substring(1) drops the helper 1: on the third page, 1001 + 3 − 1
                    ' = 1003 gives "003".
                    If serialrequired Then
                        If System.IO.Path.GetExtension(save_filename_original) = "" Then
                            k = CLng("1" & init.SerialSuffix) + internalcounter - 1
                            newsuffix = k.ToString.Substring(1)
                            save_filename = System.IO.Path.GetDirectoryName(save_filename_original) & System.IO.Path.DirectorySeparatorChar & System.IO.Path.GetFileNameWithoutExtension(save_filename_original) & "." & newsuffix
                        Else
                            k = CLng("1" & init.SerialSuffix) + internalcounter - 1
                            newsuffix = k.ToString.Substring(1)
                            save_filename = System.IO.Path.GetDirectoryName(save_filename_original) & System.IO.Path.DirectorySeparatorChar & System.IO.Path.GetFileNameWithoutExtension(save_filename_original) & newsuffix & System.IO.Path.GetExtension(save_filename)
                        End If
                        If System.IO.File.Exists(save_filename) Then
                            'If overwrite notallowed then stop
                            If Not init.OverwriteFile Then
                                errorhandling("File already exists. Overwrite not permitted**")
                                Return -7
                            End If
                        End If
                    End If
                    If Not img Is Nothing Then
                        img.Dispose()
                        img = Nothing
                    End If
                    Try
                        If TiffdecoderON Then
                            ' The WPF frame is re-encoded to BMP in memory and loaded into a GDI+
                            ' Bitmap. A Bitmap built from a stream needs that stream for its whole
                            ' lifetime, so bmpstream is not closed here.
                            Dim frame As BitmapFrame = TiffDecoder.Frames(pg)
                            Dim bmpEnc As BitmapEncoder
                            Dim bmpstream As MemoryStream
                            bmpstream = New MemoryStream()
                            bmpEnc = New BmpBitmapEncoder
                            bmpEnc.Frames.Add(BitmapFrame.Create(frame))
                            bmpEnc.Save(bmpstream)
                            img = New Bitmap(bmpstream)
                        Else
                            ' GDI+ path. Selecting a frame changes imgx's active frame, and Clone
                            ' copies only that frame.
                            imgx.SelectActiveFrame(oFDimension, pg)
                            img = imgx.Clone()
                        End If
                    Catch ex As Exception
                        ' A page that cannot be decoded stops the whole call with -11; files
                        ' already written are left in place.
                        errordetail = ex.Message
                        errorhandling("Conversion error (11)")
                        Return -11
                    End Try
                    If Not outformat = "TIF" Then
                        If outformat = "PNG" Or outformat = "BMP" Or outformat = "GIF" Or outformat = "JPG" Then
                            ' Without serial naming this branch sees only one page. An empty
                            ' SerialSuffix then gives CLng("1") + 1 − 1 = 1, whose Substring(1) is
                            ' empty, so the name stays as given.
                            If Not serialrequired Then
                                k = CLng("1" & init.SerialSuffix) + internalcounter - 1
                                newsuffix = k.ToString.Substring(1)
                                save_filename = System.IO.Path.GetDirectoryName(save_filename_original) & System.IO.Path.DirectorySeparatorChar & System.IO.Path.GetFileNameWithoutExtension(save_filename_original) & newsuffix & System.IO.Path.GetExtension(save_filename)
                                If System.IO.File.Exists(save_filename) Then
                                    'If overwrite notallowed then stop
                                    If Not init.OverwriteFile Then
                                        errorhandling("File already exists. Overwrite not permitted**")
                                        Return -7
                                    End If
                                End If
                            End If
                            Select Case outformat
                                Case "PNG"
                                    img.Save(save_filename, ImageFormat.Png)
                                Case "BMP"
                                    img.Save(save_filename, ImageFormat.Bmp)
                                Case "GIF"
                                    img.Save(save_filename, ImageFormat.Gif)
                                Case "JPG"
                                    Dim jpegquality As Integer
                                    jpegquality = init.Format.JPEGQuality
                                    If jpegquality = 0 Then jpegquality = 70
                                    Try
                                        Dim ImgCodecInfo As ImageCodecInfo = Nothing
                                        Dim j As Integer
                                        Dim CodecInfo As ImageCodecInfo() = ImageCodecInfo.GetImageEncoders
                                        For j = 0 To CodecInfo.Length - 1
                                            If CodecInfo(j).MimeType = "image/jpeg" Then
                                                ImgCodecInfo = CodecInfo(j)
                                            End If
                                        Next
                                        Dim M_enc As System.Drawing.Imaging.Encoder = System.Drawing.Imaging.Encoder.Quality
                                        Dim M_params As New EncoderParameters(1)
                                        Dim M_param As New EncoderParameter(M_enc, jpegquality)
                                        M_params.Param(0) = M_param
                                        img.Save(save_filename, ImgCodecInfo, M_params)
                                    Catch ex As Exception
                                        'The JPEG is forced compressed. 
                                        'For high quality jpeg use the one in the utility only.
                                        img.Save(save_filename, ImageFormat.Jpeg)
                                    End Try
                                    ' Only the JPG case disposes img here; the other formats leave
                                    ' it to the disposal at the top of the next page.
                                    If Not img Is Nothing Then
                                        img.Dispose()
                                        img = Nothing
                                    End If
                            End Select
                        End If
                    Else
                        ' Default compression is CCITT G4 for 1-bit pages and LZW otherwise. A
                        ' CCITT request on a page of more than 1 bit falls back to LZW, so a
                        ' 24-bit page with CCITT3 is written with LZW.
                        Dim ibit As Integer = System.Drawing.Image.GetPixelFormatSize(img.PixelFormat)
                        Dim compression As Integer = init.Format.TiffCompression
                        If compression = TiffCompression.UseDefault Then
                            If ibit = 1 Then
                                compression = TiffCompression.CCITT4_Group4_mono
                            Else
                                compression = TiffCompression.LZW_mono_or_color
                            End If
                        ElseIf compression = TiffCompression.CCITT4_Group4_mono Or compression = TiffCompression.CCITT3_Group3_mono Then
                            If ibit > 1 Then compression = TiffCompression.LZW_mono_or_color
                        End If
                        If compression = TiffCompression.Uncompressed Then
                            eps.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Compression, CLng(EncoderValue.CompressionNone))
                        ElseIf compression = TiffCompression.CCITT3_Group3_mono Then
                            eps.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Compression, CLng(EncoderValue.CompressionCCITT3))
                        ElseIf compression = TiffCompression.CCITT4_Group4_mono Then
                            eps.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Compression, CLng(EncoderValue.CompressionCCITT4))
                        Else
                            eps.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Compression, CLng(EncoderValue.CompressionLZW))
                        End If
                        ' Reached only with serial names, since TIF without them always sets
                        ' hasoptions. Each page therefore becomes its own single-page TIFF.
                        ' codecinfo was set by checksyscompatibility.
                        img.Save(save_filename, codecinfo, eps)
                    End If
                Next
                ' errorhandling with an empty message clears lasterror and frees the shared
                ' objects and temp copies.
                errordetail = ""
                errorhandling("")
                If Not bitmapStream Is Nothing Then
                    bitmapStream.Dispose()
                    bitmapStream = Nothing
                End If
                'Try to delete the temp source file
                Try
                    If System.IO.File.Exists(tempsourcefile) Then
                        System.IO.File.Delete(tempsourcefile)
                    End If
                Catch ex As Exception

                End Try
                Try
                    If System.IO.File.Exists(tempsourcefile2) Then
                        System.IO.File.Delete(tempsourcefile2)
                    End If
                Catch ex As Exception

                End Try
                ' sweeptempfolder is always True, so this deletes every file in tempfolder, not
                ' only this call's copies. The temp folder must not hold files that something
                ' else still needs. Files that are locked are skipped quietly.
                If sweeptempfolder Then
                    Dim oldfile As String
                    Dim fileList As String() = System.IO.Directory.GetFiles(tempfolder, "*.*")
                    For Each oldfile In fileList
                        Try
                            System.IO.File.Delete(oldfile)
                        Catch ex As Exception
                        End Try
                    Next
                End If
                Return 0
            End If

            '**************  regular multi-page save end  ************************************************************************************************************************************

            stage = "M"
            ' Sets the unit divisor used by every option and reports the unit name through
            ' info.defaultmetrics.
            If init.Metrics = InchCentimeter.Centimeters Then
                metric = 2.54
                info.defaultmetrics = "Centimeter"
            Else
                metric = 1
                info.defaultmetrics = "Inch"
            End If
            'Parameters for TIFF multi-page save
            encParamsMulti = New EncoderParameters(2)
            ' MultiFrame marks the first save as the start of a multi-page file;
            ' FrameDimensionPage and Flush are then used for appending and closing.
            encParamsMulti.Param(1) = New EncoderParameter(encSave, CLng(EncoderValue.MultiFrame))
            encParamsAddFrame.Param(0) = New EncoderParameter(encSave, CLng(EncoderValue.FrameDimensionPage))
            encParamsCloseFrame.Param(0) = New EncoderParameter(encSave, CLng(EncoderValue.Flush))

            ' Same encoder lookup as in checksyscompatibility; the last image/tiff encoder found
            ' wins.
            Dim cdi As ImageCodecInfo
            Dim ImageCodecInfos() As ImageCodecInfo = ImageCodecInfo.GetImageEncoders
            For Each cdi In ImageCodecInfos
                If cdi.MimeType = "image/tiff" Then
                    codecinfo = cdi
                End If
            Next
            stage = "N"
            ' For a single output file the overwrite test runs once, at the first page; serial
            ' names are tested on every page.
            overwritechecked = False
            internalcounter = 0
            For i As Integer = first_page To last_page
                If multipagesetting Then
                    pg = pagesarray(i) - 1
                Else
                    pg = i
                End If
                internalcounter += 1
                icounter += 1
                currentpage = pg + 1

                ' The previous page's Graphics and bitmap are released before the next page is
                ' loaded.
                If Not g Is Nothing Then
                    g.Dispose()
                    g = Nothing
                End If
                If Not img Is Nothing Then
                    img.Dispose()
                    img = Nothing
                End If
                Try
                    ' Unlike the no-option path, a page the WPF decoder cannot deliver is taken
                    ' from imgx instead of stopping the call.
                    If TiffdecoderON Then
                        Try
                            Dim frame As BitmapFrame = TiffDecoder.Frames(pg)
                            Dim bmpEnc As BitmapEncoder
                            Dim bmpstream As MemoryStream
                            bmpstream = New MemoryStream()
                            bmpEnc = New BmpBitmapEncoder
                            bmpEnc.Frames.Add(BitmapFrame.Create(frame))
                            bmpEnc.Save(bmpstream)
                            img = New Bitmap(bmpstream)
                        Catch ex As Exception
                            imgx.SelectActiveFrame(oFDimension, pg)
                            img = imgx.Clone()
                        End Try

                    Else
                        imgx.SelectActiveFrame(oFDimension, pg)
                        img = imgx.Clone()
                    End If
                Catch ex As Exception
                    errordetail = ex.Message
                    errorhandling("Error opening page")
                    Return -5
                End Try
                ' The new page has no 24-bit copy yet, so the first option that needs one rebuilds
                ' it.
                rebuilt = False
                imgwidth = img.Width
                imgheight = img.Height
                xres = img.HorizontalResolution
                yres = img.VerticalResolution
                bits = System.Drawing.Image.GetPixelFormatSize(img.PixelFormat)
                ' GDI+ cannot create a Graphics on an indexed bitmap, so lower depths get g only
                ' when an option converts the page.
                If bits >= 24 Then
                    g = Graphics.FromImage(img)
                End If
                ' No 4-bit output path exists, so 4-bit pages count as needing 8 bits. A 4-bit
                ' page saved with defaults therefore goes through convertto8bit.
                minbits = bits
                If bits = 4 Then
                    minbits = 8
                End If

                'This is the only section where the options become relevant
                stage = "P"
                Try
                    runoption = False
                    ' Options run on every page unless Pages_change was given, in which case only
                    ' the listed pages run them. With "2-3", pages 2 and 3 are edited and the
                    ' others are saved with UseDefault depth and compression.
                    If hasoptions Then
                        If Not pages_change Then
                            runoption = True
                        Else
                            If Array.IndexOf(pagesarray_options, pg + 1) > -1 Then
                                runoption = True
                            End If
                        End If
                    End If
                    coldepth = Colordepth.UseDefault
                    tiffcompr = TiffCompression.UseDefault
                    If runoption Then
                        'Defaults
                        coldepth = init.Format.Colordepth
                        tiffcompr = init.Format.TiffCompression

                        ' The order is fixed: flood, rotation, flip, deskew, brightness, invert,
                        ' resolution, borders, crop, shift, resize, canvas, image insert,
                        ' annotation, multi-line annotation, redaction, highlight, watermark.
                        ' Positions of the later drawn items therefore refer to the page after all
                        ' geometry changes, and the first failure returns its own code.
                        If _flood Then
                            If Not flood() Then
                                errorhandling("Flood")
                                Return -32
                            End If
                        End If
                        If _rotation Then
                            If Not rotate() Then
                                errorhandling("Rotation")
                                Return -28
                            End If
                        End If
                        If _flip Then
                            If Not flip() Then
                                errorhandling("Flip")
                                Return -36
                            End If
                        End If
                        If _deskew Then
                            ' deskew_auto returns 0 only on an exception. 1001 and 1002 (angle too
                            ' small or too large, page unchanged) and -1 (page rotated) all let
                            ' the loop continue.
                            If deskew_auto() = 0 Then
                                errorhandling("Deskew")
                                Return -39
                            End If
                        End If
                        If _brightness Then
                            If Not brightness() Then
                                errorhandling("Brightness")
                                Return -37
                            End If
                        End If
                        If _invert Then
                            If Not invert() Then
                                errorhandling("Invert")
                                Return -35
                            End If
                        End If
                        If _resolution Then
                            If Not resolution() Then
                                errorhandling("Resolution")
                                Return -24
                            End If
                        End If
                        If _borders Then
                            If Not borders() Then
                                errorhandling("Borders")
                                Return -31
                            End If
                        End If
                        If _crop Then
                            If Not crop() Then
                                errorhandling("Crop")
                                Return -30
                            End If
                        End If
                        If _shift Then
                            If Not shift() Then
                                errorhandling("Shift")
                                Return -29
                            End If
                        End If
                        If _resize Then
                            If Not resize() Then
                                errorhandling("Resize")
                                Return -26
                            End If
                        End If
                        If _canvas Then
                            If Not canvas() Then
                                errorhandling("Canvas")
                                Return -27
                            End If
                        End If
                        If _image Then
                            If Not imageinsert() Then
                                errorhandling("Image insert")
                                Return -25
                            End If
                        End If
                        If _annotation Then
                            ' Earlier options such as imageinsert dispose g and set it to Nothing.
                            ' Clearing rebuilt makes convertTo24bit inside annotation rebuild img
                            ' and create a new g to draw with.
                            rebuilt = False
                            If Not annotation() Then
                                errorhandling("Annotation")
                                Return -21
                            End If
                        End If
                        If _annotation_multi Then
                            rebuilt = False
                            If Not annotation_multi() Then
                                errorhandling("Annotation_multi")
                                Return -22
                            End If
                        End If
                        If _redaction Then
                            If Not redaction() Then
                                errorhandling("Redaction")
                                Return -34
                            End If
                        End If
                        If _highlight Then
                            If Not highlight() Then
                                errorhandling("Highlight")
                                Return -33
                            End If
                        End If
                        If _watermark Then
                            If Not watermark() Then
                                errorhandling("Watermark")
                                Return -23
                            End If
                        End If
                    End If
                Catch ex As Exception
                    icompression = 0
                End Try
                '************* one by one multi-page save start  *************************************************************************
                saveFirstTime = False
                savelast = False
                ' first_page and last_page are loop indices. With a Pages_include list, the first
                ' listed page therefore opens the multi-page file and the last listed page closes
                ' it.
                If i = first_page Then
                    saveFirstTime = True
                End If
                If i = last_page Then
                    savelast = True
                End If
                ' Same naming as in the no-option path, except that the suffix is always inserted
                ' before the extension.
                If serialrequired Then
                    k = CLng("1" & init.SerialSuffix) + internalcounter - 1
                    newsuffix = k.ToString.Substring(1)
                    save_filename = System.IO.Path.GetDirectoryName(save_filename_original) & System.IO.Path.DirectorySeparatorChar & System.IO.Path.GetFileNameWithoutExtension(save_filename_original) & newsuffix & System.IO.Path.GetExtension(save_filename)
                End If
                ' With serial names each file is checked. Otherwise only the first pass checks,
                ' because the single file is created then.
                If overwritechecked = False Or serialrequired Then
                    overwritechecked = True
                    If System.IO.File.Exists(save_filename) Then
                        'If overwrite notallowed then stop
                        If Not init.OverwriteFile Then
                            errorhandling("File already exists. Overwrite not permitted*****")
                            Return -7
                        End If

                    End If
                End If
                ' A single-page source, serial naming or a format other than TIF writes each page
                ' to its own file. Otherwise all pages are appended to one multi-page TIFF.
                If info.pages = 1 Or serialrequired Or Not outformat = "TIF" Then
                    saved = savesingle(save_filename, outformat)
                Else
                    If info.pages > 1 Then
                        ' Multi-page TIFF: the first page creates the file with MultiFrame, later
                        ' pages are appended, and the last page flushes it.
                        saved = savemultipageTiff(saveFirstTime, savelast, save_filename)
                    End If
                End If
                If Not saved Then
                    ' A failed save whose folder is a drive root, such as C:\out.tif, returns -51.
                    ' Any other failure returns -52 with the save method's message.
                    If Path.GetDirectoryName(save_filename) = Path.GetPathRoot(save_filename) Then
                        errorhandling("Do not save to the root drive; use different output folder.")
                        Return -51
                    End If
                    errorhandling(info.lasterror)
                    Return -52
                End If
            Next
            stage = "Q"
            errordetail = ""
            errorhandling("")
            If Not bitmapStream Is Nothing Then
                bitmapStream.Dispose()
                bitmapStream = Nothing
            End If
            'Try to delete the temp source file
            Try
                If System.IO.File.Exists(tempsourcefile) Then
                    System.IO.File.Delete(tempsourcefile)
                End If
            Catch ex As Exception

            End Try
            Try
                If System.IO.File.Exists(tempsourcefile2) Then
                    System.IO.File.Delete(tempsourcefile2)
                End If
            Catch ex As Exception

            End Try
            ' Same sweep as the no-options branch: every file in tempfolder is deleted, and files
            ' still in use are skipped.
            If sweeptempfolder Then
                Dim oldfile As String
                Dim fileList As String() = System.IO.Directory.GetFiles(tempfolder, "*.*")
                For Each oldfile In fileList
                    Try
                        System.IO.File.Delete(oldfile)
                    Catch ex As Exception
                    End Try
                Next
            End If
            Return 0
        Catch ex As Exception
            ' Anything not caught above ends here with -99 and the stage letter, after
            ' errorhandling has cleaned up.
            errordetail = ex.Message
            errorhandling("Unspecified error (99) " & stage)
            Return -99
        End Try

    End Function
    ''' <summary>
    ''' Combines every page of several files into one TIFF and returns 0, or -71 for every failure
    ''' with the reason in info.lasterror. Files come either from Mergefiles, which must start at
    ''' index 0, hold at least two names and have no gaps, or from op.Merge.Directory_in filtered by
    ''' Directory_Filter (*.tif when empty), never both. All pages go through savemultipageTiff into
    ''' a temp file, which is copied over File_out only when complete.
    ''' </summary>
    Public Function merge() As Integer
        Dim i As Integer
        Dim ci As Integer
        ' Caps both modes: the gap scan looks only at indices 0 to 5000 of Mergefiles, and a
        ' folder may supply at most 4999 files.
        Dim maxfiles As Integer = 5000
        Dim pages As Integer = 0
        Dim Files(maxfiles) As String
        Dim Filesx(maxfiles) As String

        Try
            Dim savefirsttime As Boolean = True
            errordetail = ""
            Dim ext As String
            Dim filefilter As String = op.Merge.Directory_Filter
            If filefilter = "" Then filefilter = "*.tif"
            Dim i1 As Integer = 0
            Dim tempfolder As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\ZalroLin\TiffDLL200"
            Try
                If init.TemporaryFileFolder.Length > 2 Then tempfolder = init.TemporaryFileFolder
            Catch ex As Exception

            End Try
            If Not System.IO.Directory.Exists(tempfolder) Then System.IO.Directory.CreateDirectory(tempfolder)


            'Parameters for TIFF page save
            encParamsMulti = New EncoderParameters(2)
            encParamsMulti.Param(1) = New EncoderParameter(encSave, CLng(EncoderValue.MultiFrame))
            encParamsAddFrame.Param(0) = New EncoderParameter(encSave, CLng(EncoderValue.FrameDimensionPage))
            encParamsCloseFrame.Param(0) = New EncoderParameter(encSave, CLng(EncoderValue.Flush))

            Dim cdi As ImageCodecInfo
            Dim ImageCodecInfos() As ImageCodecInfo = ImageCodecInfo.GetImageEncoders
            For Each cdi In ImageCodecInfos
                If cdi.MimeType = "image/tiff" Then
                    codecinfo = cdi
                End If
            Next

            ' Temp output named TempA<ticks>.tif, with one retry after 100 ms; a second clash
            ' returns -71.
            Dim stime = Now.Ticks.ToString
            Dim tmpfile As String = tempfolder & "\TempA" & stime & ".tif"
            If System.IO.File.Exists(tmpfile) Then
                Thread.Sleep(100)
                stime = Now.Ticks.ToString
                tmpfile = tempfolder & "\TempA" & stime & ".tif"
                If System.IO.File.Exists(tmpfile) Then
                    errordetail = ""
                    info.lasterror = "Error temp file"
                    errorhandling(info.lasterror)
                    Return -71
                End If
            End If

            Dim dirfile As String = op.Merge.Directory_in
            Dim file_out As String = op.Merge.File_out
            If file_out = "" Then
                info.lasterror = "Output file name not specified"
                errorhandling(info.lasterror)
                Return -71
            End If
            ext = System.IO.Path.GetExtension(file_out)
            ' Case-insensitive prefix test, so both .tif and .tiff are accepted.
            If Not ext.ToUpper.StartsWith(".TIF") Then
                info.lasterror = "Output file must be a TIFF file"
                errorhandling(info.lasterror)
                Return -71
            End If


            ' List mode is chosen when either of the first two slots is set, and a folder given at
            ' the same time is refused.
            If Not Mergefiles(0) = "" Or Not Mergefiles(1) = "" Then
                'file names in array
                If Not dirfile = "" AndAlso Not dirfile.Trim = "" Then
                    info.lasterror = "Use directory or file array, not both"
                    errorhandling(info.lasterror)
                    Return -71
                End If
                If Mergefiles(0) = "" Then
                    info.lasterror = "First listed file must be number 0"
                    errorhandling(info.lasterror)
                    Return -71
                End If
                If Mergefiles(1) = "" Then
                    info.lasterror = "At least two (2) files must be listed"
                    errorhandling(info.lasterror)
                    Return -71
                End If
                Dim lastentry As Integer = 0
                ' Searches down from index 5000 for the last used slot, then requires every slot
                ' before it to be filled. Names at 0, 1 and 3 fail because slot 2 is empty.
                For i1 = maxfiles To 0 Step -1
                    If Not Mergefiles(i1) = "" Then
                        lastentry = i1
                        Exit For
                    End If
                Next
                For i1 = 0 To lastentry
                    If Mergefiles(i1) = "" Then
                        info.lasterror = "File list must not have a gap"
                        errorhandling(info.lasterror)
                        Return -71
                    End If
                Next
                ' Shrinks the public array to the used entries, for example to 3 elements for
                ' names at 0 to 2, and it keeps that length after the call.
                ReDim Preserve Mergefiles(lastentry)
            Else
                If dirfile = "" Then
                    info.lasterror = "Syntax error. A list of files or a folder name must be given"
                    errorhandling(info.lasterror)
                    Return -71
                End If
                ReDim Mergefiles(maxfiles)
                Dim i2 As Integer = 0
                ' Files come in the order Directory.GetFiles returns them. The code does not sort
                ' them, so the page order of the result follows that order.
                For Each scannedfile As String In System.IO.Directory.GetFiles(dirfile, filefilter)
                    If Not System.IO.File.Exists(scannedfile) Then
                        info.lasterror = "Non-existing file. " & scannedfile
                        errorhandling(info.lasterror)
                        Return -71
                    End If
                    Mergefiles(i2) = scannedfile
                    i2 += 1
                    If i2 >= maxfiles Then
                        info.lasterror = "Number of files must not exceed " & maxfiles & ". "
                        errorhandling(info.lasterror)
                        Return -71
                    End If
                Next
                If i2 = 0 Then
                    info.lasterror = "No files in the folder. "
                    errorhandling(info.lasterror)
                    Return -71
                End If
                ' Trims the array to the files found: 7 files leave indices 0 to 6.
                ReDim Preserve Mergefiles(i2 - 1)
            End If

            Dim savelast As Boolean
            Dim saved As Boolean
            Dim pg As Integer
            Dim filex As String
            Dim stamp As String

            pages = 0
            filex = ""
            pg = 0
            ' Sets syscompatible, eps and codecinfo before the first save.
            checksyscompatibility()
            savefirsttime = True
            savelast = False
            stamp = Now.Ticks.ToString
            For ci = 0 To Mergefiles.GetUpperBound(0)
                If Not Mergefiles(ci) = "" Then
                    filex = Mergefiles(ci).Trim
                    If Not filex = "" Then
                        ' i counts the files processed and makes each file's temp names distinct
                        ' under the one stamp, for example A<stamp>0.tmp and A<stamp>1.tmp.
                        tempsourcefile = tempfolder & "\A" & stamp & i.ToString & ".tmp"
                        tempsourcefile2 = tempfolder & "\B" & stamp & i.ToString & ".tmp"
                        If System.IO.File.Exists(tempsourcefile) Then
                            Thread.Sleep(100)
                            stamp = Now.Ticks.ToString
                            tempsourcefile = tempfolder & "\A" & stamp & i.ToString & ".tmp"
                            tempsourcefile2 = tempfolder & "\B" & stamp & i.ToString & ".tmp"
                        End If
                        Files(i) = tempsourcefile
                        Filesx(i) = tempsourcefile2
                        i += 1

                        Try
                            If Not imgx Is Nothing Then
                                imgx.Dispose()
                                imgx = Nothing
                            End If
                        Catch ex As Exception

                        End Try
                        Try
                            If Not img Is Nothing Then
                                img.Dispose()
                                img = Nothing
                            End If
                        Catch ex As Exception

                        End Try

                        ' Copying a missing or locked file throws, and the outer Catch reports it
                        ' as a general merge error.
                        System.IO.File.Copy(filex, tempsourcefile)
                        System.IO.File.Copy(filex, tempsourcefile2)
                        Try
                            imgx = Image.FromFile(tempsourcefile)
                            oFDimension = New FrameDimension(imgx.FrameDimensionsList(0))
                            pages = imgx.GetFrameCount(oFDimension)
                        Catch ex As Exception
                            info.lasterror = "Unsupported file. " & Mergefiles(ci)
                            errorhandling(info.lasterror)
                            Return -71
                        End Try

                        ' A decoder is built for each file, but only for multi-page files on a
                        ' compatible system; if building it fails, frames come from
                        ' SelectActiveFrame.
                        TiffdecoderON = False
                        If syscompatible And pages > 1 Then
                            Try
                                bitmapStream = New FileStream(tempsourcefile2, FileMode.Open)
                                Dim createOptions As BitmapCreateOptions = BitmapCreateOptions.None
                                Dim cacheOption As BitmapCacheOption = BitmapCacheOption.None
                                TiffDecoder = New TiffBitmapDecoder(bitmapStream, createOptions, cacheOption)
                                TiffdecoderON = True
                            Catch ex As Exception
                                TiffdecoderON = False
                            End Try
                        End If

                        ' Every frame of the file is appended in order. Multi-frame files select
                        ' frame j first, and single-frame files clone imgx as it is.
                        For j As Integer = 0 To pages - 1
                            If Not TiffdecoderON Then
                                If pages > 1 Then
                                    Try
                                        imgx.SelectActiveFrame(oFDimension, j)
                                        img = imgx.Clone()
                                    Catch ex As Exception

                                    End Try
                                Else
                                    img = imgx.Clone()
                                End If
                            Else
                                Try
                                    Dim frame As BitmapFrame = TiffDecoder.Frames(j)
                                    Using bmpstream As MemoryStream = New MemoryStream()
                                        Dim bmpEnc As BitmapEncoder = New BmpBitmapEncoder()
                                        bmpEnc.Frames.Add(BitmapFrame.Create(frame))
                                        bmpEnc.Save(bmpstream)
                                        img = New Bitmap(bmpstream)
                                    End Using

                                Catch ex As Exception
                                    If pages > 1 Then
                                        imgx.SelectActiveFrame(oFDimension, j)
                                        img = imgx.Clone()
                                    Else
                                        img = imgx.Clone()
                                    End If
                                End Try
                            End If
                            ' Only the last page of the last file closes the multi-page file.
                            If ci = Mergefiles.GetUpperBound(0) And j = pages - 1 Then
                                savelast = True
                            End If
                            'all these conditions run inside savemultipageTiff
                            bits = System.Drawing.Image.GetPixelFormatSize(img.PixelFormat)
                            ' initiate_save reads these fields, so they are refreshed for each
                            ' page. Every merged page is treated as needing only its own depth and
                            ' gets init.Format's depth and compression.
                            xres = img.HorizontalResolution
                            yres = img.VerticalResolution
                            minbits = bits
                            coldepth = init.Format.Colordepth
                            tiffcompr = init.Format.TiffCompression
                            ' The first page of the first file creates tmpfile, and every later
                            ' page is appended to it.
                            saved = savemultipageTiff(savefirsttime, savelast, tmpfile)
                            If Not saved Then
                                ' On a failed save the public list is reset to 5001 empty slots
                                ' before returning.
                                ReDim Mergefiles(maxfiles)
                                errorhandling(info.lasterror)
                                Return -71
                            End If
                            savefirsttime = False
                            Try
                                If Not img Is Nothing Then
                                    img.Dispose()
                                    img = Nothing
                                End If
                            Catch ex As Exception

                            End Try
                        Next
                    End If
                End If
                ' Releases this file's image and stream before the next file; the temp copies
                ' themselves are removed by the final sweep.
                Try
                    If Not imgx Is Nothing Then
                        imgx.Dispose()
                        imgx = Nothing
                    End If
                Catch ex As Exception

                End Try
                If Not bitmapStream Is Nothing Then
                    bitmapStream.Dispose()
                    bitmapStream = Nothing
                End If
            Next

            'Once this is completed, move the temp file to the destination
            Try
                ' merge has no overwrite setting: an existing output is always deleted and
                ' replaced by the finished temp file.
                If System.IO.File.Exists(file_out) Then System.IO.File.Delete(file_out)
                System.IO.File.Copy(tmpfile, file_out)
            Catch ex As Exception
                info.lasterror = "Error saving merged file"
                errorhandling(info.lasterror)
                Return -71
            End Try
            ' Disposing bmpmultipage releases tmpfile so that it can be deleted.
            Try
                If Not bmpmultipage Is Nothing Then
                    bmpmultipage.Dispose()
                    bmpmultipage = Nothing
                End If
                If System.IO.File.Exists(tmpfile) Then System.IO.File.Delete(tmpfile)
            Catch ex As Exception

            End Try
            ' Deletes every file directly in the temp folder, including copies left by other
            ' calls; locked files are skipped.
            Dim oldfile As String
            Dim fileList As String() = System.IO.Directory.GetFiles(tempfolder, "*.*")
            For Each oldfile In fileList
                Try
                    System.IO.File.Delete(oldfile)
                Catch ex As Exception
                End Try
            Next
            Return 0
        Catch ex As Exception
            info.lasterror = "General error merging file*. "
            errorhandling(info.lasterror)
            Return -71
        End Try

    End Function
    ''' <summary>
    ''' Resets every option switch, then sets each one whose op value is filled and marks
    ''' hasoptions. It never clears hasoptions, so run clears it first. It returns an error text
    ''' only for the insert image, and "" otherwise.
    ''' </summary>
    Private Function checkifoptions() As String
        Try
            _canvas = False
            _resize = False
            _annotation = False
            _annotation_multi = False
            _watermark = False
            _image = False
            _resolution = False
            _shift = False
            _rotation = False
            _highlight = False
            _redaction = False
            _flood = False
            _borders = False
            _crop = False
            _brightness = False
            _tag = False
            _flip = False
            _invert = False
            _deskew = False
            _annotation_multi = False
            ' Annotations also get a 1×1 bitmap whose Graphics is used only to measure text.
            If op.Annotation.Text <> "" Then
                _annotation = True
                bmp_textmeasure = New Bitmap(1, 1)
                g_textmeasure = Graphics.FromImage(bmp_textmeasure)
                hasoptions = True
            End If
            ' Either dimension being non-zero enables resizing. Negative values are allowed and
            ' matter only in relative mode.
            If (Not op.Resize.SizeF.Width = 0) Or (Not op.Resize.SizeF.Height = 0) Then
                _resize = True
                hasoptions = True
            End If
            ' A negative horizontal resolution counts through Math.Abs, but a negative vertical
            ' one does not.
            If Math.Abs(op.Resolution.Horizontal) > 0 Or op.Resolution.Vertical > 0 Then
                _resolution = True
                hasoptions = True
            End If
            If Not op.Rotation = Rotation.None Then
                _rotation = True
                hasoptions = True
            End If
            If (Not op.Canvas.SizeF.Width = 0) Or (Not op.Canvas.SizeF.Height = 0) Then
                _canvas = True
                hasoptions = True
            End If
            If op.Borders.Left > 0 Or op.Borders.Top > 0 Or op.Borders.Right > 0 Or op.Borders.Bottom > 0 Then
                _borders = True
                hasoptions = True
            End If
            ' Crop, highlight and redaction are enabled by a positive rectangle width alone; the
            ' height is only checked later, inside the option.
            If op.Crop.RectangleF.Width > 0 Then
                _crop = True
                hasoptions = True
            End If
            If Not op.Flip = FlipDirection.None Then
                _flip = True
                hasoptions = True
            End If
            ' Any non-zero brightness enables the option, including 1, which brightness() treats
            ' as no change.
            If Not op.Brightness = 0 Then
                _brightness = True
                hasoptions = True
            End If
            ' Both coordinates of Point1 must be non-zero, so a seed on column 0 or row 0 cannot
            ' be given. Points 2 to 4 are used only when Point1 has enabled flooding.
            If (Not op.Flooding.Point1.X = 0) And (Not op.Flooding.Point1.Y = 0) Then
                _flood = True
                hasoptions = True
            End If
            If op.Highlight.RectangleF.Width > 0 Then
                _highlight = True
                hasoptions = True
            End If
            If Not op.Image.File = "" Then
                If Not op.Image.File.Trim = "" Then
                    _image = True
                    If Not System.IO.File.Exists(op.Image.File) Then
                        Return "Specified image insert file does not exist"
                    Else
                        Try
                            ' Opened once here and reused for every page; it stays open until
                            ' errorhandling disposes it.
                            bmp_insert = New Bitmap(op.Image.File)
                        Catch ex As Exception
                            Return "Cannot open specified image insert file"
                        End Try
                        ' An 8-bit insert image with partial opacity is refused; opacity 0 and
                        ' OpacityFull both mean opaque.
                        If Drawing.Image.GetPixelFormatSize(bmp_insert.PixelFormat) = 8 And (Not (op.Image.Opacity = 0)) And (Not (op.Image.Opacity = Opacity.OpacityFull)) Then
                            Return "Transparency not supported for 256-color images"
                        End If
                    End If
                    hasoptions = True
                End If
            End If
            If op.Invert Then
                _invert = True
                hasoptions = True
            End If
            If op.Deskew Then
                _deskew = True
                hasoptions = True
            End If
            If op.Redaction.RectangleF.Width > 0 Then
                _redaction = True
                hasoptions = True
            End If
            If (Not op.Shift.PointF.X = 0) Or (Not op.Shift.PointF.Y = 0) Then
                _shift = True
                hasoptions = True
            End If
            If op.Watermark.Text <> "" Then
                _watermark = True
                hasoptions = True
            End If
            Try
                ' Only entry 0 decides. Later entries are read by annotation_multi whenever entry
                ' 0 is set, and empty ones are skipped there.
                If Specs(0) <> "" Then
                    _annotation_multi = True
                    bmp_textmeasure = New Bitmap(1, 1)
                    g_textmeasure = Graphics.FromImage(bmp_textmeasure)
                    hasoptions = True
                End If
            Catch ex As Exception

            End Try
            Return ""
        Catch ex As Exception
            Return "Undefined error (checkifoptions)"
        End Try
    End Function
    ''' <summary>
    ''' Picks the TIFF compression for img and converts img to the depth that choice needs. There
    ''' are four cases, by whether depth (coldepth) and compression (tiffcompr) are requested:
    ''' neither follows minbits, depth only converts to that depth, compression only converts as far
    ''' as the compression needs, and both combine the two. The result is a TiffCompression value;
    ''' an exception returns 5 instead.
    ''' </summary>
    Private Function initiate_save() As Integer
        Dim c As Boolean
        Dim compression As Integer = 0
        Try
            bits = System.Drawing.Image.GetPixelFormatSize(img.PixelFormat)
            If coldepth = Colordepth.UseDefault And tiffcompr = TiffCompression.UseDefault Then
                ' With no request the depth follows minbits. A plain 1-bit fax page stays CCITT G4
                ' and a 24-bit photo stays LZW. A 1-bit page that got a red annotation (now
                ' 24-bit, minbits 8) is reduced by convertto8bit and saved with LZW.
                Select Case minbits
                    Case 1
                        If bits = 1 Then
                            compression = TiffCompression.CCITT4_Group4_mono
                        Else
                            ' On a compatible system a multi-bit image goes to the encoder
                            ' unconverted with CCITT G4, which the test save showed it accepts.
                            ' Otherwise it is thresholded first, with LZW as the fallback.
                            If Not syscompatible Then
                                c = convertto1bit_preWin7()
                                If c Then
                                    compression = TiffCompression.CCITT4_Group4_mono
                                Else
                                    compression = TiffCompression.LZW_mono_or_color
                                End If
                            Else
                                compression = TiffCompression.CCITT4_Group4_mono
                            End If
                        End If
                    ' minbits 4 marks grey content, such as a watermark on a black-and-white page.
                    ' convert2mono or the threshold turns the page back into 1 bit, with LZW if
                    ' that fails.
                    Case 4
                        If bits = 1 Then
                            compression = TiffCompression.CCITT4_Group4_mono
                        Else
                            If syscompatible Then
                                c = convert2mono()
                            Else
                                c = convertto1bit_preWin7()
                            End If
                            If c Then
                                compression = TiffCompression.CCITT4_Group4_mono
                            Else
                                compression = TiffCompression.LZW_mono_or_color
                            End If
                        End If
                    Case 8
                        If bits = 1 Then
                            compression = TiffCompression.CCITT4_Group4_mono
                        Else
                            c = convertto8bit()
                            compression = TiffCompression.LZW_mono_or_color
                        End If
                    Case Else
                        If bits = 1 Then
                            compression = TiffCompression.CCITT4_Group4_mono
                        Else
                            compression = TiffCompression.LZW_mono_or_color
                        End If
                End Select
            ElseIf Not coldepth = Colordepth.UseDefault And tiffcompr = TiffCompression.UseDefault Then
                ' Reads init.Format.Colordepth, which equals coldepth on pages whose options run.
                If init.Format.Colordepth = Colordepth.Mono_Black Or init.Format.Colordepth = Colordepth.Mono_Raw Then
                    If bits > 1 Then
                        If syscompatible Then
                            c = convert2mono()
                        Else
                            c = convertto1bit_preWin7()
                        End If
                        If c Then
                            compression = TiffCompression.CCITT4_Group4_mono
                        Else
                            compression = TiffCompression.LZW_mono_or_color
                        End If
                    Else
                        compression = TiffCompression.CCITT4_Group4_mono
                    End If
                ElseIf init.Format.Colordepth = Colordepth.Color_8bit Then
                    If bits > 8 Then
                        c = convertto8bit()
                    End If
                    compression = TiffCompression.LZW_mono_or_color
                ElseIf init.Format.Colordepth = Colordepth.Color_TrueColor_24bit Then
                    ' A true-colour request redraws any other depth into 24 bits; rebuilt is
                    ' cleared so that convertTo24bit actually rebuilds.
                    If Not bits = 24 Then
                        rebuilt = False
                        convertTo24bit()
                    End If
                    compression = TiffCompression.LZW_mono_or_color
                End If
            ElseIf coldepth = Colordepth.UseDefault And Not tiffcompr = TiffCompression.UseDefault Then
                ' A CCITT request is honoured only when the page can be 1-bit. minbits 1 passes
                ' unconverted on a compatible system or is thresholded otherwise, minbits 4 is
                ' converted, and minbits 8 or more keeps colour and uses LZW.
                If init.Format.TiffCompression = TiffCompression.CCITT3_Group3_mono Then
                    If bits = 1 Then
                        compression = TiffCompression.CCITT3_Group3_mono
                    ElseIf bits > 1 Then
                        If minbits = 1 Then
                            If Not syscompatible Then
                                c = convertto1bit_preWin7()
                            Else
                                c = True
                            End If
                            If c Then
                                compression = TiffCompression.CCITT3_Group3_mono
                            Else
                                compression = TiffCompression.LZW_mono_or_color
                            End If
                        ElseIf minbits = 4 Then
                            If syscompatible Then
                                c = convert2mono()
                            Else
                                c = convertto1bit_preWin7()
                            End If
                            If c Then
                                compression = TiffCompression.CCITT3_Group3_mono
                            Else
                                compression = TiffCompression.LZW_mono_or_color
                            End If
                        ElseIf minbits = 8 Then
                            c = convertto8bit()
                            compression = TiffCompression.LZW_mono_or_color
                        Else
                            compression = TiffCompression.LZW_mono_or_color
                        End If
                    End If
                ElseIf init.Format.TiffCompression = TiffCompression.CCITT4_Group4_mono Then
                    If bits = 1 Then
                        compression = TiffCompression.CCITT4_Group4_mono
                    ElseIf bits > 1 Then
                        If minbits = 1 Then
                            If Not syscompatible Then
                                c = convertto1bit_preWin7()
                            Else
                                c = True
                            End If
                            If c Then
                                compression = TiffCompression.CCITT4_Group4_mono
                            Else
                                compression = TiffCompression.LZW_mono_or_color
                            End If
                        ElseIf minbits = 4 Then
                            If syscompatible Then
                                c = convert2mono()
                            Else
                                c = convertto1bit_preWin7()
                            End If
                            If c Then
                                compression = TiffCompression.CCITT4_Group4_mono
                            Else
                                compression = TiffCompression.LZW_mono_or_color
                            End If
                        ElseIf minbits = 8 Then
                            c = convertto8bit()
                            compression = TiffCompression.LZW_mono_or_color
                        Else
                            compression = TiffCompression.LZW_mono_or_color
                        End If
                    End If
                ElseIf init.Format.TiffCompression = TiffCompression.LZW_mono_or_color Then
                    compression = TiffCompression.LZW_mono_or_color
                ElseIf init.Format.TiffCompression = TiffCompression.Uncompressed Then
                    compression = TiffCompression.Uncompressed
                End If
            ElseIf Not coldepth = Colordepth.UseDefault And Not init.Format.TiffCompression = TiffCompression.UseDefault Then
                Select Case init.Format.Colordepth
                    Case Colordepth.Color_8bit
                        If Not bits = 8 Then
                            c = convertto8bit()
                        End If
                        If init.Format.TiffCompression = TiffCompression.Uncompressed Then
                            compression = TiffCompression.Uncompressed
                        Else
                            compression = TiffCompression.LZW_mono_or_color
                        End If
                    Case Colordepth.Color_TrueColor_24bit
                        If Not bits = 24 Then
                            rebuilt = False
                            convertTo24bit()
                        End If
                        If init.Format.TiffCompression = TiffCompression.Uncompressed Then
                            compression = TiffCompression.Uncompressed
                        Else
                            compression = TiffCompression.LZW_mono_or_color
                        End If
                    Case Colordepth.Mono_Black
                        compression = TiffCompression.LZW_mono_or_color
                        If bits > 1 Then
                            If syscompatible Then
                                c = convert2mono()
                            Else
                                c = convertto1bit_preWin7()
                            End If
                        End If
                        If c Then
                            If init.Format.TiffCompression = TiffCompression.CCITT3_Group3_mono Then
                                compression = TiffCompression.CCITT3_Group3_mono
                            ElseIf init.Format.TiffCompression = TiffCompression.CCITT4_Group4_mono Then
                                compression = TiffCompression.CCITT4_Group4_mono
                            ElseIf init.Format.TiffCompression = TiffCompression.Uncompressed Then
                                compression = TiffCompression.Uncompressed
                            Else
                                compression = TiffCompression.LZW_mono_or_color
                            End If
                        Else
                            compression = TiffCompression.LZW_mono_or_color
                        End If
                    Case Colordepth.Mono_Raw
                        compression = TiffCompression.LZW_mono_or_color
                        If bits > 1 Then
                            If syscompatible Then
                                c = convert2mono()
                            Else
                                c = convertto1bit_preWin7()
                            End If
                        End If
                        If c Then
                            If init.Format.TiffCompression = TiffCompression.CCITT3_Group3_mono Then
                                compression = TiffCompression.CCITT3_Group3_mono
                            ElseIf init.Format.TiffCompression = TiffCompression.CCITT4_Group4_mono Then
                                compression = TiffCompression.CCITT4_Group4_mono
                            ElseIf init.Format.TiffCompression = TiffCompression.Uncompressed Then
                                compression = TiffCompression.Uncompressed
                            Else
                                compression = TiffCompression.LZW_mono_or_color
                            End If
                        Else
                            compression = TiffCompression.LZW_mono_or_color
                        End If
                    Case Else
                        compression = TiffCompression.LZW_mono_or_color
                End Select
            Else
                compression = TiffCompression.LZW_mono_or_color
            End If
            Return compression
        Catch ex As Exception
            Return 5
        End Try
    End Function
    ''' <summary>
    ''' Writes img as one page of a multi-page TIFF. The first call creates the file from a clone,
    ''' later pages are appended with SaveAdd, and the last call flushes the file. A one-page
    ''' selection has first and last both True, so the file is created and closed in one call.
    ''' </summary>
    Private Function savemultipageTiff(ByVal first As Boolean, ByVal last As Boolean, ByVal outfile As String) As Boolean
        Dim compression As Integer
        compression = initiate_save()
        ' UseDefault from initiate_save means LZW.
        If compression = TiffCompression.UseDefault Then compression = TiffCompression.LZW_mono_or_color
        ' Without compatibility the encoder cannot take CCITT for a multi-bit image, so such pages
        ' use LZW.
        If Not syscompatible Then
            If bits > 1 Then
                If compression = TiffCompression.CCITT3_Group3_mono Or compression = TiffCompression.CCITT4_Group4_mono Then
                    compression = TiffCompression.LZW_mono_or_color
                End If
            End If
        End If
        Try
            If first Then
                ' The clone owns the open file for all later SaveAdd calls, because img itself is
                ' disposed and replaced for every page.
                bmpmultipage = img.Clone
                Try
                    If compression = TiffCompression.Uncompressed Then
                        encParamsMulti.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Compression, CLng(EncoderValue.CompressionNone))
                    ElseIf compression = TiffCompression.CCITT3_Group3_mono Then
                        encParamsMulti.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Compression, CLng(EncoderValue.CompressionCCITT3))
                    ElseIf compression = TiffCompression.CCITT4_Group4_mono Then
                        encParamsMulti.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Compression, CLng(EncoderValue.CompressionCCITT4))
                    Else
                        encParamsMulti.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Compression, CLng(EncoderValue.CompressionLZW))
                    End If
                    bmpmultipage.Save(outfile, codecinfo, encParamsMulti)
                Catch ex As Exception
                    info.lasterror = "Error saving file *"
                    Return False
                End Try
            Else
                Try
                    If compression = TiffCompression.Uncompressed Then
                        encParamsAddFrame.Param(1) = New EncoderParameter(encCompress, CLng(EncoderValue.CompressionNone))
                    ElseIf compression = TiffCompression.CCITT3_Group3_mono Then
                        encParamsAddFrame.Param(1) = New EncoderParameter(encCompress, CLng(EncoderValue.CompressionCCITT3))
                    ElseIf compression = TiffCompression.CCITT4_Group4_mono Then
                        encParamsAddFrame.Param(1) = New EncoderParameter(encCompress, CLng(EncoderValue.CompressionCCITT4))
                    Else
                        encParamsAddFrame.Param(1) = New EncoderParameter(encCompress, CLng(EncoderValue.CompressionLZW))
                    End If
                    ' Each appended page carries its own compression, so one file can mix CCITT
                    ' and LZW pages.
                    bmpmultipage.SaveAdd(img, encParamsAddFrame)
                Catch ex As Exception
                    info.lasterror = "Error saving file **"
                    ' A failed append closes the file and deletes it, so no partial multi-page
                    ' file is left behind.
                    bmpmultipage.SaveAdd(encParamsCloseFrame)
                    System.IO.File.Delete(outfile)
                    Return False
                End Try
            End If
            If last Then
                ' Without this flush the file would stay open and incomplete.
                bmpmultipage.SaveAdd(encParamsCloseFrame)
            End If
            Return True
        Catch ex As Exception
            info.lasterror = "Error saving file ***"
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Writes img as its own file in fmt, with TIF as the default case. For TIF the compression
    ''' comes from initiate_save, with the same fallbacks as in savemultipageTiff.
    ''' </summary>
    Private Function savesingle(ByVal outfile As String, ByVal fmt As String) As Boolean
        Dim compression As Integer
        compression = initiate_save()
        If compression = TiffCompression.UseDefault Then compression = TiffCompression.LZW_mono_or_color
        If Not syscompatible Then
            If bits > 1 Then
                If compression = TiffCompression.CCITT3_Group3_mono Or compression = TiffCompression.CCITT4_Group4_mono Then
                    compression = TiffCompression.LZW_mono_or_color
                End If
            End If
        End If
        Try
            Select Case fmt
                Case "BMP"
                    ' BMP and PNG call initiate_save a second time; only its conversion of img has
                    ' an effect, and the returned value is not used.
                    compression = initiate_save()
                    img.Save(outfile, ImageFormat.Bmp)
                Case "PNG"
                    compression = initiate_save()
                    img.Save(outfile, ImageFormat.Png)
                Case "GIF"
                    img.Save(outfile, ImageFormat.Gif)
                Case "JPG"
                    Dim jpegquality As Integer
                    jpegquality = init.Format.JPEGQuality
                    ' Quality 0 means unset and becomes 70. Without a JPEG encoder the Catch saves
                    ' with default settings.
                    If jpegquality = 0 Then jpegquality = 70
                    Try
                        Dim ImgCodecInfo As ImageCodecInfo = Nothing
                        Dim j As Integer
                        Dim CodecInfo As ImageCodecInfo() = ImageCodecInfo.GetImageEncoders
                        For j = 0 To CodecInfo.Length - 1
                            If CodecInfo(j).MimeType = "image/jpeg" Then
                                ImgCodecInfo = CodecInfo(j)
                            End If
                        Next
                        Dim M_enc As System.Drawing.Imaging.Encoder = System.Drawing.Imaging.Encoder.Quality
                        Dim M_params As New EncoderParameters(1)
                        Dim M_param As New EncoderParameter(M_enc, jpegquality)
                        M_params.Param(0) = M_param
                        img.Save(outfile, ImgCodecInfo, M_params)
                        Return True
                    Catch ex As Exception
                        img.Save(outfile, ImageFormat.Jpeg)
                        Return True
                    End Try
                Case Else
                    If compression = TiffCompression.Uncompressed Then
                        eps.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Compression, CLng(EncoderValue.CompressionNone))
                    ElseIf compression = TiffCompression.CCITT3_Group3_mono Then
                        eps.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Compression, CLng(EncoderValue.CompressionCCITT3))
                    ElseIf compression = TiffCompression.CCITT4_Group4_mono Then
                        eps.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Compression, CLng(EncoderValue.CompressionCCITT4))
                    Else
                        eps.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Compression, CLng(EncoderValue.CompressionLZW))
                    End If
                    ' codecinfo and eps must already have been set by checksyscompatibility.
                    img.Save(outfile, codecinfo, eps)

            End Select
            Return True
        Catch ex As Exception
            info.lasterror = "Error saving file"
            Return False
        End Try
    End Function
    Private Function increment(ByVal filename As String, ByVal num As Long) As String
        Dim i As Integer = -1
        Dim j As Long
        i = filename.IndexOf("[+")
        If i >= 0 Then
            Dim i1 = filename.IndexOf("]", i)
            Dim insert As String = filename.Substring(i, i1 - i + 1)
            Dim insert2 As String = insert
            insert = "1" & insert.Substring(2)
            insert = insert.Substring(0, insert.Length - 1)
            j = Val(insert)
            If j < 1 Then
                Return filename
            End If
            j = j + num - 1
            filename = filename.Replace(insert2, j.ToString.Substring(1))
            Return filename
        Else
            Return filename
        End If
    End Function
    'Pages array definitions
    Private Function createpagearray(ByVal pagestr As String, ByVal nrpages As Integer) As Boolean
        ' Parses a page list into pagesarray. Items are separated by commas, and each is a page or
        ' a range "a-b"; E, EE, EEE, EEEE and EEEEE stand for the last to the fifth-to-last page.
        ' With 10 pages, "1,5-3,E" gives {1, 5, 4, 3, 10} and "EE-E" gives {9, 10}. Numbers above
        ' the page count are clamped, while 0, blanks and other letters return False.
        Dim i As Integer
        Dim p() As String
        Dim fs As String
        Dim ls As String
        Dim s() As String
        Dim f As Integer
        Dim l As Integer
        Try
            If pagestr <> "" Then
                pagestr = pagestr.ToUpper
            Else
                Return False
            End If
            If nrpages < 1 Then Return False
            ReDim pagesarray(99999)
            i = 0
            ' A single number with no comma or dash, such as "4", becomes the range "4-4".
            If pagestr.IndexOf(",") = -1 And pagestr.IndexOf("-") = -1 Then
                pagestr = pagestr & "-" & pagestr
            End If
            p = pagestr.Split(",")
            For j As Integer = 0 To p.GetUpperBound(0)
                If p(j).IndexOf("-") = -1 Then
                    p(j) = p(j) & "-" & p(j)
                End If
                ' Only the first two parts are used, so "1-2-3" reads as 1-2, while "3-" has an
                ' empty end and fails.
                s = p(j).Split("-")
                Try
                    fs = s(0).Trim
                    ls = s(1).Trim
                    If fs = "" Or ls = "" Then Return False
                Catch ex As Exception
                    Return False
                End Try

                If fs.IndexOf("E") > -1 Then
                    If "E" = fs Then
                        fs = nrpages
                    ElseIf "EE" = fs Then
                        fs = nrpages - 1
                    ElseIf "EEE" = fs Then
                        fs = nrpages - 2
                    ElseIf "EEEE" = fs Then
                        fs = nrpages - 3
                    ElseIf "EEEEE" = fs Then
                        fs = nrpages - 4
                    Else
                        Return False
                    End If
                End If
                If ls.IndexOf("E") > -1 Then
                    If ls = "E" Then
                        ls = nrpages
                    ElseIf ls = "EE" Then
                        ls = nrpages - 1
                    ElseIf ls = "EEE" Then
                        ls = nrpages - 2
                    ElseIf ls = "EEEE" Then
                        ls = nrpages - 3
                    ElseIf ls = "EEEEE" Then
                        ls = nrpages - 4
                    Else
                        Return False
                    End If
                End If
                ' Val reads leading digits, so "3a" is 3 and "a" is 0, which fails below.
                f = Val(fs)
                l = Val(ls)
                If f < 1 Then Return False
                If l < 1 Then Return False
                ' 12 with 10 pages becomes 10, so "8-12" gives 8, 9, 10.
                If f > nrpages Then f = nrpages
                If l > nrpages Then l = nrpages
                If f = l Then
                    pagesarray(i) = f
                    i += 1
                ElseIf l > f Then
                    For i1 As Integer = f To l
                        pagesarray(i) = i1
                        i += 1
                    Next
                ElseIf l < f Then
                    ' A start above the end runs backwards: "5-3" gives 5, 4, 3.
                    For i1 As Integer = f To l Step -1
                        pagesarray(i) = i1
                        i += 1
                    Next
                End If
            Next
            ' Trims the array to the count written; more than 100000 entries throw and return
            ' False.
            ReDim Preserve pagesarray(i - 1)
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function
    ''' <summary>
    ''' Same grammar and limits as createpagearray, but it fills pagesarray_options. run uses the
    ''' result only for membership, so order and duplicates make no difference here.
    ''' </summary>
    Private Function createpagearray_options(ByVal pagestr As String, ByVal nrpages As Integer) As Boolean
        Dim i As Integer
        Dim p() As String
        Dim fs As String
        Dim ls As String
        Dim s() As String
        Dim f As Integer
        Dim l As Integer
        Try
            If pagestr <> "" Then
                pagestr = pagestr.ToUpper
            Else
                Return False
            End If
            If nrpages < 1 Then Return False
            ReDim pagesarray_options(99999)
            i = 0
            If pagestr.IndexOf(",") = -1 And pagestr.IndexOf("-") = -1 Then
                pagestr = pagestr & "-" & pagestr
            End If
            p = pagestr.Split(",")
            For j As Integer = 0 To p.GetUpperBound(0)
                If p(j).IndexOf("-") = -1 Then
                    p(j) = p(j) & "-" & p(j)
                End If
                s = p(j).Split("-")
                Try
                    fs = s(0).Trim
                    ls = s(1).Trim
                    If fs = "" Or ls = "" Then Return False
                Catch ex As Exception
                    Return False
                End Try

                If fs.IndexOf("E") > -1 Then
                    If "E" = fs Then
                        fs = nrpages
                    ElseIf "EE" = fs Then
                        fs = nrpages - 1
                    ElseIf "EEE" = fs Then
                        fs = nrpages - 2
                    ElseIf "EEEE" = fs Then
                        fs = nrpages - 3
                    ElseIf "EEEEE" = fs Then
                        fs = nrpages - 4
                    Else
                        Return False
                    End If
                End If
                If ls.IndexOf("E") > -1 Then
                    If ls = "E" Then
                        ls = nrpages
                    ElseIf ls = "EE" Then
                        ls = nrpages - 1
                    ElseIf ls = "EEE" Then
                        ls = nrpages - 2
                    ElseIf ls = "EEEE" Then
                        ls = nrpages - 3
                    ElseIf ls = "EEEEE" Then
                        ls = nrpages - 4
                    Else
                        Return False
                    End If
                End If
                f = Val(fs)
                l = Val(ls)
                If f < 1 Then Return False
                If l < 1 Then Return False
                If f > nrpages Then f = nrpages
                If l > nrpages Then l = nrpages
                If f = l Then
                    pagesarray_options(i) = f
                    i += 1
                ElseIf l > f Then
                    For i1 As Integer = f To l
                        pagesarray_options(i) = i1
                        i += 1
                    Next
                ElseIf l < f Then
                    For i1 As Integer = f To l Step -1
                        pagesarray_options(i) = i1
                        i += 1
                    Next
                End If
            Next
            ReDim Preserve pagesarray_options(i - 1)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Replaces img with a 24-bit copy once per page and creates a new g on it; when rebuilt is
    ''' already True it does nothing. Drawing options call it first so that they can use g.
    ''' </summary>
    Private Sub convertTo24bit()
        Try
            If Not rebuilt Then
                Dim bmptrans As New Bitmap(img.Width, img.Height, PixelFormat.Format24bppRgb)
                ' The copy gets the same resolution before drawing, so DrawImage(img, 0, 0), which
                ' scales by resolution, copies pixels one to one.
                bmptrans.SetResolution(xres, yres)
                Dim gtrans As Graphics = Graphics.FromImage(bmptrans)
                gtrans.DrawImage(img, 0, 0)
                img.Dispose()
                img = Nothing
                If Not g Is Nothing Then
                    g.Dispose()
                    g = Nothing
                End If
                img = bmptrans.Clone
                bmptrans.Dispose()
                bmptrans = Nothing
                gtrans.Dispose()
                gtrans = Nothing
                g = Graphics.FromImage(img)
                ' bits and rebuilt let initiate_save and the later options see the new state.
                bits = 24
                rebuilt = True
            End If
        Catch ex As Exception
            ' A failure is logged through errorhandling rather than returned, and errorhandling
            ' disposes img and the other shared objects.
            info.lasterror = "Error conversion to 24-bit"
            errorhandling(info.lasterror)
        End Try
    End Sub

    Private Sub createpageslist(ByVal typ As String)
        _annotation = True
    End Sub
    ''' <summary>
    ''' Draws op.Annotation.Text on img. The text may contain [+digits] (a counter), [*p] (current
    ''' page) and [*pp] (page count). It is placed either at a location in units or at a fixed
    ''' location 1 to 8, and its background, frame and colour raise minbits to what the output must
    ''' keep.
    ''' </summary>
    Private Function annotation() As Boolean
        Try
            convertTo24bit()
            imgwidth = img.Width
            imgheight = img.Height
            xres = img.HorizontalResolution
            yres = img.VerticalResolution
            Dim soutstring As String
            soutstring = op.Annotation.Text
            Dim fixedlocation As Integer
            fixedlocation = op.Annotation.FixedLocation
            ' 0 means unset and becomes 5. The layout below puts 1 to 3 on the top row (left,
            ' centre, right) and 4 to 6 on the bottom row.
            If fixedlocation = 0 Then
                fixedlocation = 5
            End If
            Dim mx As Double
            Dim ypos As Double
            mx = op.Annotation.Location.X
            ypos = op.Annotation.Location.Y
            ' Any non-zero explicit location overrides the fixed location.
            If (Not mx = 0 Or Not ypos = 0) And fixedlocation > 0 Then fixedlocation = 0
            If soutstring.IndexOf("[") <> -1 Then
                ' The digits after [+ are read behind a leading 1 and advanced by icounter − 1.
                ' "[+0001]" on the third counted page gives 10001 + 2 = 10003, which is written as
                ' "0003".
                Dim iadd = soutstring.IndexOf("[+")
                If iadd >= 0 Then
                    Dim i1 = soutstring.IndexOf("]", iadd)
                    Dim insert As String = soutstring.Substring(iadd, i1 - iadd + 1)
                    Dim insert2 As String = insert
                    insert = "1" & insert.Substring(2)
                    insert = insert.Substring(0, insert.Length - 1)
                    Dim je As Long
                    je = Val(insert)
                    je = je + icounter - 1
                    soutstring = soutstring.Replace(insert2, je.ToString.Substring(1))
                End If
                If soutstring.IndexOf("[*p]") <> -1 Then
                    soutstring = soutstring.Replace("[*p]", currentpage)
                End If
                If soutstring.IndexOf("[*pp]") <> -1 Then
                    soutstring = soutstring.Replace("[*pp]", info.pages)
                End If
            End If

            Dim drfnt As New Drawing.Font("Times New Roman", 11)
            If Not op.Annotation.Font Is Nothing Then
                drfnt = op.Annotation.Font
            End If
            ' Units to pixels: 1.5 inches at 200 dpi gives x = 300.
            If Not mx = 0 Then mx = mx * xres / (metric)
            If Not ypos = 0 Then ypos = ypos * yres / (metric)

            Dim requestedlocation As Integer = fixedlocation

            ' Locations 7 and 8 turn the page 90° or 270°, draw at top centre and turn it back, so
            ' the text runs along a side edge.
            If fixedlocation = 7 Then
                img.RotateFlip(RotateFlipType.Rotate90FlipNone)
                fixedlocation = 2
            ElseIf fixedlocation = 8 Then
                img.RotateFlip(RotateFlipType.Rotate270FlipNone)
                fixedlocation = 2
            End If

            Dim drcolor = Drawing.Color.Black
            If Not op.Annotation.ColorText = Drawing.Color.Empty Then
                drcolor = op.Annotation.ColorText
                ' Opaque black or white keeps the page bilevel. Semi-transparent black or white
                ' needs grey (4), and any other colour needs 8 bits.
                If drcolor = Drawing.Color.Black Or drcolor = Drawing.Color.White Then
                    If drcolor.A < 255 Then
                        minbits = Math.Max(minbits, 4)
                    End If
                Else
                    minbits = Math.Max(minbits, 8)
                End If
            End If
            Dim txtbrush As New SolidBrush(drcolor)

            Dim mysize As New SizeF

            ' The text is measured only when its height is needed, that is for bottom placement or
            ' a negative y.
            If ypos < 0 Or fixedlocation > 3 Then
                If op.Annotation.Opaque Or op.Annotation.Framed Then
                    soutstring = " " & soutstring
                End If
                mysize = g_textmeasure.MeasureString(soutstring, drfnt)
            End If
            Dim sformat = New StringFormat()
            If fixedlocation = 0 Then
                If op.Annotation.Alignment = AlignmentText.Center Then
                    sformat.Alignment = StringAlignment.Center
                ElseIf op.Annotation.Alignment = AlignmentText.Right Then
                    sformat.Alignment = StringAlignment.Far
                End If
                If mx < 0 Then
                    ' A negative x counts from the right edge, 8 px in, and right-aligns the text.
                    ' −1 inch at 300 dpi on a 2550 px page gives 2550 − 300 − 8 = 2242, where the
                    ' text ends.
                    mx = img.Width + mx - 8
                    sformat.Alignment = StringAlignment.Far
                End If
                If ypos < 0 Then
                    ' A negative y counts from the bottom and subtracts the measured text height
                    ' scaled by resolution/100.
                    ypos = img.Height + ypos - mysize.Height * yres / 100
                End If
            Else
                If fixedlocation = 3 Or fixedlocation = 6 Then
                    mx = img.Width - 8
                    sformat.Alignment = StringAlignment.Far
                ElseIf fixedlocation = 2 Or fixedlocation = 5 Then
                    mx = img.Width / 2
                    sformat.Alignment = StringAlignment.Center
                End If
                If fixedlocation > 3 Then
                    ' Bottom placements set the text one scaled text height, plus yres/100 pixels,
                    ' above the bottom edge.
                    ypos = img.Height - mysize.Height * yres / 100 - yres / 100
                End If
            End If
            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
            Dim tbrush As SolidBrush
            Dim framepen As Pen
            ' Opaque or framed text gets a box in ColorBackground, white when unset. The frame pen
            ' is xres/50 wide, which is 6 px at 300 dpi.
            If op.Annotation.Opaque Or op.Annotation.Framed Then
                mysize = g_textmeasure.MeasureString(soutstring, drfnt)
                Dim bcolor As Drawing.Color
                If op.Annotation.ColorBackground = Drawing.Color.Empty Then
                    bcolor = Drawing.Color.White
                    tbrush = New SolidBrush(bcolor)
                Else
                    bcolor = op.Annotation.ColorBackground
                    tbrush = New SolidBrush(bcolor)
                    If bcolor.R = 0 And bcolor.G = 0 And bcolor.B = 0 Then
                        If bcolor.A < 255 Then
                            minbits = Math.Max(minbits, 4)
                        End If
                    Else
                        minbits = Math.Max(minbits, 8)
                    End If
                End If
                framepen = New Pen(Drawing.Color.Black, (xres / 50))
                ' These offsets move the box and the text inward from the chosen edge by fractions
                ' of the text height.
                If fixedlocation > 0 And fixedlocation < 3 Then mx = mx + mysize.Height / 1.5
                If fixedlocation = 1 Then
                    mx = mx + mysize.Height / 1.5
                    ypos = ypos + mysize.Height / 2.5
                ElseIf fixedlocation = 2 Then
                    ypos = ypos + mysize.Height / 2.5
                ElseIf fixedlocation = 3 Then
                    mx = mx - mysize.Height / 1.5
                    ypos = ypos + mysize.Height / 2.5
                ElseIf fixedlocation = 4 Then
                    mx = mx + mysize.Height / 1.5
                    ypos = ypos - mysize.Height / 2.5
                ElseIf fixedlocation = 5 Then
                    ypos = ypos - mysize.Height / 2.5
                ElseIf fixedlocation = 6 Then
                    mx = mx - mysize.Height / 1.5
                    ypos = ypos - mysize.Height / 2.5
                ElseIf fixedlocation = 7 Then
                    ypos = ypos + mysize.Height / 2.5
                ElseIf fixedlocation = 8 Then
                    ypos = ypos + mysize.Height / 2.5
                End If
                Dim box1 As Rectangle
                ' The box follows the alignment: centred and right-aligned boxes extend to the
                ' left of mx, while left-aligned ones start at mx.
                If sformat.Alignment = StringAlignment.Center Then
                    box1 = New Rectangle(mx - mysize.Width * xres / 100 / 2, ypos, mysize.Width * xres / 100 + mysize.Height * xres / 100 / 6, mysize.Height * yres / 100)
                    If op.Annotation.Framed Then
                        g.DrawRectangle(framepen, box1)
                    End If
                    If op.Annotation.Opaque Then
                        g.FillRectangle(tbrush, box1)
                    End If
                ElseIf sformat.Alignment = StringAlignment.Far Then
                    box1 = New Rectangle(mx - mysize.Width * xres / 100, ypos, mysize.Width * xres / 100 + mysize.Height * xres / 100 / 6, mysize.Height * yres / 100)
                    If op.Annotation.Framed Then
                        g.DrawRectangle(framepen, box1)
                    End If
                    If op.Annotation.Opaque Then
                        g.FillRectangle(tbrush, box1)
                    End If
                Else
                    box1 = New Rectangle(mx, ypos, mysize.Width * xres / 100 + mysize.Height * xres / 100 / 4, mysize.Height * yres / 100)
                    If op.Annotation.Framed Then
                        g.DrawRectangle(framepen, box1)
                    End If
                    If op.Annotation.Opaque Then
                        g.FillRectangle(tbrush, box1)
                    End If
                End If
            End If
            ' The text is drawn after the box so that it stays on top of an opaque fill.
            g.DrawString(soutstring, drfnt, txtbrush, mx, ypos, sformat)
            If requestedlocation = 7 Then
                img.RotateFlip(RotateFlipType.Rotate270FlipNone)
            ElseIf requestedlocation = 8 Then
                img.RotateFlip(RotateFlipType.Rotate90FlipNone)
            End If
            ' g is released here. Later drawing options get a new one, either because run clears
            ' rebuilt before them or because they call Graphics.FromImage themselves.
            g.Dispose()
            g = Nothing
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Draws each entry of Specs in the form x;y;font;colour;alignment;text. It visits indices 0 to
    ''' 100 and skips empty entries and entries without a semicolon. Coordinates are in units, fonts
    ''' 1 to 3 come from op.MultilineAnnotation, and placeholders work as in annotation.
    ''' </summary>
    Private Function annotation_multi() As Boolean
        Dim specindex As Integer
        Try
            convertTo24bit()
            imgwidth = img.Width
            imgheight = img.Height
            xres = img.HorizontalResolution
            yres = img.VerticalResolution
            Dim soutstring As String
            Dim spc() As String
            Dim mx As Double
            Dim ypos As Double

            soutstring = ""
            specindex = 0

            Do
                soutstring = Specs(specindex)
                If soutstring <> "" Then
                    If soutstring.IndexOf(";") > -1 Then
                        ' Three semicolons are appended so that missing trailing fields become
                        ' empty. An entry still needs at least two semicolons of its own: "x;y"
                        ' has no sixth field, and the whole call fails. Text after a further
                        ' semicolon is dropped.
                        soutstring = soutstring & ";;;"
                        spc = soutstring.Split(";")
                        soutstring = spc(5)
                        ' The string-to-number conversion throws on non-numeric coordinates, which
                        ' ends the call with False.
                        mx = spc(0)
                        ypos = spc(1)
                        Dim drfnt As New Drawing.Font("Times New Roman", 11)

                        If Val(spc(2)) > 0 Then
                            Try
                                ' Font 0, or any number other than 1 to 3, keeps Times New Roman
                                ' 11 point.
                                Select Case Val(spc(2))
                                    Case 1
                                        drfnt = op.MultilineAnnotation.Font1
                                    Case 2
                                        drfnt = op.MultilineAnnotation.Font2
                                    Case 3
                                        drfnt = op.MultilineAnnotation.Font3
                                End Select
                            Catch ex As Exception
                                drfnt = New Drawing.Font("Times New Roman", 11)
                            End Try
                        End If

                        Dim textcolor = Drawing.Color.Black
                        ' Red, green and blue (1 to 3) need 8 bits; white (4) and black keep the
                        ' page bilevel.
                        Select Case Val(spc(3))
                            Case 1
                                textcolor = Drawing.Color.Red
                                minbits = Math.Max(minbits, 8)
                            Case 2
                                textcolor = Drawing.Color.Green
                                minbits = Math.Max(minbits, 8)
                            Case 3
                                textcolor = Drawing.Color.Blue
                                minbits = Math.Max(minbits, 8)
                            Case 4
                                textcolor = Drawing.Color.White
                            Case Else
                                textcolor = Drawing.Color.Black
                        End Select

                        Dim sformat = New StringFormat()
                        sformat.Alignment = StringAlignment.Near
                        Select Case Val(spc(4))
                            Case AlignmentText.Center
                                sformat.Alignment = StringAlignment.Center
                            Case AlignmentText.Right
                                sformat.Alignment = StringAlignment.Far
                        End Select
                        If Not mx = 0 Then mx = mx * xres / (metric)
                        If Not ypos = 0 Then ypos = ypos * yres / (metric)
                        ' Negative coordinates count from the right or bottom edge without
                        ' subtracting the text size, unlike in annotation.
                        If mx < 0 Then
                            mx = img.Width + mx
                        End If
                        If ypos < 0 Then
                            ypos = img.Height + ypos
                        End If
                        If soutstring.IndexOf("[") <> -1 Then
                            Dim iadd = soutstring.IndexOf("[+")
                            If iadd >= 0 Then
                                Dim i1 = soutstring.IndexOf("]", iadd)
                                Dim insert As String = soutstring.Substring(iadd, i1 - iadd + 1)
                                Dim insert2 As String = insert
                                insert = "1" & insert.Substring(2)
                                insert = insert.Substring(0, insert.Length - 1)
                                Dim je As Long
                                je = Val(insert)
                                je = je + icounter - 1
                                soutstring = soutstring.Replace(insert2, je.ToString.Substring(1))
                            End If
                            If soutstring.IndexOf("[*p]") <> -1 Then
                                soutstring = soutstring.Replace("[*p]", currentpage)
                            End If
                            If soutstring.IndexOf("[*pp]") <> -1 Then
                                soutstring = soutstring.Replace("[*pp]", info.pages)
                            End If
                        End If
                        Dim txtbrush As New SolidBrush(textcolor)
                        g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
                        g.DrawString(soutstring, drfnt, txtbrush, mx, ypos, sformat)
                    End If
                End If
                specindex += 1
            Loop Until specindex > 100
            ' Relies on g existing. convertTo24bit at the start provides it, because run clears
            ' rebuilt before this call.
            g.Dispose()
            g = Nothing
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Draws bmp_insert onto img at the op.Image position and size, optionally with white made
    ''' transparent and with partial opacity.
    ''' </summary>
    Private Function imageinsert() As Boolean
        Try
            Dim insertbits As Integer
            convertTo24bit()
            imgwidth = img.Width
            imgheight = img.Height
            xres = img.HorizontalResolution
            yres = img.VerticalResolution
            Dim mx As Integer
            Dim ypos As Integer
            Dim h As Integer
            Dim w As Integer
            Dim o As Integer
            Dim whitetransparent As Boolean
            mx = CInt(op.Image.PointF.X * xres / metric)
            ypos = CInt(op.Image.PointF.Y * yres / metric)
            w = CInt(op.Image.SizeF.Width * xres / metric)
            h = CInt(op.Image.SizeF.Height * yres / metric)
            o = op.Image.Opacity
            whitetransparent = op.Image.MakeWhiteTransparent
            insertbits = System.Drawing.Image.GetPixelFormatSize(bmp_insert.PixelFormat)
            ' A 1-bit insert keeps the page bilevel unless it is partly transparent, which needs
            ' 4. Other inserts raise minbits to their own depth, with 4 counted as 8.
            If insertbits = 1 Then
                If o < Opacity.OpacityFull And o > 0 Then
                    minbits = Math.Max(minbits, 4)
                End If
            Else
                If insertbits = 4 Then insertbits = 8
                minbits = Math.Max(minbits, insertbits)
            End If
            ' With no size given, the insert keeps its physical size: 600 px at 200 dpi is 3
            ' inches, which is 900 px on a 300 dpi page. With one side given, the other keeps the
            ' insert's aspect ratio.
            If w = 0 And h = 0 Then
                w = bmp_insert.Width / bmp_insert.HorizontalResolution * xres
                h = bmp_insert.Height / bmp_insert.VerticalResolution * yres
            ElseIf w > 0 And h = 0 Then
                h = (w * bmp_insert.Height) / bmp_insert.Width
            ElseIf h > 0 And w = 0 Then
                w = (h * bmp_insert.Width) / bmp_insert.Height
            End If
            ' Negative positions count from the right or bottom edge to the far side of the
            ' insert.
            If mx < 0 Then mx = imgwidth + mx - w
            If ypos < 0 Then ypos = imgheight + ypos - h
            ' MakeTransparent changes bmp_insert itself, so the change carries over to the
            ' following pages.
            If whitetransparent Then bmp_insert.MakeTransparent(Color.White)
            g = Graphics.FromImage(img)
            If o = Opacity.OpacityFull Or o = 0 Then
                g.DrawImage(bmp_insert, New Rectangle(mx, ypos, w, h), New Rectangle(0, 0, bmp_insert.Width, bmp_insert.Height), GraphicsUnit.Pixel)
            Else
                Dim alpha As Double
                ' Opacity is scaled into the alpha row of a colour matrix: 51 gives 0.2, which
                ' blends the insert at one fifth strength.
                alpha = o / 255
                Dim matrix As Single()()
                matrix = New Single()() {New Single() {1, 0, 0, 0, 0}, New Single() {0, 1, 0, 0, 0}, New Single() {0, 0, 1, 0, 0}, New Single() {0, 0, 0, alpha, 0}, New Single() {0, 0, 0, 0, 1}}
                Dim alphaMatrix As ColorMatrix
                alphaMatrix = New ColorMatrix(matrix)
                Dim attributes As New ImageAttributes()
                attributes.SetColorMatrix(alphaMatrix, ColorMatrixFlag.[Default], ColorAdjustType.Bitmap)

                g.DrawImage(bmp_insert, New Rectangle(mx, ypos, w, h), 0, 0, bmp_insert.Width, bmp_insert.Height, GraphicsUnit.Pixel, attributes)
            End If
            g.Dispose()
            g = Nothing
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Draws op.Watermark.Text across the page, either as semi-transparent solid text or as an
    ''' outline. The three digits of Watermark.Type set style, height and size.
    ''' </summary>
    Private Function watermark() As Boolean
        Dim wmtype As String
        Dim w1 As Integer
        Dim w2 As Integer
        Dim w3 As Integer
        Dim ypos As Integer
        Dim ty As Integer
        Dim myString As String
        Try
            convertTo24bit()
            imgwidth = img.Width
            imgheight = img.Height
            xres = img.HorizontalResolution
            yres = img.VerticalResolution
            myString = op.Watermark.Text
            ty = op.Watermark.Type
            ' The digits mean: first 1 outline, otherwise solid; second 1 upper quarter, 3 lower
            ' quarter, otherwise middle; third 1 large, 3 small, otherwise medium. 0 becomes 222.
            If ty = 0 Then
                ty = 222
            End If
            w1 = 2
            w2 = 2
            w3 = 2
            ' Each digit is read in turn, and a missing one keeps 2: type 13 gives outline, lower
            ' quarter, medium.
            Try
                w1 = Val(ty.ToString.Substring(0, 1))
                w2 = Val(ty.ToString.Substring(1, 1))
                w3 = Val(ty.ToString.Substring(2, 1))
            Catch ex As Exception

            End Try
            wmtype = "S"
            If w1 = 1 Then
                wmtype = "O"
            Else
                wmtype = "S"
            End If

            If w2 = 1 Then
                ypos = imgheight / 4
            ElseIf w2 = 3 Then
                ypos = imgheight - imgheight / 4
            Else
                ypos = imgheight / 2
            End If

            g = Graphics.FromImage(img)
            g.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
            If wmtype = "S" Then
                Dim myCustFont As Drawing.Font
                Dim mySF As StringFormat
                Dim myBrush As SolidBrush
                Dim newcolor As Drawing.Color
                Dim fs As Double
                If w3 = 1 Then
                    ' The solid font is 4 × fs pixels: medium at 300 dpi gives fs 75, so the
                    ' letters are 300 px. It is drawn with alpha 65, or 120 without compatibility.
                    fs = 35 * xres / 100
                ElseIf w3 = 3 Then
                    fs = 20 * xres / 100
                Else
                    fs = 25 * xres / 100
                End If
                newcolor = Drawing.Color.Black
                If syscompatible Then
                    newcolor = Drawing.Color.FromArgb(65, 0, 0, 0)
                Else
                    newcolor = Drawing.Color.FromArgb(120, 0, 0, 0)
                End If
                myCustFont = New Drawing.Font("Arial", fs * 4, FontStyle.Bold, GraphicsUnit.Pixel)
                mySF = New StringFormat()
                mySF.Alignment = StringAlignment.Center
                myBrush = New SolidBrush(newcolor)

                g.DrawString(myString, myCustFont, myBrush, imgwidth / 2, ypos - fs / 2, mySF)

                minbits = Math.Max(minbits, 4) 'don't need borderline color, Need the b/w for replacement and black for middile is ok

            Else 'Outline the text
                Dim myCustFont As Drawing.Font
                Dim mySize2 As Double
                Dim mySF As StringFormat
                Dim myGrPath As Drawing2D.GraphicsPath
                Dim myPen As Pen
                Dim newcolor1 As Drawing.Color
                newcolor1 = Drawing.Color.Black
                If syscompatible Then
                    newcolor1 = Drawing.Color.FromArgb(136, 0, 0, 0)
                Else
                    newcolor1 = Drawing.Color.FromArgb(136, 0, 0, 0)
                End If
                If w3 = 1 Then
                    mySize2 = 100
                ElseIf w3 = 3 Then
                    mySize2 = 55
                Else
                    mySize2 = 70
                End If

                myCustFont = New Drawing.Font("Arial", mySize2, FontStyle.Bold, GraphicsUnit.Pixel)
                mySF = New StringFormat()
                mySF.Alignment = StringAlignment.Center
                myGrPath = New Drawing2D.GraphicsPath()
                ' The outline path size is mySize2 × xres / 72: medium at 300 dpi gives 70 × 300 /
                ' 72 ≈ 292. It is traced with a pen of xres / 96 × 2 pixels.
                myGrPath.AddString(myString, myCustFont.FontFamily, myCustFont.Style, (myCustFont.Size * xres / 72), New Point((imgwidth / 2), (ypos - (mySize2 * 2))), mySF)
                myPen = New Pen(newcolor1, (xres / 96) * 2)
                g.DrawPath(myPen, myGrPath)
                minbits = Math.Max(minbits, 4)

            End If

            g.Dispose()
            g = Nothing
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets the page's dpi to op.Resolution. With Resample or a Parity it also resizes the pixels
    ''' to keep the physical size. Missing values are taken from the page and written back into
    ''' op.Resolution, where later pages see them.
    ''' </summary>
    Private Function resolution() As Boolean
        Try
            imgwidth = img.Width
            imgheight = img.Height
            xres = img.HorizontalResolution
            yres = img.VerticalResolution
            If op.Resolution.Horizontal < 1 Then op.Resolution.Horizontal = xres
            If op.Resolution.Vertical = 0 Then op.Resolution.Vertical = yres
            If op.Resolution.Resample Or op.Resolution.Parity > 0 Then
                If Not g Is Nothing Then
                    g.Dispose()
                    g = Nothing
                End If
                ' 2550 px at 300 dpi resampled to 200 dpi gives 1700 px.
                Dim width As Integer = imgwidth / xres * op.Resolution.Horizontal
                Dim height As Integer = imgheight / yres * op.Resolution.Vertical
                Dim parity As Integer = op.Resolution.Parity
                ' Parity trims down to a multiple: 1700 with parity 16 gives 1696.
                If parity > 0 Then
                    width = width - (width Mod parity)
                    height = height - (height Mod parity)
                End If
                Dim bmp As New Drawing.Bitmap(width, height, PixelFormat.Format24bppRgb)
                Dim g1 As Drawing.Graphics = Drawing.Graphics.FromImage(bmp)
                Dim sourceRectangle As New Rectangle(0, 0, img.Width, img.Height)
                Dim destinationRectangle As New Rectangle(0, 0, width, height)
                g1.DrawImage(img, destinationRectangle, sourceRectangle, GraphicsUnit.Pixel)
                img.Dispose()
                img = Nothing
                img = bmp.Clone
                bmp.Dispose()
                bmp = Nothing
                g1.Dispose()
                g1 = Nothing
                g = Graphics.FromImage(img)
                bits = 24
            Else
                ' Without resampling only the stored dpi changes, so the physical size changes
                ' instead.
                convertTo24bit()
            End If
            img.SetResolution(op.Resolution.Horizontal, op.Resolution.Vertical)
            xres = op.Resolution.Horizontal
            yres = op.Resolution.Vertical
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Scales img to a new pixel size. Relative mode adds to the current size and absolute mode
    ''' sets it, each in pixels or in units; an unset side follows the physical aspect ratio.
    ''' </summary>
    Private Function resize() As Boolean
        Try
            convertTo24bit()
            imgwidth = img.Width
            imgheight = img.Height
            xres = img.HorizontalResolution
            yres = img.VerticalResolution
            Dim physicalheight As Double
            Dim physicalwidth As Double
            Dim hnew As Integer
            Dim wnew As Integer
            wnew = 0
            hnew = 0
            If op.Resize.Relative And Not op.Resize.asPixels Then
                If Not op.Resize.SizeF.Width = 0 Then wnew = imgwidth + (op.Resize.SizeF.Width * xres / (metric))
                If Not op.Resize.SizeF.Height = 0 Then hnew = imgheight + (op.Resize.SizeF.Height * yres / (metric))
            ElseIf op.Resize.Relative And op.Resize.asPixels Then
                If Not op.Resize.SizeF.Width = 0 Then wnew = imgwidth + (op.Resize.SizeF.Width)
                If Not op.Resize.SizeF.Height = 0 Then hnew = imgheight + (op.Resize.SizeF.Height)
            ElseIf op.Resize.asPixels Then
                If op.Resize.SizeF.Width > 0 Then wnew = op.Resize.SizeF.Width
                If op.Resize.SizeF.Height > 0 Then hnew = op.Resize.SizeF.Height
            Else
                If op.Resize.SizeF.Width > 0 Then wnew = (op.Resize.SizeF.Width) * xres / (metric)
                If op.Resize.SizeF.Height > 0 Then hnew = (op.Resize.SizeF.Height) * yres / (metric)
            End If
            ' An A4 page at 300 dpi, 2480 × 3508 px, set to 1240 px wide gets 1240 × (3508 / 2480)
            ' = 1754 px high.
            If wnew > 0 And hnew = 0 Then hnew = wnew * (imgheight / img.VerticalResolution / (imgwidth / img.HorizontalResolution))
            If hnew > 0 And wnew = 0 Then wnew = hnew * (imgwidth / img.HorizontalResolution / (imgheight / img.VerticalResolution))
            ' If both sides end up 0, the Bitmap constructor throws and the call fails.
            Dim bmp As New Drawing.Bitmap(CInt(wnew), CInt(hnew), PixelFormat.Format24bppRgb)
            Dim g1 As Drawing.Graphics = Drawing.Graphics.FromImage(bmp)
            g1.Clear(Drawing.Color.White)
            g1.DrawImage(img, New Rectangle(0, 0, wnew, hnew), New Rectangle(0, 0, imgwidth, imgheight), GraphicsUnit.Pixel)
            If Not g Is Nothing Then g.Dispose()
            img.Dispose()
            img = bmp.Clone
            bmp.Dispose()
            bmp = Nothing
            g1.Dispose()
            g1 = Nothing
            g = Graphics.FromImage(img)
            ' AdjustResolution keeps the physical size: 2480 px at 300 dpi scaled to 1240 px
            ' becomes 150 dpi. Otherwise the dpi stays the same and the page prints smaller.
            If op.Resize.AdjustResolution Then
                physicalwidth = imgwidth / xres  'Physical dimension in inches or cm
                physicalheight = imgheight / yres
                xres = CInt(img.Width / physicalwidth)
                yres = CInt(img.Height / physicalheight)
            End If
            img.SetResolution(xres, yres)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Places img on a larger white page. Sizes are added or set, in pixels or in units; only
    ''' positive values count, and the canvas never becomes smaller than the image.
    ''' </summary>
    Private Function canvas() As Boolean
        Try
            convertTo24bit()
            imgwidth = img.Width
            imgheight = img.Height
            xres = img.HorizontalResolution
            yres = img.VerticalResolution
            Dim align As Integer
            Dim bmp As Bitmap
            Dim wt As Integer
            Dim ht As Integer
            Dim g2 As Graphics
            Dim x As Integer
            Dim y As Integer
            wt = imgwidth
            ht = imgheight
            If op.Canvas.Relative And op.Canvas.asPixels Then
                If op.Canvas.SizeF.Width > 0 Then wt = CInt(imgwidth + (op.Canvas.SizeF.Width))
                If op.Canvas.SizeF.Height > 0 Then ht = CInt(imgheight + (op.Canvas.SizeF.Height))
            ElseIf op.Canvas.Relative And Not op.Canvas.asPixels Then
                If op.Canvas.SizeF.Width > 0 Then wt = CInt(imgwidth + (op.Canvas.SizeF.Width * xres / (metric)))
                If op.Canvas.SizeF.Height > 0 Then ht = CInt(imgheight + (op.Canvas.SizeF.Height * yres / (metric)))
            ElseIf op.Canvas.asPixels Then
                If op.Canvas.SizeF.Width > 0 Then wt = CInt(op.Canvas.SizeF.Width)
                If op.Canvas.SizeF.Height > 0 Then ht = CInt(op.Canvas.SizeF.Height)
            Else
                If op.Canvas.SizeF.Width > 0 Then wt = CInt(op.Canvas.SizeF.Width * xres / (metric))
                If op.Canvas.SizeF.Height > 0 Then ht = CInt(op.Canvas.SizeF.Height * yres / (metric))
            End If
            If wt < img.Width Then wt = img.Width
            If ht < img.Height Then ht = img.Height

            align = op.Canvas.Alignment
            bmp = New Drawing.Bitmap(wt, ht, PixelFormat.Format24bppRgb)
            g2 = Drawing.Graphics.FromImage(bmp)
            g2.Clear(Drawing.Color.White)
            x = 0
            y = 0
            ' Alignment 1 is centre, 2 top centre, 3 right middle, 4 bottom centre, 5 left middle,
            ' 6 top right, 7 bottom right, 8 bottom left and 9 top left; any other value is top
            ' right. A 2480 px page on a 3000 px canvas with alignment 1 starts at x = 260.
            Select Case align
                Case 1
                    x = (wt - imgwidth) / 2
                    y = (ht - imgheight) / 2
                Case 2
                    x = (wt - imgwidth) / 2
                    y = 0
                Case 3
                    x = (wt - imgwidth)
                    y = (ht - imgheight) / 2
                Case 4
                    x = (wt - imgwidth) / 2
                    y = (ht - imgheight)
                Case 5
                    x = 0
                    y = (ht - imgheight) / 2
                Case 6
                    x = (wt - imgwidth)
                    y = 0
                Case 7
                    x = (wt - imgwidth)
                    y = (ht - imgheight)
                Case 8
                    x = 0
                    y = (ht - imgheight)
                Case 9
                    x = 0
                    y = 0
                Case Else
                    x = (wt - imgwidth)
                    y = 0
            End Select

            g2.DrawImage(img, New Rectangle(x, y, imgwidth, imgheight), New Rectangle(0, 0, imgwidth, imgheight), GraphicsUnit.Pixel)
            If Not g Is Nothing Then g.Dispose()
            img.Dispose()
            img = bmp.Clone
            bmp.Dispose()
            bmp = Nothing
            g2.Dispose()
            g2 = Nothing

            img.SetResolution(xres, yres)
            g = Graphics.FromImage(img)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Paints a translucent rectangle over part of img. The rectangle is in units, a negative x or
    ''' y counts from the right or bottom edge, and a side of zero fails.
    ''' </summary>
    Private Function highlight() As Boolean
        Try
            Dim bmp As Bitmap
            Dim g2 As Graphics
            Dim c1 As Color
            Dim mx As Integer
            Dim ypos As Integer
            Dim w As Integer
            Dim h As Integer
            convertTo24bit()
            imgwidth = img.Width
            imgheight = img.Height
            xres = img.HorizontalResolution
            yres = img.VerticalResolution
            mx = CInt(op.Highlight.RectangleF.X * xres / metric)
            ypos = CInt(op.Highlight.RectangleF.Y * yres / metric)
            w = CInt(op.Highlight.RectangleF.Width * xres / metric)
            h = CInt(op.Highlight.RectangleF.Height * yres / metric)
            If mx < 0 Then mx = imgwidth + mx - w
            If ypos < 0 Then ypos = imgheight + ypos - h
            If w = 0 Or h = 0 Then Return False
            ' An unset colour is yellow and needs 8 bits; black keeps the page bilevel unless it
            ' is translucent.
            If op.Highlight.Color = Color.Empty Then
                c1 = Color.Yellow
                minbits = Math.Max(minbits, 8)
            Else
                c1 = op.Highlight.Color
                If c1.R = 0 And c1.G = 0 And c1.B = 0 Then
                    If c1.A < 255 Then
                        minbits = Math.Max(minbits, 4)
                    End If
                Else
                    minbits = Math.Max(minbits, 8)
                End If
            End If
            g = Graphics.FromImage(img)
            ' The colour's own alpha is replaced by 128, so the fill covers at half strength and
            ' the content stays visible.
            If bits > 1 Or c1.A < 255 Then
                c1 = Color.FromArgb(128, c1)
                Dim highbrush As New SolidBrush(c1)
                g.FillRectangle(highbrush, New Rectangle(mx, ypos, w, h))
                minbits = Math.Max(minbits, 4)
            Else
                bmp = New Bitmap(w, h, PixelFormat.Format24bppRgb)
                g2 = Graphics.FromImage(bmp)
                g2.Clear(Color.White)
                g2.DrawImage(img, New Rectangle(0, 0, w, h), New Rectangle(mx, ypos, w, h), GraphicsUnit.Pixel)
                bmp.MakeTransparent(Color.White)
                Dim f As SolidBrush
                f = New SolidBrush(c1)
                g.FillRectangle(f, New Rectangle(mx, ypos, w, h))
                g.DrawImage(bmp, New Rectangle(mx, ypos, w, h), New Rectangle(0, 0, w, h), GraphicsUnit.Pixel)
                g2.Dispose()
                g2 = Nothing
                bmp.Dispose()
                bmp = Nothing
            End If
            img.SetResolution(xres, yres)
            g.Dispose()
            g = Nothing
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Covers a rectangle with an opaque colour, black when unset. It changes the pixels of img
    ''' rather than adding an overlay. Negative coordinates count from the far edges, and a size
    ''' that is not positive fails.
    ''' </summary>
    Private Function redaction() As Boolean
        Try
            convertTo24bit()
            imgwidth = img.Width
            imgheight = img.Height
            xres = img.HorizontalResolution
            yres = img.VerticalResolution
            Dim c1 As Color
            Dim mx As Integer
            Dim ypos As Integer
            Dim w As Integer
            Dim h As Integer
            mx = CInt(op.Redaction.RectangleF.X * xres / metric)
            ypos = CInt(op.Redaction.RectangleF.Y * yres / metric)
            w = CInt(op.Redaction.RectangleF.Width * xres / metric)
            h = CInt(op.Redaction.RectangleF.Height * yres / metric)
            c1 = op.Redaction.OtherColor
            If op.Redaction.OtherColor = Color.Empty Then
                c1 = Color.Black
            End If
            If mx < 0 Then mx = imgwidth + mx - w
            If ypos < 0 Then ypos = imgheight + ypos - h
            If w <= 0 Or h <= 0 Then Return False
            If Not c1 = Color.Black Then
                If Not c1 = Color.White Then
                    minbits = Math.Max(minbits, 8)
                End If
            End If
            g = Graphics.FromImage(img)
            Dim f As New SolidBrush(c1)
            g.FillRectangle(f, New Rectangle(mx, ypos, w, h))
            g.Dispose()
            g = Nothing
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Cuts a rectangle out of img into a new white-backed 24-bit page. Negative coordinates count
    ''' from the far edges, a side that rounds to 0 pixels runs to the image edge, and any area
    ''' outside the source stays white.
    ''' </summary>
    Private Function crop() As Boolean
        Try
            Dim g2 As Graphics
            Dim bmp As Bitmap
            Dim mx As Integer
            Dim ypos As Integer
            Dim w As Integer
            Dim h As Integer
            convertTo24bit()
            imgwidth = img.Width
            imgheight = img.Height
            xres = img.HorizontalResolution
            yres = img.VerticalResolution
            mx = CInt(op.Crop.RectangleF.X * xres / metric)
            ypos = CInt(op.Crop.RectangleF.Y * yres / metric)
            w = CInt(op.Crop.RectangleF.Width * xres / metric)
            h = CInt(op.Crop.RectangleF.Height * yres / metric)
            If mx < 0 Then mx = imgwidth + mx - w
            If ypos < 0 Then ypos = imgheight + ypos - h
            If w = 0 Then w = imgwidth - mx
            If h = 0 Then h = imgheight - ypos
            bmp = New Bitmap(w, h, PixelFormat.Format24bppRgb)
            g2 = Drawing.Graphics.FromImage(bmp)
            g2.Clear(Drawing.Color.White)
            g2.DrawImage(img, New Rectangle(0, 0, w, h), New Rectangle(mx, ypos, w, h), GraphicsUnit.Pixel)
            bmp.SetResolution(xres, yres)
            If Not g Is Nothing Then g.Dispose()
            img.Dispose()
            img = bmp.Clone
            bmp.Dispose()
            bmp = Nothing
            g2.Dispose()
            g2 = Nothing
            g = Graphics.FromImage(img)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Moves the content by op.Shift on a page of the same size. 0.5 inch at 200 dpi moves it 100
    ''' px; the uncovered strip turns white and the opposite strip is lost.
    ''' </summary>
    Private Function shift() As Boolean
        Try
            Dim g2 As Graphics
            Dim bmp As Bitmap
            Dim mx As Integer
            Dim ypos As Integer
            convertTo24bit()
            imgwidth = img.Width
            imgheight = img.Height
            xres = img.HorizontalResolution
            yres = img.VerticalResolution
            mx = CInt(op.Shift.PointF.X * xres / metric)
            ypos = CInt(op.Shift.PointF.Y * yres / metric)
            bmp = New Bitmap(img.Width, img.Height, PixelFormat.Format24bppRgb)
            g2 = Drawing.Graphics.FromImage(bmp)
            g2.Clear(Drawing.Color.White)
            g2.DrawImage(img, New Rectangle(mx, ypos, img.Width, img.Height), New Rectangle(0, 0, img.Width, img.Height), GraphicsUnit.Pixel)
            bmp.SetResolution(xres, yres)
            If Not g Is Nothing Then g.Dispose()
            img.Dispose()
            img = bmp.Clone
            bmp.Dispose()
            bmp = Nothing
            g2.Dispose()
            g2 = Nothing
            g = Graphics.FromImage(img)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Whitens margins of the given widths: the inner rectangle is copied unchanged and the strips
    ''' around it stay white, so 0.5 inch at 300 dpi blanks 150 px. If all margins round to 0, the
    ''' call fails.
    ''' </summary>
    Private Function borders() As Boolean
        Try
            Dim g2 As Graphics
            Dim bmp As Bitmap
            Dim l As Integer
            Dim t As Integer
            Dim r As Integer
            Dim b As Integer

            convertTo24bit()
            imgwidth = img.Width
            imgheight = img.Height
            xres = img.HorizontalResolution
            yres = img.VerticalResolution
            l = CInt(op.Borders.Left * xres / metric)
            t = CInt(op.Borders.Top * yres / metric)
            r = CInt(op.Borders.Right * xres / metric)
            b = CInt(op.Borders.Bottom * yres / metric)

            If l = 0 And t = 0 And r = 0 And b = 0 Then Return False
            bmp = New Bitmap(img.Width, img.Height, PixelFormat.Format24bppRgb)

            g2 = Drawing.Graphics.FromImage(bmp)
            g2.Clear(Drawing.Color.White)
            g2.DrawImage(img, New Rectangle(l, t, (img.Width - l - r), (img.Height - t - b)), New Rectangle(l, t, (img.Width - l - r), (img.Height - t - b)), GraphicsUnit.Pixel)
            bmp.SetResolution(xres, yres)
            If Not g Is Nothing Then g.Dispose()
            img.Dispose()
            img = bmp.Clone
            bmp.Dispose()
            bmp = Nothing
            g2.Dispose()
            g2 = Nothing
            g = Graphics.FromImage(img)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rotates img in place by op.Rotation. The conditional variants compare physical width and
    ''' height (pixels / dpi), so orientation is judged on paper size.
    ''' </summary>
    Private Function rotate() As Boolean
        Try
            If op.Rotation = Rotation.Clockwise90 Then
                img.RotateFlip(RotateFlipType.Rotate90FlipNone)
            ElseIf op.Rotation = Rotation.Upside180 Then
                img.RotateFlip(RotateFlipType.Rotate180FlipNone)
                convertTo24bit()
            ElseIf op.Rotation = Rotation.CounterClockwise270 Then
                img.RotateFlip(RotateFlipType.Rotate270FlipNone)
            ElseIf op.Rotation = Rotation.IfWidthMoreThanHeight90 Then
                If img.Width / img.HorizontalResolution > img.Height / img.VerticalResolution Then img.RotateFlip(RotateFlipType.Rotate90FlipNone)
            ElseIf op.Rotation = Rotation.IfWidthMoreThanHeight270 Then
                If img.Width / img.HorizontalResolution > img.Height / img.VerticalResolution Then img.RotateFlip(RotateFlipType.Rotate270FlipNone)
            ElseIf op.Rotation = Rotation.IfHeightMoreThanWidth90 Then
                If img.Width / img.HorizontalResolution < img.Height / img.VerticalResolution Then img.RotateFlip(RotateFlipType.Rotate90FlipNone)
            ElseIf op.Rotation = Rotation.IfHeightMoreThanWidth270 Then
                If img.Width / img.HorizontalResolution < img.Height / img.VerticalResolution Then img.RotateFlip(RotateFlipType.Rotate270FlipNone)
            End If
            ' The page dimensions may have changed, so the next convertTo24bit must build a new
            ' copy and a new Graphics.
            rebuilt = False
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inverts colours through a matrix with −1 on the diagonal and +1 in the translation row, so
    ''' each channel becomes 1 − value: red 200 becomes 55. Drawing into a 24-bit bitmap makes the
    ''' result 24 bit whatever the source depth.
    ''' </summary>
    Private Function invert() As Boolean
        Try
            Dim g2 As Graphics
            Dim bmp As Bitmap
            Dim myColorMatrix As ColorMatrix
            Dim imageAttr As ImageAttributes
            myColorMatrix = New ColorMatrix
            imageAttr = New ImageAttributes
            myColorMatrix.Matrix00 = -1
            myColorMatrix.Matrix11 = -1
            myColorMatrix.Matrix22 = -1
            myColorMatrix.Matrix33 = 1
            myColorMatrix.Matrix44 = 1
            myColorMatrix.Matrix40 = 1
            myColorMatrix.Matrix41 = 1
            myColorMatrix.Matrix42 = 1
            imageAttr.SetColorMatrix(myColorMatrix, ColorMatrixFlag.Default, ColorAdjustType.Bitmap)
            bmp = New Bitmap(img.Width, img.Height, PixelFormat.Format24bppRgb)
            g2 = Drawing.Graphics.FromImage(bmp)
            g2.Clear(Drawing.Color.White)
            g2.DrawImage(img, New Rectangle(0, 0, img.Width, img.Height), 0, 0, img.Width, img.Height, GraphicsUnit.Pixel, imageAttr)
            bmp.SetResolution(img.HorizontalResolution, img.VerticalResolution)
            img.Dispose()
            img = Nothing
            img = bmp.Clone
            bmp.Dispose()
            bmp = Nothing
            g2.Dispose()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Horizontal mirrors left to right. Vertical uses Rotate180FlipX, which equals a top-to-bottom
    ''' mirror, and both directions together use a 180° turn.
    ''' </summary>
    Private Function flip() As Boolean
        Try
            convertTo24bit()
            If op.Flip = FlipDirection.Horizontal Then
                img.RotateFlip(RotateFlipType.RotateNoneFlipX)
            ElseIf op.Flip = FlipDirection.Vertical Then
                img.RotateFlip(RotateFlipType.Rotate180FlipX)
            ElseIf op.Flip = FlipDirection.HorizontalVertical Then
                img.RotateFlip(RotateFlipType.Rotate180FlipNone)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Applies op.Brightness as a gamma value through ImageAttributes.SetGamma. A value of 1
    ''' changes nothing, a value above 1 on a page that must stay 1-bit is skipped, and values
    ''' outside 0.1 to 5 fail with -37.
    ''' </summary>
    Private Function brightness() As Boolean
        Dim br As Single = op.Brightness
        If br = 1 Then
            Return True
        End If
        If minbits = 1 And br > 1 Then
            Return True
        End If
        If br > 5 Then
            Return False
        End If
        If br < 0.1 Then
            Return False
        End If
        Try
            Dim g2 As Graphics
            Dim bmp As Bitmap
            Dim rec As Drawing.Rectangle
            convertTo24bit()
            bmp = New Bitmap(img.Width, img.Height, PixelFormat.Format24bppRgb)
            g2 = Drawing.Graphics.FromImage(bmp)
            g2.Clear(Drawing.Color.White)
            Dim imgattr As New ImageAttributes
            imgattr.SetGamma(br)
            bmp.SetResolution(img.HorizontalResolution, img.VerticalResolution)
            rec = New Drawing.Rectangle(0, 0, img.Width, img.Height)
            g2.DrawImage(img, rec, 0, 0, img.Width, img.Height, GraphicsUnit.Pixel, imgattr)
            img.Dispose()
            img = Nothing
            img = bmp.Clone
            bmp.Dispose()
            bmp = Nothing
            g2.Dispose()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Fills up to four connected areas with FloodColor, white when unset. Each seed point is in
    ''' units, negative values count from the right or bottom edge, and a point with a zero
    ''' coordinate is skipped.
    ''' </summary>
    Private Function flood() As Boolean
        Try
            Dim c1 As Drawing.Color
            Dim bmp As Bitmap
            Dim rec As Drawing.Rectangle
            convertTo24bit()
            imgwidth = img.Width
            imgheight = img.Height
            xres = img.HorizontalResolution
            yres = img.VerticalResolution
            Dim x1 As Integer = 0
            Dim y1 As Integer = 0
            Dim x2 As Integer = 0
            Dim y2 As Integer = 0
            Dim x3 As Integer = 0
            Dim y3 As Integer = 0
            Dim x4 As Integer = 0
            Dim y4 As Integer = 0
            c1 = op.Flooding.FloodColor
            If c1.Equals(Color.Empty) Then c1 = Drawing.Color.White
            If c1 = Drawing.Color.Black Or c1 = Drawing.Color.White Then
            Else
                minbits = Math.Max(minbits, 8)
            End If
            ' The fills work on a clone through GDI, and the result is redrawn into a fresh 24-bit
            ' img at the end.
            bmp = img.Clone
            Dim hdc As Integer
            Dim mdc As Integer
            Dim hbmp As IntPtr
            Dim previousObj As IntPtr
            Dim hbr As IntPtr
            Dim previousbr As IntPtr
            Dim clrpx As Drawing.Color
            Dim kvclr As Integer
            Dim okflood As Integer
            Dim retval As Integer

            If Not op.Flooding.Point1.X = 0 And Not op.Flooding.Point1.Y = 0 Then
                x1 = op.Flooding.Point1.X * xres / metric
                y1 = op.Flooding.Point1.Y * yres / metric
                If x1 < 0 Then x1 = imgwidth + x1
                If y1 < 0 Then y1 = imgheight + y1
                ' Coordinates beyond the image are pulled back to the last column or row.
                If x1 > imgwidth Then x1 = imgwidth - 1
                If y1 > imgheight Then y1 = imgheight - 1
                ' The clone becomes an HBITMAP selected into a memory DC with a solid brush of the
                ' fill colour. ExtFloodFill type 1 (FLOODFILLSURFACE) repaints every connected
                ' pixel of the seed's colour. The brush and DC are then released and the HBITMAP
                ' is turned back into a Bitmap.
                hdc = GetDC(0)
                mdc = CreateCompatibleDC(hdc)
                hbmp = bmp.GetHbitmap
                previousObj = SelectObject(mdc, hbmp)
                hbr = CreateSolidBrush(ColorTranslator.ToWin32(c1))
                previousbr = SelectObject(mdc, hbr)
                clrpx = bmp.GetPixel(x1, y1)
                kvclr = ColorTranslator.ToWin32(clrpx)
                okflood = ExtFloodFill(mdc, x1, y1, kvclr, 1)
                retval = ReleaseDC(0, hdc)
                SelectObject(mdc, previousbr)
                DeleteObject(hbr)
                DeleteDC(mdc)
                bmp = Bitmap.FromHbitmap(hbmp)
                retval = DeleteObject(hbmp)
            End If
            ' Each further point repeats the fill on the result of the previous one.
            If Not op.Flooding.Point2.X = 0 And Not op.Flooding.Point2.Y = 0 Then
                x2 = op.Flooding.Point2.X * xres / metric
                y2 = op.Flooding.Point2.Y * yres / metric
                If x2 < 0 Then x2 = imgwidth + x2
                If y2 < 0 Then y2 = imgheight + y2
                If x2 > imgwidth Then x2 = imgwidth - 1
                If y2 > imgheight Then y2 = imgheight - 1
                Dim hdc2 As Integer
                Dim mdc2 As Integer
                Dim hbmp2 As IntPtr
                Dim previousObj2 As IntPtr
                Dim hbr2 As IntPtr
                Dim previousbr2 As IntPtr
                Dim clrpx2 As Drawing.Color
                Dim kvclr2 As Integer
                Dim okflood2 As Integer
                Dim retval2 As Integer
                hdc2 = GetDC(0)
                mdc2 = CreateCompatibleDC(hdc2)
                hbmp2 = bmp.GetHbitmap
                previousObj2 = SelectObject(mdc2, hbmp2)
                hbr2 = CreateSolidBrush(ColorTranslator.ToWin32(c1))
                previousbr2 = SelectObject(mdc2, hbr2)
                clrpx2 = bmp.GetPixel(x2, y2)
                kvclr2 = ColorTranslator.ToWin32(clrpx2)
                okflood2 = ExtFloodFill(mdc2, x2, y2, kvclr2, 1)
                retval2 = ReleaseDC(0, hdc2)
                SelectObject(mdc2, previousbr2)
                DeleteObject(hbr2)
                DeleteDC(mdc2)
                bmp = Bitmap.FromHbitmap(hbmp2)
                retval2 = DeleteObject(hbmp2)
            End If
            If Not op.Flooding.Point3.X = 0 And Not op.Flooding.Point3.Y = 0 Then
                x3 = op.Flooding.Point3.X * xres / metric
                y3 = op.Flooding.Point3.Y * yres / metric
                If x3 < 0 Then x3 = imgwidth + x3
                If y3 < 0 Then y3 = imgheight + y3
                If x3 > imgwidth Then x3 = imgwidth - 1
                If y3 > imgheight Then y3 = imgheight - 1
                Dim hdc3 As Integer
                Dim mdc3 As Integer
                Dim hbmp3 As IntPtr
                Dim previousObj3 As IntPtr
                Dim hbr3 As IntPtr
                Dim previousbr3 As IntPtr
                Dim clrpx3 As Drawing.Color
                Dim kvclr3 As Integer
                Dim okflood3 As Integer
                Dim retval3 As Integer
                hdc3 = GetDC(0)
                mdc3 = CreateCompatibleDC(hdc3)
                hbmp3 = bmp.GetHbitmap
                previousObj3 = SelectObject(mdc3, hbmp3)
                hbr3 = CreateSolidBrush(ColorTranslator.ToWin32(c1))
                previousbr3 = SelectObject(mdc3, hbr3)
                clrpx3 = bmp.GetPixel(x3, y3)
                kvclr3 = ColorTranslator.ToWin32(clrpx3)
                okflood3 = ExtFloodFill(mdc3, x3, y3, kvclr3, 1)
                retval3 = ReleaseDC(0, hdc3)
                SelectObject(mdc3, previousbr3)
                DeleteObject(hbr3)
                DeleteDC(mdc3)
                bmp = Bitmap.FromHbitmap(hbmp3)
                retval3 = DeleteObject(hbmp3)
            End If
            If Not op.Flooding.Point4.X = 0 And Not op.Flooding.Point4.Y = 0 Then
                x4 = op.Flooding.Point4.X * xres / metric
                y4 = op.Flooding.Point4.Y * yres / metric
                If x4 < 0 Then x4 = imgwidth + x4
                If y4 < 0 Then y4 = imgheight + y4
                If x4 > imgwidth Then x4 = imgwidth - 1
                If y4 > imgheight Then y4 = imgheight - 1
                Dim hdc4 As Integer
                Dim mdc4 As Integer
                Dim hbmp4 As IntPtr
                Dim previousObj4 As IntPtr
                Dim hbr4 As IntPtr
                Dim previousbr4 As IntPtr
                Dim clrpx4 As Drawing.Color
                Dim kvclr4 As Integer
                Dim okflood4 As Integer
                Dim retval4 As Integer
                hdc4 = GetDC(0)
                mdc4 = CreateCompatibleDC(hdc4)
                hbmp4 = bmp.GetHbitmap
                previousObj4 = SelectObject(mdc4, hbmp4)
                hbr4 = CreateSolidBrush(ColorTranslator.ToWin32(c1))
                previousbr4 = SelectObject(mdc4, hbr4)
                clrpx4 = bmp.GetPixel(x4, y4)
                kvclr4 = ColorTranslator.ToWin32(clrpx4)
                okflood4 = ExtFloodFill(mdc4, x4, y4, kvclr4, 1)
                retval4 = ReleaseDC(0, hdc4)
                SelectObject(mdc4, previousbr4)
                DeleteObject(hbr4)
                DeleteDC(mdc4)
                bmp = Bitmap.FromHbitmap(hbmp4)
                retval4 = DeleteObject(hbmp4)
            End If
            ' A new 24-bit img with a new g receives the filled clone at the stored resolution.
            img = New Bitmap(img.Width, img.Height, PixelFormat.Format24bppRgb)
            g = Graphics.FromImage(img)
            g.Clear(Drawing.Color.White)
            rec = New Rectangle(0, 0, img.Width, img.Height)
            g.DrawImage(bmp, rec, rec, GraphicsUnit.Pixel)
            bmp.Dispose()
            bmp = Nothing
            img.SetResolution(xres, yres)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Saves a 20×20 24-bit bitmap with CCITT4 compression to compatibilitytest.tif in AppData.
    ''' Success means the TIFF encoder accepts non-bilevel input and sets syscompatible. It also
    ''' resets eps and codecinfo, which later TIFF saves rely on. The test file is rewritten on each
    ''' call and never deleted.
    ''' </summary>
    Private Sub checksyscompatibility()

        Try
            eps = New EncoderParameters(1)
            eps.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Compression, CLng(EncoderValue.CompressionCCITT4))
            Dim cdi As ImageCodecInfo
            Dim ImageCodecInfos() As ImageCodecInfo = ImageCodecInfo.GetImageEncoders
            For Each cdi In ImageCodecInfos
                If cdi.MimeType = "image/tiff" Then
                    codecinfo = cdi
                End If
            Next
            Dim testfile As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\compatibilitytest.tif"
            Dim testx As New Bitmap(20, 20, PixelFormat.Format24bppRgb)
            eps.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Compression, CLng(EncoderValue.CompressionCCITT4))
            testx.Save(testfile, codecinfo, eps)
            syscompatible = True
        Catch ex As Exception
            syscompatible = False
        End Try
    End Sub
    ''' <summary>
    ''' Runs on success as well as on failure: an empty err only clears info.lasterror. Every call
    ''' disposes imgx, img, bmpmultipage, g, bmp_insert and bitmapStream and deletes both temp
    ''' copies, so callers may call it only after the last use of those objects. A non-empty err
    ''' always returns True after showing and logging the message.
    ''' </summary>
    Private Function errorhandling(ByVal err As String) As Boolean

        If Not imgx Is Nothing Then
            imgx.Dispose()
            imgx = Nothing
        End If
        If Not img Is Nothing Then
            img.Dispose()
            img = Nothing
        End If
        If Not bmpmultipage Is Nothing Then
            bmpmultipage.Dispose()
            bmpmultipage = Nothing
        End If
        If Not g Is Nothing Then
            g.Dispose()
            g = Nothing
        End If
        If Not bmp_insert Is Nothing Then
            bmp_insert.Dispose()
            bmp_insert = Nothing
        End If
        If Not bitmapStream Is Nothing Then
            bitmapStream.Dispose()
            bitmapStream = Nothing
        End If
        'Try to delete the temp source file
        Try
            If System.IO.File.Exists(tempsourcefile) Then
                System.IO.File.Delete(tempsourcefile)
            End If
        Catch ex As Exception

        End Try
        Try
            If System.IO.File.Exists(tempsourcefile2) Then
                System.IO.File.Delete(tempsourcefile2)
            End If
        Catch ex As Exception

        End Try
        If err = "" Then
            info.lasterror = ""
            Return True
        End If
        Dim pg As String
        ' The page number is shown only once a page is current.
        pg = "Page: " & currentpage
        If currentpage = 0 Then pg = ""
        Dim errstr As String
        errstr = "Error: " & err & " " & init.File_in & " " & pg
        If Not errordetail = "" Then errstr = errstr & vbCrLf & errordetail
        info.lasterror = errstr
        ' A message box appears unless ErrorMessage_off is set, and the log is skipped when
        ' Errorlog_off is set.
        If Not init.ErrorMessage_off Then System.Windows.MessageBox.Show(errstr, "Error", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error)
        If init.Errorlog_off Then
            Return True
        End If
        Dim mynow As Date
        Dim errfile As String
        Dim errdir As String
        Dim tempfolder As String
        mynow = Now
        ' The timestamp is month/day/year on a 12-hour clock without an AM/PM mark.
        errstr = mynow.ToString("MM/dd/yyyy hh:mm") & "   " & errstr & vbCrLf
        ' Prefixing a space and trimming turns a Nothing log name into "", which selects the
        ' default log.
        errfile = " " & init.ErrorLogfile
        errfile = errfile.Trim
        If Not errfile = "" Then
            Dim fs As FileStream
            Dim sw As StreamWriter
            Try
                ' Appends to the given log; write errors are ignored.
                fs = New FileStream(errfile, FileMode.Append)
                sw = New StreamWriter(fs)
                sw.Write(errstr)
                sw.Close()
                fs.Close()
            Catch ex As Exception
            End Try
        Else
            Dim fs As FileStream
            Dim sw As StreamWriter
            Try
                tempfolder = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\ZalroLin\TiffDLL200"
                Try
                    If init.TemporaryFileFolder.Length > 2 Then tempfolder = init.TemporaryFileFolder
                Catch ex As Exception

                End Try
                If Not System.IO.Directory.Exists(tempfolder) Then System.IO.Directory.CreateDirectory(tempfolder)
                ' The default log is errors.txt in an Errors subfolder of the temp folder. The
                ' temp sweeps delete only files directly in that folder, so this log survives
                ' them.
                errdir = tempfolder & "\Errors"
                If Not System.IO.Directory.Exists(errdir) Then System.IO.Directory.CreateDirectory(errdir)

                fs = New FileStream(errdir & "\errors.txt", FileMode.Append)
                sw = New StreamWriter(fs)
                sw.Write(errstr)
                sw.Close()
                fs.Close()
            Catch ex As Exception
            End Try
        End If
        Return True
    End Function
    ''' <summary>
    ''' Reduces img to 1 bit by passing it as PNG through a WPF BitmapImage and encoding it with the
    ''' WPF TIFF encoder set to CCITT4, then loads the result back as a GDI+ Bitmap with the
    ''' original dpi. Mono_Raw skips the conversion and returns True, leaving the multi-bit page to
    ''' the encoder.
    ''' </summary>
    Private Function convert2mono() As Boolean
        If init.Format.Colordepth = Colordepth.Mono_Raw Then Return True
        Try
            Dim ms As MemoryStream
            Dim ms2 As MemoryStream
            Dim xres1 As Integer
            Dim yres1 As Integer
            xres1 = img.HorizontalResolution
            yres1 = img.VerticalResolution

            Dim bmpimage As New BitmapImage()
            bmpimage.BeginInit()
            ms = New MemoryStream()
            img.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
            ms.Position = 0
            bmpimage.StreamSource = ms
            bmpimage.EndInit()
            bmpimage.DecodePixelWidth = bmpimage.PixelWidth
            bmpimage.DecodePixelHeight = bmpimage.PixelHeight

            ms2 = New MemoryStream()
            Dim encoder1 As TiffBitmapEncoder = New TiffBitmapEncoder
            encoder1.Compression = TiffCompressOption.Ccitt4
            encoder1.Frames.Add(BitmapFrame.Create(bmpimage))
            encoder1.Save(ms2)
            img.Dispose()
            img = Nothing
            ' The Bitmap is built on ms2, which stays open for the Bitmap's lifetime.
            img = New Bitmap(ms2)
            img.SetResolution(xres1, yres1)
            bits = 1

        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Thresholds img to 1 bit without WPF. GDI+ encodes it as GIF, which gives an 8-bit palette
    ''' image, and each pixel whose palette colour has brightness under 0.5 sets a bit in a new
    ''' 1-bit bitmap. Every byte is then inverted; since 0 is black in a new 1-bit bitmap's palette,
    ''' dark pixels end up black and the rest white.
    ''' </summary>
    Private Function convertto1bit_preWin7() As Boolean
        Dim L As Single
        Dim bmpRead As System.Drawing.Bitmap
        Dim srcData As BitmapData
        Dim destData As BitmapData
        Dim pixelbyte As Byte
        Dim c1 As System.Drawing.Color
        Try
            Dim ms As MemoryStream

            ms = New MemoryStream()
            img.Save(ms, ImageFormat.Gif)
            bmpRead = New Bitmap(ms)

            srcData = bmpRead.LockBits(New Rectangle(0, 0, bmpRead.Width, bmpRead.Height), ImageLockMode.ReadOnly, bmpRead.PixelFormat)
            img = New Bitmap(bmpRead.Width, bmpRead.Height, PixelFormat.Format1bppIndexed)
            destData = img.LockBits(New Rectangle(0, 0, img.Width, img.Height), ImageLockMode.ReadWrite, PixelFormat.Format1bppIndexed)
            For y As Integer = 0 To bmpRead.Height - 1
                For x As Integer = 0 To bmpRead.Width - 1
                    ' The GIF copy has one byte per pixel, so the palette index of a pixel is at
                    ' row × stride + x.
                    Dim offset As Integer = (y * srcData.Stride) + x
                    c1 = bmpRead.Palette.Entries(System.Runtime.InteropServices.Marshal.ReadByte(srcData.Scan0, offset))
                    L = c1.GetBrightness()
                    If L < 0.5 Then
                        SetIndexedPixel(x, y, destData, True)

                    End If
                Next
            Next
            bmpRead.UnlockBits(srcData)
            For k As Integer = 0 To img.Height - 1
                ' (width + 7) \ 8 bytes per row are inverted, so a 10 px row inverts 2 bytes.
                For j As Integer = 0 To (img.Width + 7) \ 8 - 1
                    Dim offset As Integer = (k * destData.Stride) + j
                    pixelbyte = System.Runtime.InteropServices.Marshal.ReadByte(destData.Scan0, offset)
                    pixelbyte = 255 - pixelbyte
                    System.Runtime.InteropServices.Marshal.WriteByte(destData.Scan0, offset, pixelbyte)
                Next
            Next
            img.UnlockBits(destData)

            ' The resolution comes from the xres and yres fields, not from the image just
            ' replaced.
            img.SetResolution(xres, yres)
            bits = 1
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Finds the byte and bit of pixel x in a 1-bit row, highest bit first: x = 10 lies in byte 1
    ''' with mask &amp;H80 &gt;&gt; 2 = &amp;H20.
    ''' </summary>
    Protected Sub SetIndexedPixel(ByVal x As Integer, ByVal y As Integer, ByVal bmd As BitmapData, ByVal pixel As Boolean)
        Dim index As Integer = y * bmd.Stride + (x >> 3)
        Dim p As Byte = System.Runtime.InteropServices.Marshal.ReadByte(bmd.Scan0, index)
        Dim mask As Byte = CByte(&H80 >> (x And &H7))
        If pixel Then
            p = p Or mask
        Else
            p = p And CByte(Math.Pow(mask, 255))
        End If
        System.Runtime.InteropServices.Marshal.WriteByte(bmd.Scan0, index, p)
    End Sub
    Private Function reducecolor(ByVal bits As Integer) As Boolean
        Try
            Dim ms As MemoryStream
            Dim bitmapImage1 As New BitmapImage()
            bitmapImage1.BeginInit()
            ms = New MemoryStream
            img.Save(ms, ImageFormat.Png)
            ms.Position = 0
            bitmapImage1.StreamSource = ms
            bitmapImage1.EndInit()
            bitmapImage1.DecodePixelWidth = bitmapImage1.PixelWidth
            bitmapImage1.DecodePixelHeight = bitmapImage1.PixelHeight

            Dim ms2 As MemoryStream
            ms2 = New MemoryStream
            img.Dispose()
            img = Nothing
            If bits = 1 Then
                Dim tcv As TiffBitmapEncoder
                tcv = New TiffBitmapEncoder()
                tcv.Frames.Add(BitmapFrame.Create(bitmapImage1))
                tcv.Save(ms2)
                img = New Bitmap(ms2)
            ElseIf bits = 8 Then
                Dim tcv As GifBitmapEncoder
                tcv = New GifBitmapEncoder()
                tcv.Frames.Add(BitmapFrame.Create(bitmapImage1))
                tcv.Save(ms2)
                img = New Bitmap(ms2)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Private Function increasecolor(ByVal bits As Integer) As Boolean
        Try
            If bits = 8 Then
                Dim bmp1 As Bitmap
                bmp1 = img.Clone
                Dim ms As MemoryStream
                ms = New MemoryStream
                bmp1.Save(ms, ImageFormat.Gif)
                img.Dispose()
                img = Nothing
                img = New Bitmap(ms)
                img.SetResolution(xres, yres)
                bmp1.Dispose()
                bmp1 = Nothing
                ms.Close()
                ms.Dispose()
                ms = Nothing
            ElseIf bits <> 24 Or info.pages <> 1 Then
                Dim bmp As Bitmap
                Dim G2 As Graphics
                bmp = New Bitmap(imgwidth, imgheight, PixelFormat.Format24bppRgb)
                bmp.SetResolution(xres, yres)
                G2 = Graphics.FromImage(bmp)
                G2.DrawImage(img, 0, 0)
                img.Dispose()
                img = bmp.Clone
                bmp.Dispose()
                bmp = Nothing
                G2.Dispose()
                G2 = Nothing
            End If

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reduces img to 8 bits through GDI. A copy's HBITMAP is blitted into an 8-bit DIB section
    ''' whose colour table is the fixed 256-entry list below, so GDI maps each pixel to a table
    ''' entry. The DIB comes back as a Bitmap, the GDI handles are freed, and bits becomes 8.
    ''' </summary>
    Private Function convertto8bit() As Boolean
        Dim newbits As Integer = 8
        Dim origbmp As Bitmap = img.Clone
        Try
            Dim width = origbmp.Width
            Dim height = origbmp.Height
            Dim hBmp As IntPtr = origbmp.GetHbitmap()
            Dim bmi As New BITMAPINFO()
            bmi.biSize = 40
            bmi.biWidth = width
            ' A positive height gives a bottom-up DIB, the usual GDI row order.
            bmi.biHeight = height
            bmi.biPlanes = 1
            bmi.biBitCount = CType(newbits, Short)
            bmi.biCompression = BI_RGB
            bmi.biSizeImage = CType(((width + 7 And Not 7) * height) / 8, UInteger)
            bmi.biXPelsPerMeter = 1000000
            bmi.biYPelsPerMeter = 1000000
            Dim numColors As UInteger = 1 << newbits
            bmi.biClrUsed = numColors
            bmi.biClrImportant = numColors

            bmi.cols = New UInteger(255) {}
            Dim intcolor() As Integer
            ReDim intcolor(255)
            intcolor(0) = 0
            intcolor(1) = 12517376
            intcolor(2) = 48896
            intcolor(3) = 12566272
            intcolor(4) = 191
            intcolor(5) = 12517567
            intcolor(6) = 49087
            intcolor(7) = 12632256
            intcolor(8) = 12639424
            intcolor(9) = 10930928
            intcolor(10) = 51
            intcolor(11) = 102
            intcolor(12) = 153
            intcolor(13) = 204
            intcolor(14) = 255
            intcolor(15) = 13056
            intcolor(16) = 13107
            intcolor(17) = 13158
            intcolor(18) = 13209
            intcolor(19) = 13260
            intcolor(20) = 13311
            intcolor(21) = 26112
            intcolor(22) = 26163
            intcolor(23) = 26214
            intcolor(24) = 26265
            intcolor(25) = 26316
            intcolor(26) = 26367
            intcolor(27) = 39168
            intcolor(28) = 39219
            intcolor(29) = 39270
            intcolor(30) = 39321
            intcolor(31) = 39372
            intcolor(32) = 39423
            intcolor(33) = 52224
            intcolor(34) = 52275
            intcolor(35) = 52326
            intcolor(36) = 52377
            intcolor(37) = 52428
            intcolor(38) = 52479
            intcolor(39) = 65280
            intcolor(40) = 65331
            intcolor(41) = 65382
            intcolor(42) = 65433
            intcolor(43) = 65484
            intcolor(44) = 65535
            intcolor(45) = 3342336
            intcolor(46) = 3342387
            intcolor(47) = 3342438
            intcolor(48) = 3342489
            intcolor(49) = 3342540
            intcolor(50) = 3342591
            intcolor(51) = 3355392
            intcolor(52) = 3355443
            intcolor(53) = 3355494
            intcolor(54) = 3355545
            intcolor(55) = 3355596
            intcolor(56) = 3355647
            intcolor(57) = 3368448
            intcolor(58) = 3368499
            intcolor(59) = 3368550
            intcolor(60) = 3368601
            intcolor(61) = 3368652
            intcolor(62) = 3368703
            intcolor(63) = 3381504
            intcolor(64) = 3381555
            intcolor(65) = 3381606
            intcolor(66) = 3381657
            intcolor(67) = 3381708
            intcolor(68) = 3381759
            intcolor(69) = 3394560
            intcolor(70) = 3394611
            intcolor(71) = 3394662
            intcolor(72) = 3394713
            intcolor(73) = 3394764
            intcolor(74) = 3394815
            intcolor(75) = 3407616
            intcolor(76) = 3407667
            intcolor(77) = 3407718
            intcolor(78) = 3407769
            intcolor(79) = 3407820
            intcolor(80) = 3407871
            intcolor(81) = 6684672
            intcolor(82) = 6684723
            intcolor(83) = 6684774
            intcolor(84) = 6684825
            intcolor(85) = 6684876
            intcolor(86) = 6684927
            intcolor(87) = 6697728
            intcolor(88) = 6697779
            intcolor(89) = 6697804
            intcolor(90) = 6697830
            intcolor(91) = 6697881
            intcolor(92) = 6697932
            intcolor(93) = 6697983
            intcolor(94) = 6710784
            intcolor(95) = 6710835
            intcolor(96) = 6710886
            intcolor(97) = 6710937
            intcolor(98) = 6710988
            intcolor(99) = 6711039
            intcolor(100) = 6723840
            intcolor(101) = 6723891
            intcolor(102) = 6723942
            intcolor(103) = 6723993
            intcolor(104) = 6724044
            intcolor(105) = 6724095
            intcolor(106) = 6736896
            intcolor(107) = 6736947
            intcolor(108) = 6736998
            intcolor(109) = 6737049
            intcolor(110) = 6737100
            intcolor(111) = 6737151
            intcolor(112) = 6749952
            intcolor(113) = 6750003
            intcolor(114) = 6750054
            intcolor(115) = 6750105
            intcolor(116) = 6750156
            intcolor(117) = 6750207
            intcolor(118) = 10027008
            intcolor(119) = 10027059
            intcolor(120) = 10027110
            intcolor(121) = 10027136
            intcolor(122) = 10027161
            intcolor(123) = 10027212
            intcolor(124) = 10027263
            intcolor(125) = 10040064
            intcolor(126) = 10040115
            intcolor(127) = 10040166
            intcolor(128) = 10040192
            intcolor(129) = 10040217
            intcolor(130) = 10040268
            intcolor(131) = 10040319
            intcolor(132) = 10053120
            intcolor(133) = 10053171
            intcolor(134) = 10053222
            intcolor(135) = 10053273
            intcolor(136) = 10053324
            intcolor(137) = 10053375
            intcolor(138) = 10066176
            intcolor(139) = 10066227
            intcolor(140) = 10066278
            intcolor(141) = 10066304
            intcolor(142) = 10066329
            intcolor(143) = 10066380
            intcolor(144) = 10066431
            intcolor(145) = 10079232
            intcolor(146) = 10079283
            intcolor(147) = 10079334
            intcolor(148) = 10079360
            intcolor(149) = 10079385
            intcolor(150) = 10079436
            intcolor(151) = 10079487
            intcolor(152) = 10092288
            intcolor(153) = 10092339
            intcolor(154) = 10092390
            intcolor(155) = 10092441
            intcolor(156) = 10092492
            intcolor(157) = 10092543
            intcolor(158) = 13369344
            intcolor(159) = 13369395
            intcolor(160) = 13369446
            intcolor(161) = 13369497
            intcolor(162) = 13369548
            intcolor(163) = 13369599
            intcolor(164) = 13382400
            intcolor(165) = 13382451
            intcolor(166) = 13382502
            intcolor(167) = 13382553
            intcolor(168) = 13382604
            intcolor(169) = 13382655
            intcolor(170) = 13395456
            intcolor(171) = 13395507
            intcolor(172) = 13395558
            intcolor(173) = 13395609
            intcolor(174) = 13395660
            intcolor(175) = 13395711
            intcolor(176) = 13408512
            intcolor(177) = 13408546
            intcolor(178) = 13408563
            intcolor(179) = 13408614
            intcolor(180) = 13408640
            intcolor(181) = 13408665
            intcolor(182) = 13408716
            intcolor(183) = 13408767
            intcolor(184) = 13421568
            intcolor(185) = 13421619
            intcolor(186) = 13421670
            intcolor(187) = 13421721
            intcolor(188) = 13421772
            intcolor(189) = 13421796
            intcolor(190) = 13421823
            intcolor(191) = 13434624
            intcolor(192) = 13434675
            intcolor(193) = 13434726
            intcolor(194) = 13434777
            intcolor(195) = 13434828
            intcolor(196) = 13434879
            intcolor(197) = 16711731
            intcolor(198) = 16711782
            intcolor(199) = 16711833
            intcolor(200) = 16711884
            intcolor(201) = 16711935
            intcolor(202) = 16724736
            intcolor(203) = 16724787
            intcolor(204) = 16724838
            intcolor(205) = 16724864
            intcolor(206) = 16724889
            intcolor(207) = 16724940
            intcolor(208) = 16724991
            intcolor(209) = 16737792
            intcolor(210) = 16737843
            intcolor(211) = 16737894
            intcolor(212) = 16737945
            intcolor(213) = 16737996
            intcolor(214) = 16738047
            intcolor(215) = 16750848
            intcolor(216) = 16750899
            intcolor(217) = 16750950
            intcolor(218) = 16750976
            intcolor(219) = 16751001
            intcolor(220) = 16751052
            intcolor(221) = 16751103
            intcolor(222) = 16763904
            intcolor(223) = 16763955
            intcolor(224) = 16764006
            intcolor(225) = 16764032
            intcolor(226) = 16764057
            intcolor(227) = 16764082
            intcolor(228) = 16764108
            intcolor(229) = 16764159
            intcolor(230) = 15658734
            intcolor(231) = 14540253
            intcolor(232) = 12303291
            intcolor(233) = 11184810
            intcolor(234) = 8947848
            intcolor(235) = 7829367
            intcolor(236) = 5592405
            intcolor(237) = 4473924
            intcolor(238) = 3355443
            intcolor(239) = 2500134
            intcolor(240) = 1118481
            intcolor(241) = 16777011
            intcolor(242) = 16777062
            intcolor(243) = 16777088
            intcolor(244) = 16777113
            intcolor(245) = 16777164
            intcolor(246) = 16776176
            intcolor(247) = 10526884
            intcolor(248) = 8421504
            intcolor(249) = 16711680
            intcolor(250) = 65280
            intcolor(251) = 16776960
            intcolor(252) = 255
            intcolor(253) = 16711935
            intcolor(254) = 65535
            intcolor(255) = 16777215

            Dim r As Integer
            ' The table is copied into the BITMAPINFO that is passed to CreateDIBSection.
            For r = 0 To CType(numColors - 1, Integer)
                bmi.cols(r) = intcolor(r)
            Next
            Dim ppvbits = New IntPtr()
            Dim hDibSection As IntPtr = CreateDIBSection(IntPtr.Zero, bmi, DIB_RGB_COLORS, ppvbits, IntPtr.Zero, 0)
            Dim screen As IntPtr = GetDC(IntPtr.Zero)
            Dim activeDC As IntPtr = CreateCompatibleDC(screen)
            SelectObject(activeDC, hBmp)
            Dim tempDC As IntPtr = CreateCompatibleDC(screen)
            SelectObject(tempDC, hDibSection)
            ' Copies the whole image; SRCCOPY takes the source pixels as they are.
            BitBlt(tempDC, 0, 0, width, height, activeDC, 0, 0, SRCCOPY)
            Dim newBMP As Bitmap
            newBMP = Bitmap.FromHbitmap(hDibSection)
            img.Dispose()
            img = Nothing
            img = newBMP.Clone
            DeleteDC(activeDC)
            DeleteDC(tempDC)
            ReleaseDC(IntPtr.Zero, screen)
            DeleteObject(hBmp)
            DeleteObject(hDibSection)
            ' The dpi is restored from the xres and yres fields.
            img.SetResolution(xres, yres)
            bits = 8
            Try
                origbmp.Dispose()
                origbmp = Nothing
                newBMP.Dispose()
                newBMP = Nothing
            Catch ex As Exception

            End Try
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Sets demoversion from licensecode. Codes under 12 characters, codes that fail checks
    ''' computed from their characters with c1 and c2, and any exception (such as a code too short
    ''' for the digit groups read) all mean demo mode and return -999. A passing code returns 0.
    ''' Text after a hyphen found past position 1 is split off before the checks.
    ''' </summary>
    Private Function checklicense(ByVal licensecode As String, ByVal c1 As Integer, ByVal c2 As Integer) As Integer
        Try
            Dim lc As String = licensecode
            Dim lc2 As Integer
            Dim i As Integer
            Dim i1 As Integer
            Dim ncode() As Integer
            ReDim ncode(9)
            Dim emaillicense As String
            If lc.Length < 12 Then
                demoversion = True
                Return -999
            End If
            i = lc.IndexOf("-")
            If i > 1 Then
                emaillicense = lc.Substring(i + 1).Trim
                lc = lc.Substring(0, i)
            End If
            For i1 = 0 To 7
                ncode(i1) = Asc(lc.Substring(i1, 1)) - 65
                lc2 = lc2 + ncode(i1) * c1
            Next
            lc2 = lc2 - (ncode(3) * 3)
            lc2 = 1500 + lc2
            If lc.Substring(8, 4) <> lc2.ToString Then
                demoversion = True
                Return -999
            End If
            Dim lc3 As Long
            lc3 = lc.Substring(15, 9)
            Dim lc4 As Integer
            lc4 = lc.Substring(12, 3) - 100
            If (lc3 Mod c2) <> lc4 Then
                demoversion = True
                Return -999
            End If
            demoversion = False
            Return 0
        Catch ex As Exception
            demoversion = True
            Return -999
        End Try
    End Function
    ''' <summary>
    ''' Straightens img by the angle gmseDeskew reports. An angle under 0.1° returns 1001 and one
    ''' over 20° returns 1002, both leaving the page unchanged; otherwise the page is rotated and -1
    ''' is returned. Only an exception gives 0, which run treats as failure.
    ''' </summary>
    Private Function deskew_auto() As Double
        Try
            Dim minangle As Double
            Dim maxangle As Single
            minangle = 0.1
            maxangle = 20
            Dim bDeskewAngleDetected As Boolean = False
            convertTo24bit()
            xres = img.HorizontalResolution
            yres = img.VerticalResolution
            Dim deskewer As New gmseDeskew(img)
            Dim imageSkewAngle As Double
            imageSkewAngle = deskewer.GetSkewAngle(bDeskewAngleDetected)
            Dim imageSkew As Single = Math.Abs(imageSkewAngle)
            If imageSkew < minangle Then Return 1001
            If imageSkew > maxangle Then Return 1002
            Dim bmp As Bitmap
            ' Rotating by the negative of the measured skew turns the content back level.
            bmp = RotateImage(img, -imageSkewAngle)
            img.Dispose()
            img = Nothing
            img = bmp.Clone
            img.SetResolution(xres, yres)
            g = Graphics.FromImage(img)
            bmp.Dispose()
            bmp = Nothing
            Return -1
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Draws bmp rotated by angle degrees into a white 24-bit bitmap of the same size and dpi. The
    ''' rotation turns about the top-left corner, so content turned past the edges is cut off and
    ''' the uncovered corners stay white.
    ''' </summary>
    Private Function RotateImage(ByVal bmp As Bitmap, ByVal angle As Double) As Bitmap
        'Create a new empty bitmap to hold rotated image
        Dim returnBitmap As New Bitmap(bmp.Width, bmp.Height, PixelFormat.Format24bppRgb)
        ' Keeping the same dpi makes DrawImage at (0, 0) map pixels one to one before the rotation
        ' is applied.
        returnBitmap.SetResolution(bmp.HorizontalResolution, bmp.VerticalResolution)
        'Make a graphics object from the empty bitmap
        Dim G2 As Graphics = Graphics.FromImage(returnBitmap)
        Try
            'Clear
            G2.Clear(Drawing.Color.White)
            'Rotate
            G2.RotateTransform(angle)
            'Draw the result onto the bitmap
            G2.DrawImage(bmp, 0, 0)
        Finally

            G2.Dispose()
        End Try
        Return returnBitmap
    End Function

End Class
