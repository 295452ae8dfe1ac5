<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SetupDialogForm
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.LabelComPort = New System.Windows.Forms.Label()
        Me.ComboBoxComPort = New System.Windows.Forms.ComboBox()
        Me.LabelIPAddress = New System.Windows.Forms.Label()
        Me.TextBoxIPAddress = New System.Windows.Forms.TextBox()
        Me.LabelIPPort = New System.Windows.Forms.Label()
        Me.TextBoxIPPort = New System.Windows.Forms.TextBox()
        Me.CheckBoxCP4 = New System.Windows.Forms.CheckBox()
        Me.chkTrace = New System.Windows.Forms.CheckBox()
        Me.OK_Button = New System.Windows.Forms.Button()
        Me.Cancel_Button = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'LabelComPort
        '
        Me.LabelComPort.AutoSize = True
        Me.LabelComPort.Location = New System.Drawing.Point(12, 15)
        Me.LabelComPort.Text = "COM port"
        '
        'ComboBoxComPort
        '
        Me.ComboBoxComPort.Location = New System.Drawing.Point(90, 12)
        Me.ComboBoxComPort.Name = "ComboBoxComPort"
        Me.ComboBoxComPort.Size = New System.Drawing.Size(140, 21)
        Me.ComboBoxComPort.TabIndex = 0
        '
        'LabelIPAddress
        '
        Me.LabelIPAddress.AutoSize = True
        Me.LabelIPAddress.Location = New System.Drawing.Point(12, 42)
        Me.LabelIPAddress.Text = "IP address"
        '
        'TextBoxIPAddress
        '
        Me.TextBoxIPAddress.Location = New System.Drawing.Point(90, 39)
        Me.TextBoxIPAddress.Name = "TextBoxIPAddress"
        Me.TextBoxIPAddress.Size = New System.Drawing.Size(140, 20)
        Me.TextBoxIPAddress.TabIndex = 1
        '
        'LabelIPPort
        '
        Me.LabelIPPort.AutoSize = True
        Me.LabelIPPort.Location = New System.Drawing.Point(12, 68)
        Me.LabelIPPort.Text = "IP port"
        '
        'TextBoxIPPort
        '
        Me.TextBoxIPPort.Location = New System.Drawing.Point(90, 65)
        Me.TextBoxIPPort.Name = "TextBoxIPPort"
        Me.TextBoxIPPort.Size = New System.Drawing.Size(60, 20)
        Me.TextBoxIPPort.TabIndex = 2
        '
        'CheckBoxCP4
        '
        Me.CheckBoxCP4.AutoSize = True
        Me.CheckBoxCP4.Location = New System.Drawing.Point(90, 92)
        Me.CheckBoxCP4.Name = "CheckBoxCP4"
        Me.CheckBoxCP4.TabIndex = 3
        Me.CheckBoxCP4.Text = "CP4 network connect"
        '
        'chkTrace
        '
        Me.chkTrace.AutoSize = True
        Me.chkTrace.Location = New System.Drawing.Point(90, 115)
        Me.chkTrace.Name = "chkTrace"
        Me.chkTrace.TabIndex = 4
        Me.chkTrace.Text = "Trace on"
        '
        'OK_Button
        '
        Me.OK_Button.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.OK_Button.Location = New System.Drawing.Point(74, 145)
        Me.OK_Button.Name = "OK_Button"
        Me.OK_Button.Size = New System.Drawing.Size(75, 23)
        Me.OK_Button.TabIndex = 5
        Me.OK_Button.Text = "OK"
        '
        'Cancel_Button
        '
        Me.Cancel_Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Cancel_Button.Location = New System.Drawing.Point(155, 145)
        Me.Cancel_Button.Name = "Cancel_Button"
        Me.Cancel_Button.Size = New System.Drawing.Size(75, 23)
        Me.Cancel_Button.TabIndex = 6
        Me.Cancel_Button.Text = "Cancel"
        '
        'SetupDialogForm
        '
        Me.AcceptButton = Me.OK_Button
        Me.CancelButton = Me.Cancel_Button
        Me.ClientSize = New System.Drawing.Size(244, 180)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.LabelComPort, Me.ComboBoxComPort, Me.LabelIPAddress, Me.TextBoxIPAddress, Me.LabelIPPort, Me.TextBoxIPPort, Me.CheckBoxCP4, Me.chkTrace, Me.OK_Button, Me.Cancel_Button})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SetupDialogForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "AP Mini v2 Setup"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LabelComPort As System.Windows.Forms.Label
    Friend WithEvents ComboBoxComPort As System.Windows.Forms.ComboBox
    Friend WithEvents LabelIPAddress As System.Windows.Forms.Label
    Friend WithEvents TextBoxIPAddress As System.Windows.Forms.TextBox
    Friend WithEvents LabelIPPort As System.Windows.Forms.Label
    Friend WithEvents TextBoxIPPort As System.Windows.Forms.TextBox
    Friend WithEvents CheckBoxCP4 As System.Windows.Forms.CheckBox
    Friend WithEvents chkTrace As System.Windows.Forms.CheckBox
    Friend WithEvents OK_Button As System.Windows.Forms.Button
    Friend WithEvents Cancel_Button As System.Windows.Forms.Button

End Class
