' Stand-in for NineRays.Windows.Forms.Magnetic (a third-party button library that can't be had
' here): a plain Button that carries the properties the designers set. The dialogs close
' themselves from their Click handlers, so the DialogResult a designer sets is kept, not acted on.
Namespace NineRays.Windows.Forms.Magnetic
    Public Enum FlatStyle3D
        Flat
        Popup
    End Enum

    Public Enum ShapeKinds
        Rectangle
        RoundRectangle
    End Enum

    Public Class Text3D
        Public Raised As Boolean
        Public Sunken As Boolean
        Public ShadowColor As System.Drawing.Color
        Public HighlightColor As System.Drawing.Color

        Public Sub New(ByVal Raised As Boolean, ByVal Sunken As Boolean, ByVal ShadowColor As System.Drawing.Color, ByVal HighlightColor As System.Drawing.Color)
            Me.Raised = Raised
            Me.Sunken = Sunken
            Me.ShadowColor = ShadowColor
            Me.HighlightColor = HighlightColor
        End Sub
    End Class

    Public Class Shape3DButton
        Inherits System.Windows.Forms.Button

        Public Property BorderColor As System.Drawing.Color
        Public Property BorderHighlightColor As System.Drawing.Color
        Public Property BorderWidth As Integer
        Public Shadows Property DialogResult As System.Windows.Forms.DialogResult
        Public Property FaceColor As System.Drawing.Color
        Public Shadows Property FlatStyle As FlatStyle3D
        Public Property HighlightColor As System.Drawing.Color
        Public Property PressedColor As System.Drawing.Color
        Public Property Shape As ShapeKinds
        Public Property Text3D As Text3D

        Public Sub New()
            TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        End Sub
    End Class
End Namespace
