Namespace Visibility_Portal_RG
''' <summary>
''' Shows the station's options: reader power, RFID CAT1, the reader's USB serial number (USB
''' mount point) and COM port (friendly mount point). They can be changed only when the form is
''' opened as editable; OK saves them to the configuration file.
''' </summary>
Public Class frmOptions
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Only the two buttons are declared WithEvents; the four inputs raise nothing this form
    ''' handles, and their values are read once, in OnOKButtonClick.
    ''' </summary>
    Friend ReaderPowerInput As New NumericUpDown()
    Friend RFIDCAT1Check As New CheckBox()
    Friend USBMountPointText As New TextBox()
    Friend FriendlyMountPointText As New TextBox()
    Friend WithEvents BtnOK As New Button()
    Friend WithEvents BtnCancel As New Button()

    ''' <summary>
    ''' Every input is filled from App.Configuration, whose first use loads the configuration file;
    ''' Reader only sets the power range. With Editable False, all four inputs and OK are disabled,
    ''' so Cancel is the only way out and nothing is saved.
    ''' </summary>
    Public Sub New(ByVal Editable As Boolean, ByVal Reader As M5eControl)
        Text = "Options"
        FormBorderStyle = FormBorderStyle.FixedDialog
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(520, 260)
        Font = New Font("Tahoma", 12.0!)

        ReaderPowerInput.DecimalPlaces = 1
        ReaderPowerInput.Increment = 0.5D
        ReaderPowerInput.Minimum = CDec(Reader.MinTxPower_dBm)
        ReaderPowerInput.Maximum = CDec(Reader.MaxTxPower_dBm)
        ' NumericUpDown throws when Value falls outside Minimum..Maximum, so the stored power is
        ' clamped first: a stored 33 with a 30 dBm maximum shows 30, and the file keeps 33 unless
        ' OK is clicked.
        ReaderPowerInput.Value = Math.Min(Math.Max(CDec(App.Configuration.OptionsReaderPower), ReaderPowerInput.Minimum), ReaderPowerInput.Maximum)
        RFIDCAT1Check.Checked = App.Configuration.OptionsRFIDCAT1
        RFIDCAT1Check.Text = "RFID CAT1"
        USBMountPointText.Text = App.Configuration.OptionsUSBMountPoint
        ' PortalConfiguration.RFID hands the USB mount point to the reader as its serial number
        ' and the friendly mount point as its COM port; a set serial number wins.
        FriendlyMountPointText.Text = App.Configuration.OptionsFriendlyMounPoint

        AddRow(0, "Reader power (dBm):", ReaderPowerInput)
        AddRow(1, "", RFIDCAT1Check)
        AddRow(2, "USB mount point:", USBMountPointText)
        AddRow(3, "Friendly mount point:", FriendlyMountPointText)

        BtnOK.Text = "OK"
        BtnOK.Enabled = Editable
        BtnOK.SetBounds(250, 200, 120, 45)
        BtnCancel.Text = "Cancel"
        ' Cancel closes the dialog through its DialogResult. OK has none, so OnOKButtonClick sets
        ' DialogResult itself, and only after Write returns.
        BtnCancel.DialogResult = DialogResult.Cancel
        BtnCancel.SetBounds(385, 200, 120, 45)
        Controls.AddRange(New Control() {BtnOK, BtnCancel})
        AcceptButton = BtnOK
        CancelButton = BtnCancel

        For Each Input As Control In New Control() {ReaderPowerInput, RFIDCAT1Check, USBMountPointText, FriendlyMountPointText}
            Input.Enabled = Editable
        Next
    End Sub

    Private Sub AddRow(ByVal Row As Integer, ByVal Caption As String, ByVal Input As Control)
        Dim CaptionLabel As New Label With {.Text = Caption, .TextAlign = ContentAlignment.MiddleRight}
        CaptionLabel.SetBounds(10, 15 + Row * 45, 200, 30)
        Input.SetBounds(220, 15 + Row * 45, 285, 30)
        Controls.Add(CaptionLabel)
        Controls.Add(Input)
    End Sub

    Private Sub OnOKButtonClick(ByVal sender As Object, ByVal e As EventArgs) Handles BtnOK.Click
        App.Configuration.OptionsReaderPower = CDbl(ReaderPowerInput.Value)
        App.Configuration.OptionsRFIDCAT1 = RFIDCAT1Check.Checked
        App.Configuration.OptionsUSBMountPoint = USBMountPointText.Text
        App.Configuration.OptionsFriendlyMounPoint = FriendlyMountPointText.Text
        ' Write saves the whole configuration, not just these four values, to
        ' VisibilityPortalConfig.xml in DataPath; if it throws, DialogResult is never set and the
        ' dialog stays open.
        App.Configuration.Write()
        DialogResult = DialogResult.OK
    End Sub
End Class
End Namespace
