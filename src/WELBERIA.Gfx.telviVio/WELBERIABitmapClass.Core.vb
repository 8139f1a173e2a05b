Option Explicit On
Option Strict On
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Partial Public Class WELBERIABitmapClass : Implements IDisposable

#Region "Minor functions"

    'Bitmap rows start on 4-byte stroke offsets.
    'This function maps a width to the modulo offset.
    Private Shared Function zBMPRowModulo(ByVal Width As Int32, ByVal BitsPerPixel As Int32) As Int32
        ' Example: width 3 at 24 bpp is 72 bits, so (72+31)>>5 = 3 words, or 12 bytes. Width 1
        ' gives 4.
        Return (((Width * BitsPerPixel) + 31) >> 5) << 2
    End Function

    'Public access to the row modulo calculation
    Public Shared Function BitmapRowModulo(ByVal Width As Int32, ByVal BitsPerPixel As Int32) As Int32
        Return zBMPRowModulo(Width, BitsPerPixel)
    End Function

    'Opens a bitmap file. BMP files are read directly, anything else
    '  (or a failed BMP read) is loaded with GDI+.
    Public Shared Function FromFile(ByVal FullPath As String) As WELBERIABitmapClass
        Dim retbm As WELBERIABitmapClass

        Dim rawbits() As Byte
        Dim W As Int32
        Dim H As Int32
        Dim pf As PixelFormat
        retbm = Nothing
        If Right(FullPath, 3).ToUpper = "BMP" Then
            If BMPReadFile(FullPath, W, H, rawbits, pf) = 0 Then
                ' Stride is taken as the buffer length divided by the row count, so the buffer
                ' must hold exactly H rows with no trailing bytes. Example: 10x4 at 24 bpp is 32
                ' bytes per row, so 128 \ 4 = 32.
                retbm = New WELBERIABitmapClass(W, H, rawbits.Length \ H, rawbits, pf)
            End If
        End If

        ' The byte-array constructor leaves zBM Nothing when construction throws, so that case
        ' also falls back to GDI+.
        If retbm Is Nothing OrElse retbm.zBM Is Nothing Then
            MsgBox("Reverting to loading with GDI+ : bm= " & CType(retbm IsNot Nothing, String) & vbCrLf & FullPath)
            ' The result is never Nothing, but BM can be Nothing if the file is missing or
            ' unreadable.
            retbm = New WELBERIABitmapClass(FullPath)
        End If

        ' DrawImage without a destination size scales by the image resolution, so fixing 96 dpi
        ' keeps the drawn size independent of the file's stored resolution.
        If Not retbm.BM Is Nothing Then retbm.BM.SetResolution(96, 96)
        Return retbm

    End Function

#End Region

#Region "IDisposable"
    'Standard implementation of IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                ' Release managed resources
                If zBMisLocked Then UnlockBits()
                If Not zBM Is Nothing Then zBM.Dispose()
                zRefCount -= 1
            End If
        End If
        Me.disposed = True
    End Sub
#End Region

