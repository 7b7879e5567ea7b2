' Shows a modal dialog in which the user picks entries from one database table and returns them as
' a comma-separated string. GetItems builds the form, whose constructor fills the available list
' from the table chosen by the data type. RemoveActual then moves the already-chosen entries into
' the selected list, so it must run after construction and before ShowDialog. The user moves items
' with double-click, the Add and Remove buttons, or by typing and pressing Enter. OK or Cancel
' writes the shared Retour field, which GetItems returns once the dialog closes.
Imports ZaldeTecControls.ZaldeTec.Controls
Imports VistaDB

Partial Public Class AddRemoveItems

    ''' <summary>
    ''' Carries the result from the nested form back to GetItems; being Shared, one value serves
    ''' every dialog instance.
    ''' </summary>
    Private Shared Retour As String

    Partial Private Class AddRemoveForm
        ''' <summary>
        ''' Accumulates "item," entries: first the entries from RemoveActual that are not in the
        ''' table, then, on OK, everything left in lstSelected.
        ''' </summary>
        Private SelectedList As New System.Text.StringBuilder
        Private OriginalString As String
        Private MyPolicies As New Policies

#Region "Code utilisateur"
        Private Sub New()

            InitializeComponent()

        End Sub


        Public Sub New(ByVal DataType As DataList)
            Me.New()

            ' The enum value doubles as the image index, so the large image list must be ordered
            ' like DataList.
            PictureBox1.Image = ImageListLarge.Images(DataType)

            'lecture des données
            Dim MyDataBase As New VistaDBDatabase
            Dim MyTable As New VistaDBTable
            Dim myinfos As New UserInfos
            ' There is no Case Else, so any other DataType value leaves TableName unset.
            Select Case DataType
                Case DataList.DomainGroups
                    MyTable.TableName = "tblDomainGroups"
                Case DataList.MyGroups
                    MyTable.TableName = "tblMyGroups"
                Case DataList.PigeonGroups
                    MyTable.TableName = "tblPigeonGroups"
                Case DataList.Users
                    MyTable.TableName = "tblUsers"
            End Select
            MyTable.Database = MyDataBase
            Try
                MyDataBase.Connect()
            Catch
                ' On a failed connection the constructor returns with an empty available list, and
                ' the dialog is still shown.
                MsgBox.Show("ePigeon Common database is not available", "ePigeon Common database is not available", MsgBoxIcon.InformationIcon, MsgBoxButtons.OK)
                Return
            End Try
            MyTable.Open()
            lstAvailable.BeginUpdate()
            With MyTable
                .First()
                ' Users are read from the UserID column, groups from GroupName; TrimEnd strips
                ' trailing padding so the entries compare equal with the names given to
                ' RemoveActual.
                If DataType = DataList.Users Then
                    ' on utilise "while not eof", car si la table est vide, on a une erreur "empty table" à la lecture du nom
                    ' du « compte ».
                    While Not .EndOfSet
                        lstAvailable.Items.Add(.GetString("UserID").TrimEnd)
                        .Next()
                    End While
                Else ' groupes
                    While Not .EndOfSet
                        lstAvailable.Items.Add(.GetString("GroupName").TrimEnd)
                        .Next()
                    End While

                End If
            End With
            MyTable.Close()
            MyDataBase.Close()
            lstAvailable.EndUpdate()
        End Sub
