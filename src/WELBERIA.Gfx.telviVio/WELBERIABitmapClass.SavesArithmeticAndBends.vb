' Extends the bitmap wrapper with a day/night tile compositor for a texture atlas, BMP and PNG
' savers, per-byte arithmetic between two same-sized bitmaps, a vertical flip, a mask-driven
' colour variation, channel swaps between a colour map and a mask map, three polar bend warps and
' a 45-degree rotation onto a tile-aligned canvas. Most operations read pixels with GetBits at a
' fixed format and index rows by the stride zBMPRowModulo gives. They either build a new bitmap
' from a byte array or write into a buffer that LockBits fills and UnlockBits releases. The bends
' share BestFittingModulo to choose how many source repeats fit along an arc, and BendPlotPoint to
' sample each destination pixel. VaryUsingC0D0 writes its means and resets the bounds in the
' shared ShadeStats, which VaryGrass and VaryPaving then update.
Imports System.IO

Imports System.Drawing
Imports System.Drawing.Imaging

Partial Public Class WELBERIABitmapClass
    Implements IDisposable


#Region "Functionality: WELBERIA Specific - Day Night Render"
    ''' <summary>
    ''' Composites each day tile with the night tile at the same index and writes the result into
    ''' this bitmap at successive TexSize cells. Returns 0 on success and -1 when the lock fails or
    ''' anything throws, for example NightTiles being shorter than DayTiles.
    ''' </summary>
    Public Function TileBATArrayNightRender(DayTiles As List(Of WELBERIABitmapClass), NightTiles As List(Of WELBERIABitmapClass),
                                            TexSize As Integer, Layout As Byte()) As Integer
        If DayTiles Is Nothing Then Throw New ArgumentNullException(NameOf(DayTiles))
        If NightTiles Is Nothing Then Throw New ArgumentNullException(NameOf(NightTiles))
        If Layout Is Nothing Then Throw New ArgumentNullException(NameOf(Layout))

        Try
            Const LockMode As ImageLockMode = ImageLockMode.WriteOnly Or ImageLockMode.UserInputBuffer
            Dim IPX As Byte() = {0}
            ' IPX starts as a one-byte placeholder; on a zero return it is used as the locked
            ' 32bpp buffer, and rows are addressed with DstStride rather than Width*4.
            If LockBits(0, 0, Width, Height, LockMode, PixelFormat.Format32bppArgb, IPX) = 0 Then
                Dim DstStride As Integer = LockStride()
                Dim DstX As Integer = 0
                Dim DstY As Integer = 0

                Dim LX As Integer = 0

                For cx As Integer = 0 To DayTiles.Count - 1
                    Do
                        ' A zero in Layout leaves one TexSize cell empty and moves to the next
                        ' cell, filling left to right and wrapping where a cell would cross
                        ' Width. An index past the end of Layout throws, which is caught below
                        ' and gives -1.
                        If Layout(LX) = 0 Then
                            DstX += TexSize
                            If DstX + TexSize > Width Then DstX = 0 : DstY += TexSize
                            LX += 1
                            Continue Do
                        End If
                        Exit Do
                    Loop
                    Dim sth As WELBERIABitmapClass = DayTiles.Item(cx)
                    Dim vth As WELBERIABitmapClass = NightTiles.Item(cx)
                    ' The night tile is indexed with the day tile's stride and loop bounds, so it
                    ' must be at least as large as the day tile or the read throws and the method
                    ' returns -1.
                    Dim nadb As Byte() = vth.GetBits(PixelFormat.Format32bppArgb)
                    Dim sadb As Byte() = sth.GetBits(PixelFormat.Format32bppArgb)
                    Dim sstride As Integer = zBMPRowModulo(sth.Width, 32)
                    For y As Integer = 0 To sth.Height - 1
                        Dim SI As Integer = y * sstride
                        Dim DI As Integer = ((DstY + y) * DstStride) + (4 * DstX)
                        For x As Integer = 0 To sth.Width - 1
                            ' aa is the night pixel's alpha. At aa=0 a day blue of 200 gives
                            ' (200*255*3+2)\4=38250, then (38250+127)\255=150, three quarters of
                            ' the day value; green and red are halved instead (200 gives 100). At
                            ' aa=255 the day term drops out and (255*n+127)\255 returns the night
                            ' value n.
                            Dim aa As Integer = nadb(SI + 3)
                            IPX(DI) = CByte(((sadb(SI) * (255 - aa) * 3 + 2) \ 4 + aa * nadb(SI) + 127) \ 255) : SI += 1 : DI += 1
                            IPX(DI) = CByte(((sadb(SI) * (255 - aa) + 1) \ 2 + aa * nadb(SI) + 127) \ 255) : SI += 1 : DI += 1
                            IPX(DI) = CByte(((sadb(SI) * (255 - aa) + 1) \ 2 + aa * nadb(SI) + 127) \ 255) : SI += 1 : DI += 1
                            ' Alpha is copied from the day tile unchanged, whatever the night
                            ' alpha is.
                            IPX(DI) = sadb(SI) : SI += 1 : DI += 1
                        Next
                    Next
                    sadb = Nothing
                    nadb = Nothing
                    ' Every placed tile also consumes one Layout entry and one cell, using the
                    ' same wrap rule as the empty cells above.
                    DstX += TexSize
                    If DstX + TexSize > Width Then DstX = 0 : DstY += TexSize
                    LX += 1
                Next
                ' Unlocking is what commits IPX back into this bitmap; IPX is only released
                ' afterwards.
                UnlockBits()
            Else
                Return -1
            End If
            IPX = Nothing
            Return 0
        Catch
            UnlockBits()
        End Try
        Return -1
    End Function

#End Region '=============================================================================================

#Region "Functionality: Save as winbitmap version"
    ''' <summary>
    ''' Writes the image as two 24bpp BMP files, one with the colours and one with the alpha; the
    ''' return value is the OR of the two save results.
    ''' </summary>
    Public Function SavetoBMPFile(FullPathC As String, FullPathA As String) As Integer
        Dim C0 As New WELBERIABitmapClass(Width, Height, PixelFormat.Format24bppRgb)
        Dim A1 As New WELBERIABitmapClass(Width, Height, PixelFormat.Format24bppRgb)
        Dim Ret As Integer
        ' Images without alpha keep their colours, with a plain white image as their alpha.
        If PixelFormat = PixelFormat.Format32bppArgb Then
            ' For 32bpp ARGB the pixels are separated into the two prepared 24bpp bitmaps, A1
            ' receiving the colours and C0 the alpha, as the non-alpha branch below shows.
            Ret = SplitColourAndAlpha(A1, C0)
        Else
            Ret = C0.Clr(Color.White)
            A1.Dispose()
            ' A1 is replaced by a 24bpp copy of this bitmap's pixels, so the old instance is
            ' disposed first.
            A1 = New WELBERIABitmapClass(Width, Height, zBMPRowModulo(Width, 24), GetBits(PixelFormat.Format24bppRgb), PixelFormat.Format24bppRgb)
        End If
        ' The colour image (A1) goes to FullPathC and the alpha image (C0) to FullPathA. The two results
        ' are ORed, so a non-zero return means at least one save returned non-zero, without
        ' saying which. Earlier return codes are discarded.
        Ret = C0.SavetoBMPFile(FullPathA) Or A1.SavetoBMPFile(FullPathC)
        C0.Dispose()
        C0 = Nothing
        A1.Dispose()
        A1 = Nothing
        Return Ret
    End Function

    Public Function SavetoBMPFile(FullPath As String) As Integer
        Try
            ' Any exception from the save is shown in a message box together with the path, and
            ' turned into -3.
            Return SavetoBMPFile(FullPath, PixelFormat)
        Catch ex As Exception
            MsgBox("SAVEtoBMP failed " & ex.Message & vbCrLf & ex.InnerException?.Message & vbCrLf & FullPath)
            Return -3
        End Try
    End Function

    ''' <summary>
    ''' The five listed formats are handed directly to BMPSavetoFile with the requested format.
    ''' </summary>
    Public Function SavetoBMPFile(FullPath As String, ReqFormat As PixelFormat) As Integer
        Select Case ReqFormat
            Case PixelFormat.Format1bppIndexed : Return BMPSavetoFile(Me, FullPath, ReqFormat) 'Indexed bitpacked 1bits/pixel
            Case PixelFormat.Format4bppIndexed : Return BMPSavetoFile(Me, FullPath, ReqFormat) 'Indexed bitpacked 4bits/pixel
            Case PixelFormat.Format8bppIndexed : Return BMPSavetoFile(Me, FullPath, ReqFormat) 'Indexed bitpacked 8bits/pixel
            Case PixelFormat.Format24bppRgb : Return BMPSavetoFile(Me, FullPath, ReqFormat)
            Case PixelFormat.Format32bppArgb : Return BMPSavetoFile(Me, FullPath, ReqFormat)
            ' Other formats go back through the single-argument overload, which saves with
            ' this bitmap's own PixelFormat. Where that has no BMP writer either, the pixels
            ' are saved at 32 bits when the format carries alpha and at 24 bits otherwise.
            Case Else
                ' The recursion ends after at most one extra call, because the single-argument
                ' overload comes back here with ReqFormat equal to PixelFormat.
                If ReqFormat <> PixelFormat Then Return SavetoBMPFile(FullPath)
                Return BMPSavetoFile(Me, FullPath, If(Image.IsAlphaPixelFormat(PixelFormat), PixelFormat.Format32bppArgb, PixelFormat.Format24bppRgb))
        End Select
    End Function
    'Save as winbitmap version for cases when bitmap is supplied as raw bytes
    Public Shared Function SaveBytestoBMPFile(FullPath As String, Width As Integer, Height As Integer,
                                              PixBits() As Byte, PixelFormat As PixelFormat) As Integer
        ' Raw-byte saves always record 96 DPI horizontally and vertically.
        Return BMPSavetoFile(FullPath, Width, Height, PixBits, PixelFormat, 96.0F, 96.0F)
    End Function

