Partial Class CO2CalForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso Not (components Is Nothing) Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    Private tbInstructions As System.Windows.Forms.TextBox
    Private WithEvents btnGoStop As System.Windows.Forms.Button
    Private lbl1 As System.Windows.Forms.Label
    Private label1 As System.Windows.Forms.Label
    Private lblCO2Reading As System.Windows.Forms.Label
    Private lblCO2Rate As System.Windows.Forms.Label
    Private nudSampleConcentration As System.Windows.Forms.NumericUpDown
    Private label2 As System.Windows.Forms.Label
    Private label3 As System.Windows.Forms.Label
    Private progressBar1 As System.Windows.Forms.ProgressBar
    Private WithEvents tmrStartUpCheck As System.Windows.Forms.Timer
    Private WithEvents tmrMain As System.Windows.Forms.Timer
    Private lblGasPressureValue As System.Windows.Forms.Label
    Private lblGasPressure As System.Windows.Forms.Label
    Private lblGasDurationTime As System.Windows.Forms.Label
    Private lblGasDuration As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CO2CalForm))
        Me.tbInstructions = New System.Windows.Forms.TextBox
        Me.btnGoStop = New System.Windows.Forms.Button
        Me.lbl1 = New System.Windows.Forms.Label
        Me.label1 = New System.Windows.Forms.Label
        Me.lblCO2Reading = New System.Windows.Forms.Label
        Me.lblCO2Rate = New System.Windows.Forms.Label
        Me.nudSampleConcentration = New System.Windows.Forms.NumericUpDown
        Me.label2 = New System.Windows.Forms.Label
        Me.label3 = New System.Windows.Forms.Label
        Me.progressBar1 = New System.Windows.Forms.ProgressBar
        Me.tmrStartUpCheck = New System.Windows.Forms.Timer(Me.components)
        Me.tmrMain = New System.Windows.Forms.Timer(Me.components)
        Me.lblGasPressureValue = New System.Windows.Forms.Label
        Me.lblGasPressure = New System.Windows.Forms.Label
        Me.lblGasDurationTime = New System.Windows.Forms.Label
        Me.lblGasDuration = New System.Windows.Forms.Label
        CType(Me.nudSampleConcentration, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tbInstructions
        '
        Me.tbInstructions.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbInstructions.Location = New System.Drawing.Point(12, 12)
        Me.tbInstructions.Multiline = True
        Me.tbInstructions.Name = "tbInstructions"
        Me.tbInstructions.ReadOnly = True
        Me.tbInstructions.Size = New System.Drawing.Size(268, 150)
        Me.tbInstructions.TabIndex = 1
        '
        'btnGoStop
        '
        Me.btnGoStop.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.btnGoStop.Enabled = False
        Me.btnGoStop.Location = New System.Drawing.Point(12, 215)
        Me.btnGoStop.Name = "btnGoStop"
        Me.btnGoStop.Size = New System.Drawing.Size(75, 47)
        Me.btnGoStop.TabIndex = 0
        Me.btnGoStop.Text = "Calibrate"
        Me.btnGoStop.UseVisualStyleBackColor = True
        '
        'lbl1
        '
        Me.lbl1.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.lbl1.AutoSize = True
        Me.lbl1.Location = New System.Drawing.Point(105, 220)
        Me.lbl1.Name = "lbl1"
        Me.lbl1.Size = New System.Drawing.Size(71, 13)
        Me.lbl1.TabIndex = 2
        Me.lbl1.Text = "CO2 Reading"
        '
        'label1
        '
        Me.label1.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.label1.AutoSize = True
        Me.label1.Location = New System.Drawing.Point(105, 249)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(54, 13)
        Me.label1.TabIndex = 3
        Me.label1.Text = "CO2 Rate"
        '
        'lblCO2Reading
        '
        Me.lblCO2Reading.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.lblCO2Reading.AutoSize = True
        Me.lblCO2Reading.Location = New System.Drawing.Point(194, 220)
        Me.lblCO2Reading.Name = "lblCO2Reading"
        Me.lblCO2Reading.Size = New System.Drawing.Size(42, 13)
        Me.lblCO2Reading.TabIndex = 4
        Me.lblCO2Reading.Text = "?? ppm"
        '
        'lblCO2Rate
        '
        Me.lblCO2Rate.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.lblCO2Rate.AutoSize = True
        Me.lblCO2Rate.Location = New System.Drawing.Point(194, 249)
        Me.lblCO2Rate.Name = "lblCO2Rate"
        Me.lblCO2Rate.Size = New System.Drawing.Size(63, 13)
        Me.lblCO2Rate.TabIndex = 5
        Me.lblCO2Rate.Text = "?? ppm/min"
        '
        'nudSampleConcentration
        '
        Me.nudSampleConcentration.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.nudSampleConcentration.Location = New System.Drawing.Point(153, 190)
        Me.nudSampleConcentration.Maximum = New Decimal(New Integer() {2000, 0, 0, 0})
        Me.nudSampleConcentration.Name = "nudSampleConcentration"
        Me.nudSampleConcentration.Size = New System.Drawing.Size(51, 20)
        Me.nudSampleConcentration.TabIndex = 7
        '
        'label2
        '
        Me.label2.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.label2.AutoSize = True
        Me.label2.Location = New System.Drawing.Point(12, 192)
        Me.label2.Name = "label2"
        Me.label2.Size = New System.Drawing.Size(135, 13)
        Me.label2.TabIndex = 8
        Me.label2.Text = "CO2 Sample Concentration"
        '
        'label3
        '
        Me.label3.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.label3.AutoSize = True
        Me.label3.Location = New System.Drawing.Point(210, 192)
        Me.label3.Name = "label3"
        Me.label3.Size = New System.Drawing.Size(27, 13)
        Me.label3.TabIndex = 9
        Me.label3.Text = "ppm"
        '
        'progressBar1
        '
        Me.progressBar1.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.progressBar1.Location = New System.Drawing.Point(12, 166)
        Me.progressBar1.Name = "progressBar1"
        Me.progressBar1.Size = New System.Drawing.Size(268, 10)
        Me.progressBar1.TabIndex = 10
        '
        'tmrStartUpCheck
        '
        Me.tmrStartUpCheck.Interval = 1000
        '
        'tmrMain
        '
        Me.tmrMain.Interval = 1000
        '
        'lblGasPressureValue
        '
        Me.lblGasPressureValue.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.lblGasPressureValue.AutoSize = True
        Me.lblGasPressureValue.Location = New System.Drawing.Point(101, 166)
        Me.lblGasPressureValue.Name = "lblGasPressureValue"
        Me.lblGasPressureValue.Size = New System.Drawing.Size(19, 13)
        Me.lblGasPressureValue.TabIndex = 12
        Me.lblGasPressureValue.Text = "??"
        Me.lblGasPressureValue.Visible = False
        '
        'lblGasPressure
        '
        Me.lblGasPressure.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.lblGasPressure.AutoSize = True
        Me.lblGasPressure.Location = New System.Drawing.Point(12, 166)
        Me.lblGasPressure.Name = "lblGasPressure"
        Me.lblGasPressure.Size = New System.Drawing.Size(70, 13)
        Me.lblGasPressure.TabIndex = 11
        Me.lblGasPressure.Text = "Gas Pressure"
        Me.lblGasPressure.Visible = False
        '
        'lblGasDurationTime
        '
        Me.lblGasDurationTime.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.lblGasDurationTime.AutoSize = True
        Me.lblGasDurationTime.Location = New System.Drawing.Point(239, 166)
        Me.lblGasDurationTime.Name = "lblGasDurationTime"
        Me.lblGasDurationTime.Size = New System.Drawing.Size(19, 13)
        Me.lblGasDurationTime.TabIndex = 14
        Me.lblGasDurationTime.Text = "??"
        Me.lblGasDurationTime.Visible = False
        '
        'lblGasDuration
        '
        Me.lblGasDuration.Anchor = System.Windows.Forms.AnchorStyles.Bottom
        Me.lblGasDuration.AutoSize = True
        Me.lblGasDuration.Location = New System.Drawing.Point(150, 166)
        Me.lblGasDuration.Name = "lblGasDuration"
        Me.lblGasDuration.Size = New System.Drawing.Size(69, 13)
        Me.lblGasDuration.TabIndex = 13
        Me.lblGasDuration.Text = "Gas Duration"
        Me.lblGasDuration.Visible = False
        '
        'CO2CalForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(292, 274)
        Me.Controls.Add(Me.lblGasDurationTime)
        Me.Controls.Add(Me.lblGasDuration)
        Me.Controls.Add(Me.lblGasPressureValue)
        Me.Controls.Add(Me.lblGasPressure)
        Me.Controls.Add(Me.progressBar1)
        Me.Controls.Add(Me.label3)
        Me.Controls.Add(Me.label2)
        Me.Controls.Add(Me.nudSampleConcentration)
        Me.Controls.Add(Me.lblCO2Rate)
        Me.Controls.Add(Me.lblCO2Reading)
        Me.Controls.Add(Me.label1)
        Me.Controls.Add(Me.lbl1)
        Me.Controls.Add(Me.btnGoStop)
        Me.Controls.Add(Me.tbInstructions)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "CO2CalForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "CO2 Calibration"
        CType(Me.nudSampleConcentration, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
