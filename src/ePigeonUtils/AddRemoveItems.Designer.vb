Imports ZaldeTecControls.ZaldeTec.Controls

Partial Public Class AddRemoveItems
    Partial Private Class AddRemoveForm
        Inherits TNForm

        Friend WithEvents btnCancel As NineRays.Windows.Forms.Magnetic.Shape3DButton
        Friend WithEvents btnOK As NineRays.Windows.Forms.Magnetic.Shape3DButton
        Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
        Friend WithEvents ImageListLarge As System.Windows.Forms.ImageList
        Friend WithEvents lstAvailable As System.Windows.Forms.ListBox
        Friend WithEvents btnAdd As NineRays.Windows.Forms.Magnetic.Shape3DButton
        Friend WithEvents btnRemove As NineRays.Windows.Forms.Magnetic.Shape3DButton
        Friend WithEvents lstSelected As System.Windows.Forms.ListBox
        Friend WithEvents lblAvailable As TNLabel
        Friend WithEvents lblSelected As TNLabel
        Friend WithEvents txtTyping As System.Windows.Forms.TextBox

#Region "Code généré par le Concepteur Windows Form "

        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                    GC.Collect()
                End If
            End If
            MyBase.Dispose(disposing)
        End Sub

        Private components As System.ComponentModel.IContainer

        'REMARQUE : la procédure suivante est requise par le Concepteur Windows Form
        'Peut être modifiée à l'aide du Concepteur Windows Form. 
        'Ne pas la modifier à l'aide de l'éditeur de code.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
            Me.components = New System.ComponentModel.Container()
            Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(AddRemoveItems))
            Me.btnCancel = New NineRays.Windows.Forms.Magnetic.Shape3DButton()
            Me.btnOK = New NineRays.Windows.Forms.Magnetic.Shape3DButton()
            Me.PictureBox1 = New System.Windows.Forms.PictureBox()
            Me.ImageListLarge = New System.Windows.Forms.ImageList(Me.components)
            Me.lstAvailable = New System.Windows.Forms.ListBox()
            Me.btnAdd = New NineRays.Windows.Forms.Magnetic.Shape3DButton()
            Me.btnRemove = New NineRays.Windows.Forms.Magnetic.Shape3DButton()
            Me.lstSelected = New System.Windows.Forms.ListBox()
            Me.lblAvailable = New TNLabel()
            Me.lblSelected = New TNLabel()
            Me.txtTyping = New System.Windows.Forms.TextBox()
            Me.SuspendLayout()
            '
            'btnCancel
            '
            Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.btnCancel.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
            Me.btnCancel.BorderColor = System.Drawing.Color.DarkKhaki
            Me.btnCancel.BorderHighlightColor = System.Drawing.Color.DarkKhaki
            Me.btnCancel.BorderWidth = 4
            Me.btnCancel.Cursor = System.Windows.Forms.Cursors.Hand
            Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.btnCancel.FaceColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
            Me.btnCancel.FlatStyle = NineRays.Windows.Forms.Magnetic.FlatStyle3D.Popup
            Me.btnCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.btnCancel.ForeColor = System.Drawing.Color.Black
            Me.btnCancel.HighlightColor = System.Drawing.Color.Beige
            Me.btnCancel.Image = CType(resources.GetObject("btnCancel.Image"), System.Drawing.Image)
            Me.btnCancel.Location = New System.Drawing.Point(408, 72)
            Me.btnCancel.Name = "btnCancel"
            Me.btnCancel.PressedColor = System.Drawing.Color.DarkKhaki
            Me.btnCancel.Shape = NineRays.Windows.Forms.Magnetic.ShapeKinds.Rectangle
            Me.btnCancel.Size = New System.Drawing.Size(96, 32)
            Me.btnCancel.TabIndex = 7
            Me.btnCancel.TabStop = False
            Me.btnCancel.Text = "Cancel"
            Me.btnCancel.Text3D = New NineRays.Windows.Forms.Magnetic.Text3D(False, True, System.Drawing.SystemColors.ControlDark, System.Drawing.Color.White)
            '
            'btnOK
            '
            Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.btnOK.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
            Me.btnOK.BorderColor = System.Drawing.Color.DarkKhaki
            Me.btnOK.BorderHighlightColor = System.Drawing.Color.DarkKhaki
            Me.btnOK.BorderWidth = 4
            Me.btnOK.Cursor = System.Windows.Forms.Cursors.Hand
            Me.btnOK.FaceColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
            Me.btnOK.FlatStyle = NineRays.Windows.Forms.Magnetic.FlatStyle3D.Popup
            Me.btnOK.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.btnOK.ForeColor = System.Drawing.Color.Black
            Me.btnOK.HighlightColor = System.Drawing.Color.Beige
            Me.btnOK.Image = CType(resources.GetObject("btnOK.Image"), System.Drawing.Image)
            Me.btnOK.Location = New System.Drawing.Point(408, 24)
            Me.btnOK.Name = "btnOK"
            Me.btnOK.PressedColor = System.Drawing.Color.DarkKhaki
            Me.btnOK.Shape = NineRays.Windows.Forms.Magnetic.ShapeKinds.Rectangle
            Me.btnOK.Size = New System.Drawing.Size(96, 32)
            Me.btnOK.TabIndex = 6
            Me.btnOK.TabStop = False
            Me.btnOK.Text = "OK"
            Me.btnOK.Text3D = New NineRays.Windows.Forms.Magnetic.Text3D(False, True, System.Drawing.SystemColors.ControlDark, System.Drawing.Color.White)
            '
            'PictureBox1
            '
            Me.PictureBox1.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
            Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
            Me.PictureBox1.Location = New System.Drawing.Point(8, 32)
            Me.PictureBox1.Name = "PictureBox1"
            Me.PictureBox1.Size = New System.Drawing.Size(32, 32)
            Me.PictureBox1.TabIndex = 8
            Me.PictureBox1.TabStop = False
            '
            'ImageListLarge
            '
            Me.ImageListLarge.ImageSize = New System.Drawing.Size(32, 32)
            Me.ImageListLarge.ImageStream = CType(resources.GetObject("ImageListLarge.ImageStream"), System.Windows.Forms.ImageListStreamer)
            Me.ImageListLarge.TransparentColor = System.Drawing.Color.Transparent
            '
            'lstAvailable
            '
            Me.lstAvailable.BackColor = System.Drawing.Color.Beige
            Me.lstAvailable.BorderStyle = System.Windows.Forms.BorderStyle.None
            Me.lstAvailable.Location = New System.Drawing.Point(56, 64)
            Me.lstAvailable.Name = "lstAvailable"
            Me.lstAvailable.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
            Me.lstAvailable.Size = New System.Drawing.Size(136, 208)
            Me.lstAvailable.Sorted = True
            Me.lstAvailable.TabIndex = 9
            '
            'btnAdd
            '
            Me.btnAdd.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.btnAdd.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
            Me.btnAdd.BorderColor = System.Drawing.Color.DarkKhaki
            Me.btnAdd.BorderHighlightColor = System.Drawing.Color.DarkKhaki
            Me.btnAdd.BorderWidth = 4
            Me.btnAdd.Cursor = System.Windows.Forms.Cursors.Hand
            Me.btnAdd.DialogResult = System.Windows.Forms.DialogResult.None
            Me.btnAdd.FaceColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
            Me.btnAdd.FlatStyle = NineRays.Windows.Forms.Magnetic.FlatStyle3D.Popup
            Me.btnAdd.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.btnAdd.ForeColor = System.Drawing.Color.Black
            Me.btnAdd.HighlightColor = System.Drawing.Color.Beige
            Me.btnAdd.Image = CType(resources.GetObject("btnAdd.Image"), System.Drawing.Image)
            Me.btnAdd.Location = New System.Drawing.Point(200, 64)
            Me.btnAdd.Name = "btnAdd"
            Me.btnAdd.PressedColor = System.Drawing.Color.DarkKhaki
            Me.btnAdd.Shape = NineRays.Windows.Forms.Magnetic.ShapeKinds.Rectangle
            Me.btnAdd.Size = New System.Drawing.Size(40, 32)
            Me.btnAdd.TabIndex = 10
            Me.btnAdd.TabStop = False
            Me.btnAdd.Text3D = New NineRays.Windows.Forms.Magnetic.Text3D(False, True, System.Drawing.SystemColors.ControlDark, System.Drawing.Color.White)
            '
            'btnRemove
            '
            Me.btnRemove.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.btnRemove.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
            Me.btnRemove.BorderColor = System.Drawing.Color.DarkKhaki
            Me.btnRemove.BorderHighlightColor = System.Drawing.Color.DarkKhaki
            Me.btnRemove.BorderWidth = 4
            Me.btnRemove.Cursor = System.Windows.Forms.Cursors.Hand
            Me.btnRemove.DialogResult = System.Windows.Forms.DialogResult.None
            Me.btnRemove.FaceColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
            Me.btnRemove.FlatStyle = NineRays.Windows.Forms.Magnetic.FlatStyle3D.Popup
            Me.btnRemove.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.btnRemove.ForeColor = System.Drawing.Color.Black
            Me.btnRemove.HighlightColor = System.Drawing.Color.Beige
            Me.btnRemove.Image = CType(resources.GetObject("btnRemove.Image"), System.Drawing.Image)
            Me.btnRemove.Location = New System.Drawing.Point(200, 160)
            Me.btnRemove.Name = "btnRemove"
            Me.btnRemove.PressedColor = System.Drawing.Color.DarkKhaki
            Me.btnRemove.Shape = NineRays.Windows.Forms.Magnetic.ShapeKinds.Rectangle
            Me.btnRemove.Size = New System.Drawing.Size(40, 32)
            Me.btnRemove.TabIndex = 11
            Me.btnRemove.TabStop = False
            Me.btnRemove.Text3D = New NineRays.Windows.Forms.Magnetic.Text3D(False, True, System.Drawing.SystemColors.ControlDark, System.Drawing.Color.White)
            '
            'lstSelected
            '
            Me.lstSelected.BackColor = System.Drawing.Color.Beige
            Me.lstSelected.BorderStyle = System.Windows.Forms.BorderStyle.None
            Me.lstSelected.Location = New System.Drawing.Point(248, 40)
            Me.lstSelected.Name = "lstSelected"
            Me.lstSelected.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
            Me.lstSelected.Size = New System.Drawing.Size(136, 234)
            Me.lstSelected.Sorted = True
            Me.lstSelected.TabIndex = 12
            '
            'lblAvailable
            '
            Me.lblAvailable.BackColor = System.Drawing.Color.DarkKhaki
            Me.lblAvailable.BackColor2 = System.Drawing.Color.Beige
            Me.lblAvailable.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.lblAvailable.ForeColor = System.Drawing.Color.White
            Me.lblAvailable.Justification = ZaldeTecControls.ZaldeTec.Controls.TNLabel.LabelJustification.Center
            Me.lblAvailable.Location = New System.Drawing.Point(48, 16)
            Me.lblAvailable.Name = "lblAvailable"
            Me.lblAvailable.Size = New System.Drawing.Size(152, 264)
            Me.lblAvailable.TabIndex = 13
            Me.lblAvailable.Text = "Available:"
            '
            'lblSelected
            '
            Me.lblSelected.BackColor = System.Drawing.Color.DarkKhaki
            Me.lblSelected.BackColor2 = System.Drawing.Color.Beige
            Me.lblSelected.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.lblSelected.ForeColor = System.Drawing.Color.White
            Me.lblSelected.Justification = ZaldeTecControls.ZaldeTec.Controls.TNLabel.LabelJustification.Center
            Me.lblSelected.Location = New System.Drawing.Point(240, 16)
            Me.lblSelected.Name = "lblSelected"
            Me.lblSelected.Size = New System.Drawing.Size(152, 264)
            Me.lblSelected.TabIndex = 14
            Me.lblSelected.Text = "Selected:"
            '
            'txtTyping
            '
            Me.txtTyping.AutoSize = False
            Me.txtTyping.BackColor = System.Drawing.Color.White
            Me.txtTyping.BorderStyle = System.Windows.Forms.BorderStyle.None
            Me.txtTyping.ForeColor = System.Drawing.Color.Black
            Me.txtTyping.Location = New System.Drawing.Point(56, 40)
            Me.txtTyping.MaxLength = 80
            Me.txtTyping.Name = "txtTyping"
            Me.txtTyping.Size = New System.Drawing.Size(136, 20)
            Me.txtTyping.TabIndex = 15
            Me.txtTyping.Text = ""
            Me.txtTyping.WordWrap = False
            '
            'AddRemoveItems
            '
            Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
            Me.BackColor = System.Drawing.Color.Beige
            Me.BackColor2 = System.Drawing.Color.DarkKhaki
            Me.CancelButton = Me.btnCancel
            Me.ClientSize = New System.Drawing.Size(514, 294)
            Me.Controls.Add(Me.txtTyping)
            Me.Controls.Add(Me.lstSelected)
            Me.Controls.Add(Me.btnRemove)
            Me.Controls.Add(Me.btnAdd)
            Me.Controls.Add(Me.lstAvailable)
            Me.Controls.Add(Me.PictureBox1)
            Me.Controls.Add(Me.btnCancel)
            Me.Controls.Add(Me.btnOK)
            Me.Controls.Add(Me.lblSelected)
            Me.Controls.Add(Me.lblAvailable)
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
            Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.Name = "AddRemoveItems"
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
            Me.Text = "AddRemoveItems"
            Me.ResumeLayout(False)

        End Sub

#End Region

    End Class
End Class
