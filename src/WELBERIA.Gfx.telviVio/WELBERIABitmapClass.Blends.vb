' Loads uncompressed 32-bit BMP files into GDI+ bitmaps and composes images pixel by pixel. Each
' public blend reads its inputs as raw 24bpp or 32bpp byte buffers through GetBits, fills a fresh
' zero-filled buffer row by row and wraps it in a new WELBERIABitmapClass. The instance itself
' always supplies the base colours. In AlphaBlend3 and AlphaBlend4 a 32bpp control image D0
' supplies per-pixel weights from its blue, green, red and alpha bytes, and Lerp turns those
' weights into mixes of the base image and texture images. Textures whose size differs from the
' base image are read through SampleST at normalized coordinates instead of at the base image's
' byte offset. Argument checks throw before any work starts, while any failure inside the pixel
' work is swallowed and the unchanged instance is returned.
Option Explicit On
Option Strict On
Option Infer Off

Imports System.Drawing
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports System.Security.Permissions

Partial Public Class WELBERIABitmapClass : Implements IDisposable

    ''' <summary>
    ''' Returns Nothing for any file that is not a "BM" bitmap with 32 bits per pixel and BI_RGB
    ''' compression, has a non-positive size, has a pixel block that does not fit in the file, or
    ''' cannot be read. Only a failure while building the Bitmap shows a message box. The returned
    ''' Bitmap is newly created, so the caller owns it.
    ''' </summary>
    <PermissionSet(SecurityAction.Demand, Name:="FullTrust")> _
    Private Function LoadBMP32ARGB(ByVal FullPath As String) As Bitmap
        Dim h As Int32
        Dim w As Int32
        Dim BitCount As Int32
        Dim TopDown As Boolean
        Dim Pixels() As Byte = Nothing
        Dim fs As FileStream = Nothing

        Try
            fs = New FileStream(FullPath, FileMode.Open, FileAccess.Read)
            ' Disposing the BinaryReader also closes fs, and that includes the early Return
            ' Nothing paths inside this block.
            Using br As New BinaryReader(fs)
                Dim FileHeader As BITMAPFILEHEADER
                ' The fields are read one by one in on-disk order, 2+4+2+2+4 = 14 bytes, so the
                ' reader ends exactly at the start of the info header.
                FileHeader.bfType = br.ReadInt16()
                FileHeader.bfSize = br.ReadInt32()
                FileHeader.bfReserved1 = br.ReadInt16()
                FileHeader.bfReserved2 = br.ReadInt16()
                FileHeader.bfOffBits = br.ReadInt32()
                If Not (FileHeader.bfType = 19778) Then 'not "BM"
                    Return Nothing
                End If

                Dim InfoHeader As BITMAPINFOHEADER
                ' This follows the 40-byte info header layout (4+4+4+2+2 and six 4-byte fields);
                ' the pixels are later located only through bfOffBits, not through biSize.
                InfoHeader.biSize = br.ReadInt32()
                InfoHeader.biWidth = br.ReadInt32()
                InfoHeader.biHeight = br.ReadInt32()
                InfoHeader.biPlanes = br.ReadInt16()
                InfoHeader.biBitCount = br.ReadInt16()
                InfoHeader.biCompression = br.ReadInt32()
                InfoHeader.biSizeImage = br.ReadInt32()
                InfoHeader.biXPelsPerMeter = br.ReadInt32()
                InfoHeader.biYPelsPerMeter = br.ReadInt32()
                InfoHeader.biClrUsed = br.ReadInt32()
                InfoHeader.biClrImportant = br.ReadInt32()

                w = InfoHeader.biWidth
                h = InfoHeader.biHeight
                ' A negative height marks rows stored top row first. The sign is dropped so h is
                ' always the row count, and TopDown later decides whether the rows must be
                ' flipped.
                If h < 0 Then
                    TopDown = True
                    h = 0 - h
                Else
                    TopDown = False
                End If
                BitCount = InfoHeader.biBitCount
                ' Only uncompressed 32-bit data is accepted because the bytes are copied straight
                ' into a 32bpp ARGB bitmap below; any other depth or compression returns Nothing.
                If Not (InfoHeader.biBitCount = 32 And InfoHeader.biCompression = BI_RGB) Then
                    Return Nothing
                End If

                If w <= 0 OrElse h <= 0 OrElse FileHeader.bfOffBits < 0 Then
                    Return Nothing
                End If
                ' The size is computed in Int64 so width times height cannot overflow before the
                ' checks. It must cover at least 4 bytes per pixel (100 x 50 needs at least 20000
                ' bytes) and must fit between bfOffBits and the end of the file.
                Dim PixelBytes As Int64 = CLng(zBMPRowModulo(w, BitCount)) * h
                If PixelBytes < CLng(w) * 4 * h OrElse PixelBytes > br.BaseStream.Length - FileHeader.bfOffBits Then
                    Return Nothing
                End If

                ' Seeking to bfOffBits skips anything stored between the headers and the pixels
                ' instead of assuming the pixels follow the info header directly.
                br.BaseStream.Seek(FileHeader.bfOffBits, SeekOrigin.Begin)
                Pixels = br.ReadBytes(CInt(PixelBytes))
                ' ReadBytes returns fewer bytes at the end of the stream instead of throwing, so a
                ' short read is caught here.
                If Pixels.Length <> PixelBytes Then
                    Return Nothing
                End If
            End Using
            fs.Dispose()
        Catch
            If fs IsNot Nothing Then fs.Dispose()
            Return Nothing
        End Try

        Dim bmp As Bitmap = Nothing
        Try
            ' The pixels are copied into the Bitmap's own memory, so it does not depend on the
            ' array once this function returns. Pixels.Length \ h is exactly the row size used
            ' to compute PixelBytes, and at 32 bits it equals the GDI+ stride.
            bmp = New Bitmap(w, h, PixelFormat.Format32bppArgb)
            Dim BMD As BitmapData = bmp.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
            Marshal.Copy(Pixels, 0, BMD.Scan0, Pixels.Length)
            bmp.UnlockBits(BMD)
            If bmp IsNot Nothing Then
                ' Bottom-up BMP rows arrive upside down after the straight copy. Rotate180FlipX is
                ' the same as a vertical flip, so the first row in the file ends up at the bottom.
                If Not TopDown Then
                    bmp.RotateFlip(RotateFlipType.Rotate180FlipX)
                End If
            End If
            Return bmp
        Catch
            If bmp IsNot Nothing Then bmp.Dispose()
            MsgBox("couldn't load this bitmap " & FullPath, MsgBoxStyle.OkOnly)
        End Try

        Return Nothing
    End Function

    '***************************************************************************'
    'the following can be public
    '***************************************************************************'

    Public Function AlphaBlend2(ByVal BitmapAA As WELBERIABitmapClass, ByVal BitmapC2 As WELBERIABitmapClass) As WELBERIABitmapClass
        ' All three buffers are indexed with one shared offset, so every image must have this
        ' size. Each output byte is Lerp of C0 and C2, weighted by the same byte of BitmapAA,
        ' channel by channel.
        Dim w As Int32 = Width
        Dim h As Int32 = Height

        If BitmapAA Is Nothing Then
            Throw New ArgumentNullException("BitmapAA")
        End If
        If BitmapC2 Is Nothing Then
            Throw New ArgumentNullException("BitmapC2")
        End If
        ' The size checks sit outside the Try, so these exceptions reach the caller rather than
        ' turning into the fallback return.
        If w <> BitmapAA.Width Or h <> BitmapAA.Height Then
            Throw New ArgumentException("Size mismatch", "BitmapAA")
        End If
        If w <> BitmapC2.Width Or h <> BitmapC2.Height Then
            Throw New ArgumentException("Size mismatch", "BitmapC2")
        End If

        Try
            Dim PixelsC0() As Byte = Me.GetBits(PixelFormat.Format24bppRgb) 'this image is the fallback
            Dim PixelsAA() As Byte = BitmapAA.GetBits(PixelFormat.Format24bppRgb)
            Dim PixelsC2() As Byte = BitmapC2.GetBits(PixelFormat.Format24bppRgb)

            ' Destination rows use the same row size as the 24bpp sources. Any bytes beyond w*3 in
            ' a row are never written and stay zero.
            Dim RowModulo As Int32 = zBMPRowModulo(w, 24)
            Dim Destination(RowModulo * h - 1) As Byte

            Dim y As Int32
            For y = 0 To h - 1
                Dim offset As Int32 = y * RowModulo
                Dim x As Int32
                For x = 0 To w - 1
                    ' Per channel, an AA byte of 255 gives C0 and 0 gives C2. For example, C0 200,
                    ' AA 64 and C2 100 give (200*64+100*191+128)\255 = 125.
                    Destination(offset) = Lerp(PixelsC0(offset), PixelsAA(offset), PixelsC2(offset))
                    offset += 1
                    Destination(offset) = Lerp(PixelsC0(offset), PixelsAA(offset), PixelsC2(offset))
                    offset += 1
                    Destination(offset) = Lerp(PixelsC0(offset), PixelsAA(offset), PixelsC2(offset))
                    offset += 1
                Next x
            Next y
            Return New WELBERIABitmapClass(w, h, RowModulo, Destination, PixelFormat.Format24bppRgb)

        Catch
        End Try
        ' Any failure in GetBits, the loops or the constructor ends here, and this instance is
        ' returned itself rather than a copy.
        Return Me
    End Function

    ''' <summary>
    ''' Builds a 24bpp image from this instance (C0), the 32bpp control image BMD0 and two textures;
    ''' WhichMode chooses which D0 bytes drive the mix. Mode 0 runs Wealthing0Substitution; modes 1,
    ''' 2 and 3 run Wealthing123, Wealthing456 and Wealthing7; modes -1, -2 and -3 run the Edit,
    ''' EditCut and ADG variants. Any other mode leaves the output zero-filled, so a black image is
    ''' returned.
    ''' </summary>
    Public Function AlphaBlend3(ByVal WhichMode As Int32, _
                                ByVal BMD0 As WELBERIABitmapClass, _
                                ByVal BMGrass As WELBERIABitmapClass, _
                                ByVal BMPaving As WELBERIABitmapClass) As WELBERIABitmapClass

        If BMD0 Is Nothing Then
            Throw New ArgumentNullException("BMD0")
        End If
        If BMGrass Is Nothing Then
            Throw New ArgumentNullException("BMGrass")
        End If
        If BMPaving Is Nothing Then
            Throw New ArgumentNullException("BMPaving")
        End If
        ' Grass and Paving must be distinct objects, though two instances with equal content pass.
        ' Only BMD0 must match C0's size; the textures may have any size.
        If BMGrass Is BMPaving Then
            Throw New ArgumentException("Blend3: using a Grass = Paving")
        End If
        If BMD0.Width <> Width OrElse BMD0.Height <> Height Then
            Throw New ArgumentException("Blend3: D0 differs in size from C0")
        End If

        Try
            ' DestRowModulo also indexes SrcC0, because both are Width-wide 24bpp buffers; D0 gets
            ' its own 32bpp row size.
            Dim DestRowModulo As Int32 = zBMPRowModulo(Width, 24)
            Dim DestPixels(DestRowModulo * Height - 1) As Byte
            Dim Parameters As New BlendingData

            With Parameters
                .Width = Width
                .Height = Height
                .DestRowModulo = DestRowModulo
                .Dest = DestPixels
                .SrcC0 = Me.GetBits(PixelFormat.Format24bppRgb)
                .SrcD0 = BMD0.GetBits(PixelFormat.Format32bppArgb)
                .D0RowModulo = zBMPRowModulo(Width, 32)
                .Grass = BMGrass.GetBits(PixelFormat.Format24bppRgb)
                .GrassWidth = BMGrass.Width
                .GrassHeight = BMGrass.Height
                .Paving = BMPaving.GetBits(PixelFormat.Format24bppRgb)
                .PavingWidth = BMPaving.Width
                .PavingHeight = BMPaving.Height
                ' This is true only when both textures match C0 exactly, which lets the
                ' substitutions read them at the destination offset. Otherwise every pixel is
                ' sampled through SampleST.
                .IsSimpleCase = (Width = BMGrass.Width) And (Height = BMGrass.Height) And (Width = BMPaving.Width) And (Height = BMPaving.Height)
            End With

            Select Case WhichMode
                Case 0
                    Wealthing0Substitution(Parameters)
                Case 1
                    Wealthing123Substitution(Parameters)
                Case 2
                    Wealthing456Substitution(Parameters)
                Case 3
                    Wealthing7Substitution(Parameters)
                Case -1
                    EditSubstitution(Parameters)
                Case -2
                    EditCutSubstitution(Parameters)
                Case -3
                    ADGSubstitution(Parameters)
            End Select

            Return New WELBERIABitmapClass(Width, Height, DestRowModulo, DestPixels, PixelFormat.Format24bppRgb)

        Catch
        End Try

        ' Exceptions from GetBits, a substitution or the constructor are swallowed, and this
        ' instance is returned unchanged.
        Return Me

    End Function

    ''' <summary>
    ''' Reads D0's blue byte into v1 and its red byte into v2; GDI+ stores 32bpp ARGB pixels in
    ''' memory as B, G, R, A. The pair is split into a C0 weight and a Grass-versus-Paving weight,
    ''' and the output is Lerp(C0, v1, Lerp(Grass, v2, Paving)).
    ''' </summary>
    Private Shared Sub EditSubstitution(ByVal Parameters As BlendingData)
        Dim y As Int32
        With Parameters
            For y = 0 To .Height - 1
                Dim DestOffset As Int32 = y * .DestRowModulo
                Dim D0Offset As Int32 = y * .D0RowModulo
                Dim x As Int32
                For x = 0 To .Width - 1
                    Dim v1 As Byte = .SrcD0(D0Offset)
                    Dim H As Byte = .SrcD0(D0Offset + 1)
                    Dim v2 As Byte = .SrcD0(D0Offset + 2)

                    ' If blue equals red, the C0 weight stays blue and the inner mix is all
                    ' Paving. If blue is larger, the C0 weight becomes red and the Grass weight
                    ' becomes the excess: blue 200 and red 50 give v1 50 and v2 150. If blue is
                    ' smaller, both weights are 0 and the pixel is pure Paving.
                    If v1 = v2 Then
                        v2 = 0
                    ElseIf v1 > v2 Then
                        v1 = v2
                        ' This cannot underflow, because the branch runs only when the original
                        ' blue byte exceeds v2.
                        v2 = CByte(.SrcD0(D0Offset) - v2)
                    Else
                        v1 = 0
                        v2 = 0
                    End If

                    ' In the simple case Grass and Paving share C0's size and 24bpp layout, so the
                    ' destination offset addresses the same pixel in all three buffers.
                    If .IsSimpleCase Then
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), v1, Lerp(.Grass(DestOffset), v2, .Paving(DestOffset)))
                        DestOffset += 1
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), v1, Lerp(.Grass(DestOffset), v2, .Paving(DestOffset)))
                        DestOffset += 1
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), v1, Lerp(.Grass(DestOffset), v2, .Paving(DestOffset)))
                        DestOffset += 1
                    Else
                        ' s and t run from 0 at the first pixel to 1 at the last, so C0's corners
                        ' map onto the texture corners whatever its size; x 50 of Width 101 gives
                        ' s 0.5.
                        Dim s As Double = CDbl(x) / CDbl(.Width - 1)
                        Dim t As Double = CDbl(y) / CDbl(.Height - 1)
                        Dim ColG() As Byte = SampleST(.Grass, .GrassWidth, .GrassHeight, s, t)
                        Dim ColP() As Byte = SampleST(.Paving, .PavingWidth, .PavingHeight, s, t)
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), v1, Lerp(ColG(0), v2, ColP(0)))
                        DestOffset += 1
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), v1, Lerp(ColG(1), v2, ColP(1)))
                        DestOffset += 1
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), v1, Lerp(ColG(2), v2, ColP(2)))
                        DestOffset += 1
                    End If

                    ' D0 pixels are 4 bytes wide, while DestOffset has already moved 3 bytes
                    ' through the channel writes.
                    D0Offset += 4

                Next x
            Next y
        End With
    End Sub

    ''' <summary>
    ''' Applies the same blue/red weight split and the same two-level Lerp as EditSubstitution, over
    ''' the same offsets.
    ''' </summary>
    Private Shared Sub EditCutSubstitution(ByVal Parameters As BlendingData)
        Dim y As Int32
        With Parameters
            For y = 0 To .Height - 1
                Dim DestOffset As Int32 = y * .DestRowModulo
                Dim D0Offset As Int32 = y * .D0RowModulo
                Dim x As Int32
                For x = 0 To .Width - 1
                    Dim v1 As Byte = .SrcD0(D0Offset)
                    Dim H As Byte = .SrcD0(D0Offset + 1)
                    Dim v2 As Byte = .SrcD0(D0Offset + 2)

                    If v1 = v2 Then
                        v2 = 0
                    ElseIf v1 > v2 Then
                        v1 = v2
                        v2 = CByte(.SrcD0(D0Offset) - v2)
                    Else
                        v1 = 0
                        v2 = 0
                    End If
                    If H > 0 Then H = 1

                    If .IsSimpleCase Then
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), v1, Lerp(.Grass(DestOffset), v2, .Paving(DestOffset)))
                        DestOffset += 1
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), v1, Lerp(.Grass(DestOffset), v2, .Paving(DestOffset)))
                        DestOffset += 1
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), v1, Lerp(.Grass(DestOffset), v2, .Paving(DestOffset)))
                        DestOffset += 1
                    Else
                        Dim s As Double = CDbl(x) / CDbl(.Width - 1)
                        Dim t As Double = CDbl(y) / CDbl(.Height - 1)
                        Dim ColG() As Byte = SampleST(.Grass, .GrassWidth, .GrassHeight, s, t)
                        Dim ColP() As Byte = SampleST(.Paving, .PavingWidth, .PavingHeight, s, t)
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), v1, Lerp(ColG(0), v2, ColP(0)))
                        DestOffset += 1
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), v1, Lerp(ColG(1), v2, ColP(1)))
                        DestOffset += 1
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), v1, Lerp(ColG(2), v2, ColP(2)))
                        DestOffset += 1
                    End If

                    D0Offset += 4

                Next x
            Next y
        End With
    End Sub

    ''' <summary>
    ''' Uses D0's green byte as a mask: zero gives a black pixel and any other value copies C0's
    ''' pixel unchanged. The textures are not read.
    ''' </summary>
    Private Shared Sub ADGSubstitution(ByVal Parameters As BlendingData)
        Dim y As Int32
        With Parameters
            For y = 0 To .Height - 1
                Dim DestOffset As Int32 = y * .DestRowModulo
                ' Starting at +1 points at the green byte of each B, G, R, A pixel, and stepping
                ' by 4 keeps it there.
                Dim D0Offset As Int32 = y * .D0RowModulo + 1
                Dim x As Int32
                For x = 0 To .Width - 1
                    If .SrcD0(D0Offset) = 0 Then
                        .Dest(DestOffset) = 0
                        DestOffset += 1
                        .Dest(DestOffset) = 0
                        DestOffset += 1
                        .Dest(DestOffset) = 0
                        DestOffset += 1
                    Else
                        .Dest(DestOffset) = .SrcC0(DestOffset)
                        DestOffset += 1
                        .Dest(DestOffset) = .SrcC0(DestOffset)
                        DestOffset += 1
                        .Dest(DestOffset) = .SrcC0(DestOffset)
                        DestOffset += 1
                    End If
                    D0Offset += 4
                Next x
            Next y
        End With
    End Sub

    ''' <summary>
    ''' Blends C0 with Grass, using D0's green byte as C0's weight. Green 255 keeps C0, 0 gives
    ''' Grass and 128 gives roughly half of each; Paving is not read.
    ''' </summary>
    Private Shared Sub Wealthing0Substitution(ByVal Parameters As BlendingData)
        Dim y As Int32
        With Parameters
            For y = 0 To .Height - 1
                Dim DestOffset As Int32 = y * .DestRowModulo
                Dim D0Offset As Int32 = y * .D0RowModulo + 1
                Dim x As Int32
                For x = 0 To .Width - 1
                    If .IsSimpleCase Then
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), .SrcD0(D0Offset), .Grass(DestOffset))
                        DestOffset += 1
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), .SrcD0(D0Offset), .Grass(DestOffset))
                        DestOffset += 1
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), .SrcD0(D0Offset), .Grass(DestOffset))
                        DestOffset += 1
                    Else
                        Dim s As Double = CDbl(x) / CDbl(.Width - 1)
                        Dim t As Double = CDbl(y) / CDbl(.Height - 1)
                        Dim ColG() As Byte = SampleST(.Grass, .GrassWidth, .GrassHeight, s, t)
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), .SrcD0(D0Offset), ColG(0))
                        DestOffset += 1
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), .SrcD0(D0Offset), ColG(1))
                        DestOffset += 1
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), .SrcD0(D0Offset), ColG(2))
                        DestOffset += 1
                    End If
                    D0Offset += 4
                Next x
            Next y
        End With
    End Sub
    ''' <summary>
    ''' D1 is D0's blue byte and D2 its green byte. They are split by the same rule as in
    ''' EditSubstitution, with green in place of red, before the same two-level Lerp.
    ''' </summary>
    Private Shared Sub Wealthing123Substitution(ByVal Parameters As BlendingData)
        Dim y As Int32
        With Parameters
            For y = 0 To .Height - 1
                Dim DestOffset As Int32 = y * .DestRowModulo
                Dim D0Offset As Int32 = y * .D0RowModulo
                Dim x As Int32
                For x = 0 To .Width - 1
                    Dim D1 As Byte = .SrcD0(D0Offset)
                    Dim D2 As Byte = .SrcD0(D0Offset + 1)
                    ' For example, blue 180 and green 60 give D1 60 and D2 120, so the result is
                    ' Lerp(C0, 60, Lerp(Grass, 120, Paving)).
                    If D1 = D2 Then
                        D2 = 0
                    ElseIf D1 > D2 Then
                        D1 = D2
                        ' Re-reads the blue byte because D1 already holds green at this point.
                        D2 = CByte(.SrcD0(D0Offset) - D2)
                    Else
                        D1 = 0
                        D2 = 0
                    End If


                    If .IsSimpleCase Then
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), D1, Lerp(.Grass(DestOffset), D2, .Paving(DestOffset)))
                        DestOffset += 1
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), D1, Lerp(.Grass(DestOffset), D2, .Paving(DestOffset)))
                        DestOffset += 1
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), D1, Lerp(.Grass(DestOffset), D2, .Paving(DestOffset)))
                        DestOffset += 1
                    Else
                        Dim s As Double = CDbl(x) / CDbl(.Width - 1)
                        Dim t As Double = CDbl(y) / CDbl(.Height - 1)
                        Dim ColG() As Byte = SampleST(.Grass, .GrassWidth, .GrassHeight, s, t)
                        Dim ColP() As Byte = SampleST(.Paving, .PavingWidth, .PavingHeight, s, t)
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), D1, Lerp(ColG(0), D2, ColP(0)))
                        DestOffset += 1
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), D1, Lerp(ColG(1), D2, ColP(1)))
                        DestOffset += 1
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), D1, Lerp(ColG(2), D2, ColP(2)))
                        DestOffset += 1
                    End If
                    D0Offset += 4
                Next x
            Next y
        End With
    End Sub
    ''' <summary>
    ''' Same as Wealthing123Substitution, but D0's red byte at offset +2 takes the place of blue and
    ''' is compared against green.
    ''' </summary>
    Private Shared Sub Wealthing456Substitution(ByVal Parameters As BlendingData)
        Dim y As Int32
        With Parameters
            For y = 0 To .Height - 1
                Dim DestOffset As Int32 = y * .DestRowModulo
                Dim D0Offset As Int32 = y * .D0RowModulo
                Dim x As Int32
                For x = 0 To .Width - 1
                    Dim D1 As Byte = .SrcD0(D0Offset + 2)
                    Dim D2 As Byte = .SrcD0(D0Offset + 1)
                    If D1 = D2 Then
                        D2 = 0
                    ElseIf D1 > D2 Then
                        D1 = D2
                        ' Re-reads red because D1 was just overwritten; the branch guarantees red
                        ' exceeds D2, so no underflow occurs.
                        D2 = CByte(.SrcD0(D0Offset + 2) - D2)
                    Else
                        D1 = 0
                        D2 = 0
                    End If


                    If .IsSimpleCase Then
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), D1, Lerp(.Grass(DestOffset), D2, .Paving(DestOffset)))
                        DestOffset += 1
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), D1, Lerp(.Grass(DestOffset), D2, .Paving(DestOffset)))
                        DestOffset += 1
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), D1, Lerp(.Grass(DestOffset), D2, .Paving(DestOffset)))
                        DestOffset += 1
                    Else
                        Dim s As Double = CDbl(x) / CDbl(.Width - 1)
                        Dim t As Double = CDbl(y) / CDbl(.Height - 1)
                        Dim ColG() As Byte = SampleST(.Grass, .GrassWidth, .GrassHeight, s, t)
                        Dim ColP() As Byte = SampleST(.Paving, .PavingWidth, .PavingHeight, s, t)
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), D1, Lerp(ColG(0), D2, ColP(0)))
                        DestOffset += 1
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), D1, Lerp(ColG(1), D2, ColP(1)))
                        DestOffset += 1
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), D1, Lerp(ColG(2), D2, ColP(2)))
                        DestOffset += 1
                    End If
                    D0Offset += 4
                Next x
            Next y
        End With
    End Sub
    ''' <summary>
    ''' Same split again, this time with D0's alpha byte at offset +3 compared against green.
    ''' </summary>
    Private Shared Sub Wealthing7Substitution(ByVal Parameters As BlendingData)
        Dim y As Int32
        With Parameters
            For y = 0 To .Height - 1
                Dim DestOffset As Int32 = y * .DestRowModulo
                Dim D0Offset As Int32 = y * .D0RowModulo
                Dim x As Int32
                For x = 0 To .Width - 1
                    Dim D1 As Byte = .SrcD0(D0Offset + 3)
                    Dim D2 As Byte = .SrcD0(D0Offset + 1)
                    If D1 = D2 Then
                        D2 = 0
                    ElseIf D1 > D2 Then
                        D1 = D2
                        D2 = CByte(.SrcD0(D0Offset + 3) - D2)
                    Else
                        D1 = 0
                        D2 = 0
                    End If


                    If .IsSimpleCase Then
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), D1, Lerp(.Grass(DestOffset), D2, .Paving(DestOffset)))
                        DestOffset += 1
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), D1, Lerp(.Grass(DestOffset), D2, .Paving(DestOffset)))
                        DestOffset += 1
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), D1, Lerp(.Grass(DestOffset), D2, .Paving(DestOffset)))
                        DestOffset += 1
                    Else
                        Dim s As Double = CDbl(x) / CDbl(.Width - 1)
                        Dim t As Double = CDbl(y) / CDbl(.Height - 1)
                        Dim ColG() As Byte = SampleST(.Grass, .GrassWidth, .GrassHeight, s, t)
                        Dim ColP() As Byte = SampleST(.Paving, .PavingWidth, .PavingHeight, s, t)
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), D1, Lerp(ColG(0), D2, ColP(0)))
                        DestOffset += 1
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), D1, Lerp(ColG(1), D2, ColP(1)))
                        DestOffset += 1
                        .Dest(DestOffset) = Lerp(.SrcC0(DestOffset), D1, Lerp(ColG(2), D2, ColP(2)))
                        DestOffset += 1
                    End If
                    D0Offset += 4
                Next x
            Next y
        End With
    End Sub
    'all rail planes
    Public Function AlphaBlend4(ByVal BMD0 As WELBERIABitmapClass, _
                                ByVal BMSleeper As WELBERIABitmapClass, _
                                ByVal BMBallast As WELBERIABitmapClass, _
                                ByVal BMRail As WELBERIABitmapClass) As WELBERIABitmapClass

        ' Layers three rail textures over C0 using all four D0 bytes: blue weights Sleeper against
        ' Ballast, squared red weights Rail over that mix, and alpha weights the rail layers
        ' against C0. Green acts as an on/off mask. Pixels where blue, green and red are equal
        ' copy C0 unchanged.
        If BMD0 Is Nothing Then
            Throw New ArgumentNullException("BMD0")
        End If
        If BMSleeper Is Nothing Then
            Throw New ArgumentNullException("BMSleeper")
        End If
        If BMBallast Is Nothing Then
            Throw New ArgumentNullException("BMBallast")
        End If
        If BMRail Is Nothing Then
            Throw New ArgumentNullException("BMRail")
        End If
        ' Only Sleeper and Ballast must be different objects; Rail may be the same instance as
        ' either of them.
        If BMSleeper Is BMBallast Then
            Throw New InvalidOperationException("Blend4: using a Grass = Paving")
        End If
        If BMD0.Width <> Width OrElse BMD0.Height <> Height Then
            Throw New InvalidOperationException("Blend3: D0 differs in size from C0")
        End If

        Try
            Dim PixelsC0() As Byte = Me.GetBits(PixelFormat.Format24bppRgb)
            Dim w0 As Int32 = Width
            Dim h0 As Int32 = Height
            Dim RowModulo As Int32 = zBMPRowModulo(w0, 24)
            Dim Destination(RowModulo * h0 - 1) As Byte
            Dim PixelsSleeper() As Byte = BMSleeper.GetBits(PixelFormat.Format24bppRgb)
            Dim wS As Int32 = BMSleeper.Width : Dim hS As Int32 = BMSleeper.Height
            Dim PixelsBallast() As Byte = BMBallast.GetBits(PixelFormat.Format24bppRgb)
            Dim wB As Int32 = BMBallast.Width : Dim hB As Int32 = BMBallast.Height
            Dim PixelsRail() As Byte = BMRail.GetBits(PixelFormat.Format24bppRgb)
            Dim wR As Int32 = BMRail.Width : Dim hR As Int32 = BMRail.Height
            Dim PixelsD0() As Byte = BMD0.GetBits(PixelFormat.Format32bppArgb)
            Dim D0RowModulo As Int32 = zBMPRowModulo(w0, 32)


            ' This is true only if all three textures match C0's size. A single mismatch sends
            ' every blended pixel through SampleST for all three textures.
            Dim simple As Boolean = (w0 = wS) And (w0 = wB) And (w0 = wR) _
              And (h0 = hS) And (h0 = hB) And (h0 = hR)

            Dim offset24 As Int32 'to be incremented *3
            Dim offset32 As Int32 'to be incremented *4
            Dim x As Int32
            Dim y As Int32
            For y = 0 To h0 - 1
                offset24 = y * RowModulo
                offset32 = y * D0RowModulo

                For x = 0 To w0 - 1

                    Dim v1 As Byte = PixelsD0(offset32) 'min of B+G
                    Dim v2 As Byte = PixelsD0(offset32 + 1) 'dif  or zero
                    Dim v3 As Byte = PixelsD0(offset32 + 2) 'max
                    Dim v4 As Byte = PixelsD0(offset32 + 3) '128+A
                    ' Equal blue, green and red bytes, including all zero, leave the pixel as C0,
                    ' and the green mask below is not applied.
                    If (v2 = v1) AndAlso (v2 = v3) Then
                        Destination(offset24) = PixelsC0(offset24)
                        offset24 += 1
                        Destination(offset24) = PixelsC0(offset24)
                        offset24 += 1
                        Destination(offset24) = PixelsC0(offset24)
                        offset24 += 1
                    Else
                        ' Green becomes a 0/1 factor: 0 turns the pixel black and any other value
                        ' keeps the blend. One times a Byte always fits back in CByte.
                        If v2 > 0 Then v2 = 1
                        ' Squares red onto 0..255, so the Rail weight rises slowly for low red
                        ' values: red 128 gives 16384\255 = 64, and red 255 stays 255.
                        Dim v3Approx As Byte = CByte(CInt(v3) * v3 \ 255)
                        If simple Then
                            ' Innermost, blue picks Sleeper (255) versus Ballast (0). Then
                            ' v3Approx picks Rail versus that mix, and finally alpha picks the
                            ' rail layers versus C0.
                            Destination(offset24) = CByte(v2 * Lerp(Lerp(PixelsRail(offset24), v3Approx, Lerp(PixelsSleeper(offset24), v1, PixelsBallast(offset24))), v4, PixelsC0(offset24)))
                            offset24 += 1
                            Destination(offset24) = CByte(v2 * Lerp(Lerp(PixelsRail(offset24), v3Approx, Lerp(PixelsSleeper(offset24), v1, PixelsBallast(offset24))), v4, PixelsC0(offset24)))
                            offset24 += 1
                            Destination(offset24) = CByte(v2 * Lerp(Lerp(PixelsRail(offset24), v3Approx, Lerp(PixelsSleeper(offset24), v1, PixelsBallast(offset24))), v4, PixelsC0(offset24)))
                            offset24 += 1
                        Else
                            Dim s As Double = CDbl(x) / CDbl(w0 - 1)
                            Dim t As Double = CDbl(y) / CDbl(h0 - 1)
                            ' Each texture is sampled at the same normalized point, so textures of
                            ' different sizes still line up corner to corner with C0.
                            Dim ColS() As Byte = SampleST(PixelsSleeper, wS, hS, s, t)
                            Dim ColB() As Byte = SampleST(PixelsBallast, wB, hB, s, t)
                            Dim ColR() As Byte = SampleST(PixelsRail, wR, hR, s, t)
                            Destination(offset24) = CByte(v2 * Lerp(Lerp(ColR(0), v3Approx, Lerp(ColS(0), v1, ColB(0))), v4, PixelsC0(offset24)))
                            offset24 += 1
                            Destination(offset24) = CByte(v2 * Lerp(Lerp(ColR(1), v3Approx, Lerp(ColS(1), v1, ColB(1))), v4, PixelsC0(offset24)))
                            offset24 += 1
                            Destination(offset24) = CByte(v2 * Lerp(Lerp(ColR(2), v3Approx, Lerp(ColS(2), v1, ColB(2))), v4, PixelsC0(offset24)))
                            offset24 += 1
                        End If
                    End If
                    ' Advances D0 by one 4-byte pixel; offset24 has already moved 3 bytes in
                    ' whichever branch ran.
                    offset32 += 4
                Next x
            Next y

            Return New WELBERIABitmapClass(Width, Height, RowModulo, Destination, PixelFormat.Format24bppRgb)

        Catch
        End Try

        ' Failures inside the Try are swallowed and this instance is returned; the argument checks
        ' above still throw.
        Return Me
    End Function 'AlphaBlend4

    ''' <summary>
    ''' Centres the signed difference v2 - v1 on 128 and clamps it to a byte. For example, v1 10 and
    ''' v2 30 give 148, while v1 200 and v2 10 give -62, which is clamped to 0.
    ''' </summary>
    Private Shared Function diff(ByVal v1 As Byte, ByVal v2 As Byte) As Byte
        Dim v3 As Int32 = 128 + v2 - v1
        If v3 < 0 Then v3 = 0
        If v3 > 255 Then v3 = 255
        Return CByte(v3)
    End Function
    ''' <summary>
    ''' Mixes c1 and c2 with a as c1's weight out of 255, and adding 128 before the integer division
    ''' rounds to nearest. An a of 255 returns exactly c1 and an a of 0 exactly c2. With all inputs
    ''' in 0..255 the result is at most (255*255+128)\255 = 255, so it always fits a Byte.
    ''' </summary>
    Private Shared Function Lerp(ByVal c1 As Int32, ByVal a As Int32, ByVal c2 As Int32) As Byte
        Return CByte((c1 * a + c2 * (255 - a) + 128) \ 255)
    End Function
    ''' <summary>
    ''' This is a bilinear sample at normalized s,t in 0..1. Every caller hands in a 24bpp buffer,
    ''' so there are 3 channels. With three channels, ret(3) is set to 255.
    ''' </summary>
    Private Shared Function SampleST(ByVal src() As Byte, ByVal w As Int32, ByVal h As Int32, ByVal s As Double, ByVal t As Double) As Byte()
        Dim ret(3) As Byte
        ' The row size is derived from the buffer length, so src must hold exactly h rows of equal
        ' size for rows to line up.
        Dim RowModulo As Int32 = src.Length \ h
        Dim NumChannels As Int32 = BytesPerPixel(PixelFormat.Format24bppRgb)
        ' Fix truncates toward zero, which is floor for s and t in 0..1. With w 5 and s 0.6, x is
        ' 2.4, so column 2 weighs 0.6 and column 3 weighs 0.4.
        Dim x As Double = s * (w - 1)
        Dim x1 As Int32 = CInt(Fix(x))
        x -= x1
        Dim y As Double = t * (h - 1)
        Dim y1 As Int32 = CInt(Fix(y))
        y -= y1
        ' The four neighbours are the top-left pixel, the pixel to its right, the pixel below and
        ' the pixel below-right.
        Dim offset1 As Int32 = y1 * RowModulo + x1 * NumChannels
        Dim offset2 As Int32 = offset1 + NumChannels
        Dim offset3 As Int32 = offset1 + RowModulo
        Dim offset4 As Int32 = offset3 + NumChannels
        Dim k As Int32 = 0
        While k < NumChannels
            ' At s or t equal to 1 the right or lower neighbour may fall in padding, in the next
            ' row or past the end, but its weight x or y is then 0. Clamping to the last byte
            ' keeps the index in range without changing the result.
            If offset1 >= src.Length Then offset1 = src.Length - 1
            If offset2 >= src.Length Then offset2 = src.Length - 1
            If offset3 >= src.Length Then offset3 = src.Length - 1
            If offset4 >= src.Length Then offset4 = src.Length - 1
            ' CByte rounds the weighted sum to the nearest byte. For example, a top pair of 100
            ' and 200 at x 0.4 gives 140 before the vertical mix.
            ret(k) = CByte((src(offset1) * (1 - x) + src(offset2) * (x)) * (1 - y) + (src(offset3) * (1 - x) + src(offset4) * (x)) * (y))
            offset1 += 1
            offset2 += 1
            offset3 += 1
            offset4 += 1
            k += 1
        End While
        If NumChannels = 3 Then
            ret(3) = 255
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Returns a 32bpp ARGB copy of this instance whose alpha comes from the blue byte of BitmapA's
    ''' 24bpp pixel at the same position. If BitmapA's size differs, every alpha is 255 instead of
    ''' an exception being thrown.
    ''' </summary>
    Public Function MergeAlpha(ByVal BitmapA As WELBERIABitmapClass) As WELBERIABitmapClass
        If BitmapA Is Nothing Then
            Throw New ArgumentNullException("BitmapA")
        End If

        Try
            Dim w As Int32 = Width '[width of this instance]
            Dim h As Int32 = Height
            ' DoCheck also guards the indexing, because PixelsA is read with this image's offsets,
            ' which are valid only when both images share a size.
            Dim DoCheck As Boolean = (w = BitmapA.Width) And (h = BitmapA.Height)
            Dim DstRowModulo As Int32 = zBMPRowModulo(Width, 32) '[RGB + A]
            Dim PixelsD(DstRowModulo * h - 1) As Byte
            Dim PixelsC() As Byte = GetBits(PixelFormat.Format24bppRgb)
            Dim PixelsA() As Byte = BitmapA.GetBits(PixelFormat.Format24bppRgb)

            Dim SrcRowModulo As Int32 = zBMPRowModulo(w, 24)

            'lookup in the A bitmap
            For y As Int32 = 0 To h - 1
                Dim offset24 As Int32 = y * SrcRowModulo
                Dim offset32 As Int32 = y * DstRowModulo
                For x As Int32 = 0 To w - 1
                    Dim aval As Int32
                    If DoCheck Then
                        aval = PixelsA(offset24)
                    Else
                        aval = 255
                    End If
                    Dim AlphaB As Byte = CByte(aval)
                    ' Blue, green and red are copied in order and the alpha byte is appended,
                    ' turning each 3-byte source pixel into a 4-byte one.
                    PixelsD(offset32) = PixelsC(offset24)
                    offset24 += 1
                    offset32 += 1
                    PixelsD(offset32) = PixelsC(offset24)
                    offset24 += 1
                    offset32 += 1
                    PixelsD(offset32) = PixelsC(offset24)
                    offset24 += 1
                    offset32 += 1
                    PixelsD(offset32) = AlphaB
                    offset32 += 1
                Next x
            Next y
            Return New WELBERIABitmapClass(w, h, DstRowModulo, PixelsD, PixelFormat.Format32bppArgb)

        Catch
        End Try

        ' Failures after the null check are swallowed, and this instance is returned unchanged.
        Return Me
    End Function

End Class
