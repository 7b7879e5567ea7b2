Imports ZaldeTecControls.ZaldeTec.Controls
Imports ePigeonUtils

''' <summary>
''' Edits the global policies read from the registry; OK hands them on through PoliciesUpdated.
''' </summary>
Public Class frmPolicies
    Inherits TNForm

    ''' <summary>
    ''' Pol carries the text that the edited Policies object returns from ToString.
    ''' </summary>
    Public Event PoliciesUpdated(ByVal Pol As String)

    Friend WithEvents Grid As New PropertyGrid
    Friend WithEvents btnOK As New DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnCancel As New DevExpress.XtraEditors.SimpleButton

    Public Sub New()
        MyBase.New()
        Text = "ePigeon Policies"
        BackColor = Color.Beige
        BackColor2 = Color.DarkKhaki
        ClientSize = New Size(400, 440)
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False
        MinimizeBox = False
        Grid.Name = "Grid"
        btnOK.Name = "btnOK"
        btnCancel.Name = "btnCancel"
        Grid.SetBounds(8, 8, 384, 376)
        ' The grid edits a fresh Policies object; nothing leaves it until OK raises
        ' PoliciesUpdated.
        Grid.SelectedObject = New Policies
        btnOK.SetBounds(192, 396, 96, 32)
        btnOK.Text = "OK"
        btnCancel.SetBounds(296, 396, 96, 32)
        btnCancel.Text = "Cancel"
        ' Enter presses OK and Esc presses Cancel.
        AcceptButton = btnOK
        CancelButton = btnCancel
        Controls.AddRange(New Control() {Grid, btnOK, btnCancel})
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        ' Raised before Close so handlers run while the dialog is still open; Cancel closes
        ' without raising it, which drops the edits.
        RaiseEvent PoliciesUpdated(Grid.SelectedObject.ToString)
        Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        Close()
    End Sub
End Class
