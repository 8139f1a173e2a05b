''' <summary>
''' Checks the byte-level side of WELBERIABitmapClass. This covers per-byte arithmetic between two
''' images with its zero flag, row flipping, and the lock and unlock cycle that hands out pixel
''' bytes. It also covers the row-size helpers and the instance count kept across Clone and Dispose.
''' </summary>
Public Class PixelTests

    <Fact>
    Public Sub ArithmeticWorksPerByteAndFlagsZero()
        Using a As WELBERIABitmapClass = Solid(4, 2, Grey(100)), b As WELBERIABitmapClass = Solid(4, 2, Grey(200))
            Dim zero As Boolean
            ' 100 + 200 saturates at 255 and 100 - 200 clamps at 0; zero then comes back True, as
            ' every result byte is 0.
            Assert.Equal(255, Px(a.BMAdd(b, zero), 2, 1).R) : Assert.False(zero)
            Assert.Equal(0, Px(a.BMSubtract(b, zero), 2, 1).R) : Assert.True(zero)
            Assert.Equal(100, Px(b.BMSubtract(a, zero), 2, 1).R)
            ' Multiply rounds after scaling by 255: (128 + 20000) \ 255 = 78, and divide gives 255
            ' * 100 \ 200 = 127.
            Assert.Equal((128 + 100 * 200) \ 255, CInt(Px(a.BMMultiply(b, zero), 2, 1).R))
            Assert.Equal(255 * 100 \ 200, CInt(Px(a.BMDivide(b, zero), 2, 1).R))
            ' 200 / 100 would give 510, which saturates at 255, and dividing by black gives 0.
            Assert.Equal(255, Px(b.BMDivide(a, zero), 2, 1).R)
            Assert.Equal(0, Px(a.BMDivide(Solid(4, 2, Color.Black), zero), 0, 0).R)
            Assert.Equal(200, Px(a.BMOpcodeApply(Function(p, q) Math.Max(p, q), b, zero), 1, 1).R)
            Assert.Throws(Of ArgumentException)(Function() a.BMAdd(Solid(2, 2, Grey(1)), zero))
            'the opcode sees each pixel byte once and no row padding
            Dim calls As Integer = 0
            Using black As WELBERIABitmapClass = Solid(3, 7, Color.Black, PixelFormat.Format24bppRgb)
                black.BMOpcodeApply(Function(p, q)
                                        calls += 1
                                        Return p
                                    End Function, black, zero)
            End Using
            ' A 3x7 24-bit image holds 3 bytes × 3 pixels × 7 rows = 63 pixel bytes; the 3 pad
            ' bytes of each 12-byte row are never passed.
            Assert.Equal(3 * 3 * 7, calls) : Assert.True(zero)
            Assert.Throws(Of ArgumentNullException)(Function() a.BMOpcodeApply(Nothing, b, zero))
        End Using
    End Sub

    <Fact>
    Public Sub FlipYReversesRows()
        Using src As WELBERIABitmapClass = Make(2, 3, Function(x, y) Color.FromArgb(50 * y, x, 9))
            Dim flipped As WELBERIABitmapClass = src.FlipY()
            Assert.Equal(Px(src, 1, 0), Px(flipped, 1, 2))
            Assert.Equal(Px(src, 0, 1), Px(flipped, 0, 1))
        End Using
    End Sub

    <Fact>
    Public Sub LockingHandsOutPixelsOnce()
        Using bm As WELBERIABitmapClass = Solid(4, 2, Color.FromArgb(10, 20, 30), PixelFormat.Format24bppRgb)
            Assert.Throws(Of InvalidOperationException)(Function() bm.LockStride())
            Dim bits As Byte() = {0}
            Assert.Equal(0, bm.LockBits(WELBERIABitmapClass.BMLockMode.USER_READWRITE, PixelFormat.Format24bppRgb, bits))
            ' The stride for 4 pixels at 24 bits is 12, so two rows fill 24 bytes, and bits(3) is
            ' the blue byte 30 of pixel 1.
            Assert.Equal(WELBERIABitmapClass.BitmapRowModulo(4, 24), bm.LockStride())
            Assert.NotEqual(IntPtr.Zero, bm.LockScan0())
            Assert.Equal(2 * 12, bits.Length)
            Assert.Equal(30, bits(3))
            Dim again As Byte() = {0}
            ' A second lock taken while locked fails with -2, and GetBits throws.
            Assert.Equal(-2, bm.LockBits(WELBERIABitmapClass.BMLockMode.READ, PixelFormat.Format24bppRgb, again))
            Assert.Throws(Of CantLockBitmapException)(Function() bm.GetBits(PixelFormat.Format24bppRgb))
            'a user buffer is written back on unlock
            bits(14) = 99
            ' bits(14) is the red byte of pixel (0, 1), the third byte after that row's start at
            ' 12, so red 10 becomes 99 on unlock.
            bm.UnlockBits()
            Assert.Equal(Color.FromArgb(99, 20, 30).ToArgb(), Px(bm, 0, 1).ToArgb())
            'otherwise the array is a copy
            Assert.Equal(0, bm.LockBits(WELBERIABitmapClass.BMLockMode.READWRITE, PixelFormat.Format24bppRgb, again))
            Assert.Equal(bits.Length, again.Length)
            again(0) = 1
            bm.UnlockBits()
            Assert.Equal(30, Px(bm, 0, 0).B)
            ' The READWRITE change to again(0) is lost, so the pixels still match the earlier user
            ' buffer.
            Assert.Equal(bm.GetBits(PixelFormat.Format24bppRgb), bits)
            Assert.Throws(Of ArgumentNullException)(Function() bm.LockBits(WELBERIABitmapClass.BMLockMode.READ, PixelFormat.Format24bppRgb, Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub FormatSizesFollowThePixelFormat()
        Assert.Equal(24, WELBERIABitmapClass.BitsPerPixel(PixelFormat.Format24bppRgb))
        Assert.Equal(4, WELBERIABitmapClass.BytesPerPixel(PixelFormat.Format32bppArgb))
        Assert.Equal(0, WELBERIABitmapClass.BytesPerPixel(PixelFormat.Format4bppIndexed))
        Assert.Equal(32, WELBERIABitmapClass.BitmapRowModulo(10, 24))
        ' 10 pixels at 24 bits are 30 bytes, rounded up to 32; a single bit still takes 4.
        Assert.Equal(4, WELBERIABitmapClass.BitmapRowModulo(1, 1))
    End Sub

    <Fact>
    Public Sub CloneIsIndependentAndDisposeIsCounted()
        Dim before As Integer = WELBERIABitmapClass.RefCount
        Dim bm As WELBERIABitmapClass = Solid(2, 2, Color.Red)
        Dim copy As WELBERIABitmapClass = bm.Clone()
        Assert.Equal(before + 2, WELBERIABitmapClass.RefCount)
        copy.Clr(Color.Blue)
        Assert.Equal(Color.Red.ToArgb(), Px(bm, 1, 1).ToArgb())
        copy.Dispose()
        bm.Dispose()
        ' The second Dispose is not counted again, so RefCount returns to its starting value.
        bm.Dispose()
        Assert.Equal(before, WELBERIABitmapClass.RefCount)
    End Sub

End Class
