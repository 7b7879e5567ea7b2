Imports System.Drawing.Drawing2D

Namespace ZaldeTec.Controls
    ''' <summary>
    ''' Paints a control's background as a vertical gradient from its BackColor to BackColor2.
    ''' </summary>
    Friend Module Gradient
        Public Sub Paint(ByVal Target As Control, ByVal BackColor2 As Color, ByVal e As PaintEventArgs)
            ' Returns early when the client area has zero width or height, as when a form is
            ' minimized, because LinearGradientBrush throws on such a rectangle.
            If Target.ClientRectangle.Width <= 0 Or Target.ClientRectangle.Height <= 0 Then Return
            ' In vertical mode the top edge takes the control's BackColor and the bottom edge
            ' BackColor2, blending between them.
            Using Brush As New LinearGradientBrush(Target.ClientRectangle, Target.BackColor, BackColor2, LinearGradientMode.Vertical)
                e.Graphics.FillRectangle(Brush, Target.ClientRectangle)
            End Using
        End Sub
    End Module

    ''' <summary>
    ''' A form whose whole background is the gradient, from BackColor down to BackColor2.
    ''' </summary>
    Public Class TNForm
        Inherits Form

        Private _BackColor2 As Color = Color.White

        Public Property BackColor2() As Color
            Get
                Return _BackColor2
            End Get
            Set(ByVal Value As Color)
                _BackColor2 = Value
                ' Repaints at once so that a new bottom colour shows without waiting for another
                ' paint.
                Invalidate()
            End Set
        End Property

        Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
            ' The base method is not called, so the plain BackColor fill and any BackgroundImage
            ' are replaced by the gradient.
            Gradient.Paint(Me, _BackColor2, e)
        End Sub

        Protected Overrides Sub OnResize(ByVal e As EventArgs)
            MyBase.OnResize(e)
            ' The gradient spans the whole client area, so a resize changes every row and the
            ' whole form must be repainted, not only the newly exposed strip.
            Invalidate()
        End Sub
    End Class

    Public Class TNLabel
        Inherits Label

        Public Enum LabelJustification
            ljLeft
            Center
        End Enum

        Private _BackColor2 As Color = Color.White
        Private _Justification As LabelJustification = LabelJustification.ljLeft

        Public Property BackColor2() As Color
            Get
                Return _BackColor2
            End Get
            Set(ByVal Value As Color)
                _BackColor2 = Value
                Invalidate()
            End Set
        End Property

        Public Property Justification() As LabelJustification
            Get
                Return _Justification
            End Get
            Set(ByVal Value As LabelJustification)
                _Justification = Value
                ' Center maps to TopCenter and every other value to TopLeft; setting TextAlign
                ' directly later is not reflected back in Justification.
                TextAlign = IIf(Value = LabelJustification.Center, ContentAlignment.TopCenter, ContentAlignment.TopLeft)
            End Set
        End Property

        Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
            Gradient.Paint(Me, _BackColor2, e)
        End Sub
    End Class

    Public Class TNTextbox
        Inherits TextBox
    End Class
End Namespace