#End Region

        ''' <summary>
        ''' Example: with "A,B,X" where only A and B are in the table, A and B move to the selected
        ''' list and "X," goes into SelectedList so it survives OK. Matching is exact, so "A, B"
        ''' would look for " B" with its space.
        ''' </summary>
        Friend Sub RemoveActual(ByVal Liste As String)
            'Liste comporte tous les items déjà choisis
            'On sauvegarde la liste initale pour l'afficher si on annule
            OriginalString = Liste
            If Len(Liste) = 0 Then Exit Sub
            Dim I As Integer
            Dim ListArray() As String = Liste.Split(New Char() {","c})
            For I = 0 To ListArray.GetLength(0) - 1
                If lstAvailable.Items.Contains(ListArray(I)) Then
                    lstAvailable.Items.Remove(ListArray(I))
                    lstSelected.Items.Add(ListArray(I))
                Else
                    SelectedList.Append(ListArray(I) + ",")
                End If
            Next
        End Sub

        Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
            ' OriginalString is set even when RemoveActual exits early on an empty list, so Cancel
            ' returns "" in that case.
            Retour = OriginalString
            Me.Close()
        End Sub

        Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
            ' lstSelected contient les nouveaux items non encore traités
            If lstSelected.Items.Count > 0 Then
                Dim MyItem As String
                For Each MyItem In lstSelected.Items
                    SelectedList.Append(MyItem + ",")
                Next
            End If
            Dim List As String = SelectedList.ToString
            If Len(List) = 0 Then
                Retour = ""
            Else
                ' Drops the trailing comma, so "X,A,B," becomes "X,A,B"; entries missing from the
                ' table come first.
                Retour = Microsoft.VisualBasic.Left(List, Len(List) - 1)
            End If
            Me.Close()
        End Sub

        ' Transfère une liste d'items d'un listbox « source » dans un listbox « destination »
        ' Les items transférés sont supprimés du listbox « source »
        Private Sub XferData(ByVal Src As ListBox, ByVal Dest As ListBox)
            If Src.SelectedItems.Count > 0 Then
                Me.Cursor = Cursors.WaitCursor
                ' The stack defers removal until the loop ends, because removing from Src would
                ' change SelectedItems while it is being enumerated.
                Dim Stuff As New Stack
                Dim MyItem As String
                For Each MyItem In Src.SelectedItems
                    Dest.Items.Add(MyItem)
                    Stuff.Push(MyItem)
                Next
                While Stuff.Count > 0
                    Src.Items.Remove(Stuff.Pop)
                End While
                Me.Cursor = Cursors.Default
            End If
        End Sub

        ''' <summary>
        ''' Clearing the typing box lets the next search start from an empty prefix.
        ''' </summary>
        Private Sub lstAvailable_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstAvailable.DoubleClick, btnAdd.Click
            XferData(lstAvailable, lstSelected)
            txtTyping.Clear()
        End Sub

        Private Sub lstSelected_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstSelected.DoubleClick, btnRemove.Click
            XferData(lstSelected, lstAvailable)
        End Sub

        Private Sub TypingTextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtTyping.TextChanged
            lstAvailable.ClearSelected()
            ' FindString returns the first item beginning with the typed text, or -1, which leaves
            ' nothing selected.
            lstAvailable.SelectedIndex = lstAvailable.FindString(txtTyping.Text)
        End Sub

        Private Sub txtTyping_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtTyping.KeyPress
            'Pour la navigation dans la liste "Available"
            If e.KeyChar = Chr(13) Then
                If lstAvailable.SelectedItems.Count > 0 Then
                    XferData(lstAvailable, lstSelected)
                    txtTyping.Clear()
                    lstAvailable.ClearSelected()
                End If
                ' Enter is marked handled even when nothing is selected, so the key never reaches
                ' the text box.
                e.Handled = True
            End If
        End Sub

    End Class

    Public Shared Function GetItems(ByVal ListType As DataList, ByVal ActualList As String) As String
        Dim myform As New AddRemoveForm(ListType)
        myform.RemoveActual(ActualList)
        ' Closed from its title bar, the dialog returns the list unchanged, as Cancel does.
        Retour = ActualList
        ' ShowDialog blocks until OK, Cancel or the title bar closes the form, and only then is
        ' Retour read.
        myform.ShowDialog()
        myform.Dispose()
        GC.Collect()
        Return Retour
    End Function
End Class
