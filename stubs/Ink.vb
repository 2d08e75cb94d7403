' Stand-in for Microsoft.Ink.TextInput.TextInputPanel (the Windows touch keyboard panel), which
' does not exist here: it holds its settings and shows nothing.
Namespace Microsoft.Ink.TextInput
    Public Enum InPlaceDirection
        Auto
        Bottom
        Top
    End Enum

    Public Enum PanelInputArea
        Auto
        Keyboard
        WritingPad
    End Enum

    Public Enum InPlaceState
        Auto
        HoverTarget
        Expanded
    End Enum

    Public Class TextInputPanel
        Implements IDisposable

        Public Sub New(ByVal AttachedControl As Control)
        End Sub

        Public Property PreferredInPlaceDirection As InPlaceDirection
        Public Property DefaultInputArea As PanelInputArea
        Public Property DefaultInPlaceState As InPlaceState

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
