' Windows Forms window that takes a source image from a file, or from the clipboard when Ctrl is
' held, and turns it into a bent or projected image using one of five modes. bmSrc holds the
' working source, and bmDst holds the last result so it can be saved. bmSrcView and bmDstView are
' fixed-size canvases that the two picture boxes display. Clicking a group box sets Mode, SetModes
' enables only that group's controls, and cmdGo_Click dispatches on Mode. Whenever bmSrc is
' replaced or rotated, SetGadgets must run again, because the spin box limits come from the
' source's width and height.
Imports System.Drawing.Imaging

Public Class frmBender
    ''' <summary>
    ''' Numbering starts at 1, so the default Mode of Curve90 is the first value, and cmdGo_Click
    ''' and SetModes both select on these values.
    ''' </summary>
    Private Enum Modes
        Curve90 = 1
        CurveVar
        SCurve
        Diagonal
        BAT
    End Enum
    Dim zLoadDir As String = ""
    Dim zSaveDir As String = ""
    Dim zFilename As String = ""
    Dim bmSrcView As telviVio.WELBERIABitmapClass = Nothing
    Dim bmDstView As telviVio.WELBERIABitmapClass = Nothing
    Dim bmSrc As telviVio.WELBERIABitmapClass = Nothing
    Dim bmDst As telviVio.WELBERIABitmapClass = Nothing
    Dim Mode As Modes = Modes.Curve90
    ''' <summary>
    ''' Index into rbZoom1..rbZoom5, from 0 to 4. The default of 4 ticks rbZoom5 when BAT mode is
    ''' first shown.
    ''' </summary>
    Dim zBATZoom As Integer = 4
    ''' <summary>
    ''' Index into rbRotationN, E, S and W, from 0 to 3. The default of 2 ticks rbRotationS.
    ''' </summary>
    Dim zBatRot As Integer = 2

    ''' <summary>
    ''' The bitmaps are detached from the picture boxes here because Dispose frees bmSrcView and
    ''' bmDstView afterwards, and a box must not paint a freed bitmap.
    ''' </summary>
    Private Sub FrmBender_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        pbSource.BackgroundImage = Nothing
        pbDest.BackgroundImage = Nothing
    End Sub

    Private Sub FrmBender_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        bmSrc = New telviVio.WELBERIABitmapClass(pbSource.InitialImage)  '*** working with a copy of the InitialImage allows us to trash bmSrc with impunity'
        ' The source view is a fixed 256x256 canvas, and each new or rotated source is redrawn
        ' into it.
        bmSrcView = New telviVio.WELBERIABitmapClass(256, 256, PixelFormat.Format24bppRgb)
        bmSrc.RenderToImage(bmSrcView.BM)
        pbSource.BackgroundImage = bmSrcView.BM
        ' The destination view is a fixed 896x640 canvas, and every result is drawn into it from
        ' the top-left corner.
        bmDstView = New telviVio.WELBERIABitmapClass(4 * 224, 640, PixelFormat.Format24bppRgb)
        bmDstView.Clr(Color.White)
        pbDest.BackgroundImage = bmDstView.BM
        SetModes()
        SetGadgets()
        ' The title becomes "Bender v" plus the product version, followed by the text set in the
        ' designer.
        Text = String.Format("Bender v{0} {1}", Application.ProductVersion, Text)
    End Sub

    ''' <summary>
    ''' Each spin box's lower limit is taken from the current source size. When the maximum would
    ''' not exceed that minimum, it is raised to one increment above it. For a 300x200 source,
    ''' nudBoxSize starts at 300, nudWidth starts at 200 + 128 = 328, and nudHeight starts at 300 +
    ''' 128 = 428.
    ''' </summary>
    Private Sub SetGadgets()
        With nudBoxSize
            .Minimum = Math.Max(bmSrc.Width, bmSrc.Height)
            .Increment = 128
            If .Maximum <= .Minimum Then .Maximum = .Minimum + .Increment
            .Value = .Minimum
        End With
        With nudBoxSize2
            .Minimum = Math.Max(bmSrc.Width, bmSrc.Height)
            .Increment = 128
            If .Maximum <= .Minimum Then .Maximum = .Minimum + .Increment
            .Value = .Minimum
        End With
        With nudWidth
            .Minimum = bmSrc.Height
            .Increment = 128
            If .Maximum <= .Minimum Then .Maximum = .Minimum + .Increment
            .Value = .Minimum + .Increment
        End With
        With nudHeight
            .Minimum = bmSrc.Width
            .Increment = 128
            If .Maximum <= .Minimum Then .Maximum = .Minimum + .Increment
            .Value = .Minimum + .Increment
        End With
        With nudWidth2
            ' The minimum is the longer side, and each step adds the source width (nudWidth2) or
            ' height (nudHeight2), so a 300x200 source steps 300, 600, 900 in width.
            .Minimum = Math.Max(bmSrc.Width, bmSrc.Height)
            .Increment = bmSrc.Width    '*** initially gives us ralistic FA (see notes)'
            If .Maximum <= .Minimum Then .Maximum = .Minimum + .Increment
            .Value = .Minimum
        End With
        With nudHeight2
            .Minimum = Math.Max(bmSrc.Width, bmSrc.Height)
            .Increment = bmSrc.Height
            If .Maximum <= .Minimum Then .Maximum = .Minimum + .Increment
            .Value = .Minimum
        End With
    End Sub

    Private Sub pbSource_Click(sender As Object, e As EventArgs) Handles pbSource.Click
        Dim kb As New Devices.Keyboard()
        ' Ctrl+click pastes the clipboard image as the new source, and a plain click opens the
        ' file dialog instead.
        If kb.CtrlKeyDown Then
            Dim clip As MyServices.ClipboardProxy = My.Computer.Clipboard
            If (clip.ContainsImage) Then
                Dim img As Image = clip.GetImage()
                Dim bmNew As New telviVio.WELBERIABitmapClass(img)
                If (bmNew.BM IsNot Nothing) Then
                    bmSrc = bmNew
                    GetAndRenderBM()
                    SetGadgets()
                Else
                    MsgBox("Failed to get Image from clipboard")
                End If
            Else
                MsgBox("No Image in clipboard")
            End If
        Else
            With dlgOpenFile
                .Title = "Select Image File To Load"
                If zLoadDir.Length = 0 Then
                    .InitialDirectory = My.Computer.FileSystem.CurrentDirectory
                Else
                    .InitialDirectory = zLoadDir
                End If
                .FileName = zFilename
                .CheckFileExists = True
                ' The filter is filled in only once. After that it already contains ".bmp", so the
                ' user's last chosen filter entry is kept.
                If InStr(1, .Filter, ".bmp") = 0 Then
                    .Filter = "BMP Files (*.bmp)|*.bmp|PNG Files (*.png)|*.png|All Files (*.*)|*.*"
                    .FilterIndex = 1
                End If
                If .ShowDialog() = DialogResult.OK Then
                    If Len(.FileName) Then

                        '** here we preserve the filename but not the current directory as a bases for the next file to save
                        '   when the next save occurs the filename will not be used - just the directory it was from '
                        zFilename = Mid(.FileName, InStrRev(.FileName, IO.Path.DirectorySeparatorChar) + 1)

                        Dim bmNew As telviVio.WELBERIABitmapClass = telviVio.WELBERIABitmapClass.FromFile(.FileName)
                        If (bmNew.BM IsNot Nothing) Then
                            bmSrc = bmNew
                            GetAndRenderBM()
                            ' "C:\img\a.png" gives "C:\img".
                            zLoadDir = Mid(.FileName, 1, InStrRev(.FileName, IO.Path.DirectorySeparatorChar) - 1)
                            ' The save folder follows the load folder only until one has been set.
                            If zSaveDir.Length = 0 Then zSaveDir = zLoadDir

                            SetGadgets()

                        Else

                            MsgBox("couldn't read that source image " & .FileName)

                        End If
                    End If
                End If
            End With
        End If
    End Sub

    Private Sub GetAndRenderBM()
        ' The source is drawn onto the view after clearing it to white, so a smaller image leaves
        ' no trace of the previous one.
        bmSrc.RenderToBitmapPreClear(bmSrcView, Color.White)
        pbSource.BackgroundImage = bmSrcView.BM
        pbSource.Refresh()
    End Sub

    Private Sub pbDest_Click(sender As Object, e As EventArgs) Handles pbDest.Click
        ' Nothing can be saved until cmdGo_Click has produced a result.
        If bmDst Is Nothing Then Exit Sub
        With dlgSaveFile
            .Title = "Select Image File To Save"
            If zSaveDir.Length = 0 Then
                .InitialDirectory = My.Computer.FileSystem.CurrentDirectory
            Else
                .InitialDirectory = zSaveDir
            End If
            If zFilename.Length > 0 Then
                ' The suggested name is the loaded file's base name plus "_Bent", so "a.png" gives
                ' "a_Bent". The extension is left for the user to type.
                .FileName = IO.Path.GetFileNameWithoutExtension(zFilename) & "_Bent"
            End If

            If InStr(1, .Filter, ".bmp") = 0 Then
                .Filter = "BMP Files (*.bmp)|*.bmp|PNG Files (*.png)|*.png|All Files (*.*)|*.*"
                .FilterIndex = 1
            End If
            If .ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                If Len(.FileName) Then
                    ' The format follows the typed extension: BMP goes through SavetoBMPFile and
                    ' PNG through SavetoFile; any other is not saved.
                    Select Case UCase(Mid(.FileName, InStrRev(.FileName, ".") + 1))
                        Case "BMP" : bmDst.SavetoBMPFile(.FileName)
                        Case "PNG" : bmDst.SavetoFile(.FileName, ImageFormat.Png)
                        Case Else : MsgBox("Not saved: give the name a .bmp or .png extension") : Exit Sub
                    End Select
                    ' This is reached only after a BMP or PNG save, because Case Else leaves the
                    ' sub, so an unsaved name never changes the save folder.
                    zSaveDir = Mid(.FileName, 1, InStrRev(.FileName, IO.Path.DirectorySeparatorChar) - 1)
                End If
            End If
        End With
    End Sub

    Private Sub cmdGo_Click(sender As Object, e As EventArgs) Handles cmdGo.Click
        ' Without a rendered source view there is nothing to bend.
        If pbSource.BackgroundImage Is Nothing Then Exit Sub

        bmDstView.Clr() '*** white background ***'
        Select Case Mode
            ' Each mode passes only the controls of its own group, and FittingModulo and
            ' chkBackFill are shared by every mode except BAT. A Nothing result means the
            ' parameters were rejected, and it is reported further down.
            Case Modes.Curve90 : bmDst = bmSrc.R90Bend(nudBoxSize.Value, FittingModulo, chkBackFill.Checked)
            Case Modes.CurveVar : bmDst = bmSrc.RBend(nudBoxSize2.Value, nudAngle.Value, FittingModulo, FittingMode, chkBackFill.Checked)
            Case Modes.SCurve
                bmDst = bmSrc.SBend(nudWidth.Value, nudHeight.Value, FittingModulo, chkBackFill.Checked)
                ' The diagonal transform is given the source's width and height, not those of the
                ' bent result.
                If Not bmDst Is Nothing And chkDiagSCurve.Checked Then
                    bmDst = bmDst.TransformtoDiagonal(bmSrc.Width, bmSrc.Height)
                End If

            Case Modes.Diagonal : bmDst = bmSrc.DiagonaltoBox(nudWidth2.Value, nudHeight2.Value, FittingModulo, chkBackFill.Checked, chkFA.Checked)
            ' BAT ignores the fitting and back-fill options and uses only the rotation and zoom
            ' indexes, either inverse or forward depending on cbBATInvert.
            Case Modes.BAT : If cbBATInvert.Checked Then bmDst = bmSrc.InvertBATProjection(zBatRot, zBATZoom) Else bmDst = bmSrc.BATProjection(zBatRot, zBATZoom)
        End Select

        If Not bmDst Is Nothing And cbPostSharpen.Checked Then
            ' The wait cursor is shown only around the sharpening step, and nudSharpenpc supplies
            ' its amount.
            Cursor = Cursors.WaitCursor
            bmDst = bmDst.SharpenWithUnsharpMask(nudSharpenpc.Value)
            Cursor = Cursors.Default
        End If

        If Not bmDst Is Nothing Then
            ' A pale pink rectangle the size of bmDst is painted from the top-left corner before
            ' bmDst is drawn over it, so the result's extent shows against the white view.
            Dim g As Graphics = Graphics.FromImage(bmDstView.BM)
            Using footprint As New SolidBrush(Color.FromArgb(255, 255, 192, 255))
                g.FillRectangle(footprint, New Rectangle(0, 0, bmDst.Width, bmDst.Height))
            End Using
            g.Dispose()

            bmDst.RenderToBitmap(bmDstView)
            pbDest.BackgroundImage = bmDstView.BM
            pbDest.Refresh()

            '** copy bmDst to clipboard (without Alpha) '
            Dim bmcAlpha As telviVio.WELBERIABitmapClass = Nothing
            Dim bmc As telviVio.WELBERIABitmapClass = Nothing
            bmDst.SplitColourAndAlpha(bmc, bmcAlpha)
            bmcAlpha.Dispose()
            ' The clipboard is emptied first so that the image is its only content.
            System.Windows.Forms.Clipboard.Clear()
            My.Computer.Clipboard.SetImage(bmc.BM)

        Else
            MsgBox("No Image made, parameters in error")
        End If


    End Sub

    ''' <summary>
    ''' Only CurveVar uses this. The value is 1 for inner, 2 for centre and 3 for outer fit, or 0
    ''' when none of those buttons is ticked.
    ''' </summary>
    Private Function FittingMode() As Integer
        If rdoInnerFit.Checked Then Return 1
        If rdoCentreFit.Checked Then Return 2
        If rdoOuterFit.Checked Then Return 3
        Return 0
    End Function

    ''' <summary>
    ''' The three rounding choices are passed as -1, -2 and -3. Otherwise the value typed in
    ''' nudModulo is passed.
    ''' </summary>
    Private Function FittingModulo() As Integer
        If rdoNearInteger.Checked Then Return -1
        If rdoNearHalf.Checked Then Return -2
        If rdoNearQtr.Checked Then Return -3
        Return nudModulo.Value
    End Function

    ''' <summary>
    ''' The five group box click handlers all follow the same pattern: set Mode, update the
    ''' controls, then repaint the form so the new colours show.
    ''' </summary>
    Private Sub gb90Curve_Click(sender As Object, e As EventArgs) Handles gb90Curve.Click
        Mode = Modes.Curve90
        SetModes()
        Refresh()
    End Sub

    Private Sub gbCurve_Click(sender As Object, e As EventArgs) Handles gbCurve.Click
        Mode = Modes.CurveVar
        SetModes()
        Refresh()
    End Sub

    Private Sub gbSCurve_Click(sender As Object, e As EventArgs) Handles gbSCurve.Click
        Mode = Modes.SCurve
        SetModes()
        Refresh()
    End Sub

    Private Sub gbDiagonal_Click(sender As Object, e As EventArgs) Handles gbDiagonal.Click
        Mode = Modes.Diagonal
        SetModes()
        Refresh()
    End Sub

    Private Sub gbBAT_Click(sender As Object, e As EventArgs) Handles gbBAT.Click
        Mode = Modes.BAT
        SetModes()
        Refresh()
    End Sub

    ''' <summary>
    ''' Exactly one group is enabled and coloured maroon for each mode, and the other four are
    ''' greyed out with their controls disabled.
    ''' </summary>
    Private Sub SetModes()
        Select Case Mode
            Case Modes.Curve90
                Curve90(True)
                CurveinBox(False)
                SCurve(False)
                Diagonal(False)
                BAT(False)
            Case Modes.CurveVar
                Curve90(False)
                CurveinBox(True)
                SCurve(False)
                Diagonal(False)
                BAT(False)
            Case Modes.SCurve
                Curve90(False)
                CurveinBox(False)
                SCurve(True)
                Diagonal(False)
                BAT(False)
            Case Modes.Diagonal
                Curve90(False)
                CurveinBox(False)
                SCurve(False)
                Diagonal(True)
                BAT(False)
            Case Modes.BAT
                Curve90(False)
                CurveinBox(False)
                SCurve(False)
                Diagonal(False)
                BAT(True)
        End Select
    End Sub

    Private Sub Curve90(Enable As Boolean)
        If Enable Then
            gb90Curve.ForeColor = Color.Maroon
            nudBoxSize.Enabled = True
        Else
            gb90Curve.ForeColor = Color.Gray
            nudBoxSize.Enabled = False
        End If


    End Sub


    ''' <summary>
    ''' cmdHalfTurn is enabled together with this group, because it writes into nudBoxSize2,
    ''' nudAngle and the fit buttons.
    ''' </summary>
    Private Sub CurveinBox(Enable As Boolean)
        If Enable Then
            gbCurve.ForeColor = Color.Maroon
            nudBoxSize2.Enabled = True
            nudAngle.Enabled = True
            rdoInnerFit.Enabled = True
            rdoCentreFit.Enabled = True
            rdoOuterFit.Enabled = True
            cmdHalfTurn.Enabled = True
        Else
            gbCurve.ForeColor = Color.Gray
            nudBoxSize2.Enabled = False
            nudAngle.Enabled = False
            rdoInnerFit.Enabled = False
            rdoCentreFit.Enabled = False
            rdoOuterFit.Enabled = False
            cmdHalfTurn.Enabled = False
        End If


    End Sub

    Private Sub SCurve(Enable As Boolean)
        If Enable Then
            gbSCurve.ForeColor = Color.Maroon
            nudWidth.Enabled = True
            nudHeight.Enabled = True
            chkDiagSCurve.Enabled = True
        Else
            gbSCurve.ForeColor = Color.Gray
            nudWidth.Enabled = False
            nudHeight.Enabled = False
            chkDiagSCurve.Enabled = False
        End If

    End Sub

    Private Sub Diagonal(Enable As Boolean)
        If Enable Then
            gbDiagonal.ForeColor = Color.Maroon
            nudWidth2.Enabled = True
            nudHeight2.Enabled = True
            chkFA.Enabled = True
        Else
            gbDiagonal.ForeColor = Color.Gray
            nudWidth2.Enabled = False
            nudHeight2.Enabled = False
            chkFA.Enabled = False
        End If

    End Sub
    ''' <summary>
    ''' When the group is enabled, the radio buttons are ticked again from the stored indexes so
    ''' they match what cmdGo_Click will pass. Indexes outside 0..3 or 0..4 leave the buttons as
    ''' they are.
    ''' </summary>
    Private Sub BAT(Enable As Boolean)
        If Enable Then
            gbBAT.ForeColor = Color.Maroon
            gbBATRotation.Enabled = True
            gbBATZoom.Enabled = True
            Select Case zBatRot
                Case 0 : Me.rbRotationN.Checked = True
                Case 1 : Me.rbRotationE.Checked = True
                Case 2 : Me.rbRotationS.Checked = True
                Case 3 : Me.rbRotationW.Checked = True
            End Select
            Select Case zBATZoom
                Case 0 : Me.rbZoom1.Checked = True
                Case 1 : Me.rbZoom2.Checked = True
                Case 2 : Me.rbZoom3.Checked = True
                Case 3 : Me.rbZoom4.Checked = True
                Case 4 : Me.rbZoom5.Checked = True
            End Select
            cbBATInvert.Enabled = True
        Else
            gbBAT.ForeColor = Color.Gray
            gbBATRotation.Enabled = False
            gbBATZoom.Enabled = False
            cbBATInvert.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Each zoom and rotation handler stores its index only when its button ends up ticked.
    ''' </summary>
    Private Sub rbZoom1_Click(sender As Object, e As EventArgs) Handles rbZoom1.Click
        If rbZoom1.Checked Then zBATZoom = 0
    End Sub

    Private Sub rbZoom2_Click(sender As Object, e As EventArgs) Handles rbZoom2.Click
        If rbZoom2.Checked Then zBATZoom = 1
    End Sub

    Private Sub rbZoom3_Click(sender As Object, e As EventArgs) Handles rbZoom3.Click
        If rbZoom3.Checked Then zBATZoom = 2
    End Sub

    Private Sub rbZoom4_Click(sender As Object, e As EventArgs) Handles rbZoom4.Click
        If rbZoom4.Checked Then zBATZoom = 3
    End Sub

    Private Sub rbZoom5_Click(sender As Object, e As EventArgs) Handles rbZoom5.Click
        If rbZoom5.Checked Then zBATZoom = 4
    End Sub

    Private Sub rbRotationN_Click(sender As Object, e As EventArgs) Handles rbRotationN.Click
        If rbRotationN.Checked Then zBatRot = 0
    End Sub

    Private Sub rbRotationE_Click(sender As Object, e As EventArgs) Handles rbRotationE.Click
        If rbRotationE.Checked Then zBatRot = 1
    End Sub

    Private Sub rbRotationS_Click(sender As Object, e As EventArgs) Handles rbRotationS.Click
        If rbRotationS.Checked Then zBatRot = 2
    End Sub

    Private Sub rbRotationW_Click(sender As Object, e As EventArgs) Handles rbRotationW.Click
        If rbRotationW.Checked Then zBatRot = 3
    End Sub

    Private Sub cbPostSharpen_CheckStateChanged(sender As Object, e As EventArgs) Handles cbPostSharpen.CheckStateChanged
        ' The sharpen amount can be edited only while post-sharpening is turned on.
        nudSharpenpc.Enabled = cbPostSharpen.Checked
    End Sub

    Private Sub cmdHalfTurn_Click(sender As Object, e As EventArgs) Handles cmdHalfTurn.Click
        ' A 256x256 source gives Floor(128 * 1.41421) + 256 - 1 = 181 + 255 = 436.
        ' A source much wider than tall gives less than the box's minimum, its longest side, so
        ' the box takes that minimum.
        nudBoxSize2.Value = Math.Max(nudBoxSize2.Minimum, Math.Floor(bmSrc.Width / 2 * Math.Sqrt(2)) + bmSrc.Height - bmSrc.Height / 256)
        nudAngle.Value = 45
        rdoCentreFit.Checked = True 'Mono's Select only focuses a radio button
        rdoCentreFit.Select()
    End Sub

    Private Sub cbBATInvert_CheckedChanged(sender As Object, e As EventArgs) Handles cbBATInvert.CheckedChanged
        If cbBATInvert.Checked Then
            ' With invert on, only rbZoom5 can still be picked, in line with the tooltip's Z5
            ' note, so it is picked here.
            rbZoom1.Enabled = False
            rbZoom2.Enabled = False
            rbZoom3.Enabled = False
            rbZoom4.Enabled = False
            rbZoom5.Checked = True : zBATZoom = 4
        Else
            ' Turning invert off frees the other zooms but keeps zoom 5 ticked until the user
            ' picks another one.
            rbZoom1.Enabled = True
            rbZoom2.Enabled = True
            rbZoom3.Enabled = True
            rbZoom4.Enabled = True
        End If
    End Sub

    Private Sub cmdSrcFlipH_Click(sender As Object, e As EventArgs) Handles cmdSrcFlipH.Click
        ' RotateFlip changes bmSrc in place, so the picture box only needs bmSrcView redrawn from it.
        bmSrc.BM.RotateFlip(RotateFlipType.RotateNoneFlipX)
        UpdatePBSrc()
    End Sub

    Private Sub cmdSrcFlipV_Click(sender As Object, e As EventArgs) Handles cmdSrcFlipV.Click
        ' Rotating by 180 degrees and then flipping on X comes to a vertical flip. The size is
        ' unchanged, so SetGadgets is not needed.
        bmSrc.BM.RotateFlip(RotateFlipType.Rotate180FlipX)
        UpdatePBSrc()
    End Sub

    Private Sub cmdSrcRot90L_Click(sender As Object, e As EventArgs) Handles cmdSrcRot90L.Click
        ' Rotate270 turns the image 90 degrees to the left. It turns a fresh copy, since Mono's GDI+
        ' crashes turning a bitmap that has already been drawn.
        bmSrc = bmSrc.Clone()
        bmSrc.BM.RotateFlip(RotateFlipType.Rotate270FlipNone)
        UpdatePBSrc()
        SetGadgets() 'width and height have swapped
    End Sub

    Private Sub cmdSrcRot90R_Click(sender As Object, e As EventArgs) Handles cmdSrcRot90R.Click
        ' This uses the same fresh-copy step as cmdSrcRot90L_Click, turning the image 90 degrees
        ' to the right instead.
        bmSrc = bmSrc.Clone()
        bmSrc.BM.RotateFlip(RotateFlipType.Rotate90FlipNone)
        UpdatePBSrc()
        SetGadgets()
    End Sub

    ''' <summary>
    ''' This redraws the view from bmSrc without reassigning the picture box's image, because
    ''' bmSrcView stays the same object.
    ''' </summary>
    Private Sub UpdatePBSrc()
        bmSrc.RenderToBitmapPreClear(bmSrcView, Color.White)
        pbSource.Refresh()
    End Sub

End Class
