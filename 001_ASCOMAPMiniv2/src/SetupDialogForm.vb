Imports System.IO.Ports

''' <summary>
''' Opens on Telescope's shared settings; OK stores the entered values back into them for
''' SetupDialog's WriteProfile.
''' </summary>
Public Class SetupDialogForm

    Private Sub SetupDialogForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The two fixed entries follow the serial port names; whatever text ends up in the box is
        ' stored as comPort on OK.
        ComboBoxComPort.Items.AddRange(SerialPort.GetPortNames())
        ComboBoxComPort.Items.Add("XPort")
        ComboBoxComPort.Items.Add("CP4 IP")
        ComboBoxComPort.Text = Telescope.comPort
        TextBoxIPAddress.Text = Telescope.APipAddress
        TextBoxIPPort.Text = Telescope.APipPort.ToString()
        CheckBoxCP4.Checked = Telescope.APCP4
        chkTrace.Checked = Telescope.traceState
    End Sub

    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click
        Telescope.comPort = ComboBoxComPort.Text
        Telescope.APipAddress = TextBoxIPAddress.Text
        ' CInt throws on text that is not a number, such as an empty box; comPort and APipAddress
        ' are already stored by then, APCP4 and traceState are not.
        Telescope.APipPort = CInt(TextBoxIPPort.Text)
        Telescope.APCP4 = CheckBoxCP4.Checked
        Telescope.traceState = chkTrace.Checked
    End Sub

End Class