#Region "CTors"

    'Replacement for classic constructor
    Public Sub New(ByVal bm As Bitmap)
        ' The instance takes ownership of bm, and Dispose disposes it.
        zBM = bm
        zDiskFormat = Imaging.PixelFormat.Undefined
        zRefCount += 1
    End Sub

    Public Function Clone() As WELBERIABitmapClass
        Return New WELBERIABitmapClass(CType(zBM.Clone, Bitmap))
    End Function

    'Create from scratch
    Public Sub New(ByVal Width As Int32, Height As Int32, ByVal PixelFormat As Imaging.PixelFormat)
        zBM = New Bitmap(Width, Height, PixelFormat)
        zDiskFormat = Imaging.PixelFormat.Undefined
        zRefCount += 1
    End Sub

    Private Sub New(ByVal FullPath As String)
        Dim bm2 As Bitmap = Nothing
        zBM = Nothing
        Try
            If IO.File.Exists(FullPath) Then
                ' A Bitmap opened from a file keeps that file locked while it lives. Copying into
                ' zBM and disposing bm2 in Finally releases the file.
                bm2 = New Bitmap(FullPath)
                If Not bm2 Is Nothing Then
                    'The disk format
                    zDiskFormat = bm2.PixelFormat
                    ' If LoadBMP32ARGB returns Nothing, zBM stays Nothing and zDiskFormat stays
                    ' 32bppRgb. There is no GDI+ fallback on this path.
                    If bm2.PixelFormat = Imaging.PixelFormat.Format32bppRgb And UCase(Right(FullPath, 3)) = "BMP" Then
                        zBM = LoadBMP32ARGB(FullPath)
                        If Not zBM Is Nothing Then zDiskFormat = Imaging.PixelFormat.Format32bppArgb
                    Else
                        ' The Bitmap(Image) copy is 32bppArgb whatever the file held, which is why
                        ' the original format is saved in zDiskFormat first.
                        zBM = New Bitmap(bm2)
                    End If
                Else
                    zBM = Nothing
                    zDiskFormat = Imaging.PixelFormat.Undefined
                End If
            End If
        Catch
            zBM = Nothing
        Finally
            If bm2 IsNot Nothing Then
                bm2.Dispose()
            End If
        End Try

        ' The instance is counted even when zBM ends up Nothing, matching the decrement in
        ' Dispose.
        zRefCount += 1
    End Sub

    'Create from byte array
    <Security.Permissions.PermissionSet(Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
    Public Sub New(ByVal Width As Int32, Height As Int32, ByVal Stride As Int32, ByVal PixBits() As Byte, ByVal PixelFormat As Imaging.PixelFormat)
        If PixBits Is Nothing Then Throw New ArgumentNullException("PixBits")
        Dim BMD As Imaging.BitmapData = Nothing
        Try

            zBM = New Bitmap(Width, Height, PixelFormat)
            If Not zBM Is Nothing Then
                BMD = zBM.LockBits(New Rectangle(0, 0, Width, Height), Imaging.ImageLockMode.WriteOnly, PixelFormat)
                ' Height*Stride bytes are copied in one block, so Stride must equal the GDI+
                ' stride for this width and format, and PixBits must be at least that long. Rows
                ' are not repacked.
                Runtime.InteropServices.Marshal.Copy(PixBits, 0, BMD.Scan0, Height * Stride)
                zBM.UnlockBits(BMD)
            End If
        Catch
            ' A failed copy leaves the new bitmap unlocked and blank.
            If BMD IsNot Nothing Then zBM.UnlockBits(BMD)
            MsgBox("New WELBERIABitmap failed Pixbits.length = " & PixBits.Length.ToString & _
                ", CopySize = " & (Height * Stride).ToString)

        End Try

        ' The instance is counted even when the copy failed, matching the decrement in Dispose.
        zRefCount += 1 'read: live instance count
        zDiskFormat = Imaging.PixelFormat.Undefined

    End Sub
#End Region

#Region "See Also RVTBITMAP Accessor Properties partial class"
    'Basic bitmap parameters, these are kept readonly so as to impose some sense of control on the class.
    'To get the GDI+ bitmap use the BM() function
    ReadOnly Property Width() As Int32
        Get
            Return zBM.Width
        End Get
    End Property

    ReadOnly Property Height() As Int32
        Get
            Return zBM.Height
        End Get
    End Property

    ReadOnly Property PixelFormat() As Imaging.PixelFormat
        Get
            Return zBM.PixelFormat
        End Get
    End Property

    'GDIP PixelFormat for bitmap on the disk. This property should be monitored and presented as read-only
    ReadOnly Property DiskFormat() As Imaging.PixelFormat
        Get
            Return zDiskFormat
        End Get
    End Property

    ReadOnly Property BPP() As Int32
        Get
            Return BitsPerPixel(zBM.PixelFormat)
        End Get
    End Property

    'Number of live instances
    Public Shared ReadOnly Property RefCount() As Int32
        Get
            Return zRefCount
        End Get
    End Property

    'A GDI+ Graphics object for drawing on the bitmap
    Public Function Graphics() As System.Drawing.Graphics
        ' The caller owns the returned Graphics and must dispose it.
        Return System.Drawing.Graphics.FromImage(zBM)
    End Function

    Public Function LockStride() As Int32
        ' The sign is dropped, so a bottom-up layout can't be told from this value.
        If zBMisLocked Then Return Math.Abs(zBitmapData.Stride) Else Throw New InvalidOperationException("Bitmap not locked")
    End Function

    Public Function LockScan0() As IntPtr
        If zBMisLocked Then Return zBitmapData.Scan0 Else Throw New InvalidOperationException("Bitmap not locked")
    End Function

    'Get the bitmap member BM and put that inside VB.Net PictureBoxes etc
    ReadOnly Property BM() As Bitmap
        Get
            Return zBM
        End Get
    End Property
#End Region

#Region "Lock, Unlock and get bytes"
    Public Enum BMLockMode
        [READ] = ImageLockMode.[ReadOnly]
        [WRITE] = ImageLockMode.[WriteOnly]
        [READWRITE] = ImageLockMode.[ReadWrite]
        [USER_WRITE] = ImageLockMode.[WriteOnly] Or ImageLockMode.UserInputBuffer
        [USER_READWRITE] = ImageLockMode.[ReadWrite] Or ImageLockMode.UserInputBuffer
    End Enum

    'Applies default bounds
    Function LockBits(ByVal LockMode As BMLockMode, ByVal PixelFormat As PixelFormat, ByRef PixBits() As Byte) As Int32
        ' BMLockMode values equal the ImageLockMode ones, so the cast passes the flags unchanged.
        ' The USER_ modes carry UserInputBuffer and select the pinned-array path.
        Return LockBits(0, 0, Me.Width, Me.Height, CType(LockMode, System.Drawing.Imaging.ImageLockMode), PixelFormat, PixBits)
    End Function

    'Similar to the regular VB.NET/GDI+ format, with some tweaks
    ' 1 - Pixel format is NOT checked, so when you unlock you should pass the same pixel format as the one that is used here
    ' 2 - In user buffered mode the supplied array is pinned; if it is of the wrong length it is resized first,
    '     and you will lose the reference to the original array
    ' 3 - Otherwise the bitmap's own buffer is locked and a copy of it is returned in a new array
    <System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
    Function LockBits(ByVal x As Integer, ByVal y As Integer, ByVal RectWidth As Integer, ByVal RectHeight As Integer, ByVal LockMode As System.Drawing.Imaging.ImageLockMode, ByVal PixelFormat As System.Drawing.Imaging.PixelFormat, ByRef PixBits() As Byte) As Int32
        If PixBits Is Nothing Then Throw New ArgumentNullException("PixBits")
        ' Only one lock is allowed per instance. A second call returns -2 without touching
        ' PixBits, and success returns 0.
        If zBMisLocked Then Return -2

        Dim rect As New Rectangle(x, y, RectWidth, RectHeight)

        If (LockMode And Imaging.ImageLockMode.UserInputBuffer) = ImageLockMode.UserInputBuffer Then
            'Use caller supplied buffer, resized to the locked area if needed
            zBitmapData = New Imaging.BitmapData
            With zBitmapData
                .Width = RectWidth
                ' This stride is always positive, so the buffer is laid out top-down with each row
                ' padded to 4 bytes. Example: 10 pixels at 24 bpp give (240+31)>>5<<2 = 32 bytes.
                .Stride = zBMPRowModulo(RectWidth, BitsPerPixel(PixelFormat))
                .Height = RectHeight
                .PixelFormat = PixelFormat

                Dim ByteCount As Int32 = RectHeight * .Stride

                If PixBits.Length <> ByteCount Then
                    ' ReDim Preserve allocates a new array, and because PixBits is ByRef the
                    ' caller's variable now refers to it. The resize happens before pinning, so
                    ' the pinned array is the one the caller holds.
                    ReDim Preserve PixBits(0 To ByteCount - 1)
                End If

                'Pin the supplied array
                zArrayLock = GCHandle.Alloc(PixBits, GCHandleType.Pinned)
                .Scan0 = zArrayLock.AddrOfPinnedObject
            End With
            zBitmapData = zBM.LockBits(rect, LockMode, PixelFormat, zBitmapData)

        Else
            'Use the bitmap's own buffer, and return a copy for the convenience of the caller.
            '  Don't pin anything; the bitmap's own buffer is pinned in memory until Unlocked
            zBitmapData = zBM.LockBits(rect, LockMode, PixelFormat)
            ' In this mode PixBits is only a snapshot, so changes made to it never reach the
            ' bitmap, even under WRITE or READWRITE. Writes must go through LockScan0, or use a
            ' USER_ mode so the pinned array is copied back on UnlockBits.
            Dim NBytes As Int32 = zBitmapData.Height * Math.Abs(zBitmapData.Stride)
            ReDim PixBits(0 To NBytes - 1)
            Marshal.Copy(zBitmapData.Scan0, PixBits, 0, NBytes)
        End If
        zBMisLocked = True
        Return 0
    End Function

    'Unlock the bitmap and release a pinned user buffer
    <System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
    Sub UnlockBits()
        If zBMisLocked Then
            ' Unlocking comes before freeing the pin, so GDI+ finishes copying from the user
            ' buffer while it still cannot move.
            zBM.UnlockBits(zBitmapData)
            If zArrayLock.IsAllocated Then
                zArrayLock.Free()
                zArrayLock = Nothing
            End If
            zBitmapData = Nothing
            zBMisLocked = False
        End If
    End Sub

    'Returns a copy of the bitmap's pixel bits in the given pixel format
    <System.Security.Permissions.PermissionSet(System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
    Public Function GetBits(ByVal Pixelformat As Imaging.PixelFormat) As Byte()
        Dim Bits() As Byte
        Dim BD As Imaging.BitmapData
        Dim NBytes As Int32
        Try
            ' This fails while the bitmap is held by LockBits, since GDI+ can't lock a bitmap
            ' twice, and the failure surfaces as CantLockBitmapException. Rows in the result
            ' include GDI+ padding.
            BD = zBM.LockBits(New Rectangle(0, 0, Width, Height), ImageLockMode.ReadOnly, Pixelformat)
            NBytes = BD.Height * Math.Abs(BD.Stride)
            ReDim Bits(0 To NBytes - 1)
            Marshal.Copy(BD.Scan0, Bits, 0, NBytes)
            zBM.UnlockBits(BD)
            Return Bits
        Catch ex As Exception
            'This should never happen but may due to human/strange error, so throw and get a stacktrace
            Throw New CantLockBitmapException(If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ex.Message))
        End Try
    End Function

#End Region

#Region "Pixel Format Utils"
    'Number of bits per pixel and bytes per pixel
    Private Enum PixelFmtI
        NBITS_MASK = &HFF00
        NBITS_SHIFT = &H100
        NBYTES_SHIFT = 2 << 10
    End Enum

    'Number of bits per pixel for this pixel format, taken from the bit count encoded in the format identifier
    Public Shared Function BitsPerPixel(ByVal PixelFmt As PixelFormat) As Int32
        ' PixelFormat values hold the bit count in bits 8 to 15. Example: Format24bppRgb is
        ' &H21808; And &HFF00 gives &H1800, and \ &H100 gives 24.
        Return (PixelFmt And PixelFmtI.NBITS_MASK) \ PixelFmtI.NBITS_SHIFT
    End Function

    'Bytes per pixel as an integer.
    Public Shared Function BytesPerPixel(ByVal PixelFmt As PixelFormat) As Int32
        ' NBYTES_SHIFT is 2048 (&H800), so this is bits \ 8: 24 bpp gives 3. Formats below 8 bpp
        ' give 0.
        Return (PixelFmt And PixelFmtI.NBITS_MASK) \ PixelFmtI.NBYTES_SHIFT
    End Function
#End Region

#Region "Public methods of general use"
    ' *************************************************************************************************
    ' Mean color calculated from all RGB channels
    ' *************************************************************************************************
    Public Function ImageMean() As Color
        Dim Bits() As Byte
        Dim i, j, k, isl As Int32
        Dim R, G, B, W As Int64
        Try
            ' Converting to 24bpp fixes three bytes per pixel, in B, G, R order, whatever the
            ' source format.
            Bits = Me.GetBits(PixelFormat.Format24bppRgb)
            ' This matches the GDI+ 24bpp stride, and starting each row at j*isl skips the
            ' padding. Example: width 5 uses 15 bytes of a 16-byte row.
            isl = zBMPRowModulo(Width, 24)
            W = 0

            For j = 0 To Height - 1
                i = j * isl
                For k = 0 To Width - 1

                    'Sum of all channels
                    B += Bits(i)
                    i += 1
                    G += Bits(i)
                    i += 1
                    R += Bits(i)
                    i += 1

                    'Pixel counter
                    W += 1
                Next k
            Next
            'Safety check - empty bitmap
            If W = 0 Then W = 1
            ' Adding W\2 rounds half up, so 501 over 2 pixels gives 251. The Int64 sums keep large
            ' images from overflowing.
            Return Color.FromArgb(255, CInt((R + W \ 2) \ W), CInt((G + W \ 2) \ W), CInt((B + W \ 2) \ W))
        Catch
            ' Any failure, including a missing bitmap, gives grey with alpha 0, which a real
            ' result (alpha 255) can't produce.
            Return Color.FromArgb(0, 127, 127, 127)
        End Try


    End Function

    ' *************************************************************************************************
    ' 5x5 unsharp mask kernel: a negated gaussian scaled by Percent, with the centre raised so that
    ' the kernel sums to the gaussian total
    ' *************************************************************************************************
    Private Shared Function DefineUnsharpMask(ByVal Percent As Int32) As Int32(,)
        Dim Gauss() As Int32 = {2000, 4165, 5319, 4165, 2000, _
                                4165, 8675, 11077, 8675, 4165, _
                                5319, 11077, 14145, 11077, 5319, _
                                4165, 8675, 11077, 8675, 4165, _
                                2000, 4165, 5319, 4165, 2000}
        Dim Mask(4, 4) As Int32
        Dim n As Int32 = 0
        Dim Total As Int32 = 0
        Dim row As Int32 = 0
        For row = 0 To 4
            For col As Int32 = 0 To 4
                Total += Gauss(n)
                ' Each weight is negated and scaled by Percent/100 with rounding, so Percent 50
                ' turns 2000 into -1000. Percent 0 gives zero everywhere.
                Mask(row, col) = 0 - (Gauss(n) * Percent + 50) \ 100
                n += 1
            Next
        Next
        ' The Gauss weights sum to 155749, and adding Total*(100+Percent)/100 at the centre makes
        ' the whole kernel sum to that total. At Percent 100 the centre is 297353; at Percent 0
        ' the kernel is an identity scaled by 155749. Total*(100+Percent) must fit Int32, which
        ' limits Percent to 13688.
        Mask(2, 2) += Total * (100 + Percent) \ 100
        Return Mask
    End Function

    ' *************************************************************************************************
    ' Sharpens the colour channels with the unsharp mask kernel above; alpha passes through unchanged
    ' *************************************************************************************************
    Public Function SharpenWithUnsharpMask(ByVal Percent As Int32) As WELBERIABitmapClass
        Try
            Dim Mask(,) As Int32 = DefineUnsharpMask(Percent)
            Dim Total As Int32 = 0
            For Each m As Int32 In Mask
                Total += m
            Next
            Dim w As Int32 = Width
            Dim h As Int32 = Height
            Dim Stride As Int32 = zBMPRowModulo(w, 32)
            Dim Src() As Byte = GetBits(PixelFormat.Format32bppArgb)
            Dim Dst(Src.Length - 1) As Byte
            For y As Int32 = 0 To h - 1
                For x As Int32 = 0 To w - 1
                    Dim p As Int32 = y * Stride + x * 4
                    For c As Int32 = 0 To 2
                        Dim Sum As Int32 = 0
                        For ky As Int32 = 0 To 4
                            ' Rows and columns outside the image take the nearest edge pixel.
                            Dim sy As Int32 = Math.Min(Math.Max(y + ky - 2, 0), h - 1)
                            For kx As Int32 = 0 To 4
                                Dim sx As Int32 = Math.Min(Math.Max(x + kx - 2, 0), w - 1)
                                Sum += Mask(ky, kx) * Src(sy * Stride + sx * 4 + c)
                            Next
                        Next
                        Dst(p + c) = ClampToByte((Sum + Total \ 2) \ Total)
                    Next
                    Dst(p + 3) = Src(p + 3)
                Next
            Next
            Return New WELBERIABitmapClass(w, h, Stride, Dst, PixelFormat.Format32bppArgb)
        Catch
        End Try
        Return Me
    End Function

#End Region

#Region "Utilitarian classes for operations between two bitmaps or with constant colors"
    ' *************************************************************************************************
    ' Storage for mean and delta (peak) values in each channel, used by routines that apply a change
    ' effective from the mean value in a bitmap
    ' *************************************************************************************************
    Private Class ColorStats
        Public meanr As Int32, meang As Int32, meanb As Int32
        Public maxdr As Int32, maxdg As Int32, maxdb As Int32
        Public mindr As Int32, mindg As Int32, mindb As Int32
        Public count As Int32
        Public Sub New()

        End Sub
        ''' <summary>
        ''' The bounds start at zero, so maxd* never falls below 0 and mind* never rises above 0.
        ''' </summary>
        Public Sub UpdateBounds(ByVal dr As Int32, _
                                ByVal dg As Int32, _
                                ByVal db As Int32)
            If dr > maxdr Then
                maxdr = dr
            End If
            If dg > maxdg Then
                maxdg = dg
            End If
            If db > maxdb Then
                maxdb = db
            End If

            If dr < mindr Then
                mindr = dr
            End If
            If dg < mindg Then
                mindg = dg
            End If
            If db < mindb Then
                mindb = db
            End If
        End Sub


        ''' <summary>
        ''' meanr, meang and meanb hold running sums until CalculateMeans replaces them with means.
        ''' Calling it again would divide once more.
        ''' </summary>
        Public Sub Accumulate(ByVal r As Int32, ByVal g As Int32, ByVal b As Int32)
            meanr += r
            meang += g
            meanb += b
            count += 1
        End Sub

        Public Sub CalculateMeans()
            If count > 0 Then

                ' CInt rounds half to even, so a sum of 5 over 2 gives 2.
                meanr = CInt(meanr / count)
                meang = CInt(meang / count)
                meanb = CInt(meanb / count)
            End If
        End Sub
    End Class

    Private Structure ColorF
        Public A As Single
        Public R As Single
        Public G As Single
        Public B As Single
        Public Sub New(ByVal aa As Single, ByVal rr As Single, ByVal gg As Single, ByVal bb As Single)
            A = aa
            R = rr : G = gg : B = bb
        End Sub
    End Structure

    Public Structure RGB
        Public R As Single
        Public G As Single
        Public B As Single
        Public Sub New(ByVal red As Single, ByVal green As Single, ByVal blue As Single)
            R = red : G = green : B = blue
        End Sub
    End Structure

    Public Structure HSV
        Public H As Single
        Public S As Single
        Public V As Single
        Public Sub New(ByVal hue As Single, ByVal sat As Single, ByVal val As Single)
            H = hue : S = sat : V = val
        End Sub
    End Structure
#End Region

    Private Structure BlendingData
        Public Width As Integer
        Public Height As Integer
        Public DestRowModulo As Integer
        Public Dest() As Byte
        Public SrcC0() As Byte
        Public SrcD0() As Byte
        Public D0RowModulo As Integer
        Public Grass() As Byte
        Public GrassWidth As Integer
        Public GrassHeight As Integer
        Public Paving() As Byte
        Public PavingWidth As Integer
        Public PavingHeight As Integer
        Public IsSimpleCase As Boolean
    End Structure

#Region "Bitmapfile functions"
    <Flags()> Public Enum IMG_RENDEROPTIONS
        ''' <summary>
        ''' ASIS is zero, so it means no other flag is set and can't be tested with And.
        ''' </summary>
        ASIS = &H0 'Takes pixel nearest to display-position in file. Fast, rough.
        STRETCH = &H1 'Bilinearly interpolates color values across the entire image
        TILE = &H2 'Tiles the image
        KEEPASPECT = &H4 'Maintains the pic's original aspect ratio
        INTSCALE = &H8 ' Only zoom in integer steps (x2, x4, etc)
        'If not used in combination with stretch this will center the image on the
        '  target if stretch is not used.
        CENTRE = &H10
        'The scaling field (KEEPASPECT and INTSCALE) that STRETCH reads, and its values
        RENDERSCALING = KEEPASPECT Or INTSCALE
        SCALEFORCEAR = &H0 'Neither bit: fill the destination whatever the aspect
        SCALEBISECT = KEEPASPECT Or INTSCALE 'Both bits: whole steps, as INTSCALE
    End Enum

#Region " BITMAPFILE DRIVER"
    'General BMP structures
    'BITMAP INFO
    Private Structure BITMAPINFOHEADER
        Dim biSize As Int32
        Dim biWidth As Int32
        Dim biHeight As Int32
        Dim biPlanes As Int16
        Dim biBitCount As Int16
        Dim biCompression As Int32
        Dim biSizeImage As Int32
        Dim biXPelsPerMeter As Int32
        Dim biYPelsPerMeter As Int32
        Dim biClrUsed As Int32
        Dim biClrImportant As Int32
    End Structure
    Private Structure BITMAPFILEHEADER
        Dim bfType As Int16
        Dim bfSize As Int32
        Dim bfReserved1 As Int16
        Dim bfReserved2 As Int16
        Dim bfOffBits As Int32
    End Structure
    Private Structure RGBQUAD
        Dim rgbBlue As Byte
        Dim rgbGreen As Byte
        Dim rgbRed As Byte
        Dim rgbReserved As Byte
    End Structure
#End Region

#End Region

#Region " Night lens (23 Feb 2012)"


    Public Structure NightColorConversion
        Public A As Byte
        Public R As Byte
        Public G As Byte
        Public B As Byte
        Public Prescale As Single
        Public AF0 As Single
        Public AF1 As Single
        Public RF0 As Single
        Public RF1 As Single
        Public GF0 As Single
        Public GF1 As Single
        Public BF0 As Single
        Public BF1 As Single
    End Structure

    Public Delegate Function BMOpCode(ByVal a As Byte, ByVal b As Byte) As Byte

#Region "BHWSinc"

    'Own window function (blackman-harris window)
    'see blackman harris window
    Private Shared Function BHWSinc_Filter(ByVal t As Double) As Double
        ' The centre returns 1 directly, and negative t is mirrored so the filter is even. The
        ' window coefficients sum to 1, matching that value as t nears 0.
        If t = 0 Then Return 1
        If t < 0 Then t = -t
        Dim z As Double = Math.PI * t / 3

        'Nyquist frequency much higher than you would get from bicubic or other cheap filter
        Return sinc(t) * (0.42323 + 0.49755 * Math.Cos(z) + 0.07922 * Math.Cos(z * 2))
    End Function

    Private Structure ARGBW
        Public W As Int32
        Public B As Int32
        Public G As Int32
        Public R As Int32
        Public A As Int32
    End Structure

    Private Structure BATParms
        Public ScaleM As Int32, ScaleD As Int32
        Public ProjA As Double, ProjB As Double, ProjC As Double, ProjD As Double
        Public Fx As Double, Fy As Double
        Public wh As Double
        Public Sub New(ByVal sm As Int32, ByVal sd As Int32, ByVal a As Double, ByVal b As Double, ByVal c As Double, ByVal d As Double, ByVal e As Double, ByVal f As Double, ByVal g As Double)
            ScaleM = sm
            ScaleD = sd
            ProjA = a
            ProjB = b
            ProjC = c
            ProjD = d
            Fx = e
            Fy = f
            wh = g
        End Sub
    End Structure


    ''' <summary>
    ''' The value saturates rather than wraps: -5 gives 0 and 300 gives 255.
    ''' </summary>
    Private Shared Function ClampToByte(ByVal v As Int32) As Byte
        If v <= 0 Then
            Return 0
        ElseIf v >= 255 Then
            Return 255
        Else
            Return CByte(v)
        End If
    End Function

#End Region

#Region "Bitmap sample types"

    'A filter kernel function of the distance from the sample centre
    Private Delegate Function ffilter(ByVal t As Double) As Double

    'The structure below allows the resampling filter to be changed. Input from range
    'represents the range of source samples that will be collected and weighted to form
    'the output dest sample.

    Private Structure SampleFilterFunction
        Public ReadOnly FilterFn As ffilter
        Public ReadOnly Support As Double

        Public Sub New(ByVal f As ffilter, ByVal s As Double)
            FilterFn = f
            Support = s
        End Sub
    End Structure

    'A sampling range stores a representation of the source samples that
    'will be weighted to make a dest sample. Each dest sample is represented
    'by an array of sample ranges.

    Private Structure Sample
        Public Index As Int32
        Public Weight As Int32
    End Structure
#End Region

#Region "Sampling"

    Public Enum SamplingFilter As Integer
        BOX
        TRIANGLE
        BELL
        BSPLINE
        BARTLETT
        MITCHELL
        LANCZOS2
        LANCZOS3
        BHWSinc3
        CUSTOM
    End Enum
#End Region

#End Region

End Class
