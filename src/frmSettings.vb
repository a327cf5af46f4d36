''' <summary>
''' Edits the shared Settings. On load it lists this machine's serial ports and shows the current
''' port and format. OK copies the choices back, saves them to disk, and closes with
''' DialogResult.OK. Cancel closes without saving.
''' </summary>
Public Class frmSettings

    Private Sub frmSettings_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        PopulateSerialPorts()
        Me.cmbOutputComPort.Text = Settings.OutputComPort
        ' The format is chosen by index, so OutputFormat's numeric values must follow the order of
        ' cmbOutputFormat's items.
        Me.cmbOutputFormat.SelectedIndex = CType(Settings.OutputFormat, Integer)

    End Sub

    Private Sub ComboBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbOutputComPort.SelectedIndexChanged, cmbOutputFormat.SelectedIndexChanged

        ' OK is enabled only while both lists have a selected item.
        Me.butOk.Enabled = (Me.cmbOutputComPort.SelectedIndex >= 0 AndAlso Me.cmbOutputFormat.SelectedIndex >= 0)

    End Sub

    Private Sub butOk_Click(sender As Object, e As EventArgs) Handles butOk.Click

        Settings.OutputComPort = Me.cmbOutputComPort.Text
        Settings.OutputFormat = CType(Me.cmbOutputFormat.SelectedIndex, OutputFormat)
        Settings.SaveSettings()

        Me.DialogResult = DialogResult.OK
        Me.Close()

    End Sub

    Private Sub butCancel_Click(sender As Object, e As EventArgs) Handles butCancel.Click

        Me.Close()

    End Sub

    Private Sub PopulateSerialPorts()

        For Each strPort In IO.Ports.SerialPort.GetPortNames()

            Me.cmbOutputComPort.Items.Add(strPort)

        Next

    End Sub

End Class
