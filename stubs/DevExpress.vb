' Stand-in for DevExpress.XtraEditors (a third-party control library that can't be had here):
' SimpleButton is a plain Button.
Namespace DevExpress.XtraEditors
    Public Class SimpleButton
        Inherits System.Windows.Forms.Button
    End Class
End Namespace
