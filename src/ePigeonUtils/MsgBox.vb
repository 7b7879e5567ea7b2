' Shows a modal message box with a caller-chosen title, text, icon and button set, and returns the
' button that closed it. Show fills a new MsgBoxForm and resets the shared ButtonPressed, then
' blocks in ShowDialog. The form's one click handler copies the clicked button's Tag into that
' field and closes, so Show reads the answer after the form is disposed.
#Region " MsgBox Class "

Partial Public Class MsgBox
    ''' <summary>
    ''' Show starts it at CancelButton, the answer of a dialog closed from its title bar; the button
    ''' click handler sets it, and Show returns it once the dialog closes.
    ''' </summary>
    Shared ButtonPressed As MsgBoxButtonPressed

#Region " MsgBox.Show Function "

    Public Shared Function Show(ByVal Message As String, _
                    ByVal Title As String, _
                    ByVal Icon As MsgBoxIcon, _
                    ByVal Buttons As MsgBoxButtons) _
    As MsgBoxButtonPressed

        Dim MsgBoxFrm As New MsgBoxForm

        With MsgBoxFrm

            .Text = Title
            .Label1.Text = Message
            ' The Icon value is used by its number as the index into ImageListIcon.
            .PictureBox1.Image = .ImageListIcon.Images(Icon)

            ' Relies on the enum's numeric order: values below Yes_No get OK/Cancel, everything
            ' else Yes/No/Cancel.
            If Buttons < MsgBoxButtons.Yes_No Then
                .btn1.Text = "OK"
                .btn1.Image = .ImageListButton.Images(0)
                .btn1.Tag = MsgBoxButtonPressed.OKButton

                .btn2.Text = "Cancel"
                .btn2.Image = .ImageListButton.Images(1)
                .btn2.Tag = MsgBoxButtonPressed.CancelButton
            Else
                .btn1.Text = "Yes"
                .btn1.Image = .ImageListButton.Images(2)
                .btn1.Tag = MsgBoxButtonPressed.YesButton

                .btn2.Text = "No"
                .btn2.Image = .ImageListButton.Images(3)
                .btn2.Tag = MsgBoxButtonPressed.NoButton

                .btn3.Text = "Cancel"
                .btn3.Image = .ImageListButton.Images(1)
                .btn3.Tag = MsgBoxButtonPressed.CancelButton
            End If

            ' Only Yes_No_Cancel keeps the third button; every other choice hides it and cuts the
            ' constructor's height of 160 down to 120.
            If Buttons <> MsgBoxButtons.Yes_No_Cancel Then
                .btn3.Visible = False
                .Height = 120
            End If

            ' OK also hides btn2, leaving a single button.
            If Buttons = MsgBoxButtons.OK Then .btn2.Visible = False

            ' Reset on each call, so an answer left over from an earlier dialog is never returned.
            ButtonPressed = MsgBoxButtonPressed.CancelButton
            .ShowDialog()
            ' A form shown with ShowDialog is not disposed when it closes, so it is disposed here
            ' once the answer is in ButtonPressed.
            .Dispose()

        End With

        Return ButtonPressed
    End Function
#End Region

#Region " MsgBoxForm "

    Partial Private Class MsgBoxForm

#Region " Constructor "

        Sub New()
            InitializeComponent()
            ' 160 fits three buttons; Show shrinks it when btn3 is hidden.
            Me.Height = 160
        End Sub

#End Region

#Region " btn1_Click "

        Private Sub btn1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles btn1.Click, btn2.Click, btn3.Click
            ' All three buttons share this handler, and each one's Tag, set in Show, carries its
            ' answer.
            MsgBox.ButtonPressed = CType(CType(sender, NineRays.Windows.Forms.Magnetic.Shape3DButton).Tag, MsgBoxButtonPressed)
            Me.Close()
        End Sub

#End Region

    End Class

#End Region

End Class

#End Region
