Imports System.Windows.Forms
Imports Microsoft.Win32
Imports ePigeonUtils
Imports Xunit

Public Class ToolTests
    Implements IDisposable

    Private Const NotRunning As String = "The ePigeon Instant Messaging Server service may not be running."

    ''' <summary>Each test starts and ends with no tool password stored.</summary>
    Public Sub New()
        ' Passing False makes DeleteSubKeyTree skip a missing key instead of throwing.
        Registry.LocalMachine.DeleteSubKeyTree("Software\ZaldeTec Inc.\ePigeon\Server\Tool", False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Registry.LocalMachine.DeleteSubKeyTree("Software\ZaldeTec Inc.\ePigeon\Server\Tool", False)
    End Sub

    ''' <summary>
    ''' Starts the tool as its Main does, on a thread of its own; the first step answers its password. Once every step has
    ''' run and no other window is left, the tool's window is closed.
    ''' </summary>
    Private Shared Sub RunTool(ByVal Password As String, ByVal ParamArray Steps As Action(Of Form)())
        ' The password dialog appears first, so its answer goes before the caller's steps.
        Dim All As New List(Of Action(Of Form)) From {Sub(F) Answer(F, Password)}
        All.AddRange(Steps)
        OnUIThread(Sub()
                       ' Exceptions in the tool's message loop then leave Application.Run and
                       ' reach the test, instead of opening a dialog.
                       Application.SetUnhandledExceptionMode(UnhandledExceptionMode.ThrowException)
                       Dim Tool As New ePigeonTool.ePigeonTool
                       Dim Stepper As Timer = WhenShown(All.ToArray)
                       ' Every 100 ms, once the stepper has stopped, the tool is closed if no
                       ' other visible form remains, so a message box still awaiting a step is
                       ' never closed under it.
                       Dim Closer As New Timer With {.Interval = 100}
                       AddHandler Closer.Tick, Sub()
                                                   If Stepper.Enabled Then Return
                                                   ' Application.Exit in the tool's Load can leave Mono's loop running with its
                                                   ' window gone and no way to post it a quit: end the loop from here.
                                                   If Tool.IsDisposed Then Throw New OperationCanceledException("The tool has ended.")
                                                   If Application.OpenForms.Cast(Of Form).Count(Function(F) F.Visible AndAlso Not F.IsDisposed) <= 1 Then Tool.Close()
                                               End Sub
                       Closer.Start()
                       Try
                           ' The exception thrown from the Closer tick ends Application.Run once
                           ' the tool has disposed itself, and catching it lets the test go on.
                           Application.Run(Tool)
                       Catch Ended As OperationCanceledException
                       End Try
                       Closer.Dispose()
                   End Sub)
    End Sub

    Private Shared Sub Answer(ByVal Dialog As Form, ByVal Text As String)
        ' Password and name dialogs both use a txtInput box and a btnOK button.
        Find(Of TextBox)(Dialog, "txtInput").Text = Text
        Click(Dialog, "btnOK")
    End Sub

    ''' <summary>A step that keeps a message box's text and presses its button.</summary>
    Private Shared Function Note(ByVal Texts As List(Of String)) As Action(Of Form)
        Return Sub(F)
                   ' A message box shows its text in Label1 and has one button, btn1.
                   Texts.Add(Find(Of Label)(F, "Label1").Text)
                   Click(F, "btn1")
               End Sub
    End Function

    ''' <summary>A step that presses a button of the tool's main window.</summary>
    Private Shared Function Press(ByVal Button As String) As Action(Of Form)
        Return Sub(F) Click(F, Button)
    End Function

    <Fact>
    Public Sub Start_AsksForThePassword()
        Dim Opened As Boolean = False
        ' With the default password the main window opens with the administrator button enabled. A
        ' wrong one yields only an error box, ERR 01 while no password is stored.
        RunTool("noegiPe", Sub(F)
                               Opened = Find(Of Button)(F, "btnAddAdministrator").Enabled
                           End Sub)
        Assert.True(Opened)
        Dim Texts As New List(Of String)
        RunTool("wrong", Note(Texts))
        Assert.Equal({"ERR 01 - Wrong password"}, Texts.ToArray)
    End Sub

    <Fact>
    Public Sub ChangePassword_TheNewOneOpensAndTheOldOneNoLonger()
        Dim Texts As New List(Of String)
        ' The change asks for the new password twice and then confirms. Afterwards the default
        ' password is refused with ERR 02.
        RunTool("noegiPe", Press("btnChangePassword"), Sub(F) Answer(F, "newpass"), Sub(F) Answer(F, "newpass"), Note(Texts))
        Assert.Equal({"New password has been saved."}, Texts.ToArray)
        RunTool("noegiPe", Note(Texts))
        Assert.Equal("ERR 02 - Wrong password", Texts.Last)
        ' A password made from today's date opens nothing either.
        Dim Validator As New TNValidator.TNValidators.KeyValidator
        Validator.Init()
        Texts.Clear()
        RunTool(Validator.Sign("Keeper" & Date.Today.Year & Date.Today.Month & Date.Today.Day), Note(Texts))
        Assert.Equal({"ERR 02 - Wrong password"}, Texts.ToArray)
        Dim Opened As Boolean = False
        ' Only the new password opens the main window.
        RunTool("newpass", Sub(F)
                               Opened = True
                           End Sub)
        Assert.True(Opened)
    End Sub

    <Fact>
    Public Sub AddAdministrator_WritesTheDatabaseTheServerReads()
        Using Run As New ServerRun
            Dim Texts As New List(Of String)
            Dim Suggested As String = ""
            ' The add dialog suggests the current user's ID. A second box then reports the service
            ' may not be running. The tool writes NewAdmin to the registry and a tblAdministrators
            ' row with authority 3 and an encoded Code, which the running server honours at logon.
            RunTool("noegiPe", Press("btnAddAdministrator"),
                    Sub(F)
                        Suggested = Find(Of TextBox)(F, "txtInput").Text
                        Answer(F, "boss")
                    End Sub, Note(Texts), Note(Texts))
            Assert.Equal(New UserInfos().UserID, Suggested)
            Assert.Equal("User boss added as ePigeon Administrator.", Texts(0))
            Assert.StartsWith(NotRunning, Texts(1))
            Assert.Equal("boss", TNRegistry.ReadProperty("Server", "NewAdmin", ""))
            Dim Admins = Run.Table("tblAdministrators")
            Assert.True(Admins.Find("UserID:'boss'", "PrimaryKey"))
            Assert.Equal(3, Admins.GetInt32("Authority"))
            Assert.Equal(TN.Security.Encryption.Encode("boss"), Admins.GetString("Code"))

            Dim Boss As TestClient = Run.Logon("boss")
            Boss.Send("ALL", "", "boss")
            Assert.Equal("3", Boss.UntilWatchdog().First.Args)
        End Using
    End Sub

    <Fact>
    Public Sub ChangePolicies_SavesThemSignedInTheRegistry()
        Dim Texts As New List(Of String)
        Try
            RunTool("noegiPe", Press("btnChangePolicies"),
                    Sub(F)
                        ' The grid edits a Policies object, and OK saves it to the registry, where
                        ' a new Policies reads LifeTime 12.
                        CType(Find(Of PropertyGrid)(F, "Grid").SelectedObject, Policies).LifeTime = 12
                        Click(F, "btnOK")
                    End Sub, Note(Texts))
            Assert.Equal(12, New Policies().LifeTime)
            Assert.StartsWith(NotRunning, Texts.Single)
        Finally
            ' Resets the registry policies for later tests.
            Call New Policies("").SaveProperties()
        End Try
    End Sub

    <Fact>
    Public Sub ConfigureServer_SavesServerXml()
        Dim Texts As New List(Of String)
        RunTool("noegiPe", Press("btnConfigureServer"),
                Sub(F)
                    ' The grid edits a ServerConfig, and OK writes Server.xml in the run folder,
                    ' which a new ServerConfig reads. The file is deleted afterwards.
                    CType(Find(Of PropertyGrid)(F, "Grid").SelectedObject, ServerConfig).ClientUpgradeLocation = "/srv/tool"
                    Click(F, "btnOK")
                End Sub, Note(Texts))
        Assert.Equal("/srv/tool", New ServerConfig().ClientUpgradeLocation)
        Assert.StartsWith(NotRunning, Texts.Single)
        IO.File.Delete(ServerRun.Folder & "\Server.xml")
    End Sub
End Class
