Imports System.IO
Imports System.Reflection

''' <summary>
''' Round-trips images through BMP and PNG files in the temp folder. An image is saved with
''' SavetoBMPFile, SavetoPNGFile or SavetoFile, or a BMP is written byte by byte with WriteBmp. The
''' file is then read back with FromFile or a plain Bitmap and compared pixel by pixel. Level gives
''' the grey pattern for the indexed formats, and the private BMPReadFile is reached by reflection
''' to check the -2 it returns for files it will not read.
''' </summary>
Public Class FileTests

    'Grey level of pixel (x, y) in the 10x3 test image: every column and row differs
    Private Shared Function Level(x As Integer, y As Integer) As Integer
        ' Values run from 0 at (0, 0) to 20 * 9 + 30 * 2 = 240 at (9, 2), all within a byte.
        Return 20 * x + 30 * y
    End Function

    <Theory>
    <InlineData(PixelFormat.Format8bppIndexed, 1)>
    <InlineData(PixelFormat.Format4bppIndexed, 17)>
    <InlineData(PixelFormat.Format1bppIndexed, 0)>
    Public Sub IndexedGreyBmpWithPaddedRowsSavesAndLoads(format As PixelFormat, greyStep As Integer)
        Dim file As String = TempFile(".bmp")
        ' Ten pixels take 10 bytes at 8 bits, 5 at 4 bits and 2 at 1 bit, padded to 12, 8 and 4,
        ' so every format tested has pad bytes on each row.
        Using src As WELBERIABitmapClass = Make(10, 3, Function(x, y) Grey(Level(x, y)), PixelFormat.Format24bppRgb)
            Assert.Equal(0, src.SavetoBMPFile(file, format))
        End Using
        Using back As WELBERIABitmapClass = WELBERIABitmapClass.FromFile(file)
            Assert.Equal(New Size(10, 3), back.BM.Size)
            For y As Integer = 0 To 2
                For x As Integer = 0 To 9
                    'one bit thresholds at 128; four bits keep multiples of 17
                    Dim v As Integer = If(greyStep = 0, If(Level(x, y) >= 128, 255, 0), (Level(x, y) \ greyStep) * greyStep)
                    ' For example, Level(3, 1) = 90 comes back as 90 at eight bits, as 85 at four
                    ' bits (90 \ 17 = 5, times 17), and as 0 at one bit, being below 128.
                    Assert.Equal(Grey(v).ToArgb(), Px(back, x, y).ToArgb())
                Next
            Next
        End Using
    End Sub

    <Fact>
    Public Sub BottomUpPaletteBmpLoadsTopRowFirst()
        ' Palette indices 0 to 3 are black, red, lime and blue; WriteBmp stores the rows bottom
        ' row first, as its bottomUp default asks.
        Dim pal As Byte() = Palette(Color.Black, Color.Red, Color.Lime, Color.Blue)
        Dim rows As Byte()() = {New Byte() {1, 1, 1}, New Byte() {2, 3, 0}}
        Using bm As WELBERIABitmapClass = WELBERIABitmapClass.FromFile(WriteBmp(3, 2, 8, rows, pal))
            Assert.Equal(PixelFormat.Format24bppRgb, bm.PixelFormat)
            Assert.Equal(Color.Red.ToArgb(), Px(bm, 2, 0).ToArgb())
            Assert.Equal(Color.Lime.ToArgb(), Px(bm, 0, 1).ToArgb())
            Assert.Equal(Color.Blue.ToArgb(), Px(bm, 1, 1).ToArgb())
            Assert.Equal(Color.Black.ToArgb(), Px(bm, 2, 1).ToArgb())
        End Using
        'four bits: high nibble is the left pixel
        Using bm As WELBERIABitmapClass = WELBERIABitmapClass.FromFile(WriteBmp(3, 1, 4, {New Byte() {&H12, &H30}}, pal))
            ' The bytes &H12, &H30 hold indices 1, 2, 3, 0; the last nibble lies past the 3-pixel
            ' width.
            Assert.Equal(Color.Red.ToArgb(), Px(bm, 0, 0).ToArgb())
            Assert.Equal(Color.Lime.ToArgb(), Px(bm, 1, 0).ToArgb())
            Assert.Equal(Color.Blue.ToArgb(), Px(bm, 2, 0).ToArgb())
        End Using
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub ThirtyTwoBitBmpKeepsAlphaEitherRowOrder(bottomUp As Boolean)
        ' Each pixel is four bytes B, G, R, A, so 10, 20, 30, 40 reads as alpha 40 and red 30;
        ' bottomUp False writes a negative height, which gives a top-down file.
        Dim rows As Byte()() = {New Byte() {10, 20, 30, 40, 50, 60, 70, 80}, New Byte() {1, 2, 3, 4, 5, 6, 7, 255}}
        Using bm As WELBERIABitmapClass = WELBERIABitmapClass.FromFile(WriteBmp(2, 2, 32, rows, bottomUp:=bottomUp))
            Assert.Equal(PixelFormat.Format32bppArgb, bm.PixelFormat)
            Assert.Equal(Color.FromArgb(40, 30, 20, 10), Px(bm, 0, 0))
            Assert.Equal(Color.FromArgb(255, 7, 6, 5), Px(bm, 1, 1))
        End Using
    End Sub

    <Fact>
    Public Sub TwentyFourAndThirtyTwoBitSavesRoundTrip()
        Using src As WELBERIABitmapClass = Make(5, 3, Function(x, y) Color.FromArgb(40 + 40 * y, 50 * x, 255 - 50 * x, 7 * y))
            For Each format As PixelFormat In {PixelFormat.Format24bppRgb, PixelFormat.Format32bppArgb}
                Dim file As String = TempFile(".bmp")
                Assert.Equal(0, src.SavetoBMPFile(file, format))
                Using back As WELBERIABitmapClass = WELBERIABitmapClass.FromFile(file)
                    Dim alpha As Integer = If(format = PixelFormat.Format24bppRgb, 255, 120)
                    ' Pixel (4, 2) has alpha 40 + 80 = 120, R 200, G 255 - 200 = 55 and B 14; the
                    ' 24-bit file drops the alpha, so it reads back as 255.
                    Assert.Equal(Color.FromArgb(alpha, 200, 55, 14), Px(back, 4, 2))
                End Using
            Next
        End Using
        'a format with no BMP writer of its own is saved at 24 bits
        Using src As WELBERIABitmapClass = Make(3, 2, Function(x, y) Color.FromArgb(60 * x, 90, 100 * y), PixelFormat.Format32bppRgb)
            Dim file As String = TempFile(".bmp")
            Assert.Equal(0, src.SavetoBMPFile(file))
            Using back As WELBERIABitmapClass = WELBERIABitmapClass.FromFile(file)
                Assert.Equal(Color.FromArgb(120, 90, 100).ToArgb(), Px(back, 2, 1).ToArgb())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub RawBytesSaveAsBmp()
        Dim file As String = TempFile(".bmp")
        'two 24-bit rows of two pixels, each row padded to 8 bytes
        Dim bits As Byte() = {0, 0, 255, 0, 255, 0, 0, 0, 255, 0, 0, 255, 255, 255, 0, 0}
        ' Rows come top first: row 0 is B, G, R 0, 0, 255 (red), then 0, 255, 0 (lime), then two
        ' pad bytes; row 1 is blue, then white.
        Assert.Equal(0, WELBERIABitmapClass.SaveBytestoBMPFile(file, 2, 2, bits, PixelFormat.Format24bppRgb))
        Using back As WELBERIABitmapClass = WELBERIABitmapClass.FromFile(file)
            Assert.Equal(Color.Red.ToArgb(), Px(back, 0, 0).ToArgb())
            Assert.Equal(Color.Lime.ToArgb(), Px(back, 1, 0).ToArgb())
            Assert.Equal(Color.Blue.ToArgb(), Px(back, 0, 1).ToArgb())
            Assert.Equal(Color.White.ToArgb(), Px(back, 1, 1).ToArgb())
        End Using
        ' An empty buffer is refused with ArgumentNullException as well.
        Assert.Throws(Of ArgumentNullException)(Function() WELBERIABitmapClass.SaveBytestoBMPFile(file, 2, 2, {}, PixelFormat.Format24bppRgb))
    End Sub

    <Fact>
    Public Sub ColourAndAlphaPairSavesTwoFiles()
        Dim colourFile As String = TempFile(".bmp"), alphaFile As String = TempFile(".bmp")
        'without alpha: the colours, and a white alpha image
        Using src As WELBERIABitmapClass = Make(3, 2, Function(x, y) Color.FromArgb(90 * x, 100, 200 * y), PixelFormat.Format24bppRgb)
            Assert.Equal(0, src.SavetoBMPFile(colourFile, alphaFile))
            Assert.NotNull(src.BM)
        End Using
        Using c As WELBERIABitmapClass = WELBERIABitmapClass.FromFile(colourFile), a As WELBERIABitmapClass = WELBERIABitmapClass.FromFile(alphaFile)
            Assert.Equal(Color.FromArgb(180, 100, 200).ToArgb(), Px(c, 2, 1).ToArgb())
            Assert.True(a.IsOneRGB())
        End Using
        'with alpha: the alpha goes to its own file as grey
        Using src As WELBERIABitmapClass = Make(3, 2, Function(x, y) Color.FromArgb(50 + 50 * x, 10, 20, 30))
            Assert.Equal(0, src.SavetoBMPFile(colourFile, alphaFile))
        End Using
        Using c As WELBERIABitmapClass = WELBERIABitmapClass.FromFile(colourFile), a As WELBERIABitmapClass = WELBERIABitmapClass.FromFile(alphaFile)
            Assert.Equal(Color.FromArgb(10, 20, 30).ToArgb(), Px(c, 1, 1).ToArgb())
            ' Alpha 50 + 50 * 2 = 150 at column 2 is written to the alpha file as grey 150.
            Assert.Equal(Grey(150).ToArgb(), Px(a, 2, 0).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub ReaderRefusesWhatItCannotRead()
        Dim read As MethodInfo = GetType(WELBERIABitmapClass).GetMethod("BMPReadFile", BindingFlags.NonPublic Or BindingFlags.Static)
        ' Only the returned code is kept: 0 for a plain 24-bit file and -2 for each refusal below.
        Dim tryRead = Function(file As String) CInt(read.Invoke(Nothing, New Object() {file, 0, 0, Nothing, PixelFormat.Undefined}))
        Dim row As Byte()() = {New Byte() {1, 2, 3}}
        Assert.Equal(0, tryRead(WriteBmp(1, 1, 24, row)))
        Assert.Equal(-2, tryRead(WriteBmp(1, 1, 24, row, infoSize:=108)))
        Assert.Equal(-2, tryRead(WriteBmp(1, 1, 24, row, compression:=1)))
        Assert.Equal(-2, tryRead(WriteBmp(1, 1, 16, row)))
        Dim renamed As String = TempFile(".png")
        File.Copy(WriteBmp(1, 1, 24, row), renamed)
        ' Valid BMP bytes under a .png name are still refused, so the extension counts as well as
        ' the content.
        Assert.Equal(-2, tryRead(renamed))
        'pixel data cut short
        Dim cut As String = WriteBmp(4, 4, 24, Enumerable.Repeat(New Byte(11) {}, 4).ToArray())
        Using fs As FileStream = File.OpenWrite(cut)
            fs.SetLength(60)
        End Using
        Assert.Equal(-2, tryRead(cut))
    End Sub

    <Fact>
    Public Sub PngSavesWithAlphaOnlyWhereItIsUsed()
        Dim file As String = TempFile(".png")
        Using src As WELBERIABitmapClass = Make(2, 2, Function(x, y) Color.FromArgb(100 + 100 * y, 200, 30 * x, 9))
            ' Alpha is 100 + 100 * y, so pixel (1, 1) reads back as (200, 200, 30, 9).
            Assert.Equal(0, src.SavetoPNGFile(file))
        End Using
        Using back As New Bitmap(file)
            Assert.Equal(Color.FromArgb(200, 200, 30, 9), back.GetPixel(1, 1))
        End Using
        'fully opaque: only the colour is written
        Using src As WELBERIABitmapClass = Make(2, 2, Function(x, y) Color.FromArgb(255, 60 + 100 * x, 7, 8))
            Assert.Equal(0, src.SavetoPNGFile(file))
        End Using
        Using back As New Bitmap(file)
            Assert.Equal(PixelFormat.Format24bppRgb, back.PixelFormat)
            Assert.Equal(Color.FromArgb(160, 7, 8), back.GetPixel(1, 0))
        End Using
        Using src As WELBERIABitmapClass = Solid(2, 2, Color.Teal, PixelFormat.Format24bppRgb)
            Assert.Equal(0, src.SavetoFile(file, ImageFormat.Png))
            ' A path that runs through an existing file as if it were a folder fails with -1 and
            ' leaves the teal PNG in place.
            Assert.Equal(-1, src.SavetoFile(Path.Combine(file, "no", "such.png"), ImageFormat.Png))
        End Using
        Using back As New Bitmap(file)
            Assert.Equal(Color.Teal.ToArgb(), back.GetPixel(1, 1).ToArgb())
        End Using
    End Sub

End Class
