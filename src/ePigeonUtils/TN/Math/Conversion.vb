Namespace TN.Math
    ''' <summary>
    ''' Whole numbers written in bases 2 to 36, with the digits 0-9 then A-Z.
    ''' </summary>
    Public Module Conversion
        Private Const DIGITS As String = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"

        Public Function Dec2Any(ByVal Value As Long, ByVal Base As Integer) As String
            ' Zero needs its own case because the loop below would not run and would give an empty
            ' string.
            If Value = 0 Then Return "0"
            Dim Result As New System.Text.StringBuilder
            While Value > 0
                ' Digits are produced least significant first and inserted at the front, e.g. 100
                ' in base 31 gives remainder 7, then 3, so "37".
                Result.Insert(0, DIGITS.Chars(CInt(Value Mod Base)))
                Value \= Base
            End While
            Return Result.ToString
        End Function

        Public Function Any2Dec(ByVal Text As String, ByVal Base As Integer) As Long
            Dim Result As Long = 0
            ' Upper-casing lets lower-case letters be accepted; an empty text returns 0.
            For Each C As Char In Text.ToUpperInvariant
                Dim Digit As Integer = DIGITS.IndexOf(C)
                ' Rejects characters outside the table and digits too large for the base, e.g. "V"
                ' (value 31) in base 31.
                If Digit < 0 Or Digit >= Base Then Throw New Exception("Conversion.Any2Dec():" & vbCrLf & "Invalid digit '" & C & "' for base " & Base)
                ' Horner's rule: "37" in base 31 gives 3 * 31 + 7 = 100.
                Result = Result * Base + Digit
            Next
            Return Result
        End Function
    End Module
End Namespace
