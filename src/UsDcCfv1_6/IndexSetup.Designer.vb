Namespace UsDcCfv1_6
Partial Class IndexSetup
    Inherits System.Windows.Forms.Form

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents tcIndex As System.Windows.Forms.TabControl
    Friend WithEvents tpBandDef As System.Windows.Forms.TabPage
    Friend WithEvents tpIndexFormula As System.Windows.Forms.TabPage
    Friend WithEvents udNumBands As System.Windows.Forms.NumericUpDown
    Friend WithEvents lblNumBands As System.Windows.Forms.Label
    Friend WithEvents tbxBandEnd As System.Windows.Forms.TextBox
    Friend WithEvents lblBandEnd As System.Windows.Forms.Label
    Friend WithEvents tbxBandStart As System.Windows.Forms.TextBox
    Friend WithEvents lblBandStart As System.Windows.Forms.Label
    Friend WithEvents lbxBands As System.Windows.Forms.ListBox
    Friend WithEvents tbAverage As System.Windows.Forms.TextBox
    Friend WithEvents lblAv1 As System.Windows.Forms.Label
    Friend WithEvents tbDerivative As System.Windows.Forms.TextBox
    Friend WithEvents lblDer1 As System.Windows.Forms.Label
    Friend WithEvents tbIntegral As System.Windows.Forms.TextBox
    Friend WithEvents lblInt1 As System.Windows.Forms.Label
    Friend WithEvents lblAv2 As System.Windows.Forms.Label
    Friend WithEvents lblDer2 As System.Windows.Forms.Label
    Friend WithEvents lblInt2 As System.Windows.Forms.Label
    Friend WithEvents plExper As System.Windows.Forms.Panel
    Friend WithEvents rbExperAverage As System.Windows.Forms.RadioButton
    Friend WithEvents rbExperIntegral As System.Windows.Forms.RadioButton
    Friend WithEvents lblShape4 As System.Windows.Forms.Label
    Friend WithEvents tbBand4 As System.Windows.Forms.TextBox
    Friend WithEvents lbxOp3 As System.Windows.Forms.ListBox
    Friend WithEvents tbBand3 As System.Windows.Forms.TextBox
    Friend WithEvents lblShape3 As System.Windows.Forms.Label
    Friend WithEvents lbxOp2 As System.Windows.Forms.ListBox
    Friend WithEvents lblShape2 As System.Windows.Forms.Label
    Friend WithEvents tbBand2 As System.Windows.Forms.TextBox
    Friend WithEvents lbxOp1 As System.Windows.Forms.ListBox
    Friend WithEvents tbBand1 As System.Windows.Forms.TextBox
    Friend WithEvents lblShape1 As System.Windows.Forms.Label
    Friend WithEvents lblEx1 As System.Windows.Forms.Label
    Friend WithEvents lblEx5 As System.Windows.Forms.Label
    Friend WithEvents lblEx4 As System.Windows.Forms.Label
    Friend WithEvents lblEx3 As System.Windows.Forms.Label
    Friend WithEvents lblEx2 As System.Windows.Forms.Label
    Friend WithEvents plND1 As System.Windows.Forms.Panel
    Friend WithEvents rbNormDiffAverage As System.Windows.Forms.RadioButton
    Friend WithEvents rbNormDiffIntegral As System.Windows.Forms.RadioButton
    Friend WithEvents tbBandY As System.Windows.Forms.TextBox
    Friend WithEvents tbBandX As System.Windows.Forms.TextBox
    Friend WithEvents lblND1 As System.Windows.Forms.Label
    Friend WithEvents lblND3 As System.Windows.Forms.Label
    Friend WithEvents lblND2 As System.Windows.Forms.Label
    Friend WithEvents plRatio As System.Windows.Forms.Panel
    Friend WithEvents rbRatioAverage As System.Windows.Forms.RadioButton
    Friend WithEvents rbRatioIntegral As System.Windows.Forms.RadioButton
    Friend WithEvents tbDenominator As System.Windows.Forms.TextBox
    Friend WithEvents tbNumerator As System.Windows.Forms.TextBox
    Friend WithEvents lblRatio1 As System.Windows.Forms.Label
    Friend WithEvents lblRatio3 As System.Windows.Forms.Label
    Friend WithEvents lblRatio2 As System.Windows.Forms.Label

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(IndexSetup))
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.tcIndex = New System.Windows.Forms.TabControl
        Me.tpBandDef = New System.Windows.Forms.TabPage
        Me.lbxBands = New System.Windows.Forms.ListBox
        Me.lblBandStart = New System.Windows.Forms.Label
        Me.tbxBandStart = New System.Windows.Forms.TextBox
        Me.lblBandEnd = New System.Windows.Forms.Label
        Me.tbxBandEnd = New System.Windows.Forms.TextBox
        Me.lblNumBands = New System.Windows.Forms.Label
        Me.udNumBands = New System.Windows.Forms.NumericUpDown
        Me.tpIndexFormula = New System.Windows.Forms.TabPage
        Me.lblRatio2 = New System.Windows.Forms.Label
        Me.lblRatio3 = New System.Windows.Forms.Label
        Me.lblRatio1 = New System.Windows.Forms.Label
        Me.tbNumerator = New System.Windows.Forms.TextBox
        Me.tbDenominator = New System.Windows.Forms.TextBox
        Me.plRatio = New System.Windows.Forms.Panel
        Me.rbRatioIntegral = New System.Windows.Forms.RadioButton
        Me.rbRatioAverage = New System.Windows.Forms.RadioButton
        Me.lblND2 = New System.Windows.Forms.Label
        Me.lblND3 = New System.Windows.Forms.Label
        Me.lblND1 = New System.Windows.Forms.Label
        Me.tbBandX = New System.Windows.Forms.TextBox
        Me.tbBandY = New System.Windows.Forms.TextBox
        Me.plND1 = New System.Windows.Forms.Panel
        Me.rbNormDiffIntegral = New System.Windows.Forms.RadioButton
        Me.rbNormDiffAverage = New System.Windows.Forms.RadioButton
        Me.lblEx2 = New System.Windows.Forms.Label
        Me.lblEx3 = New System.Windows.Forms.Label
        Me.lblEx4 = New System.Windows.Forms.Label
        Me.lblEx5 = New System.Windows.Forms.Label
        Me.lblEx1 = New System.Windows.Forms.Label
        Me.lblShape1 = New System.Windows.Forms.Label
        Me.tbBand1 = New System.Windows.Forms.TextBox
        Me.lbxOp1 = New System.Windows.Forms.ListBox
        Me.tbBand2 = New System.Windows.Forms.TextBox
        Me.lblShape2 = New System.Windows.Forms.Label
        Me.lbxOp2 = New System.Windows.Forms.ListBox
        Me.lblShape3 = New System.Windows.Forms.Label
        Me.tbBand3 = New System.Windows.Forms.TextBox
        Me.lbxOp3 = New System.Windows.Forms.ListBox
        Me.tbBand4 = New System.Windows.Forms.TextBox
        Me.lblShape4 = New System.Windows.Forms.Label
        Me.plExper = New System.Windows.Forms.Panel
        Me.rbExperIntegral = New System.Windows.Forms.RadioButton
        Me.rbExperAverage = New System.Windows.Forms.RadioButton
        Me.lblInt2 = New System.Windows.Forms.Label
        Me.lblDer2 = New System.Windows.Forms.Label
        Me.lblAv2 = New System.Windows.Forms.Label
        Me.lblInt1 = New System.Windows.Forms.Label
        Me.tbIntegral = New System.Windows.Forms.TextBox
        Me.lblDer1 = New System.Windows.Forms.Label
        Me.tbDerivative = New System.Windows.Forms.TextBox
        Me.lblAv1 = New System.Windows.Forms.Label
        Me.tbAverage = New System.Windows.Forms.TextBox
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(325, 392)
        Me.btnCancel.Text = "Cancel"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(237, 392)
        Me.btnOK.Text = "OK"
        '
        'tcIndex
        '
        Me.tcIndex.Controls.Add(Me.tpBandDef)
        Me.tcIndex.Controls.Add(Me.tpIndexFormula)
        Me.tcIndex.Location = New System.Drawing.Point(8, 8)
        Me.tcIndex.SelectedIndex = 0
        Me.tcIndex.Size = New System.Drawing.Size(616, 376)
        '
        'tpBandDef
        '
        Me.tpBandDef.Controls.Add(Me.lbxBands)
        Me.tpBandDef.Controls.Add(Me.lblBandStart)
        Me.tpBandDef.Controls.Add(Me.tbxBandStart)
        Me.tpBandDef.Controls.Add(Me.lblBandEnd)
        Me.tpBandDef.Controls.Add(Me.tbxBandEnd)
        Me.tpBandDef.Controls.Add(Me.lblNumBands)
        Me.tpBandDef.Controls.Add(Me.udNumBands)
        Me.tpBandDef.Location = New System.Drawing.Point(4, 22)
        Me.tpBandDef.Size = New System.Drawing.Size(608, 350)
        Me.tpBandDef.Text = "Band Definition"
        '
        'lbxBands
        '
        Me.lbxBands.Location = New System.Drawing.Point(8, 8)
        Me.lbxBands.Size = New System.Drawing.Size(200, 240)
        '
        'lblBandStart
        '
        Me.lblBandStart.Location = New System.Drawing.Point(240, 24)
        Me.lblBandStart.Size = New System.Drawing.Size(160, 20)
        Me.lblBandStart.Text = "Starting wavelength (nm)"
        '
        'tbxBandStart
        '
        Me.tbxBandStart.Location = New System.Drawing.Point(416, 24)
        Me.tbxBandStart.Text = ""
        '
        'lblBandEnd
        '
        Me.lblBandEnd.Location = New System.Drawing.Point(240, 56)
        Me.lblBandEnd.Size = New System.Drawing.Size(160, 20)
        Me.lblBandEnd.Text = "Ending wavelength (nm)"
        '
        'tbxBandEnd
        '
        Me.tbxBandEnd.Location = New System.Drawing.Point(416, 56)
        Me.tbxBandEnd.Text = ""
        '
        'lblNumBands
        '
        Me.lblNumBands.Location = New System.Drawing.Point(8, 296)
        Me.lblNumBands.Size = New System.Drawing.Size(104, 20)
        Me.lblNumBands.Text = "Number of Bands"
        '
        'udNumBands
        '
        Me.udNumBands.Location = New System.Drawing.Point(120, 296)
        Me.udNumBands.Size = New System.Drawing.Size(56, 20)
        '
        'tpIndexFormula
        '
        Me.tpIndexFormula.Controls.Add(Me.lblRatio2)
        Me.tpIndexFormula.Controls.Add(Me.lblRatio3)
        Me.tpIndexFormula.Controls.Add(Me.lblRatio1)
        Me.tpIndexFormula.Controls.Add(Me.tbNumerator)
        Me.tpIndexFormula.Controls.Add(Me.tbDenominator)
        Me.tpIndexFormula.Controls.Add(Me.plRatio)
        Me.tpIndexFormula.Controls.Add(Me.lblND2)
        Me.tpIndexFormula.Controls.Add(Me.lblND3)
        Me.tpIndexFormula.Controls.Add(Me.lblND1)
        Me.tpIndexFormula.Controls.Add(Me.tbBandX)
        Me.tpIndexFormula.Controls.Add(Me.tbBandY)
        Me.tpIndexFormula.Controls.Add(Me.plND1)
        Me.tpIndexFormula.Controls.Add(Me.lblEx2)
        Me.tpIndexFormula.Controls.Add(Me.lblEx3)
        Me.tpIndexFormula.Controls.Add(Me.lblEx4)
        Me.tpIndexFormula.Controls.Add(Me.lblEx5)
        Me.tpIndexFormula.Controls.Add(Me.lblEx1)
        Me.tpIndexFormula.Controls.Add(Me.lblShape1)
        Me.tpIndexFormula.Controls.Add(Me.tbBand1)
        Me.tpIndexFormula.Controls.Add(Me.lbxOp1)
        Me.tpIndexFormula.Controls.Add(Me.tbBand2)
        Me.tpIndexFormula.Controls.Add(Me.lblShape2)
        Me.tpIndexFormula.Controls.Add(Me.lbxOp2)
        Me.tpIndexFormula.Controls.Add(Me.lblShape3)
        Me.tpIndexFormula.Controls.Add(Me.tbBand3)
        Me.tpIndexFormula.Controls.Add(Me.lbxOp3)
        Me.tpIndexFormula.Controls.Add(Me.tbBand4)
        Me.tpIndexFormula.Controls.Add(Me.lblShape4)
        Me.tpIndexFormula.Controls.Add(Me.plExper)
        Me.tpIndexFormula.Controls.Add(Me.lblInt2)
        Me.tpIndexFormula.Controls.Add(Me.lblDer2)
        Me.tpIndexFormula.Controls.Add(Me.lblAv2)
        Me.tpIndexFormula.Controls.Add(Me.lblInt1)
        Me.tpIndexFormula.Controls.Add(Me.tbIntegral)
        Me.tpIndexFormula.Controls.Add(Me.lblDer1)
        Me.tpIndexFormula.Controls.Add(Me.tbDerivative)
        Me.tpIndexFormula.Controls.Add(Me.lblAv1)
        Me.tpIndexFormula.Controls.Add(Me.tbAverage)
        Me.tpIndexFormula.Location = New System.Drawing.Point(4, 22)
        Me.tpIndexFormula.Size = New System.Drawing.Size(608, 350)
        Me.tpIndexFormula.Text = "Index Definition"
        '
        'lblRatio2
        '
        Me.lblRatio2.Location = New System.Drawing.Point(160, 8)
        Me.lblRatio2.Size = New System.Drawing.Size(72, 20)
        Me.lblRatio2.Text = "Numerator"
        '
        'lblRatio3
        '
        Me.lblRatio3.Location = New System.Drawing.Point(320, 8)
        Me.lblRatio3.Size = New System.Drawing.Size(88, 20)
        Me.lblRatio3.Text = "Denominator"
        '
        'lblRatio1
        '
        Me.lblRatio1.Location = New System.Drawing.Point(8, 32)
        Me.lblRatio1.Text = "Ratio"
        '
        'tbNumerator
        '
        Me.tbNumerator.Location = New System.Drawing.Point(152, 32)
        Me.tbNumerator.Text = "numerator"
        '
        'tbDenominator
        '
        Me.tbDenominator.Location = New System.Drawing.Point(312, 32)
        Me.tbDenominator.Text = "denominator"
        '
        'plRatio
        '
        Me.plRatio.Controls.Add(Me.rbRatioIntegral)
        Me.plRatio.Controls.Add(Me.rbRatioAverage)
        Me.plRatio.Location = New System.Drawing.Point(464, 8)
        Me.plRatio.Size = New System.Drawing.Size(128, 56)
        '
        'rbRatioIntegral
        '
        Me.rbRatioIntegral.Location = New System.Drawing.Point(8, 8)
        Me.rbRatioIntegral.Text = "Use integral"
        '
        'rbRatioAverage
        '
        Me.rbRatioAverage.Location = New System.Drawing.Point(8, 32)
        Me.rbRatioAverage.Text = "Use average"
        '
        'lblND2
        '
        Me.lblND2.Location = New System.Drawing.Point(168, 96)
        Me.lblND2.Size = New System.Drawing.Size(48, 20)
        Me.lblND2.Text = "Band X"
        '
        'lblND3
        '
        Me.lblND3.Location = New System.Drawing.Point(328, 96)
        Me.lblND3.Size = New System.Drawing.Size(56, 20)
        Me.lblND3.Text = "Band Y"
        '
        'lblND1
        '
        Me.lblND1.Location = New System.Drawing.Point(8, 112)
        Me.lblND1.Size = New System.Drawing.Size(100, 32)
        Me.lblND1.Text = "Normalized Difference"
        '
        'tbBandX
        '
        Me.tbBandX.Location = New System.Drawing.Point(152, 120)
        Me.tbBandX.Text = "bandX"
        '
        'tbBandY
        '
        Me.tbBandY.Location = New System.Drawing.Point(312, 120)
        Me.tbBandY.Text = "bandY"
        '
        'plND1
        '
        Me.plND1.Controls.Add(Me.rbNormDiffIntegral)
        Me.plND1.Controls.Add(Me.rbNormDiffAverage)
        Me.plND1.Location = New System.Drawing.Point(464, 96)
        Me.plND1.Size = New System.Drawing.Size(128, 56)
        '
        'rbNormDiffIntegral
        '
        Me.rbNormDiffIntegral.Location = New System.Drawing.Point(8, 8)
        Me.rbNormDiffIntegral.Text = "Use integral"
        '
        'rbNormDiffAverage
        '
        Me.rbNormDiffAverage.Location = New System.Drawing.Point(8, 32)
        Me.rbNormDiffAverage.Text = "Use average"
        '
        'lblEx2
        '
        Me.lblEx2.Location = New System.Drawing.Point(112, 192)
        Me.lblEx2.Size = New System.Drawing.Size(48, 20)
        Me.lblEx2.Text = "Band 1"
        '
        'lblEx3
        '
        Me.lblEx3.Location = New System.Drawing.Point(200, 192)
        Me.lblEx3.Size = New System.Drawing.Size(48, 20)
        Me.lblEx3.Text = "Band 2"
        '
        'lblEx4
        '
        Me.lblEx4.Location = New System.Drawing.Point(304, 192)
        Me.lblEx4.Size = New System.Drawing.Size(48, 20)
        Me.lblEx4.Text = "Band 3"
        '
        'lblEx5
        '
        Me.lblEx5.Location = New System.Drawing.Point(392, 192)
        Me.lblEx5.Size = New System.Drawing.Size(48, 20)
        Me.lblEx5.Text = "Band 4"
        '
        'lblEx1
        '
        Me.lblEx1.Location = New System.Drawing.Point(8, 216)
        Me.lblEx1.Size = New System.Drawing.Size(80, 20)
        Me.lblEx1.Text = "Experimental"
        '
        'lblShape1
        '
        Me.lblShape1.Font = New System.Drawing.Font("Tahoma", 20.0!, System.Drawing.FontStyle.Bold)
        Me.lblShape1.Location = New System.Drawing.Point(96, 208)
        Me.lblShape1.Size = New System.Drawing.Size(24, 32)
        Me.lblShape1.Text = "("
        Me.lblShape1.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'tbBand1
        '
        Me.tbBand1.Location = New System.Drawing.Point(120, 216)
        Me.tbBand1.Size = New System.Drawing.Size(48, 22)
        Me.tbBand1.Text = "band1"
        '
        'lbxOp1
        '
        Me.lbxOp1.Items.Add("+")
        Me.lbxOp1.Items.Add("-")
        Me.lbxOp1.Items.Add("*")
        Me.lbxOp1.Items.Add("/")
        Me.lbxOp1.Location = New System.Drawing.Point(168, 192)
        Me.lbxOp1.Size = New System.Drawing.Size(24, 72)
        '
        'tbBand2
        '
        Me.tbBand2.Location = New System.Drawing.Point(192, 216)
        Me.tbBand2.Size = New System.Drawing.Size(48, 22)
        Me.tbBand2.Text = "band2"
        '
        'lblShape2
        '
        Me.lblShape2.Font = New System.Drawing.Font("Tahoma", 20.0!, System.Drawing.FontStyle.Bold)
        Me.lblShape2.Location = New System.Drawing.Point(240, 208)
        Me.lblShape2.Size = New System.Drawing.Size(16, 32)
        Me.lblShape2.Text = ")"
        Me.lblShape2.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lbxOp2
        '
        Me.lbxOp2.Items.Add("+")
        Me.lbxOp2.Items.Add("-")
        Me.lbxOp2.Items.Add("*")
        Me.lbxOp2.Items.Add("/")
        Me.lbxOp2.Location = New System.Drawing.Point(264, 192)
        Me.lbxOp2.Size = New System.Drawing.Size(24, 72)
        '
        'lblShape3
        '
        Me.lblShape3.Font = New System.Drawing.Font("Tahoma", 20.0!, System.Drawing.FontStyle.Bold)
        Me.lblShape3.Location = New System.Drawing.Point(296, 208)
        Me.lblShape3.Size = New System.Drawing.Size(16, 32)
        Me.lblShape3.Text = "("
        Me.lblShape3.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'tbBand3
        '
        Me.tbBand3.Location = New System.Drawing.Point(312, 216)
        Me.tbBand3.Size = New System.Drawing.Size(48, 22)
        Me.tbBand3.Text = "band3"
        '
        'lbxOp3
        '
        Me.lbxOp3.Items.Add("+")
        Me.lbxOp3.Items.Add("-")
        Me.lbxOp3.Items.Add("*")
        Me.lbxOp3.Items.Add("/")
        Me.lbxOp3.Location = New System.Drawing.Point(360, 192)
        Me.lbxOp3.Size = New System.Drawing.Size(24, 72)
        '
        'tbBand4
        '
        Me.tbBand4.Location = New System.Drawing.Point(384, 216)
        Me.tbBand4.Size = New System.Drawing.Size(48, 22)
        Me.tbBand4.Text = "band4"
        '
        'lblShape4
        '
        Me.lblShape4.Font = New System.Drawing.Font("Tahoma", 20.0!, System.Drawing.FontStyle.Bold)
        Me.lblShape4.Location = New System.Drawing.Point(432, 208)
        Me.lblShape4.Size = New System.Drawing.Size(24, 32)
        Me.lblShape4.Text = ")"
        Me.lblShape4.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'plExper
        '
        Me.plExper.Controls.Add(Me.rbExperIntegral)
        Me.plExper.Controls.Add(Me.rbExperAverage)
        Me.plExper.Location = New System.Drawing.Point(464, 192)
        Me.plExper.Size = New System.Drawing.Size(128, 56)
        '
        'rbExperIntegral
        '
        Me.rbExperIntegral.Location = New System.Drawing.Point(8, 8)
        Me.rbExperIntegral.Text = "Use integral"
        '
        'rbExperAverage
        '
        Me.rbExperAverage.Location = New System.Drawing.Point(8, 32)
        Me.rbExperAverage.Size = New System.Drawing.Size(104, 20)
        Me.rbExperAverage.Text = "Use average"
        '
        'lblInt2
        '
        Me.lblInt2.Location = New System.Drawing.Point(96, 296)
        Me.lblInt2.Size = New System.Drawing.Size(40, 20)
        Me.lblInt2.Text = "Band"
        '
        'lblDer2
        '
        Me.lblDer2.Location = New System.Drawing.Point(312, 296)
        Me.lblDer2.Size = New System.Drawing.Size(40, 16)
        Me.lblDer2.Text = "Band"
        '
        'lblAv2
        '
        Me.lblAv2.Location = New System.Drawing.Point(536, 296)
        Me.lblAv2.Size = New System.Drawing.Size(40, 20)
        Me.lblAv2.Text = "Band"
        '
        'lblInt1
        '
        Me.lblInt1.Location = New System.Drawing.Point(8, 320)
        Me.lblInt1.Size = New System.Drawing.Size(56, 20)
        Me.lblInt1.Text = "Integral"
        '
        'tbIntegral
        '
        Me.tbIntegral.Location = New System.Drawing.Point(72, 320)
        Me.tbIntegral.Text = "integral"
        '
        'lblDer1
        '
        Me.lblDer1.Location = New System.Drawing.Point(216, 320)
        Me.lblDer1.Size = New System.Drawing.Size(64, 16)
        Me.lblDer1.Text = "Derivative"
        '
        'tbDerivative
        '
        Me.tbDerivative.Location = New System.Drawing.Point(288, 320)
        Me.tbDerivative.Text = "deriv"
        '
        'lblAv1
        '
        Me.lblAv1.Location = New System.Drawing.Point(440, 320)
        Me.lblAv1.Size = New System.Drawing.Size(56, 20)
        Me.lblAv1.Text = "Average"
        '
        'tbAverage
        '
        Me.tbAverage.Location = New System.Drawing.Point(504, 320)
        Me.tbAverage.Text = "average"
        '
        'IndexSetup
        '
        Me.ClientSize = New System.Drawing.Size(632, 424)
        Me.Controls.Add(Me.tcIndex)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Text = "Index Setup"

    End Sub
End Class
End Namespace
