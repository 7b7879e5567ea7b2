Imports ZaldeTecControls.ZaldeTec.Controls

Partial Public Class MsgBox

    Partial Private Class MsgBoxForm
        Inherits TNForm

#Region " Me.Dispose "

        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If Not (components Is Nothing) Then components.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub
#End Region

#Region " Windows Form Designer "

        Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
        Friend WithEvents Label1 As System.Windows.Forms.Label
        Friend WithEvents ImageListIcon As System.Windows.Forms.ImageList
        Friend WithEvents ImageListButton As System.Windows.Forms.ImageList
        Friend WithEvents btn2 As NineRays.Windows.Forms.Magnetic.Shape3DButton
        Friend WithEvents btn1 As NineRays.Windows.Forms.Magnetic.Shape3DButton
        Friend WithEvents btn3 As NineRays.Windows.Forms.Magnetic.Shape3DButton

        Private components As System.ComponentModel.IContainer
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
            Me.components = New System.ComponentModel.Container
            Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(MsgBox))
            Me.PictureBox1 = New System.Windows.Forms.PictureBox
            Me.btn2 = New NineRays.Windows.Forms.Magnetic.Shape3DButton
            Me.btn1 = New NineRays.Windows.Forms.Magnetic.Shape3DButton
            Me.Label1 = New System.Windows.Forms.Label
            Me.ImageListIcon = New System.Windows.Forms.ImageList(Me.components)
            Me.btn3 = New NineRays.Windows.Forms.Magnetic.Shape3DButton
            Me.ImageListButton = New System.Windows.Forms.ImageList(Me.components)
            Me.SuspendLayout()
            '
            'PictureBox1
            '
            Me.PictureBox1.BackColor = System.Drawing.Color.Transparent
            Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
            Me.PictureBox1.Location = New System.Drawing.Point(16, 16)
            Me.PictureBox1.Name = "PictureBox1"
            Me.PictureBox1.Size = New System.Drawing.Size(32, 32)
            Me.PictureBox1.TabIndex = 0
            Me.PictureBox1.TabStop = False
            '
            'btn2
            '
            Me.btn2.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.btn2.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
            Me.btn2.BorderColor = System.Drawing.Color.DarkKhaki
            Me.btn2.BorderHighlightColor = System.Drawing.Color.DarkKhaki
            Me.btn2.BorderWidth = 4
            Me.btn2.Cursor = System.Windows.Forms.Cursors.Hand
            Me.btn2.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.btn2.FaceColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
            Me.btn2.FlatStyle = NineRays.Windows.Forms.Magnetic.FlatStyle3D.Flat
            Me.btn2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.btn2.ForeColor = System.Drawing.Color.Black
            Me.btn2.HighlightColor = System.Drawing.Color.Beige
            Me.btn2.Image = CType(resources.GetObject("btn2.Image"), System.Drawing.Image)
            Me.btn2.Location = New System.Drawing.Point(408, 56)
            Me.btn2.Name = "btn2"
            Me.btn2.PressedColor = System.Drawing.Color.DarkKhaki
            Me.btn2.Shape = NineRays.Windows.Forms.Magnetic.ShapeKinds.Rectangle
            Me.btn2.Size = New System.Drawing.Size(96, 32)
            Me.btn2.TabIndex = 7
            Me.btn2.TabStop = False
            Me.btn2.Text = "Cancel"
            Me.btn2.Text3D = New NineRays.Windows.Forms.Magnetic.Text3D(False, True, System.Drawing.SystemColors.ControlDark, System.Drawing.Color.White)
            '
            'btn1
            '
            Me.btn1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.btn1.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
            Me.btn1.BorderColor = System.Drawing.Color.DarkKhaki
            Me.btn1.BorderHighlightColor = System.Drawing.Color.DarkKhaki
            Me.btn1.BorderWidth = 4
            Me.btn1.Cursor = System.Windows.Forms.Cursors.Hand
            Me.btn1.FaceColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
            Me.btn1.FlatStyle = NineRays.Windows.Forms.Magnetic.FlatStyle3D.Flat
            Me.btn1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.btn1.ForeColor = System.Drawing.Color.Black
            Me.btn1.HighlightColor = System.Drawing.Color.Beige
            Me.btn1.Image = CType(resources.GetObject("btn1.Image"), System.Drawing.Image)
            Me.btn1.Location = New System.Drawing.Point(408, 12)
            Me.btn1.Name = "btn1"
            Me.btn1.PressedColor = System.Drawing.Color.DarkKhaki
            Me.btn1.Shape = NineRays.Windows.Forms.Magnetic.ShapeKinds.Rectangle
            Me.btn1.Size = New System.Drawing.Size(96, 32)
            Me.btn1.TabIndex = 6
            Me.btn1.TabStop = False
            Me.btn1.Text = "OK"
            Me.btn1.Text3D = New NineRays.Windows.Forms.Magnetic.Text3D(False, True, System.Drawing.SystemColors.ControlDark, System.Drawing.Color.White)
            '
            'Label1
            '
            Me.Label1.BackColor = System.Drawing.Color.Transparent
            Me.Label1.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
            Me.Label1.Location = New System.Drawing.Point(64, 16)
            Me.Label1.Name = "Label1"
            Me.Label1.Size = New System.Drawing.Size(328, 112)
            Me.Label1.TabIndex = 8
            Me.Label1.Text = "Label1 reg perg pero gpoer gpoe rgpoei prgoi erpogi epro gipeori pgeor gpoei rgpoei " & _
                "rgpoei ^rpgie rpoge ¸rpog eprug oerklg ndvdkrhjv oidnrou vhodirv ouhdroiy voirhu" & _
                "ovi  ewiyhg wejyh fwye fiyw eifu weifu wie fuiwue fiuwh eifu weifug wifueg wiu" & _
                "egf iwueg fiuw geifuiwue fiuweg fiweuf giwue fiuweg ifuw ieu fiuw eif wieuf iwue fiwue ifu wgiefu g" & _
                "iwueg fiuw iefug iwuegf iwueg fiuwgeifu gwieuf giwueg fiuwgeifuwgieufg iw"
            '
            'ImageListIcon
            '
            Me.ImageListIcon.ImageSize = New System.Drawing.Size(32, 32)
            Me.ImageListIcon.ImageStream = CType(resources.GetObject("ImageListIcon.ImageStream"), System.Windows.Forms.ImageListStreamer)
            Me.ImageListIcon.TransparentColor = System.Drawing.Color.Transparent
            '
            'btn3
            '
            Me.btn3.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.btn3.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
            Me.btn3.BorderColor = System.Drawing.Color.DarkKhaki
            Me.btn3.BorderHighlightColor = System.Drawing.Color.DarkKhaki
            Me.btn3.BorderWidth = 4
            Me.btn3.Cursor = System.Windows.Forms.Cursors.Hand
            Me.btn3.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.btn3.FaceColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
            Me.btn3.FlatStyle = NineRays.Windows.Forms.Magnetic.FlatStyle3D.Flat
            Me.btn3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.btn3.ForeColor = System.Drawing.Color.Black
            Me.btn3.HighlightColor = System.Drawing.Color.Beige
            Me.btn3.Image = CType(resources.GetObject("btn3.Image"), System.Drawing.Image)
            Me.btn3.Location = New System.Drawing.Point(408, 96)
            Me.btn3.Name = "btn3"
            Me.btn3.PressedColor = System.Drawing.Color.DarkKhaki
            Me.btn3.Shape = NineRays.Windows.Forms.Magnetic.ShapeKinds.Rectangle
            Me.btn3.Size = New System.Drawing.Size(96, 32)
            Me.btn3.TabIndex = 9
            Me.btn3.TabStop = False
            Me.btn3.Text = "Cancel"
            Me.btn3.Text3D = New NineRays.Windows.Forms.Magnetic.Text3D(False, True, System.Drawing.SystemColors.ControlDark, System.Drawing.Color.White)
            '
            'ImageListButton
            '
            Me.ImageListButton.ImageSize = New System.Drawing.Size(32, 32)
            Me.ImageListButton.ImageStream = CType(resources.GetObject("ImageListButton.ImageStream"), System.Windows.Forms.ImageListStreamer)
            Me.ImageListButton.TransparentColor = System.Drawing.Color.Transparent
            '
            'MsgBoxForm
            '
            Me.AcceptButton = Me.btn1
            Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
            Me.BackColor = System.Drawing.Color.Beige
            Me.BackColor2 = System.Drawing.Color.DarkKhaki
            Me.ClientSize = New System.Drawing.Size(514, 96)
            Me.ControlBox = False
            Me.Controls.Add(Me.btn3)
            Me.Controls.Add(Me.Label1)
            Me.Controls.Add(Me.btn2)
            Me.Controls.Add(Me.btn1)
            Me.Controls.Add(Me.PictureBox1)
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.Name = "MsgBox"
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
            Me.Text = "ePigeon Message Box"
            Me.TopMost = True
            Me.ResumeLayout(False)

        End Sub
#End Region

    End Class

End Class
