Imports System.IO

''' <summary>
''' Small images and files made by the tests themselves.
''' </summary>
Friend Module Images

    'A new image of the given format whose pixel (x, y) is paint(x, y)
    Function Make(w As Integer, h As Integer, paint As Func(Of Integer, Integer, Color),
                  Optional format As PixelFormat = PixelFormat.Format32bppArgb) As WELBERIABitmapClass
        Dim bm As New Bitmap(w, h, format)
        For y As Integer = 0 To h - 1
            For x As Integer = 0 To w - 1
                bm.SetPixel(x, y, paint(x, y))
            Next
        Next
        Return New WELBERIABitmapClass(bm)
    End Function

    Function Solid(w As Integer, h As Integer, c As Color, Optional format As PixelFormat = PixelFormat.Format32bppArgb) As WELBERIABitmapClass
        Return Make(w, h, Function(x, y) c, format)
    End Function

    'Four quarters: rows 0-31 red (left) and orange (right), rows 32-63 blue and cyan
    Function Stripes() As WELBERIABitmapClass
        Return Make(32, 64, Function(x, y) If(y < 32, If(x < 16, Color.Red, Color.Orange), If(x < 16, Color.Blue, Color.Cyan)))
    End Function

    Function Bytes(bm As WELBERIABitmapClass) As Byte()
        Return bm.GetBits(PixelFormat.Format32bppArgb)
    End Function

    Function Grey(v As Integer, Optional a As Integer = 255) As Color
        Return Color.FromArgb(a, v, v, v)
    End Function

    Function Px(bm As WELBERIABitmapClass, x As Integer, y As Integer) As Color
        Return bm.BM.GetPixel(x, y)
    End Function

    Function TempFile(ext As String) As String
        Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ext)
    End Function

    ''' <summary>
    ''' Writes an uncompressed BMP with a 40-byte info header. Rows are given top row first and
    ''' already packed; each is padded to 4 bytes. A palette, if any, is written as given.
    ''' </summary>
    Function WriteBmp(w As Integer, h As Integer, bpp As Short, rows As Byte()(), Optional palette As Byte() = Nothing,
                      Optional bottomUp As Boolean = True, Optional infoSize As Integer = 40, Optional compression As Integer = 0) As String
        Dim file As String = TempFile(".bmp")
        Dim stride As Integer = ((w * bpp + 31) \ 32) * 4
        Dim pal As Byte() = If(palette, New Byte() {})
        Using bw As New BinaryWriter(IO.File.Create(file))
            bw.Write(CShort(19778)) : bw.Write(54 + pal.Length + stride * h) : bw.Write(0) : bw.Write(54 + pal.Length)
            bw.Write(infoSize) : bw.Write(w) : bw.Write(If(bottomUp, h, -h)) : bw.Write(CShort(1)) : bw.Write(bpp)
            bw.Write(compression) : bw.Write(stride * h) : bw.Write(3780) : bw.Write(3780) : bw.Write(pal.Length \ 4) : bw.Write(0)
            bw.Write(pal)
            For i As Integer = 0 To h - 1
                Dim row As Byte() = rows(If(bottomUp, h - 1 - i, i))
                Dim padded(stride - 1) As Byte
                Array.Copy(row, padded, row.Length)
                bw.Write(padded)
            Next
        End Using
        Return file
    End Function

    'Alpha agrees everywhere and colour where opaque: Mono's GDI+ premultiplies an image once it
    'has been drawn, which changes the colour kept under partial alpha
    Sub AssertSamePixels(expected As WELBERIABitmapClass, actual As WELBERIABitmapClass)
        Dim e As Byte() = Bytes(expected), a As Byte() = Bytes(actual)
        Assert.Equal(e.Length, a.Length)
        For i As Integer = 0 To e.Length - 1 Step 4
            Assert.Equal(e(i + 3), a(i + 3))
            If e(i + 3) = 255 Then Assert.Equal(BitConverter.ToInt32(e, i), BitConverter.ToInt32(a, i))
        Next
    End Sub

    'A palette of the given colours, 4 bytes each (B, G, R, 0)
    Function Palette(ParamArray colours() As Color) As Byte()
        Return colours.SelectMany(Function(c) New Byte() {c.B, c.G, c.R, 0}).ToArray()
    End Function
End Module