#End Region '=============================================================================================

#Region "Functionality: Save as PNG version"

    ''' <summary>
    ''' Saves as PNG, returning 0 on success and -1 on failure.
    ''' </summary>
    Public Function SavetoPNGFile(FullPath As String) As Integer
        Dim Ret As Integer = -1

        If PixelFormat = PixelFormat.Format32bppArgb Then
            Dim ZC0 As WELBERIABitmapClass = Nothing
            Dim ZA0 As WELBERIABitmapClass = Nothing
            ' The split's return code is overwritten by the save result below.
            Ret = SplitColourAndAlpha(ZA0, ZC0)
            ' When ZC0 holds one RGB value throughout, the PNG is written from ZA0 instead of from
            ' this bitmap; otherwise this bitmap is saved as it is.
            If ZC0.IsOneRGB() Then
                Ret = ZA0.SavetoFile(FullPath, Imaging.ImageFormat.Png)
            Else
                Ret = SavetoFile(FullPath, Imaging.ImageFormat.Png)
            End If
            If ZC0 IsNot Nothing Then ZC0.Dispose()
            If ZA0 IsNot Nothing Then ZA0.Dispose()
        Else
            Ret = SavetoFile(FullPath, Imaging.ImageFormat.Png)
        End If
        Return Ret
    End Function

    'Pass a full destination path like "c:\temp\file.png"
    Public Function SavetoFile(FullPath As String, Format As Imaging.ImageFormat) As Integer
        Try
            ' Any exception from the save, such as a bad path or an unsupported encoder, returns
            ' -1.
            zBM.Save(FullPath, Format)
        Catch
            Return -1
        End Try
        Return 0
    End Function

#End Region '=============================================================================================

#Region "Functionality: Opcodes Add, Subtract, Multiply, Divide "
    ''' <summary>
    ''' The four public operations differ only in the per-byte function passed to BMOpcodeApply,
    ''' which applies it to every colour byte of the two bitmaps.
    ''' </summary>
    Public Function BMAdd(BM2 As WELBERIABitmapClass, ByRef ResBMIsZero As Boolean) As WELBERIABitmapClass
        Return BMOpcodeApply(AddressOf zBMOpcodeAdd, BM2, ResBMIsZero)
    End Function
    Public Function BMSubtract(BM2 As WELBERIABitmapClass, ByRef ResBMIsZero As Boolean) As WELBERIABitmapClass
        Return BMOpcodeApply(AddressOf zBMOpcodeSubtract, BM2, ResBMIsZero)
    End Function
    Public Function BMMultiply(BM2 As WELBERIABitmapClass, ByRef ResBMIsZero As Boolean) As WELBERIABitmapClass
        Return BMOpcodeApply(AddressOf zBMOpcodeMultiply, BM2, ResBMIsZero)
    End Function
    Public Function BMDivide(BM2 As WELBERIABitmapClass, ByRef ResBMIsZero As Boolean) As WELBERIABitmapClass
        Return BMOpcodeApply(AddressOf zBMOpcodeDivide, BM2, ResBMIsZero)
    End Function

    ''' <summary>
    ''' Sum clamped to 255; for example 200+100 gives 255. The lower bound cannot be reached with
    ''' two bytes.
    ''' </summary>
    Private Shared Function zBMOpcodeAdd(a As Byte, b As Byte) As Byte
        Dim h As Integer = CInt(a) + b
        If h < 0 Then Return 0
        If h > 255 Then Return 255
        Return CByte(h)
    End Function
    ''' <summary>
    ''' Difference clamped at zero; for example 50-80 gives 0.
    ''' </summary>
    Private Shared Function zBMOpcodeSubtract(a As Byte, b As Byte) As Byte
        Dim h As Integer = CInt(a) - b
        If h < 0 Then Return 0
        If h > 255 Then Return 255
        Return CByte(h)
    End Function
    ''' <summary>
    ''' Scaled product with rounding: 255*255 gives (65025+128)\255=255 and 128*128 gives
    ''' (16384+128)\255=64.
    ''' </summary>
    Private Shared Function zBMOpcodeMultiply(a As Byte, b As Byte) As Byte
        Return CByte((128 + CInt(a) * b) \ 255)
    End Function
    ''' <summary>
    ''' Ratio scaled to 0..255 and capped; for example 64 and 128 give 16320\128=127. A zero divisor
    ''' yields 0 instead of throwing.
    ''' </summary>
    Private Shared Function zBMOpcodeDivide(a As Byte, b As Byte) As Byte
        If b = 0 Then Return 0
        Return CByte(Math.Min(255, 255 * a \ b))
    End Function

    ''' <summary>
    ''' Combines this bitmap and BM2, which must have the same size, byte by byte with Opcode, and
    ''' returns a new 24bpp bitmap. ResBMIsZero reports whether every result pixel byte is zero.
    ''' </summary>
    Public Function BMOpcodeApply(Opcode As BMOpCode, BM2 As WELBERIABitmapClass, ByRef ResBMIsZero As Boolean) As WELBERIABitmapClass
        If BM2 Is Nothing Then Throw New ArgumentNullException(NameOf(BM2))
        If Opcode Is Nothing Then Throw New ArgumentNullException(NameOf(Opcode))
        Dim W0 As Integer = Width
        Dim H0 As Integer = Height
        If W0 <> BM2.Width Or H0 <> BM2.Height Then Throw New ArgumentException("Size mismatch", NameOf(BM2))
        Try
            ' Both inputs are read as 24bpp, so any alpha is dropped, and both share the stride
            ' Astr because their widths are equal.
            Dim A0 As Byte() = Me.GetBits(PixelFormat.Format24bppRgb)
            Dim A2 As Byte() = BM2.GetBits(PixelFormat.Format24bppRgb)
            Dim Astr As Integer = zBMPRowModulo(W0, 24)
            Dim Rstr As Integer = Astr
            ' The result buffer has A0's length, so padding bytes at row ends stay zero.
            Dim Ar(UBound(A0)) As Byte
            Dim Ri As Integer
            Dim X0i As Integer, X0x As Integer
            Dim X2i As Integer
            Dim Rx As Integer
            ResBMIsZero = True
            For Rx = 0 To H0 - 1
                Ri = Rx * Rstr
                X0i = Rx * Astr
                X2i = X0i
                ' The loop covers each row's pixel bytes but not its padding, so ResBMIsZero
                ' tells whether the result's pixels are all zero.
                For X0x = 0 To W0 * 3 - 1
                    Ar(Ri) = Opcode(A0(X0i), A2(X2i))
                    If ResBMIsZero AndAlso Ar(Ri) <> 0 Then ResBMIsZero = False
                    X0i += 1
                    X2i += 1
                    Ri += 1
                Next
            Next
            Return New WELBERIABitmapClass(W0, H0, Rstr, Ar, PixelFormat.Format24bppRgb)
        Catch
        End Try
        ' On any exception this same instance is returned rather than a new bitmap, so callers can
        ' detect failure by reference; ResBMIsZero may already be True at that point.
        Return Me
    End Function
