' Stand-in for the maker's shared library (NorthernApex, NorthernApex.Windows.Forms): the one-way
' password hash, the form validator, the on-screen keyboard button and the logo control.
Imports System.Security.Cryptography
Imports System.Text

Namespace NorthernApex
    Public NotInheritable Class CryptoHelper
        ''' <summary>One-way: the SHA-256 of the UTF-8 text, as lower-case hex.</summary>
        Public Shared Function ObfuscateString(ByVal Text As String) As String
            Using Sha As SHA256 = SHA256.Create()
                Dim Hash() As Byte = Sha.ComputeHash(Encoding.UTF8.GetBytes(If(Text, "")))
                Return BitConverter.ToString(Hash).Replace("-", "").ToLowerInvariant()
            End Using
        End Function
    End Class

    ''' <summary>The button that brings up an on-screen keyboard; none exists here.</summary>
    Public Class OnScreenKeyboardButton
        Inherits Button

        Public Property OnScreenKeyboardLayout As Object

        Public Sub Initialize()
            Text = "Keyboard"
        End Sub
    End Class

    ''' <summary>The company logo (blank placeholder).</summary>
    Public Class NorthernApexRFIDLogo225x133
        Inherits Control
    End Class
End Namespace

Namespace NorthernApex.Windows.Forms
    ''' <summary>Tracks input controls; a control is valid when its text is not empty.</summary>
    Public Class FormValidator
        Public Delegate Sub ControlValidatedDelegate(ByVal control As Control, ByVal valid As Boolean)
        Public Event ControlValidated As ControlValidatedDelegate

        Private ReadOnly mControls As New List(Of Control)

        ''' <summary>Adds the control, fills in Value when one is given, and validates it at once.</summary>
        Public Sub AddControl(ByVal Input As Control, ByVal Value As String)
            mControls.Add(Input)
            If Value IsNot Nothing Then Input.Text = Value
            AddHandler Input.TextChanged, AddressOf HandleTextChanged
            HandleTextChanged(Input, EventArgs.Empty)
        End Sub

        Public ReadOnly Property IsValid As Boolean
            Get
                Return mControls.TrueForAll(Function(C) C.Text <> "")
            End Get
        End Property

        Private Sub HandleTextChanged(ByVal sender As Object, ByVal e As EventArgs)
            Dim Input As Control = DirectCast(sender, Control)
            RaiseEvent ControlValidated(Input, Input.Text <> "")
        End Sub
    End Class
End Namespace
