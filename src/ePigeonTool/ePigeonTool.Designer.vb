Partial Public Class ePigeonTool

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents btnAddAdministrator As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnChangePolicies As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnConfigureServer As DevExpress.XtraEditors.SimpleButton
    Friend WithEvents btnChangePassword As DevExpress.XtraEditors.SimpleButton
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(ePigeonTool))
        Me.btnAddAdministrator = New DevExpress.XtraEditors.SimpleButton
        Me.btnChangePolicies = New DevExpress.XtraEditors.SimpleButton
        Me.btnConfigureServer = New DevExpress.XtraEditors.SimpleButton
        Me.btnChangePassword = New DevExpress.XtraEditors.SimpleButton
        Me.SuspendLayout()
        '
        'btnAddAdministrator
        '
        Me.btnAddAdministrator.Image = CType(resources.GetObject("btnAddAdministrator.Image"), System.Drawing.Image)
        Me.btnAddAdministrator.Location = New System.Drawing.Point(40, 16)
        Me.btnAddAdministrator.Name = "btnAddAdministrator"
        Me.btnAddAdministrator.Size = New System.Drawing.Size(216, 40)
        Me.btnAddAdministrator.TabIndex = 16
        Me.btnAddAdministrator.Text = "Add an administrator"
        '
        'btnChangePolicies
        '
        Me.btnChangePolicies.Image = CType(resources.GetObject("btnChangePolicies.Image"), System.Drawing.Image)
        Me.btnChangePolicies.Location = New System.Drawing.Point(40, 64)
        Me.btnChangePolicies.Name = "btnChangePolicies"
        Me.btnChangePolicies.Size = New System.Drawing.Size(216, 40)
        Me.btnChangePolicies.TabIndex = 17
        Me.btnChangePolicies.Text = "Change policies"
        '
        'btnConfigureServer
        '
        Me.btnConfigureServer.Image = CType(resources.GetObject("btnConfigureServer.Image"), System.Drawing.Image)
        Me.btnConfigureServer.Location = New System.Drawing.Point(40, 112)
        Me.btnConfigureServer.Name = "btnConfigureServer"
        Me.btnConfigureServer.Size = New System.Drawing.Size(216, 40)
        Me.btnConfigureServer.TabIndex = 18
        Me.btnConfigureServer.Text = "Configure the ePigeon Server"
        '
        'btnChangePassword
        '
        Me.btnChangePassword.Image = CType(resources.GetObject("btnChangePassword.Image"), System.Drawing.Image)
        Me.btnChangePassword.Location = New System.Drawing.Point(40, 160)
        Me.btnChangePassword.Name = "btnChangePassword"
        Me.btnChangePassword.Size = New System.Drawing.Size(216, 40)
        Me.btnChangePassword.TabIndex = 19
        Me.btnChangePassword.Text = "Change the Tool password"
        '
        'ePigeonTool
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.Beige
        Me.BackColor2 = System.Drawing.Color.DarkKhaki
        Me.ClientSize = New System.Drawing.Size(290, 224)
        Me.Controls.Add(Me.btnChangePassword)
        Me.Controls.Add(Me.btnConfigureServer)
        Me.Controls.Add(Me.btnChangePolicies)
        Me.Controls.Add(Me.btnAddAdministrator)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ePigeonTool"
        Me.Text = "ePigeon Server Configuration Tool"
        Me.ResumeLayout(False)

    End Sub

End Class
