Imports ZaldeTecControls.ZaldeTec.Controls

Partial Public Class InputBox
    Partial Private Class InputBoxForm
        Inherits TNForm

        ''' <summary>
        ''' A password box is single-line and hides Cancel, leaving OK as the only button.
        ''' </summary>
        Public Sub New(ByVal PasswordType As Boolean)
            MyBase.New()

            'This call is required by the Windows Form Designer.
            InitializeComponent()

            txtInput.Multiline = Not (PasswordType)
            btnCancel.Visible = Not (PasswordType)
        End Sub

        Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
            Me.Close()

            Me.Dispose()
        End Sub

        Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
            ' Only OK copies the text into Retour. Cancel closes with Retour still at the "" the
            ' caller set.
            Retour = txtInput.Text
            Me.Close()

            Me.Dispose()
        End Sub

    End Class

    ''' <summary>
    ''' Shared result slot for every dialog. Input and AskPassword clear it before ShowDialog, so a
    ''' cancelled dialog returns "".
    ''' </summary>
    Private Shared Retour As String

    Public Shared Function Input(ByVal Question As String) As String
        Return Input(Question, "")
    End Function

    Public Shared Function Input(ByVal Question As String, ByVal DefaultValue As String)
        Retour = ""
        Dim Box As New InputBoxForm(False)
        Box.lblQuestion.Text = Question
        Box.txtInput.Text = DefaultValue
        Box.ShowDialog()

        Return Retour
    End Function

    Public Shared Function AskPassword(ByVal Question As String) As String
        Retour = ""
        Dim Box As New InputBoxForm(True)
        Box.lblQuestion.Text = Question
        ' Unlike Input, AskPassword takes no default value, so the box always starts empty.
        Box.txtInput.Text = ""
        Box.ShowDialog()

        Return Retour
    End Function

End Class
