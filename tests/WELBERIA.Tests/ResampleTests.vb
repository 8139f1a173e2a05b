''' <summary>
''' Drives the resampling entry points of WELBERIABitmapClass and checks their integer return codes,
''' output sizes and chosen pixels. The general ResampleResize is run once per sampling filter, then
''' compared byte for byte with each named resize. ScaleDownPowersofTwo is checked for block
''' averaging, a transparent border and rejected factors.
''' </summary>
Public Class ResampleTests

    <Theory>
    <InlineData(WELBERIABitmapClass.SamplingFilter.BOX, 3)>
    <InlineData(WELBERIABitmapClass.SamplingFilter.TRIANGLE, 3)>
    <InlineData(WELBERIABitmapClass.SamplingFilter.BELL, 3)>
    <InlineData(WELBERIABitmapClass.SamplingFilter.BSPLINE, 3)>
    <InlineData(WELBERIABitmapClass.SamplingFilter.BARTLETT, 3)>
    <InlineData(WELBERIABitmapClass.SamplingFilter.MITCHELL, 3)>
    <InlineData(WELBERIABitmapClass.SamplingFilter.LANCZOS2, 3)>
    <InlineData(WELBERIABitmapClass.SamplingFilter.LANCZOS3, 3)>
    <InlineData(WELBERIABitmapClass.SamplingFilter.BHWSinc3, 3)>
    <InlineData(WELBERIABitmapClass.SamplingFilter.CUSTOM, 3)>
    Public Sub EveryFilterEnlargesFlatColourInsideABorder(filter As WELBERIABitmapClass.SamplingFilter, percent As Integer)
        'weights sum to one within a few percent
        Using src As WELBERIABitmapClass = Solid(8, 6, Color.FromArgb(100, 150, 50))
            Dim t As WELBERIABitmapClass = Nothing
            ' The last two arguments add a border: 13 + 2×1 = 15 wide and 11 + 2×2 = 15 high, as
            ' the next assertion expects.
            Assert.Equal(0, src.ResampleResize(t, 13, 11, filter, 1, 2))
            Assert.Equal(New Size(15, 15), t.BM.Size)
            ' The corner lies in the added border, which is expected to be fully transparent.
            Assert.Equal(0, Px(t, 0, 0).A)
            Dim c As Color = Px(t, 7, 7)
            Assert.InRange(CInt(c.R), 100 - percent, 100 + percent)
            ' With percent 3, green must land in 150×97\100 = 145 to 150×103\100 = 154, and blue
            ' in 48 to 51.
            Assert.InRange(CInt(c.G), 150 * (100 - percent) \ 100, 150 * (100 + percent) \ 100)
            Assert.InRange(CInt(c.B), 50 * (100 - percent) \ 100, 50 * (100 + percent) \ 100)
        End Using
    End Sub

    <Fact>
    Public Sub NamedResizesUseTheirFiltersAndShrink()
        Using src As WELBERIABitmapClass = Make(8, 8, Function(x, y) Grey(30 * x))
            Dim named As WELBERIABitmapClass = Nothing, general As WELBERIABitmapClass = Nothing
            ' Each named resize must give the same bytes as ResampleResize with one filter:
            ' bilinear with BARTLETT, BicubicBC with MITCHELL, BHWSinc with BHWSinc3.
            src.BBilinearResize(named, 5, 5)
            src.ResampleResize(general, 5, 5, WELBERIABitmapClass.SamplingFilter.BARTLETT)
            Assert.Equal(general.GetBits(PixelFormat.Format32bppArgb), named.GetBits(PixelFormat.Format32bppArgb))
            src.BicubicBCResize(named, 5, 5)
            src.ResampleResize(general, 5, 5, WELBERIABitmapClass.SamplingFilter.MITCHELL)
            Assert.Equal(general.GetBits(PixelFormat.Format32bppArgb), named.GetBits(PixelFormat.Format32bppArgb))
            src.BHWSinc_Resize(named, 5, 5)
            src.ResampleResize(general, 5, 5, WELBERIABitmapClass.SamplingFilter.BHWSinc3)
            Assert.Equal(general.GetBits(PixelFormat.Format32bppArgb), named.GetBits(PixelFormat.Format32bppArgb))
            ' The source brightens left to right, and the shrunk image must keep that order.
            Assert.True(Px(named, 4, 2).R > Px(named, 1, 2).R)
            ' A filter argument of -1 and a 16bpp RGB565 source are both rejected with -2.
            Assert.Equal(-2, src.ResampleResize(general, 5, 5, WELBERIABitmapClass.SamplingFilter.BOX, -1))
            Assert.Equal(-2, New WELBERIABitmapClass(2, 2, PixelFormat.Format16bppRgb565).ResampleResize(general, 1, 1, WELBERIABitmapClass.SamplingFilter.BOX))
        End Using
    End Sub

    <Fact>
    Public Sub PowersOfTwoAverageWholeBlocks()
        Using src As WELBERIABitmapClass = Make(4, 4, Function(x, y) Grey(10 * x + 60 * y), PixelFormat.Format24bppRgb)
            Dim t As WELBERIABitmapClass = Nothing
            ' Halving 4×4 gives 2×2, and a border of 1 on each side in x makes it 4×2, so the
            ' output's (2,1) holds the source block at (2,2).
            Assert.Equal(0, src.ScaleDownPowersofTwo(t, 2, 2, 1, 0))
            Assert.Equal(New Size(4, 2), t.BM.Size)
            'the block at (2,2) holds 140, 150, 200 and 210: (700 + 2) \ 4
            Assert.Equal(Color.FromArgb(255, 175, 175, 175), Px(t, 2, 1))
            Assert.Equal(0, Px(t, 0, 0).A)
            ' A factor of 3 and the pair 4 and 2 are both rejected with -1.
            Assert.Equal(-1, src.ScaleDownPowersofTwo(t, 3, 2))
            Assert.Equal(-1, src.ScaleDownPowersofTwo(t, 4, 2))
        End Using
    End Sub

End Class
