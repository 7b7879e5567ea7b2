Imports ZaldeTecControls.ZaldeTec.Controls
Imports ePigeonUtils
Imports TNValidator
Imports Microsoft.Win32
Imports VistaDB
Imports System.ServiceProcess

Partial Public Class ePigeonTool
    Inherits TNForm

    ''' <summary>
    ''' The key validator is initialized here, before the Load handler uses it to check the password
    ''' and before SaveProperty uses it to sign values.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        myValidator.Init()

    End Sub

    Dim myValidator As New TNValidators.KeyValidator
    Dim Config As New ServerConfig

    <STAThread()> Shared Sub Main()
        Application.Run(New ePigeonTool)
    End Sub

    ''' <summary>
    ''' Adds the entered user ID to the administrators table, or updates that user if already
    ''' present. It then records the ID in the registry and notifies the running service.
    ''' </summary>
    Private Sub btnAddAdministrator_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddAdministrator.Click
        Dim uID As String
        Dim UserInfos As New UserInfos
        Dim Pol As New Policies
        Dim MyDB As VistaDBDatabase
        Dim Admin As VistaDBTable

        uID = InputBox.Input("UserID to add as ePigeon Instant Messaging Administrator", UserInfos.UserID)

        ' An empty entry, or a cancelled prompt returning an empty string, adds nothing.
        If Len(uID) = 0 Then Exit Sub

        MyDB = New VistaDBDatabase(TNRegistry.ReadProperty("Server", "DBLocation", "") & "\ePigeonServer.vdb")
        MyDB.Connect()

        Admin = New VistaDBTable
        With Admin
            .Database = MyDB
            .TableName = "tblAdministrators"
            .Open()
            ' Single quotes are doubled so the ID stays one quoted literal in the find expression.
            ' On a match the table stays on the existing row, and the fields below overwrite it
            ' instead of adding a duplicate.
            If Not .Find("UserID:'" & uID.Replace("'", "''") & "'", "PrimaryKey") Then
                .Insert()
                .PutString("UserID", uID)
            End If
            .PutInt32("Authority", UserInfos.Authority.Administrator)
            .PutString("Code", TN.Security.Encryption.Encode(uID))
            .Post()
            .Close()
            MsgBox.Show("User " & uID & " added as ePigeon Administrator.", "New Administrator", MsgBoxIcon.InformationIcon, MsgBoxButtons.OK)
        End With
        MyDB.Close()
        ' The ID is written to the registry before the command is sent, so the service can read it
        ' whether it handles the command now or starts later.
        TNRegistry.SaveProperty("Server", "NewAdmin", uID)
        SendCommandToService(201)
    End Sub

    Private Sub btnConfigureServer_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnConfigureServer.Click
        Dim ConfigForm As New frmServerConfig

        AddHandler ConfigForm.ConfigUpdated, AddressOf ConfigUpdated
        ConfigForm.Show()
    End Sub
    Private Sub ConfigUpdated()
        SendCommandToService(203)
    End Sub

    Private Sub PoliciesUpdated(ByVal Pol As String)
        Dim P As New Policies(Pol)
        P.SaveProperties()
        P = Nothing
        SendCommandToService(202)
    End Sub
    ''' <summary>
    ''' Custom service commands must lie in the 128–255 range. Here 201 follows an administrator
    ''' change, 202 a policy change and 203 a configuration change.
    ''' </summary>
    Private Sub SendCommandToService(ByVal Command As Integer)
        Dim sc As ServiceController
        Try
            sc = New ServiceController("ePigeonServer")
            ' If the service isn't installed, reading Status throws, and the Catch below shows the
            ' same notice as the stopped case.
            If sc.Status = ServiceControllerStatus.Running Then
                sc.ExecuteCommand(Command)
            Else
                MsgBox.Show("The ePigeon Instant Messaging Server service may not be running.  " & _
                "Information has been saved and will be used by the server when it will start." _
                , "ePigeon Instant Messaging Server service not running", _
                MsgBoxIcon.InformationIcon, MsgBoxButtons.OK)
            End If
        Catch
            MsgBox.Show("The ePigeon Instant Messaging Server service may not be running.  " & _
                           "Information has been saved and will be used by the server when it will start." _
                           , "ePigeon Instant Messaging Server service not running", _
                           MsgBoxIcon.InformationIcon, MsgBoxButtons.OK)
        Finally
            ' If the constructor threw, sc is Nothing. This inner Try swallows the resulting
            ' exception from Close.
            Try
                sc.Close()
            Catch
            End Try
        End Try
    End Sub

    Private Sub ePigeonTool_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim Pass As String
        Dim Reference As String = "noegiPe"

        Pass = ReadProperty("Password", "")

        Dim InputPass As String = InputBox.AskPassword("Please enter the password:")

        ' With no stored signature, the input is compared to a fixed reference string. Otherwise
        ' it is validated, prefixed with the property name, against the signature that
        ' SaveProperty stored.
        If Pass.Length = 0 Then
            If InputPass <> Reference Then
                MsgBox.Show("ERR 01 - Wrong password", "ePigeonTool", MsgBoxIcon.ErrorIcon, MsgBoxButtons.OK)
                Application.Exit()
            End If
        Else
            If Not myValidator.Validate("Password" & InputPass, Pass) Then
                MsgBox.Show("ERR 02 - Wrong password", "ePigeonTool", MsgBoxIcon.ErrorIcon, MsgBoxButtons.OK)
                Application.Exit()
            End If
        End If

        btnConfigureServer.Enabled = True
        btnAddAdministrator.Enabled = True

    End Sub

    Private Sub btnChangePassword_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnChangePassword.Click
        Dim Pass1 As String
        Dim Pass2 As String

        Pass1 = InputBox.AskPassword("Enter the new password")
        ' An empty first entry cancels. If the two entries differ, nothing is saved and no message
        ' is shown.
        If Pass1.Length = 0 Then Exit Sub
        Pass2 = InputBox.AskPassword("Enter the new password again")
        If Pass1 = Pass2 Then
            If SaveProperty("Password", Pass1) Then
                MsgBox.Show("New password has been saved.", "ePigeon Tool Password", MsgBoxIcon.InformationIcon, MsgBoxButtons.OK)
            End If
        Else
            Exit Sub
        End If
    End Sub
    ''' <summary>
    ''' Only a signature of name plus value is stored, never the value itself. There is no Catch, so
    ''' registry errors reach the caller. True is returned only after the write succeeds.
    ''' </summary>
    Private Function SaveProperty(ByRef propName As String, ByRef propValue As String) As Boolean
        Dim Reg As RegistryKey
        Try
            Reg = Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Software\ZaldeTec Inc.\ePigeon\Server\Tool\" & propName)
            Reg.SetValue("Signature", myValidator.Sign(propName & propValue))
            SaveProperty = True
        Finally
            ' Reg is still Nothing if CreateSubKey threw.
            If Not Reg Is Nothing Then Reg.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns the stored signature, not a plain value. OpenSubKey returns Nothing for a missing
    ''' key, so GetValue throws and the Catch returns defaultValue. The Load handler relies on this
    ''' to treat an unset password as empty.
    ''' </summary>
    Private Function ReadProperty(ByRef propName As String, ByVal defaultValue As String) As String
        Dim Reg As RegistryKey
        Try

            Reg = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\ZaldeTec Inc.\ePigeon\Server\Tool\" & propName, False)
            Return Reg.GetValue("Signature", defaultValue)
        Catch
            Return defaultValue
        Finally
            If Not Reg Is Nothing Then Reg.Close()
        End Try
    End Function
    Private Sub btnChangePolicies_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnChangePolicies.Click
        Dim PoliciesForm As New frmPolicies
        AddHandler PoliciesForm.PoliciesUpdated, AddressOf PoliciesUpdated
        PoliciesForm.Show()

    End Sub
End Class
