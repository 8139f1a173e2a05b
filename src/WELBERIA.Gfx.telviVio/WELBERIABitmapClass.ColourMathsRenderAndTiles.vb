' Colour arithmetic, rendering and tiling for the bitmap held in zBM. Shared helpers do
' per-channel colour correction, alpha blending and unblending, night-colour estimation, luma, HSV
' and gamma conversion. RenderToBitmap, RenderToImage and RenderToBitmapPreClear clamp a source
' clip with zValidateClip and pass it to Render, which turns the option flags into a destination
' rectangle, saves the Graphics state, draws and restores it. The tiling members build a larger
' bitmap either by copying raw rows from GetBits or by drawing zBM through a Graphics, and the
' texture array packers lock this bitmap, copy tile rows into the locked buffer and unlock it.
' Results are reported as 0 for success and a negative code for failure, with exceptions caught
' rather than thrown.
#Region "Option Statements"
Option Explicit On
Option Strict On
#End Region

#Region "Imports"
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
#End Region

Partial Public Class WELBERIABitmapClass
    Implements System.IDisposable

#Region "Night Color Helpers"
    ''' <summary>
    ''' Each colour channel is multiplied by a factor that is linear in that channel, c * (F0 + F1 *
    ''' c), so F1 bends the curve; alpha passes through. With RF0 = 1.2 and RF1 = -0.001, red 200
    ''' becomes 200 * (1.2 - 0.2) = 200.
    ''' </summary>
    Private Shared Function ColorCorrectF(ByVal a As Single, ByVal r As Single, ByVal g As Single, ByVal b As Single, ByVal cconv As NightColorConversion) As ColorF
        Return New ColorF(a, r * (cconv.RF0 + cconv.RF1 * r), g * (cconv.GF0 + cconv.GF1 * g), b * (cconv.BF0 + cconv.BF1 * b))
    End Function 'ColorCorrectF
    ''' <summary>
    ''' Only the detail's alpha, rescaled from 0..255 to 0..1, weights the mix, and the result keeps
    ''' the background's alpha. Background red 100 under detail red 200 at alpha 128 gives af 0.502
    ''' and red about 150.2.
    ''' </summary>
    Private Shared Function AlphaBlendF(ByVal bg As ColorF, ByVal detail As ColorF) As ColorF
        Dim af As Single = detail.A / 255.0F
        Return New ColorF(bg.A, bg.R * (1 - af) + detail.R * af, bg.G * (1 - af) + detail.G * af, bg.B * (1 - af) + detail.B * af)
    End Function
    ''' <summary>
    ''' Inverts AlphaBlendF when only the blended result and the ground are known: it finds the
    ''' smallest ink alpha that can explain how far each channel moved from the ground, then solves
    ''' for the ink colour. A zero blended alpha, or no channel differing from the ground, yields
    ''' fully transparent black.
    ''' </summary>
    Private Shared Function AlphaUnblend(ByVal BlendedColor As ColorF, ByVal GroundColor As ColorF) As ColorF
        Dim r, g As Single
        If BlendedColor.A > 0.0F Then
            ' estimate the ink alpha from the largest channel deviation from the ground
            If BlendedColor.R > GroundColor.R Then
                ' Moving up toward 255 needs at least this fraction of the way from the ground to
                ' white; the lower branch measures the fraction of the way down to black, and it
                ' is only taken when the ground channel exceeds the blended one, so its divisor is
                ' above zero.
                r = (BlendedColor.R - GroundColor.R) / (255.0F - GroundColor.R)
            ElseIf BlendedColor.R < GroundColor.R Then
                r = (GroundColor.R - BlendedColor.R) / GroundColor.R
            Else : r = 0.0F
            End If
            If BlendedColor.G > GroundColor.G Then
                g = (BlendedColor.G - GroundColor.G) / (255.0F - GroundColor.G)
            ElseIf BlendedColor.G < GroundColor.G Then
                g = (GroundColor.G - BlendedColor.G) / GroundColor.G
            Else : g = 0.0F
            End If
            ' The largest of the three per-channel fractions is the alpha kept, since any smaller
            ' alpha could not reach that channel's value.
            If g > r Then r = g
            If BlendedColor.B > GroundColor.B Then
                g = (BlendedColor.B - GroundColor.B) / (255.0F - GroundColor.B)
            ElseIf BlendedColor.B < GroundColor.B Then
                g = (GroundColor.B - BlendedColor.B) / GroundColor.B
            Else : g = 0.0F
            End If
            If g > r Then r = g
            If r > 0.0F Then
                ' quantize alpha to the nearest 1/15th
                r = CSng(Int(15.0R * (r + 0.03137254901960784R)) / 15.0R)
                ' Flooring after the small upward bias can give 0 for a small alpha: 0.02 gives
                ' Int(15 * 0.0514) = 0, which falls through to the transparent result.
                If r > 1.0F Then r = 1.0F
            End If
            ' Each ink channel is solved from blended = ground * (1 - a) + ink * a and clamped to
            ' 0..255. Ground red 200 with blended red 100 gives raw alpha 0.5, quantized to 7/15;
            ' ink red = (100 - 200 * 8/15) / (7/15), about -14.3, clamped to 0, and the output
            ' alpha is about 119.
            If r > 0.0F Then
                Dim ir As Single = (BlendedColor.R - GroundColor.R * (1.0F - r)) / r
                Dim ig As Single = (BlendedColor.G - GroundColor.G * (1.0F - r)) / r
                Dim ib As Single = (BlendedColor.B - GroundColor.B * (1.0F - r)) / r
                If ir < 0.0F Then ir = 0.0F Else If ir > 255.0F Then ir = 255.0F
                If ig < 0.0F Then ig = 0.0F Else If ig > 255.0F Then ig = 255.0F
                If ib < 0.0F Then ib = 0.0F Else If ib > 255.0F Then ib = 255.0F
                Return New ColorF(255.0F * r, ir, ig, ib)
            End If ' alpha
        End If ' BlendedColor.A > 0.0F
        Return New ColorF(0.0F, 0.0F, 0.0F, 0.0F)
    End Function 'AlphaUnblend


    ''' <summary>
    ''' Finds the lowest and highest channels, then picks one of two shapes: when the branch for the
    ''' observed ordering tests red or green as the minimum and three times it is below twice blue,
    ''' red and green take that minimum and blue is a multiple of it; otherwise red and green are
    ''' two thirds of blue. Input 200, 180, 100 has red highest and blue lowest, so the result is
    ''' 133.3, 133.3, 100.
    ''' </summary>
    Private Shared Function EstimatedNightColor(ByVal a As Single, ByVal r As Single, ByVal g As Single, ByVal b As Single, ByVal MaxBlue As Integer) As ColorF
        Dim Rngl, Rngh As Single
        Rngl = r
        Rngh = r
        ' Because both bounds start at red, the Else If only needs to test the low bound when the
        ' value did not raise the high bound.
        If g > Rngh Then Rngh = g Else If g < Rngl Then Rngl = g
        If b > Rngh Then Rngh = b Else If b < Rngl Then Rngl = b

        If Rngh = r Then
            If Rngl = g Then
                If 3.0F * g < 2.0F * b Then
                    EstimatedNightColor = New ColorF(a, g, g, CSng(bell_support * g))
                Else : EstimatedNightColor = New ColorF(a, CSng(0.6666666666666666R * b), CSng(0.6666666666666666R * b), b)
                End If ' 3.0F * g < 2.0F * b
            Else
                EstimatedNightColor = New ColorF(a, CSng(0.6666666666666666R * b), CSng(0.6666666666666666R * b), b)
            End If ' Rngl = g
        ElseIf Rngh = g Then
            If Rngl = r Then
                If 3.0F * r < 2.0F * b Then
                    EstimatedNightColor = New ColorF(a, r, r, CSng(bell_support * r))
                Else : EstimatedNightColor = New ColorF(a, CSng(0.6666666666666666R * b), CSng(0.6666666666666666R * b), b)
                End If ' 3.0F * r < 2.0F * b
            Else
                EstimatedNightColor = New ColorF(a, CSng(0.6666666666666666R * b), CSng(0.6666666666666666R * b), b)
            End If ' Rngl = r
        Else ' Rngh = b
            If Rngl = r Then
                If 3.0F * r < 2.0F * b Then
                    EstimatedNightColor = New ColorF(a, r, r, CSng(bell_support * r))
                Else : EstimatedNightColor = New ColorF(a, CSng(0.6666666666666666R * b), CSng(0.6666666666666666R * b), b)
                End If ' 3.0F * r < 2.0F * b
            Else
                ' Blue is highest and green is lowest here; for 100, 80, 150 the test 240 < 300
                ' holds, so red and green become 80.
                If 3.0F * g < 2.0F * b Then
                    EstimatedNightColor = New ColorF(a, g, g, CSng(bell_support * g))
                Else : EstimatedNightColor = New ColorF(a, CSng(0.6666666666666666R * b), CSng(0.6666666666666666R * b), b)
                End If ' 3.0F * g < 2.0F * b
            End If ' Rngl = r
        End If ' Rngh = r

        ' limit blue to MaxBlue, reducing red and green by 2/3 of the excess
        If EstimatedNightColor.B > MaxBlue Then
            ' With MaxBlue 120 and an estimated blue of 150, bdiff is 30, so blue drops to 120 and
            ' red and green each drop by 20.
            Dim bdiff As Single = EstimatedNightColor.B - MaxBlue
            EstimatedNightColor = New ColorF(a, CSng(EstimatedNightColor.R - 0.6666666666666666R * bdiff), CSng(EstimatedNightColor.G - 0.6666666666666666R * bdiff), EstimatedNightColor.B - bdiff)
        End If

    End Function ' EstimatedNightColor
    Private Shared Function Clamp255(ByVal v As Single) As Single
        If v < 0.0F Then Return 0.0F Else If v > 255.0F Then Return 255.0F Else Return v
    End Function
    ''' <summary>
    ''' Scores how close a colour is to the two-thirds-of-blue grey that EstimatedNightColor falls
    ''' back to, using the red-green distance from (2b/3, 2b/3). The distance is divided by a span
    ''' that shrinks as blue rises toward cconv.B, capped at 1, and mapped through 1 - d^0.4, so an
    ''' exact match scores 1 and anything at or past the span scores 0.
    ''' </summary>
    Private Shared Function SelectionSmooth(ByVal r As Single, ByVal g As Single, ByVal b As Single,
                                            ByRef cconv As NightColorConversion) As Single
        Dim Dist As Single = CSng(Math.Sqrt((r - 0.6666666666666666R * b) * (r - 0.6666666666666666R * b) + (g - 0.6666666666666666R * b) * (g - 0.6666666666666666R * b)))
        ' With cconv.B of 247 the span is 255 at blue 0 and 8 at blue 247; a span of zero or less
        ' makes the score 0.
        Dim Span As Single = CSng(255.0R - 247.0R / cconv.B * b)
        If Span > 0.0F Then
            Dist /= Span
            If Dist > 1.0F Then Dist = 1.0F
            Return CSng(1.0R - Math.Pow(Dist, 0.4R))
        Else : Return 0.0F
        End If
    End Function ' SelectionSmooth
    ''' <summary>
    ''' Mixes c1 toward c2 by a and rounds with Math.Round's default round-half-to-even, so 10 and
    ''' 20 at a = 0.25 give 12.5, which becomes 12. CByte throws OverflowException when the mixed
    ''' value falls outside 0..255.
    ''' </summary>
    Private Shared Function aLerp(ByVal c1 As Single, ByVal c2 As Single, ByVal a As Single) As Byte
        Return CByte(Math.Round(CDbl(c1 * (1.0F - a) + c2 * a)))
    End Function ' Lerp


#End Region

#Region "DumpPixels"

    ''' <summary>
    ''' Writes one CSV line per pixel, in buffer row order, as red, green, blue, reading the bytes
    ''' in reverse because the buffer stores them blue first. Each row starts at row times the row
    ''' modulo, so padding at row ends is skipped, and with four bytes per pixel the fourth byte is
    ''' stepped over.
    ''' </summary>
    Public Sub DumpPixels(ByVal CSVFilePath As String)
        Dim row, cell, col, crmap, rw, rh As Integer
        Dim bypp As Integer
        Dim bpix() As Byte

        rw = Me.Width
        rh = Me.Height
        bpix = Me.GetBits(Me.PixelFormat)
        crmap = zBMPRowModulo(rw, Me.BPP)
        bypp = BytesPerPixel(Me.PixelFormat)

        Using sw As New StreamWriter(CSVFilePath)
            For row = 0 To rh - 1
                col = row * crmap
                For cell = 0 To rw - 1
                    sw.WriteLine(String.Format("{0},{1},{2}", bpix(col + 2), bpix(col + 1), bpix(col)))
                    col += 3
                    If bypp = 4 Then col += 1
                Next ' cell
            Next ' row
        End Using '  sw 
    End Sub


#End Region

#Region "Color Conversion Utilities"

#Region "RGBtoLuma"
    ''' <summary>
    ''' The three weights sum to 65536, so white maps to 255 exactly; the integer division
    ''' truncates, so pure red 255 gives 19595 * 255 / 65536 = 76.24, returned as 76. Masking keeps
    ''' each channel to its low byte.
    ''' </summary>
    Public Shared Function RGBtoLuma(ByVal r As Integer, ByVal g As Integer, ByVal b As Integer) As Integer
        ' ITU-R BT.601 luma weights in 16.16 fixed point
        Return CInt((19595 * (r And &HFF) + 38470 * (g And &HFF) + 7471 * (b And &HFF)) \ 65536)
    End Function 'RGBtoLuma

    ''' <summary>
    ''' Same weights without masking or truncation, so inputs outside 0..255 pass through
    ''' proportionally and 255, 255, 255 gives 255.0.
    ''' </summary>
    Public Shared Function RGBtoLuma(ByVal r As Single, ByVal g As Single, ByVal b As Single) As Single
        Return (19595.0F * r + 38470.0F * g + 7471.0F * b) / 65536.0F
    End Function 'RGBtoLuma
#End Region

#Region "RGBtoHSV, HSVtoRGB"

    ''' <summary>
    ''' Hue is built in units of Delta and scaled by 60 / Delta at the end; S and V are left at MaxC
    ''' when MaxC is zero. For 255, 128, 0 the scaled inputs are 1, 0.502, 0, so Delta is 1, S and V
    ''' are 1, and H = 0.502 * 60, about 30.1.
    ''' </summary>
    Public Shared Function RGBtoHSV(ByVal r As Single, ByVal g As Single, ByVal b As Single) As HSV
        ' input range:
        '      float r, g, b in [  0,255 ]
        r /= 255.0F
        g /= 255.0F
        b /= 255.0F
        Dim MaxC, MinC, Delta, H As Single
        MaxC = r
        If g > MaxC Then MaxC = g
        If b > MaxC Then MaxC = b
        MinC = r
        If g < MinC Then MinC = g
        If b < MinC Then MinC = b
        Delta = MaxC - MinC
        Dim S As Single = MaxC
        Dim V As Single = MaxC
        If MaxC > 0.0F Then S = Delta / MaxC
        H = HSV_UNDEFINED
        If S > 0.0F Then ' else color is achromatic, hue = NaN
            If r = MaxC Then
                H = g - b
                ' Adding 6 * Delta before the 60 / Delta scaling adds 360 degrees, so 1, 0, 0.5
                ' gives H = -0.5 + 6 = 5.5, which scales to 330.
                If H < 0.0F Then H += 6.0F * Delta
            ElseIf g = MaxC Then
                H = b - r + 2.0F * Delta
            ElseIf b = MaxC Then
                H = r - g + 4.0F * Delta
            End If
            H *= 60.0F / Delta
        End If ' S
        Return New HSV(H, S, V)
    End Function ' RGBtoHSV
    ' output range:
    '      float     h in [  0,360 ]
    ' and  float s, v in [  0,  1 ]

    Public Shared Function HSVtoRGB(ByVal h As Single, ByVal s As Single, ByVal v As Single) As RGB
        ' Zero saturation yields grey at level v, whether the hue is NaN, as RGBtoHSV returns
        ' for greys, or a real number.
        If s = 0.0F Then 'achromatic (grey)
            If Single.IsNaN(h) Then
                Return New RGB(CInt(255.0F * v), CInt(255.0F * v), CInt(255.0F * v))
            Else
                Return New RGB(CInt(255.0F * v), CInt(255.0F * v), CInt(255.0F * v))
            End If
        End If
        Dim sector, p, q, t As Single
        Dim red, green, blue As Single
        ' The Mod keeps a hue of 360 or more inside one turn, and division by 60 gives a position
        ' from 0 up to but below 6 whose whole part names the sector.
        h = CSng((h Mod 360.0R) / 60.0R) ' sector 0 to 5
        sector = CSng(Math.Floor(h))
        ' q and t are reused: t first holds the fractional saturation, then becomes the rising
        ' ramp, and q becomes the falling ramp v + p - t. For h 30, s 1, v 1: sector 0, p 0, t 0.5
        ' and q 0.5, so case 0 returns 255, 128, 0, since CInt rounds 127.5 to even.
        q = s
        t = q * (h - sector)
        p = v * (1.0F - q)
        t = v * (1.0F - q + t)
        q = v + p - t
        Select Case sector
            Case 0
                red = v : green = t : blue = p
            Case 1
                red = q : green = v : blue = p
            Case 2
                red = p : green = v : blue = t
            Case 3
                red = p : green = q : blue = v
            Case 4
                red = t : green = p : blue = v
            Case 5
                red = v : green = p : blue = q
        End Select

        Return New RGB(CInt(255.0F * red), CInt(255.0F * green), CInt(255.0F * blue))
    End Function ' HSVtoRGB
    ' input range:
    '      float     h in [  0,360]
    '      float s, v in [ 0, 1 ]

#End Region

#Region "Gamma to Linear, linear to Gamma"

#Region "ToG1"

    ''' <summary>
    ''' Gamma to linear conversion is the value Gamma22toGamma1 returns for the byte.
    ''' </summary>
    Public Shared Function ToG1(ByVal c As Byte) As Single
        ' Gamma to Linear
        Return Gamma22toGamma1(c)
    End Function 'ToG1

#End Region

#Region "ToG2"

    Public Shared Function ToG2(ByVal f As Single) As Byte
        ' Linear to Gamma
        Dim i As Integer
        ' Negative input maps to 0 and input above 0.99914 maps to 255; in between a cubic gives a
        ' starting index, f * (-1 + f * (182 + f * 74)), which is 54 for f = 0.5 and 255 for f =
        ' 1.
        If f < 0.0F Then Return 0 Else If f > 0.99914 Then Return &HFF Else i = CInt(Fix(f * (-1.0F + f * (182.0F + f * 74.0F))))


        ' The search only moves upward from the guess, stopping at the first index whose
        ' Gamma1toGamma22 value is at least f, or at 255.
        While i < &HFF AndAlso f > Gamma1toGamma22(i) : i += 1 : End While
        Return CByte(i)
    End Function 'ToG2
#End Region

#End Region

#End Region

#Region "Clr"
    ''' <summary>
    ''' Clears to white through the overload below.
    ''' </summary>
    Public Function Clr() As Integer
        Return Clr(Color.White)
    End Function ' Clr()

    ''' <summary>
    ''' Fills the whole bitmap with Paper using a Graphics from Me.Graphics(), which the Using block
    ''' disposes; the result is 0 whenever no exception is raised.
    ''' </summary>
    Public Function Clr(ByVal Paper As Color) As Integer
        Using gr As Graphics = Me.Graphics()
            gr.Clear(Paper)
        End Using
        Return 0
    End Function ' Clr(p)

#End Region


#Region "RenderToBitmap  subs"
    ''' <summary>
    ''' The destination is cleared first, so transparent source pixels show Paper. All four clips of
    ''' -1 clamp to 0 in zValidateClip, and the equal left and right edges then reset to the full
    ''' width, so the whole source is drawn.
    ''' </summary>
    Public Function RenderToBitmapPreClear(ByVal DestBM As WELBERIABitmapClass, ByVal Paper As Color, Optional ByVal RenderOptions As IMG_RENDEROPTIONS = IMG_RENDEROPTIONS.ASIS) As Integer
        If DestBM Is Nothing Then Throw New System.ArgumentNullException("DestBM")
        DestBM.Clr(Paper)
        Return RenderToBitmap(DestBM, RenderOptions, -1, -1, -1, -1)
    End Function

    ''' <summary>
    ''' The whole destination bitmap is the target area and the clip picks the source rectangle; on
    ''' a 200 by 100 source, clips 10, 20, 110, 70 give a 100 by 50 source area. With the default
    ''' ASIS option Render draws at the source size. The result is -1 when no Graphics is obtained.
    ''' </summary>
    Public Function RenderToBitmap(ByVal DestBM As WELBERIABitmapClass, Optional ByVal RenderOptions As IMG_RENDEROPTIONS = IMG_RENDEROPTIONS.ASIS, _
         Optional ByVal ClipLeft As Integer = -1, Optional ByVal ClipTop As Integer = -1, Optional ByVal ClipRight As Integer = -1, Optional ByVal ClipBottom As Integer = -1) As Integer
        If DestBM Is Nothing Then Throw New System.ArgumentNullException("DestBM")
        Dim Result As Integer = -1
        Dim Gfx As Graphics = DestBM.Graphics()
        If Gfx IsNot Nothing Then
            Dim w, h As Integer
            zValidateClip(ClipLeft, ClipTop, ClipRight, ClipBottom, 0, 0, Me.Width, Me.Height, w, h)
            Result = Render(Gfx, 0, 0, DestBM.Width, DestBM.Height, ClipLeft, ClipTop, w, h, RenderOptions)
            Gfx.Dispose()
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Same as RenderToBitmap for a plain Image; Graphics.FromImage throws for an indexed pixel
    ''' format, and that exception is not caught here.
    ''' </summary>
    Public Function RenderToImage(ByVal DestImage As Image, Optional ByVal RenderOptions As IMG_RENDEROPTIONS = IMG_RENDEROPTIONS.ASIS, _
         Optional ByVal ClipLeft As Integer = -1, Optional ByVal ClipTop As Integer = -1, Optional ByVal ClipRight As Integer = -1, Optional ByVal ClipBottom As Integer = -1) As Integer
        If DestImage Is Nothing Then Throw New System.ArgumentNullException("DestImage")
        Dim Result As Integer = -1
        Dim Gfx As Graphics = System.Drawing.Graphics.FromImage(DestImage)
        If Gfx IsNot Nothing Then
            Dim w, h As Integer
            zValidateClip(ClipLeft, ClipTop, ClipRight, ClipBottom, 0, 0, Me.Width, Me.Height, w, h)
            Result = Render(Gfx, 0, 0, DestImage.Width, DestImage.Height, ClipLeft, ClipTop, w, h, RenderOptions)
            Gfx.Dispose()
        End If
        Return Result
    End Function

#End Region

#Region "Render"
    ''' <summary>
    ''' Works out the destination rectangle from the option flags, then draws zBM once, or many
    ''' times when tiling, with bicubic interpolation and half-pixel offset. The Graphics state is
    ''' saved before these settings and restored after drawing, so the caller's interpolation,
    ''' offset and clip come back unchanged.
    ''' </summary>
    Public Function Render(ByVal Gfx As Graphics, _
     ByVal dstX As Integer, ByVal dstY As Integer, ByVal dstWidth As Integer, ByVal dstHeight As Integer, _
     ByVal SrcX As Integer, ByVal SrcY As Integer, ByVal srcWidth As Integer, ByVal srcHeight As Integer, ByVal RenderOptions As IMG_RENDEROPTIONS) As Integer
        If Gfx Is Nothing Then Throw New System.ArgumentNullException("Gfx")
        Try
            Dim wscale, hscale As Integer
            Dim xd, yd, wd, hd, xs, ys, ws, hs, wsc, hsc As Integer
            Dim rxi, ryi As Integer
            Dim xi, yi As Integer
            Dim saveState As System.Drawing.Drawing2D.GraphicsState

            xd = dstX : yd = dstY
            wd = dstWidth : hd = dstHeight
            xs = SrcX : ys = SrcY
            ws = srcWidth : hs = srcHeight

            If RenderOptions = IMG_RENDEROPTIONS.ASIS Then
                ' ASIS ignores the destination size and draws at source size from the destination
                ' origin.
                wd = ws : hd = hs
            ElseIf zFSet(CInt(RenderOptions), CInt(IMG_RENDEROPTIONS.STRETCH)) Then
                ' The drawn size starts as the full destination and each scaling mode narrows it.
                wsc = wd : hsc = hd
                Select Case zMaskF(CInt(RenderOptions), CInt(IMG_RENDEROPTIONS.RENDERSCALING))
                    Case CInt(IMG_RENDEROPTIONS.SCALEFORCEAR)
                    Case CInt(IMG_RENDEROPTIONS.KEEPASPECT)
                        zBestFit(wsc, hsc, wd, hd, ws, hs, False)
                    Case IMG_RENDEROPTIONS.INTSCALE, IMG_RENDEROPTIONS.SCALEBISECT
                        ' Each axis is scaled on its own: enlarging uses a whole multiple,
                        ' shrinking a whole divisor. Source width 100 into 350 gives scale 3 and
                        ' width 300; source 350 into 100 gives divisor 3 and width 33.
                        If wd > ws Then
                            wscale = wd \ ws
                            If wscale = 0 Then wscale = 1
                            wsc = ws * wscale
                            If wsc > wd Then wsc = wd
                        ElseIf ws > wd Then
                            wscale = ws \ wd
                            If wscale = 0 Then wscale = 1
                            wsc = wd \ wscale
                        End If

                        If hd > hs Then
                            hscale = hd \ hs
                            If hscale = 0 Then hscale = 1
                            hsc = hs * hscale
                            If hsc > hd Then hsc = hd
                        ElseIf hs > hd Then
                            hscale = hs \ hd
                            If hscale = 0 Then hscale = 1
                            hsc = hd \ hscale
                        End If
                End Select
                ' Centring shifts the origin by half the unused space, so a 300 wide image in 350
                ' starts 25 pixels in.
                If zFSet(CInt(RenderOptions), CInt(IMG_RENDEROPTIONS.CENTRE)) Then
                    xd += (wd - wsc) \ 2
                    yd += (hd - hsc) \ 2
                End If
                wd = wsc : hd = hsc
            ElseIf zFSet(CInt(RenderOptions), CInt(IMG_RENDEROPTIONS.CENTRE)) AndAlso Not zFSet(CInt(RenderOptions), CInt(IMG_RENDEROPTIONS.TILE)) Then
                ' Centring at native size without stretch; a source larger than the destination
                ' gives a negative offset, so the middle part lands in view.
                xd += (wd - ws) \ 2
                yd += (hd - hs) \ 2
                wd = ws : hd = hs
            End If

            With Gfx
                saveState = Gfx.Save
                Gfx.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
                Gfx.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.Half
                If zFSet(CInt(RenderOptions), CInt(IMG_RENDEROPTIONS.TILE)) Then
                    '   tiling, clipped to the destination rectangle until Restore
                    .SetClip(New Rectangle(xd, yd, wd, hd), Drawing2D.CombineMode.Intersect)
                    '     compute the offset (rxi, ryi) of the tile grid relative to the destination rectangle
                    If zFSet(CInt(RenderOptions), CInt(IMG_RENDEROPTIONS.CENTRE)) Then
                        If ws <= wd Then
                            ' For a centred tile, the leftover space is halved and turned into the
                            ' source offset of the first partial cell. Width 250 with tile 100: 75
                            ' Mod 100 is 75, so rxi is 25, the first cell shows 75 pixels, and
                            ' whole cells start at 75 and 175, centring one tile.
                            rxi = ((wd - ws) \ 2) Mod ws
                            If rxi > 0 Then rxi = ws - rxi
                        Else
                            rxi = (ws - wd) \ 2
                        End If
                        If hs <= hd Then
                            ryi = ((hd - hs) \ 2) Mod hs
                            If ryi > 0 Then ryi = hs - ryi
                        Else
                            ryi = (hs - hd) \ 2
                        End If
                    Else
                        ' Without centring the grid is aligned to multiples of the tile size in
                        ' Graphics coordinates; xd 130 with tile 100 gives rxi 30, so the next
                        ' whole cell starts at x 200.
                        rxi = xd Mod ws
                        ryi = yd Mod hs
                    End If
                    ' When one tile covers the whole destination, a single draw from offset (rxi,
                    ' ryi) fills it.
                    If ws >= wd And hs >= hd Then
                        ' the source (tile) rectangle is wider than the destination and taller
                        ' draw only 1 matrix cell that is clipped exactly to the destination rectangle
                        .DrawImage(zBM, New RectangleF(xd, yd, wd, hd), New RectangleF(rxi, ryi, wd, hd), GraphicsUnit.Pixel)
                    Else
                        '   If the top left source matrix cell is not aligned with the destination rectangle,
                        '   render the partial cells separately
                        '   first draw the top left cell part
                        If rxi <> 0 And ryi <> 0 Then .DrawImage(zBM, New RectangleF(xd, yd, ws - rxi, hs - ryi), New RectangleF(rxi, ryi, ws - rxi, hs - ryi), GraphicsUnit.Pixel)
                        '   partial cells along the top edge
                        If ryi <> 0 Then
                            If rxi = 0 Then
                                ' Loops run up to and including xd + wd; the clip set above
                                ' cuts the last cells at the destination rectangle.
                                For xi = xd To xd + wd Step ws
                                    .DrawImage(zBM, New RectangleF(xi, yd, ws, hs - ryi), New RectangleF(0, ryi, ws, hs - ryi), GraphicsUnit.Pixel)
                                Next xi
                            Else
                                For xi = xd + ws - rxi To xd + wd Step ws
                                    .DrawImage(zBM, New RectangleF(xi, yd, ws, hs - ryi), New RectangleF(0, ryi, ws, hs - ryi), GraphicsUnit.Pixel)
                                Next xi
                            End If
                        End If
                        '   Same for the left edge
                        If rxi <> 0 Then
                            If ryi = 0 Then
                                For yi = yd To yd + hd Step hs
                                    .DrawImage(zBM, New RectangleF(xd, yi, ws - rxi, hs), New RectangleF(rxi, 0, ws - rxi, hs), GraphicsUnit.Pixel)
                                Next yi
                            Else
                                For yi = yd + hs - ryi To yd + hd Step hs
                                    .DrawImage(zBM, New RectangleF(xd, yi, ws - rxi, hs), New RectangleF(rxi, 0, ws - rxi, hs), GraphicsUnit.Pixel)
                                Next yi
                            End If
                        End If
                        ' rxi and ryi change here from source offsets into destination offsets of
                        ' the first whole cell, so xd 130 with rxi 30 places whole cells from x
                        ' 200.
                        If rxi <> 0 Then rxi = ws - rxi
                        If ryi <> 0 Then ryi = hs - ryi
                        '   draw the whole cells
                        For xi = xd + rxi To xd + wd Step ws
                            For yi = yd + ryi To yd + hd Step hs
                                .DrawImage(zBM, New RectangleF(xi, yi, ws, hs), New RectangleF(0, 0, ws, hs), GraphicsUnit.Pixel)
                            Next yi
                        Next xi
                    End If
                Else
                    .DrawImage(zBM, New RectangleF(xd, yd, wd, hd), New RectangleF(xs, ys, ws, hs), GraphicsUnit.Pixel)
                End If

                Gfx.Restore(saveState)
            End With
            Return 0
        Catch
        End Try
        ' Any exception from the arithmetic or drawing lands here, such as DivideByZeroException
        ' from a zero source width in the integer divisions or Mod.
        Return -1
    End Function

    ''' <summary>
    ''' Fits content cw by ch inside dw by dh keeping its aspect; every branch uses the smaller of
    ''' the two scales and gives the limiting axis the full destination size. Content 400 by 300 in
    ''' 200 by 200 gives scales 0.5 and 0.667, so w 200 and h 150. IntScale floors each scale to a
    ''' whole number of at least 1.
    ''' </summary>
    Private Shared Sub zBestFit(ByRef w As Integer, ByRef h As Integer, ByVal dw As Integer, ByVal dh As Integer, _
     ByVal cw As Integer, ByVal ch As Integer, ByVal IntScale As Boolean)
        Dim xscale As Single = CSng(CDbl(dw) / cw)
        Dim yscale As Single = CSng(CDbl(dh) / ch)
        If IntScale Then
            xscale = Int(xscale) : If xscale < 1.0F Then xscale = 1.0F
            yscale = Int(yscale) : If yscale < 1.0F Then yscale = 1.0F
        End If

        If xscale >= 1.0F And yscale >= 1.0F Or xscale < 1.0F And yscale < 1.0F Then
            If xscale >= yscale Then
                w = CInt(cw * yscale) : h = dh
            Else : w = dw : h = CInt(ch * xscale)
            End If
        ElseIf xscale >= 1.0F And yscale < 1.0F Then
            w = CInt(cw * yscale) : h = dh
        Else : w = dw : h = CInt(ch * xscale)
        End If

    End Sub

    ''' <summary>
    ''' Clamps each edge into the area, resets an axis to the full area when its two edges coincide,
    ''' swaps reversed edges and returns the size. Left -1 and right 500 on a 200 wide area clamp to
    ''' 0 and 200, for a width of 200.
    ''' </summary>
    Private Shared Sub zValidateClip(ByRef ClipLeft As Integer, ByRef ClipTop As Integer, ByRef ClipRight As Integer, ByRef ClipBottom As Integer, _
     ByVal AreaLeft As Integer, ByVal AreaTop As Integer, ByVal AreaRight As Integer, ByVal AreaBottom As Integer, _
     ByRef ClipWidth As Integer, ByRef ClipHeight As Integer)
        If ClipLeft < AreaLeft Then ClipLeft = AreaLeft Else If ClipLeft > AreaRight Then ClipLeft = AreaRight
        If ClipTop < AreaTop Then ClipTop = AreaTop Else If ClipTop > AreaBottom Then ClipTop = AreaBottom
        If ClipRight < AreaLeft Then ClipRight = AreaLeft Else If ClipRight > AreaRight Then ClipRight = AreaRight
        If ClipBottom < AreaTop Then ClipBottom = AreaTop Else If ClipBottom > AreaBottom Then ClipBottom = AreaBottom
        If ClipLeft = ClipRight Then ClipLeft = AreaLeft : ClipRight = AreaRight
        If ClipTop = ClipBottom Then ClipTop = AreaTop : ClipBottom = AreaBottom
        Dim tmp As Integer
        If ClipRight < ClipLeft Then tmp = ClipLeft : ClipLeft = ClipRight : ClipRight = tmp
        If ClipBottom < ClipTop Then tmp = ClipTop : ClipTop = ClipBottom : ClipBottom = tmp
        ClipWidth = ClipRight - ClipLeft : ClipHeight = ClipBottom - ClipTop
    End Sub

    ''' <summary>
    ''' True only when every requested bit is set: flags 5 with request 4 is true, with request 6
    ''' false.
    ''' </summary>
    Private Shared Function zFSet(ByVal FlagGroup As Integer, ByVal ReqFlags As Integer) As Boolean
        Return (FlagGroup And ReqFlags) = ReqFlags
    End Function ' zFSet(FlagGroup, ReqFlags)

    ''' <summary>
    ''' Keeps just the bits inside the mask, so a multi-bit field such as the scaling mode can be
    ''' compared for equality.
    ''' </summary>
    Private Shared Function zMaskF(ByVal FlagGroup As Integer, ByVal ReqFlags As Integer) As Integer
        Return CInt(FlagGroup And ReqFlags)
    End Function ' zMaskF(FlagGroup, ReqFlags)

#End Region

#Region "Tile subs"
    Public Function Tile4(ByRef Target As WELBERIABitmapClass) As Integer
        Return TileNxNy(Target, 2, 2)
    End Function
    ''' <summary>
    ''' Copies pixel bytes directly rather than drawing: each source row is written nX times side by
    ''' side, then the first band of h rows is duplicated downward nY - 1 times. Counts below 1
    ''' become 1. On failure, including a constructed bitmap without BM, Target is set back to Me
    ''' and -3 is returned.
    ''' </summary>
    Public Function TileNxNy(ByRef Target As WELBERIABitmapClass, ByVal nX As Integer, ByVal nY As Integer) As Integer
        If nX < 1 Then nX = 1
        If nY < 1 Then nY = 1
        Dim w, h As Integer
        w = Me.Width
        h = Me.Height

        Try
            Dim Src As Byte() = Me.GetBits(Me.PixelFormat)
            Dim SrcRM As Integer = Me.zBMPRowModulo(w, Me.BitsPerPixel(Me.PixelFormat))
            Dim TgtRM As Integer = Me.zBMPRowModulo(w * nX, Me.BitsPerPixel(Me.PixelFormat))
            ' Copies use the unpadded row length so the copies abut; at 24 bits and width 3 this
            ' is 9 bytes, placed at 0 and 9 in each target row when nX is 2.
            Dim RowBytes As Integer = w * Me.BitsPerPixel(Me.PixelFormat) \ 8 'a source row without its padding

            Dim Tgt(TgtRM * h * nY - 1) As Byte
            Dim srcix As Integer = 0
            Dim tgtix As Integer = 0
            Dim r As Integer
            Dim c As Integer
            For r = 0 To h - 1
                For c = 0 To nX - 1
                    System.Array.Copy(Src, srcix, Tgt, tgtix + c * RowBytes, RowBytes)
                Next c
                srcix += SrcRM
                tgtix += TgtRM
            Next r
            tgtix = 0
            For r = 1 To nY - 1
                ' Each pass copies the band just written into the next band, and the two ranges
                ' only touch, so band k always comes from band k - 1.
                System.Array.Copy(Tgt, tgtix, Tgt, tgtix + (h * TgtRM), h * TgtRM)
                tgtix += h * TgtRM
            Next r
            Target = New WELBERIABitmapClass(w * nX, h * nY, TgtRM, Tgt, Me.PixelFormat)
            If Target.BM IsNot Nothing Then Return 0
        Catch
        End Try
        Target = Me
        Return -3
    End Function

    Public Function Tile4A(ByRef Target As WELBERIABitmapClass) As Integer
        Return TileNxNyA(Target, 2, 2)
    End Function
    ''' <summary>
    ''' Draws zBM into a new bitmap twice the size; both loops run for 0 and the size, giving the
    ''' four quadrants.
    ''' </summary>
    Public Function Tile4B(ByRef Target As WELBERIABitmapClass) As Integer
        Dim I, J As Integer
        Dim gfx As Graphics
        Dim w As Integer = Me.Width
        Dim h As Integer = Me.Height
        Try
            Target = New WELBERIABitmapClass(2 * w, 2 * h, Me.PixelFormat)
            If Target.BM IsNot Nothing Then
                gfx = Target.Graphics()
                For I = 0 To h Step h
                    For J = 0 To w Step w
                        gfx.DrawImage(zBM, New RectangleF(J, I, w, h), New RectangleF(0, 0, w, h), GraphicsUnit.Pixel)
                    Next J
                Next I
                gfx.Dispose()
            End If
            Return 0
        Catch
        End Try
        Target = Nothing
        Return -1
    End Function

    ''' <summary>
    ''' Counts below 2 are raised to 2, and the loops run nY rows by nX columns of draws. On an
    ''' exception Target is set to Nothing and -1 is returned.
    ''' </summary>
    Public Function TileNxNyA(ByRef Target As WELBERIABitmapClass, ByVal nX As Integer, ByVal nY As Integer) As Integer
        If nX < 2 Then nX = 2
        If nY < 2 Then nY = 2
        Dim I, J As Integer
        Dim gfx As Graphics
        Dim w As Integer = Me.Width
        Dim h As Integer = Me.Height
        Try
            Target = New WELBERIABitmapClass(nX * w, nY * h, Me.PixelFormat)
            If Target.BM IsNot Nothing Then
                gfx = Target.Graphics()
                For I = 0 To h * (nY - 1) Step h
                    For J = 0 To w * (nX - 1) Step w
                        gfx.DrawImage(zBM, New Rectangle(J, I, w, h), New Rectangle(0, 0, w, h), GraphicsUnit.Pixel)
                    Next J
                Next I
                gfx.Dispose()
            End If
            Return 0
        Catch
        End Try
        Target = Nothing
        Return -1
    End Function


#End Region

#Region "3D Texture Array Packing"

    ''' <summary>
    ''' creates a texture array by tiling the bitmaps into a single bitmap of square tiles and frames for any gutter
    ''' </summary>
    ''' <param name="Tiles">enumerable set of bitmaps that are all square of the same size</param>
    ''' <param name="TexSize">the resulting tile texture size (px)</param>
    ''' <param name="Gutter">frame surrounding the tiles to prevent inter-tile bleeding on MipMapping when the textures are indexed</param>
    ''' <returns>0 on success, -3 if error</returns>
    ''' <remarks>24 bit bitmaps without translucency are most likely to render consistently on GFX cards.</remarks>
    Public Function TileFlatArray(ByVal Tiles As IEnumerable(Of WELBERIABitmapClass), ByVal TexSize As Integer, ByVal Gutter As Integer) As Integer
        If Tiles Is Nothing Then Throw New ArgumentNullException("Tiles")
        Try

            Dim tmp(0) As Byte
            ' tmp is passed to LockBits with a user buffer and the tile rows are then written into
            ' it at offsets from LockStride; UnlockBits is called on both the success path and in
            ' the Catch.
            Dim result As Integer = Me.LockBits(0, 0, Me.Width, Me.Height, ImageLockMode.WriteOnly Or ImageLockMode.UserInputBuffer, PixelFormat.Format24bppRgb, tmp)
            If result = 0 Then
                Dim stride As Integer = Me.LockStride()
                Dim srmin As Integer
                Dim scmin As Integer
                ' srmin is the x pixel and scmin the y pixel of the current cell; both start at
                ' Gutter, so each tile has gutter space on its left and top.
                srmin = Gutter
                scmin = Gutter
                For Each tileBm As WELBERIABitmapClass In Tiles
                    Dim b() As Byte = tileBm.GetBits(PixelFormat.Format24bppRgb)
                    Dim zRM As Integer = zBMPRowModulo(tileBm.Width, 24)
                    For r = 0 To tileBm.Height - 1
                        ' Only tileBm.Width * 3 bytes are copied per row, leaving the source's row
                        ' padding behind.
                        Array.Copy(b, r * zRM, tmp, (scmin + r) * stride + srmin * 3, tileBm.Width * 3)
                    Next
                    b = Nothing
                    ' Cells step by TexSize + Gutter and wrap where a cell would cross Width;
                    ' Width 1034, TexSize 256, Gutter 2 puts four tiles per row at x = 2,
                    ' 260, 518, 776.
                    srmin += (TexSize + Gutter)
                    If srmin + TexSize > Width Then
                        srmin = Gutter
                        scmin += (TexSize + Gutter)
                    End If
                Next
                Me.UnlockBits()
            Else
                Return -3
            End If
            tmp = Nothing
            Return 0
        Catch
            Me.UnlockBits()
            Return -3
        End Try

    End Function 'TileFlatArray


    ''' <summary>
    ''' creates a texture array by tiling the bitmaps into a single bitmap of square tiles and frames for any gutter
    ''' </summary>
    ''' <param name="Tiles">enumerable set of bitmaps that are all square of the same size</param>
    ''' <param name="TexSize">the resulting tile texture size (px)</param>
    ''' <returns>0 on success, -3 if error</returns>
    ''' <remarks>tiles, no gutters. This is for alpha channels, layout bitmaps. Alpha channeled bitmaps do not blend well, can have blank gutters.</remarks>
    Public Function TileBATArray(ByVal Tiles As IEnumerable(Of WELBERIABitmapClass), ByVal TexSize As Integer, ByVal Layout() As Byte) As Integer
        ' for Layout: zero: skip the tile position; otherwise place the next bitmap
        ' Me.PixelFormat should be 32 bit ARGB or Alpha only
        If Tiles Is Nothing Then Throw New ArgumentNullException("Tiles")
        ' Layout holds one entry per cell in row-major order; a zero entry skips that cell, any
        ' other value takes the next bitmap.
        If Layout Is Nothing Then Throw New ArgumentNullException("Layout")
        Try

            Dim tmp(0) As Byte
            Dim result As Integer = Me.LockBits(0, 0, Me.Width, Me.Height, ImageLockMode.WriteOnly Or ImageLockMode.UserInputBuffer, PixelFormat.Format32bppArgb, tmp)
            If result = 0 Then
                Dim stride As Integer = Me.LockStride()
                Dim srmin As Integer
                Dim scmin As Integer
                srmin = 0
                scmin = 0
                Dim ix As Integer = 0
                For Each tileBm As WELBERIABitmapClass In Tiles
                    ' Zero entries are skipped before each tile is placed. With Width 512, TexSize
                    ' 256 and Layout 1, 0, 1, the first tile goes to (0, 0), entry 1 moves past x
                    ' 256 and wraps, and the second tile lands at (0, 256). Running past the end
                    ' of Layout raises IndexOutOfRangeException, which the Catch turns into -3.
                    While Layout(ix) = 0
                        srmin += TexSize
                        If srmin + TexSize > Width Then
                            srmin = 0
                            scmin += TexSize
                        End If
                        ix += 1
                    End While
                    Dim b() As Byte = tileBm.GetBits(PixelFormat.Format32bppArgb)
                    Dim zRM As Integer = zBMPRowModulo(tileBm.Width, 32)
                    For r = 0 To tileBm.Height - 1
                        ' Whole row modulo lengths are copied, with no gutter between cells.
                        Array.Copy(b, r * zRM, tmp, (scmin + r) * stride + srmin * 4, zRM)
                    Next
                    b = Nothing
                    srmin += TexSize
                    If srmin + TexSize > Width Then
                        srmin = 0
                        scmin += TexSize
                    End If
                    ' The placed tile also uses up one Layout entry, keeping ix in step with the
                    ' cell position.
                    ix += 1
                Next
                Me.UnlockBits()
            Else
                Return -3
            End If
            tmp = Nothing
            Return 0
        Catch
            Me.UnlockBits()
            Return -3
        End Try
    End Function 'TileBATArray

#End Region

End Class ' WELBERIABitmapClass
