' Per-pixel channel and colour operations on the bitmap wrapper: pulling one channel into a gray
' 24bpp image, merging and splitting colour and alpha, compositing over a fixed background,
' testing and setting values, tinting, random block fills, and table- or parameter-driven colour
' correction. Most methods follow one pattern. GetBits returns the pixels in a requested format,
' and nested row and pixel loops use zBMPRowModulo as the byte offset between rows. A new instance
' is then built from the output array with that offset and format. When anything inside their Try
' fails, these methods return Me, so a result equal to Me means no new image was made.
' GoochRecolor and RandomDXTColorFill change this bitmap through LockBits and UnlockBits.
' SplitColourAndAlpha and MakeAlphaMap return 0 or -3 and hand out bitmaps through ByRef
' arguments.
Imports System.Drawing
Imports System.Drawing.Imaging

Partial Public Class WELBERIABitmapClass
  Implements IDisposable

  '  >>>> GENERAL

#Region "ColorUtilities"

  ' ----- A U X I L I A R Y -----

#End Region


  ' ***** OTHER *****

#Region "SplitRedAndBlueChannels"

  ''' <summary>
  ''' Builds a 24bpp image from three images of equal size: byte 0 of each output pixel comes from
  ''' AlphaB, byte 1 from this image and byte 2 from AlphaR. Null or mismatched arguments throw
  ''' before the Try, so only failures during copying fall back to returning Me.
  ''' </summary>
  Public Function MergeWithRB(ByVal AlphaR As WELBERIABitmapClass, ByVal AlphaB As WELBERIABitmapClass) As WELBERIABitmapClass
    If (AlphaR Is Nothing) Then Throw New ArgumentNullException("AlphaR")
    If (AlphaB Is Nothing) Then Throw New ArgumentNullException("AlphaB")

    Dim _target As WELBERIABitmapClass

    Dim _w As Integer = Width
    Dim _h As Integer = Height

    If (_w <> AlphaR.Width Or _h <> AlphaR.Height) Then Throw New ArgumentException("Size mismatch", "AlphaR")
    If (_w <> AlphaB.Width Or _h <> AlphaB.Height) Then Throw New ArgumentException("Size mismatch", "AlphaB")

    Try

      ' ----- B A C K G R O U N D   I M A G E S -----

      Dim _b() As Byte = AlphaB.GetBits(PixelFormat.Format24bppRgb)
      Dim _g() As Byte = GetBits(PixelFormat.Format24bppRgb)
      Dim _r() As Byte = AlphaR.GetBits(PixelFormat.Format24bppRgb)

      ' The output is as long as this image's 24bpp buffer, so padding bytes at the end of each
      ' row stay 0.
      Dim _canv(UBound(_g)) As Byte

      ' All three buffers are 24bpp with the same width, so one row offset and one read index x1
      ' serve all of them.
      Dim _mod As Integer = zBMPRowModulo(_w, 24)

      Dim x, x1, x3, y As Integer

      For y = 0 To _h - 1
        x3 = y * _mod
        x1 = y * _mod
        For x = 0 To _w - 1
          ' Only the pixel's first byte (at x1) is read from each source, and x1 steps 3 per
          ' pixel; for a gray source all three bytes are equal, so any of them gives the same
          ' value.
          _canv(x3) = _b(x1)
          x3 += 1
          _canv(x3) = _g(x1)
          x3 += 1
          _canv(x3) = _r(x1)
          x3 += 1

          x1 += 3
        Next x
      Next y

      _target = New WELBERIABitmapClass(_w, _h, _mod, _canv, PixelFormat.Format24bppRgb)

    Catch
      _target = Me
    End Try

    Return _target

  End Function

#End Region

#Region "AlphaFromChannels"

  Public Function AlphaFromA() As WELBERIABitmapClass
    Return AlphaFromComponent(3)
  End Function

  Public Function AlphaFromA(ByVal AutoEnhance As Boolean) As WELBERIABitmapClass
    Return AlphaFromComponent(3, AutoEnhance)
  End Function


  Public Function AlphaFromR() As WELBERIABitmapClass
    Return AlphaFromComponent(2)
  End Function

  Public Function AlphaFromR(ByVal AutoEnhance As Boolean) As WELBERIABitmapClass
    Return AlphaFromComponent(2, AutoEnhance)
  End Function



  Public Function AlphaFromG() As WELBERIABitmapClass
    Return AlphaFromComponent(1)
  End Function

  Public Function AlphaFromG(ByVal AutoEnhance As Boolean) As WELBERIABitmapClass
    Return AlphaFromComponent(1, AutoEnhance)
  End Function


  Public Function AlphaFromB() As WELBERIABitmapClass
    Return AlphaFromComponent(0)
  End Function

  Public Function AlphaFromB(ByVal AutoEnhance As Boolean) As WELBERIABitmapClass
    Return AlphaFromComponent(0, AutoEnhance)
  End Function


  ' 32bppARGB
  ' 0 -> blue
  ' 1 -> green
  ' 2 -> red
  ' 3 -> transparency information

  Private Function AlphaFromComponent(ByVal Component As Integer, Optional ByVal AutoEnhance As Boolean = False) As WELBERIABitmapClass
    ' Copies one byte of every 32bpp pixel into all three bytes of a 24bpp pixel, giving a gray
    ' image. Component is the byte offset inside the pixel, passed as 3, 2, 1 or 0 by the
    ' AlphaFromA/R/G/B wrappers; with AutoEnhance the value first passes through Enhance.
    Dim _target As WELBERIABitmapClass

    Try

      Dim xx As Integer = Width
      Dim yy As Integer = Height

      Dim _bIn() As Byte = GetBits(PixelFormat.Format32bppArgb)

      Dim _modIn As Integer = zBMPRowModulo(xx, 32)
      Dim _modOut As Integer = zBMPRowModulo(xx, 24)

      Dim _out(yy * _modOut - 1) As Byte

      Dim x, x2, x4, y As Integer
      Dim _alpha As Byte

      For y = 0 To yy - 1
        ' x2 starts at the chosen byte of the row's first pixel and steps 4 per pixel, while x
        ' steps 3 through the output row.
        x2 = y * _modIn + Component
        x = y * _modOut
        For x4 = 0 To xx - 1

          ' alpha information
          _alpha = _bIn(x2)
          If (AutoEnhance) Then _alpha = Enhance(_alpha)

          ' alpha component
          _out(x) = _alpha
          x += 1

          ' alpha component
          _out(x) = _alpha
          x += 1

          ' alpha component
          _out(x) = _alpha
          x += 1


          x2 += 4
        Next x4
      Next y

      _target = New WELBERIABitmapClass(xx, yy, _modOut, _out, PixelFormat.Format24bppRgb)

    Catch
      _target = Me
    End Try

    Return _target
  End Function


  ''' <summary>
  ''' Squares the value and rescales it as 255*v*v\65535, which darkens mid tones: 128 gives
  ''' 4177920\65535 = 63, 64 gives 15 and 255 gives 253. The Byte argument widens to Int32, so the
  ''' product of up to 16,581,375 does not overflow.
  ''' </summary>
  Private Shared Function Enhance(ByVal v As Int32) As Byte
    Return CByte(255 * v * v \ 65535)
  End Function

  ' old code which is still used for XML settings in REDIT
  Public Function AlphaFromGforREDIT() As WELBERIABitmapClass
    ' Same gray extraction as AlphaFromG, except for one case: a pixel whose bytes 0, 1 and 2 are
    ' exactly 32, 64 and 32 becomes 255 in all three output bytes.
    Dim _target As WELBERIABitmapClass

    Try

      Dim xx As Integer = Width
      Dim yy As Integer = Height

      Dim _bIn() As Byte = GetBits(PixelFormat.Format32bppArgb)

      Dim _modIn As Integer = zBMPRowModulo(xx, 32)
      Dim _modOut As Integer = zBMPRowModulo(xx, 24)

      Dim _out(yy * _modOut - 1) As Byte

      Dim x, x2, x4, y As Integer
      Dim _green As Byte

      For y = 0 To yy - 1

        x = y * _modOut
        ' x2 points at byte 1 of the pixel, so x2 - 1 and x2 + 1 are bytes 0 and 2 of the same
        ' pixel.
        x2 = y * _modIn + 1

        For x4 = 0 To xx - 1

          If _bIn(x2) = 64 AndAlso _bIn(x2 - 1) = 32 AndAlso _bIn(x2 + 1) = 32 Then
            _out(x) = 255
            x += 1
            _out(x) = 255
            x += 1
            _out(x) = 255
            x += 1
          Else
            _green = _bIn(x2)

            _out(x) = _green
            x += 1

            _out(x) = _green
            x += 1

            _out(x) = _green
            x += 1
          End If

          x2 += 4

        Next x4
      Next y

      _target = New WELBERIABitmapClass(xx, yy, _modOut, _out, PixelFormat.Format24bppRgb)

    Catch
      _target = Me
    End Try

    Return _target
  End Function

