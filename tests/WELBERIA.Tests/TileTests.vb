''' <summary>
''' Checks how WELBERIABitmapClass repeats an image in grids, packs tile lists into an atlas with
''' gutters or by a layout array, blends night tiles over day tiles, matches another bitmap's size
''' by cropping or tiling, and pads to multiples of four. AssertTiled is the shared check: every
''' output pixel must equal the source pixel at its wrapped coordinates. Source gives every pixel
''' its own colour, so any misplaced copy fails.
''' </summary>
Public Class TileTests

    'every pixel of the 3x2 source differs
    Private Shared Function Source() As WELBERIABitmapClass
        ' Red takes 0, 40 and 80 across and green takes 0 and 100 down, so all six pixels differ.
        Return Make(3, 2, Function(x, y) Color.FromArgb(40 * x, 100 * y, 7), PixelFormat.Format24bppRgb)
    End Function

    Private Shared Sub AssertTiled(src As WELBERIABitmapClass, tiled As WELBERIABitmapClass, nX As Integer, nY As Integer)
        Assert.Equal(New Size(src.Width * nX, src.Height * nY), tiled.BM.Size)
        For y As Integer = 0 To tiled.Height - 1
            For x As Integer = 0 To tiled.Width - 1
                ' x Mod Width and y Mod Height map each output pixel back to its copy, e.g. (4,3)
                ' in a 2×2 tiling of 3×2 reads (1,1).
                Assert.Equal(Px(src, x Mod src.Width, y Mod src.Height).ToArgb(), Px(tiled, x, y).ToArgb())
            Next
        Next
    End Sub

    <Fact>
    Public Sub TilingRepeatsTheImage()
        Using src As WELBERIABitmapClass = Source()
            Dim t As WELBERIABitmapClass = Nothing
            Assert.Equal(0, src.Tile4(t)) : AssertTiled(src, t, 2, 2)
            ' A y count of 0 still gives one row, so the result is 3×1.
            Assert.Equal(0, src.TileNxNy(t, 3, 0)) : AssertTiled(src, t, 3, 1)
            Assert.Equal(0, src.Tile4A(t)) : AssertTiled(src, t, 2, 2)
            ' With the A variant, counts 3 and 1 are expected to give three copies across and two
            ' down.
            Assert.Equal(0, src.TileNxNyA(t, 3, 1)) : AssertTiled(src, t, 3, 2)
            Assert.Equal(0, src.Tile4B(t)) : AssertTiled(src, t, 2, 2)
        End Using
    End Sub

    <Fact>
    Public Sub FlatArrayPlacesTilesInsideGutters()
        Using atlas As New WELBERIABitmapClass(9, 5, PixelFormat.Format24bppRgb)
            Dim tiles As WELBERIABitmapClass() = {Solid(3, 3, Color.Red), Solid(3, 3, Color.Blue)}
            ' With tile size 3 and gutter 1, tiles sit one pixel apart: red covers x 1..3, blue
            ' starts at 5, and the 9×5 atlas holds exactly 1+3+1+3+1 by 1+3+1.
            Assert.Equal(0, atlas.TileFlatArray(tiles, 3, 1))
            Assert.Equal(Color.Black.ToArgb(), Px(atlas, 0, 0).ToArgb())
            Assert.Equal(Color.Red.ToArgb(), Px(atlas, 1, 1).ToArgb())
            Assert.Equal(Color.Red.ToArgb(), Px(atlas, 3, 3).ToArgb())
            Assert.Equal(Color.Black.ToArgb(), Px(atlas, 0, 2).ToArgb())
            Assert.Equal(Color.Black.ToArgb(), Px(atlas, 2, 4).ToArgb())
            Assert.Equal(Color.Blue.ToArgb(), Px(atlas, 5, 1).ToArgb())
            ' A tile larger than the stated tile size returns -3, and a Nothing list throws.
            Assert.Equal(-3, atlas.TileFlatArray({Solid(9, 9, Color.Red)}, 3, 1))
            Assert.Throws(Of ArgumentNullException)(Function() atlas.TileFlatArray(Nothing, 3, 1))
        End Using
        'a tile's row padding is not copied, so a tile may end the row
        Using row As New WELBERIABitmapClass(20, 5, PixelFormat.Format24bppRgb)
            ' Four 5-pixel tiles with no gutter fill 20 columns exactly, so the bottom-right pixel
            ' (19,4) must be red.
            Assert.Equal(0, row.TileFlatArray(Enumerable.Repeat(Solid(5, 5, Color.Red), 4), 5, 0))
            Assert.Equal(Color.Red.ToArgb(), Px(row, 19, 4).ToArgb())
        End Using
        'a cell that would cross the right edge starts the next row
        Using atlas As New WELBERIABitmapClass(6, 9, PixelFormat.Format24bppRgb)
            ' In a 6-wide atlas the second cell would need columns 5..7, so blue moves down to
            ' start at (1,5).
            Assert.Equal(0, atlas.TileFlatArray({Solid(3, 3, Color.Red), Solid(3, 3, Color.Blue)}, 3, 1))
            Assert.Equal(Color.Blue.ToArgb(), Px(atlas, 1, 5).ToArgb())
            Assert.Equal(Color.Black.ToArgb(), Px(atlas, 5, 1).ToArgb())
            Assert.Equal(Color.Black.ToArgb(), Px(atlas, 0, 2).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub BATArrayFollowsLayout()
        Using atlas As New WELBERIABitmapClass(6, 4, PixelFormat.Format32bppArgb)
            Dim tiles As WELBERIABitmapClass() = {Solid(2, 2, Color.Red), Solid(2, 2, Color.FromArgb(128, 0, 0, 255))}
            ' The expectations fit a layout where a nonzero entry places the next tile in order
            ' and a zero leaves its cell transparent: cells 0 and 3 of the 3×2 grid get red and
            ' the half-transparent blue.
            Assert.Equal(0, atlas.TileBATArray(tiles, 2, {1, 0, 0, 1}))
            Assert.Equal(Color.Red.ToArgb(), Px(atlas, 1, 1).ToArgb())
            Assert.Equal(0, Px(atlas, 2, 0).A)
            ' The blue tile's alpha of 128 is kept as copied rather than blended.
            Assert.Equal(Color.FromArgb(128, 0, 0, 255), Px(atlas, 0, 2))
            ' A layout holding just one zero entry is rejected with -3.
            Assert.Equal(-3, atlas.TileBATArray(tiles, 2, {0}))
        End Using
        Using atlas As New WELBERIABitmapClass(5, 4, PixelFormat.Format32bppArgb)
            ' A 5-wide atlas fits two 2-pixel cells per row, so the third tile wraps to (0,2) and
            ' column 4 stays transparent.
            Assert.Equal(0, atlas.TileBATArray({Solid(2, 2, Color.Red), Solid(2, 2, Color.Lime), Solid(2, 2, Color.Blue)}, 2, {1, 1, 1}))
            Assert.Equal(Color.Blue.ToArgb(), Px(atlas, 1, 3).ToArgb())
            Assert.Equal(0, Px(atlas, 4, 1).A)
        End Using
    End Sub

    <Fact>
    Public Sub NightRenderBlendsNightTilesOverDarkenedDay()
        Using atlas As New WELBERIABitmapClass(4, 2, PixelFormat.Format32bppArgb)
            Dim days As New List(Of WELBERIABitmapClass) From {Solid(2, 2, Color.FromArgb(200, 100, 60, 200))}
            Dim nights As New List(Of WELBERIABitmapClass) From {Make(2, 2, Function(x, y) If(x = 0, Color.FromArgb(0, 9, 9, 9), Color.FromArgb(255, 1, 2, 3)))}
            ' Layout {0,1} leaves the first cell empty and puts the day/night pair into the
            ' second, at columns 2..3.
            Assert.Equal(0, atlas.TileBATArrayNightRender(days, nights, 2, {0, 1}))
            Assert.Equal(0, Px(atlas, 0, 0).A)
            'blue keeps three quarters, red and green half; alpha is the day's
            Assert.Equal(Color.FromArgb(200, 50, 30, 150), Px(atlas, 2, 1))
            ' An opaque night pixel replaces the day colour outright but keeps the day alpha of
            ' 200.
            Assert.Equal(Color.FromArgb(200, 1, 2, 3), Px(atlas, 3, 1))
            ' An empty night list is rejected with -1.
            Assert.Equal(-1, atlas.TileBATArrayNightRender(days, New List(Of WELBERIABitmapClass), 2, {1}))
            'the failed render leaves the atlas unlocked
            Assert.Equal(32, Bytes(atlas).Length)
        End Using
        Using atlas As New WELBERIABitmapClass(3, 4, PixelFormat.Format32bppArgb)
            Dim days As New List(Of WELBERIABitmapClass) From {Solid(2, 2, Color.Red), Solid(2, 2, Color.Blue)}
            ' The same list may serve as both day and night tiles; a 3-wide atlas holds one column
            ' of cells, so blue lands in the second row.
            Assert.Equal(0, atlas.TileBATArrayNightRender(days, days, 2, {1, 1}))
            Assert.Equal(Color.Blue.ToArgb(), Px(atlas, 1, 3).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub MatchingSizeCropsOrTiles()
        Using src As WELBERIABitmapClass = Source()
            ' A target of equal size returns the same instance, not a copy.
            Assert.Same(src, src.MatchtoSize(Solid(3, 2, Color.Red)))
            Dim crop As WELBERIABitmapClass = src.MatchtoSize(Solid(2, 1, Color.Red))
            Assert.Equal(New Size(2, 1), crop.BM.Size)
            Assert.Equal(Px(src, 1, 0), Px(crop, 1, 0))
            Dim grown As WELBERIABitmapClass = src.MatchtoSize(Solid(5, 3, Color.Red))
            Assert.Equal(New Size(5, 3), grown.BM.Size)
            ' Growing tiles the source: output (4,2) wraps to source (4 Mod 3, 2 Mod 2) = (1,0).
            Assert.Equal(Px(src, 1, 0).ToArgb(), Px(grown, 4, 2).ToArgb())
            Assert.Equal(New Size(7, 2), src.MatchtoSize(Solid(7, 2, Color.Red)).BM.Size)
            'a clip without size runs to the edges
            Dim clip As WELBERIABitmapClass = src.CopyClip(1, 1, 0, 0)
            ' From (1,1) to the edges of 3×2 leaves 2×1, so clip (1,0) is source (2,1).
            Assert.Equal(New Size(2, 1), clip.BM.Size)
            Assert.Equal(Px(src, 2, 1), Px(clip, 1, 0))
        End Using
    End Sub

    <Fact>
    Public Sub Modulo4PadsWithBlack()
        Using src As WELBERIABitmapClass = Source()
            Dim padded As WELBERIABitmapClass = src.MakeBMModulo4()
            ' Both sides of 3×2 round up to the next multiple of four, giving 4×4.
            Assert.Equal(New Size(4, 4), padded.BM.Size)
            Assert.Equal(Px(src, 2, 1).ToArgb(), Px(padded, 2, 1).ToArgb())
            Assert.Equal(Color.Black.ToArgb(), Px(padded, 3, 3).ToArgb())
            ' A bitmap already on multiples of four is returned as the same instance.
            Assert.Same(padded, padded.MakeBMModulo4())
            'the new columns stay black where the source rows carry padding (GDI+ keeps it at 8 bits)
            Dim indexed As New WELBERIABitmapClass(5, 3, 8, Enumerable.Repeat(CByte(99), 24).ToArray(), PixelFormat.Format8bppIndexed)
            Assert.Equal(Color.Black.ToArgb(), Px(indexed.MakeBMModulo4(), 5, 1).ToArgb())
        End Using
    End Sub

End Class
