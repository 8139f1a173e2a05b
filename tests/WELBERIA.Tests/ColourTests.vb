Imports System.IO

''' <summary>
''' Checks WELBERIABitmapClass colour operations on tiny images built with Make and Solid and read
''' back with Px. Most of the operations return a new image, while GoochRecolor and
''' RandomDXTColorFill change the source in place. The Conversion helper supplies the
''' NightColorConversion settings that the night tests pass in. The last two tests call the shared
''' colour maths, ImageMean and DumpPixels directly.
''' </summary>
Public Class ColourTests

    'A conversion whose colour factors are c * (f0 + f1 * c) on every channel
    Private Shared Function Conversion(f0 As Single, f1 As Single) As WELBERIABitmapClass.NightColorConversion
        Dim n As New WELBERIABitmapClass.NightColorConversion
        n.Prescale = 1 : n.B = 255
        n.RF0 = f0 : n.GF0 = f0 : n.BF0 = f0
        n.RF1 = f1 : n.GF1 = f1 : n.BF1 = f1
        Return n
    End Function

    <Fact>
    Public Sub ColorCorrectMapsEachChannelThroughTable()
        ' Entry i holds 255 - i \ 3, so each group of three entries shares one value (entries 30
        ' to 32 all hold 245), and any channel value v inverts to 255 - v.
        Dim invert As Byte() = Enumerable.Range(0, 768).Select(Function(i) CByte(255 - i \ 3)).ToArray()
        Using src As WELBERIABitmapClass = Solid(3, 2, Color.FromArgb(90, 10, 20, 30))
            Assert.Equal(Color.FromArgb(90, 245, 235, 225), Px(src.ColorCorrect(invert), 2, 1))
            ' Given an 11-entry table, ColorCorrect returns the source object itself rather than a
            ' new image.
            Assert.Same(src, src.ColorCorrect(New Byte(10) {}))
        End Using
        'three bytes a pixel also where a 24-bit row is padded
        Using src As WELBERIABitmapClass = Make(3, 2, Function(x, y) Color.FromArgb(10 * x, 20 * y, 30), PixelFormat.Format24bppRgb)
            ' Three 3-byte pixels make 9 bytes, padded to 12 a row; pixel (2, 1), painted (20, 20,
            ' 30), must come out (235, 235, 225).
            Assert.Equal(Color.FromArgb(235, 235, 225).ToArgb(), Px(src.ColorCorrect(invert), 2, 1).ToArgb())
            Assert.Throws(Of ArgumentNullException)(Function() src.ColorCorrect(Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub NiteCorrectionKeepsColourWithinItsNoise()
        Using src As WELBERIABitmapClass = Solid(4, 4, Color.FromArgb(200, 100, 100, 100))
            ' The checks below let green stray up to 4 either side of 100 and require alpha 200 to
            ' survive, at two opposite corners.
            Dim nite As WELBERIABitmapClass = src.ColorCorrectNite(Conversion(0, 1))
            For Each p As Point In {New Point(0, 0), New Point(3, 3)}
                Dim c As Color = Px(nite, p.X, p.Y)
                Assert.Equal(200, c.A)
                Assert.InRange(CInt(c.G), 96, 104)
            Next
        End Using
    End Sub

    <Fact>
    Public Sub NiteFromDayUnblendsLightsOverCorrectedDay()
        ' For the lit pixel, 200 = 100 + (250 - 100) * 170 / 255: the day plus two thirds of the
        ' way to a light of 250.
        Using day As WELBERIABitmapClass = Solid(2, 2, Grey(100)), lit As WELBERIABitmapClass = Solid(2, 2, Grey(200))
            'where the night equals the corrected day there is no light, so the second correction shows
            Assert.Equal(Grey(50).ToArgb(), Px(day.ColorCorrectNiteUsingDay(Conversion(1, 0), Conversion(0.5, 0), day), 1, 1).ToArgb())
            'a brighter pixel is two thirds of a light of 250 over the day
            Assert.Equal(Color.FromArgb(170, 250, 250, 250), Px(lit.ColorFixedNitetoMaxisNiteUsingDay(Conversion(1, 0), day), 1, 1))
            ' The day unblended over itself holds no light, so alpha drops to 0.
            Assert.Equal(0, Px(day.ColorFixedNitetoMaxisNiteUsingDay(Conversion(1, 0), day), 0, 0).A)
            Assert.Throws(Of ArgumentNullException)(Function() day.ColorFixedNitetoMaxisNiteUsingDay(Conversion(1, 0), Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub NiteAutoKeepsLightsAndDropsNightBlue()
        Using src As WELBERIABitmapClass = Make(2, 1, Function(x, y) If(x = 0, Color.FromArgb(60, 60, 90), Color.White))
            Dim auto As WELBERIABitmapClass = src.ColorFixedNitetoMaxisNiteAuto(255)
            Assert.Equal(0, Px(auto, 0, 0).A)
            Assert.Equal(Color.White.ToArgb(), Px(auto, 1, 0).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub MaxisNightDarkensDayUnderTransparentNight()
        Using day As WELBERIABitmapClass = Solid(2, 1, Color.FromArgb(255, 80, 100, 200)),
              night As WELBERIABitmapClass = Make(2, 1, Function(x, y) If(x = 0, Color.FromArgb(0, 9, 9, 9), Color.FromArgb(255, 9, 8, 7)))
            ' Where the night is fully transparent the day shows darkened, with (80, 100, 200)
            ' becoming (40, 50, 150); where the night is opaque, its own (9, 8, 7) replaces the
            ' day.
            Dim render As WELBERIABitmapClass = night.RenderFixedMAXISNight(day)
            Assert.Equal(Color.FromArgb(255, 40, 50, 150), Px(render, 0, 0))
            Assert.Equal(Color.FromArgb(255, 9, 8, 7), Px(render, 1, 0))
        End Using
    End Sub

    <Fact>
    Public Sub GoochRecolorTintsEveryPixelAndKeepsAlpha()
        Using src As WELBERIABitmapClass = Solid(4, 2, Color.FromArgb(255, 200, 100, 50))
            Dim kb As Single = 0.4F, ky As Single = 0.4F, kd As Single = 0.5F
            Assert.Equal(0, src.GoochRecolor(kb, ky, 0.2F, 0.6F, kd))
            Dim first As Color = Px(src, 0, 0)
            Assert.NotEqual(Color.FromArgb(255, 200, 100, 50), first)
            For y As Integer = 0 To 1
                For x As Integer = 0 To 3
                    Assert.Equal(first, Px(src, x, y))
                Next
            Next
        End Using
        'factors fold into 0..1 and come back to the caller
        Using src As WELBERIABitmapClass = Solid(1, 1, Color.Gray)
            ' The factors are passed as variables so the folded values come back: -2.5 wraps to
            ' 0.5 and 1.25 to 0.25 by whole steps, while exactly 1.0 stays 1.0.
            Dim kb As Single = -2.5F, ky As Single = 1.25F, kd As Single = 1.0F
            src.GoochRecolor(kb, ky, 0, 0, kd)
            Assert.Equal(0.5F, kb)
            Assert.Equal(0.25F, ky)
            Assert.Equal(1.0F, kd)
        End Using
    End Sub

    <Fact>
    Public Sub RandomDXTFillUsesAtMostGivenColoursPerBlock()
        For Each n As Integer In {1, 3}
            Using bm As WELBERIABitmapClass = Solid(8, 8, Color.Black, PixelFormat.Format24bppRgb)
                bm.RandomDXTColorFill(n)
                For Each corner As Point In {New Point(0, 0), New Point(4, 4)}
                    Dim colours As New HashSet(Of Integer)
                    For y As Integer = 0 To 3
                        For x As Integer = 0 To 3
                            colours.Add(Px(bm, corner.X + x, corner.Y + y).ToArgb())
                        Next
                    Next
                    Assert.InRange(colours.Count, 1, n)
                Next
            End Using
        Next
        'blocks at the right and bottom edges are cut to the image
        Using bm As WELBERIABitmapClass = Solid(5, 5, Color.Black, PixelFormat.Format24bppRgb)
            ' At 5x5 the blocks span columns and rows 0-3 and then 4 alone, so (0, 3) shares the
            ' block of (0, 0), while (4, 0) and (0, 4) sit in cut-off edge blocks.
            bm.RandomDXTColorFill(1)
            Assert.Equal(Px(bm, 0, 0), Px(bm, 0, 3))
            Assert.NotEqual(Px(bm, 0, 0), Px(bm, 4, 0))
            Assert.NotEqual(Px(bm, 0, 0), Px(bm, 0, 4))
            Assert.NotNull(bm.GetBits(PixelFormat.Format24bppRgb))
        End Using
    End Sub

    <Fact>
    Public Sub ColourMathsRoundTrips()
        ' 19595 * 255 / 65536 is about 76.24, the Single result checked below, and its whole part
        ' is the integer result 76.
        Assert.Equal(76, WELBERIABitmapClass.RGBtoLuma(255, 0, 0))
        Assert.Equal(255, WELBERIABitmapClass.RGBtoLuma(255, 255, 255))
        Assert.Equal(19595.0F * 255 / 65536, WELBERIABitmapClass.RGBtoLuma(255.0F, 0.0F, 0.0F), 3)
        For Each c As Color In {Color.FromArgb(255, 0, 128), Color.FromArgb(12, 200, 99), Color.FromArgb(30, 60, 240)}
            Dim hsv As WELBERIABitmapClass.HSV = WELBERIABitmapClass.RGBtoHSV(c.R, c.G, c.B)
            Dim back As WELBERIABitmapClass.RGB = WELBERIABitmapClass.HSVtoRGB(hsv.H, hsv.S, hsv.V)
            Assert.Equal({CSng(c.R), CSng(c.G), CSng(c.B)}, {back.R, back.G, back.B})
        Next
        ' Precision 0 compares whole degrees, so any hue that rounds to 330 passes.
        Assert.Equal(330.0F, WELBERIABitmapClass.RGBtoHSV(255, 0, 128).H, 0)
        'greys have no hue and come back grey
        Dim g As WELBERIABitmapClass.HSV = WELBERIABitmapClass.RGBtoHSV(100, 100, 100)
        Assert.True(Single.IsNaN(g.H))
        Assert.Equal(100.0F, WELBERIABitmapClass.HSVtoRGB(g.H, g.S, g.V).G)
        ' Saturation 0 leaves the hue with no effect, and V 0.4 gives R = 0.4 * 255 = 102.
        Assert.Equal(102.0F, WELBERIABitmapClass.HSVtoRGB(90, 0, 0.4F).R)
        For c As Integer = 0 To 255
            Assert.Equal(CByte(c), WELBERIABitmapClass.ToG2(WELBERIABitmapClass.ToG1(CByte(c))))
        Next
        Assert.Equal(0.0F, WELBERIABitmapClass.ToG1(0))
        Assert.Equal(1.0F, WELBERIABitmapClass.ToG1(255))
        Assert.Equal(CByte(0), WELBERIABitmapClass.ToG2(-1))
    End Sub

    <Fact>
    Public Sub MeanAndDumpReadEveryPixel()
        Using bm As WELBERIABitmapClass = Make(3, 2, Function(x, y) If(x = 2 AndAlso y = 1, Color.FromArgb(255, 255, 255), Color.FromArgb(0, 5, 200)))
            'five of (0,5,200) and one white, rounded: (255+3)\6, (280+3)\6, (1255+3)\6
            Assert.Equal(Color.FromArgb(255, 43, 47, 209), bm.ImageMean())
            Dim csv As String = TempFile(".csv")
            bm.DumpPixels(csv)
            Dim lines As String() = File.ReadAllLines(csv)
            Assert.Equal(6, lines.Length)
            Assert.Equal("0,5,200", lines(0))
            Assert.Equal("255,255,255", lines(5))
        End Using
        Using bm As WELBERIABitmapClass = Make(3, 2, Function(x, y) Color.FromArgb(x, y, 7), PixelFormat.Format24bppRgb)
            Dim csv As String = TempFile(".csv")
            bm.DumpPixels(csv)
            Assert.Equal("1,0,7", File.ReadAllLines(csv)(1))
        End Using
    End Sub

End Class
