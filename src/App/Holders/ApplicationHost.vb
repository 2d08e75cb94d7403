' Hosts the Windows Forms app through the Visual Basic application model. Main stores the one
' shared ApplicationHost and calls Run, and the base class then calls OnInitialize, OnStartup and
' OnCreateMainForm, and sends uncaught exceptions to OnUnhandledException. Instance returns that
' shared object, so RunGuarded works only after Main has set it. RunGuarded asks the user to
' confirm and then closes the main form, which ends the app under the chosen shutdown mode.
Namespace App.Holders
Friend NotInheritable Class ApplicationHost
    Inherits Global.Microsoft.VisualBasic.ApplicationServices.WindowsFormsApplicationBase

    Private Shared m_Instance As ApplicationHost

    Public Sub New()
        MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
        ' A second launch is passed to the running instance rather than opening another window.
        Me.IsSingleInstance = True
        Me.EnableVisualStyles = True
        Me.SaveMySettingsOnExit = True
        Me.ShutDownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
    End Sub

    <STAThread()> _
    Public Shared Sub Main(ByVal args() As String)
        m_Instance = New ApplicationHost()
        m_Instance.Run(args)
    End Sub

    Public Shared ReadOnly Property Instance() As ApplicationHost
        Get
            Return m_Instance
        End Get
    End Property

    Public Shared Sub RunGuarded()
        Try
            ' Asked once, on the UI thread; a call from another thread asks when it re-enters below.
            If Instance.MainForm Is Nothing OrElse Not (Instance.MainForm.IsDisposed OrElse Instance.MainForm.InvokeRequired) Then
                Dim dg = MessageBox.Show("Are you sure you want to exit the application?", "", MessageBoxButtons.YesNo)
                If dg <> DialogResult.Yes Then Exit Sub
            End If

            If Instance.MainForm IsNot Nothing Then
                If Instance.MainForm.InvokeRequired Then
                    ' Runs this method again on the UI thread, where the question is asked and
                    ' Close is called. Exiting here keeps the calling thread from touching the
                    ' form.
                    Instance.MainForm.Invoke(New MethodInvoker(AddressOf RunGuarded))
                    Exit Sub
                Else
                    Instance.MainForm.Close()
                End If
            End If
        Catch ex As Exception
            ' Any failure while asking or closing is shown to the user instead of being thrown to
            ' the caller.
            MessageBox.Show(My.Resources.ERROR_EXIT & ex.Message)
        End Try
    End Sub

    Public Shared Function IsInitialRun() As Boolean
        Return DesignMode = 1
    End Function

    Public Shared Sub ApplyFormDefaults(ByVal _Form As Form)
        _Form.AutoScaleMode = AutoScaleMode.Font
        _Form.FormBorderStyle = FormBorderStyle.Sizable
        _Form.MinimizeBox = True
        _Form.MaximizeBox = True
        _Form.ControlBox = True
        _Form.StartPosition = FormStartPosition.CenterScreen
        _Form.WindowState = FormWindowState.Normal
    End Sub

    Protected Overrides Sub OnCreateMainForm()
        Me.MainForm = New Global.Visibility_Portal_RG.frmMain()
    End Sub
    Protected Overrides Sub OnCreateSplashScreen()
    End Sub
    Protected Overrides Function OnInitialize(ByVal commandLineArgs As System.Collections.ObjectModel.ReadOnlyCollection(Of String)) As Boolean
        My.Application.ChangeCulture(My.Resources.LOCAL_DEFAULT_CULTURE)
        ' The affinity mask 1 limits the process to the first logical processor.
        Process.GetCurrentProcess.ProcessorAffinity = New IntPtr(1)
        Return MyBase.OnInitialize(commandLineArgs)
    End Function
    Protected Overrides Function OnStartup(ByVal eventArgs As Global.Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) As Boolean
        Return MyBase.OnStartup(eventArgs)
    End Function
    Protected Overrides Function OnUnhandledException(ByVal e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) As Boolean
        MessageBox.Show(My.Resources.GENERAL_WARNING & e.Exception.Message, My.Resources.FORM_CAPTION_ERROR, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        ' The base result decides whether the app keeps running after the message is shown.
        Return MyBase.OnUnhandledException(e)
    End Function
End Class
End Namespace
