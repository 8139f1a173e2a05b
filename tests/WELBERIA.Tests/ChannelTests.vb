''' <summary>
''' Tests how WELBERIABitmapClass moves values between channels on small generated images. It checks
''' splitting an image into colour and grey alpha and merging them back, and making a grey alpha map
''' from any one channel, optionally squared. It also covers setting and testing uniform values,
''' flattening transparency onto pale blue, and building one RGB image from three greys.
''' </summary>
Public Class ChannelTests

    'alpha rises along x, colour varies with x and y
    Private Shared Function Translucent() As WELBERIABitmapClass
        ' Pixel (2,1) is alpha 220 with colour (200, 80, 150), the values the split test reads
        ' back.
        Return Make(3, 2, Function(x, y) Color.FromArgb(60 + 80 * x, 200, 40 * x, 100 + 50 * y))
    End Function

    <Fact>
    Public Sub SplitAndMergeAlphaRoundTrip()
        Using src As WELBERIABitmapClass = Translucent()
            Dim c As WELBERIABitmapClass = Nothing, a As WELBERIABitmapClass = Nothing
            ' Returns 0 and fills both ByRef outputs.
            Assert.Equal(0, src.SplitColourAndAlpha(c, a))
            Assert.Equal(Color.FromArgb(200, 80, 150).ToArgb(), Px(c, 2, 1).ToArgb())
            Assert.Equal(Grey(220).ToArgb(), Px(a, 2, 1).ToArgb())
            Dim merged As WELBERIABitmapClass = c.MergeAlpha(a)
            Assert.Equal(Px(src, 2, 1), Px(merged, 2, 1))
            'an alpha map of another size gives full alpha
            Assert.Equal(255, Px(c.MergeAlpha(Solid(1, 1, Color.Black)), 0, 0).A)
            Assert.Throws(Of ArgumentNullException)(Function() c.MergeAlpha(Nothing))
        End Using
        'without alpha the image is its own colour part, and the alpha is white
        Using opaque As WELBERIABitmapClass = Solid(2, 2, Color.Olive, PixelFormat.Format24bppRgb)
            Dim c As WELBERIABitmapClass = Nothing, a As WELBERIABitmapClass = Nothing
            Assert.Equal(0, opaque.SplitColourAndAlpha(c, a))
            ' The colour part is the very same object, so a caller holding both must dispose it
            ' only once.
            Assert.Same(opaque, c)
            Assert.True(a.IsOneRGB())
        End Using
    End Sub

    <Fact>
    Public Sub AlphaFromEachChannel()
        Using src As WELBERIABitmapClass = Make(2, 1, Function(x, y) Color.FromArgb(10 + x, 128, 30 + x, 40 + x))
            Assert.Equal(Grey(11).ToArgb(), Px(src.AlphaFromA(), 1, 0).ToArgb())
            Assert.Equal(Grey(128).ToArgb(), Px(src.AlphaFromR(), 1, 0).ToArgb())
            Assert.Equal(Grey(31).ToArgb(), Px(src.AlphaFromG(), 1, 0).ToArgb())
            Assert.Equal(Grey(41).ToArgb(), Px(src.AlphaFromB(), 1, 0).ToArgb())
            'enhancing squares on the 0..255 scale
            Assert.Equal(Grey(255 * 128 * 128 \ 65535).ToArgb(), Px(src.AlphaFromR(True), 0, 0).ToArgb())
            Assert.Equal(Grey(255 * 10 * 10 \ 65535).ToArgb(), Px(src.AlphaFromA(True), 0, 0).ToArgb())
            Assert.Equal(Grey(255 * 30 * 30 \ 65535).ToArgb(), Px(src.AlphaFromG(True), 0, 0).ToArgb())
            Assert.Equal(Grey(255 * 40 * 40 \ 65535).ToArgb(), Px(src.AlphaFromB(True), 0, 0).ToArgb())
        End Using
        'for REDIT the exact colour R32 G64 B32 is white, any other keeps its green
        Using src As WELBERIABitmapClass = Make(2, 1, Function(x, y) If(x = 0, Color.FromArgb(32, 64, 32), Color.FromArgb(32, 64, 33)))
            Dim a As WELBERIABitmapClass = src.AlphaFromGforREDIT()
            ' Only the exact colour (32, 64, 32) turns white, so one step in blue leaves the green
            ' of 64.
            Assert.Equal(Grey(255).ToArgb(), Px(a, 0, 0).ToArgb())
            Assert.Equal(Grey(64).ToArgb(), Px(a, 1, 0).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub SetAndTestValues()
        Using src As WELBERIABitmapClass = Translucent()
            Dim opaque As WELBERIABitmapClass = src.SetAllAlpha(255)
            ' Setting alpha leaves the colour bytes unchanged.
            Assert.Equal(Color.FromArgb(255, 200, 80, 150), Px(opaque, 2, 1))
            Assert.False(src.IsZeroRGB())
        End Using
        Assert.True(Solid(3, 3, Color.Black, PixelFormat.Format24bppRgb).IsZeroRGB())
        Assert.True(Solid(3, 3, Grey(7), PixelFormat.Format24bppRgb).IsValueRGB(7))
        ' Only the last pixel differs, so IsValueRGB must check every pixel up to the final
        ' corner.
        Assert.False(Make(3, 3, Function(x, y) Grey(If(x = 2 AndAlso y = 2, 8, 7))).IsValueRGB(7))
        'pixels equal to the value stay black in the map, the others turn white
        Using src As WELBERIABitmapClass = Make(2, 1, Function(x, y) Grey(If(x = 0, 9, 10)))
            Dim map As WELBERIABitmapClass = Nothing
            ' Returns 0 and fills the ByRef map.
            Assert.Equal(0, src.MakeAlphaMap(map, 9))
            Assert.Equal(Color.Black.ToArgb(), Px(map, 0, 0).ToArgb())
            Assert.Equal(Color.White.ToArgb(), Px(map, 1, 0).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub TransparencyFlattensOntoPaleBlue()
        Using src As WELBERIABitmapClass = Make(2, 1, Function(x, y) Color.FromArgb(If(x = 0, 0, 255), 10, 20, 30))
            Dim flat As WELBERIABitmapClass = src.AlphaBlendTransparencyBlue()
            ' Fully transparent becomes opaque (192, 192, 255), and fully opaque keeps its colour.
            Assert.Equal(Color.FromArgb(255, 192, 192, 255), Px(flat, 0, 0))
            Assert.Equal(Color.FromArgb(255, 10, 20, 30), Px(flat, 1, 0))
            'with an alpha map merged in first
            Dim half As WELBERIABitmapClass = src.AlphaBlendTransparencyBlue(Solid(2, 1, Grey(0)))
            ' The black map makes even the opaque pixel transparent before flattening, so it too
            ' turns pale blue.
            Assert.Equal(Color.FromArgb(255, 192, 192, 255), Px(half, 1, 0))
        End Using
    End Sub

    <Fact>
    Public Sub MergeWithRBTakesOneChannelFromEach()
        Using g As WELBERIABitmapClass = Solid(2, 2, Grey(100)), r As WELBERIABitmapClass = Solid(2, 2, Grey(200)), b As WELBERIABitmapClass = Solid(2, 2, Grey(50))
            ' Red comes from r's grey of 200, green from the image's own 100 and blue from b's 50.
            Assert.Equal(Color.FromArgb(200, 100, 50).ToArgb(), Px(g.MergeWithRB(r, b), 1, 1).ToArgb())
            Assert.Throws(Of ArgumentNullException)(Function() g.MergeWithRB(Nothing, b))
            ' Both other images must be non-null and the same size as the image.
            Assert.Throws(Of ArgumentException)(Function() g.MergeWithRB(r, Solid(3, 2, Grey(1))))
        End Using
    End Sub

End Class
