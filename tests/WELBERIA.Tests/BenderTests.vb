''' <summary>
''' Drives frmBender through its event handlers, calling them by name with Run, and checks each
''' mode's Go against a direct call of the matching WELBERIABitmapClass method. A typical test opens
''' the form, loads a source with LoadSource, sets controls, runs cmdGo_Click, then reads the result
''' with Result and the preview with Shown. Private state such as bmSrc and methods such as
''' FittingModulo are reached by their names as strings, so renaming them breaks these tests. In the
''' preview, the area covered by the result shows a pale magenta footprint and the space beyond it
''' is white.
''' </summary>
Public Class BenderTests

    ''' <summary>
    ''' Kept as an ARGB integer because Color.Equals would also compare colour names.
    ''' </summary>
    Private Shared ReadOnly Footprint As Integer = Color.FromArgb(255, 192, 255).ToArgb()

    <Fact>
    Public Sub StartDrawsDefaultTextureInCurve90Mode()
        Using f As frmBender = OpenBender()
            Dim src As Bitmap = CType(f.pbSource.BackgroundImage, Bitmap)
            ' With no file loaded, the 256 by 256 source is the form's InitialImage texture.
            Assert.Equal(New Size(256, 256), src.Size)
            Assert.Equal(CType(f.pbSource.InitialImage, Bitmap).GetPixel(100, 100).ToArgb(), src.GetPixel(100, 100).ToArgb())
            Assert.Equal(Color.White.ToArgb(), Shown(f).GetPixel(500, 300).ToArgb())
            Assert.StartsWith("Bender v" & Application.ProductVersion, f.Text)
            ' Maroon marks the active mode's group and gray the others, and only the active
            ' group's inputs are enabled.
            Assert.Equal(Color.Maroon, f.gb90Curve.ForeColor)
            Assert.True(f.nudBoxSize.Enabled)
            Assert.Equal(Color.Gray, f.gbCurve.ForeColor)
            Assert.False(f.nudBoxSize2.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub LoadedFileBecomesSourceAndRerangesSizes()
        Dim file As String = TempFile(".bmp")
        ' Each pixel's red and green equal its x and y, so any shift after the BMP round trip
        ' shows up.
        Using bm As WELBERIABitmapClass = Make(128, 64, Function(x, y) Color.FromArgb(x, y, 9), PixelFormat.Format24bppRgb)
            bm.SavetoBMPFile(file)
        End Using
        Using f As frmBender = OpenBender()
            LoadSource(f, WELBERIABitmapClass.FromFile(file))
            Dim shownSrc As Bitmap = CType(f.pbSource.BackgroundImage, Bitmap)
            Assert.Equal(Color.FromArgb(127, 63, 9).ToArgb(), shownSrc.GetPixel(127, 63).ToArgb())
            ' (200,100) lies beyond the 128 by 64 image, so the source preview shows white there.
            Assert.Equal(Color.White.ToArgb(), shownSrc.GetPixel(200, 100).ToArgb())
            ' The box minimum follows the longer side (128) and the width minimum the shorter side
            ' (64). The diagonal height steps by 64.
            Assert.Equal(128D, f.nudBoxSize.Minimum)
            Assert.Equal(128D, f.nudBoxSize.Value)
            Assert.Equal(64D, f.nudWidth.Minimum)
            Assert.Equal(192D, f.nudWidth.Value)
            Assert.Equal(128D, f.nudHeight.Minimum)
            Assert.Equal(64D, f.nudHeight2.Increment)
        End Using
    End Sub

    <Theory>
    <InlineData("cmdSrcFlipH_Click", 4, 2, 3, 0, 2, 0)>
    <InlineData("cmdSrcFlipV_Click", 4, 2, 0, 1, 1, 1)>
    <InlineData("cmdSrcRot90L_Click", 2, 4, 3, 0, 3, 1)>
    <InlineData("cmdSrcRot90R_Click", 2, 4, 0, 1, 0, 0)>
    Public Sub TransformButtonsTurnTheSource(handler As String, w As Integer, h As Integer, ax As Integer, ay As Integer, bx As Integer, by As Integer)
        'every pixel of the 4x2 source differs; after the turn (0,0) holds old (ax,ay) and (1,0) old (bx,by)
        Dim colour As Func(Of Integer, Integer, Color) = Function(x, y) Color.FromArgb(60 * x, 200 * y, 50)
        Using f As frmBender = OpenBender()
            LoadSource(f, Make(4, 2, colour, PixelFormat.Format24bppRgb))
            Run(f, handler)
            Dim src As WELBERIABitmapClass = Field(Of WELBERIABitmapClass)(f, "bmSrc")
            Assert.Equal(New Size(w, h), src.BM.Size)
            ' For cmdSrcRot90L_Click the source becomes 2 by 4, and new (1,0) holds old (3,1) =
            ' FromArgb(180, 200, 50).
            Assert.Equal(colour(ax, ay).ToArgb(), Px(src, 0, 0).ToArgb())
            Assert.Equal(colour(bx, by).ToArgb(), Px(src, 1, 0).ToArgb())
            ' Checking the preview as well shows that each handler must also redraw pbSource, not
            ' only replace bmSrc.
            Assert.Equal(colour(bx, by).ToArgb(), CType(f.pbSource.BackgroundImage, Bitmap).GetPixel(1, 0).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub GroupBoxClickPicksMode()
        Using f As frmBender = OpenBender()
            Dim groups As GroupBox() = {f.gb90Curve, f.gbCurve, f.gbSCurve, f.gbDiagonal, f.gbBAT}
            Dim owned As Control() = {f.nudBoxSize, f.nudAngle, f.nudWidth, f.nudWidth2, f.gbBATRotation}
            Dim handlers As String() = {"gb90Curve_Click", "gbCurve_Click", "gbSCurve_Click", "gbDiagonal_Click", "gbBAT_Click"}
            ' Runs from BAT down to 90 Curve, so the first click is a real change away from the
            ' default mode and the last restores it.
            For i As Integer = 4 To 0 Step -1
                Run(f, handlers(i))
                For j As Integer = 0 To 4
                    Assert.Equal(If(i = j, Color.Maroon, Color.Gray), groups(j).ForeColor)
                    ' Each click must enable that group's own control and disable those of the
                    ' other four groups.
                    Assert.Equal(i = j, owned(j).Enabled)
                Next
            Next
        End Using
    End Sub

    <Fact>
    Public Sub GoBendsSourceIntoQuarterCircle()
        Using f As frmBender = OpenBender()
            Run(f, "cmdGo_Click")
            Assert.Equal(New Size(256, 256), Result(f).BM.Size)
            Dim tex As Integer = CType(f.pbSource.InitialImage, Bitmap).GetPixel(0, 0).ToArgb()
            'Inside the arc, centred on the bottom-left corner, lies the texture; outside it the pale magenta footprint
            Assert.Equal(tex, Shown(f).GetPixel(60, 200).ToArgb())
            Assert.Equal(Footprint, Shown(f).GetPixel(250, 5).ToArgb())
            Assert.Equal(Color.White.ToArgb(), Shown(f).GetPixel(300, 5).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub ModuloChoiceAndBackfillReachTheBend()
        Using f As frmBender = OpenBender()
            Dim src As WELBERIABitmapClass = LoadSource(f, Stripes())
            f.nudBoxSize.Value = 128
            f.rdoManual.Checked = True
            f.nudModulo.Value = 3
            ' Manual mode returns the spinner value. The rounding choices return the codes -2, -3
            ' and -1, which BestFittingModulo reads as half, quarter and whole steps.
            Assert.Equal(3, CInt(Run(f, "FittingModulo")))
            f.rdoNearHalf.Checked = True
            Assert.Equal(-2, CInt(Run(f, "FittingModulo")))
            f.rdoNearQtr.Checked = True
            Assert.Equal(-3, CInt(Run(f, "FittingModulo")))
            f.rdoNearInteger.Checked = True
            Assert.Equal(-1, CInt(Run(f, "FittingModulo")))
            f.rdoManual.Checked = True
            f.chkBackFill.Checked = True
            Run(f, "cmdGo_Click")
            ' The form must pass the box size, the manual modulo 3 and the backfill flag through
            ' unchanged.
            AssertSamePixels(src.R90Bend(128, 3, True), Result(f))
            Assert.NotEqual(Footprint, Shown(f).GetPixel(5, 122).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub CurveInBoxHalfTurnBendsThroughSetAngle()
        Using f As frmBender = OpenBender()
            Run(f, "gbCurve_Click")
            Run(f, "cmdHalfTurn_Click")
            'Floor(128 * Sqrt(2)) + 256 - 1
            Assert.Equal(436D, f.nudBoxSize2.Value)
            Assert.Equal(45D, f.nudAngle.Value)
            Assert.Equal(2, CInt(Run(f, "FittingMode")))
            Run(f, "cmdGo_Click")
            Dim src As WELBERIABitmapClass = Field(Of WELBERIABitmapClass)(f, "bmSrc")
            ' The default modulo choice yields -1 and the default fitting mode is 2.
            AssertSamePixels(src.RBend(436, 45, -1, 2), Result(f))
            f.rdoInnerFit.Checked = True
            Assert.Equal(1, CInt(Run(f, "FittingMode")))
            'a wide source gives less than the box's minimum, its longest side
            LoadSource(f, Solid(256, 64, Color.Red))
            Run(f, "cmdHalfTurn_Click")
            ' The formula's result is raised to the box minimum, here the source's 256 pixel
            ' width.
            Assert.Equal(256D, f.nudBoxSize2.Value)
        End Using
    End Sub

    <Fact>
    Public Sub SCurveFillsBoxAndTurnsDiagonal()
        Using f As frmBender = OpenBender()
            Run(f, "gbSCurve_Click")
            Run(f, "cmdGo_Click")
            Assert.Equal(New Size(384, 384), Result(f).BM.Size)
            f.chkDiagSCurve.Checked = True
            ' 640 / Sqrt(2) = 452.5 rounds up to 2 cells (512), and 384 * Sqrt(2) = 543.1 rounds
            ' up to 3 cells (768).
            Run(f, "cmdGo_Click")
            'sized in whole 256 cells: Ceiling(640 / Sqrt(2) / 256) wide, Ceiling(384 * Sqrt(2) / 256) high
            Assert.Equal(New Size(512, 768), Result(f).BM.Size)
        End Using
    End Sub

    <Fact>
    Public Sub DiagonalMapsAlongBoxWithOrWithoutFractionalAngle()
        Using f As frmBender = OpenBender()
            Dim src As WELBERIABitmapClass = LoadSource(f, Stripes())
            Run(f, "gbDiagonal_Click")
            f.nudWidth2.Value = 128 : f.nudHeight2.Value = 128
            Run(f, "cmdGo_Click")
            ' Kept so that it can be compared after the second Go; this requires the form to leave
            ' the earlier result readable.
            Dim plain As WELBERIABitmapClass = Result(f)
            f.chkFA.Checked = True
            Run(f, "cmdGo_Click")
            Assert.Equal(New Size(128, 128), plain.BM.Size)
            Assert.Equal(New Size(128, 128), Result(f).BM.Size)
            AssertSamePixels(src.DiagonaltoBox(128, 128), plain)
            Assert.NotEqual(Bytes(plain), Bytes(Result(f)))
        End Using
    End Sub

    <Fact>
    Public Sub BATProjectsWithPickedRotationOrInverts()
        Using f As frmBender = OpenBender()
            Dim src As WELBERIABitmapClass = LoadSource(f, Stripes())
            Run(f, "gbBAT_Click")
            Assert.True(f.rbRotationS.Checked AndAlso f.rbZoom5.Checked)
            f.rbRotationN.Checked = True
            ' Setting Checked in code does not raise Click, so the handler is run explicitly.
            Run(f, "rbRotationN_Click")
            Run(f, "cmdGo_Click")
            ' rbZoom5 corresponds to zoom argument 4.
            AssertSamePixels(src.BATProjection(0, 4), Result(f))
            'the footprint covers the result and no more
            Dim w As Integer = Result(f).Width
            Assert.Equal(Footprint, Shown(f).GetPixel(0, 0).ToArgb())
            ' The white at x = w shows that the footprint ends at the result's width.
            Assert.Equal(Color.White.ToArgb(), Shown(f).GetPixel(w, 0).ToArgb())
            f.cbBATInvert.Checked = True
            ' Inverting disables at least zooms 1 and 4 and keeps zoom 5; unchecking re-enables
            ' zoom 1.
            Assert.False(f.rbZoom1.Enabled OrElse f.rbZoom4.Enabled)
            Assert.True(f.rbZoom5.Enabled)
            Run(f, "cmdGo_Click")
            AssertSamePixels(src.InvertBATProjection(0, 4), Result(f))
            f.cbBATInvert.Checked = False
            Assert.True(f.rbZoom1.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub PostSharpenSharpensResult()
        Using f As frmBender = OpenBender()
            Dim src As WELBERIABitmapClass = LoadSource(f, Stripes())
            f.nudBoxSize.Value = 128
            Assert.False(f.nudSharpenpc.Enabled)
            ' Click is used rather than setting Checked because enabling the percentage spinner
            ' depends on the click.
            Click(f.cbPostSharpen)
            Assert.True(f.nudSharpenpc.Enabled)
            f.nudSharpenpc.Value = 120
            Run(f, "cmdGo_Click")
            ' The sharpening runs after the bend, using the default modulo -1 and the spinner's
            ' percentage.
            AssertSamePixels(src.R90Bend(128, -1).SharpenWithUnsharpMask(120), Result(f))
        End Using
    End Sub

    <Fact>
    Public Sub ResultSavesAsBmpOrPng()
        Using f As frmBender = OpenBender()
            'before any result a click on the destination does nothing
            Run(f, "pbDest_Click")
            Assert.Null(Result(f))
            LoadSource(f, Stripes())
            f.nudBoxSize.Value = 128
            Run(f, "cmdGo_Click")
            Dim bmp As String = TempFile(".bmp"), png As String = TempFile(".png")
            ' Both save methods return 0 on success.
            Assert.Equal(0, Result(f).SavetoBMPFile(bmp))
            Assert.Equal(0, Result(f).SavetoFile(png, ImageFormat.Png))
            ' A Bitmap opened from a path keeps its file open, so backPng stays in the Using until
            ' the checks end.
            Using back As WELBERIABitmapClass = WELBERIABitmapClass.FromFile(bmp), backPng As New Bitmap(png)
                For Each p As Point In {New Point(0, 0), New Point(120, 10), New Point(10, 120)}
                    Assert.Equal(Px(Result(f), p.X, p.Y), Px(back, p.X, p.Y))
                    Assert.Equal(Px(Result(f), p.X, p.Y), backPng.GetPixel(p.X, p.Y))
                Next
            End Using
        End Using
    End Sub

End Class