#End Region '=============================================================================================

#Region "Functionality: FlipY"
    ''' <summary>
    ''' Returns a new bitmap with the rows in reverse order, keeping this bitmap's pixel format, or
    ''' this same instance if anything throws.
    ''' </summary>
    Public Function FlipY() As WELBERIABitmapClass
        Try
            Dim W0 As Integer = Width
            Dim H0 As Integer = Height
            Dim A0() As Byte = GetBits(PixelFormat)
            Dim Astr As Integer = zBMPRowModulo(W0, BPP)
            Dim Ar(H0 * Astr - 1) As Byte
            For ay As Integer = 0 To H0 - 1
                ' Whole strides are copied, padding included, so row ay lands at row H0-1-ay; with
                ' H0=4, row 0 goes to row 3.
                Array.Copy(A0, ay * Astr, Ar, Astr * (H0 - 1 - ay), Astr)
            Next
            Return New WELBERIABitmapClass(W0, H0, Astr, Ar, PixelFormat)
        Catch
        End Try
        Return Me
    End Function
#End Region '==================================================================================

#Region "Functionality: WELBERIA Specific Vary Using C0 D0"

    ''' <summary>
    ''' Varies this bitmap's colours inside a mask: BitmapD picks the pixels and BitmapC supplies
    ''' the variation, measured as each pixel's distance from a reference colour. All three bitmaps
    ''' must match in size. The result is a new 24bpp bitmap, or this instance if anything throws.
    ''' </summary>
    Public Function VaryUsingC0D0(BitmapC As WELBERIABitmapClass, BitmapD As WELBERIABitmapClass, GrassOrPaving As Integer,
                                  RefColor As Color, FullRGB As Boolean) As WELBERIABitmapClass
        If BitmapC Is Nothing Then Throw New ArgumentNullException(NameOf(BitmapC))
        If BitmapD Is Nothing Then Throw New ArgumentNullException(NameOf(BitmapD))
        Dim W0 As Integer = Width
        Dim H0 As Integer = Height
        If W0 <> BitmapC.Width Or H0 <> BitmapC.Height Then Throw New ArgumentException("EDIT VARY - size does not match C0", NameOf(BitmapC))
        If W0 <> BitmapD.Width Or H0 <> BitmapD.Height Then Throw New ArgumentException("EDIT VARY - size does not match D0", NameOf(BitmapD))
        Try
            Dim meanr As Integer = 0
            Dim meang As Integer = 0
            Dim meanb As Integer = 0
            Dim meanc As Integer = 0
            Dim A0() As Byte = BitmapC.GetBits(PixelFormat.Format24bppRgb)
            Dim A2() As Byte = BitmapD.GetBits(PixelFormat.Format24bppRgb)
            Dim Astr As Integer = zBMPRowModulo(W0, 24)
            '===================================== Average colour of paving stones
            Dim X0 As Integer, Y0 As Integer
            Dim C0i As Integer
            ' A reference colour with zero alpha means the reference is the mean of BitmapC over
            ' the masked pixels; otherwise RefColor is used directly and the count stays 0.
            If RefColor.A = 0 Then
                If GrassOrPaving = 1 Then
                    For Y0 = 0 To H0 - 1
                        C0i = Y0 * Astr
                        For X0 = 0 To W0 - 1
                            ' In 24bpp byte order (blue, green, red), mode 1 selects mask pixels
                            ' with nonzero blue and green and zero red; mode 2 below selects pure
                            ' green ones.
                            If A2(C0i + 1) <> 0 And A2(C0i + 0) <> 0 And A2(C0i + 2) = 0 Then
                                meanb += A0(C0i + 0)
                                meang += A0(C0i + 1)
                                meanr += A0(C0i + 2)
                                meanc += 1
                            End If
                            C0i += 3
                        Next
                    Next
                End If
                If GrassOrPaving = 2 Then
                    For Y0 = 0 To H0 - 1
                        C0i = Y0 * Astr
                        For X0 = 0 To W0 - 1
                            If A2(C0i + 1) <> 0 And A2(C0i + 0) = 0 And A2(C0i + 2) = 0 Then
                                meanb += A0(C0i + 0)
                                meang += A0(C0i + 1)
                                meanr += A0(C0i + 2)
                                meanc += 1
                            End If
                            C0i += 3
                        Next
                    Next
                End If
                ' Rounded means: a sum of 301 over 2 pixels gives (301+1)\2=151. With no matching
                ' pixels the means stay 0.
                If meanc > 0 Then
                    meanr = (meanr + meanc \ 2) \ meanc
                    meang = (meang + meanc \ 2) \ meanc
                    meanb = (meanb + meanc \ 2) \ meanc
                End If
            Else
                meanr = RefColor.R
                meang = RefColor.G
                meanb = RefColor.B
            End If
            ' Minimums start at 255 and maximums at -255 so that the first UpdateBounds call
            ' replaces both.
            With ShadeStats
                .meanr = meanr
                .meang = meang
                .meanb = meanb
                .count = meanc
                .maxdr = -255
                .maxdg = -255
                .maxdb = -255
                .mindr = 255
                .mindg = 255
                .mindb = 255
            End With
            '===================================== Average colour of paving stones
            Dim vs(H0 * Astr - 1) As Byte
            ' The base colours come from this bitmap, not BitmapC; BitmapC only supplies the
            ' deviations from the mean.
            Dim vsbits As Byte() = GetBits(PixelFormat.Format24bppRgb)
            If GrassOrPaving = 1 Then VaryGrass(FullRGB, Astr, W0, H0, meanr, meang, meanb, A0, A2, vs, vsbits)
            If GrassOrPaving = 2 Then VaryPaving(FullRGB, Astr, W0, H0, meanr, meang, meanb, A0, A2, vs, vsbits)
            Return New WELBERIABitmapClass(W0, H0, Astr, vs, PixelFormat.Format24bppRgb)
        Catch
        End Try
        Return Me
    End Function

    ''' <summary>
    ''' Writes into dst each pixel of grass, shifted inside the mode-1 mask by four fifths of
    ''' BitmapC's deviation from the means. Unmasked pixels are copied, and row padding in dst stays
    ''' zero.
    ''' </summary>
    Private Shared Sub VaryGrass(FullRGB As Boolean, rmod As Integer, w As Integer, h As Integer,
                                 mr As Integer, mg As Integer, mb As Integer,
                                 srcC As Byte(), srcD As Byte(), dst As Byte(), grass As Byte())
        Dim ggg As Integer = 0
        For Y0 As Integer = 0 To h - 1
            Dim C0i As Integer = Y0 * rmod
            For X0 As Integer = 0 To w - 1
                If srcD(C0i + 1) <> 0 AndAlso srcD(C0i + 0) <> 0 AndAlso srcD(C0i + 2) = 0 Then
                    ' Here r is byte 0 minus mb and b is byte 2 minus mr, so each channel is
                    ' compared with its own mean; UpdateBounds and RGBtoLuma then get the red
                    ' deviation first, in the same order VaryPaving uses.
                    Dim r As Integer = CInt(srcC(C0i + 0)) - mb
                    Dim g As Integer = CInt(srcC(C0i + 1)) - mg
                    Dim b As Integer = CInt(srcC(C0i + 2)) - mr
                    ShadeStats.UpdateBounds(b, g, r)
                    If FullRGB Then
                        dst(C0i) = AddClamp(grass(C0i), r)
                        C0i += 1
                        dst(C0i) = AddClamp(grass(C0i), g)
                        C0i += 1
                        dst(C0i) = AddClamp(grass(C0i), b)
                        C0i += 1
                    Else
                        ' Without FullRGB a single luma deviation is added to all three channels,
                        ' changing brightness but not hue.
                        ggg = CInt(RGBtoLuma(CSng(b), CSng(g), CSng(r)))
                        dst(C0i) = AddClamp(grass(C0i), ggg)
                        C0i += 1
                        dst(C0i) = AddClamp(grass(C0i), ggg)
                        C0i += 1
                        dst(C0i) = AddClamp(grass(C0i), ggg)
                        C0i += 1
                    End If
                Else
                    dst(C0i) = grass(C0i)
                    C0i += 1
                    dst(C0i) = grass(C0i)
                    C0i += 1
                    dst(C0i) = grass(C0i)
                    C0i += 1
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Mirrors VaryGrass for the mode-2 (pure green) mask, with b, g and r named after their own
    ''' channels.
    ''' </summary>
    Private Shared Sub VaryPaving(FullRGB As Boolean, rmod As Integer, w As Integer, h As Integer,
                                  mr As Integer, mg As Integer, mb As Integer,
                                  srcC As Byte(), srcD As Byte(), dst As Byte(), paving As Byte())
        Dim ggg As Integer = 0
        For Y0 As Integer = 0 To h - 1
            Dim C0i As Integer = Y0 * rmod
            For X0 As Integer = 0 To w - 1
                If (srcD(C0i + 1) <> 0 AndAlso srcD(C0i + 0) = 0 AndAlso srcD(C0i + 2) = 0) Then
                    Dim b As Integer = CInt(srcC(C0i + 0)) - mb
                    Dim g As Integer = CInt(srcC(C0i + 1)) - mg
                    Dim r As Integer = CInt(srcC(C0i + 2)) - mr
                    ShadeStats.UpdateBounds(r, g, b)
                    If FullRGB Then
                        dst(C0i) = AddClamp(paving(C0i), b)
                        C0i += 1
                        dst(C0i) = AddClamp(paving(C0i), g)
                        C0i += 1
                        dst(C0i) = AddClamp(paving(C0i), r)
                        C0i += 1
                    Else
                        ggg = CInt(RGBtoLuma(CSng(r), CSng(g), CSng(b)))
                        dst(C0i) = AddClamp(paving(C0i), ggg)
                        C0i += 1
                        dst(C0i) = AddClamp(paving(C0i), ggg)
                        C0i += 1
                        dst(C0i) = AddClamp(paving(C0i), ggg)
                        C0i += 1
                    End If
                Else
                    dst(C0i) = paving(C0i)
                    C0i += 1
                    dst(C0i) = paving(C0i)
                    C0i += 1
                    dst(C0i) = paving(C0i)
                    C0i += 1
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Adds four fifths of q to p and clamps to 0..255. For example p=100 and q=-30 give 100-24=76,
    ''' and p=240 and q=40 give 272, clamped to 255. The division truncates toward zero.
    ''' </summary>
    Private Shared Function AddClamp(p As Integer, q As Integer) As Byte
        Dim pp As Integer = p + (4 * q) \ 5
        If pp < 0 Then Return 0
        If pp > 255 Then Return 255
        Return CByte(pp)
    End Function

