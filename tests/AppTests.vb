Imports System.Reflection
Imports App.Holders
Imports Visibility_Portal_RG

Public Class AppTests
    <Fact>
    Public Sub MainFormOpensThroughApplicationHostWithItsClockSet()
        ' Every test shares one configuration, and PortalRun leaves this path pointing at a reader
        ' file it has already deleted, so the path is cleared before the form opens.
        App.Configuration.OptionsFriendlyMounPoint = ""
        Dim Host As New ApplicationHost()
        ' OnCreateMainForm and MainForm are not public, so the test reaches them through
        ' reflection and makes the host build its main form. Assert.IsType fails the test unless
        ' that form is a frmMain.
        GetType(ApplicationHost).GetMethod("OnCreateMainForm", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Host, Nothing)
        Dim Main As frmMain = Assert.IsType(Of frmMain)(GetType(ApplicationHost).GetProperty("MainForm", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Host))
        Main.Show()
        ' DoEvents lets the shown form handle its pending messages before its labels are read. The
        ' clock is compared to the second, in the current culture's long time pattern.
        Application.DoEvents()
        Assert.Equal(DateTime.Now.ToString("T"), Main.ClockTimeLabel.Text)
        ' The form has just opened and has made no host connection yet, so the Core status is
        ' expected to read offline.
        Assert.Equal("CORE: Offline", Main.CoreStatusLabel.Text)
        Main.Hide()
    End Sub

    <Fact>
    Public Sub ConfigurationWrittenIsReadBackFromItsFile()
        Dim Before As String = App.Configuration.OptionsUSBMountPoint
        App.Configuration.OptionsUSBMountPoint = "FT1234AB"
        App.Configuration.Write()
        ' The in-memory value is put back before a new PortalConfiguration reads the file. The
        ' assert that follows can only pass if Write stored the value on disk.
        App.Configuration.OptionsUSBMountPoint = Before
        Dim Stored As New App.PortalConfiguration()
        Stored.Initialize()
        Assert.Equal("FT1234AB", Stored.OptionsUSBMountPoint)
        Assert.Contains("<OptionsUSBMountPoint>FT1234AB</OptionsUSBMountPoint>", File.ReadAllText(Path.Combine(App.DataPath, "VisibilityPortalConfig.xml")))
        ' Writing again leaves the restored value in the file for the tests that follow.
        App.Configuration.Write()
    End Sub

    <Fact>
    Public Sub OnlyTheRunThatFindsNoConfigurationIsTheInitialRun()
        ' Each check runs in a new AppDomain, so App.Configuration is built afresh there and must
        ' look at the disk. The second check returns False, which shows the first run left a
        ' configuration file behind.
        File.Delete(App.PortalConfiguration.FilePath)
        Try
            Assert.True(IsInitialRunInFreshDomain())
            Assert.False(IsInitialRunInFreshDomain())
        Finally
            ' This writes the file back even if an assert failed, so later tests still find a
            ' configuration.
            App.Configuration.Write()
        End Try
    End Sub

    Private Shared Function IsInitialRunInFreshDomain() As Boolean
        ' The new domain gets the current domain's setup information, so it resolves the same
        ' assemblies and the same data folder.
        Dim Domain As AppDomain = AppDomain.CreateDomain("FreshRun", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            Domain.DoCallBack(AddressOf UseConfiguration)
            ' The callback is a Sub and cannot return a value, so its result comes back through
            ' the domain's data slot.
            Return CBool(Domain.GetData("IsInitialRun"))
        Finally
            AppDomain.Unload(Domain)
        End Try
    End Function

    Private Shared Sub UseConfiguration()
        Dim Config As App.PortalConfiguration = App.Configuration
        AppDomain.CurrentDomain.SetData("IsInitialRun", ApplicationHost.IsInitialRun())
    End Sub
End Class
