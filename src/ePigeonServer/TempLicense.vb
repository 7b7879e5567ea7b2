' Validates a temporary key and turns it into its expiry date. The checks repeat the permanent-key
' arithmetic of License.ExtractLicense on the five dash-separated groups, but group 3 carries a
' date offset instead of a client count. License calls this for keys whose prefix starts with TM
' and compares the returned date with today.
Imports TNUtils.TN.Utils
Imports TNUtils.TN.Security
Imports ePigeonUtils.TN.Math
Module TempLicense

    Public Function ExtractTempLicense(Codes As String, RegisteredTo As String) As DateTime

        If Len(RegisteredTo) = 0 Then Throw New Exception("Invalid registration name")

        Dim tmpRegistrationInt As Long = 0
        For Each k As Char In RegisteredTo
            tmpRegistrationInt += Asc(k)
        Next

        Dim CodesList As String() = Codes.Split("-")
        If CodesList.GetLength(0) <> 5 Then Throw New Exception("(ExtractLicense 001) Invalid license format")

        If Left(CodesList(0), 2) <> "TM" Then Throw New Exception("(ExtractLicense 002) Invalid license group")
        Dim tmpVersion As Integer
        Try
            tmpVersion = Mid(CodesList(0), 3, 1)
        Catch ex As Exception
            Throw New Exception("(ExtractLicense 003) Invalid license")
        End Try


        Dim tmpMultiplier As Integer
        Try
            tmpMultiplier = Mid(CodesList(0), 4, 3)
        Catch ex As Exception
            Throw New Exception("(ExtractLicense 004) Invalid license")
        End Try
        Dim tmpRand As Long = Any2Dec(CodesList(2), 31)
        Dim tmpMember As Integer = Any2Dec(CodesList(1), 31)
        If tmpMember <> (tmpRegistrationInt + tmpRand) * tmpMultiplier Then Throw New Exception("(ExtractLicense 005) Invalid license")

        ' The offset is added to a fixed base written as a yyyymmdd number, so 10000 moves the
        ' year digits up by one and 12 moves the day digits up by twelve.
        Dim ExpirationInt As Long = (Any2Dec(CodesList(3), 31) / tmpMultiplier) - tmpRegistrationInt
        Dim tmpTotal As Integer = (tmpVersion + tmpMultiplier + tmpRegistrationInt + tmpRand + ExpirationInt) * 3
        If tmpTotal <> Any2Dec(CodesList(4), 31) Then Throw New Exception("(ExtractLicense 006) Invalid license")

        Dim tempDate As Long = 20060101 + ExpirationInt
        Dim tempDateStr As String = tempDate.ToString
        ' DateSerial rolls over out-of-range month or day digits instead of failing. For example,
        ' a month of 13 becomes January of the following year.
        Return DateSerial(Val(tempDateStr.Substring(0, 4)), Val(tempDateStr.Substring(4, 2)), Val(tempDateStr.Substring(6, 2)))

    End Function
End Module
