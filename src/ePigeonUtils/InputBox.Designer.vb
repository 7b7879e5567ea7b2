Imports ZaldeTecControls.ZaldeTec.Controls

Partial Public Class InputBox
    Partial Private Class InputBoxForm

        'Form overrides dispose to clean up the component list.
        Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then
                If Not components Is Nothing Then
                    components.Dispose()
                End If
            End If
            MyBase.Dispose(disposing)
        End Sub

        'Required by the Windows Form Designer
        Private components As System.ComponentModel.IContainer

        Friend WithEvents btnCancel As NineRays.Windows.Forms.Magnetic.Shape3DButton
        Friend WithEvents btnOK As NineRays.Windows.Forms.Magnetic.Shape3DButton
        Friend WithEvents txtInput As TNTextbox
        Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
        Friend WithEvents lblQuestion As TNLabel
        'NOTE: The following procedure is required by the Windows Form Designer
        'It can be modified using the Windows Form Designer.  
        'Do not modify it using the code editor.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
            Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(InputBox))
            Me.btnCancel = New NineRays.Windows.Forms.Magnetic.Shape3DButton
            Me.btnOK = New NineRays.Windows.Forms.Magnetic.Shape3DButton
            Me.lblQuestion = New ZaldeTecControls.ZaldeTec.Controls.TNLabel
            Me.txtInput = New ZaldeTecControls.ZaldeTec.Controls.TNTextbox
            Me.PictureBox1 = New System.Windows.Forms.PictureBox
            Me.SuspendLayout()
            '
            'btnCancel
            '
            Me.btnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.btnCancel.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
            Me.btnCancel.BorderColor = System.Drawing.Color.DarkKhaki
            Me.btnCancel.BorderHighlightColor = System.Drawing.Color.DarkKhaki
            Me.btnCancel.BorderWidth = 4
            Me.btnCancel.Cursor = System.Windows.Forms.Cursors.Hand
            Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
            Me.btnCancel.FaceColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
            Me.btnCancel.FlatStyle = NineRays.Windows.Forms.Magnetic.FlatStyle3D.Flat
            Me.btnCancel.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.btnCancel.ForeColor = System.Drawing.Color.Black
            Me.btnCancel.HighlightColor = System.Drawing.Color.Beige
            Me.btnCancel.Image = CType(resources.GetObject("btnCancel.Image"), System.Drawing.Image)
            Me.btnCancel.Location = New System.Drawing.Point(384, 64)
            Me.btnCancel.Name = "btnCancel"
            Me.btnCancel.PressedColor = System.Drawing.Color.DarkKhaki
            Me.btnCancel.Shape = NineRays.Windows.Forms.Magnetic.ShapeKinds.RoundRectangle
            Me.btnCancel.Size = New System.Drawing.Size(96, 32)
            Me.btnCancel.TabIndex = 7
            Me.btnCancel.TabStop = False
            Me.btnCancel.Text = "Cancel"
            Me.btnCancel.Text3D = New NineRays.Windows.Forms.Magnetic.Text3D(False, True, System.Drawing.SystemColors.ControlDark, System.Drawing.Color.White)
            '
            'btnOK
            '
            Me.btnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.btnOK.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
            Me.btnOK.BorderColor = System.Drawing.Color.DarkKhaki
            Me.btnOK.BorderHighlightColor = System.Drawing.Color.DarkKhaki
            Me.btnOK.BorderWidth = 4
            Me.btnOK.Cursor = System.Windows.Forms.Cursors.Hand
            Me.btnOK.FaceColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
            Me.btnOK.FlatStyle = NineRays.Windows.Forms.Magnetic.FlatStyle3D.Flat
            Me.btnOK.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.btnOK.ForeColor = System.Drawing.Color.Black
            Me.btnOK.HighlightColor = System.Drawing.Color.Beige
            Me.btnOK.Image = CType(resources.GetObject("btnOK.Image"), System.Drawing.Image)
            Me.btnOK.Location = New System.Drawing.Point(384, 16)
            Me.btnOK.Name = "btnOK"
            Me.btnOK.PressedColor = System.Drawing.Color.DarkKhaki
            Me.btnOK.Shape = NineRays.Windows.Forms.Magnetic.ShapeKinds.RoundRectangle
            Me.btnOK.Size = New System.Drawing.Size(96, 32)
            Me.btnOK.TabIndex = 6
            Me.btnOK.TabStop = False
            Me.btnOK.Text = "OK"
            Me.btnOK.Text3D = New NineRays.Windows.Forms.Magnetic.Text3D(False, True, System.Drawing.SystemColors.ControlDark, System.Drawing.Color.White)
            '
            'lblQuestion
            '
            Me.lblQuestion.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                        Or System.Windows.Forms.AnchorStyles.Left) _
                        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.lblQuestion.BackColor = System.Drawing.Color.DarkKhaki
            Me.lblQuestion.BackColor2 = System.Drawing.Color.Beige
            Me.lblQuestion.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.lblQuestion.ForeColor = System.Drawing.Color.Black
            Me.lblQuestion.Justification = ZaldeTecControls.ZaldeTec.Controls.TNLabel.LabelJustification.ljLeft
            Me.lblQuestion.Location = New System.Drawing.Point(56, 16)
            Me.lblQuestion.Name = "lblQuestion"
            Me.lblQuestion.Size = New System.Drawing.Size(312, 16)
            Me.lblQuestion.TabIndex = 8
            Me.lblQuestion.Text = "TnLabel1"
            '
            'txtInput
            '
            Me.txtInput.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                        Or System.Windows.Forms.AnchorStyles.Left) _
                        Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
            Me.txtInput.BackColor = System.Drawing.Color.Beige
            Me.txtInput.BorderStyle = System.Windows.Forms.BorderStyle.None
            Me.txtInput.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
            Me.txtInput.ForeColor = System.Drawing.SystemColors.ControlText
            Me.txtInput.Location = New System.Drawing.Point(56, 32)
            Me.txtInput.Multiline = True
            Me.txtInput.Name = "txtInput"
            Me.txtInput.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
            Me.txtInput.Size = New System.Drawing.Size(312, 72)
            Me.txtInput.TabIndex = 9
            Me.txtInput.Text = ""
            '
            'PictureBox1
            '
            Me.PictureBox1.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
            Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
            Me.PictureBox1.Location = New System.Drawing.Point(8, 24)
            Me.PictureBox1.Name = "PictureBox1"
            Me.PictureBox1.Size = New System.Drawing.Size(32, 32)
            Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
            Me.PictureBox1.TabIndex = 10
            Me.PictureBox1.TabStop = False
            '
            'InputBoxForm
            '
            Me.AcceptButton = Me.btnOK
            Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
            Me.BackColor = System.Drawing.Color.Beige
            Me.BackColor2 = System.Drawing.Color.DarkKhaki
            Me.CancelButton = Me.btnCancel
            Me.ClientSize = New System.Drawing.Size(490, 118)
            Me.ControlBox = False
            Me.Controls.Add(Me.PictureBox1)
            Me.Controls.Add(Me.txtInput)
            Me.Controls.Add(Me.lblQuestion)
            Me.Controls.Add(Me.btnCancel)
            Me.Controls.Add(Me.btnOK)
            Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
            Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.Name = "InputBox"
            Me.ShowInTaskbar = False
            Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
            Me.Text = "ePigeon System"
            Me.TopMost = True
            Me.ResumeLayout(False)

        End Sub

    End Class
End Class
