' Warps, crops, pads and resizes this bitmap, and each operation returns a new object or a status
' code. The three projection methods (DiagonaltoBox, BATProjection and InvertBATProjection) all
' work by inverse mapping. Each one walks every destination pixel of a locked 32bpp ARGB buffer,
' computes a fractional source position, and hands it to BendPlotPoint, which samples a 32bpp copy
' of the source. The BAT methods then scale through BicubicBCResize, or rotate afterwards with
' RotateFlip. The resize wrappers all funnel into ResampleResize, which builds integer weight
' tables with SampleWeights from the filter functions and runs a horizontal pass and then a
' vertical pass per destination column.
Imports System.Drawing
Imports System.Drawing.Imaging
Partial Public Class WELBERIABitmapClass
    Implements IDisposable

#Region "USE BEND ROTATION"

#Region "Diagonal to Box"
    ''' <summary>
    ''' Returns Nothing when the destination cannot hold the source turned on its side: DestWidth
    ''' must be at least the source height and DestHeight at least the source width. With
    ''' FractAngle, a scratch image one source width wider is rendered and then cut back to
    ''' DestWidth.
    ''' </summary>
    Public Function DiagonaltoBox(ByVal DestWidth As Integer, ByVal DestHeight As Integer _
         , Optional ByVal FittingModulo As Integer = -1, _
        Optional ByVal FillBoundary As Boolean = False, Optional ByVal FractAngle As Boolean = False) As WELBERIABitmapClass
        Dim Wid As Integer = Me.Width : Dim Hi As Integer = Me.Height
        If DestWidth < Hi OrElse DestHeight < Wid Then Return Nothing
        Dim newWidth As Double = DestWidth : Dim newHeight As Double = DestHeight
        ' Widening only the scratch width also changes the angle below, because the angle is
        ' computed from DestWidth over newHeight rather than from the scratch size.
        If FractAngle And DestWidth >= Wid Then newWidth += Wid
        Dim TempBM As New WELBERIABitmapClass(newWidth, DestHeight, PixelFormat.Format32bppArgb)
        If TempBM.BM IsNot Nothing Then
            ' Fx and Fy are how many source widths and heights fit across the scratch image. They
            ' are used to centre cx and cy on zero before rotating.
            Dim Fx As Double = newWidth / Wid : Dim Fy As Double = newHeight / Hi : Dim angle As Double = Math.Atan(DestWidth / newHeight)
            Dim cosA As Double = Math.Cos(angle) : Dim sinA As Double = Math.Sin(angle) : Dim slim As Double = 1.0#
            Dim DestBits(0) As Byte
            If TempBM.LockBits(0, 0, TempBM.Width, TempBM.Height, ImageLockMode.WriteOnly Or ImageLockMode.UserInputBuffer, PixelFormat.Format32bppArgb, DestBits) = 0 Then
                Dim DestMod As Integer = TempBM.LockStride
                Dim SourceBits() As Byte = Me.GetBits(PixelFormat.Format32bppArgb)
                Dim SrcModulo As Integer = zBMPRowModulo(Width, 32)
                ' In VB, CInt(True) is -1, so for a 128-wide source the adjustment becomes -0.25 +
                ' 0.001 = -0.249. Any case that is not a square scratch image with unchanged
                ' height uses 0.
                Dim adjust As Double = If(TempBM.Width = TempBM.Height And Hi = DestHeight, -0.25 - 0.001 * CInt(Wid = 128), 0)
                For yy As Integer = 0 To TempBM.Height - 1
                    For xx As Integer = 0 To TempBM.Width - 1
                        ' cx and cy are destination coordinates in units of source width and
                        ' height, measured from the scratch image's centre.
                        Dim cx As Double = CDbl(xx) / Wid - 0.5 * Fx + adjust
                        Dim cy As Double = CDbl(yy) / Hi - 0.5 * Fy + adjust
                        Dim newX As Double = 0.5 + (cx * cosA + cy * sinA)
                        Dim newY As Double = 0.5 + 4.5 + (cy * cosA - cx * sinA)
                        ' BendPlotPoint keeps only the fractional part of t using Fix, which
                        ' truncates toward zero. A negative newY would therefore yield a negative
                        ' row, so those pixels are skipped and left as written by LockBits.
                        If newY < 0 Then Continue For
                        ' s is passed in source pixels, while t stays in source-height units and
                        ' is wrapped to a row inside BendPlotPoint.
                        BendPlotPoint(DestBits, xx, yy, DestMod, SourceBits, newX * Wid, slim * newY, SrcModulo, Me.Height, Me.Width, FillBoundary)
                    Next
                Next
                TempBM.UnlockBits()
            End If
            ' Only reached with FractAngle. The width given to RenderToBitmap, TempBM.Width - Wid,
            ' equals DestWidth, and the scratch image is disposed once it has been copied.
            If FractAngle And TempBM.Width > DestWidth Then
                Dim TempBM2 As New WELBERIABitmapClass(DestWidth, DestHeight, PixelFormat.Format32bppArgb)
                TempBM.RenderToBitmap(TempBM2, IMG_RENDEROPTIONS.ASIS, 0, 0, TempBM.Width - Wid, TempBM.Height)
                TempBM.Dispose()
                Return TempBM2
            End If
            Return TempBM
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes one BGRA destination pixel at (x, y) from a 32bpp source. s is a fractional column in
    ''' pixels and t is a row expressed in source heights. Rows wrap vertically: row tt blends with
    ''' tt+1, and the last row blends with row 0. Columns are interpolated inside the image and
    ''' faded or filled near the left and right edges.
    ''' </summary>
    Private Shared Sub BendPlotPoint(ByVal dest() As Byte, _
        ByVal x As Integer, ByVal y As Integer, ByVal destmod As Integer, _
        ByVal src() As Byte, ByVal s As Double, ByVal t As Double, _
        ByVal srcmod As Integer, ByVal hsrc As Double, ByVal wsrc As Double, ByVal FillBoundary As Boolean)
        ' Only the fractional part of t selects the row, so t = 2.25 on a 100-row source gives row
        ' 25.0, meaning tt = 25 and f = 0.
        t = (t - Fix(t)) * hsrc
        Dim tt As Integer = Fix(t) : Dim f As Double = t - tt
        Dim tt2 As Integer = tt + 1
        If tt2 = CInt(hsrc) Then tt2 = 0

        ' Fix truncates toward zero, so s in (-1, 0) also enters this branch and is handled by the
        ' Beyond Left case below.
        If Fix(s) >= 0.0# AndAlso Fix(s) < wsrc Then
            ' For s between -1 and 0, colours come from column 0, and alpha is scaled by 1 + s.
            ' For example, s = -0.25 keeps 75% of the alpha.
            If s < 0 Then 'Beyond Left
                Dim separation As Double = 1.0# + s
                Dim psrc1 As Integer = tt * srcmod : Dim psrc2 As Integer = tt2 * srcmod
                Dim pdst As Integer = y * destmod + x * 4
                ' Each of the three colour bytes passes through ToG1 before the vertical blend and
                ' through ToG2 after it. The alpha byte is blended directly.
                For cv As Integer = 1 To 3 : dest(pdst) = ToG2(ToG1(src(psrc1)) * (1.0# - f) + ToG1(src(psrc2)) * f) : psrc1 += 1 : psrc2 += 1 : pdst += 1 : Next
                If FillBoundary Then
                    dest(pdst) = 255
                Else
                    ' Assigning a Double to a Byte element rounds it to the nearest value.
                    dest(pdst) = (src(psrc1) * separation * (1.0# - f) + src(psrc2) * separation * f)
                End If
            ElseIf s > wsrc - 1.0# Then 'Beyond Right
                Dim fact As Integer = Fix(s)
                Dim fract As Double = s - fact
                Dim psrc1 As Integer = tt * srcmod + fact * 4 : Dim psrc2 As Integer = tt2 * srcmod + fact * 4
                Dim pdst As Integer = y * destmod + x * 4
                For cv As Integer = 1 To 3 : dest(pdst) = ToG2(ToG1(src(psrc1)) * (1.0# - f) + ToG1(src(psrc2)) * f) : psrc1 += 1 : psrc2 += 1 : pdst += 1 : Next
                If FillBoundary Then
                    dest(pdst) = 255
                Else
                    dest(pdst) = (src(psrc1) * (1.0# - fract) * (1.0# - f) _
                                  + src(psrc2) * (1.0# - fract) * f)
                End If
            Else
                Dim fact As Integer = Fix(s)
                Dim fract As Double = s - fact
                ' fact2 is clamped to the last column. This only matters when fact is itself the
                ' last column, where fract then mixes a pixel with itself.
                Dim fact2 As Integer = fact + 1 : If fact2 = CInt(wsrc) Then fact2 = fact
                Dim psrc1 As Integer = tt * srcmod + fact * 4
                Dim psrc1x As Integer = tt * srcmod + fact2 * 4
                Dim psrc2 As Integer = tt2 * srcmod + fact * 4
                Dim psrc2x As Integer = tt2 * srcmod + fact2 * 4
                Dim pdst As Integer = y * destmod + x * 4
                For cv As Integer = 1 To 3
                    ' This is bilinear: each row pair is blended horizontally by fract, and the
                    ' results are blended vertically by f.
                    dest(pdst) = ToG2((ToG1(src(psrc1)) * (1.0# - fract) + ToG1(src(psrc1x)) * fract) * (1.0# - f) _
                                  + (ToG1(src(psrc2)) * (1.0# - fract) + ToG1(src(psrc2x)) * fract) * f)
                    psrc1 += 1 : psrc1x += 1 : psrc2 += 1 : psrc2x += 1 : pdst += 1
                Next
                dest(pdst) = ((src(psrc1) * (1.0# - fract) + src(psrc1x) * fract) * (1.0# - f) _
                              + (src(psrc2) * (1.0# - fract) + src(psrc2x) * fract) * f)
            End If
        Else
            ' The position lies wholly outside the source columns. With FillBoundary the edge
            ' column is extended and made opaque. Without it, the fixed bytes written in B, G, R,
            ' A order end with alpha 0, so the pixel is fully transparent.
            If s < 0 Then 'Beyond Left
                Dim psrc1 As Integer = tt * srcmod : Dim psrc2 As Integer = tt2 * srcmod
                Dim pdst As Integer = y * destmod + x * 4
                If FillBoundary Then
                    For cv As Integer = 1 To 3 : dest(pdst) = ToG2(ToG1(src(psrc1)) * (1.0# - f) + ToG1(src(psrc2)) * f) : psrc1 += 1 : psrc2 += 1 : pdst += 1 : Next
                    dest(pdst) = &HFF
                Else
                    dest(pdst) = 255
                    pdst += 1 : dest(pdst) = 192
                    pdst += 1 : dest(pdst) = 255
                    pdst += 1 : dest(pdst) = 0
                End If
            Else
                ' Right of the image, the last column is reused, since fact is set to wsrc - 1.
                Dim fact As Integer = wsrc - 1
                Dim psrc1 As Integer = tt * srcmod + fact * 4
                Dim psrc2 As Integer = tt2 * srcmod + fact * 4
                Dim pdst As Integer = y * destmod + x * 4
                If FillBoundary Then
                    For cv As Integer = 1 To 3 : dest(pdst) = ToG2(ToG1(src(psrc1)) * (1.0# - f) + ToG1(src(psrc2)) * f) : psrc1 += 1 : psrc2 += 1 : pdst += 1 : Next
                    dest(pdst) = 255
                Else
                    dest(pdst) = 255
                    pdst += 1 : dest(pdst) = 192
                    pdst += 1 : dest(pdst) = 255
                    pdst += 1 : dest(pdst) = 0
                End If
            End If
        End If
    End Sub

#End Region

#End Region

#Region "BAT Projections"

    ''' <summary>
    ''' Builds a projected copy of the image. The transform is fixed except for the
    ''' FwdBATParms(Zoom) entry. Rotation 0 to 3 remaps the unit-square source coordinates before
    ''' sampling, and any other value behaves like 2. Zoom 4 returns the projection unscaled. Other
    ''' zooms rescale it by ScaleM/ScaleD with the Mitchell filter.
    ''' </summary>
    Public Function BATProjection(ByVal Rotation As Integer, ByVal Zoom As Integer) As WELBERIABitmapClass
        ' This evaluates to 3π/8 radians (67.5°) on every call, regardless of Rotation or Zoom.
        Dim angle As Double = (270.0# / 180.0#) * Math.PI / 4.0#
        'Construct the forward BAT transfer matrix
        Dim sina As Double = Math.Sin(angle) : Dim cosa As Double = Math.Cos(angle)
        Dim t11 As Double = FwdBATParms(Zoom).ProjC : Dim t12 As Double = FwdBATParms(Zoom).ProjD
        Dim Uf As Double = (sina * t12 + cosa * t11) * Math.Sqrt(0.7684210526315789) 'denominator
        'Calculate the new image extremities
        Dim eminx As Double = 0.0# : Dim emaxx As Double = 0.0#
        Dim eminy As Double = 0.0# : Dim emaxy As Double = 0.0#
        ' Three corners of the unit square are mapped, and the fourth, the origin, maps to (0, 0),
        ' which seeds the extremes. eminx through emaxy then bound the projected square.
        Dim X As Double = -cosa : Dim Y As Double = t12
        If X < eminx Then eminx = X
        If X > emaxx Then emaxx = X
        If Y < eminy Then eminy = Y
        If Y > emaxy Then emaxy = Y
        X = sina : Y = t11
        If X < eminx Then eminx = X
        If X > emaxx Then emaxx = X
        If Y < eminy Then eminy = Y
        If Y > emaxy Then emaxy = Y
        X = sina + -cosa : Y = t11 + t12
        If X < eminx Then eminx = X
        If X > emaxx Then emaxx = X
        If Y < eminy Then eminy = Y
        If Y > emaxy Then emaxy = Y
        Dim twid As Double = Width : Dim thi As Double = Height
        ' tmp is the longer source side, and reduce_x and reduce_y are each side over it. For a
        ' 200x100 source, tmp = 200, reduce_x = 1 and reduce_y = 0.5.
        Dim tmp As Double = If(twid > thi, twid, thi) : Dim reduce_x As Double = twid / tmp : Dim reduce_y As Double = thi / tmp

        Dim NewWid As Integer
        Dim NewHi As Integer
        ' Output sides are rounded up to a multiple of bdr, and at least one bdr is always added.
        ' With a projected extent of 300 pixels and bdr 4, the width becomes 4 * (75 + 1) = 304.
        Dim bdr As Integer = 4 : If Zoom <= 2 Then bdr = 73
        NewWid = bdr * (Fix(tmp * (emaxx - eminx) / bdr) + 1)
        NewHi = bdr * (Fix(tmp * (emaxy - eminy) / bdr) + 1)
        Dim NewBM As New WELBERIABitmapClass(NewWid, NewHi, PixelFormat.Format32bppArgb)
        If NewBM.BM IsNot Nothing Then
            Dim DestBits(0) As Byte
            If NewBM.LockBits(0, 0, NewWid, NewHi, ImageLockMode.WriteOnly Or ImageLockMode.UserInputBuffer, PixelFormat.Format32bppArgb, DestBits) = 0 Then
                Dim DestMod As Integer = NewBM.LockStride
                Dim SourceBits() As Byte = Me.GetBits(PixelFormat.Format32bppArgb)
                Dim SrcModulo As Integer = zBMPRowModulo(Width, 32)

                For yy As Integer = 0 To NewHi - 1 'Destination coordinates
                    Dim ry As Double = eminy + CDbl(yy) / tmp
                    ' Rows and columns past the projected bounding box are not written.
                    If ry > emaxy Then Continue For
                    For xx As Integer = 0 To NewWid - 1 'Destination coordinates
                        Dim rx As Double = eminx + CDbl(xx + 0.25) / tmp
                        If rx > emaxx Then Continue For
                        'Inverse projection of destination to find the source position
                        Dim img As Double = (FwdBATParms(Zoom).ProjD * rx + FwdBATParms(Zoom).ProjB * ry) / Uf
                        Dim real As Double = (FwdBATParms(Zoom).ProjA * ry - FwdBATParms(Zoom).ProjC * rx) / Uf
                        'Apply rotation
                        Dim temp As Double
                        Select Case Rotation
                            Case 0 'mirror X+Y
                                img = 1.0# - img : real = 1.0# - real
                            Case 1 '270 degrees
                                temp = img : img = real : real = 1.0# - temp
                            Case 2 'do not change
                            Case 3 '90 degrees
                                temp = img : img = 1.0# - real : real = temp
                        End Select

                        ' Only positions that fall inside the source's footprint, scaled by its
                        ' aspect ratio, are sampled, with FillBoundary on. img is converted to
                        ' source pixels, while real stays normalised for BendPlotPoint's row wrap.
                        If img >= 0.0# AndAlso img <= reduce_x AndAlso real >= 0.0# AndAlso real <= reduce_y Then
                            BendPlotPoint(DestBits, xx, yy, DestMod, SourceBits, img / reduce_x * twid, real / reduce_y, SrcModulo, thi, twid, True)
                        End If
                    Next
                Next
                NewBM.UnlockBits()
            End If
            If Zoom = 4 Then Return NewBM
            ' Integer arithmetic: the size is multiplied by ScaleM before the integer division by
            ' ScaleD. If the resize fails, the unscaled projection is returned instead of Nothing.
            NewWid = NewWid * FwdBATParms(Zoom).ScaleM \ FwdBATParms(Zoom).ScaleD
            NewHi = NewHi * FwdBATParms(Zoom).ScaleM \ FwdBATParms(Zoom).ScaleD
            Dim resize As WELBERIABitmapClass = Nothing
            If NewBM.BicubicBCResize(resize, NewWid, NewHi) = 0 Then
                NewBM.Dispose()
                Return resize
            Else
                Return NewBM
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Reverses BATProjection using InvBATParms(Zoom). The source is first resized by ScaleD/ScaleM
    ''' (the inverse ratio) when Zoom is below 4. It is then sampled through the inverse transform
    ''' into a square image and finally rotated with RotateFlip. Me is never modified, because all
    ''' work happens on a clone.
    ''' </summary>
    Public Function InvertBATProjection(ByVal Rotation As Integer, ByVal Zoom As Integer) As WELBERIABitmapClass
        Dim angle As Double = (270.0# / 180.0#) * Math.PI / 4.0#
        'Construct the inverse BAT transfer matrix
        Dim sina As Double = Math.Sin(angle) : Dim cosa As Double = Math.Cos(angle)
        Dim t11 As Double = InvBATParms(Zoom).ProjC : Dim t12 As Double = InvBATParms(Zoom).ProjD
        Dim Uf As Double = Math.Sqrt(0.7684210526315789) 'denominator
        'Find width and height of resized source image needed to be reverse projected
        Dim Fx As Double = InvBATParms(Zoom).Fx : Dim Fy As Double = InvBATParms(Zoom).Fy
        ' Fi reads the same Fy field as Fy. It widens the height used for sizing whenever Fi * thi
        ' exceeds the width.
        Dim Fi As Double = InvBATParms(Zoom).Fy

        Dim SourceBM As WELBERIABitmapClass = Me.Clone
        If Zoom < 4 Then
            Dim swid As Integer = CInt(CDbl(Me.Width) * InvBATParms(Zoom).ScaleD / InvBATParms(Zoom).ScaleM)
            Dim shi As Integer = CInt(CDbl(Me.Height) * InvBATParms(Zoom).ScaleD / InvBATParms(Zoom).ScaleM)
            Dim resize As WELBERIABitmapClass = Nothing
            ' If the pre-scale fails, the clone is disposed and Nothing is returned. On success,
            ' the clone is replaced by the resized copy, which is disposed after sampling.
            If SourceBM.BicubicBCResize(resize, swid, shi) <> 0 Then SourceBM.Dispose() : Return Nothing
            SourceBM.Dispose() : SourceBM = resize : resize = Nothing
        End If
        'find new image size, shrink all the way
        Dim twid As Double = SourceBM.Width : Dim thi As Double = SourceBM.Height
        Dim tmp As Double = If(twid > thi, twid, thi) : Dim sx As Double = twid / tmp : Dim sy As Double = thi / tmp

        'Calculate new image size without skew
        Dim fthi As Double = If(twid < Fi * thi, Fi * thi, twid)
        Dim NewWid As Integer = (thi * sina / Fx + fthi * cosa / Fy) / Uf
        Dim NewHi As Integer = (thi * t11 / Fx + fthi * t12 / Fy) / Uf
        ' The output is forced square. Because of that, the 90° and 270° RotateFlip calls below
        ' leave its size unchanged.
        If NewWid > NewHi Then
            NewHi = NewWid
        ElseIf NewHi > NewWid Then
            NewWid = NewHi
        End If
        Dim NewBM As New WELBERIABitmapClass(NewWid, NewHi, PixelFormat.Format32bppArgb)
        If NewBM.BM IsNot Nothing Then
            Dim DestBits(0) As Byte
            If NewBM.LockBits(0, 0, NewWid, NewHi, ImageLockMode.WriteOnly Or ImageLockMode.UserInputBuffer, PixelFormat.Format32bppArgb, DestBits) = 0 Then
                Dim DestMod As Integer = NewBM.LockStride
                Dim SourceBits() As Byte = SourceBM.GetBits(PixelFormat.Format32bppArgb)
                Dim srcmodulo As Integer = zBMPRowModulo(SourceBM.Width, 32)
                For y As Integer = 0 To NewHi - 1
                    ' Each destination pixel is mapped back into unit-square coordinates scaled by
                    ' the aspect ratios sx and sy, so the accepted ranges are [0, sx] and [0, sy].
                    Dim temp_img As Double = -cosa / Uf + y / tmp
                    For x As Integer = 0 To NewWid - 1
                        Dim temp_real As Double = x / tmp
                        Dim pcx As Double = (sina * temp_real - cosa * temp_img) * Uf
                        Dim pcy As Double = (t12 * temp_img + t11 * temp_real) * Uf
                        If pcx >= 0 AndAlso pcx <= sx AndAlso pcy >= 0 AndAlso pcy <= sy Then
                            BendPlotPoint(DestBits, x, y, DestMod, SourceBits, pcx / sx * twid, pcy / sy, srcmodulo, _
                            thi, twid, True)
                        End If
                    Next
                Next
                NewBM.UnlockBits()
            End If
            DestBits = Nothing
            SourceBM.Dispose()
            ' Here rotation is applied to the finished bitmap, whereas BATProjection remaps
            ' coordinates before sampling. Values other than 0 to 3 leave the image as is.
            Select Case Rotation
                Case 0 'mirror X+Y
                    NewBM.BM.RotateFlip(RotateFlipType.Rotate180FlipNone)
                Case 1 '270 degrees
                    NewBM.BM.RotateFlip(RotateFlipType.Rotate270FlipNone)
                Case 2 'do not change
                Case 3 '90 degrees
                    NewBM.BM.RotateFlip(RotateFlipType.Rotate90FlipNone)
            End Select
            Return NewBM
        Else
            Return Nothing
        End If
    End Function

#End Region

#Region "New Crop"

    ' This function assumes 100% of the region lies within the image boundaries.
    Public Function CopyClip(ByVal x As Integer, ByVal y As Integer, ByVal ClipWidth As Integer, ByVal ClipHeight As Integer) As WELBERIABitmapClass
        ' A non-positive size extends the clip to the image edge, so x = 10 with ClipWidth 0 on a
        ' 100-wide image gives a width of 90.
        If ClipWidth <= 0 Then ClipWidth = zBM.Width - x
        If ClipHeight <= 0 Then ClipHeight = zBM.Height - y
        ' The clip keeps the source pixel format and is wrapped in a new WELBERIABitmapClass
        ' object.
        Return New WELBERIABitmapClass(zBM.Clone(New Rectangle(x, y, ClipWidth, ClipHeight), zBM.PixelFormat))
    End Function

#End Region

#Region "Image Scaling"

    ''' <summary>
    ''' Returns Me itself on an exact size match. If at least as large in both dimensions, it
    ''' crops the top-left corner. Otherwise it tiles enough copies to cover the template, so
    ''' 100x80 against 250x200 tiles 3x3 to 300x240.
    ''' </summary>
    Public Function MatchtoSize(ByVal Template As WELBERIABitmapClass) As WELBERIABitmapClass
        If Template Is Nothing Then Throw New ArgumentNullException("Template")
        ' The exact-match case hands back Me itself, so disposing the result also disposes the
        ' source. The crop and tile paths return new objects.
        If Me.Height = Template.Height And Me.Width = Template.Width Then Return Me
        If Me.Height >= Template.Height And Me.Width >= Template.Width Then Return Me.CopyClip(0, 0, Template.Width, Template.Height)
        ' VB's / operator divides as Double, so Ceiling rounds partial tiles up. A 300x80 image
        ' against a 250x200 template gives 1x3 tiles, producing 300x240, which is then cropped.
        Dim TilesX As Integer = Math.Ceiling(Template.Width / Me.Width)
        Dim TilesY As Integer = Math.Ceiling(Template.Height / Me.Height)
        Dim Result As WELBERIABitmapClass = Nothing
        TileNxNy(Result, TilesX, TilesY)
        ' The recursive call crops the tiled result, which covers the template in both
        ' dimensions.
        Return Result.MatchtoSize(Template)
    End Function

    ''' <summary>
    ''' Pads the image with zero bytes to the next multiple of 4 in each dimension, keeping the
    ''' pixel format. Me is returned unchanged when both sides are already multiples of 4, or if
    ''' copying throws.
    ''' </summary>
    Public Function MakeBMModulo4() As WELBERIABitmapClass
        Dim NewBM As WELBERIABitmapClass
        ' And &H3 is the remainder modulo 4. A 101x50 image has remainders 1 and 2, so it is
        ' padded to 104x52.
        Dim newwid As Integer = Me.Width And &H3
        Dim newhi As Integer = Me.Height And &H3
        If newwid = 0 And newhi = 0 Then
            NewBM = Me
        Else
            newwid = If(newwid > 0, Me.Width + 4 - newwid, Me.Width)
            newhi = If(newhi > 0, Me.Height + 4 - newhi, Me.Height)
            Try
                Dim srcbits() As Byte = Me.GetBits(Me.PixelFormat)
                Dim SrcModulo As Integer = zBMPRowModulo(Me.Width, Me.BPP)
                Dim destmodulo As Integer = zBMPRowModulo(newwid, Me.BPP)
                Dim destbits(0 To newhi * destmodulo - 1) As Byte
                For cv As Integer = 0 To Me.Height - 1
                    ' Copies the row's pixel bytes only, so the new columns stay zero.
                    Array.Copy(srcbits, cv * SrcModulo, destbits, cv * destmodulo, (Me.Width * Me.BPP + 7) \ 8)
                Next
                NewBM = New WELBERIABitmapClass(newwid, newhi, destmodulo, destbits, Me.PixelFormat)
            Catch
                NewBM = Me
            End Try
        End If
        Return NewBM
    End Function


    ''' <summary>
    ''' Averages non-overlapping FastScale x FastScaleY blocks into a 32bpp ARGB target of NewWidth
    ''' x NewHeight, with NewX0 and NewY0 zero-byte margins on each side. It returns -2 for bit
    ''' depths other than 8, 24 or 32, -1 when the factors are below 2 or do not divide the size
    ''' exactly, and 0 on success.
    ''' </summary>
    Public Function ScaleDownPowersofTwo(ByRef Target As WELBERIABitmapClass, _
              ByVal NewWidth As Integer, ByVal NewHeight As Integer, _
              Optional ByVal NewX0 As Integer = 0, Optional ByVal NewY0 As Integer = 0) As Integer
        Dim BPP As Integer = Me.BPP
        If BPP <> 8 And BPP <> 24 And BPP <> 32 Then Return -2
        Try
            Dim wid1 As Integer = Width : Dim ht1 As Integer = Height
            Dim FastScale As Integer = wid1 \ NewWidth
            Dim FastScaleY As Integer = ht1 \ NewHeight
            Dim ScaleSum As Integer = FastScale * FastScaleY
            If FastScale < 2 Or FastScaleY < 2 Then Return -1
            If NewWidth * FastScale <> wid1 OrElse NewHeight * FastScaleY <> ht1 Then Return -1
            ' In VB, And binds tighter than Or, so the bitwise remainder of each side is tested
            ' separately. For example, 256 And (4 - 1) = 0 passes.
            If wid1 And (FastScale - 1) Or ht1 And (FastScaleY - 1) Then Return -1
            Dim SrcBits() As Byte = Me.GetBits(PixelFormat)
            Dim SrcMod As Integer = zBMPRowModulo(wid1, BPP)
            Dim SrcPlaneByteNo As Integer = BPP \ 8
            ' These deltas walk each block in place. After a run of FastScale pixels, SrcXnadd
            ' steps back to the block's left edge and down one row. After FastScaleY rows,
            ' SrcYnadd climbs back to the block's top row and steps right one block.
            Dim SrcXnadd As Integer = -FastScale * SrcPlaneByteNo + SrcMod
            Dim SrcYnadd As Integer = FastScale * SrcPlaneByteNo - FastScaleY * SrcMod
            Dim DestMod As Integer = zBMPRowModulo(NewWidth + 2 * NewX0, 32)
            Dim DestBits(0 To (NewHeight + 2 * NewY0) * DestMod - 1) As Byte
            Dim SumB As Integer
            Dim SumG As Integer
            Dim SumR As Integer
            Dim SumX As Integer
            Dim xx As Integer
            Dim yy As Integer
            Dim pdst As Integer
            Dim pscan As Integer
            For y As Integer = 0 To NewHeight - 1
                pdst = (y + NewY0) * DestMod + NewX0 * 4
                pscan = FastScaleY * y * SrcMod
                For x As Integer = 0 To NewWidth - 1
                    SumB = 0 : SumR = 0 : SumG = 0 : SumX = 0
                    For yy = 0 To FastScaleY - 1
                        For xx = 0 To FastScale - 1
                            SumB += SrcBits(pscan)
                            pscan += 1
                            If SrcPlaneByteNo > 1 Then
                                SumG += SrcBits(pscan)
                                pscan += 1
                                SumR += SrcBits(pscan)
                                pscan += 1
                                If SrcPlaneByteNo > 3 Then
                                    SumX += SrcBits(pscan)
                                    pscan += 1
                                End If
                            End If
                        Next
                        pscan += SrcXnadd
                    Next
                    pscan += SrcYnadd
                    ' Adding half the divisor rounds to the nearest value: a 2x2 block summing 10
                    ' gives (10 + 2) \ 4 = 3.
                    SumB = (SumB + ScaleSum \ 2) \ ScaleSum
                    SumG = (SumG + ScaleSum \ 2) \ ScaleSum
                    SumR = (SumR + ScaleSum \ 2) \ ScaleSum
                    SumX = (SumX + ScaleSum \ 2) \ ScaleSum
                    If SrcPlaneByteNo = 4 Then
                        DestBits(pdst) = SumB
                        pdst += 1
                        DestBits(pdst) = SumG
                        pdst += 1
                        DestBits(pdst) = SumR
                        pdst += 1
                        DestBits(pdst) = SumX
                    ElseIf SrcPlaneByteNo > 1 Then
                        DestBits(pdst) = SumB
                        pdst += 1
                        DestBits(pdst) = SumG
                        pdst += 1
                        DestBits(pdst) = SumR
                        pdst += 1
                        ' A 24bpp source has no alpha, so the result is opaque. For 8bpp, the byte
                        ' is copied into all three colour channels.
                        DestBits(pdst) = &HFF
                    Else
                        DestBits(pdst) = SumB
                        pdst += 1
                        DestBits(pdst) = SumB
                        pdst += 1
                        DestBits(pdst) = SumB
                        pdst += 1
                        DestBits(pdst) = &HFF
                    End If
                    pdst += 1 'Increase by 1 for the X pixel
                Next
            Next
            Target = New WELBERIABitmapClass(NewWidth + 2 * NewX0, NewHeight + 2 * NewY0, DestMod, DestBits, PixelFormat.Format32bppArgb)
            If Target.BM IsNot Nothing Then Return 0 Else Return -1
        Catch
            Throw
        End Try
    End Function

#End Region

#Region "Bilinear Resampling"

    ''' <summary>
    ''' Returns pairs per source index z: at 2z the destination index it feeds, and at 2z+1 its
    ''' weight. Steps are tracked in 16.16 fixed point. FscaleZ returns RESIZE_SCALAR divided by
    ''' ceil(OldZ / NewZ).
    ''' </summary>
    Private Shared Function LINweights(ByVal OldZ As Integer, ByVal NewZ As Integer, ByRef FscaleZ As Integer) As Integer()
        Dim ResizeWt(0 To 2 * OldZ - 1) As Integer
        Dim TruncZ As Integer = OldZ \ NewZ
        If OldZ Mod NewZ <> 0 Then TruncZ += 1
        FscaleZ = RESIZE_SCALAR \ TruncZ
        ' Example with OldZ 4 and NewZ 3: DestInc is 49152. This yields the pairs (0, FscaleZ),
        ' (0, FscaleZ/2), (1, 3/4 FscaleZ) and (2, FscaleZ). The destination index advances
        ' whenever Accum reaches 65536.
        Dim DestInc As Integer = (65536 * NewZ) \ OldZ
        Dim AccumInc As Integer = 0
        Dim Accum As Integer = 0
        For zz As Integer = 0 To OldZ - 1
            Accum += DestInc
            If Accum <= 65536 Then
                ResizeWt(2 * zz) = AccumInc : ResizeWt(2 * zz + 1) = FscaleZ
            Else
                ResizeWt(2 * zz) = AccumInc : ResizeWt(2 * zz + 1) = (FscaleZ * (131072 - Accum)) \ 65536
            End If
            If Accum >= 65536 Then Accum -= 65536 : AccumInc += 1
        Next
        Return ResizeWt
    End Function

    ''' <summary>
    ''' Bartlett-filtered resize. It returns ResampleResize's codes and places the image inside
    ''' NewX0/NewY0 margins.
    ''' </summary>
    Public Function BBilinearResize(ByRef Target As WELBERIABitmapClass, ByVal NewWidth As Integer, ByVal NewHeight As Integer, _
            Optional ByVal NewX0 As Integer = 0, Optional ByVal NewY0 As Integer = 0, Optional ByVal Wraparound As Boolean = False) As Integer
        Return ResampleResize(Target, NewWidth, NewHeight, SamplingFilter.BARTLETT, NewX0, NewY0, Wraparound)
    End Function

    ''' <summary>
    ''' Mitchell-filtered resize, also used by the BAT projections to scale their results.
    ''' </summary>
    Public Function BicubicBCResize(ByRef Target As WELBERIABitmapClass, ByVal NewWidth As Integer, ByVal NewHeight As Integer, _
            Optional ByVal NewX0 As Integer = 0, Optional ByVal NewY0 As Integer = 0, Optional ByVal Wraparound As Boolean = False) As Integer
        Return ResampleResize(Target, NewWidth, NewHeight, SamplingFilter.MITCHELL, NewX0, NewY0, Wraparound)
    End Function

    ''' <summary>
    ''' Resize with the BHWSinc3 filter, taking its support and function from the SamplingFilters
    ''' table.
    ''' </summary>
    Public Function BHWSinc_Resize(ByRef Target As WELBERIABitmapClass, ByVal NewWidth As Integer, ByVal NewHeight As Integer, _
            Optional ByVal NewX0 As Integer = 0, Optional ByVal NewY0 As Integer = 0, Optional ByVal Wraparound As Boolean = False) As Integer
        Return ResampleResize(Target, NewWidth, NewHeight, SamplingFilter.BHWSinc3, NewX0, NewY0, Wraparound)
    End Function

#Region "Weight Determination Functions"

#Region "Filter Functions"

    ''' <summary>
    ''' Takes the value 1 at 0 and 0 at 1, with zero slope at both ends, since the derivative 6t² -
    ''' 6t vanishes there.
    ''' </summary>
    Private Shared Function custom_filter(ByVal t As Double) As Double 'f(t) = 2|t|^3-3|t|^2+1, 0<=|t|<1
        If t < 0 Then t = -t
        If t < 1 Then Return (2.0# * t - 3.0#) * t * t + 1.0#
        Return 0
    End Function

    Private Shared Function box_filter(ByVal t As Double) As Double
        ' The interval is half-open, so a sample exactly halfway between two pixels counts toward
        ' only one of them.
        If t > -0.5 And t <= 0.5 Then Return 1
        Return 0
    End Function

    Private Shared Function triangle_filter(ByVal t As Double) As Double
        If t < 0 Then t = -t
        If t < 1.0# Then Return 1.0# - t
        Return 0
    End Function

    Private Shared Function bell_filter(ByVal t As Double) As Double
        If t < 0 Then t = -t
        If t < 0.5 Then Return (0.75 - (t * t))
        ' Between 0.5 and bell_support, the weight is half the square of the distance left to
        ' bell_support.
        If t < bell_support Then
            t -= bell_support
            Return (0.5 * (t * t))
        End If
        Return 0
    End Function

    ''' <summary>
    ''' The cubic B-spline gives 2/3 at 0 and 1/6 at 1.
    ''' </summary>
    Private Shared Function B_spline_filter(ByVal t As Double) As Double
        If t < 0 Then t = -t
        If t < 1.0# Then
            Dim tt As Double = t * t
            Return (0.5 * tt * t - tt + (2.0# / 3.0#))
        ElseIf t < 2.0# Then
            t = 2.0# - t
            Return (1.0# / 6.0#) * (t * t * t)
        End If
        Return 0.0#
    End Function

    Private Shared Function sinc(ByVal x As Double) As Double
        ' This is the normalised sin(πx)/(πx). The zero test avoids dividing 0 by 0 and returns
        ' the limit 1.
        If x = 0.0# Then Return 1.0#
        x *= Math.PI
        Return (Math.Sin(x) / x)
    End Function

    ''' <summary>
    ''' A ratio of cubic polynomials in x, used by the Pade filters where the Lanczos filters use
    ''' sinc.
    ''' </summary>
    Private Shared Function sincp(ByVal x As Double) As Double
        If x = 0.0# Then Return 1.0#
        Return (1.0# + x * (0.07132 + x * (-2.32274 + x * 0.51196)) / (1.0# + x * (0.93392 + x * (-0.94679 + x * 0.74992))))
    End Function

    Private Shared Function Lanczos3_filter(ByVal t As Double) As Double
        If t < 0 Then t = -t
        If t < 3.0# Then Return (sinc(t) * sinc(t / 3.0#))
        Return 0.0#
    End Function

    Private Shared Function PadeL3_filter(ByVal t As Double) As Double
        If t < 0 Then t = -t
        If t < 3.0# Then Return (sincp(t) * sincp(t / 3.0#))
        Return 0.0#
    End Function

    Private Shared Function Lanczos2_filter(ByVal t As Double) As Double
        If t < 0 Then t = -t
        If t < 2.0# Then Return (sinc(t) * sinc(t / 2.0#))
        Return 0.0#
    End Function

    Private Shared Function PadeL2_filter(ByVal t As Double) As Double
        If t < 0 Then t = -t
        If t < 2.0# Then Return (sincp(t) * sincp(t / 2.0#))
        Return 0.0#
    End Function

    Private Shared Function Bartlett_Filter(ByVal t As Double) As Double
        If t < 0 Then t = -t
        ' The value peaks at 0.5 at t = 0 and reaches zero at t = 2, so its area over [-2, 2] is
        ' 1.
        If t < 2.0# Then Return ((1.0# - t / 2.0#) / 2.0#)
        Return 0.0#
    End Function

    Private Shared Function Mitchell_filter(ByVal t As Double) As Double
        ' Squaring before taking the absolute value gives the same tt. The branches are the
        ' Mitchell-Netravali cubic with B = C = 1/3, which gives 8/9 at 0.
        Dim tt As Double = t * t
        If t < 0 Then t = -t
        If t < 1.0# Then
            t = (7.0# * (t * tt)) - (12.0# * tt) + 16.0# / 3.0#
            Return (t / 6.0#)
        ElseIf t < 2.0# Then
            t = (-7.0# / 3.0# * (t * tt)) + (12.0# * tt) - 20.0# * t + (32.0# / 3.0#)
            Return (t / 6.0#)
        End If
        Return 0.0#
    End Function

#End Region

    ''' <summary>
    ''' Builds a table with one row per destination index. Slot 0's Index holds the count of taps,
    ''' and slots 1 to count hold each source index with its integer weight (the filter value times
    ''' RESIZE_SCALAR, truncated). Taps that truncate to zero are dropped.
    ''' </summary>
    Private Function SampleWeights(ByVal filter As SamplingFilter, ByVal srcxy As Integer, ByVal dstxy As Integer, _
    Optional ByVal WrapAround As Boolean = False) As Sample(,)
        Dim f As ffilter = SamplingFilters(filter).FilterFn
        Dim fwidth As Double = SamplingFilters(filter).Support * 1.0#
        Dim dscale As Double = CDbl(dstxy) / srcxy
        Dim fscale As Double
        ' When shrinking, the filter is stretched by 1/dscale and its height divided by the same
        ' amount, so it averages over more source pixels. For 100 to 50, dscale is 0.5, the
        ' support doubles, and destination 10 centres on source 20.
        If dscale < 1 Then
            fwidth = CDbl(SamplingFilters(filter).Support) / dscale
            fscale = 1.0# / dscale
        Else
            fscale = 1.0#
        End If
        ' The column count covers every integer between Ceiling(center - fwidth) and Floor(center
        ' + fwidth), plus the count slot.
        Dim res(0 To dstxy - 1, 0 To CInt(fwidth * 2.0#) + 1) As Sample
        For n As Integer = 0 To dstxy - 1      'creates precalculations for the size to be stretched to.
            Dim center As Double = n / dscale
            Dim left As Integer = Math.Ceiling(center - fwidth)
            Dim right As Integer = Math.Floor(center + fwidth)
            Dim weightcounter As Integer = 0                            'limits range of applicable pixels to within 2*FWidth
            For y As Integer = left To right
                Dim weight As Double = center - y
                Dim w As Integer = CInt(Fix(RESIZE_SCALAR * If(dscale < 1, f(weight / fscale) / fscale, f(weight)))) 'returns an integer-truncated floated-up Weight
                If w <> 0 Then
                    weightcounter += 1
                    With res(n, weightcounter)
                        .Weight = w
                        If WrapAround Then
                            ' Positions past an edge either wrap or mirror without repeating the
                            ' edge pixel. With srcxy 10, y = -1 maps to 1, y = 10 to 9, and y = 11
                            ' to 8.
                            .Index = (y + srcxy) Mod srcxy
                        ElseIf y < 0 Then
                            .Index = 0 - y ' Mirrors for y<0
                        ElseIf y >= srcxy Then
                            .Index = srcxy - y + (srcxy - 1)   ' Mirrors for y>=srcxy
                        Else
                            .Index = y
                        End If
                    End With
                End If
            Next
            res(n, 0).Index = weightcounter 'set the weight(0).index to indicate the number of entries (except the 1st) in the set
        Next
        Return res
    End Function

#End Region

#Region "Two Pass Resampling"


    ''' <summary>
    ''' Writes one BGRA pixel from fixed-point sums. pn is passed ByVal, so the caller's offset is
    ''' not advanced.
    ''' </summary>
    Private Shared Sub ResizeStoreResult(ByVal PixBits() As Byte, ByVal pn As Integer, ByVal bb As Integer, _
            ByVal gg As Integer, ByVal rr As Integer, ByVal aa As Integer)
        PixBits(pn) = Resize_ReduceToByte(bb) : pn += 1
        PixBits(pn) = Resize_ReduceToByte(gg) : pn += 1
        PixBits(pn) = Resize_ReduceToByte(rr) : pn += 1
        PixBits(pn) = Resize_ReduceToByte(aa)
    End Sub

    ''' <summary>
    ''' Negative sums, which can come from negative filter lobes, clamp to 0. Others round by adding
    ''' RESIZE_HalfVal before the integer division, and anything at or above RESIZE_MaxVal -
    ''' RESIZE_HalfVal saturates to 255.
    ''' </summary>
    Private Shared Function Resize_ReduceToByte(ByVal x As Integer) As Byte
        If x < 0 Then Return 0
        If x < RESIZE_MaxVal - RESIZE_HalfVal Then Return CInt((x + RESIZE_HalfVal) \ RESIZE_DIVISOR)
        Return 255
    End Function

    ''' <summary>
    ''' Resizes in two separable passes into a 32bpp ARGB target with NewX0/NewY0 margins on each
    ''' side. It returns -2 for an unsupported bit depth or negative offsets, -3 if building fails
    ''' or anything throws, and 0 on success.
    ''' </summary>
    Public Function ResampleResize(ByRef Target As WELBERIABitmapClass, ByVal NewWidth As Integer, ByVal NewHeight As Integer, _
            ByVal Filter As SamplingFilter, Optional ByVal NewX0 As Integer = 0, Optional ByVal NewY0 As Integer = 0, _
            Optional ByVal WrapAround As Boolean = False) As Integer
        Dim BPP As Integer = Me.BPP
        If BPP <> 8 And BPP <> 24 And BPP <> 32 Then Return -2
        If NewX0 < 0 Or NewY0 < 0 Then Return -2
        Try
            Dim SourceWidth As Integer = Width : Dim SourceHeight As Integer = Height
            Dim SrcBits() As Byte = Me.GetBits(PixelFormat)
            Dim SrcMod As Integer = zBMPRowModulo(SourceWidth, BPP)
            Dim DestMod As Integer = zBMPRowModulo(NewWidth + 2 * NewX0, 32)
            Dim SrcPlaneByteNo As Integer = BPP \ 8 : Dim DestBits(0 To (NewHeight + 2 * NewY0) * DestMod - 1) As Byte
            Dim SourceHbinXref(,) As Sample = SampleWeights(Filter, SourceWidth, NewWidth, WrapAround)
            ' When both source and target are square with equal sides, the horizontal table is
            ' reused for the vertical pass.
            Dim SourceVbinYref(,) As Sample = If(SourceWidth = SourceHeight And NewWidth = NewHeight, SourceHbinXref, SampleWeights(Filter, SourceHeight, NewHeight, WrapAround))
            Dim MaAccumPx(0 To SourceHeight - 1) As ARGBW
            Dim pacx As Integer 'offset in the address of the Accumulator array of Pxs per vertical line
            Dim BSum As Integer : Dim GSum As Integer : Dim RSum As Integer : Dim XSum As Integer
            ' The work is column by column. For each destination column x, every source row is
            ' filtered horizontally into MaAccumPx, then that column is filtered vertically and
            ' written top to bottom. The horizontal pass is therefore repeated once per
            ' destination column.
            For x As Integer = 0 To NewWidth - 1
                Dim pscan As Integer = 0
                For yy As Integer = 0 To SourceHeight - 1
                    BSum = 0 : GSum = 0 : RSum = 0 : XSum = 0
                    For weightcounter As Integer = SourceHbinXref(x, 0).Index To 1 Step -1
                        pacx = pscan + SourceHbinXref(x, weightcounter).Index * SrcPlaneByteNo
                        Dim iweight As Integer = SourceHbinXref(x, weightcounter).Weight
                        BSum += iweight * SrcBits(pacx)
                        ' Continue For moves to the next tap, skipping the channels that a
                        ' shallower pixel format does not have.
                        If SrcPlaneByteNo <= 1 Then
                            Continue For
                        Else
                            pacx += 1
                            GSum += iweight * SrcBits(pacx)
                            pacx += 1
                            RSum += iweight * SrcBits(pacx)
                            If SrcPlaneByteNo <= 3 Then
                                Continue For
                            Else
                                pacx += 1
                                XSum += iweight * SrcBits(pacx)
                            End If
                        End If
                    Next
                    ' The accumulators keep the full fixed-point horizontal sums, and the rounding
                    ' to bytes happens only after the vertical pass.
                    With MaAccumPx(yy)
                        .B = BSum : .G = GSum : .R = RSum : .A = XSum
                    End With
                    pscan += SrcMod
                Next
                Dim pdx As Integer = (NewY0 * DestMod) + ((x + NewX0) * 4)
                For NewY As Integer = 0 To NewHeight - 1
                    BSum = 0 : GSum = 0 : RSum = 0 : XSum = 0
                    For weightcounter As Integer = SourceVbinYref(NewY, 0).Index To 1 Step -1
                        Dim iweight As Integer = SourceVbinYref(NewY, weightcounter).Weight
                        With MaAccumPx(SourceVbinYref(NewY, weightcounter).Index)
                            BSum += iweight * .B
                            If SrcPlaneByteNo <= 1 Then
                                Continue For
                            Else
                                GSum += iweight * .G
                                RSum += iweight * .R
                                If SrcPlaneByteNo <= 3 Then
                                    Continue For
                                Else
                                    XSum += iweight * .A
                                End If
                            End If
                        End With
                    Next
                    If SrcPlaneByteNo > 3 Then
                        ResizeStoreResult(DestBits, pdx, BSum, GSum, RSum, XSum)
                    ElseIf SrcPlaneByteNo > 1 Then
                        ' RESIZE_MaxVal always saturates to 255 in Resize_ReduceToByte, so 24bpp
                        ' and 8bpp results come out opaque. For 8bpp, the single channel is copied
                        ' to blue, green and red.
                        ResizeStoreResult(DestBits, pdx, BSum, GSum, RSum, RESIZE_MaxVal)
                    Else
                        ResizeStoreResult(DestBits, pdx, BSum, BSum, BSum, RESIZE_MaxVal)
                    End If
                    ' Advancing by the destination stride moves down one row within the same
                    ' column.
                    pdx += DestMod
                Next
            Next
            Target = New WELBERIABitmapClass(NewWidth + 2 * NewX0, NewHeight + 2 * NewY0, DestMod, DestBits, PixelFormat.Format32bppArgb)
            Return If(Target.BM IsNot Nothing, 0, -3)
        Catch
        End Try
        Return -3
    End Function

#End Region

#End Region

End Class
