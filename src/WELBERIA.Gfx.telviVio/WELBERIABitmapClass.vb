' Reads and writes uncompressed .BMP files and converts between the pixel layouts the class
' handles. Saving takes pixel bits from GetBits as 32-bit ARGB or as 24-bit B,G,R, and can pack
' 24-bit data in place down to 1-, 4- or 8-bit grey indices. It then writes a 14-byte file header,
' a 40-byte info header, an optional grey palette and the rows, top row first. Loading checks the
' headers and reads any palette and the pixel rows. It flips bottom-up files into top-first order
' and expands indexed data to 24-bit through the palette. Shared tables and constants for gamma
' lookup, sampling filters and fixed-point resizing are declared here too.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.Math
Imports System.Security
Imports System.Security.Permissions

Imports Microsoft.VisualBasic


Partial Public Class WELBERIABitmapClass
    Implements IDisposable

    Private Const DIB_RGB_COLORS As Integer = 0
    ''' <summary>
    ''' Compression codes from the BMP info header. The writer always stores BI_RGB, and the reader
    ''' returns -2 for any file whose biCompression is not BI_RGB.
    ''' </summary>
    Private Const BI_RGB As Integer = 0
    Private Const BI_RLE8 As Integer = 1
    Private Const BI_RLE4 As Integer = 2
    Private Const BI_BITFIELDS As Integer = 3
    ''' <summary>
    ''' NaN compares unequal to every value, itself included, so a test for this marker must use
    ''' Single.IsNaN rather than =.
    ''' </summary>
    Private Const HSV_UNDEFINED As Single = Single.NaN
    ''' <summary>
    ''' Support widths, each paired with its filter function in SamplingFilters below.
    ''' </summary>
    Private Const custom_support As Double = 1.0
    Private Const box_support As Double = 0.5
    Private Const triangle_support As Double = 1.0
    Private Const bell_support As Double = 1.5
    Private Const B_spline_support As Double = 2.0
    Private Const Lanczos3_support As Double = 3.0
    Private Const PadeL3_support As Double = 3.0
    Private Const Lanczos2_support As Double = 2.0
    Private Const PadeL2_support As Double = 2.0
    Private Const Bartlett_support As Double = 2.0
    Private Const Mitchell_support As Double = 2.0
    Private Const BHWSinc_support As Double = 3.0

    'Bitmap memory
    Private zBM As Bitmap
    Private zBitmapData As BitmapData
    Private zBMisLocked As Boolean
    'GCHandle for locking user defined arrays so they don't move (LockBits in a USER_ mode)
    Private zArrayLock As GCHandle
    Private zDiskFormat As PixelFormat
    Private disposed As Boolean

    ''' <summary>
    ''' Lookup table of 256 entries, one per byte value, rising from 0 to 1. The companion table
    ''' below also has 256 entries, but it starts above 0 and ends slightly above 1.
    ''' </summary>
    Private Shared ReadOnly Gamma22toGamma1 As Single() = New Single() {
        0F, 0.04984F, 0.08494F, 0.1107F, 0.1318F, 0.15001F, 0.16619F, 0.18086F,
        0.19435F, 0.2069F, 0.21865F, 0.22974F, 0.24025F, 0.25026F, 0.25983F, 0.26902F,
        0.27785F, 0.28636F, 0.29459F, 0.30255F, 0.31028F, 0.31778F, 0.32508F, 0.33218F,
        0.33911F, 0.34587F, 0.35247F, 0.35893F, 0.36525F, 0.37144F, 0.37751F, 0.38346F,
        0.3893F, 0.39503F, 0.40066F, 0.4062F, 0.41165F, 0.417F, 0.42228F, 0.42747F,
        0.43259F, 0.43763F, 0.4426F, 0.4475F, 0.45234F, 0.45711F, 0.46182F, 0.46648F,
        0.47107F, 0.47561F, 0.4801F, 0.48453F, 0.48891F, 0.49325F, 0.49753F, 0.50177F,
        0.50597F, 0.51012F, 0.51423F, 0.5183F, 0.52233F, 0.52632F, 0.53027F, 0.53419F,
        0.53807F, 0.54191F, 0.54572F, 0.54949F, 0.55324F, 0.55695F, 0.56063F, 0.56428F,
        0.5679F, 0.57149F, 0.57505F, 0.57858F, 0.58209F, 0.58557F, 0.58902F, 0.59245F,
        0.59585F, 0.59923F, 0.60258F, 0.60591F, 0.60922F, 0.6125F, 0.61576F, 0.619F,
        0.62222F, 0.62541F, 0.62859F, 0.63174F, 0.63488F, 0.63799F, 0.64109F, 0.64416F,
        0.64722F, 0.65026F, 0.65328F, 0.65628F, 0.65927F, 0.66223F, 0.66519F, 0.66812F,
        0.67104F, 0.67394F, 0.67682F, 0.67969F, 0.68254F, 0.68538F, 0.6882F, 0.69101F,
        0.6938F, 0.69658F, 0.69935F, 0.7021F, 0.70483F, 0.70756F, 0.71026F, 0.71296F,
        0.71564F, 0.71831F, 0.72097F, 0.72361F, 0.72624F, 0.72886F, 0.73147F, 0.73406F,
        0.73665F, 0.73922F, 0.74178F, 0.74433F, 0.74686F, 0.74939F, 0.7519F, 0.75441F,
        0.7569F, 0.75938F, 0.76185F, 0.76431F, 0.76676F, 0.76921F, 0.77164F, 0.77406F,
        0.77647F, 0.77887F, 0.78126F, 0.78364F, 0.78601F, 0.78838F, 0.79073F, 0.79308F,
        0.79541F, 0.79774F, 0.80006F, 0.80236F, 0.80467F, 0.80696F, 0.80924F, 0.81152F,
        0.81378F, 0.81604F, 0.81829F, 0.82053F, 0.82277F, 0.82499F, 0.82721F, 0.82942F,
        0.83162F, 0.83382F, 0.83601F, 0.83819F, 0.84036F, 0.84253F, 0.84468F, 0.84683F,
        0.84898F, 0.85111F, 0.85324F, 0.85537F, 0.85748F, 0.85959F, 0.86169F, 0.86379F,
        0.86588F, 0.86796F, 0.87003F, 0.8721F, 0.87417F, 0.87622F, 0.87827F, 0.88032F,
        0.88235F, 0.88438F, 0.88641F, 0.88843F, 0.89044F, 0.89245F, 0.89445F, 0.89644F,
        0.89843F, 0.90042F, 0.90239F, 0.90437F, 0.90633F, 0.90829F, 0.91025F, 0.9122F,
        0.91414F, 0.91608F, 0.91801F, 0.91994F, 0.92186F, 0.92378F, 0.92569F, 0.9276F,
        0.9295F, 0.9314F, 0.93329F, 0.93518F, 0.93706F, 0.93893F, 0.94081F, 0.94267F,
        0.94453F, 0.94639F, 0.94824F, 0.95009F, 0.95193F, 0.95377F, 0.9556F, 0.95743F,
        0.95926F, 0.96107F, 0.96289F, 0.9647F, 0.96651F, 0.96831F, 0.9701F, 0.9719F,
        0.97368F, 0.97547F, 0.97725F, 0.97902F, 0.98079F, 0.98256F, 0.98432F, 0.98608F,
        0.98783F, 0.98958F, 0.99133F, 0.99307F, 0.99481F, 0.99654F, 0.99827F, 1F}

    Private Shared ReadOnly Gamma1toGamma22 As Single() = New Single() {
        0.02534F, 0.06914F, 0.09858F, 0.12169F, 0.1412F, 0.15831F, 0.17369F, 0.18774F,
        0.20073F, 0.21286F, 0.22427F, 0.23506F, 0.24531F, 0.2551F, 0.26447F, 0.27347F,
        0.28214F, 0.29051F, 0.2986F, 0.30644F, 0.31406F, 0.32145F, 0.32865F, 0.33567F,
        0.34251F, 0.34919F, 0.35572F, 0.36211F, 0.36836F, 0.37449F, 0.3805F, 0.38639F,
        0.39218F, 0.39786F, 0.40344F, 0.40893F, 0.41433F, 0.41965F, 0.42488F, 0.43004F,
        0.43512F, 0.44012F, 0.44506F, 0.44993F, 0.45473F, 0.45948F, 0.46416F, 0.46878F,
        0.47335F, 0.47786F, 0.48232F, 0.48673F, 0.49109F, 0.4954F, 0.49966F, 0.50388F,
        0.50805F, 0.51218F, 0.51627F, 0.52032F, 0.52433F, 0.5283F, 0.53223F, 0.53613F,
        0.53999F, 0.54382F, 0.54761F, 0.55137F, 0.5551F, 0.55879F, 0.56246F, 0.56609F,
        0.5697F, 0.57327F, 0.57682F, 0.58034F, 0.58383F, 0.5873F, 0.59074F, 0.59415F,
        0.59754F, 0.60091F, 0.60425F, 0.60757F, 0.61086F, 0.61413F, 0.61738F, 0.62061F,
        0.62382F, 0.627F, 0.63017F, 0.63331F, 0.63644F, 0.63954F, 0.64263F, 0.64569F,
        0.64874F, 0.65177F, 0.65478F, 0.65778F, 0.66075F, 0.66371F, 0.66665F, 0.66958F,
        0.67249F, 0.67538F, 0.67826F, 0.68112F, 0.68396F, 0.68679F, 0.68961F, 0.69241F,
        0.6952F, 0.69797F, 0.70072F, 0.70347F, 0.7062F, 0.70891F, 0.71161F, 0.7143F,
        0.71698F, 0.71964F, 0.72229F, 0.72493F, 0.72755F, 0.73017F, 0.73277F, 0.73536F,
        0.73793F, 0.7405F, 0.74305F, 0.7456F, 0.74813F, 0.75065F, 0.75316F, 0.75565F,
        0.75814F, 0.76062F, 0.76308F, 0.76554F, 0.76799F, 0.77042F, 0.77285F, 0.77526F,
        0.77767F, 0.78007F, 0.78245F, 0.78483F, 0.7872F, 0.78955F, 0.7919F, 0.79424F,
        0.79658F, 0.7989F, 0.80121F, 0.80352F, 0.80581F, 0.8081F, 0.81038F, 0.81265F,
        0.81491F, 0.81717F, 0.81941F, 0.82165F, 0.82388F, 0.8261F, 0.82832F, 0.83052F,
        0.83272F, 0.83491F, 0.8371F, 0.83927F, 0.84144F, 0.8436F, 0.84576F, 0.84791F,
        0.85005F, 0.85218F, 0.85431F, 0.85642F, 0.85854F, 0.86064F, 0.86274F, 0.86483F,
        0.86692F, 0.869F, 0.87107F, 0.87314F, 0.87519F, 0.87725F, 0.87929F, 0.88133F,
        0.88337F, 0.8854F, 0.88742F, 0.88943F, 0.89144F, 0.89345F, 0.89545F, 0.89744F,
        0.89942F, 0.90141F, 0.90338F, 0.90535F, 0.90731F, 0.90927F, 0.91122F, 0.91317F,
        0.91511F, 0.91705F, 0.91898F, 0.9209F, 0.92282F, 0.92474F, 0.92665F, 0.92855F,
        0.93045F, 0.93234F, 0.93423F, 0.93612F, 0.938F, 0.93987F, 0.94174F, 0.9436F,
        0.94546F, 0.94732F, 0.94917F, 0.95101F, 0.95285F, 0.95469F, 0.95652F, 0.95834F,
        0.96017F, 0.96198F, 0.9638F, 0.9656F, 0.96741F, 0.96921F, 0.971F, 0.97279F,
        0.97458F, 0.97636F, 0.97814F, 0.97991F, 0.98168F, 0.98344F, 0.9852F, 0.98696F,
        0.98871F, 0.99046F, 0.9922F, 0.99394F, 0.99568F, 0.99741F, 0.99914F, 1.00086F}

    ''' <summary>
    ''' A single ColorStats instance shared by every WELBERIABitmapClass object, not one per bitmap.
    ''' </summary>
    Private Shared ShadeStats As New ColorStats()

    ''' <summary>
    ''' The forward and inverse tables list the same first eight arguments in each entry and differ
    ''' only in the last one. The first argument rises 8, 16, 32, 73, 146 across the five entries.
    ''' </summary>
    Private Shared FwdBATParms As BATParms() = New BATParms() {
        New BATParms(8, 146, 0.92387953, 0.38268343, 0.19134172, 0.46193977, 0.94348558, 0.59986245, 1.66225323),
        New BATParms(16, 146, 0.92387953, 0.38268343, 0.2194982, 0.52991553, 0.94959615, 0.65364905, 1.49577363),
        New BATParms(32, 146, 0.92387953, 0.38268343, 0.24598417, 0.59385832, 0.95606569, 0.70648023, 1.37357214),
        New BATParms(73, 146, 0.92387953, 0.38268343, 0.27059805, 0.65328148, 0.96269242, 0.75711512, 1.28077641),
        New BATParms(146, 146, 0.92387953, 0.38268343, 0.27059805, 0.65328148, 0.96269242, 0.75711512, 1.28077641)}

    Private Shared InvBATParms As BATParms() = New BATParms() {
        New BATParms(8, 146, 0.92387953, 0.38268343, 0.19134172, 0.46193977, 0.94348558, 0.59986245, 1.89625857),
        New BATParms(16, 146, 0.92387953, 0.38268343, 0.2194982, 0.52991553, 0.94959615, 0.65364905, 1.70634264),
        New BATParms(32, 146, 0.92387953, 0.38268343, 0.24598417, 0.59385832, 0.95606569, 0.70648023, 1.56693812),
        New BATParms(73, 146, 0.92387953, 0.38268343, 0.27059805, 0.65328148, 0.96269242, 0.75711512, 1.46107898),
        New BATParms(146, 146, 0.92387953, 0.38268343, 0.27059805, 0.65328148, 0.96269242, 0.75711512, 1.46107898)}

    ''' <summary>
    ''' Shared field initialisers run in textual order, so RESIZE_SCALAR must stay above the lines
    ''' that use it. 2048 squared is 4,194,304, half of that is 2,097,152, and 255 times it is
    ''' 1,069,547,520, which still fits in an Integer.
    ''' </summary>
    Private Shared RESIZE_SCALAR As Integer = 2048
    Private Shared RESIZE_DIVISOR As Integer = RESIZE_SCALAR * RESIZE_SCALAR
    Private Shared RESIZE_HalfVal As Integer = RESIZE_DIVISOR \ 2
    Private Shared RESIZE_MaxVal As Integer = 255 * RESIZE_DIVISOR

    ''' <summary>
    ''' Each entry pairs a filter delegate with the support constant of the same name declared
    ''' above.
    ''' </summary>
    Private Shared SamplingFilters As SampleFilterFunction() = New SampleFilterFunction() {
        New SampleFilterFunction(AddressOf box_filter, box_support),
        New SampleFilterFunction(AddressOf triangle_filter, triangle_support),
        New SampleFilterFunction(AddressOf bell_filter, bell_support),
        New SampleFilterFunction(AddressOf B_spline_filter, B_spline_support),
        New SampleFilterFunction(AddressOf Bartlett_Filter, Bartlett_support),
        New SampleFilterFunction(AddressOf Mitchell_filter, Mitchell_support),
        New SampleFilterFunction(AddressOf Lanczos2_filter, Lanczos2_support),
        New SampleFilterFunction(AddressOf Lanczos3_filter, Lanczos3_support),
        New SampleFilterFunction(AddressOf BHWSinc_Filter, BHWSinc_support),
        New SampleFilterFunction(AddressOf custom_filter, custom_support)}

    'Number of live classes (for rudimentary leak testing)
    Private Shared zRefCount As Integer = 0

    'Save Bitmap to A .BMP File 
    Private Function BMPSavetoFile(ByVal RVTBM As WELBERIABitmapClass, ByVal Path As String, ByVal ReqFormat As PixelFormat) As Integer
        ' Returns 0 when the file is written. The 32-bit case writes directly, and every other
        ' format goes through 24-bit data.
        Dim retval As Integer = -1
        Try
            'Try the .BMP Format itsef
            If ReqFormat = PixelFormat.Format32bppArgb Then
                ' 32-bit ARGB is saved straight from GetBits with no repacking. At four bytes a
                ' pixel, each row is already a multiple of four bytes, which matches the stride
                ' BMPWriteFile puts in the header.
                Return BMPWriteFile(Path, RVTBM.Width, RVTBM.Height, RVTBM.GetBits(ReqFormat), ReqFormat, _
                                    RVTBM.BM.HorizontalResolution, RVTBM.BM.VerticalResolution)
            End If

            'otherwise
            'Only the 32bit File Save option is lossles 
            'For 24bit saves, we Begin with 24bits of Detail and then reduce
            Dim PixBits As Byte()
            ' The 24-bit bytes are B,G,R per pixel. They are packed down inside this same array
            ' when a smaller format is requested.
            PixBits = RVTBM.GetBits(PixelFormat.Format24bppRgb)
            retval = 0
            'retval will indicate success if user has specified format for the ReqFormat bitmap save
            If Not (ReqFormat = PixelFormat.Format24bppRgb) Then retval = _
                            PackfromRGB24toGreyIndexed(RVTBM.Width, RVTBM.Height, PixBits, ReqFormat)
            ' PackfromRGB24toGreyIndexed returns 0 whenever it finishes, so the write runs unless
            ' packing threw. A format other than 1, 4, 8 or 24 bpp leaves the packed array empty,
            ' and BMPWriteFile then rejects it.
            If retval = 0 Then retval = BMPWriteFile(Path, RVTBM.Width, RVTBM.Height, PixBits, ReqFormat, _
                    RVTBM.BM.HorizontalResolution, RVTBM.BM.VerticalResolution)
            Return retval
        Catch ex As Exception
            ' Any failure, including an unsupported format or an IO error, reaches the caller as
            ' an EndOfStreamException that carries only the inner message text.
            Throw New IO.EndOfStreamException("BMPSAVE Failed: " & ex.Message)
        End Try
    End Function

    'Save Pixel Data to a .BMP File in Various Indexed Color Formats 
    Private Shared Function BMPSavetoFile(ByVal Path As String, ByVal Width As Integer, ByVal Height As Integer, _
            ByVal PixBits As Byte(), ByVal PixelFormat As PixelFormat, _
            ByVal DPIx As Single, ByVal DPIy As Single) As Integer

        ' Performs no repacking, so PixBits must already be in ReqFormat's layout: top row first,
        ' with each row padded to a multiple of four bytes.
        Return BMPWriteFile(Path, Width, Height, PixBits, PixelFormat, DPIx, DPIy)
    End Function

    '.BMP File Level Representation
    <PermissionSet(SecurityAction.Demand, Name:="FullTrust")> _
    Private Shared Function BMPWriteFile(ByVal Path As String, ByVal Width As Integer, ByVal Height As Integer, _
                ByVal PixBits As Byte(), ByVal ReqFormat As PixelFormat, _
                ByVal DPIx As Single, ByVal DPIy As Single) As Integer

        Dim bmfh As BITMAPFILEHEADER
        Dim bmih As BITMAPINFOHEADER
        Dim ColorCount As Integer = 0
        Dim RowMod As Integer = 0
        Dim zBitsPP As Integer = 0

        ' An empty pixel buffer is rejected just like Nothing.
        If PixBits Is Nothing OrElse PixBits.Length = 0 Then Throw New ArgumentNullException("PixBits")

        ' A format outside these five leaves zBitsPP and ColorCount at 0, which gives a zero row
        ' stride and no palette in the headers.
        Select Case ReqFormat
            Case PixelFormat.Format1bppIndexed
                zBitsPP = 1
                ColorCount = 2
            Case PixelFormat.Format4bppIndexed
                zBitsPP = 4
                ColorCount = 16
            Case PixelFormat.Format8bppIndexed
                zBitsPP = 8
                ColorCount = 256
            Case PixelFormat.Format24bppRgb
                zBitsPP = 24
                ColorCount = 0
            Case PixelFormat.Format32bppArgb
                zBitsPP = 32
                ColorCount = 0
        End Select
        ' Example: width 5 at 24 bpp gives a 16-byte stride, so biSizeImage for 3 rows is 48.
        RowMod = zRowModulo(Width, zBitsPP)

        With bmih    'Define the BITMAPINFOHEADER
            .biSize = 40
            .biWidth = Width
            ' A negative height marks the rows as stored top row first, so PixBits is written in
            ' its own order with no flip.
            .biHeight = 0 - Height
            .biPlanes = 1
            .biBitCount = CShort(zBitsPP)
            .biCompression = BI_RGB
            .biSizeImage = RowMod * Height
            ' 96 DPI becomes 96 * 39.3701 = 3779.53, and CInt rounds that to 3780 pixels per
            ' meter.
            .biXPelsPerMeter = CInt(DPIx * 39.3701) ' in Inches_to_Meters
            .biYPelsPerMeter = CInt(DPIy * 39.3701) ' in Inches_to_Meters
            ' biClrUsed is 2, 16 or 256 for the indexed formats, matching the palette PopulateBMCM
            ' writes after the headers.
            .biClrUsed = ColorCount
            .biClrImportant = 0
        End With

        With bmfh    'Define the BITMAPFILEHEADER
            .bfType = 19778
            ' 54 is the 14 bytes written for this file header (2+4+2+2+4) plus the 40-byte info
            ' header. Each palette entry adds 4 bytes, so an 8-bit file's pixels start at 54 +
            ' 1024 = 1078.
            .bfSize = 54 + 4 * ColorCount + bmih.biSizeImage
            .bfReserved1 = 0
            .bfReserved2 = 0
            .bfOffBits = 54 + 4 * ColorCount
        End With

        Dim FS As IO.FileStream = Nothing
        Try
            FS = IO.File.Create(Path)
            Using writer As New IO.BinaryWriter(FS)
                ' Fields go out one at a time, in the same order BMPReadFile reads them back, so
                ' the two lists must be changed together.
                writer.Write(bmfh.bfType)
                writer.Write(bmfh.bfSize)
                writer.Write(bmfh.bfReserved1)
                writer.Write(bmfh.bfReserved2)
                writer.Write(bmfh.bfOffBits)
                writer.Write(bmih.biSize)
                writer.Write(bmih.biWidth)
                writer.Write(bmih.biHeight)
                writer.Write(bmih.biPlanes)
                writer.Write(bmih.biBitCount)
                writer.Write(bmih.biCompression)
                writer.Write(bmih.biSizeImage)
                writer.Write(bmih.biXPelsPerMeter)
                writer.Write(bmih.biYPelsPerMeter)
                writer.Write(bmih.biClrUsed)
                writer.Write(bmih.biClrImportant)
                'Write Colormap (for indexed pixelfornat images)
                If ColorCount > 0 Then
                    writer.Write(PopulateBMCM(ColorCount))
                End If
                ' PixBits is written unchanged, so its length must equal biSizeImage for bfSize
                ' and the header to describe the file correctly.
                writer.Write(PixBits)
            End Using
            ' Disposing the writer already closes FS. The extra Dispose here and in the Catch also
            ' covers a failure before the writer was created.
            FS.Dispose()
            Return 0
        Catch
            If Not (FS Is Nothing) Then FS.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds a grey palette of NColors 4-byte entries in the byte order BMP files use, so entry n
    ''' starts at offset 4n.
    ''' </summary>
    Private Shared Function PopulateBMCM(ByVal NColors As Integer) As Byte()
        Dim BMCM As Byte()
        Dim temp As Byte
        Dim zIndex As Integer
        'BMCM for Grey
        ReDim BMCM(4 * NColors - 1)
        Select Case NColors
            Case 2
                ' Two-entry palette: index 0 is black and index 1 is white. The fourth byte of
                ' each entry is 0 here, unlike the 16- and 256-entry ramps.
                Return {0, 0, 0, 0, 255, 255, 255, 0}
            Case 16
                zIndex = 0
                For ii As Integer = 0 To 15
                    ' (ii << 4) + ii equals ii*17, which spreads 0..15 over 0..255. Entry 15 is
                    ' 255 and entry 11 is 187, matching the division by 17 used when packing 4-bit
                    ' grey.
                    temp = CByte((ii << 4) + ii)
                    BMCM(zIndex) = temp
                    zIndex += 1
                    BMCM(zIndex) = temp
                    zIndex += 1
                    BMCM(zIndex) = temp
                    zIndex += 1
                    BMCM(zIndex) = 255
                    zIndex += 1
                Next
            Case 256
                zIndex = 0
                For ii As Integer = 0 To 255
                    BMCM(zIndex) = CByte(ii)
                    zIndex += 1
                    BMCM(zIndex) = CByte(ii)
                    zIndex += 1
                    BMCM(zIndex) = CByte(ii)
                    zIndex += 1
                    BMCM(zIndex) = 255
                    zIndex += 1
                Next
        End Select
        ' Any count other than 2, 16 or 256 returns the zero-filled array of 4*NColors bytes.
        Return BMCM
    End Function

    'BMP  File Level Methods
    <PermissionSet(SecurityAction.Demand, Name:="FullTrust")> _
    Private Shared Function BMPReadFile(ByVal Path As String, _
                    ByRef Width As Integer, ByRef Height As Integer, ByRef PixBits As Byte(), _
                    ByRef PixFormat As PixelFormat) As Integer
        ' Returns 0 with Width, Height (made positive), PixBits as top-first rows and PixFormat
        ' all set. It returns -2 when the name does not end in BMP, the info header is not 40
        ' bytes, the depth or compression is unsupported, the size is out of range or the file is
        ' too short. IO errors are rethrown.
        Dim bmfh As BITMAPFILEHEADER
        Dim bmih As BITMAPINFOHEADER
        Dim RowMod As Integer = 0
        Dim Retval As Integer = -2 'return -2 for an unexpected BitMap Format
        Dim Colormap As Byte() = Nothing
        ' ToUpper makes the extension test case-insensitive. A path shorter than three characters
        ' simply fails it.
        If Right(Path, 3).ToUpper <> "BMP" Then Return Retval
        Dim FS As IO.FileStream = Nothing
        Try
            FS = IO.File.Open(Path, IO.FileMode.Open, IO.FileAccess.Read)
            Dim reader As New IO.BinaryReader(FS)
            Try
                bmfh.bfType = reader.ReadInt16
                bmfh.bfSize = reader.ReadInt32
                bmfh.bfReserved1 = reader.ReadInt16
                bmfh.bfReserved2 = reader.ReadInt16
                bmfh.bfOffBits = reader.ReadInt32
                bmih.biSize = reader.ReadInt32
                bmih.biWidth = reader.ReadInt32
                bmih.biHeight = reader.ReadInt32
                bmih.biPlanes = reader.ReadInt16
                bmih.biBitCount = reader.ReadInt16
                bmih.biCompression = reader.ReadInt32
                bmih.biSizeImage = reader.ReadInt32
                bmih.biXPelsPerMeter = reader.ReadInt32
                bmih.biYPelsPerMeter = reader.ReadInt32
                bmih.biClrUsed = reader.ReadInt32
                bmih.biClrImportant = reader.ReadInt32
                ' Width is capped at (Integer.MaxValue - 31) \ 32, which keeps Width times 32 plus
                ' 31 within Integer range. Integer.MinValue is refused as a height because Abs of
                ' it would overflow.
                If bmih.biSize = 40 Then
                    'We now have a .BMP Image we can read from a  BINARYREADER format
                    If IsOneOf(bmih.biBitCount, 24, 8, 32, 4, 1) AndAlso bmih.biCompression = BI_RGB AndAlso _
                            bmih.biWidth > 0 AndAlso bmih.biWidth <= (Integer.MaxValue - 31) \ 32 AndAlso _
                            bmih.biHeight <> 0 AndAlso bmih.biHeight <> Integer.MinValue Then
                        ' We do not support RLE4, RLE 8 bmp file compression as yet!
                        If IsOneOf(bmih.biBitCount, 8, 4, 1) Then
                            ' this is to deal with indexed formats
                            ReDim Colormap((4 << bmih.biBitCount) - 1)
                            ' The palette is whatever lies between the current position (byte 54)
                            ' and bfOffBits, clamped to the bytes left in the file. A shorter
                            ' palette leaves the rest of Colormap zero, and a longer one is cut to
                            ' 4 << biBitCount bytes, e.g. 1024 for 8 bpp.
                            Dim TempColormap As Byte()
                            Dim CmapCount As Long = CLng(bmfh.bfOffBits) - reader.BaseStream.Position
                            Dim CmapAvail As Long = reader.BaseStream.Length - reader.BaseStream.Position
                            If CmapCount < 0 Then CmapCount = 0
                            If CmapCount > CmapAvail Then CmapCount = CmapAvail
                            TempColormap = reader.ReadBytes(CInt(CmapCount))
                            Array.Copy(TempColormap, Colormap, Min(TempColormap.Length, Colormap.Length))
                        End If
                        RowMod = zBMPRowModulo(bmih.biWidth, bmih.biBitCount)
                        ' Sizes are computed in Long so a large height times stride cannot
                        ' overflow. Image24Bytes checks that the later 24-bit expansion fits an
                        ' Integer-indexed array, even when the file's own data is smaller.
                        Dim ImageBytes As Long = CLng(Abs(bmih.biHeight)) * CLng(RowMod)
                        Dim Image24Bytes As Long = CLng(Abs(bmih.biHeight)) * CLng(zBMPRowModulo(bmih.biWidth, 24))
                        If RowMod > 0 AndAlso ImageBytes <= reader.BaseStream.Length - reader.BaseStream.Position AndAlso _
                                Image24Bytes <= Integer.MaxValue Then
                            ' Indexed files are now positioned at bfOffBits when the file is long
                            ' enough. For 24- and 32-bit files no seek to bfOffBits is made, so
                            ' rows are read from directly after the 40-byte header.
                            PixBits = reader.ReadBytes(CInt(ImageBytes))

                            ' --> we are now all ready to call the Bit Unpacking routine
                            If PixBits.Length <> 0 AndAlso PixBits.Length = ImageBytes Then Retval = 0
                        End If
                    End If
                End If
            Finally
                If reader IsNot Nothing Then reader.Dispose()
            End Try
            FS.Dispose()
        Catch
            If Not (FS Is Nothing) Then FS.Dispose()
            Throw
        End Try

        ' On -2, Width, Height and PixFormat are left untouched. PixBits may already hold bytes
        ' read before the final length check failed.
        If Retval = -2 Then Return Retval

        Try
            Retval = -1
            Width = bmih.biWidth
            Height = bmih.biHeight

            'Deal with BMP  File Orientation (Y Flip if Height is +ve)
            If (Height > 0) Then
                ' A positive biHeight means the file stores the bottom row first, so the rows are
                ' reversed into top-first order. A negative one is already top-first and only its
                ' sign is dropped.
                PixBits = YFlipPixBits(Height, RowMod, PixBits)
            Else
                Height = -Height
            End If

            ' Every depth up to 24 bpp comes back as 24-bit data, with indexed pixels expanded
            ' below. Only 32 bpp files keep four bytes a pixel, as ARGB.
            PixFormat = If(bmih.biBitCount <= 24, PixelFormat.Format24bppRgb, PixelFormat.Format32bppArgb)
            If bmih.biBitCount < 24 Then
                If Colormap Is Nothing Then Colormap = PopulateBMCM(2 << bmih.biBitCount)
                PixBits = UnPackfromIndexedtoRGB24(Width, Height, bmih.biBitCount, Colormap, PixBits)
            End If
            Return 0
        Catch
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Linear scan of the options. An empty option list gives False.
    ''' </summary>
    Private Shared Function IsOneOf(ByVal v As Integer, ByVal ParamArray Options() As Integer) As Boolean
        For ii As Integer = 0 To UBound(Options)
            If v = Options(ii) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Rounds the row's bit count up to a multiple of 32 and converts it to bytes. Width 5 at 24
    ''' bpp is 120 bits, 151 after adding 31, 128 after masking, so 16 bytes. Width*BitsPerPixel
    ''' must fit in an Integer.
    ''' </summary>
    Private Shared Function zRowModulo(ByVal Width As Integer, ByVal BitsPerPixel As Integer) As Integer
        'Pixel Bits width is aligned to the 4byte boundary
        Return ((Width * BitsPerPixel + 31) And -32) \ 8
    End Function

    ''' <summary>
    ''' Copies row ii to row Height-1-ii in a new array of the same length, so with Height 3 rows
    ''' 0,1,2 become 2,1,0. PixBits must hold at least Height*RowMod bytes, and any bytes past that
    ''' stay zero.
    ''' </summary>
    Private Shared Function YFlipPixBits(ByVal Height As Integer, ByVal RowMod As Integer, _
                ByVal PixBits As Byte()) As Byte()
        Dim PixBitsYFlipped As Byte()

        ReDim PixBitsYFlipped(UBound(PixBits))
        For ii As Integer = 0 To Height - 1
            Array.Copy(PixBits, ii * RowMod, PixBitsYFlipped, (Height - 1 - ii) * RowMod, RowMod)
        Next
        Return PixBitsYFlipped
    End Function

    ''' <summary>
    ''' Packs B,G,R rows into grey indices inside the same array, then trims it. The source stride
    ''' RowMod0 is PixBits.Length \ Height, so the array must hold exactly Height padded rows.
    ''' Packing in place works because each output row is no wider than its input row, and each
    ''' output byte is written only after the input bytes at or beyond it have been read.
    ''' </summary>
    Private Function PackfromRGB24toGreyIndexed(ByVal Width As Integer, ByVal Height As Integer, _
                    ByRef PixBits As Byte(), ByVal ReqFormat As PixelFormat) As Integer
        Dim RowTop As Integer
        Dim PixIndex As Integer
        Dim jj As Integer
        Dim kk As Integer
        Dim Bit As Integer
        Dim Pix4 As Integer
        Dim IntensityB As Byte

        Dim zcol As Integer
        Dim RowMod0 As Integer = PixBits.Length \ Height
        Dim RowMod1 As Integer
        Select Case ReqFormat
            Case PixelFormat.Format1bppIndexed
                ' 1Bit/pix
                RowMod1 = zRowModulo(Width, 1)
                For jj = 0 To Height - 1
                    PixIndex = jj * RowMod0
                    RowTop = jj * RowMod1
                    Bit = 128
                    Pix4 = 0
                    For kk = 0 To Width - 1
                        ' Luma >> 7 is 1 for luma 128..255 and 0 below it, so 200 sets the bit and
                        ' 100 clears it. Pixels fill each byte from the high bit down.
                        IntensityB = CByte(RGBtoLumaI(PixBits(PixIndex + 2), PixBits(PixIndex + 1), PixBits(PixIndex)) >> 7)
                        PixIndex += 3
                        If IntensityB <> 0 Then Pix4 = Pix4 Or Bit
                        Bit \= 2
                        If Bit = 0 Then
                            PixBits(RowTop) = CByte(Pix4)
                            RowTop += 1
                            Bit = 128 : Pix4 = 0
                        End If
                    Next
                    ' Stores a partly filled last byte when Width is not a multiple of 8. The
                    ' unused low bits stay 0.
                    If Bit <> 128 Then PixBits(RowTop) = CByte(Pix4)
                Next
            Case PixelFormat.Format4bppIndexed
                ' 4Bit/pix
                RowMod1 = zRowModulo(Width, 4)
                For jj = 0 To Height - 1
                    PixIndex = jj * RowMod0
                    RowTop = jj * RowMod1
                    zcol = 0
                    For kk = 0 To Width - 1
                        ' Dividing by 17 maps 0..255 to 0..15 (255 \ 17 = 15, 200 \ 17 = 11),
                        ' which is the index into the 16-step grey palette. Even columns go in the
                        ' high nibble, and odd columns are ORed into the low nibble.
                        IntensityB = CByte(RGBtoLumaI(PixBits(PixIndex + 2), PixBits(PixIndex + 1), PixBits(PixIndex)) \ 17)
                        PixIndex += 3
                        If (zcol And 1) = 0 Then
                            PixBits(RowTop) = CByte(IntensityB << 4)
                            zcol += 1
                        Else
                            PixBits(RowTop) = CByte(PixBits(RowTop) Or IntensityB)
                            zcol += 1
                            RowTop += 1
                        End If
                    Next
                Next
            Case PixelFormat.Format8bppIndexed
                ' 8Bit/pix
                RowMod1 = zRowModulo(Width, 8)
                For jj = 0 To Height - 1
                    PixIndex = jj * RowMod0
                    RowTop = jj * RowMod1
                    For kk = 0 To Width - 1
                        ' 8-bit output stores the luma itself as the index, and the identity grey
                        ' palette maps it back to the same level.
                        PixBits(RowTop) = RGBtoLumaI(PixBits(PixIndex + 2), PixBits(PixIndex + 1), PixBits(PixIndex))
                        PixIndex += 3
                        RowTop += 1
                    Next
                Next
        End Select

        ' Keeps only Height packed rows of RowMod1 bytes and drops the rest of the 24-bit data.
        ReDim Preserve PixBits(RowMod1 * Height - 1)
        Return 0
    End Function

    ''' <summary>
    ''' When all three channels are equal, the value is returned unchanged, so greys keep their
    ''' exact level and skip the floating-point path.
    ''' </summary>
    Private Function RGBtoLumaI(ByVal r As Integer, ByVal g As Integer, ByVal b As Integer) As Byte
        If (r = g) AndAlso (g = b) Then
            Return CByte(g)
        Else
            Return RGBtoLumaTheLongWay(r, g, b)
        End If
    End Function

    ''' <summary>
    ''' Converts each channel from sRGB to linear light, mixes them with weights 0.299, 0.587 and
    ''' 0.114, then converts back and clamps. Pure red (255,0,0) gives linear 0.299, which encodes
    ''' to about 0.583 and is stored as 149.
    ''' </summary>
    Private Function RGBtoLumaTheLongWay(ByVal r As Double, ByVal g As Double, ByVal b As Single) As Byte
        Dim Luma As Double
        Dim lr As Double = SRGBToLRGB(r / 255.0)
        Dim lg As Double = SRGBToLRGB(g / 255.0)
        Dim lb As Double = SRGBToLRGB(b / 255.0F)
        Luma = LRGBToSRGB(0.299 * lr + 0.587 * lg + 0.114 * lb)
        If Luma <= 0.0 Then
            Return 0
        ElseIf Luma >= 1.0 Then
            Return 255
        Else
            ' CByte rounds to the nearest value, with halves going to the even one, rather than
            ' truncating.
            Return CByte(255.0 * Luma)
        End If
    End Function

    ''' <summary>
    ''' sRGB encoding: a linear segment of slope 12.92 at or below 0.0031308, otherwise a power
    ''' curve with exponent 1/2.4 (0.41666...), scaled by 1.055 and offset by 0.055.
    ''' </summary>
    Private Shared Function LRGBToSRGB(ByVal lRGB As Double) As Double
        If lRGB <= 0.0031308 Then
            Return lRGB * 12.92
        Else
            Return 1.055 * Pow(lRGB, 0.4166666666666667) - 0.055
        End If
    End Function

    ''' <summary>
    ''' Inverse of LRGBToSRGB, using the sRGB cut-over at 0.04045. For example, 0.5 becomes about
    ''' 0.214.
    ''' </summary>
    Private Shared Function SRGBToLRGB(ByVal sRGB As Double) As Double
        If sRGB < 0.04045 Then
            Return sRGB / 12.92
        Else
            Return Pow((sRGB + 0.055) / 1.055, 2.4)
        End If
    End Function

    ''' <summary>
    ''' Expands 1-, 4- or 8-bit palette indices into a new 24-bit buffer, copying the first three
    ''' bytes of each 4-byte palette entry in their stored order. Source rows step by BitsPerPixel,
    ''' the padded source stride, and output rows by the 24-bit stride. ColorMap must hold 4
    ''' &lt;&lt; BPP bytes so every index stays in range.
    ''' </summary>
    Private Shared Function UnPackfromIndexedtoRGB24(ByVal Width As Integer, ByVal Height As Integer, _
                ByVal BPP As Integer, ByVal ColorMap As Byte(), ByVal PixBits As Byte()) As Byte()
        Dim PixIndex As Integer
        Dim RowTop As Integer
        Dim ColorMapEntry As Integer
        Dim TempColor As Integer

        Dim BitsPerPixel As Integer = zBMPRowModulo(Width, BPP)
        Dim RowMod As Integer = zBMPRowModulo(Width, 24)
        ' A BPP other than 1, 4 or 8 matches no case, so this buffer is returned all zero.
        Dim PixBits24(Height * RowMod - 1) As Byte

        'Unpack the Indexed Bits according to the color index
        Select Case BPP
            Case 1
                ' 1bit Pixel 
                For ii As Integer = 0 To Height - 1
                    PixIndex = ii * BitsPerPixel
                    RowTop = ii * RowMod
                    For jj As Integer = 0 To (Width + 7) \ 8 - 1
                        'unpack the byte value into 8 Pixel Bytes.
                        TempColor = PixBits(PixIndex)
                        Dim Bit As Integer = 128
                        ' Stopping at 3*Width bytes into the row skips the padding bits of the
                        ' last source byte. Width 10 reads 2 bytes: 8 pixels from the first byte
                        ' and 2 from the second.
                        Do Until Bit = 0 OrElse RowTop = ii * RowMod + 3 * Width
                            ColorMapEntry = If((TempColor And Bit) = 0, 0, 4) 'uses colormap[0] : = Black if 0; uses colormap[1]:=White if = 1
                            PixBits24(RowTop) = ColorMap(ColorMapEntry)
                            RowTop += 1
                            ColorMapEntry += 1
                            PixBits24(RowTop) = ColorMap(ColorMapEntry)
                            RowTop += 1
                            ColorMapEntry += 1
                            PixBits24(RowTop) = ColorMap(ColorMapEntry)
                            RowTop += 1
                            Bit \= 2
                        Loop
                        PixIndex += 1
                    Next
                Next
            Case 4
                ' 4bit Pixel Format
                For ii As Integer = 0 To Height - 1
                    PixIndex = ii * BitsPerPixel
                    RowTop = ii * RowMod
                    For jj As Integer = 0 To (Width + 1) \ 2 - 1
                        ' First , get the byte value as reqd
                        TempColor = PixBits(PixIndex)
                        PixIndex += 1
                        ' The high nibble is the left pixel, and its index times 4 is the offset
                        ' of its palette entry.
                        ColorMapEntry = (TempColor >> 4) * 4
                        PixBits24(RowTop) = ColorMap(ColorMapEntry)
                        RowTop += 1
                        ColorMapEntry += 1
                        PixBits24(RowTop) = ColorMap(ColorMapEntry)
                        RowTop += 1
                        ColorMapEntry += 1
                        PixBits24(RowTop) = ColorMap(ColorMapEntry)
                        RowTop += 1
                        ' With an odd width the last low nibble is padding.
                        If RowTop = ii * RowMod + 3 * Width Then Exit For
                        ' Width 3 reads 2 bytes: the first gives pixels 1 and 2, and the high
                        ' nibble of the second gives pixel 3 before the exit.
                        ColorMapEntry = (TempColor And 15) * 4
                        PixBits24(RowTop) = ColorMap(ColorMapEntry)
                        RowTop += 1
                        ColorMapEntry += 1
                        PixBits24(RowTop) = ColorMap(ColorMapEntry)
                        RowTop += 1
                        ColorMapEntry += 1
                        PixBits24(RowTop) = ColorMap(ColorMapEntry)
                        RowTop += 1
                    Next
                Next
            Case 8
                'for 8bpp images, <each byte> = <one pixel> directly entry in ColorMaap
                For ii As Integer = 0 To Height - 1
                    PixIndex = ii * BitsPerPixel
                    RowTop = ii * RowMod
                    For jj As Integer = 0 To Width - 1
                        ' Each byte is a whole index, so index 200 reads palette bytes 800 to 802.
                        ColorMapEntry = PixBits(PixIndex) * 4
                        PixBits24(RowTop) = ColorMap(ColorMapEntry)
                        RowTop += 1
                        ColorMapEntry += 1
                        PixBits24(RowTop) = ColorMap(ColorMapEntry)
                        RowTop += 1
                        ColorMapEntry += 1
                        PixBits24(RowTop) = ColorMap(ColorMapEntry)
                        RowTop += 1
                        PixIndex += 1
                    Next
                Next
        End Select
        Return PixBits24
    End Function

End Class
