Imports System.Security.Cryptography
Imports System.Text

Namespace TNValidators
    ''' <summary>
    ''' Signs a text with a keyed hash (HMAC-SHA256) so that a stored value changed by anyone
    ''' without the key no longer validates. Init must be called before Sign or Validate.
    ''' </summary>
    Public Class KeyValidator
        Private Const KEYTEXT As String = "ePigeon validation key"
        Private Hasher As HMACSHA256

        Public Sub Init()
            Hasher = New HMACSHA256(Encoding.UTF8.GetBytes(KEYTEXT))
        End Sub

        Public Function Sign(ByVal Text As String) As String
            SyncLock Me
                Return Convert.ToBase64String(Hasher.ComputeHash(Encoding.UTF8.GetBytes(Text)))
            End SyncLock
        End Function

        Public Function Validate(ByVal Text As String, ByVal Signature As String) As Boolean
            Return Sign(Text) = Signature
        End Function
    End Class
End Namespace
