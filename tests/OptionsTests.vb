Imports NorthernApex
Imports Visibility_Portal_RG

Public Class OptionsTests
    <Fact>
    Public Sub OptionsFormSavesEditedValuesAndIsReadOnlyWhenNotAccepted()
        ' True makes the form editable, and 491 passes False for the read-only case. Each form
        ' gets a reader control of its own.
        Using Editable As New frmOptions(True, M5eControl.Create())
            Editable.Show()
            Editable.ReaderPowerInput.Value = 12.5D
            Editable.RFIDCAT1Check.Checked = True
            Editable.USBMountPointText.Text = ""
            Editable.FriendlyMountPointText.Text = "/tmp/other-reader.txt"
            ' Clicking OK must close with DialogResult.OK and save the edited values.
            Editable.BtnOK.PerformClick()
            Assert.Equal(DialogResult.OK, Editable.DialogResult)
        End Using
        ' A fresh PortalConfiguration reads from the file. The asserts therefore prove the values
        ' were written to disk and are not just held in App.Configuration.
        Dim Stored As New App.PortalConfiguration()
        Stored.Initialize()
        Assert.Equal(12.5, Stored.OptionsReaderPower)
        Assert.True(Stored.OptionsRFIDCAT1)
        Assert.Equal("/tmp/other-reader.txt", Stored.OptionsFriendlyMounPoint)

        Using ReadOnlyForm As New frmOptions(False, M5eControl.Create())
            Assert.False(ReadOnlyForm.BtnOK.Enabled)
            Assert.False(ReadOnlyForm.ReaderPowerInput.Enabled)
            Assert.False(ReadOnlyForm.FriendlyMountPointText.Enabled)
            ' The power input is limited to 5 through 30, and the clamping test below depends on
            ' that upper limit.
            Assert.Equal(5D, ReadOnlyForm.ReaderPowerInput.Minimum)
            Assert.Equal(30D, ReadOnlyForm.ReaderPowerInput.Maximum)
        End Using
    End Sub

    <Fact>
    Public Sub ChangedReaderSettingsReachTheReaderClampedAndSwitchItsPort()
        Using Run As New PortalRun(PortalRun.Tag1 & " E2003412013AFF00")
            Assert.True(PortalRun.WaitFor(Function() Run.EpcCount() = 1))
            Dim OtherReader As String = Run.ReaderFile & ".other"
            ' The second reader file holds only Tag2. Once the friendly mount point moves to it,
            ' Tag2 can only be reported if the reader has switched to this file.
            File.WriteAllText(OtherReader, PortalRun.Tag2 & " E2003412013AFF01")
            ' 35 is above the 30 maximum. After the change, the reader's TxPower is expected to be
            ' 30, not 35.
            App.Configuration.OptionsReaderPower = 35
            App.Configuration.OptionsFriendlyMounPoint = OtherReader
            Run.Manager.SetRFIDConfigurationChanged()
            ' The count reaching 2 means Tag2 came from the new file. The wait is 30 seconds,
            ' longer than the default 25, to give the reconfigured reader time to report.
            Assert.True(PortalRun.WaitFor(Function() Run.EpcCount() = 2, 30))
            Assert.Equal(PortalRun.Tag2, Run.Epcs(1))
            Assert.Equal(30.0, Run.Manager.M5eCtrl.TxPower)
            ' Only the extra file is deleted here; PortalRun.Dispose deletes ReaderFile.
            File.Delete(OtherReader)
        End Using
    End Sub

    ''' <summary>frmMain's own check, with the password dialog answered as a user would.</summary>
    Private Class PasswordProbe
        Inherits frmMain

        ''' <summary>
        ''' CheckPasswordEntry does not return while its dialog is open. A 200 ms WinForms timer is
        ''' started first, and its ticks run while that dialog is up. Each tick handles one form: it
        ''' fills in the visible frmEnterPassword and clicks OK, or clicks Cancel when Entry is
        ''' Nothing. Any message box found on a later tick is closed.
        ''' </summary>
        Public Function Check(ByVal Entry As String, ByRef Cancelled As Boolean) As Boolean
            Dim Answer As New System.Windows.Forms.Timer With {.Interval = 200}
            AddHandler Answer.Tick,
                Sub()
                    For Each Open As Form In Application.OpenForms
                        Dim Dialog As frmEnterPassword = TryCast(Open, frmEnterPassword)
                        If Dialog IsNot Nothing AndAlso Dialog.Visible Then
                            Dialog.TxtPassword.Text = Entry
                            If Entry Is Nothing Then Dialog.BtnCancel.PerformClick() Else Dialog.BtnOK.PerformClick()
                            Return
                        ElseIf Open.GetType().Name.Contains("MessageBox") Then
                            Open.Close()
                            Return
                        End If
                    Next
                End Sub
            Answer.Start()
            Try
                Return CheckPasswordEntry(App.Configuration.OptionsExitPassword, Cancelled)
            Finally
                ' Disposing the timer stops its ticks once the check returns, so they cannot
                ' answer dialogs opened by the next Check.
                Answer.Dispose()
            End Try
        End Function
    End Class

    <Fact>
    Public Sub PasswordCheckAcceptsTheConfiguredPasswordOnly()
        Dim Saved As String = App.Configuration.OptionsExitPassword
        ' The configuration holds the value made by CryptoHelper, while the probe types the plain
        ' text. The saved value is restored in Finally.
        App.Configuration.OptionsExitPassword = CryptoHelper.ObfuscateString("s3cret")
        Try
            Using Probe As New PasswordProbe()
                Dim Cancelled As Boolean = False
                Assert.True(Probe.Check("s3cret", Cancelled))
                Assert.False(Probe.Check("wrong", Cancelled))
                ' A wrong password gives False but leaves Cancelled False. Only Cancel, chosen
                ' below by passing Nothing, sets it.
                Assert.False(Cancelled)
                Assert.False(Probe.Check(Nothing, Cancelled))
                Assert.True(Cancelled)
            End Using
        Finally
            App.Configuration.OptionsExitPassword = Saved
        End Try
    End Sub
End Class
