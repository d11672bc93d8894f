''' <summary>
''' Results of the last run() call.
''' </summary>
Public Structure Imageinfo
    Public pages As Integer
    Public lasterror As String
    Public defaultmetrics As String
End Structure

''' <summary>
''' File names, error handling and output format for run() and merge().
''' </summary>
Public Structure Initiate
    Public ErrorLogfile As String
    Public ErrorMessage_off As Boolean
    Public Errorlog_off As Boolean
    Public File_in As String
    Public File_out As String
    Public Pages_include As String
    Public Pages_change As String
    Public SerialSuffix As String
    Public OverwriteFile As Boolean
    Public Licensecode As String
    Public TemporaryFileFolder As String
    ''' <summary>
    ''' Metrics starts at 0 in a new Initiate, which is Inch, so inches are the unit until it is
    ''' set.
    ''' </summary>
    Public Metrics As InchCentimeter
    ''' <summary>
    ''' OutputFormat is a structure held by value inside Initiate, so a copy taken by assigning
    ''' Format to a variable does not write back; set its fields through the full path.
    ''' </summary>
    Public Format As OutputFormat

    Public Structure OutputFormat
        Public Graphicsformat As GraphicsFormat
        Public Colordepth As Colordepth
        Public TiffCompression As TiffCompression
        Public JPEGQuality As Integer
    End Structure
End Structure

''' <summary>
''' The options run() applies to each page. A field left at zero or empty switches its option off.
''' </summary>
Public Structure specifications
    ''' <summary>
    ''' In a new specifications every nested structure starts zeroed: Font fields are Nothing, Color
    ''' fields are Color.Empty with all four ARGB parts 0, and strings are Nothing.
    ''' </summary>
    Public Annotation As AnnotationSpec
    Public MultilineAnnotation As MultilineAnnotationSpec
    Public Resize As ResizeSpec
    Public Canvas As CanvasSpec
    Public Resolution As ResolutionSpec
    Public Rotation As Rotation
    Public Flip As FlipDirection
    Public Shift As ShiftSpec
    Public Borders As BordersSpec
    Public Crop As CropSpec
    Public Highlight As HighlightSpec
    Public Redaction As RedactionSpec
    Public Watermark As WatermarkSpec
    Public Image As ImageSpec
    Public Flooding As FloodingSpec
    Public Merge As MergeSpec
    ''' <summary>
    ''' gmseDeskew looks for a slope between -20 and 20 degrees in 0.1 degree steps and reports none
    ''' when no angle scores more than 5 percent above the weakest one.
    ''' </summary>
    Public Deskew As Boolean
    Public Invert As Boolean
    Public Brightness As Single

    Public Structure AnnotationSpec
        Public Text As String
        Public FixedLocation As Integer
        Public Location As PointF
        Public Font As Font
        Public ColorText As Color
        Public Alignment As AlignmentText
        Public Opaque As Boolean
        Public Framed As Boolean
        Public ColorBackground As Color
    End Structure

    Public Structure MultilineAnnotationSpec
        ''' <summary>
        ''' A Specs line picks one of these three fonts by the 1, 2 or 3 in its third field, so
        ''' "0.5;0.5;1;0;0;First line" is drawn in Font1.
        ''' </summary>
        Public Font1 As Font
        Public Font2 As Font
        Public Font3 As Font
    End Structure

    Public Structure ResizeSpec
        Public SizeF As SizeF
        Public AdjustResolution As Boolean
        Public Relative As Boolean
        Public asPixels As Boolean
    End Structure

    Public Structure CanvasSpec
        Public SizeF As SizeF
        Public Alignment As Integer
        Public Relative As Boolean
        Public asPixels As Boolean
    End Structure

    Public Structure ResolutionSpec
        Public Horizontal As Integer
        Public Vertical As Integer
        Public Resample As Boolean
        Public Parity As Integer
    End Structure

    Public Structure ShiftSpec
        Public PointF As PointF
    End Structure

    Public Structure BordersSpec
        Public Left As Single
        Public Top As Single
        Public Right As Single
        Public Bottom As Single
    End Structure

    Public Structure CropSpec
        Public RectangleF As RectangleF
    End Structure

    Public Structure HighlightSpec
        Public RectangleF As RectangleF
        Public Color As Color
    End Structure

    Public Structure RedactionSpec
        Public RectangleF As RectangleF
        Public OtherColor As Color
    End Structure

    Public Structure WatermarkSpec
        Public Text As String
        Public Type As Integer
    End Structure

    Public Structure ImageSpec
        Public File As String
        Public PointF As PointF
        Public SizeF As SizeF
        ''' <summary>
        ''' An enum field accepts any Integer, so values other than the single named 255 can be
        ''' stored with CType; for example, CType(128, Opacity) holds 128.
        ''' </summary>
        Public Opacity As Opacity
        Public MakeWhiteTransparent As Boolean
    End Structure

    Public Structure FloodingSpec
        Public Point1 As PointF
        Public Point2 As PointF
        Public Point3 As PointF
        Public Point4 As PointF
        Public FloodColor As Color
    End Structure

    Public Structure MergeSpec
        Public File_out As String
        Public Directory_in As String
        Public Directory_Filter As String
    End Structure
End Structure

''' <summary>
''' The numbers are the TIFF compression codes run() uses.
''' </summary>
Public Enum TiffCompression
    ''' <summary>
    ''' Apart from UseDefault, the numbers are values of the TIFF Compression tag: 1 is none, 3 is
    ''' CCITT Group 3, 4 is CCITT Group 4 and 5 is LZW.
    ''' </summary>
    UseDefault = 0
    Uncompressed = 1
    CCITT3_Group3_mono = 3
    CCITT4_Group4_mono = 4
    LZW_mono_or_color = 5
End Enum

''' <summary>
''' The numbers are bits per pixel, as given with BITS=.
''' </summary>
Public Enum Colordepth
    UseDefault = 0
    Mono_Black = 1
    Mono_Raw = 2
    Color_8bit = 8
    Color_TrueColor_24bit = 24
End Enum

Public Enum GraphicsFormat
    Unspecified = 0
    BMP
    GIF
    PNG
    JPG
    ''' <summary>
    ''' JPEG is only a second name for 4, so TIFF follows as 5 and Original as 6.
    ''' </summary>
    JPEG = JPG
    TIFF
    Original
End Enum

Public Enum InchCentimeter
    Inch = 0
    Centimeters
    ''' <summary>
    ''' Centimeter and Centimeters are both 1, so Pixel is 2.
    ''' </summary>
    Centimeter = Centimeters
    Pixel
End Enum

Public Enum Rotation
    None = 0
    Clockwise90
    Upside180
    CounterClockwise270
    ''' <summary>
    ''' The conditional rotations are 4 through 7; the first four values are 0 to 3.
    ''' </summary>
    IfWidthMoreThanHeight90
    IfWidthMoreThanHeight270
    IfHeightMoreThanWidth90
    IfHeightMoreThanWidth270
End Enum

Public Enum FlipDirection
    None = 0
    Horizontal
    Vertical
    ''' <summary>
    ''' HorizontalVertical is 3, the same number as Horizontal Or Vertical (1 Or 2).
    ''' </summary>
    HorizontalVertical
End Enum

Public Enum AlignmentText
    Left = 0
    Center
    Right
End Enum

''' <summary>
''' Insert opacity from 0 to 255; ModuleStart scales IMAGE='s percent to this range.
''' </summary>
Public Enum Opacity
    OpacityFull = 255
End Enum
