Imports ZaldeTecControls.ZaldeTec.Controls
Imports ePigeonUtils

''' <summary>
''' Edits the server configuration read from Server.xml; OK saves it and raises ConfigUpdated.
''' </summary>
Public Class frmServerConfig
    Inherits TNForm

    ''' <summary>
    ''' Carries no data; listeners learn of the change only by reading the saved configuration
    ''' again.
    ''' </summary>
    Public Event ConfigUpdated()

    Friend WithEvents Grid As New PropertyGrid
    Friend WithEvents btnOK As New DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnCancel As New DevExpress.XtraEditors.SimpleButton

    Public Sub New()
        MyBase.New()
        Text = "ePigeon Server Configuration"
        BackColor = Color.Beige
        BackColor2 = Color.DarkKhaki
        ClientSize = New Size(400, 340)
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False
        MinimizeBox = False
        Grid.Name = "Grid"
        btnOK.Name = "btnOK"
        btnCancel.Name = "btnCancel"
        Grid.SetBounds(8, 8, 384, 276)
        ' The cast in btnOK_Click relies on the grid still holding this ServerConfig object.
        Grid.SelectedObject = New ServerConfig
        btnOK.SetBounds(192, 296, 96, 32)
        btnOK.Text = "OK"
        btnCancel.SetBounds(296, 296, 96, 32)
        btnCancel.Text = "Cancel"
        AcceptButton = btnOK
        CancelButton = btnCancel
        Controls.AddRange(New Control() {Grid, btnOK, btnCancel})
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        ' Saves before raising the event so handlers see the new configuration; if SaveConfig
        ' throws, no event is raised and the form stays open.
        CType(Grid.SelectedObject, ServerConfig).SaveConfig()
        RaiseEvent ConfigUpdated()
        Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        ' Nothing has been saved, so closing here discards every edit made in the grid.
        Close()
    End Sub
End Class
