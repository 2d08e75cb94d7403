Imports NorthernApex

Namespace Visibility_Portal_RG
Public Class frmEnterPassword
    Private _Password As String = Nothing

#Region "Properties"
    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(ByVal value As String)
            _Password = value
            ' Filling the text box here lets a value set before ShowDialog appear as the starting
            ' entry; the constructor has already built the controls.
            Me.TxtPassword.Text = _Password
        End Set
    End Property

#End Region
    'forces user input validation...or makes the OK button do action or not...based on user input.
    Private _formValidator As NorthernApex.Windows.Forms.FormValidator
    Private _panelInput As Microsoft.Ink.TextInput.TextInputPanel
#Region "Constructor"
    Public Sub New()
        InitializeComponent()
    End Sub
#End Region

#Region "Windows Form Events"

#Region "OnLoad"
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        'NOTE: Initialize the form validator that will control OK clicking based on input
        _formValidator = New NorthernApex.Windows.Forms.FormValidator
        AddHandler _formValidator.ControlValidated, AddressOf HandleControlValidated
        ' This runs at load time, so it receives any password the caller set beforehand.
        _formValidator.AddControl(Me.TxtPassword, _Password)
        'Initialize Input Panel
        _panelInput = New Microsoft.Ink.TextInput.TextInputPanel(Me.TxtPassword)
        'config
        _panelInput.PreferredInPlaceDirection = Microsoft.Ink.TextInput.InPlaceDirection.Bottom
        _panelInput.DefaultInputArea = Microsoft.Ink.TextInput.PanelInputArea.Keyboard
        _panelInput.DefaultInPlaceState = Microsoft.Ink.TextInput.InPlaceState.HoverTarget
        'Initialize On Screen Keyboard
        Me.OskbPassword.Initialize()

    End Sub
#End Region

#Region "OnFormClosed"
    Protected Overrides Sub OnFormClosed(ByVal e As System.Windows.Forms.FormClosedEventArgs)
        MyBase.OnFormClosed(e)
        _panelInput.Dispose()
        'dispose OSK button
        Me.OskbPassword.Dispose()
    End Sub
#End Region

#End Region

#Region "Control Events"
    'btn clicks'
#Region "OK Button Click"
    Private Sub OnOKButtonClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnOK.Click
        'if so...close the form.
        If _formValidator.IsValid Then
            ' _Password changes only here, so after Cancel the caller reads back whatever was set
            ' before showing, or Nothing by default.
            _Password = Me.TxtPassword.Text
            ' BtnOK has no DialogResult of its own, so the dialog closes only through this line;
            ' an invalid entry keeps it open.
            Me.DialogResult = DialogResult.OK
        End If

    End Sub
#End Region

#Region "Cancel Button Click"
    Private Sub OnCancelButtonClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnCancel.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub
#End Region

    'validation
    'when any control value changes on user input, this is run after that control value changes, to choose what to do with the OK button.
    Private Sub HandleControlValidated(ByVal control As Control, ByVal valid As Boolean)
        ' This uses the validator's overall result rather than the single control's flag.
        BtnOK.Enabled = _formValidator.IsValid
    End Sub
#End Region
End Class
End Namespace
