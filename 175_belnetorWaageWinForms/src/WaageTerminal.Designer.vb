<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class WaageTerminal
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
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
        Me.btnWiegen = New System.Windows.Forms.Button()
        Me.btnTara = New System.Windows.Forms.Button()
        Me.btnZuwiegen = New System.Windows.Forms.Button()
        Me.cboWaage = New System.Windows.Forms.ComboBox()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.lblBrutto = New System.Windows.Forms.Label()
        Me.lblTara = New System.Windows.Forms.Label()
        Me.lblNetto = New System.Windows.Forms.Label()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.btnTarieren = New System.Windows.Forms.Button()
        Me.txtCommandInput = New System.Windows.Forms.TextBox()
        Me.AGauge1 = New System.Windows.Forms.AGauge()
        Me.btnZaehlen = New System.Windows.Forms.Button()
        Me.btnReferenzAnzahl = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'btnWiegen
        '
        Me.btnWiegen.Font = New System.Drawing.Font("Tahoma", 8.25!)
        Me.btnWiegen.Location = New System.Drawing.Point(333, 111)
        Me.btnWiegen.Name = "btnWiegen"
        Me.btnWiegen.Size = New System.Drawing.Size(182, 30)
        Me.btnWiegen.TabIndex = 1
        Me.btnWiegen.Text = "Wiegen"
        Me.btnWiegen.UseVisualStyleBackColor = True
        '
        'btnTara
        '
        Me.btnTara.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnTara.Location = New System.Drawing.Point(333, 39)
        Me.btnTara.Name = "btnTara"
        Me.btnTara.Size = New System.Drawing.Size(182, 30)
        Me.btnTara.TabIndex = 2
        Me.btnTara.Text = "Tara"
        Me.btnTara.UseVisualStyleBackColor = True
        '
        'btnZuwiegen
        '
        Me.btnZuwiegen.Font = New System.Drawing.Font("Tahoma", 8.25!)
        Me.btnZuwiegen.Location = New System.Drawing.Point(333, 147)
        Me.btnZuwiegen.Name = "btnZuwiegen"
        Me.btnZuwiegen.Size = New System.Drawing.Size(182, 30)
        Me.btnZuwiegen.TabIndex = 3
        Me.btnZuwiegen.Text = "Zuwiegen"
        Me.btnZuwiegen.UseVisualStyleBackColor = True
        '
        'cboWaage
        '
        Me.cboWaage.FormattingEnabled = True
        Me.cboWaage.Location = New System.Drawing.Point(333, 12)
        Me.cboWaage.Name = "cboWaage"
        Me.cboWaage.Size = New System.Drawing.Size(182, 21)
        Me.cboWaage.TabIndex = 4
        '
        'btnClose
        '
        Me.btnClose.Font = New System.Drawing.Font("Tahoma", 8.25!)
        Me.btnClose.Location = New System.Drawing.Point(332, 255)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(182, 30)
        Me.btnClose.TabIndex = 5
        Me.btnClose.Text = "Schliessen"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'lblBrutto
        '
        Me.lblBrutto.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblBrutto.Location = New System.Drawing.Point(8, 198)
        Me.lblBrutto.Name = "lblBrutto"
        Me.lblBrutto.Size = New System.Drawing.Size(183, 30)
        Me.lblBrutto.TabIndex = 7
        Me.lblBrutto.Text = "Label1"
        '
        'lblTara
        '
        Me.lblTara.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTara.Location = New System.Drawing.Point(8, 228)
        Me.lblTara.Name = "lblTara"
        Me.lblTara.Size = New System.Drawing.Size(183, 30)
        Me.lblTara.TabIndex = 8
        Me.lblTara.Text = "Label2"
        '
        'lblNetto
        '
        Me.lblNetto.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNetto.Location = New System.Drawing.Point(8, 258)
        Me.lblNetto.Name = "lblNetto"
        Me.lblNetto.Size = New System.Drawing.Size(183, 28)
        Me.lblNetto.TabIndex = 9
        Me.lblNetto.Text = "Label3"
        '
        'lblStatus
        '
        Me.lblStatus.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.ForeColor = System.Drawing.Color.Red
        Me.lblStatus.Location = New System.Drawing.Point(8, 199)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(223, 87)
        Me.lblStatus.TabIndex = 10
        Me.lblStatus.Text = "Label1"
        Me.lblStatus.Visible = False
        '
        'btnTarieren
        '
        Me.btnTarieren.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnTarieren.Location = New System.Drawing.Point(333, 75)
        Me.btnTarieren.Name = "btnTarieren"
        Me.btnTarieren.Size = New System.Drawing.Size(182, 30)
        Me.btnTarieren.TabIndex = 11
        Me.btnTarieren.Text = "Tarieren"
        Me.btnTarieren.UseVisualStyleBackColor = True
        '
        'txtCommandInput
        '
        Me.txtCommandInput.Location = New System.Drawing.Point(252, 291)
        Me.txtCommandInput.Name = "txtCommandInput"
        Me.txtCommandInput.Size = New System.Drawing.Size(263, 21)
        Me.txtCommandInput.TabIndex = 12
        '
        'AGauge1
        '
        Me.AGauge1.BaseArcColor = System.Drawing.Color.Gray
        Me.AGauge1.BaseArcRadius = 130
        Me.AGauge1.BaseArcStart = 190
        Me.AGauge1.BaseArcSweep = 160
        Me.AGauge1.BaseArcWidth = 2
        Me.AGauge1.Center = New System.Drawing.Point(150, 150)
        Me.AGauge1.Location = New System.Drawing.Point(12, 12)
        Me.AGauge1.MaxValue = 1000.0!
        Me.AGauge1.MinValue = 0.0!
        Me.AGauge1.Name = "AGauge1"
        Me.AGauge1.NeedleColor1 = System.Windows.Forms.AGaugeNeedleColor.Gray
        Me.AGauge1.NeedleColor2 = System.Drawing.Color.DimGray
        Me.AGauge1.NeedleRadius = 140
        Me.AGauge1.NeedleType = System.Windows.Forms.NeedleType.Advance
        Me.AGauge1.NeedleWidth = 2
        Me.AGauge1.ScaleLinesInterColor = System.Drawing.Color.Black
        Me.AGauge1.ScaleLinesInterInnerRadius = 120
        Me.AGauge1.ScaleLinesInterOuterRadius = 130
        Me.AGauge1.ScaleLinesInterWidth = 1
        Me.AGauge1.ScaleLinesMajorColor = System.Drawing.Color.Black
        Me.AGauge1.ScaleLinesMajorInnerRadius = 120
        Me.AGauge1.ScaleLinesMajorOuterRadius = 130
        Me.AGauge1.ScaleLinesMajorStepValue = 50.0!
        Me.AGauge1.ScaleLinesMajorWidth = 2
        Me.AGauge1.ScaleLinesMinorColor = System.Drawing.Color.Gray
        Me.AGauge1.ScaleLinesMinorInnerRadius = 130
        Me.AGauge1.ScaleLinesMinorOuterRadius = 120
        Me.AGauge1.ScaleLinesMinorTicks = 9
        Me.AGauge1.ScaleLinesMinorWidth = 1
        Me.AGauge1.ScaleNumbersColor = System.Drawing.Color.Black
        Me.AGauge1.ScaleNumbersFormat = Nothing
        Me.AGauge1.ScaleNumbersRadius = 145
        Me.AGauge1.ScaleNumbersRotation = 0
        Me.AGauge1.ScaleNumbersStartScaleLine = 0
        Me.AGauge1.ScaleNumbersStepScaleLines = 1
        Me.AGauge1.Size = New System.Drawing.Size(315, 140)
        Me.AGauge1.TabIndex = 14
        Me.AGauge1.Text = "AGauge1"
        Me.AGauge1.Value = 0.0!
        '
        'btnZaehlen
        '
        Me.btnZaehlen.Font = New System.Drawing.Font("Tahoma", 8.25!)
        Me.btnZaehlen.Location = New System.Drawing.Point(332, 219)
        Me.btnZaehlen.Name = "btnZaehlen"
        Me.btnZaehlen.Size = New System.Drawing.Size(182, 30)
        Me.btnZaehlen.TabIndex = 16
        Me.btnZaehlen.Text = "Zählen"
        Me.btnZaehlen.UseVisualStyleBackColor = True
        '
        'btnReferenzAnzahl
        '
        Me.btnReferenzAnzahl.Font = New System.Drawing.Font("Tahoma", 8.25!)
        Me.btnReferenzAnzahl.Location = New System.Drawing.Point(332, 183)
        Me.btnReferenzAnzahl.Name = "btnReferenzAnzahl"
        Me.btnReferenzAnzahl.Size = New System.Drawing.Size(182, 30)
        Me.btnReferenzAnzahl.TabIndex = 15
        Me.btnReferenzAnzahl.Text = "Referenz Anzahl"
        Me.btnReferenzAnzahl.UseVisualStyleBackColor = True
        '
        'WaageTerminal
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(527, 330)
        Me.Controls.Add(Me.btnZaehlen)
        Me.Controls.Add(Me.btnReferenzAnzahl)
        Me.Controls.Add(Me.AGauge1)
        Me.Controls.Add(Me.txtCommandInput)
        Me.Controls.Add(Me.btnTarieren)
        Me.Controls.Add(Me.lblNetto)
        Me.Controls.Add(Me.lblTara)
        Me.Controls.Add(Me.lblBrutto)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.cboWaage)
        Me.Controls.Add(Me.btnZuwiegen)
        Me.Controls.Add(Me.btnTara)
        Me.Controls.Add(Me.btnWiegen)
        Me.Controls.Add(Me.lblStatus)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!)
        Me.Name = "WaageTerminal"
        Me.Text = "WaageStatus"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnWiegen As System.Windows.Forms.Button
    Friend WithEvents btnTara As System.Windows.Forms.Button
    Friend WithEvents btnZuwiegen As System.Windows.Forms.Button
    Friend WithEvents cboWaage As System.Windows.Forms.ComboBox
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents lblBrutto As System.Windows.Forms.Label
    Friend WithEvents lblTara As System.Windows.Forms.Label
    Friend WithEvents lblNetto As System.Windows.Forms.Label
    Friend WithEvents lblStatus As System.Windows.Forms.Label
    Friend WithEvents btnTarieren As System.Windows.Forms.Button
    Friend WithEvents txtCommandInput As System.Windows.Forms.TextBox
    Friend WithEvents AGauge1 As System.Windows.Forms.AGauge
    Friend WithEvents btnZaehlen As System.Windows.Forms.Button
    Friend WithEvents btnReferenzAnzahl As System.Windows.Forms.Button
End Class