#End Region

#Region "SplitColourAndAlpha"

  ''' <summary>
  ''' Splits a 32bpp image into a 24bpp colour image and a 24bpp gray image that holds alpha in all
  ''' three bytes, both handed back through the ByRef arguments. Returns 0 on success and -3 when a
  ''' result has no BM or the Try fails; after an exception, BitmapC may already be assigned while
  ''' BitmapA is not.
  ''' </summary>
  Public Function SplitColourAndAlpha(ByRef BitmapC As WELBERIABitmapClass, ByRef BitmapA As WELBERIABitmapClass) As Integer

    Dim iRes As Integer

    Try

      Dim iWidth As Integer = Width
      Dim iHeight As Integer = Height

      ' Any other format is treated as fully opaque: the image itself becomes the colour part, a
      ' new white 24bpp image becomes the alpha part, and the result is 0.
      If Not (PixelFormat = PixelFormat.Format32bppArgb) Then

        BitmapC = Me

        BitmapA = New WELBERIABitmapClass(Width, Height, PixelFormat.Format24bppRgb)
        BitmapA.Clr(Color.White)

        Return 0

      End If

      Dim iDataIn() As Byte = GetBits(PixelFormat.Format32bppArgb)

      Dim iBMP_ModIn As Integer = zBMPRowModulo(iWidth, 32)
      Dim iBMP_ModOut As Integer = zBMPRowModulo(iWidth, 24)

      Dim iDataOut(iHeight * iBMP_ModOut - 1) As Byte
      Dim iDataOutA(iHeight * iBMP_ModOut - 1) As Byte

      Dim iPlIn, iPlInX, iPlOut, y As Integer

      Dim bAlpha As Byte

      For y = 0 To iHeight - 1

        iPlInX = y * iBMP_ModIn
        iPlOut = y * iBMP_ModOut

        For iPlIn = 0 To iWidth - 1

          ' image [current layer]
          iDataOut(iPlOut) = iDataIn(iPlInX)
          iPlInX += 1 : iPlOut += 1

          iDataOut(iPlOut) = iDataIn(iPlInX)
          iPlInX += 1 : iPlOut += 1

          iDataOut(iPlOut) = iDataIn(iPlInX)
          iPlInX += 1

          ' image [transparency information]
          iPlOut -= 2
          ' iPlOut advanced only twice for the three colour bytes, so the iPlOut -= 2 before this
          ' line has rewound it to the pixel's first output byte. The alpha byte is then written
          ' to the same three offsets in the second buffer, which leaves iPlOut at the next pixel.
          bAlpha = iDataIn(iPlInX)
          iPlInX += 1

          iDataOutA(iPlOut) = bAlpha
          iPlOut += 1

          iDataOutA(iPlOut) = bAlpha
          iPlOut += 1

          iDataOutA(iPlOut) = bAlpha
          iPlOut += 1

        Next iPlIn

      Next y


      BitmapC = New WELBERIABitmapClass(iWidth, iHeight, iBMP_ModOut, iDataOut, PixelFormat.Format24bppRgb)
      BitmapA = New WELBERIABitmapClass(iWidth, iHeight, iBMP_ModOut, iDataOutA, PixelFormat.Format24bppRgb)


      ' Both results are checked; if either BM is Nothing, the result is -3.
      If (BitmapC.BM IsNot Nothing And BitmapA.BM IsNot Nothing) Then

        Return 0

      Else

        Return -3

      End If

    Catch
      iRes = -3
    End Try

    Return iRes

  End Function

