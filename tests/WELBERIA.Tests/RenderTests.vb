''' <summary>
''' Checks where RenderToBitmapPreClear, RenderToBitmap, RenderToImage and Render place a source
''' under combinations of IMG_RENDEROPTIONS. Most tests go through Rendered, which clears an 8x8
''' 24-bit target to Paper and draws a solid red 4x2 source. Single pixels are then tested for red
''' or paper.
''' </summary>
Public Class RenderTests

    Private Shared ReadOnly Paper As Color = Color.White

    'Renders a solid red 4x2 source into a cleared w x h target with the given options
    Private Shared Function Rendered(options As WELBERIABitmapClass.IMG_RENDEROPTIONS, Optional w As Integer = 8, Optional h As Integer = 8) As WELBERIABitmapClass
        ' The caller owns and disposes the returned target; only the source is disposed here.
        Dim target As New WELBERIABitmapClass(w, h, PixelFormat.Format24bppRgb)
        Using src As WELBERIABitmapClass = Solid(4, 2, Color.Red)
            Assert.Equal(0, src.RenderToBitmapPreClear(target, Paper, options))
        End Using
        Return target
    End Function

    Private Shared Function IsRed(bm As WELBERIABitmapClass, x As Integer, y As Integer) As Boolean
        ' The colours are compared by ToArgb because Color equality would also compare the
        ' colour's name.
        Return Px(bm, x, y).ToArgb() = Color.Red.ToArgb()
    End Function

    <Fact>
    Public Sub AsIsDrawsAtNaturalSizeOverPaper()
        Using bm As WELBERIABitmapClass = Rendered(WELBERIABitmapClass.IMG_RENDEROPTIONS.ASIS)
            ' At natural size, red fills columns 0-3 and rows 0-1 and nothing beyond.
            Assert.True(IsRed(bm, 3, 1))
            Assert.Equal(Paper.ToArgb(), Px(bm, 4, 1).ToArgb())
            Assert.Equal(Paper.ToArgb(), Px(bm, 3, 2).ToArgb())
        End Using
        Using bm As New WELBERIABitmapClass(8, 8, PixelFormat.Format24bppRgb)
            Assert.Equal(0, bm.Clr(Color.Navy))
            Assert.Equal(Color.Navy.ToArgb(), Px(bm, 7, 7).ToArgb())
            ' Clr with no colour clears to white.
            bm.Clr()
            Assert.Equal(Color.White.ToArgb(), Px(bm, 7, 7).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub StretchScalesByItsScalingField()
        Using fill As WELBERIABitmapClass = Rendered(WELBERIABitmapClass.IMG_RENDEROPTIONS.STRETCH)
            ' A plain stretch fills the whole 8x8 target with red.
            Assert.True(IsRed(fill, 2, 5) AndAlso IsRed(fill, 5, 2))
        End Using
        'keeping the aspect fits 8x4 at the top, or in the middle when centred
        Using keep As WELBERIABitmapClass = Rendered(WELBERIABitmapClass.IMG_RENDEROPTIONS.STRETCH Or WELBERIABitmapClass.IMG_RENDEROPTIONS.KEEPASPECT)
            ' The 4x2 source keeps its 2:1 shape as 8x4 in rows 0-3; when centred, it moves to
            ' rows 2-5, leaving rows 0 and 7 as paper.
            Assert.True(IsRed(keep, 4, 1))
            Assert.Equal(Paper.ToArgb(), Px(keep, 4, 6).ToArgb())
        End Using
        Using centred As WELBERIABitmapClass = Rendered(WELBERIABitmapClass.IMG_RENDEROPTIONS.STRETCH Or WELBERIABitmapClass.IMG_RENDEROPTIONS.KEEPASPECT Or WELBERIABitmapClass.IMG_RENDEROPTIONS.CENTRE)
            Assert.True(IsRed(centred, 4, 3))
            Assert.Equal(Paper.ToArgb(), Px(centred, 4, 0).ToArgb())
            Assert.Equal(Paper.ToArgb(), Px(centred, 4, 7).ToArgb())
        End Using
        'whole steps: 9 wide takes 2 x 4 = 8, 9 high takes 4 x 2 = 8
        For Each scaling As WELBERIABitmapClass.IMG_RENDEROPTIONS In {WELBERIABitmapClass.IMG_RENDEROPTIONS.INTSCALE, WELBERIABitmapClass.IMG_RENDEROPTIONS.SCALEBISECT}
            Using whole As WELBERIABitmapClass = Rendered(WELBERIABitmapClass.IMG_RENDEROPTIONS.STRETCH Or scaling, 9, 9)
                ' Each axis takes its own whole factor, so column 8 and row 8 stay paper.
                Assert.True(IsRed(whole, 4, 4))
                Assert.Equal(Paper.ToArgb(), Px(whole, 8, 4).ToArgb())
                Assert.Equal(Paper.ToArgb(), Px(whole, 4, 8).ToArgb())
            End Using
        Next
    End Sub

    <Fact>
    Public Sub CentreWithoutStretchCentresNaturalSize()
        Using bm As WELBERIABitmapClass = Rendered(WELBERIABitmapClass.IMG_RENDEROPTIONS.CENTRE)
            ' Offsets (8 - 4) / 2 = 2 and (8 - 2) / 2 = 3 put red at columns 2-5 and rows 3-4.
            Assert.True(IsRed(bm, 2, 3) AndAlso IsRed(bm, 5, 4))
            Assert.Equal(Paper.ToArgb(), Px(bm, 1, 3).ToArgb())
            Assert.Equal(Paper.ToArgb(), Px(bm, 6, 4).ToArgb())
            Assert.Equal(Paper.ToArgb(), Px(bm, 3, 2).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub TileRepeatsSourceOverTarget()
        Using src As WELBERIABitmapClass = Make(4, 2, Function(x, y) If(x < 2, Color.Red, Color.Blue))
            Dim img As New Bitmap(10, 6, PixelFormat.Format24bppRgb)
            Assert.Equal(0, src.RenderToImage(img, WELBERIABitmapClass.IMG_RENDEROPTIONS.TILE))
            For Each p As Point In {New Point(0, 0), New Point(5, 3), New Point(9, 5), New Point(6, 4)}
                ' Every target pixel (x, y) repeats source pixel (x mod 4, y mod 2).
                Assert.Equal(Px(src, p.X Mod 4, p.Y Mod 2).ToArgb(), img.GetPixel(p.X, p.Y).ToArgb())
            Next
        End Using
    End Sub

    <Fact>
    Public Sub TileStaysInsideItsDestinationRectangle()
        Using src As WELBERIABitmapClass = Solid(4, 3, Color.Red), target As WELBERIABitmapClass = Solid(10, 10, Color.White, PixelFormat.Format24bppRgb)
            Using g As Graphics = target.Graphics()
                Assert.Equal(0, src.Render(g, 1, 1, 5, 5, 0, 0, 4, 3, WELBERIABitmapClass.IMG_RENDEROPTIONS.TILE))
            End Using
            ' One 4x3 tile from (1, 1) would end at column 4 and row 3, so red at (5, 5) shows
            ' that the tiling repeats, and white at (7, 2) and (2, 7) shows that it stops at the
            ' rectangle.
            Assert.Equal(Color.Red.ToArgb(), Px(target, 5, 5).ToArgb())
            Assert.Equal(Color.White.ToArgb(), Px(target, 7, 2).ToArgb())
            Assert.Equal(Color.White.ToArgb(), Px(target, 2, 7).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub TileWithCentreCoversTargetWithOneCopyInTheMiddle()
        Using src As WELBERIABitmapClass = Make(4, 3, Function(x, y) Color.FromArgb(60 * x, 100 * y, 9))
            Using target As New WELBERIABitmapClass(10, 7, PixelFormat.Format24bppRgb)
                Assert.Equal(0, src.RenderToBitmapPreClear(target, Paper, WELBERIABitmapClass.IMG_RENDEROPTIONS.TILE Or WELBERIABitmapClass.IMG_RENDEROPTIONS.CENTRE))
                'the middle copy starts at (3, 2), so the grid reaches the corners
                For Each p As Point In {New Point(0, 0), New Point(3, 2), New Point(6, 4), New Point(9, 6)}
                    ' The centred copy starts at ((10 - 4) / 2, (7 - 3) / 2) = (3, 2), one short
                    ' of a multiple of 4 and of 3, hence the +1 shifts: target (0, 0) shows source
                    ' (1, 1), and target (9, 6) shows source (2, 1).
                    Assert.Equal(Px(src, (p.X + 1) Mod 4, (p.Y + 1) Mod 3).ToArgb(), Px(target, p.X, p.Y).ToArgb())
                Next
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ClipPicksPartOfSourceAndNullsAreRefused()
        Using src As WELBERIABitmapClass = Make(4, 2, Function(x, y) If(x < 2, Color.Red, Color.Blue))
            Using target As WELBERIABitmapClass = Solid(4, 2, Color.White, PixelFormat.Format24bppRgb)
                Assert.Equal(0, src.RenderToBitmap(target, WELBERIABitmapClass.IMG_RENDEROPTIONS.ASIS, 2, 0, 4, 2))
                ' Starting the source at column 2 puts its blue half at the target's left edge;
                ' only two columns remain, so column 2 onward stays white.
                Assert.Equal(Color.Blue.ToArgb(), Px(target, 0, 0).ToArgb())
                Assert.Equal(Color.White.ToArgb(), Px(target, 2, 0).ToArgb())
            End Using
            ' Each render call refuses a missing target.
            Assert.Throws(Of ArgumentNullException)(Function() src.RenderToBitmap(Nothing))
            Assert.Throws(Of ArgumentNullException)(Function() src.RenderToImage(Nothing))
            Assert.Throws(Of ArgumentNullException)(Function() src.Render(Nothing, 0, 0, 1, 1, 0, 0, 1, 1, WELBERIABitmapClass.IMG_RENDEROPTIONS.ASIS))
        End Using
    End Sub

End Class
