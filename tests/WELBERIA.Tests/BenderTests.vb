Public Class BenderTests

    <Fact>
    Public Sub StartDrawsDefaultTextureInCurve90Mode()
        Using f As frmBender = OpenBender()
            Dim src As Bitmap = CType(f.pbSource.BackgroundImage, Bitmap)
            Assert.Equal(New Size(256, 256), src.Size)
            Assert.Equal(CType(f.pbSource.InitialImage, Bitmap).GetPixel(100, 100).ToArgb(), src.GetPixel(100, 100).ToArgb())
            Assert.Equal(Color.White.ToArgb(), Shown(f).GetPixel(500, 300).ToArgb())
            Assert.StartsWith("Bender v" & Application.ProductVersion, f.Text)
            Assert.Equal(Color.Maroon, f.gb90Curve.ForeColor)
            Assert.True(f.nudBoxSize.Enabled)
            Assert.Equal(Color.Gray, f.gbCurve.ForeColor)
            Assert.False(f.nudBoxSize2.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub GoBendsSourceIntoQuarterCircle()
        Using f As frmBender = OpenBender()
            Run(f, "cmdGo_Click")
            Dim dst As telviVio.WELBERIABitmapClass = Field(Of telviVio.WELBERIABitmapClass)(f, "bmDst")
            Assert.Equal(256, dst.Width)
            Assert.Equal(256, dst.Height)
            Dim tex As Integer = CType(f.pbSource.InitialImage, Bitmap).GetPixel(0, 0).ToArgb()
            'Inside the arc, centred on the bottom-left corner, lies the texture; outside it the pale magenta footprint
            Assert.Equal(tex, Shown(f).GetPixel(60, 200).ToArgb())
            Assert.Equal(Color.FromArgb(255, 192, 255).ToArgb(), Shown(f).GetPixel(250, 5).ToArgb())
            Assert.Equal(Color.White.ToArgb(), Shown(f).GetPixel(300, 5).ToArgb())
        End Using
    End Sub

End Class