#End Region '=================================================================================

#Region "Functionality: Swap WELBERIA Specific"
    ''' <summary>
    ''' Rearranges channels between two equal-sized maps in place at 32bpp: C's alpha takes D's
    ''' green, D's green takes D's old alpha and D's alpha becomes opaque.
    ''' </summary>
    Public Shared Sub BMPtoPNGWealthingSwap(BitmapC As WELBERIABitmapClass, BitmapD As WELBERIABitmapClass)
        If BitmapC Is Nothing Then Throw New ArgumentNullException(NameOf(BitmapC))
        If BitmapD Is Nothing Then Throw New ArgumentNullException(NameOf(BitmapD))
        Dim w0 As Integer = BitmapC.Width
        Dim h0 As Integer = BitmapC.Height
        Dim w2 As Integer = BitmapD.Width
        Dim h2 As Integer = BitmapD.Height
        If w0 <> w2 OrElse h0 <> h2 Then Throw New ArgumentException("C and D maps do not match in size")

        Dim vc As Byte() = {0}
        ' If C cannot be locked nothing changes; if only D fails, C is unlocked unchanged.
        If BitmapC.LockBits(0, 0, w0, h0, ImageLockMode.ReadWrite Or ImageLockMode.UserInputBuffer, PixelFormat.Format32bppArgb, vc) = 0 Then
            Dim cs As Integer = BitmapC.LockStride()
            Dim vd As Byte() = {0}
            If BitmapD.LockBits(0, 0, w2, h2, ImageLockMode.ReadWrite Or ImageLockMode.UserInputBuffer, PixelFormat.Format32bppArgb, vd) = 0 Then
                Dim ds As Integer = BitmapD.LockStride()
                For y0 As Integer = 0 To h0 - 1
                    Dim ci As Integer = y0 * cs
                    Dim di As Integer = y0 * ds
                    For x0 As Integer = 0 To w0 - 1
                        vc(ci + 3) = vd(di + 1) '=============== Roof mask
                        ' D's green is overwritten only after it has been copied into C, so the
                        ' order of these three lines matters.
                        vd(di + 1) = vd(di + 3)
                        vd(di + 3) = 255
                        ci += 4
                        di += 4
                    Next
                Next
                BitmapD.UnlockBits()
                vd = Nothing
            End If
            BitmapC.UnlockBits()
            vc = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Takes the same size checks and 32bpp read-write locks as the forward swap, and unlocks D
    ''' before C.
    ''' </summary>
    Public Shared Sub PNGtoBMPWealthingSwap(BitmapC As WELBERIABitmapClass, BitmapD As WELBERIABitmapClass)
        If BitmapC Is Nothing Then Throw New ArgumentNullException(NameOf(BitmapC))
        If BitmapD Is Nothing Then Throw New ArgumentNullException(NameOf(BitmapD))
        Dim w0 As Integer = BitmapC.Width
        Dim h0 As Integer = BitmapC.Height
        Dim w2 As Integer = BitmapD.Width
        Dim h2 As Integer = BitmapD.Height
        If w0 <> w2 OrElse h0 <> h2 Then Throw New ArgumentException("C and D maps do not match in size")

        Dim vc As Byte() = {0}
        If BitmapC.LockBits(0, 0, w0, h0, ImageLockMode.ReadWrite Or ImageLockMode.UserInputBuffer, PixelFormat.Format32bppArgb, vc) = 0 Then
            Dim cs As Integer = BitmapC.LockStride()
            Dim vd As Byte() = {0}
            If BitmapD.LockBits(0, 0, w2, h2, ImageLockMode.ReadWrite Or ImageLockMode.UserInputBuffer, PixelFormat.Format32bppArgb, vd) = 0 Then
                Dim ds As Integer = BitmapD.LockStride()
                For y0 As Integer = 0 To h0 - 1
                    Dim ci As Integer = y0 * cs
                    Dim di As Integer = y0 * ds
                    For x0 As Integer = 0 To w0 - 1
                        ' D's alpha takes D's green channel back.
                        vd(di + 3) = vd(di + 1)
                        vd(ci + 1) = vc(di + 3)
                        ci += 4
                        di += 4
                    Next
                Next
                BitmapD.UnlockBits()
                vd = Nothing
            End If
            BitmapC.UnlockBits()
            vc = Nothing
        End If
    End Sub
