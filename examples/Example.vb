Imports ePigeonUtils

''' <summary>
''' Shows the library's dialogs as a host program does and prints what each returned:
''' ePigeonExample.exe [users already chosen, comma separated]
''' </summary>
Module Example
    <STAThread()>
    Sub Main(ByVal args As String())
        Dim Pressed As MsgBoxButtonPressed = MsgBox.Show("Shall we go on?", "ePigeon example", MsgBoxIcon.QuestionIcon, MsgBoxButtons.Yes_No_Cancel)
        Console.WriteLine("MsgBox.Show returned " & Pressed.ToString)

        Dim Answer As String = InputBox.Input("What is your name?")
        Console.WriteLine("InputBox.Input returned """ & Answer & """")

        Dim Users As String = AddRemoveItems.GetItems(DataList.Users, If(args.Length > 0, args(0), ""))
        Console.WriteLine("AddRemoveItems.GetItems returned """ & Users & """")
    End Sub
End Module
