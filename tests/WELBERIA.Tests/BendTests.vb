Imports System.Reflection

''' <summary>
''' Checks the bending and projection methods of WELBERIABitmapClass on the striped test texture. It
''' reads alpha and colour at chosen points, many of them on arcs centred on the bottom-left corner.
''' </summary>
Public Class BendTests

    'The pixel at radius r and angle deg (from the x axis) around the bottom-left corner
    Private Shared Function OnArc(bm As WELBERIABitmapClass, r As Double, deg As Double) As Color
        ' Converts degrees to radians and measures y up from the bottom row. For r 123 at 11.25
        ' degrees on a 128 high image, x = CInt(120.64) = 121 and y = 127 - CInt(24.0) = 103.
        Dim a As Double = deg * Math.PI / 180
        Return Px(bm, CInt(r * Math.Cos(a)), bm.Height - 1 - CInt(r * Math.Sin(a)))
    End Function

    <Fact>
    Public Sub R90BendRepeatsTextureAlongQuarterCircle()
        Using src As WELBERIABitmapClass = Stripes()
            ' A 48 pixel box gives Nothing instead of a bitmap, so callers must test the result
            ' before using it.
            Assert.Null(src.R90Bend(48))
            ' The second argument is the repeat count around the quarter turn, so two repeats give
            ' each copy of the texture 45 degrees.
            Dim twice As WELBERIABitmapClass = src.R90Bend(128, 2)
            Assert.Equal(New Size(128, 128), twice.BM.Size)
            'the outer edge carries the source's left column, the inner edge its right column
            Assert.Equal(Color.Red.ToArgb(), OnArc(twice, 123, 11.25).ToArgb())
            Assert.Equal(Color.Orange.ToArgb(), OnArc(twice, 99, 11.25).ToArgb())
            ' 11.25 and 56.25 degrees lie a quarter of the way into the first and second 45 degree
            ' copies, so both read red. 33.75 degrees lies three quarters of the way in and reads
            ' blue.
            Assert.Equal(Color.Blue.ToArgb(), OnArc(twice, 123, 33.75).ToArgb())
            Assert.Equal(Color.Red.ToArgb(), OnArc(twice, 123, 56.25).ToArgb())
            Dim once As WELBERIABitmapClass = src.R90Bend(128, 1)
            ' With one copy spanning all 90 degrees, 33.75 degrees is 0.375 of the way round and
            ' still red, while 56.25 degrees is 0.625 of the way round and blue.
            Assert.Equal(Color.Red.ToArgb(), OnArc(once, 123, 33.75).ToArgb())
            Assert.Equal(Color.Blue.ToArgb(), OnArc(once, 123, 56.25).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub BackfillColoursSpaceOutsideTheBand()
        Using src As WELBERIABitmapClass = Stripes()
            Dim bare As WELBERIABitmapClass = src.R90Bend(128, 2, False)
            Dim filled As WELBERIABitmapClass = src.R90Bend(128, 2, True)
            'inside the inner radius, near the centre of the arc
            Assert.Equal(0, Px(bare, 5, 122).A)
            Assert.Equal(255, Px(filled, 5, 122).A)
            ' Backfill carries the inner edge's orange, read at radius 99 above, in towards the
            ' centre.
            Assert.Equal(Color.Orange.ToArgb(), OnArc(filled, 10, 11.25).ToArgb())
        End Using
    End Sub

    <Fact>
    Public Sub FittingModuloChoosesRepeatCount()
        ' The private shared method is found by its name and flags. Renaming it, or making it
        ' public or an instance method, makes GetMethod return Nothing and Invoke fail.
        Dim best As MethodInfo = GetType(WELBERIABitmapClass).GetMethod("BestFittingModulo", BindingFlags.NonPublic Or BindingFlags.Static)
        Dim fit = Function(requested As Integer, apparent As Double) CDbl(best.Invoke(Nothing, New Object() {requested, apparent}))
        ' Negative requests round the apparent count of 2.3: -1 to the nearest whole (2.0), -2 to
        ' the nearest half (2.5) and -3 to the nearest quarter (2.25). -7 also gives the quarter
        ' step.
        Assert.Equal(2.0, fit(-1, 2.3))
        Assert.Equal(2.5, fit(-2, 2.3))
        Assert.Equal(2.25, fit(-3, 2.3))
        Assert.Equal(2.25, fit(-7, 2.3))
        ' For 0.1 the rounding stops at one step of the chosen size (1.0, 0.5 or 0.25), never at
        ' zero.
        Assert.Equal(1.0, fit(-1, 0.1))
        Assert.Equal(0.5, fit(-2, 0.1))
        Assert.Equal(0.25, fit(-3, 0.1))
        ' A positive request is used as given, and 0 becomes 1.0.
        Assert.Equal(4.0, fit(4, 2.3))
        Assert.Equal(1.0, fit(0, 2.3))
    End Sub

    <Fact>
    Public Sub RBendSweepsOnlyTheSetAngle()
        Using src As WELBERIABitmapClass = Stripes()
            Assert.Null(src.RBend(48))
            'a quarter turn with centre fit is the 90 Curve
            Dim quarter As Byte() = Bytes(src.RBend(128, 90, 2, 2))
            Dim r90 As Byte() = Bytes(src.R90Bend(128, 2))
            ' Differences of up to 1 per byte are allowed between the two code paths.
            Assert.True(quarter.Zip(r90, Function(a, b) Math.Abs(CInt(a) - b)).Max() <= 1)
            Dim half As WELBERIABitmapClass = src.RBend(128, 45, 2, 2)
            ' At radius 110, the 45 degree sweep leaves 20 degrees empty and covers 70 degrees.
            Assert.Equal(0, OnArc(half, 110, 20).A)
            Assert.Equal(255, OnArc(half, 110, 70).A)
            'outer fit widens the circle beyond the box
            Assert.NotEqual(Bytes(half), Bytes(src.RBend(128, 45, 2, 3)))
        End Using
    End Sub

    <Fact>
    Public Sub SBendRunsCornerToCornerAndTurnsDiagonal()
        Using src As WELBERIABitmapClass = Stripes()
            Assert.Null(src.SBend(160, 32))
            Assert.Null(src.SBend(50, 128))
            Dim s As WELBERIABitmapClass = src.SBend(160, 128)
            Assert.Equal(New Size(160, 128), s.BM.Size)
            ' Opaque samples near top-left and bottom-right and transparent ones near the other
            ' two corners show that the band runs from top-left to bottom-right.
            Assert.Equal(255, Px(s, 2, 16).A)
            Assert.Equal(255, Px(s, 157, 111).A)
            Assert.Equal(0, Px(s, 2, 120).A)
            Assert.Equal(0, Px(s, 157, 5).A)
            'the diagonal is sized in whole texture cells: 5 x 32 wide, 4 x 64 high
            Dim d As WELBERIABitmapClass = s.TransformtoDiagonal(32, 64)
            Assert.Equal(New Size(160, 256), d.BM.Size)
            Assert.Equal(0, Px(d, 0, 0).A)
            Assert.Equal(255, Px(d, 80, 128).A)
        End Using
    End Sub

    <Fact>
    Public Sub DiagonaltoBoxFillsBoxAlongItsDiagonal()
        Using src As WELBERIABitmapClass = Stripes()
            Assert.Null(src.DiagonaltoBox(48, 128))
            Assert.Null(src.DiagonaltoBox(128, 16))
            Dim d As WELBERIABitmapClass = src.DiagonaltoBox(128, 128)
            Assert.Equal(New Size(128, 128), d.BM.Size)
            Assert.Equal(0, Px(d, 2, 2).A)
            Assert.Equal(255, Px(d, 64, 64).A)
            ' The fifth argument, which the form sets from its fractional angle box, changes the
            ' pixels but not the size.
            Dim fa As WELBERIABitmapClass = src.DiagonaltoBox(128, 128, -1, False, True)
            Assert.Equal(New Size(128, 128), fa.BM.Size)
            Assert.NotEqual(Bytes(d), Bytes(fa))
        End Using
    End Sub

    <Fact>
    Public Sub BATProjectionScalesWithZoomAndMirrorsWithRotation()
        Using src As WELBERIABitmapClass = Stripes()
            Dim south As WELBERIABitmapClass = src.BATProjection(2, 4)
            Dim zoom3 As WELBERIABitmapClass = src.BATProjection(2, 3)
            ' Zoom step 3 halves the zoom 4 size by integer division, so a south width of 301
            ' would give 301 * 73 \ 146 = 150.
            Assert.Equal(south.Width * 73 \ 146, zoom3.Width)
            Assert.Equal(south.Height * 73 \ 146, zoom3.Height)
            Assert.Equal(0, Px(south, 0, 0).A)
            'north mirrors the source both ways, so red and cyan trade sides
            Dim north As WELBERIABitmapClass = src.BATProjection(0, 4)
            Assert.True(MeanX(south, Color.Red) < MeanX(south, Color.Cyan))
            Assert.True(MeanX(north, Color.Red) > MeanX(north, Color.Cyan))
        End Using
    End Sub

    <Fact>
    Public Sub InvertBATProjectionIsSquareAndTurnsWithRotation()
        Using src As WELBERIABitmapClass = Stripes()
            Dim south As WELBERIABitmapClass = src.InvertBATProjection(2, 4)
            Assert.Equal(south.Width, south.Height)
            Dim east As WELBERIABitmapClass = src.InvertBATProjection(1, 4)
            ' RotateFlip turns south in place. Because the image is square, the Width read below
            ' is unchanged.
            south.BM.RotateFlip(RotateFlipType.Rotate270FlipNone)
            Assert.Equal(Bytes(south), Bytes(east))
            'zoom 3xx first doubles the source
            Dim zoom3 As WELBERIABitmapClass = src.InvertBATProjection(2, 3)
            Assert.InRange(zoom3.Width, 2 * south.Width - 2, 2 * south.Width + 2)
        End Using
    End Sub

    ''' <summary>
    ''' Averages the x of each pixel whose ARGB equals c. With no match the list is empty and
    ''' Average throws, failing the test.
    ''' </summary>
    Private Shared Function MeanX(bm As WELBERIABitmapClass, c As Color) As Double
        Dim xs As New List(Of Integer)
        For y As Integer = 0 To bm.Height - 1
            For x As Integer = 0 To bm.Width - 1
                If Px(bm, x, y).ToArgb() = c.ToArgb() Then xs.Add(x)
            Next
        Next
        ' Comparing ARGB integers rather than Color values avoids Color.Equals also comparing
        ' named and unnamed colours.
        Return xs.Average()
    End Function

End Class
