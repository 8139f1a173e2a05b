<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmBender
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If bmSrcView IsNot Nothing Then bmSrcView.Dispose()
            If bmDstView IsNot Nothing Then bmDstView.Dispose()
            If bmSrc IsNot Nothing Then bmSrc.Dispose()
            If bmDst IsNot Nothing Then bmDst.Dispose()
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmBender))
        Me.pbSource = New System.Windows.Forms.PictureBox()
        Me.pbDest = New System.Windows.Forms.PictureBox()
        Me.cmdGo = New System.Windows.Forms.Button()
        Me.dlgOpenFile = New System.Windows.Forms.OpenFileDialog()
        Me.gb90Curve = New System.Windows.Forms.GroupBox()
        Me.nudBoxSize = New System.Windows.Forms.NumericUpDown()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.gbSCurve = New System.Windows.Forms.GroupBox()
        Me.chkDiagSCurve = New System.Windows.Forms.CheckBox()
        Me.nudHeight = New System.Windows.Forms.NumericUpDown()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.nudWidth = New System.Windows.Forms.NumericUpDown()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.rdoNearInteger = New System.Windows.Forms.RadioButton()
        Me.rdoNearQtr = New System.Windows.Forms.RadioButton()
        Me.nudModulo = New System.Windows.Forms.NumericUpDown()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.rdoManual = New System.Windows.Forms.RadioButton()
        Me.rdoNearHalf = New System.Windows.Forms.RadioButton()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.nudAngle = New System.Windows.Forms.NumericUpDown()
        Me.nudBoxSize2 = New System.Windows.Forms.NumericUpDown()
        Me.chkBackFill = New System.Windows.Forms.CheckBox()
        Me.gbCurve = New System.Windows.Forms.GroupBox()
        Me.cmdHalfTurn = New System.Windows.Forms.Button()
        Me.rdoOuterFit = New System.Windows.Forms.RadioButton()
        Me.rdoCentreFit = New System.Windows.Forms.RadioButton()
        Me.rdoInnerFit = New System.Windows.Forms.RadioButton()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.gbBAT = New System.Windows.Forms.GroupBox()
        Me.cbBATInvert = New System.Windows.Forms.CheckBox()
        Me.gbBATZoom = New System.Windows.Forms.GroupBox()
        Me.rbZoom1 = New System.Windows.Forms.RadioButton()
        Me.rbZoom5 = New System.Windows.Forms.RadioButton()
        Me.rbZoom2 = New System.Windows.Forms.RadioButton()
        Me.rbZoom4 = New System.Windows.Forms.RadioButton()
        Me.rbZoom3 = New System.Windows.Forms.RadioButton()
        Me.gbBATRotation = New System.Windows.Forms.GroupBox()
        Me.rbRotationW = New System.Windows.Forms.RadioButton()
        Me.rbRotationS = New System.Windows.Forms.RadioButton()
        Me.rbRotationE = New System.Windows.Forms.RadioButton()
        Me.rbRotationN = New System.Windows.Forms.RadioButton()
        Me.gbDiagonal = New System.Windows.Forms.GroupBox()
        Me.chkFA = New System.Windows.Forms.CheckBox()
        Me.nudHeight2 = New System.Windows.Forms.NumericUpDown()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.nudWidth2 = New System.Windows.Forms.NumericUpDown()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.cbPostSharpen = New System.Windows.Forms.CheckBox()
        Me.nudSharpenpc = New System.Windows.Forms.NumericUpDown()
        Me.dlgSaveFile = New System.Windows.Forms.SaveFileDialog()
        Me.cmdSrcFlipH = New System.Windows.Forms.Button()
        Me.cmdSrcFlipV = New System.Windows.Forms.Button()
        Me.cmdSrcRot90R = New System.Windows.Forms.Button()
        Me.cmdSrcRot90L = New System.Windows.Forms.Button()
        CType(Me.pbSource, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbDest, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gb90Curve.SuspendLayout()
        CType(Me.nudBoxSize, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gbSCurve.SuspendLayout()
        CType(Me.nudHeight, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudWidth, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudModulo, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox3.SuspendLayout()
        CType(Me.nudAngle, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudBoxSize2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gbCurve.SuspendLayout()
        Me.gbBAT.SuspendLayout()
        Me.gbBATZoom.SuspendLayout()
        Me.gbBATRotation.SuspendLayout()
        Me.gbDiagonal.SuspendLayout()
        CType(Me.nudHeight2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudWidth2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.nudSharpenpc, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'pbSource
        '
        Me.pbSource.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.pbSource.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pbSource.InitialImage = My.Resources.Resources.TexTest3_256B
        Me.pbSource.Location = New System.Drawing.Point(8, 8)
        Me.pbSource.Name = "pbSource"
        Me.pbSource.Size = New System.Drawing.Size(258, 258)
        Me.pbSource.TabIndex = 0
        Me.pbSource.TabStop = False
        Me.ToolTip1.SetToolTip(Me.pbSource, "Click to Load an Image 0<w,h<=256, +CTRL down inserts Clipboard")
        '
        'pbDest
        '
        Me.pbDest.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.pbDest.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pbDest.Location = New System.Drawing.Point(276, 9)
        Me.pbDest.Name = "pbDest"
        Me.pbDest.Size = New System.Drawing.Size(898, 642)
        Me.pbDest.TabIndex = 1
        Me.pbDest.TabStop = False
        Me.ToolTip1.SetToolTip(Me.pbDest, "Produced image can be found in Clipboard (without Alpha), or Click to Save (with" & _
        " Alpha)")
        '
        'cmdGo
        '
        Me.cmdGo.Location = New System.Drawing.Point(1110, 661)
        Me.cmdGo.Name = "cmdGo"
        Me.cmdGo.Size = New System.Drawing.Size(64, 43)
        Me.cmdGo.TabIndex = 2
        Me.cmdGo.Text = "Go"
        Me.ToolTip1.SetToolTip(Me.cmdGo, "Do it")
        Me.cmdGo.UseVisualStyleBackColor = True
        '
        'gb90Curve
        '
        Me.gb90Curve.Controls.Add(Me.nudBoxSize)
        Me.gb90Curve.Controls.Add(Me.Label1)
        Me.gb90Curve.ForeColor = System.Drawing.SystemColors.ControlText
        Me.gb90Curve.Location = New System.Drawing.Point(10, 300)
        Me.gb90Curve.Name = "gb90Curve"
        Me.gb90Curve.Size = New System.Drawing.Size(255, 42)
        Me.gb90Curve.TabIndex = 3
        Me.gb90Curve.TabStop = False
        Me.gb90Curve.Text = "90 Curve"
        Me.ToolTip1.SetToolTip(Me.gb90Curve, "Click to create a standard 90 degree curve fitting the box ")
        '
        'nudBoxSize
        '
        Me.nudBoxSize.Increment = New Decimal(New Integer() {128, 0, 0, 0})
        Me.nudBoxSize.Location = New System.Drawing.Point(138, 16)
        Me.nudBoxSize.Maximum = New Decimal(New Integer() {2048, 0, 0, 0})
        Me.nudBoxSize.Minimum = New Decimal(New Integer() {128, 0, 0, 0})
        Me.nudBoxSize.Name = "nudBoxSize"
        Me.nudBoxSize.Size = New System.Drawing.Size(57, 20)
        Me.nudBoxSize.TabIndex = 8
        Me.nudBoxSize.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ToolTip1.SetToolTip(Me.nudBoxSize, "Side of square containing curve")
        Me.nudBoxSize.Value = New Decimal(New Integer() {128, 0, 0, 0})
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(47, 18)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(48, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Box Size"
        '
        'gbSCurve
        '
        Me.gbSCurve.Controls.Add(Me.chkDiagSCurve)
        Me.gbSCurve.Controls.Add(Me.nudHeight)
        Me.gbSCurve.Controls.Add(Me.Label4)
        Me.gbSCurve.Controls.Add(Me.nudWidth)
        Me.gbSCurve.Controls.Add(Me.Label3)
        Me.gbSCurve.ForeColor = System.Drawing.SystemColors.ControlText
        Me.gbSCurve.Location = New System.Drawing.Point(10, 458)
        Me.gbSCurve.Name = "gbSCurve"
        Me.gbSCurve.Size = New System.Drawing.Size(256, 65)
        Me.gbSCurve.TabIndex = 4
        Me.gbSCurve.TabStop = False
        Me.gbSCurve.Text = "S-Curve"
        Me.ToolTip1.SetToolTip(Me.gbSCurve, "Click to create an S curve that fits inside the rectangle specified")
        '
        'chkDiagSCurve
        '
        Me.chkDiagSCurve.AutoSize = True
        Me.chkDiagSCurve.Location = New System.Drawing.Point(211, 17)
        Me.chkDiagSCurve.Name = "chkDiagSCurve"
        Me.chkDiagSCurve.Size = New System.Drawing.Size(34, 17)
        Me.chkDiagSCurve.TabIndex = 14
        Me.chkDiagSCurve.Text = "D"
        Me.ToolTip1.SetToolTip(Me.chkDiagSCurve, "Turn the Result into a Diagonal S-Curve")
        Me.chkDiagSCurve.UseVisualStyleBackColor = True
        '
        'nudHeight
        '
        Me.nudHeight.Increment = New Decimal(New Integer() {128, 0, 0, 0})
        Me.nudHeight.Location = New System.Drawing.Point(136, 39)
        Me.nudHeight.Maximum = New Decimal(New Integer() {2048, 0, 0, 0})
        Me.nudHeight.Minimum = New Decimal(New Integer() {128, 0, 0, 0})
        Me.nudHeight.Name = "nudHeight"
        Me.nudHeight.Size = New System.Drawing.Size(57, 20)
        Me.nudHeight.TabIndex = 12
        Me.nudHeight.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ToolTip1.SetToolTip(Me.nudHeight, "Vertical Size of S-Curve")
        Me.nudHeight.Value = New Decimal(New Integer() {128, 0, 0, 0})
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label4.Location = New System.Drawing.Point(45, 41)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(38, 13)
        Me.Label4.TabIndex = 11
        Me.Label4.Text = "Height"
        '
        'nudWidth
        '
        Me.nudWidth.Increment = New Decimal(New Integer() {128, 0, 0, 0})
        Me.nudWidth.Location = New System.Drawing.Point(136, 16)
        Me.nudWidth.Maximum = New Decimal(New Integer() {2048, 0, 0, 0})
        Me.nudWidth.Minimum = New Decimal(New Integer() {128, 0, 0, 0})
        Me.nudWidth.Name = "nudWidth"
        Me.nudWidth.Size = New System.Drawing.Size(57, 20)
        Me.nudWidth.TabIndex = 10
        Me.nudWidth.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ToolTip1.SetToolTip(Me.nudWidth, "Horizontal size of S-Curve")
        Me.nudWidth.Value = New Decimal(New Integer() {128, 0, 0, 0})
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(45, 18)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(35, 13)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "Width"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(279, 674)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(93, 15)
        Me.Label2.TabIndex = 3
        Me.Label2.Text = "Texture Modulo"
        '
        'rdoNearInteger
        '
        Me.rdoNearInteger.AutoSize = True
        Me.rdoNearInteger.Checked = True
        Me.rdoNearInteger.Location = New System.Drawing.Point(69, 18)
        Me.rdoNearInteger.Name = "rdoNearInteger"
        Me.rdoNearInteger.Size = New System.Drawing.Size(80, 17)
        Me.rdoNearInteger.TabIndex = 4
        Me.rdoNearInteger.TabStop = True
        Me.rdoNearInteger.Text = "Best Whole"
        Me.ToolTip1.SetToolTip(Me.rdoNearInteger, "Best integer value of Modulo")
        Me.rdoNearInteger.UseVisualStyleBackColor = True
        '
        'rdoNearQtr
        '
        Me.rdoNearQtr.AutoSize = True
        Me.rdoNearQtr.Location = New System.Drawing.Point(219, 18)
        Me.rdoNearQtr.Name = "rdoNearQtr"
        Me.rdoNearQtr.Size = New System.Drawing.Size(63, 17)
        Me.rdoNearQtr.TabIndex = 5
        Me.rdoNearQtr.Text = "Best Qtr"
        Me.ToolTip1.SetToolTip(Me.rdoNearQtr, "Best Quarter Modulo")
        Me.rdoNearQtr.UseVisualStyleBackColor = True
        '
        'nudModulo
        '
        Me.nudModulo.Location = New System.Drawing.Point(378, 673)
        Me.nudModulo.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudModulo.Name = "nudModulo"
        Me.nudModulo.Size = New System.Drawing.Size(56, 20)
        Me.nudModulo.TabIndex = 9
        Me.nudModulo.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ToolTip1.SetToolTip(Me.nudModulo, "The number of times the texture is repeated")
        Me.nudModulo.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.rdoManual)
        Me.GroupBox3.Controls.Add(Me.rdoNearHalf)
        Me.GroupBox3.Controls.Add(Me.rdoNearQtr)
        Me.GroupBox3.Controls.Add(Me.rdoNearInteger)
        Me.GroupBox3.Location = New System.Drawing.Point(447, 657)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(308, 43)
        Me.GroupBox3.TabIndex = 10
        Me.GroupBox3.TabStop = False
        '
        'rdoManual
        '
        Me.rdoManual.AutoSize = True
        Me.rdoManual.Location = New System.Drawing.Point(8, 18)
        Me.rdoManual.Name = "rdoManual"
        Me.rdoManual.Size = New System.Drawing.Size(60, 17)
        Me.rdoManual.TabIndex = 9
        Me.rdoManual.Text = "Manual"
        Me.ToolTip1.SetToolTip(Me.rdoManual, "Manual Setting of Modulo")
        Me.rdoManual.UseVisualStyleBackColor = True
        '
        'rdoNearHalf
        '
        Me.rdoNearHalf.AutoSize = True
        Me.rdoNearHalf.Location = New System.Drawing.Point(150, 18)
        Me.rdoNearHalf.Name = "rdoNearHalf"
        Me.rdoNearHalf.Size = New System.Drawing.Size(68, 17)
        Me.rdoNearHalf.TabIndex = 8
        Me.rdoNearHalf.Text = "Best Half"
        Me.ToolTip1.SetToolTip(Me.rdoNearHalf, "Best Half Integer Modulo")
        Me.rdoNearHalf.UseVisualStyleBackColor = True
        '
        'nudAngle
        '
        Me.nudAngle.DecimalPlaces = 3
        Me.nudAngle.Increment = New Decimal(New Integer() {5, 0, 0, 0})
        Me.nudAngle.Location = New System.Drawing.Point(138, 48)
        Me.nudAngle.Maximum = New Decimal(New Integer() {90, 0, 0, 0})
        Me.nudAngle.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudAngle.Name = "nudAngle"
        Me.nudAngle.Size = New System.Drawing.Size(57, 20)
        Me.nudAngle.TabIndex = 10
        Me.nudAngle.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ToolTip1.SetToolTip(Me.nudAngle, "Angle of Curve - fitted inside the square")
        Me.nudAngle.Value = New Decimal(New Integer() {90, 0, 0, 0})
        '
        'nudBoxSize2
        '
        Me.nudBoxSize2.Increment = New Decimal(New Integer() {128, 0, 0, 0})
        Me.nudBoxSize2.Location = New System.Drawing.Point(138, 20)
        Me.nudBoxSize2.Maximum = New Decimal(New Integer() {2048, 0, 0, 0})
        Me.nudBoxSize2.Minimum = New Decimal(New Integer() {128, 0, 0, 0})
        Me.nudBoxSize2.Name = "nudBoxSize2"
        Me.nudBoxSize2.Size = New System.Drawing.Size(57, 20)
        Me.nudBoxSize2.TabIndex = 8
        Me.nudBoxSize2.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ToolTip1.SetToolTip(Me.nudBoxSize2, "Side of square containing curve")
        Me.nudBoxSize2.Value = New Decimal(New Integer() {128, 0, 0, 0})
        '
        'chkBackFill
        '
        Me.chkBackFill.AutoSize = True
        Me.chkBackFill.Location = New System.Drawing.Point(774, 674)
        Me.chkBackFill.Name = "chkBackFill"
        Me.chkBackFill.Size = New System.Drawing.Size(94, 17)
        Me.chkBackFill.TabIndex = 12
        Me.chkBackFill.Text = "Backfill Space"
        Me.chkBackFill.TextImageRelation = System.Windows.Forms.TextImageRelation.TextBeforeImage
        Me.ToolTip1.SetToolTip(Me.chkBackFill, "Use texture extremities to backfill resultant image")
        Me.chkBackFill.UseVisualStyleBackColor = True
        '
        'gbCurve
        '
        Me.gbCurve.Controls.Add(Me.cmdHalfTurn)
        Me.gbCurve.Controls.Add(Me.rdoOuterFit)
        Me.gbCurve.Controls.Add(Me.rdoCentreFit)
        Me.gbCurve.Controls.Add(Me.rdoInnerFit)
        Me.gbCurve.Controls.Add(Me.nudAngle)
        Me.gbCurve.Controls.Add(Me.Label6)
        Me.gbCurve.Controls.Add(Me.nudBoxSize2)
        Me.gbCurve.Controls.Add(Me.Label7)
        Me.gbCurve.ForeColor = System.Drawing.SystemColors.ControlText
        Me.gbCurve.Location = New System.Drawing.Point(10, 347)
        Me.gbCurve.Name = "gbCurve"
        Me.gbCurve.Size = New System.Drawing.Size(257, 105)
        Me.gbCurve.TabIndex = 11
        Me.gbCurve.TabStop = False
        Me.gbCurve.Text = "Curve in a Box"
        Me.ToolTip1.SetToolTip(Me.gbCurve, "Click to create a curve that fits into the box. Inner fit makes bottom fit bottom" & _
        " edge, Outer fit makes right edge fit to the box while observing the requested a" & _
        "ngle")
        '
        'cmdHalfTurn
        '
        Me.cmdHalfTurn.Enabled = False
        Me.cmdHalfTurn.Location = New System.Drawing.Point(221, 11)
        Me.cmdHalfTurn.Margin = New System.Windows.Forms.Padding(1)
        Me.cmdHalfTurn.Name = "cmdHalfTurn"
        Me.cmdHalfTurn.Size = New System.Drawing.Size(30, 20)
        Me.cmdHalfTurn.TabIndex = 14
        Me.cmdHalfTurn.Text = "HT"
        Me.ToolTip1.SetToolTip(Me.cmdHalfTurn, "A standard Half-turn from Straight to Diagonal")
        Me.cmdHalfTurn.UseVisualStyleBackColor = True
        '
        'rdoOuterFit
        '
        Me.rdoOuterFit.AutoSize = True
        Me.rdoOuterFit.Checked = True
        Me.rdoOuterFit.Location = New System.Drawing.Point(178, 76)
        Me.rdoOuterFit.Name = "rdoOuterFit"
        Me.rdoOuterFit.Size = New System.Drawing.Size(65, 17)
        Me.rdoOuterFit.TabIndex = 13
        Me.rdoOuterFit.TabStop = True
        Me.rdoOuterFit.Text = "Outer Fit"
        Me.rdoOuterFit.UseVisualStyleBackColor = True
        '
        'rdoCentreFit
        '
        Me.rdoCentreFit.AutoSize = True
        Me.rdoCentreFit.Location = New System.Drawing.Point(94, 76)
        Me.rdoCentreFit.Name = "rdoCentreFit"
        Me.rdoCentreFit.Size = New System.Drawing.Size(70, 17)
        Me.rdoCentreFit.TabIndex = 12
        Me.rdoCentreFit.Text = "Centre Fit"
        Me.rdoCentreFit.UseVisualStyleBackColor = True
        '
        'rdoInnerFit
        '
        Me.rdoInnerFit.AutoSize = True
        Me.rdoInnerFit.Location = New System.Drawing.Point(19, 76)
        Me.rdoInnerFit.Name = "rdoInnerFit"
        Me.rdoInnerFit.Size = New System.Drawing.Size(63, 17)
        Me.rdoInnerFit.TabIndex = 11
        Me.rdoInnerFit.Text = "Inner Fit"
        Me.rdoInnerFit.UseVisualStyleBackColor = True
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label6.Location = New System.Drawing.Point(47, 50)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(34, 13)
        Me.Label6.TabIndex = 9
        Me.Label6.Text = "Angle"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label7.Location = New System.Drawing.Point(47, 22)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(48, 13)
        Me.Label7.TabIndex = 1
        Me.Label7.Text = "Box Size"
        '
        'gbBAT
        '
        Me.gbBAT.Controls.Add(Me.cbBATInvert)
        Me.gbBAT.Controls.Add(Me.gbBATZoom)
        Me.gbBAT.Controls.Add(Me.gbBATRotation)
        Me.gbBAT.ForeColor = System.Drawing.SystemColors.ControlText
        Me.gbBAT.Location = New System.Drawing.Point(10, 598)
        Me.gbBAT.Name = "gbBAT"
        Me.gbBAT.Size = New System.Drawing.Size(256, 102)
        Me.gbBAT.TabIndex = 13
        Me.gbBAT.TabStop = False
        Me.gbBAT.Text = "Flat BAT Texture"
        Me.ToolTip1.SetToolTip(Me.gbBAT, "Click to create a BAT texture, all other parameters are ignored")
        '
        'cbBATInvert
        '
        Me.cbBATInvert.AutoSize = True
        Me.cbBATInvert.Enabled = False
        Me.cbBATInvert.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cbBATInvert.Location = New System.Drawing.Point(212, 10)
        Me.cbBATInvert.Name = "cbBATInvert"
        Me.cbBATInvert.Size = New System.Drawing.Size(29, 17)
        Me.cbBATInvert.TabIndex = 9
        Me.cbBATInvert.Text = "I"
        Me.ToolTip1.SetToolTip(Me.cbBATInvert, "If checked will Invert the projection - only useful at Z5")
        Me.cbBATInvert.UseVisualStyleBackColor = True
        '
        'gbBATZoom
        '
        Me.gbBATZoom.Controls.Add(Me.rbZoom1)
        Me.gbBATZoom.Controls.Add(Me.rbZoom5)
        Me.gbBATZoom.Controls.Add(Me.rbZoom2)
        Me.gbBATZoom.Controls.Add(Me.rbZoom4)
        Me.gbBATZoom.Controls.Add(Me.rbZoom3)
        Me.gbBATZoom.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.gbBATZoom.Location = New System.Drawing.Point(101, 22)
        Me.gbBATZoom.Name = "gbBATZoom"
        Me.gbBATZoom.Size = New System.Drawing.Size(149, 76)
        Me.gbBATZoom.TabIndex = 10
        Me.gbBATZoom.TabStop = False
        Me.gbBATZoom.Text = "Zoom"
        '
        'rbZoom1
        '
        Me.rbZoom1.AutoSize = True
        Me.rbZoom1.Location = New System.Drawing.Point(102, 43)
        Me.rbZoom1.Name = "rbZoom1"
        Me.rbZoom1.Size = New System.Drawing.Size(41, 17)
        Me.rbZoom1.TabIndex = 8
        Me.rbZoom1.Text = "0xx"
        Me.rbZoom1.UseVisualStyleBackColor = True
        '
        'rbZoom5
        '
        Me.rbZoom5.AutoSize = True
        Me.rbZoom5.Checked = True
        Me.rbZoom5.Location = New System.Drawing.Point(14, 22)
        Me.rbZoom5.Name = "rbZoom5"
        Me.rbZoom5.Size = New System.Drawing.Size(41, 17)
        Me.rbZoom5.TabIndex = 4
        Me.rbZoom5.TabStop = True
        Me.rbZoom5.Text = "4xx"
        Me.rbZoom5.UseVisualStyleBackColor = True
        '
        'rbZoom2
        '
        Me.rbZoom2.AutoSize = True
        Me.rbZoom2.Location = New System.Drawing.Point(58, 43)
        Me.rbZoom2.Name = "rbZoom2"
        Me.rbZoom2.Size = New System.Drawing.Size(41, 17)
        Me.rbZoom2.TabIndex = 7
        Me.rbZoom2.Text = "1xx"
        Me.rbZoom2.UseVisualStyleBackColor = True
        '
        'rbZoom4
        '
        Me.rbZoom4.AutoSize = True
        Me.rbZoom4.Location = New System.Drawing.Point(58, 22)
        Me.rbZoom4.Name = "rbZoom4"
        Me.rbZoom4.Size = New System.Drawing.Size(41, 17)
        Me.rbZoom4.TabIndex = 5
        Me.rbZoom4.Text = "3xx"
        Me.rbZoom4.UseVisualStyleBackColor = True
        '
        'rbZoom3
        '
        Me.rbZoom3.AutoSize = True
        Me.rbZoom3.Location = New System.Drawing.Point(14, 43)
        Me.rbZoom3.Name = "rbZoom3"
        Me.rbZoom3.Size = New System.Drawing.Size(41, 17)
        Me.rbZoom3.TabIndex = 6
        Me.rbZoom3.Text = "2xx"
        Me.rbZoom3.UseVisualStyleBackColor = True
        '
        'gbBATRotation
        '
        Me.gbBATRotation.Controls.Add(Me.rbRotationW)
        Me.gbBATRotation.Controls.Add(Me.rbRotationS)
        Me.gbBATRotation.Controls.Add(Me.rbRotationE)
        Me.gbBATRotation.Controls.Add(Me.rbRotationN)
        Me.gbBATRotation.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.gbBATRotation.Location = New System.Drawing.Point(7, 22)
        Me.gbBATRotation.Name = "gbBATRotation"
        Me.gbBATRotation.Size = New System.Drawing.Size(88, 76)
        Me.gbBATRotation.TabIndex = 9
        Me.gbBATRotation.TabStop = False
        Me.gbBATRotation.Text = "Rotation"
        '
        'rbRotationW
        '
        Me.rbRotationW.AutoSize = True
        Me.rbRotationW.Location = New System.Drawing.Point(10, 43)
        Me.rbRotationW.Name = "rbRotationW"
        Me.rbRotationW.Size = New System.Drawing.Size(36, 17)
        Me.rbRotationW.TabIndex = 3
        Me.rbRotationW.Text = "W"
        Me.rbRotationW.UseVisualStyleBackColor = True
        '
        'rbRotationS
        '
        Me.rbRotationS.AutoSize = True
        Me.rbRotationS.Checked = True
        Me.rbRotationS.Location = New System.Drawing.Point(48, 43)
        Me.rbRotationS.Name = "rbRotationS"
        Me.rbRotationS.Size = New System.Drawing.Size(32, 17)
        Me.rbRotationS.TabIndex = 2
        Me.rbRotationS.TabStop = True
        Me.rbRotationS.Text = "S"
        Me.rbRotationS.UseVisualStyleBackColor = True
        '
        'rbRotationE
        '
        Me.rbRotationE.AutoSize = True
        Me.rbRotationE.Location = New System.Drawing.Point(48, 20)
        Me.rbRotationE.Name = "rbRotationE"
        Me.rbRotationE.Size = New System.Drawing.Size(32, 17)
        Me.rbRotationE.TabIndex = 1
        Me.rbRotationE.Text = "E"
        Me.rbRotationE.UseVisualStyleBackColor = True
        '
        'rbRotationN
        '
        Me.rbRotationN.AutoSize = True
        Me.rbRotationN.Location = New System.Drawing.Point(10, 20)
        Me.rbRotationN.Name = "rbRotationN"
        Me.rbRotationN.Size = New System.Drawing.Size(33, 17)
        Me.rbRotationN.TabIndex = 0
        Me.rbRotationN.Text = "N"
        Me.rbRotationN.UseVisualStyleBackColor = True
        '
        'gbDiagonal
        '
        Me.gbDiagonal.Controls.Add(Me.chkFA)
        Me.gbDiagonal.Controls.Add(Me.nudHeight2)
        Me.gbDiagonal.Controls.Add(Me.Label5)
        Me.gbDiagonal.Controls.Add(Me.nudWidth2)
        Me.gbDiagonal.Controls.Add(Me.Label8)
        Me.gbDiagonal.ForeColor = System.Drawing.SystemColors.ControlText
        Me.gbDiagonal.Location = New System.Drawing.Point(10, 527)
        Me.gbDiagonal.Name = "gbDiagonal"
        Me.gbDiagonal.Size = New System.Drawing.Size(256, 65)
        Me.gbDiagonal.TabIndex = 14
        Me.gbDiagonal.TabStop = False
        Me.gbDiagonal.Text = "Diagonal"
        Me.ToolTip1.SetToolTip(Me.gbDiagonal, "Click to create a rotation along the diagonal of the given box, square source tex" & _
        "tures please")
        '
        'chkFA
        '
        Me.chkFA.AutoSize = True
        Me.chkFA.Location = New System.Drawing.Point(211, 19)
        Me.chkFA.Name = "chkFA"
        Me.chkFA.Size = New System.Drawing.Size(39, 17)
        Me.chkFA.TabIndex = 13
        Me.chkFA.Text = "FA"
        Me.ToolTip1.SetToolTip(Me.chkFA, "Fractional Angle calculated using (w-wsrc) x h")
        Me.chkFA.UseVisualStyleBackColor = True
        '
        'nudHeight2
        '
        Me.nudHeight2.Increment = New Decimal(New Integer() {128, 0, 0, 0})
        Me.nudHeight2.Location = New System.Drawing.Point(136, 39)
        Me.nudHeight2.Maximum = New Decimal(New Integer() {2048, 0, 0, 0})
        Me.nudHeight2.Minimum = New Decimal(New Integer() {128, 0, 0, 0})
        Me.nudHeight2.Name = "nudHeight2"
        Me.nudHeight2.Size = New System.Drawing.Size(57, 20)
        Me.nudHeight2.TabIndex = 12
        Me.nudHeight2.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ToolTip1.SetToolTip(Me.nudHeight2, "Vertical Size of S-Curve")
        Me.nudHeight2.Value = New Decimal(New Integer() {128, 0, 0, 0})
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label5.Location = New System.Drawing.Point(45, 41)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(38, 13)
        Me.Label5.TabIndex = 11
        Me.Label5.Text = "Height"
        '
        'nudWidth2
        '
        Me.nudWidth2.Increment = New Decimal(New Integer() {128, 0, 0, 0})
        Me.nudWidth2.Location = New System.Drawing.Point(136, 16)
        Me.nudWidth2.Maximum = New Decimal(New Integer() {2048, 0, 0, 0})
        Me.nudWidth2.Minimum = New Decimal(New Integer() {128, 0, 0, 0})
        Me.nudWidth2.Name = "nudWidth2"
        Me.nudWidth2.Size = New System.Drawing.Size(57, 20)
        Me.nudWidth2.TabIndex = 10
        Me.nudWidth2.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ToolTip1.SetToolTip(Me.nudWidth2, "Horizontal size of S-Curve")
        Me.nudWidth2.Value = New Decimal(New Integer() {128, 0, 0, 0})
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label8.Location = New System.Drawing.Point(45, 18)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(35, 13)
        Me.Label8.TabIndex = 9
        Me.Label8.Text = "Width"
        '
        'cbPostSharpen
        '
        Me.cbPostSharpen.AutoSize = True
        Me.cbPostSharpen.Location = New System.Drawing.Point(883, 674)
        Me.cbPostSharpen.Name = "cbPostSharpen"
        Me.cbPostSharpen.Size = New System.Drawing.Size(104, 17)
        Me.cbPostSharpen.TabIndex = 15
        Me.cbPostSharpen.Text = "Post Sharpen  %"
        Me.ToolTip1.SetToolTip(Me.cbPostSharpen, "Apply UnsharpMask to Result")
        Me.cbPostSharpen.UseVisualStyleBackColor = True
        '
        'nudSharpenpc
        '
        Me.nudSharpenpc.Enabled = False
        Me.nudSharpenpc.Location = New System.Drawing.Point(988, 673)
        Me.nudSharpenpc.Maximum = New Decimal(New Integer() {200, 0, 0, 0})
        Me.nudSharpenpc.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.nudSharpenpc.Name = "nudSharpenpc"
        Me.nudSharpenpc.Size = New System.Drawing.Size(51, 20)
        Me.nudSharpenpc.TabIndex = 16
        Me.nudSharpenpc.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.ToolTip1.SetToolTip(Me.nudSharpenpc, "Percent (1-200) UnsharpMask to Apply")
        Me.nudSharpenpc.Value = New Decimal(New Integer() {38, 0, 0, 0})
        '
        'cmdSrcFlipH
        '
        Me.cmdSrcFlipH.Location = New System.Drawing.Point(35, 267)
        Me.cmdSrcFlipH.Name = "cmdSrcFlipH"
        Me.cmdSrcFlipH.Size = New System.Drawing.Size(46, 21)
        Me.cmdSrcFlipH.TabIndex = 17
        Me.cmdSrcFlipH.Text = "Flip H"
        Me.cmdSrcFlipH.UseVisualStyleBackColor = True
        '
        'cmdSrcFlipV
        '
        Me.cmdSrcFlipV.Location = New System.Drawing.Point(87, 267)
        Me.cmdSrcFlipV.Name = "cmdSrcFlipV"
        Me.cmdSrcFlipV.Size = New System.Drawing.Size(46, 21)
        Me.cmdSrcFlipV.TabIndex = 18
        Me.cmdSrcFlipV.Text = "Flip V"
        Me.cmdSrcFlipV.UseVisualStyleBackColor = True
        '
        'cmdSrcRot90R
        '
        Me.cmdSrcRot90R.Location = New System.Drawing.Point(191, 267)
        Me.cmdSrcRot90R.Name = "cmdSrcRot90R"
        Me.cmdSrcRot90R.Size = New System.Drawing.Size(46, 21)
        Me.cmdSrcRot90R.TabIndex = 20
        Me.cmdSrcRot90R.Text = "90 R"
        Me.cmdSrcRot90R.UseVisualStyleBackColor = True
        '
        'cmdSrcRot90L
        '
        Me.cmdSrcRot90L.Location = New System.Drawing.Point(139, 267)
        Me.cmdSrcRot90L.Name = "cmdSrcRot90L"
        Me.cmdSrcRot90L.Size = New System.Drawing.Size(46, 21)
        Me.cmdSrcRot90L.TabIndex = 19
        Me.cmdSrcRot90L.Text = "90 L"
        Me.cmdSrcRot90L.UseVisualStyleBackColor = True
        '
        'frmBender
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.ClientSize = New System.Drawing.Size(1184, 708)
        Me.Controls.Add(Me.cmdSrcRot90R)
        Me.Controls.Add(Me.cmdSrcRot90L)
        Me.Controls.Add(Me.cmdSrcFlipV)
        Me.Controls.Add(Me.cmdSrcFlipH)
        Me.Controls.Add(Me.nudSharpenpc)
        Me.Controls.Add(Me.cbPostSharpen)
        Me.Controls.Add(Me.gbDiagonal)
        Me.Controls.Add(Me.gbBAT)
        Me.Controls.Add(Me.chkBackFill)
        Me.Controls.Add(Me.gbCurve)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.gbSCurve)
        Me.Controls.Add(Me.nudModulo)
        Me.Controls.Add(Me.gb90Curve)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cmdGo)
        Me.Controls.Add(Me.pbDest)
        Me.Controls.Add(Me.pbSource)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(1200, 747)
        Me.MinimumSize = New System.Drawing.Size(1200, 747)
        Me.Name = "frmBender"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "  ©2015-21 dkowal"
        Me.ToolTip1.SetToolTip(Me, "A small tool to help making transit textures")
        CType(Me.pbSource, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbDest, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gb90Curve.ResumeLayout(False)
        Me.gb90Curve.PerformLayout()
        CType(Me.nudBoxSize, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbSCurve.ResumeLayout(False)
        Me.gbSCurve.PerformLayout()
        CType(Me.nudHeight, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudWidth, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudModulo, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        CType(Me.nudAngle, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudBoxSize2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbCurve.ResumeLayout(False)
        Me.gbCurve.PerformLayout()
        Me.gbBAT.ResumeLayout(False)
        Me.gbBAT.PerformLayout()
        Me.gbBATZoom.ResumeLayout(False)
        Me.gbBATZoom.PerformLayout()
        Me.gbBATRotation.ResumeLayout(False)
        Me.gbBATRotation.PerformLayout()
        Me.gbDiagonal.ResumeLayout(False)
        Me.gbDiagonal.PerformLayout()
        CType(Me.nudHeight2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudWidth2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.nudSharpenpc, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents pbSource As System.Windows.Forms.PictureBox
    Friend WithEvents pbDest As System.Windows.Forms.PictureBox
    Friend WithEvents cmdGo As System.Windows.Forms.Button
    Friend WithEvents dlgOpenFile As System.Windows.Forms.OpenFileDialog
    Friend WithEvents gb90Curve As System.Windows.Forms.GroupBox
    Friend WithEvents gbSCurve As System.Windows.Forms.GroupBox
    Friend WithEvents rdoNearQtr As System.Windows.Forms.RadioButton
    Friend WithEvents rdoNearInteger As System.Windows.Forms.RadioButton
    Friend WithEvents Label2 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents nudModulo As NumericUpDown
    Friend WithEvents nudBoxSize As System.Windows.Forms.NumericUpDown
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents nudHeight As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents nudWidth As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents rdoManual As System.Windows.Forms.RadioButton
    Friend WithEvents rdoNearHalf As System.Windows.Forms.RadioButton
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents gbCurve As System.Windows.Forms.GroupBox
    Friend WithEvents rdoOuterFit As System.Windows.Forms.RadioButton
    Friend WithEvents rdoInnerFit As System.Windows.Forms.RadioButton
    Friend WithEvents nudAngle As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents nudBoxSize2 As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents rdoCentreFit As System.Windows.Forms.RadioButton
    Friend WithEvents chkBackFill As CheckBox
    Friend WithEvents dlgSaveFile As SaveFileDialog
    Friend WithEvents gbBAT As System.Windows.Forms.GroupBox
    Friend WithEvents gbBATZoom As System.Windows.Forms.GroupBox
    Friend WithEvents rbZoom1 As System.Windows.Forms.RadioButton
    Friend WithEvents rbZoom5 As System.Windows.Forms.RadioButton
    Friend WithEvents rbZoom2 As System.Windows.Forms.RadioButton
    Friend WithEvents rbZoom4 As System.Windows.Forms.RadioButton
    Friend WithEvents rbZoom3 As System.Windows.Forms.RadioButton
    Friend WithEvents gbBATRotation As System.Windows.Forms.GroupBox
    Friend WithEvents rbRotationW As System.Windows.Forms.RadioButton
    Friend WithEvents rbRotationS As System.Windows.Forms.RadioButton
    Friend WithEvents rbRotationE As System.Windows.Forms.RadioButton
    Friend WithEvents rbRotationN As System.Windows.Forms.RadioButton
    Friend WithEvents gbDiagonal As System.Windows.Forms.GroupBox
    Friend WithEvents nudHeight2 As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents nudWidth2 As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents chkFA As CheckBox
    Friend WithEvents cbBATInvert As CheckBox
    Friend WithEvents cbPostSharpen As CheckBox
    Friend WithEvents nudSharpenpc As NumericUpDown
    Friend WithEvents cmdHalfTurn As Button
    Friend WithEvents chkDiagSCurve As CheckBox
    Friend WithEvents cmdSrcFlipH As Button
    Friend WithEvents cmdSrcFlipV As Button
    Friend WithEvents cmdSrcRot90R As Button
    Friend WithEvents cmdSrcRot90L As Button
End Class
