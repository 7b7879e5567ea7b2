Imports System.Windows.Forms
Imports ePigeonUtils
Imports Xunit

Public Class DialogTests
    <Fact>
    Public Sub MsgBox_ReturnsThePressedButton()
        ' OnUIThread runs the body on a fresh STA thread. Each WhenShown is registered before the
        ' blocking Show, because its timer ticks inside the dialog's modal loop and presses a
        ' button there.
        OnUIThread(Sub()
            Dim Hidden As New List(Of String)
            ' In OK mode btn2 and btn3 must be hidden, and btn1 must return OKButton.
            WhenShown(Sub(F)
                          If Not Find(Of Button)(F, "btn2").Visible Then Hidden.Add("btn2")
                          If Not Find(Of Button)(F, "btn3").Visible Then Hidden.Add("btn3")
                          Click(F, "btn1")
                      End Sub)
            Assert.Equal(MsgBoxButtonPressed.OKButton, MsgBox.Show("Text", "Title", MsgBoxIcon.InformationIcon, MsgBoxButtons.OK))
            Assert.Equal({"btn2", "btn3"}, Hidden.ToArray)

            ' The same button maps to a different result depending on the set. btn2 gives
            ' CancelButton with OK_Cancel and NoButton with Yes_No. In Yes_No_Cancel, btn3 gives
            ' CancelButton and btn1 gives YesButton.
            WhenShown(Sub(F) Click(F, "btn2"))
            Assert.Equal(MsgBoxButtonPressed.CancelButton, MsgBox.Show("Text", "Title", MsgBoxIcon.ErrorIcon, MsgBoxButtons.OK_Cancel))
            WhenShown(Sub(F) Click(F, "btn2"))
            Assert.Equal(MsgBoxButtonPressed.NoButton, MsgBox.Show("Text", "Title", MsgBoxIcon.QuestionIcon, MsgBoxButtons.Yes_No))
            WhenShown(Sub(F)
                          Assert.True(Find(Of Button)(F, "btn3").Visible)
                          Click(F, "btn3")
                      End Sub)
            Assert.Equal(MsgBoxButtonPressed.CancelButton, MsgBox.Show("Text", "Title", MsgBoxIcon.InputIcon, MsgBoxButtons.Yes_No_Cancel))
            WhenShown(Sub(F) Click(F, "btn1"))
            Assert.Equal(MsgBoxButtonPressed.YesButton, MsgBox.Show("Text", "Title", MsgBoxIcon.InputIcon, MsgBoxButtons.Yes_No_Cancel))
            ' Closed from the title bar.
            WhenShown(Sub(F) F.Close())
            ' Closing the form without pressing any button counts as CancelButton.
            Assert.Equal(MsgBoxButtonPressed.CancelButton, MsgBox.Show("Text", "Title", MsgBoxIcon.InputIcon, MsgBoxButtons.Yes_No_Cancel))
        End Sub)
    End Sub

    <Fact>
    Public Sub InputBox_ReturnsTheTextOrNothingOnCancel()
        OnUIThread(Sub()
            WhenShown(Sub(F)
                          Find(Of TextBox)(F, "txtInput").Text = "typed"
                          Click(F, "btnOK")
                      End Sub)
            Assert.Equal("typed", InputBox.Input("Question?", "default"))
            WhenShown(Sub(F) Click(F, "btnCancel"))
            ' After Cancel, the result compared here is the empty string, not the "default" text
            ' that was passed in.
            Assert.Equal("", InputBox.Input("Question?", "default"))
            ' The flag starts as True, so the later assertion passes only if the step actually ran
            ' and found the Cancel button hidden in the password prompt.
            Dim CancelShown As Boolean = True
            WhenShown(Sub(F)
                          CancelShown = Find(Of Button)(F, "btnCancel").Visible
                          Find(Of TextBox)(F, "txtInput").Text = "secret"
                          Click(F, "btnOK")
                      End Sub)
            Assert.Equal("secret", InputBox.AskPassword("Password?"))
            Assert.False(CancelShown)
        End Sub)
    End Sub

    ''' <summary>
    ''' The two AddRemoveItems tests copy this file into place or delete it, which decides whether
    ''' the dialog can read its list of users.
    ''' </summary>
    Private Shared ReadOnly CommonDB As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Common.vdb")

    <Fact>
    Public Sub AddRemoveItems_ListsTheTableAndReturnsTheChoice()
        OnUIThread(Sub()
            ' Copying with True overwrites any Common.vdb that an earlier test left behind.
            IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ePigeonServerEmpty.vdb"), CommonDB, True)
            Dim Users As New VistaDB.VistaDBTable With {.Database = New VistaDB.VistaDBDatabase(CommonDB), .TableName = "tblUsers"}
            Users.Open()
            ' Each pass adds one row. Post writes the row to the file before returning, so the
            ' dialog sees users a, b and c.
            For Each Name In {"a", "b", "c"}
                Users.Insert()
                Users.PutString("UserID", Name)
                Users.Post()
            Next
            Dim Available As String() = Nothing, Selected As String() = Nothing, Added As String() = Nothing
            ' The inner WhenShown has its own set of handled forms, so it picks up the same dialog
            ' again after btnAdd has been processed.
            WhenShown(Sub(F)
                          Available = Find(Of ListBox)(F, "lstAvailable").Items.Cast(Of String).ToArray
                          Selected = Find(Of ListBox)(F, "lstSelected").Items.Cast(Of String).ToArray
                          Find(Of ListBox)(F, "lstAvailable").SelectedItem = "c"
                          Click(F, "btnAdd")
                          ' The dialog's own loop runs between the two clicks.
                          WhenShown(Sub(G)
                                        Added = Find(Of ListBox)(G, "lstSelected").Items.Cast(Of String).ToArray
                                        Click(G, "btnOK")
                                    End Sub)
                      End Sub)
            ' Worked case for input "a,x". Only "a" is a known user, so Selected starts as {a} and
            ' Available as {b, c}. Adding c makes Selected {a, c}. The returned text is "x,a,c":
            ' the unknown item x is kept and placed first.
            Assert.Equal("x,a,c", AddRemoveItems.GetItems(DataList.Users, "a,x"))
            Assert.Equal({"b", "c"}, Available)
            Assert.Equal({"a"}, Selected)
            Assert.Equal({"a", "c"}, Added)
            ' Closing the dialog, or pressing Cancel, returns the input text unchanged.
            WhenShown(Sub(F) F.Close())
            Assert.Equal("a,x", AddRemoveItems.GetItems(DataList.Users, "a,x"))
            WhenShown(Sub(F) Click(F, "btnCancel"))
            Assert.Equal("a,x", AddRemoveItems.GetItems(DataList.Users, "a,x"))
        End Sub)
    End Sub

    <Fact>
    Public Sub AddRemoveItems_WithoutDatabaseOpensEmpty()
        OnUIThread(Sub()
            IO.File.Delete(CommonDB)
            Dim Warning As String = "", Count As Integer = -1
            ' Two windows appear in order. The first is a message box titled with the warning,
            ' closed with btn1. The second is the dialog itself, whose available list must be
            ' empty; Cancel then returns "b" unchanged.
            WhenShown(Sub(F)
                          Warning = F.Text
                          Click(F, "btn1")
                      End Sub,
                      Sub(G)
                          Count = Find(Of ListBox)(G, "lstAvailable").Items.Count
                          Click(G, "btnCancel")
                      End Sub)
            Assert.Equal("b", AddRemoveItems.GetItems(DataList.Users, "b"))
            Assert.Equal("ePigeon Common database is not available", Warning)
            Assert.Equal(0, Count)
        End Sub)
    End Sub

    <Fact>
    Public Sub UserInfos_NamesTheUserAndMachine()
        ' UserID is expected in lower case and MachineID in upper case. A Packager counts as
        ' postmaster and packager but not as administrator, while the Administrator authority does
        ' count as administrator.
        Dim Infos As New UserInfos
        Assert.Equal(Environment.UserName.ToLower, Infos.UserID)
        Assert.Equal(Net.Dns.GetHostName.ToUpper, Infos.MachineID)
        Assert.False(Infos.IsPostmaster)
        Infos.UserAuthority = UserInfos.Authority.Packager
        Assert.True(Infos.IsPostmaster)
        Assert.True(Infos.IsPackager)
        Assert.False(Infos.IsAdministrator)
        Infos.UserAuthority = UserInfos.Authority.Administrator
        Assert.True(Infos.IsAdministrator)
    End Sub
End Class
