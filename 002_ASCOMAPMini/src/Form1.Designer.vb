<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.buttonConnect = New System.Windows.Forms.Button()
        Me.buttonChoose = New System.Windows.Forms.Button()
        Me.LabelDriverVersion = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ButtonInfo = New System.Windows.Forms.Button()
        Me.LabelClear = New System.Windows.Forms.Label()
        Me.RichTextBoxCmds = New System.Windows.Forms.RichTextBox()
        Me.labelDriverId = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.ButtonStop = New System.Windows.Forms.Button()
        Me.ButtonSidereal = New System.Windows.Forms.Button()
        Me.ButtonSolar = New System.Windows.Forms.Button()
        Me.ButtonLunar = New System.Windows.Forms.Button()
        Me.ButtonTstart = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.ButtonAxisRates = New System.Windows.Forms.Button()
        Me.ButtonTrckingRates = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'buttonConnect
        '
        Me.buttonConnect.Location = New System.Drawing.Point(316, 36)
        Me.buttonConnect.Name = "buttonConnect"
        Me.buttonConnect.Size = New System.Drawing.Size(72, 23)
        Me.buttonConnect.TabIndex = 4
        Me.buttonConnect.Text = "Connect"
        Me.buttonConnect.UseVisualStyleBackColor = True
        '
        'buttonChoose
        '
        Me.buttonChoose.Location = New System.Drawing.Point(316, 7)
        Me.buttonChoose.Name = "buttonChoose"
        Me.buttonChoose.Size = New System.Drawing.Size(72, 23)
        Me.buttonChoose.TabIndex = 3
        Me.buttonChoose.Text = "Choose"
        Me.buttonChoose.UseVisualStyleBackColor = True
        '
        'LabelDriverVersion
        '
        Me.LabelDriverVersion.AutoSize = True
        Me.LabelDriverVersion.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.LabelDriverVersion.Location = New System.Drawing.Point(9, 18)
        Me.LabelDriverVersion.Name = "LabelDriverVersion"
        Me.LabelDriverVersion.Size = New System.Drawing.Size(81, 15)
        Me.LabelDriverVersion.TabIndex = 25
        Me.LabelDriverVersion.Text = "Driver version"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(9, 3)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(164, 15)
        Me.Label1.TabIndex = 24
        Me.Label1.Text = "Test AP Mini telescope driver"
        '
        'ButtonInfo
        '
        Me.ButtonInfo.Location = New System.Drawing.Point(12, 72)
        Me.ButtonInfo.Name = "ButtonInfo"
        Me.ButtonInfo.Size = New System.Drawing.Size(75, 23)
        Me.ButtonInfo.TabIndex = 26
        Me.ButtonInfo.Text = "Test"
        Me.ButtonInfo.UseVisualStyleBackColor = True
        '
        'LabelClear
        '
        Me.LabelClear.AutoSize = True
        Me.LabelClear.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.LabelClear.Location = New System.Drawing.Point(346, 138)
        Me.LabelClear.Name = "LabelClear"
        Me.LabelClear.Size = New System.Drawing.Size(33, 15)
        Me.LabelClear.TabIndex = 28
        Me.LabelClear.Text = "Clear"
        '
        'RichTextBoxCmds
        '
        Me.RichTextBoxCmds.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.RichTextBoxCmds.Location = New System.Drawing.Point(12, 156)
        Me.RichTextBoxCmds.Name = "RichTextBoxCmds"
        Me.RichTextBoxCmds.Size = New System.Drawing.Size(376, 150)
        Me.RichTextBoxCmds.TabIndex = 29
        Me.RichTextBoxCmds.Text = ""
        '
        'labelDriverId
        '
        Me.labelDriverId.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.labelDriverId.DataBindings.Add(New System.Windows.Forms.Binding("Text", My.MySettings.Default, "DriverId", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.labelDriverId.Location = New System.Drawing.Point(12, 37)
        Me.labelDriverId.Name = "labelDriverId"
        Me.labelDriverId.Size = New System.Drawing.Size(291, 21)
        Me.labelDriverId.TabIndex = 5
        Me.labelDriverId.Text = My.MySettings.Default.DriverId
        Me.labelDriverId.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(114, 72)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 23)
        Me.Button1.TabIndex = 30
        Me.Button1.Text = "Test Slew"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'ButtonStop
        '
        Me.ButtonStop.Location = New System.Drawing.Point(22, 101)
        Me.ButtonStop.Name = "ButtonStop"
        Me.ButtonStop.Size = New System.Drawing.Size(51, 23)
        Me.ButtonStop.TabIndex = 31
        Me.ButtonStop.Text = "Stop"
        Me.ButtonStop.UseVisualStyleBackColor = True
        '
        'ButtonSidereal
        '
        Me.ButtonSidereal.Location = New System.Drawing.Point(138, 101)
        Me.ButtonSidereal.Name = "ButtonSidereal"
        Me.ButtonSidereal.Size = New System.Drawing.Size(51, 23)
        Me.ButtonSidereal.TabIndex = 32
        Me.ButtonSidereal.Text = "Sid."
        Me.ButtonSidereal.UseVisualStyleBackColor = True
        '
        'ButtonSolar
        '
        Me.ButtonSolar.Location = New System.Drawing.Point(195, 101)
        Me.ButtonSolar.Name = "ButtonSolar"
        Me.ButtonSolar.Size = New System.Drawing.Size(51, 23)
        Me.ButtonSolar.TabIndex = 33
        Me.ButtonSolar.Text = "Solar"
        Me.ButtonSolar.UseVisualStyleBackColor = True
        '
        'ButtonLunar
        '
        Me.ButtonLunar.Location = New System.Drawing.Point(252, 101)
        Me.ButtonLunar.Name = "ButtonLunar"
        Me.ButtonLunar.Size = New System.Drawing.Size(51, 23)
        Me.ButtonLunar.TabIndex = 34
        Me.ButtonLunar.Text = "Lunar"
        Me.ButtonLunar.UseVisualStyleBackColor = True
        '
        'ButtonTstart
        '
        Me.ButtonTstart.Location = New System.Drawing.Point(79, 101)
        Me.ButtonTstart.Name = "ButtonTstart"
        Me.ButtonTstart.Size = New System.Drawing.Size(51, 23)
        Me.ButtonTstart.TabIndex = 35
        Me.ButtonTstart.Text = "Start"
        Me.ButtonTstart.UseVisualStyleBackColor = True
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(211, 72)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(75, 23)
        Me.Button2.TabIndex = 36
        Me.Button2.Text = "Test Move"
        Me.Button2.UseVisualStyleBackColor = True
        '
        'ButtonAxisRates
        '
        Me.ButtonAxisRates.Location = New System.Drawing.Point(15, 130)
        Me.ButtonAxisRates.Name = "ButtonAxisRates"
        Me.ButtonAxisRates.Size = New System.Drawing.Size(75, 23)
        Me.ButtonAxisRates.TabIndex = 37
        Me.ButtonAxisRates.Text = "Axis Rates"
        Me.ButtonAxisRates.UseVisualStyleBackColor = True
        '
        'ButtonTrckingRates
        '
        Me.ButtonTrckingRates.Location = New System.Drawing.Point(98, 130)
        Me.ButtonTrckingRates.Name = "ButtonTrckingRates"
        Me.ButtonTrckingRates.Size = New System.Drawing.Size(91, 23)
        Me.ButtonTrckingRates.TabIndex = 38
        Me.ButtonTrckingRates.Text = "Tracking Rates"
        Me.ButtonTrckingRates.UseVisualStyleBackColor = True
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(400, 318)
        Me.Controls.Add(Me.ButtonTrckingRates)
        Me.Controls.Add(Me.ButtonAxisRates)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.ButtonTstart)
        Me.Controls.Add(Me.ButtonLunar)
        Me.Controls.Add(Me.ButtonSolar)
        Me.Controls.Add(Me.ButtonSidereal)
        Me.Controls.Add(Me.ButtonStop)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.RichTextBoxCmds)
        Me.Controls.Add(Me.LabelClear)
        Me.Controls.Add(Me.ButtonInfo)
        Me.Controls.Add(Me.LabelDriverVersion)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.labelDriverId)
        Me.Controls.Add(Me.buttonConnect)
        Me.Controls.Add(Me.buttonChoose)
        Me.DataBindings.Add(New System.Windows.Forms.Binding("Location", My.MySettings.Default, "FormPos", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = My.MySettings.Default.FormPos
        Me.Name = "Form1"
        Me.Text = "ASCOM - AP Mini telescope driver test v1.0.0"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Private WithEvents labelDriverId As System.Windows.Forms.Label
    Private WithEvents buttonConnect As System.Windows.Forms.Button
    Private WithEvents buttonChoose As System.Windows.Forms.Button
    Friend WithEvents LabelDriverVersion As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ButtonInfo As System.Windows.Forms.Button
    Friend WithEvents LabelClear As System.Windows.Forms.Label
    Friend WithEvents RichTextBoxCmds As System.Windows.Forms.RichTextBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents ButtonStop As System.Windows.Forms.Button
    Friend WithEvents ButtonSidereal As System.Windows.Forms.Button
    Friend WithEvents ButtonSolar As System.Windows.Forms.Button
    Friend WithEvents ButtonLunar As System.Windows.Forms.Button
    Friend WithEvents ButtonTstart As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents ButtonAxisRates As System.Windows.Forms.Button
    Friend WithEvents ButtonTrckingRates As System.Windows.Forms.Button

End Class
