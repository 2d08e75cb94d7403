' Stand-in for the DevExpress controls the main form uses (XtraTabControl, XtraTabPage,
' ProgressPanel): plain WinForms controls with the members the designer sets.
Imports System.ComponentModel
Imports System.Drawing

Namespace DevExpress.Utils
    Public Class AppearanceOptions
        Public Property UseBackColor As Boolean
        Public Property UseFont As Boolean
    End Class

    Public Class AppearanceObject
        Public Property BackColor As Color
        Public Property Font As Font
        Public ReadOnly Property Options As New AppearanceOptions()
    End Class
End Namespace

Namespace DevExpress.LookAndFeel
    Public Class UserLookAndFeel
        Public Property SkinName As String
        Public Property UseDefaultLookAndFeel As Boolean = True
    End Class
End Namespace

Namespace DevExpress.XtraEditors.Controls
    Public Enum BorderStyles
        [Default]
        NoBorder
    End Enum
End Namespace

Namespace DevExpress.XtraTab
    ''' <summary>
    ''' BorderStyle, PaintStyleName and the page Appearance are only stored in this stub and change
    ''' nothing on screen, unlike DevExpress, where they change how the control is drawn.
    ''' </summary>
    Public Class XtraTabControl
        Inherits TabControl
        Implements ISupportInitialize

        Public Property BorderStyle As XtraEditors.Controls.BorderStyles
        Public Property PaintStyleName As String

        Public Property SelectedTabPageIndex As Integer
            Get
                Return SelectedIndex
            End Get
            Set(ByVal value As Integer)
                SelectedIndex = value
            End Set
        End Property

        Public Property SelectedTabPage As XtraTabPage
            Get
                Return TryCast(SelectedTab, XtraTabPage)
            End Get
            Set(ByVal value As XtraTabPage)
                SelectedTab = value
            End Set
        End Property

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    Public Class PageAppearance
        Public ReadOnly Property PageClient As New Utils.AppearanceObject()
    End Class

    Public Class XtraTabPage
        Inherits TabPage

        Public ReadOnly Property Appearance As New PageAppearance()
    End Class
End Namespace

Namespace DevExpress.XtraWaitForm
    ''' <summary>Shows its Caption and, below it, its Text.</summary>
    Public Class ProgressPanel
        Inherits Control

        Private mCaption As String

        Public ReadOnly Property Appearance As New Utils.AppearanceObject()
        Public ReadOnly Property AppearanceCaption As New Utils.AppearanceObject()
        Public ReadOnly Property AppearanceDescription As New Utils.AppearanceObject()
        Public ReadOnly Property LookAndFeel As New LookAndFeel.UserLookAndFeel()
        Public Property CaptionToDescriptionDistance As Integer

        Public Property Caption As String
            Get
                Return mCaption
            End Get
            Set(ByVal value As String)
                mCaption = value
                Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnTextChanged(ByVal e As EventArgs)
            MyBase.OnTextChanged(e)
            Invalidate()
        End Sub

        ''' <summary>
        ''' This stub draws only the caption and the text, in black, with no wait animation, unlike
        ''' DevExpress's ProgressPanel, which shows one; a set caption or description font is used
        ''' without regard to Options.UseFont.
        ''' </summary>
        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            MyBase.OnPaint(e)
            Dim CaptionFont As Font = If(AppearanceCaption.Font, Font)
            Dim TextFont As Font = If(AppearanceDescription.Font, Font)
            e.Graphics.DrawString(mCaption, CaptionFont, Brushes.Black, 0, 0)
            e.Graphics.DrawString(Text, TextFont, Brushes.Black, 0, CaptionFont.GetHeight() + CaptionToDescriptionDistance)
        End Sub
    End Class
End Namespace
