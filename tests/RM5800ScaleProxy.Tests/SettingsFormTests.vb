''' <summary>
''' Drives frmSettings on the shared Windows Forms thread, finding its controls by name. The form
''' must show the saved output format, keep OK disabled until a port is chosen, write nothing on
''' Cancel, and save the chosen port and format on OK.
''' </summary>
<Collection(WindowsFormsThread.COLLECTION)>
Public Class SettingsFormTests

    Private Shared Function Control(Of T As Control)(frmForm As Form, strName As String) As T
        Return DirectCast(frmForm.Controls(strName), T)
    End Function

    <Fact>
    Public Sub ShowsTheSavedFormatAndKeepsOkDisabledUntilAPortIsChosen()
        WindowsFormsThread.Run(
            Sub()
                Settings = New SettingsContainer With {.OutputFormat = OutputFormat.SingleLine}
                ' The file is deleted, so its absence after Cancel shows that nothing was saved.
                File.Delete(SettingsContainer.SettingsFile)

                Using frmForm As New frmSettings()
                    frmForm.Show()
                    ' The combo's index is cast to OutputFormat, so its items are expected in the
                    ' enum's order.
                    Assert.Equal(OutputFormat.SingleLine, CType(Control(Of ComboBox)(frmForm, "cmbOutputFormat").SelectedIndex, OutputFormat))
                    Assert.False(Control(Of Button)(frmForm, "butOk").Enabled)

                    Control(Of Button)(frmForm, "butCancel").PerformClick()
                End Using

                Assert.False(File.Exists(SettingsContainer.SettingsFile))
            End Sub)
    End Sub

    <Fact>
    Public Sub ChoosingPortAndFormatEnablesOkWhichSavesThem()
        WindowsFormsThread.Run(
            Sub()
                ' The port must exist for the form to offer it in the port list.
                MakeSerialPort("/dev/ttyS10")
                Settings = New SettingsContainer()

                Using frmForm As New frmSettings()
                    frmForm.Show()
                    Control(Of ComboBox)(frmForm, "cmbOutputComPort").SelectedItem = "/dev/ttyS10"
                    Control(Of ComboBox)(frmForm, "cmbOutputFormat").SelectedIndex = OutputFormat.SingleLine
                    Assert.True(Control(Of Button)(frmForm, "butOk").Enabled)

                    Control(Of Button)(frmForm, "butOk").PerformClick()
                    Assert.Equal(DialogResult.OK, frmForm.DialogResult)
                End Using

                Dim scSaved As SettingsContainer = SettingsContainer.LoadSettings()
                Assert.Equal("/dev/ttyS10", scSaved.OutputComPort)
                Assert.Equal(OutputFormat.SingleLine, scSaved.OutputFormat)
            End Sub)
    End Sub

End Class