#End Region '=======================================================================================================================

#Region "Functionality: Bend Algorithms"

    '===============================================================================================
    Public Function RBend(DestSize As Integer,
           Optional RangeAngle As Double = 90,
           Optional FittingModulo As Integer = -1,
           Optional FittingMode As Integer = 3,
           Optional FillBoundary As Boolean = False) As WELBERIABitmapClass
        ' Warps the source onto a DestSize square along a circular band that spans RangeAngle
        ' degrees. Returns Nothing if the source does not fit inside DestSize, and the unwritten
        ' bitmap if the lock fails.
        Const pi As Double = Math.PI
        Dim Wsrc As Double = Width
        Dim Hsrc As Double = Height
        RangeAngle *= pi / 180
        If DestSize < Wsrc Then Return Nothing
        If DestSize < Hsrc Then Return Nothing
        Dim Rmap As New WELBERIABitmapClass(DestSize, DestSize, PixelFormat.Format32bppArgb)
        Dim Rsf As Double = 0
        ' Rsf is the outer radius plus one. At 90 degrees modes 1 and 3 both give DestSize, the
        ' same as mode 2. Any other FittingMode leaves Rsf at 0.
        Select Case FittingMode
            Case 1 'calculate scale factor for final width
                Rsf = (DestSize - Wsrc * Math.Cos(RangeAngle)) / (1 - Math.Cos(RangeAngle))
            Case 2 'scale factor for final width equal to destination size
                Rsf = DestSize
            Case 3 'calculate scale factor so that black corner passes diagonally across bmp
                Rsf = DestSize / Math.Sin(RangeAngle)
        End Select
        ' The band runs from radius Rsf-1 inwards by Wsrc. drm is the arc length along its middle
        ' radius, so drm/Hsrc is how many source heights fit around the arc.
        Dim dro As Double = Rsf - 1
        Dim drs As Double = Rsf - Wsrc
        Dim drm As Double = ((drs + dro) / 2) * RangeAngle
        Dim drb As Double = BestFittingModulo(FittingModulo, drm / Hsrc)
        ' dsx turns an angle into repeats, so that at rt=RangeAngle the result is
        ' drb*(drb*Hsrc-1)/(drb*Hsrc), just under drb. With drb=2 and Hsrc=64 that is
        ' 2*127/128=1.984375.
        Dim dsx As Double = drb / RangeAngle * (drb * Hsrc - 1) / (drb * Hsrc)

        Dim R0 As Byte() = {0}
        If Rmap.LockBits(0, 0, DestSize, DestSize, ImageLockMode.WriteOnly Or ImageLockMode.UserInputBuffer, PixelFormat.Format32bppArgb, R0) <> 0 Then Return Rmap
        Dim Rstr As Integer = Rmap.LockStride()
        Dim B0 As Byte() = GetBits(PixelFormat.Format32bppArgb)
        Dim Bstr As Integer = zBMPRowModulo(Width, 32)
        For ry0 As Integer = 0 To DestSize - 1
            For rx0 As Integer = 0 To DestSize - 1
                ' The arc centre is in column 0 at row Rsf-1. rr is how far a pixel lies inside
                ' the outer radius.
                Dim rdy As Double = Rsf - 1 - ry0
                Dim rr As Double = dro - Math.Sqrt(rx0 * rx0 + rdy * rdy)
                Dim rt As Double = Math.Atan2(rdy, rx0) + RangeAngle - pi / 2
                ' Pixels before the start of the angular range get rr=-1 and rt=0, which places
                ' them outside the band.
                If rt >= 0 Then rt *= dsx Else rt = 0 : rr = -1
                BendPlotPoint(R0, rx0, ry0, Rstr, B0, rr, rt, Bstr, Hsrc, Wsrc, FillBoundary)
            Next
        Next
        Rmap.UnlockBits()
        Return Rmap
    End Function
    ''' <summary>
    ''' Negative requests round the apparent repeat count to a whole (-1), half (-2) or quarter (-3)
    ''' step, with 1, 0.5 or 0.25 as the floor; values below -3 act as -3. Requests above 1 are used
    ''' as given, and 0 or 1 give 1.
    ''' </summary>
    Private Shared Function BestFittingModulo(RequestedModulo As Integer, ApparentModulo As Double) As Double
        If RequestedModulo < 0 Then '======================= Compute best fit - negative values are force fit modes.
            If RequestedModulo <= -3 Then RequestedModulo = -3
            Dim r As Double = 0
            If RequestedModulo = -1 Then
                ' Math.Round rounds midpoints to even, so 2.5 becomes 2 and 3.5 becomes 4.
                r = Math.Round(ApparentModulo, 0)
                If r < 1 Then r = 1
            End If
            If RequestedModulo = -2 Then
                r = Math.Round(2 * ApparentModulo, 0) / 2
                If r < 0.5 Then r = 0.5
            End If
            If RequestedModulo = -3 Then
                r = Math.Round(4 * ApparentModulo, 0) / 4
                If r < 0.25 Then r = 0.25
            End If
            Return r
        End If
        If RequestedModulo > 1 Then Return CDbl(RequestedModulo) '============================== Up-scale
        Return 1
    End Function
    '===============================================================================================

    '===============================================================================================
    Public Function R90Bend(DestSize As Integer,
                            Optional FittingModulo As Integer = -1,
                            Optional FillBoundary As Boolean = False) As WELBERIABitmapClass
        ' A fixed quarter-circle version of RBend, with the outer radius DestSize-1 and the centre
        ' at the bottom-left pixel.
        Dim Wsrc As Double = Width
        Dim Hsrc As Double = Height
        If DestSize < Wsrc Then Return Nothing
        If DestSize < Hsrc Then Return Nothing

        Dim Rmap As New WELBERIABitmapClass(DestSize, DestSize, PixelFormat.Format32bppArgb)
        Dim dRo As Double = DestSize - 1
        Dim dRd As Double = DestSize - Wsrc
        Dim dRm As Double = ((dRd + dRo) / 2) * (Math.PI / 2)
        ' For DestSize=256 and a 64x64 source, dRm=223.5*pi/2≈351.07 and 351.07/64≈5.49, so mode
        ' -1 picks 5 and modes -2 and -3 pick 5.5.
        Dim dRb As Double = BestFittingModulo(FittingModulo, dRm / Hsrc)
        Dim dSx As Double = dRb / (Math.PI / 2) * ((dRb * Hsrc) - 1) / (dRb * Hsrc)

        Dim R0 As Byte() = {0}
        If Rmap.LockBits(0, 0, DestSize, DestSize, ImageLockMode.WriteOnly Or ImageLockMode.UserInputBuffer, PixelFormat.Format32bppArgb, R0) <> 0 Then Return Rmap
        Dim Rstr As Integer = Rmap.LockStride()
        Dim B0 As Byte() = GetBits(PixelFormat.Format32bppArgb)
        Dim Bstr As Integer = zBMPRowModulo(Width, 32)

        For rY0 As Integer = 0 To DestSize - 1
            'Loops to cover the entire destination bitmap
            For rX0 As Integer = 0 To DestSize - 1
                ' Rows are measured upwards from the bottom row, so atan2 stays within 0..pi/2 and
                ' no pixel needs marking as outside the range.
                Dim dY As Double = DestSize - 1 - rY0
                'Calculates the source position for the bit to be written to the destination
                Dim dR As Double = dRo - Math.Sqrt(rX0 * rX0 + dY * dY)
                Dim dT As Double = dSx * Math.Atan2(dY, rX0)
                BendPlotPoint(R0, rX0, rY0, Rstr, B0, dR, dT, Bstr, Hsrc, Wsrc, FillBoundary)
            Next
        Next
        Rmap.UnlockBits()
        Return Rmap
    End Function

    '===============================================================================================
    Public Function SBend(DestWidth As Integer, DestHeight As Integer,
                          Optional FittingModulo As Integer = -1,
                          Optional FillBoundary As Boolean = False) As WELBERIABitmapClass
        ' Builds an S shape from two opposite arcs of one band, with the first centred on the left
        ' edge and the second on the right edge, mirrored through the bitmap. DestHeight must
        ' exceed Wsrc, which also keeps dS above zero.
        Const pi As Double = Math.PI
        Dim Wsrc As Double = Width
        Dim Hsrc As Double = Height
        If DestWidth < Hsrc Then Return Nothing
        If DestHeight <= Wsrc Then Return Nothing

        Dim dW As Double = DestWidth
        Dim dH As Double = DestHeight
        Dim dD As Double = DestHeight - Wsrc / 2
        Dim dS As Double = DestHeight - Wsrc
        ' dF sets where the arc centres lie; dA is a quarter of the chord from the lower-left
        ' start of the band to the opposite corner.
        Dim dF As Double = (((dD * dD) - ((dW * dW) + (dH * dH)) / 4) / dS)
        Dim dA As Double = Math.Sqrt(dW * dW + dS * dS) / 4

        Dim Rmap As New WELBERIABitmapClass(DestWidth, DestHeight, PixelFormat.Format32bppArgb)
        Dim dro As Double = DestHeight - dF
        Dim drw As Double = DestHeight - dF - Wsrc
        Dim drm As Double = (drw + dro) / 2
        ' drt is the angle each arc turns through, so the whole S is 2*drt long and drc is its
        ' length along the middle radius.
        Dim drt As Double = 2 * Math.Asin(dA / drm)
        Dim drc As Double = 2 * drm * drt
        Dim drb As Double = BestFittingModulo(FittingModulo, drc / Hsrc)
        Dim drs As Double = drb / (2 * drt) * ((drb * Hsrc) - 1) / (drb * Hsrc)

        Dim R0 As Byte() = {0}
        If Rmap.LockBits(0, 0, DestWidth, DestHeight, ImageLockMode.WriteOnly Or ImageLockMode.UserInputBuffer, PixelFormat.Format32bppArgb, R0) <> 0 Then Return Rmap
        Dim Rstr As Integer = Rmap.LockStride()
        Dim B0 As Byte() = GetBits(PixelFormat.Format32bppArgb)
        Dim Bstr As Integer = zBMPRowModulo(Width, 32)

        Dim dx, dy, dv, dAng As Double
        Dim rx0, ry0 As Integer
        For ry0 = 0 To DestHeight - 1
            For rx0 = 0 To DestWidth - 1
                dx = rx0
                dy = DestHeight - ry0 - dF
                dv = dro - Math.Sqrt(dx * dx + dy * dy)
                dAng = Math.Atan2(dy, dx) + 2 * drt - pi / 2
                ' Pixels whose first-arc angle falls below drt belong to the second arc, measured
                ' from the right edge at row dF. There the depth is mirrored as Wsrc minus the
                ' depth, so the band keeps its orientation across the join.
                If dAng < drt Then
                    dx = DestWidth - rx0
                    dy = ry0 - dF
                    dv = Wsrc - (dro - Math.Sqrt(dx * dx + dy * dy))
                    dAng = pi / 2 - Math.Atan2(dy, dx)
                End If
                ' Both arcs share one scale, so the angle runs continuously from 0 to 2*drt and
                ' maps to just under drb repeats.
                dAng *= drs
                BendPlotPoint(R0, rx0, ry0, Rstr, B0, dv, dAng, Bstr, Hsrc, Wsrc, FillBoundary)
            Next
        Next
        Rmap.UnlockBits()
        Return Rmap
    End Function
#End Region '===============================================================================================


#Region "Functionality: Rotate by 45 degrees and enlarge to diagonal (Simple Test)"
    ''' <summary>
    ''' Draws the image rotated 45 degrees onto a canvas whose sides are rounded up to whole
    ''' multiples of the tile sizes, so the result tiles evenly.
    ''' </summary>
    Public Function TransformtoDiagonal(texWidth As Integer, texHeight As Integer) As WELBERIABitmapClass

        Dim newWidth As Double
        Dim newHeight As Double

        ' For a 64x64 image with 64x64 tiles, the width is 64*ceiling(128*0.7071/64)=64*2=128.
        newWidth = texWidth * Math.Ceiling((texWidth + Width) * Math.Sqrt(2) / 2 / texWidth) 'Square roots of 2 

        ' The height covers the full diagonal: sqrt(64^2+64^2)≈90.5 rounds up to two 64-pixel
        ' tiles, giving 128.
        newHeight = texHeight * Math.Ceiling(Math.Sqrt(Height * Height + Width * Width) / texHeight) 'Pythagoras's diagonal length

        'Have to pass in width and height as int otherwise the image will not always be the correct size for tiling; same goes for midX & midY below
        Dim rightAngBM As New WELBERIABitmapClass(CType(newWidth, Integer), CType(newHeight, Integer), PixelFormat)

        ' The Using block disposes the Graphics object once drawing is finished.
        Using raGraphicsObject As Graphics = rightAngBM.Graphics

            raGraphicsObject.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
            raGraphicsObject.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

            ' The canvas starts fully transparent, so the corners left uncovered by the rotated
            ' image keep zero alpha.
            raGraphicsObject.Clear(Color.FromArgb(0, 255, 192, 255))

            ' The three transforms are applied in sequence (Append): the point (Width/2, Height/2)
            ' goes to the origin, is rotated 45 degrees, then moves to this canvas centre.
            Dim midX As Double = rightAngBM.Width / 2
            Dim midY As Double = rightAngBM.Height / 2

            'Shift to centre of picture in the origin
            raGraphicsObject.TranslateTransform(-(Width / 2), -(Height / 2))
            'Rotate at centre of picture
            raGraphicsObject.RotateTransform(45, Drawing2D.MatrixOrder.Append)
            'Shift to centre of coordinate axes
            raGraphicsObject.TranslateTransform(midX, midY, Drawing2D.MatrixOrder.Append)
            'Draw Image scaled
            raGraphicsObject.DrawImage(BM, New Point(0, 0))

        End Using

        Return rightAngBM

    End Function
#End Region '======================================================================================================================================

End Class
