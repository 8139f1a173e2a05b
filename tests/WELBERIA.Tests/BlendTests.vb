''' <summary>
''' Tests the blending and channel swaps of WELBERIABitmapClass on tiny solid or patterned images
''' whose expected pixels can be worked out by hand. The blends covered are: a grey mask weighing
''' two images, control images whose channel bytes pick among textures or rail planes, and shading a
''' texture by how far a colour image deviates from a mean. Round trips between the BMP and PNG
''' channel layouts are also checked. Each method's argument checks are exercised too, and
''' AlphaBlend4 raises InvalidOperationException where the others raise ArgumentException.
''' </summary>
Public Class BlendTests

    ''' <summary>
    ''' Theory data can hold only constants, so colours arrive as names and are turned into Color
    ''' values here.
    ''' </summary>
    Private Shared Function Named(name As String) As Color
        Return Color.FromName(name)
    End Function

    <Fact>
    Public Sub AlphaBlend2WeighsImageAgainstSecondByMask()
        Using c0 As WELBERIABitmapClass = Solid(4, 2, Color.Red), c2 As WELBERIABitmapClass = Solid(4, 2, Color.Blue),
              aa As WELBERIABitmapClass = Make(4, 2, Function(x, y) Grey(If(x < 2, 255, If(x = 2, 0, 128))))
            Dim blend As WELBERIABitmapClass = c0.AlphaBlend2(aa, c2)
            Assert.NotSame(c0, blend)
            Assert.Equal(Color.Red.ToArgb(), Px(blend, 1, 1).ToArgb())
            Assert.Equal(Color.Blue.ToArgb(), Px(blend, 2, 1).ToArgb())
            ' A mask value of 128 gives red 255 * 128 / 255 = 128 and blue 255 * 127 / 255 = 127.
            Assert.Equal(Color.FromArgb(128, 0, 127).ToArgb(), Px(blend, 3, 0).ToArgb())
            Assert.Throws(Of ArgumentNullException)(Function() c0.AlphaBlend2(Nothing, c2))
            Assert.Throws(Of ArgumentException)(Function() c0.AlphaBlend2(aa, Solid(2, 2, Color.Blue)))
        End Using
    End Sub

    ''' <summary>
    ''' C0 red, Grass lime, Paving blue; control pixel 0 is pure blue (B 255), pixel 1 pure
    ''' green (G 255), both opaque.
    ''' </summary>
    <Theory>
    <InlineData(0, "Lime", "Red")>
    <InlineData(1, "Lime", "Blue")>
    <InlineData(2, "Blue", "Blue")>
    <InlineData(3, "Lime", "Red")>
    <InlineData(-1, "Lime", "Blue")>
    <InlineData(-2, "Lime", "Blue")>
    <InlineData(-3, "Black", "Red")>
    <InlineData(9, "Black", "Black")>
    Public Sub AlphaBlend3ModesReadTheirControlBytes(mode As Integer, underBlue As String, underGreen As String)
        Using c0 As WELBERIABitmapClass = Solid(2, 2, Color.Red), grass As WELBERIABitmapClass = Solid(2, 2, Color.Lime),
              paving As WELBERIABitmapClass = Solid(2, 2, Color.Blue), d0 As WELBERIABitmapClass = Make(2, 2, Function(x, y) If(x = 0, Color.Blue, Color.Lime))
            ' Modes 0 and 3 act alike, as do 1, -1 and -2; mode -3 blackens blue-marked pixels and
            ' mode 9 blackens both.
            Dim blend As WELBERIABitmapClass = c0.AlphaBlend3(mode, d0, grass, paving)
            Assert.Equal(Named(underBlue).ToArgb(), Px(blend, 0, 0).ToArgb())
            Assert.Equal(Named(underGreen).ToArgb(), Px(blend, 1, 0).ToArgb())
            'textures of another size are sampled over the whole image
            Dim sampled As WELBERIABitmapClass = c0.AlphaBlend3(mode, d0, Solid(3, 3, Color.Lime), Solid(3, 3, Color.Blue))
            ' Because the textures are solid, any sampling gives the same colour, so this checks
            ' only that texture sizes other than C0's are accepted.
            Assert.Equal(Px(blend, 0, 1), Px(sampled, 0, 1))
            Assert.Equal(Px(blend, 1, 1), Px(sampled, 1, 1))
        End Using
    End Sub

    <Fact>
    Public Sub AlphaBlend3RefusesBadArguments()
        Using c0 As WELBERIABitmapClass = Solid(2, 1, Color.Red), t As WELBERIABitmapClass = Solid(2, 1, Color.Lime)
            Assert.Throws(Of ArgumentNullException)(Function() c0.AlphaBlend3(0, Nothing, t, Solid(2, 1, Color.Blue)))
            ' Passes the image itself as control and one texture for both slots; this must raise
            ' ArgumentException.
            Assert.Throws(Of ArgumentException)(Function() c0.AlphaBlend3(0, c0, t, t))
            ' Unlike the textures, the control image must match C0's size.
            Assert.Throws(Of ArgumentException)(Function() c0.AlphaBlend3(0, Solid(3, 1, Color.Red), t, Solid(2, 1, Color.Blue)))
        End Using
    End Sub

    <Fact>
    Public Sub AlphaBlend4LaysRailPlanes()
        'control pixels: equal bytes keep C0; B 255 G 1 lays sleeper; G 1 R 255 lays rail; G 0 turns black
        Dim controls As Color() = {Color.FromArgb(255, 9, 9, 9), Color.FromArgb(255, 0, 1, 255), Color.FromArgb(255, 255, 1, 0), Color.FromArgb(255, 0, 0, 255)}
        Using c0 As WELBERIABitmapClass = Solid(4, 1, Color.Red), sleeper As WELBERIABitmapClass = Solid(4, 1, Color.Lime),
              ballast As WELBERIABitmapClass = Solid(4, 1, Color.Gray), rail As WELBERIABitmapClass = Solid(4, 1, Color.Blue),
              d0 As WELBERIABitmapClass = Make(4, 1, Function(x, y) controls(x))
            Dim planes As WELBERIABitmapClass = c0.AlphaBlend4(d0, sleeper, ballast, rail)
            ' No control pixel here selects ballast, so its gray appears in none of the expected
            ' colours.
            Assert.Equal(Color.Red.ToArgb(), Px(planes, 0, 0).ToArgb())
            Assert.Equal(Color.Lime.ToArgb(), Px(planes, 1, 0).ToArgb())
            Assert.Equal(Color.Blue.ToArgb(), Px(planes, 2, 0).ToArgb())
            Assert.Equal(Color.Black.ToArgb(), Px(planes, 3, 0).ToArgb())
            ' Passing one bitmap as both sleeper and ballast raises InvalidOperationException, a
            ' different type from the null check below.
            Assert.Throws(Of InvalidOperationException)(Function() c0.AlphaBlend4(d0, sleeper, sleeper, rail))
            Assert.Throws(Of ArgumentNullException)(Function() c0.AlphaBlend4(d0, sleeper, ballast, Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub VaryUsingC0D0ShadesMaskedTextureByDeviationFromMean()
        'mask: only green set marks paving; the last pixel is outside the mask
        Using texture As WELBERIABitmapClass = Solid(3, 1, Grey(100)),
              c As WELBERIABitmapClass = Make(3, 1, Function(x, y) Grey(50 + 100 * x)),
              d As WELBERIABitmapClass = Make(3, 1, Function(x, y) If(x < 2, Color.Lime, Color.Black))
            'mean of the masked pixels is 100, so +-50 shifts the texture by 4/5 of that
            Dim measured As WELBERIABitmapClass = texture.VaryUsingC0D0(c, d, 2, Color.Transparent, True)
            ' The masked greys are 50 and 150, so their mean is 100; the deviations of -50 and +50
            ' give 100 - 40 = 60 and 100 + 40 = 140.
            Assert.Equal(Grey(60).ToArgb(), Px(measured, 0, 0).ToArgb())
            Assert.Equal(Grey(140).ToArgb(), Px(measured, 1, 0).ToArgb())
            ' The third pixel is outside the green mask and keeps the texture's 100.
            Assert.Equal(Grey(100).ToArgb(), Px(measured, 2, 0).ToArgb())
            'a given reference colour replaces the mean
            Dim given As WELBERIABitmapClass = texture.VaryUsingC0D0(c, d, 2, Grey(50), False)
            ' Against 50, the pixel at 150 deviates by +100 and gives 100 + 80 = 180. Against 150,
            ' the pixel at 50 deviates by -100 and gives 100 - 80 = 20.
            Assert.Equal(Grey(180).ToArgb(), Px(given, 1, 0).ToArgb())
            'a darker shading darkens the luma too
            Assert.Equal(Grey(20).ToArgb(), Px(texture.VaryUsingC0D0(c, d, 2, Grey(150), False), 0, 0).ToArgb())
            'grass is marked by blue and green
            Dim grassMask As WELBERIABitmapClass = Make(3, 1, Function(x, y) If(x < 2, Color.Cyan, Color.Lime))
            ' Mode 1 reads cyan as grass, so the same two pixels are masked and the same mean of
            ' 100 applies.
            Assert.Equal(Grey(140).ToArgb(), Px(texture.VaryUsingC0D0(c, grassMask, 1, Color.Transparent, True), 1, 0).ToArgb())
            Assert.Equal(Grey(20).ToArgb(), Px(texture.VaryUsingC0D0(c, grassMask, 1, Grey(150), False), 0, 0).ToArgb())
            ' The mask must match the image's size.
            Assert.Throws(Of ArgumentException)(Function() texture.VaryUsingC0D0(c, Solid(1, 1, Color.Lime), 2, Color.Transparent, True))
        End Using
    End Sub

    <Fact>
    Public Sub WealthingSwapsRoundTrip()
        Using c As WELBERIABitmapClass = Solid(2, 2, Color.FromArgb(77, 1, 2, 3)), d As WELBERIABitmapClass = Solid(2, 2, Color.FromArgb(40, 10, 90, 30))
            WELBERIABitmapClass.BMPtoPNGWealthingSwap(c, d)
            ' After the first swap, c's alpha holds d's green of 90, and d's green holds d's old
            ' alpha of 40 with d made opaque.
            Assert.Equal(90, Px(c, 1, 1).A)
            Assert.Equal(Color.FromArgb(255, 10, 40, 30), Px(d, 1, 1))
            WELBERIABitmapClass.PNGtoBMPWealthingSwap(c, d)
            ' The reverse swap puts d's alpha and green back, so the pair round-trips. Both calls
            ' change c and d in place.
            Assert.Equal(Color.FromArgb(40, 10, 90, 30), Px(d, 1, 1))
            Assert.Throws(Of ArgumentException)(Sub() WELBERIABitmapClass.BMPtoPNGWealthingSwap(c, Solid(1, 2, Color.Red)))
            Assert.Throws(Of ArgumentNullException)(Sub() WELBERIABitmapClass.PNGtoBMPWealthingSwap(Nothing, d))
        End Using
    End Sub

End Class