#End Region

#Region "AlphaBlendTransparency"

  ''' <summary>
  ''' Merges BitmapAA into this image with MergeAlpha, then composites the merged image. If the
  ''' compositing fails, the merged image is returned, not this one; exceptions from MergeAlpha are
  ''' not caught here.
  ''' </summary>
  Public Function AlphaBlendTransparencyBlue(BitmapAA As WELBERIABitmapClass) As WELBERIABitmapClass
    Return MergeAlpha(BitmapAA).AlphaBlendTransparencyBlue()
  End Function

  Public Function AlphaBlendTransparencyBlue() As WELBERIABitmapClass
    Dim _target As WELBERIABitmapClass

    Try

      Dim xx As Integer = Width
      Dim yy As Integer = Height

      Dim _b() As Byte = GetBits(PixelFormat.Format32bppArgb)

      Dim _mod As Integer = zBMPRowModulo(xx, 32)

      Dim _canv(yy * _mod - 1) As Byte

      Dim x, y As Integer
      Dim x1, x4 As Integer
      Dim _blue, _green, _red, _alpha As Int32

      For y = 0 To yy - 1
        x1 = y * _mod
        x4 = y * _mod
        For x = 0 To xx - 1

          _blue = _b(x1) : x1 += 1
          _green = _b(x1) : x1 += 1
          _red = _b(x1) : x1 += 1
          _alpha = _b(x1) : x1 += 1

          ' Composites each pixel over a fixed background of B=255, G=192, R=192 as (c*a +
          ' bg*(255-a) + 128) \ 255, where +128 rounds to nearest. Example: a=0 gives
          ' (255*255+128)\255 = 255 and (192*255+128)\255 = 192, the background itself; a=255 with
          ' c=100 gives (25500+128)\255 = 100. The largest sum, 255*255+128, still yields 255, so
          ' CByte stays in range.
          _canv(x4) = CByte(((_blue * _alpha) + (255 * (255 - _alpha)) + 128) \ 255) : x4 += 1
          _canv(x4) = CByte(((_green * _alpha) + (192 * (255 - _alpha)) + 128) \ 255) : x4 += 1
          _canv(x4) = CByte(((_red * _alpha) + (192 * (255 - _alpha)) + 128) \ 255) : x4 += 1
          ' Alpha has been used up by the blend, so the result is fully opaque.
          _canv(x4) = 255 : x4 += 1
        Next x
      Next y

      _target = New WELBERIABitmapClass(xx, yy, _mod, _canv, PixelFormat.Format32bppArgb)

    Catch
      _target = Me
    End Try

    Return _target

  End Function


#End Region

#Region "SetOrTest RGBAlpha"

  Public Function IsZeroRGB() As Boolean
    Return IsValueRGB(0)
  End Function

  Public Function IsOneRGB() As Boolean
    Return IsValueRGB(255)
  End Function

  ''' <summary>
  ''' Compares the first 3*width bytes of each 24bpp row with value and stops at the first mismatch;
  ''' bytes past 3*width in a row are not checked. A zero width or height returns True, and with no
  ''' Try, a GetBits failure propagates.
  ''' </summary>
  Public Function IsValueRGB(ByVal value As Byte) As Boolean
    Dim _w As Integer = Width
    Dim _h As Integer = Height

    Dim _b() As Byte = GetBits(PixelFormat.Format24bppRgb)

    Dim _mod As Integer = zBMPRowModulo(_w, 24)

    Dim x, x1, y As Integer
    For y = 0 To _h - 1
      x1 = y * _mod
      For x = 0 To 3 * _w - 1
        If Not _b(x1) = value Then
          Return False
        End If
        x1 += 1
      Next x
    Next y

    Return True
  End Function

  Public Function SetAllAlpha(ByVal AVal As Byte) As WELBERIABitmapClass
    Dim _target As WELBERIABitmapClass

    Try

      Dim _w As Integer = Width
      Dim _h As Integer = Height

      Dim _b() As Byte = GetBits(PixelFormat.Format32bppArgb)

      Dim _mod As Integer = zBMPRowModulo(_w, 32)

      Dim x, x1, y As Integer
      For y = 0 To _h - 1
        ' x1 starts at byte 3 of each pixel, the alpha byte, and steps 4, so only alpha is
        ' overwritten before the buffer is wrapped in a new instance.
        x1 = y * _mod + 3
        For x = 0 To _w - 1
          _b(x1) = AVal
          x1 += 4
        Next x
      Next y

      _target = New WELBERIABitmapClass(_w, _h, _mod, _b, PixelFormat.Format32bppArgb)

    Catch
      _target = Me
    End Try

    Return _target
  End Function

  ''' <summary>
  ''' Builds a 24bpp mask in which pixels whose three bytes all equal value stay 0 (the new array's
  ''' default) and all others become 255 in every byte. Returns 0 when Target has a BM and -3
  ''' otherwise; with no Try, exceptions propagate.
  ''' </summary>
  Public Function MakeAlphaMap(ByRef Target As WELBERIABitmapClass, ByVal value As Byte) As Integer
    Dim _w As Integer = Width
    Dim _h As Integer = Height

    Dim _b() As Byte = GetBits(PixelFormat.Format24bppRgb)

    Dim _aMap(UBound(_b)) As Byte

    Dim _mod As Integer = zBMPRowModulo(_w, 24)

    Dim x, x1, y As Integer
    For y = 0 To _h - 1
      x1 = y * _mod
      For x = 0 To _w - 1
        If Not ((_b(x1 + 0) = value) And (_b(x1 + 1) = value) And (_b(x1 + 2) = value)) Then
          _aMap(x1 + 0) = 255
          _aMap(x1 + 1) = 255
          _aMap(x1 + 2) = 255
        End If
        x1 += 3
      Next x
    Next y

    Target = New WELBERIABitmapClass(_w, _h, _mod, _aMap, PixelFormat.Format24bppRgb)

    If (Target.BM IsNot Nothing) Then
      Return 0
    Else
      Return -3
    End If

  End Function


#End Region

#Region "SpecialChanger"

  ''' <summary>
  ''' Tints the bitmap in place with a blue/yellow shading depending on pixel luminosity.
  ''' </summary>
  ''' <param name="KBlue">[ ref parameter ]
  ''' </param>
  ''' <param name="KYellow">[ ref parameter ]
  ''' </param>
  Public Function GoochRecolor(ByRef KBlue As Single, ByRef KYellow As Single, Alpha As Single, Beta As Single, ByRef Kd As Single) As Integer

    ' Each parameter is folded into 0..1: negatives are negated, and values above 1 keep only
    ' their fractional part, so 1.3 becomes about 0.3, 2.0 becomes 0 and exactly 1 stays 1. KBlue,
    ' KYellow and Kd are ByRef, so the caller sees the folded values; Alpha and Beta are ByVal.
    If (KBlue < 0) Then KBlue = -KBlue
    If (KBlue > 1) Then KBlue -= Int(KBlue)
    If KYellow < 0 Then KYellow = -KYellow
    If (KYellow > 1) Then KYellow -= Int(KYellow)

    If (Alpha < 0) Then Alpha = -Alpha
    If (Alpha > 1) Then Alpha -= Int(Alpha)
    If (Beta < 0) Then Beta = -Beta
    If (Beta > 1) Then Beta -= Int(Beta)
    If (Kd < 0) Then Kd = -Kd
    If (Kd > 1) Then Kd -= Int(Kd)

    Dim _blueNew, _yellowNew, _redNew As Single
    Dim _alphaNew, _betaNew As Single

    ' temp = Alpha*Kd serves as _alphaNew and as the cool term of byte 2. Blue adds temp to KBlue
    ' and yellow adds Beta*Kd to KYellow, each capped at 1, and _redNew copies _yellowNew.
    Dim temp As Single = Alpha * Kd
    _alphaNew = temp

    _blueNew = KBlue + temp

    If (_blueNew > 1) Then _blueNew = 1

    _betaNew = Beta * Kd
    _yellowNew = KYellow + _betaNew

    If (_yellowNew > 1) Then _yellowNew = 1

    _redNew = _yellowNew

    Dim _w As Integer = Width
    Dim _h As Integer = Height

    Dim _b(0) As Byte
    ' Locks the whole image as 32bpp for reading and writing into _b. Pixels change and UnlockBits
    ' is called only when LockBits returns 0, yet the method returns 0 either way.
    If (LockBits(0, 0, _w, _h, ImageLockMode.ReadWrite Or ImageLockMode.UserInputBuffer, PixelFormat.Format32bppArgb, _b) = 0) Then

      ' Math.Abs keeps the row offset positive when LockStride reports a negative stride.
      Dim l As Integer = Math.Abs(LockStride())

      Dim x, l_X, y As Integer
      Dim lum As Integer

      ' Each tinted byte mixes a cool factor weighted by 255-lum with a warm factor weighted by
      ' lum, rounded with +0.5. Both factors are at most 1, so the sum stays within 0..255; for
      ' example, lum=0 gives byte 0 = 255*_blueNew.
      For y = 0 To _h - 1
        l_X = y * l
        For x = 0 To _w - 1

          ' Fixed-point luma from bytes 2, 1 and 0 uses the 0.299, 0.587 and 0.114 weights scaled
          ' by 65536. The weights add up to 65536, so lum stays within 0..255.
          lum = (19595 * _b(l_X + 2) + 38470 * _b(l_X + 1) + 7471 * _b(l_X + 0)) \ 65536


          ' ---------------------------------------------------------
          ' do tint for current pixel
          ' ---------------------------------------------------------

          _b(l_X + 0) = CByte(Int((255 - lum) * _blueNew + lum * _betaNew + 0.5))
          l_X += 1

          _b(l_X + 0) = CByte(Int((255 - lum) * _alphaNew + lum * _redNew + 0.5))
          l_X += 1

          _b(l_X + 0) = CByte(Int((255 - lum) * temp + lum * _yellowNew + 0.5))
          l_X += 2 ' past red and the alpha byte, which is kept
        Next x
      Next y
      UnlockBits()
    End If

    Return 0

  End Function

#End Region

#Region "RandomDXT Error Estimation (obsolet)"

  ''' <summary>
  ''' Fills each 4*4 block with a few random colors
  ''' </summary>
  Public Sub RandomDXTColorFill(ByVal NColorsPerDXTBlock As Integer)
    ' Fills each 4x4 block of this bitmap, in its own pixel format, with NColorsPerDXTBlock
    ' colours clamped to 1..16; nothing is written unless LockBits returns 0. A block's first
    ' colour drifts from the previous block's by random steps of 1..28, 1..30 and 1..32 per byte.
    ' Each further colour steps 1..15 from the one before, all wrapping modulo 256.
    Dim _rand As New Random()

    If NColorsPerDXTBlock < 1 Then NColorsPerDXTBlock = 1
    If NColorsPerDXTBlock > 16 Then NColorsPerDXTBlock = 16

    Dim startColor(NColorsPerDXTBlock - 1, 2) As Byte

    Dim partitions() As Integer

    Dim y, xx, x, yy, b As Integer

    Dim _w As Integer = Width
    Dim _h As Integer = Height

    Dim data(0) As Byte
    If LockBits(0, 0, _w, _h, ImageLockMode.WriteOnly Or ImageLockMode.UserInputBuffer, PixelFormat, data) = 0 Then

      Dim stride As Integer = LockStride()
      Dim bytesPerPixel As Integer = WELBERIABitmapClass.BytesPerPixel(PixelFormat)

      For y = 0 To _h - 1 Step 4      '' jump four lines at a time

        ' xx is a byte offset within the locked row that steps four pixels at a time, so xx \
        ' bytesPerPixel is the block's first pixel column, used to clip the right edge.
        For xx = 0 To stride - 1 Step 4 * bytesPerPixel   '' jump four pixels at a time * bytesPerPixel

          yy = y * stride + xx '' we now have (x,y) equal to the upper left corner of a 4x4 block


          '- - start color - -

          startColor(0, 0) = CByte((startColor(0, 0) + _rand.Next(1, 29)) Mod 256)
          startColor(0, 1) = CByte((startColor(0, 1) + _rand.Next(1, 31)) Mod 256)
          startColor(0, 2) = CByte((startColor(0, 2) + _rand.Next(1, 33)) Mod 256)


          For b = 1 To NColorsPerDXTBlock - 1

            startColor(b, 0) = CByte((startColor(b - 1, 0) + _rand.Next(1, 16)) Mod 256)
            startColor(b, 1) = CByte((startColor(b - 1, 1) + _rand.Next(1, 16)) Mod 256)
            startColor(b, 2) = CByte((startColor(b - 1, 2) + _rand.Next(1, 16)) Mod 256)

          Next b

          b = 0

          ' Colour b covers partitions(b) consecutive pixels of the block in row order, and b
          ' moves on when that count reaches zero. The counts add up to 16, so a full block uses
          ' every colour, while a clipped edge block may end before the last ones.
          partitions = GetUniformPartition(NColorsPerDXTBlock, _rand)

          ' A block at the right or bottom edge is cut to the rows and pixels the image has.
          For r As Integer = 0 To Math.Min(3, _h - 1 - y)

            x = yy + r * stride

            For g As Integer = 0 To Math.Min(3, _w - 1 - xx \ bytesPerPixel)

              '' assign the palette color to the address
              data(x) = startColor(b, 0)
              x += 1
              data(x) = startColor(b, 1)
              x += 1
              data(x) = startColor(b, 2)
              x += 1
              ' Only three bytes per pixel are written; at 4 bytes per pixel the fourth is
              ' skipped.
              If (bytesPerPixel = 4) Then x += 1

              partitions(b) -= 1
              If (partitions(b) = 0) Then b += 1

            Next g

          Next r

        Next xx

      Next y


      UnlockBits()
    End If

    data = Nothing
  End Sub

  ''' <summary>
  ''' Splits 16 into Bins counts, each at least 1. Each draw lies in 1..nTillCap-1, with nTillCap
  ''' starting at 17-Bins; once the cap is 1, Random.Next(1,1) returns 1, so each remaining bin gets
  ''' 1, and the last bin takes whatever is left of 16. Example for Bins=4: draws of 5 (cap 13 to 8)
  ''' and 7 (cap 8 to 1), then 1, leave 3, giving 5, 7, 1, 3. Bins=1 gives {16}.
  ''' </summary>
  Private Shared Function GetUniformPartition(ByVal Bins As Integer, r As Random) As Integer()
    Dim partitions(Bins - 1) As Integer

    Dim tmp As Integer
    Dim max As Integer = 16
    Dim nTillCap As Integer = 17 - Bins

    For q As Integer = 0 To Bins - 2
      tmp = r.Next(1, nTillCap)

      partitions(q) = tmp

      nTillCap -= tmp
      If (nTillCap < 1) Then nTillCap = 1

      max -= tmp
    Next q

    partitions(Bins - 1) = max

    Return partitions
  End Function

#End Region

#Region "ColorCorrect"

  ''' <summary>
  ''' Map pixel colors according to the 256*3 entries big RGB-MappingTable for all three channels.
  ''' </summary>
  ''' <param name="RGBMappingTable">256*3 entries big mappping of Red/Green/Blue values</param>
  ''' <returns>New WELBERIABitmapClass</returns>
  Public Function ColorCorrect(ByVal RGBMappingTable() As Byte) As WELBERIABitmapClass
    If (RGBMappingTable Is Nothing) Then Throw New ArgumentNullException("RGBMappingTable")

    Dim _target As WELBERIABitmapClass

    Try

      Dim xx As Integer = Width
      Dim yy As Integer = Height

      Dim _in() As Byte = GetBits(PixelFormat)

      Dim _modIn As Integer = zBMPRowModulo(xx, BitsPerPixel(PixelFormat))
      Dim _bytesPerPixel As Integer = BytesPerPixel(PixelFormat)

      Dim _canv(_modIn * yy - 1) As Byte

      Dim x, y, z As Integer

      For y = 0 To yy - 1

        z = y * _modIn

        For x = 0 To xx - 1

          ' Each of the first three bytes is looked up as table(3*value + k) for its position k,
          ' so the table holds 256 interleaved triples: byte 1 with value 10 reads entry 31. A
          ' fourth byte is copied unchanged and padding stays 0. A table shorter than 768 entries
          ' throws inside the Try, so Me is returned.
          _canv(z) = RGBMappingTable(3 * _in(z) + 0) : z += 1
          _canv(z) = RGBMappingTable(3 * _in(z) + 1) : z += 1
          _canv(z) = RGBMappingTable(3 * _in(z) + 2) : z += 1

          If (_bytesPerPixel = 4) Then _canv(z) = _in(z) : z += 1

        Next x
      Next y

      _target = New WELBERIABitmapClass(xx, yy, _modIn, _canv, PixelFormat)

    Catch
      _target = Me
    End Try

    Return _target
  End Function

  Public Function ColorCorrectNite(ByVal Nite1toNite2 As NightColorConversion) As WELBERIABitmapClass
    Dim _target As WELBERIABitmapClass

    Try

      Dim xx As Integer = Width
      Dim yy As Integer = Height

      Dim _rand As New Random()

      Dim _in() As Byte = GetBits(PixelFormat())

      Dim _modIn As Integer = zBMPRowModulo(xx, BitsPerPixel(PixelFormat))
      Dim _canv(UBound(_in)) As Byte

      Dim _byppix As Integer = BytesPerPixel(PixelFormat)

      Dim x, y, z As Integer

      For y = 0 To yy - 1

        z = y * _modIn

        For x = 0 To xx - 1

          ' One noise value per pixel lies in [-3.5, 3.5), since NextDouble is in [0, 1). It is
          ' added in full to byte 1 and at half strength to bytes 0 and 2 after scaling by
          ' Prescale; a new Random on each call makes the output vary between calls.
          Dim _rndRed As Single = 7 * _rand.NextDouble - 3.5    ' r = interval(-3.5, 3.5)

          Dim _red1 As Single = Nite1toNite2.Prescale * _in(z) + _rndRed / 2
          Dim _green1 As Single = Nite1toNite2.Prescale * _in(z + 1) + _rndRed
          Dim _blue1 As Single = Nite1toNite2.Prescale * _in(z + 2) + _rndRed / 2

          Dim _red1c As Single = Clamp255(_red1)
          Dim _green1c As Single = Clamp255(_green1)
          Dim _blue1c As Single = Clamp255(_blue1)

          ' SelectionSmooth gives a per-pixel weight from the three clamped values. aLerp then
          ' mixes each clamped value with its linear map F0 + F1*value by that weight: byte 0 uses
          ' BF0/BF1, byte 1 GF0/GF1 and byte 2 RF0/RF1.
          Dim _sel As Single = SelectionSmooth(_blue1c, _green1c, _red1c, Nite1toNite2)

          _canv(z) = aLerp(_red1c, Nite1toNite2.BF0 + Nite1toNite2.BF1 * _red1c, _sel)
          z += 1

          _canv(z) = aLerp(_green1c, Nite1toNite2.GF0 + Nite1toNite2.GF1 * _green1c, _sel)
          z += 1

          _canv(z) = aLerp(_blue1c, Nite1toNite2.RF0 + Nite1toNite2.RF1 * _blue1c, _sel)
          z += 1

          If _byppix = 4 Then
            _canv(z) = _in(z)
            z += 1
          End If
        Next x
      Next y

      _target = New WELBERIABitmapClass(xx, yy, _modIn, _canv, PixelFormat)

    Catch
      _target = Me
    End Try

    Return _target
  End Function

  Public Function ColorCorrectNiteUsingDay(ByVal RGBtoNite1 As NightColorConversion, ByVal RGBtoNite2 As NightColorConversion, ByVal DayRender As WELBERIABitmapClass) As WELBERIABitmapClass
    If (DayRender Is Nothing) Then Throw New ArgumentNullException("DayRender")

    Dim _target As WELBERIABitmapClass

    Try

      Dim xx As Integer = Width
      Dim yy As Integer = Height

      Dim _buf() As Byte = GetBits(PixelFormat.Format32bppArgb)
      Dim _bufDay() As Byte = DayRender.GetBits(PixelFormat.Format32bppArgb)

      Dim _modDay As Integer = zBMPRowModulo(xx, 32)
      ' _modN is the row byte offset divided by the width, which is the per-pixel step: for a
      ' 32bpp row of width 100 and 400 bytes, it is 4.
      Dim _modN As Integer = _modDay \ Width

      Dim _modRes As Integer = zBMPRowModulo(xx, 32)

      Dim _canv(UBound(_buf)) As Byte

      Dim x, y, zRes, zDay As Integer

      For y = 0 To yy - 1

        zRes = y * _modRes
        zDay = y * _modDay

        ' ColorF receives bytes 3, 2, 1 and 0, alpha first. The day pixel is corrected once with
        ' each conversion, and this pixel is unblended against the RGBtoNite1 result; AlphaBlendF
        ' then combines the RGBtoNite2 result with it. zDay indexes both buffers, and DayRender's
        ' size is not checked, so a smaller day image raises an index error and Me is returned.
        For x = 0 To xx - 1

          ' Mix( ColorCorrect( renderDay[], rgb2Nite1 ), ColorCorrect( renderDay[], rgb2Nite2 ) );

          ' out = AlphaBlend( colorDay, layer)
          Dim Blend As ColorF = AlphaBlendF( _
           ColorCorrectF(_bufDay(zDay + 3), _bufDay(zDay + 2), _bufDay(zDay + 1), _bufDay(zDay), RGBtoNite2), _
           AlphaUnblend(New ColorF(_buf(zDay + 3), _buf(zDay + 2), _buf(zDay + 1), _buf(zDay)), _
                        ColorCorrectF(_bufDay(zDay + 3), _bufDay(zDay + 2), _bufDay(zDay + 1), _bufDay(zDay), RGBtoNite1)))

          zDay += _modN

          ' Each component is rounded with +0.5; a value outside 0..255 makes CByte throw, and the
          ' method then returns Me.
          _canv(zRes) = CByte(Int(Blend.B + 0.5)) : zRes += 1
          _canv(zRes) = CByte(Int(Blend.G + 0.5)) : zRes += 1
          _canv(zRes) = CByte(Int(Blend.R + 0.5)) : zRes += 1
          _canv(zRes) = CByte(Int(Blend.A + 0.5)) : zRes += 1
        Next x
      Next y

      _target = New WELBERIABitmapClass(xx, yy, _modRes, _canv, PixelFormat.Format32bppArgb)

    Catch
      _target = Me
    End Try

    Return _target
  End Function

  ''' <summary>
  ''' Like ColorCorrectNiteUsingDay with a single conversion: this pixel is unblended against the
  ''' day pixel corrected by Nite1toNite2, and no second blend follows.
  ''' </summary>
  Public Function ColorFixedNitetoMaxisNiteUsingDay(ByVal Nite1toNite2 As NightColorConversion, ByVal DayRender As WELBERIABitmapClass) As WELBERIABitmapClass
    If (DayRender Is Nothing) Then Throw New ArgumentNullException("DayRender")

    Dim _target As WELBERIABitmapClass

    Try

      Dim xx As Integer = Width
      Dim yy As Integer = Height

      Dim _bufDay() As Byte = DayRender.GetBits(PixelFormat.Format32bppArgb)
      Dim _buf() As Byte = GetBits(PixelFormat.Format32bppArgb)

      Dim _modDay As Integer = zBMPRowModulo(xx, 32)
      Dim _modN As Integer = _modDay \ Width

      Dim _modRes As Integer = _modDay

      Dim _canv(UBound(_buf)) As Byte

      Dim x, y, zRes, zDay As Integer

      For y = 0 To yy - 1

        zRes = y * _modRes
        zDay = y * _modDay

        For x = 0 To xx - 1

          ' out = AlphaBlend( colorDay, layer)
          Dim Blend As ColorF = AlphaUnblend(New ColorF(_buf(zDay + 3), _buf(zDay + 2), _buf(zDay + 1), _buf(zDay)), _
                                             ColorCorrectF(_bufDay(zDay + 3), _bufDay(zDay + 2), _bufDay(zDay + 1), _bufDay(zDay), Nite1toNite2))
          zDay += _modN

          _canv(zRes) = CByte(Int(Blend.B + 0.5)) : zRes += 1
          _canv(zRes) = CByte(Int(Blend.G + 0.5)) : zRes += 1
          _canv(zRes) = CByte(Int(Blend.R + 0.5)) : zRes += 1
          _canv(zRes) = CByte(Int(Blend.A + 0.5)) : zRes += 1
        Next x
      Next y

      _target = New WELBERIABitmapClass(xx, yy, _modRes, _canv, PixelFormat.Format32bppArgb)

    Catch
      _target = Me
    End Try

    Return _target
  End Function

  ''' <summary>
  ''' The reference colour for AlphaUnblend comes from EstimatedNightColor applied to this same
  ''' pixel with MaxBlue, so no day render is needed.
  ''' </summary>
  Public Function ColorFixedNitetoMaxisNiteAuto(ByVal MaxBlue As Integer) As WELBERIABitmapClass
    Dim _target As WELBERIABitmapClass

    Try

      Dim xx As Integer = Width
      Dim yy As Integer = Height

      Dim _buf() As Byte = GetBits(PixelFormat.Format32bppArgb)

      Dim _modDay As Integer = zBMPRowModulo(xx, 32)
      Dim _modN As Integer = _modDay \ Width

      Dim _modRes As Integer = _modDay

      Dim _canv(UBound(_buf)) As Byte

      Dim x, y, zRes, zDay As Integer

      For y = 0 To yy - 1

        zRes = y * _modRes
        zDay = y * _modDay

        For x = 0 To xx - 1

          ' out = AlphaBlend( colorDay, layer)
          Dim Blend As ColorF = AlphaUnblend(New ColorF(_buf(zDay + 3), _buf(zDay + 2), _buf(zDay + 1), _buf(zDay)), _
                                             EstimatedNightColor(_buf(zDay + 3), _buf(zDay + 2), _buf(zDay + 1), _buf(zDay), MaxBlue))
          zDay += _modN

          _canv(zRes) = CByte(Int(Blend.B + 0.5)) : zRes += 1
          _canv(zRes) = CByte(Int(Blend.G + 0.5)) : zRes += 1
          _canv(zRes) = CByte(Int(Blend.R + 0.5)) : zRes += 1
          _canv(zRes) = CByte(Int(Blend.A + 0.5)) : zRes += 1
        Next x
      Next y

      _target = New WELBERIABitmapClass(xx, yy, _modRes, _canv, PixelFormat.Format32bppArgb)

    Catch
      _target = Me
    End Try

    Return _target
  End Function

  ''' <summary>
  ''' provides MAXIS-Night-Colors based on Day and Nite1 (e.g. SEraw).
  ''' </summary>
  Public Function RenderFixedMAXISNight(ByVal DayRender As WELBERIABitmapClass) As WELBERIABitmapClass
    If (DayRender Is Nothing) Then Throw New ArgumentNullException("DayRender")

    Dim _target As WELBERIABitmapClass

    Try

      Dim xx As Integer = Width
      Dim yy As Integer = Height

      Dim _buf() As Byte = GetBits(PixelFormat.Format32bppArgb)
      Dim _bufDay() As Byte = DayRender.GetBits(PixelFormat.Format32bppArgb)

      Dim _canv(UBound(_buf)) As Byte

      Dim _mod As Integer = zBMPRowModulo(xx, 32)

      Dim x, y, zRes, zDay As Integer

      For y = 0 To yy - 1

        zRes = y * _mod
        zDay = y * _mod

        For x = 0 To xx - 1

          ' The day pixel is scaled before blending: bytes 2 and 1 are halved, byte 0 is
          ' multiplied by 3/4 and alpha is kept. Bytes 0..2 of 200, 100, 80 become 150, 50, 40.
          ' AlphaBlendF then combines that colour with this image's pixel, read at the same
          ' offset; DayRender's size is not checked.
          Dim Blend As ColorF = AlphaBlendF(New ColorF(_bufDay(zDay + 3), _bufDay(zDay + 2) / 2.0F, _bufDay(zDay + 1) / 2.0F, _bufDay(zDay) * 3.0F / 4.0F) _
                                            , New ColorF(_buf(zDay + 3), _buf(zDay + 2), _buf(zDay + 1), _buf(zDay + 0)))

          zDay += 4

          '(!) memo: Maxis raw nite uses opaque colors, but as we blend, this is not neccessary:
          _canv(zRes) = CByte(Int(Blend.B + 0.5)) : zRes += 1
          _canv(zRes) = CByte(Int(Blend.G + 0.5)) : zRes += 1
          _canv(zRes) = CByte(Int(Blend.R + 0.5)) : zRes += 1
          _canv(zRes) = CByte(Int(Blend.A + 0.5)) : zRes += 1
        Next x
      Next y

      _target = New WELBERIABitmapClass(xx, yy, _mod, _canv, PixelFormat.Format32bppArgb)

    Catch
      _target = Me
    End Try

    Return _target
  End Function


#End Region

End Class
