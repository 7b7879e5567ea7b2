Imports System.Text
Imports System.Security.Cryptography
Imports System.Text.Encoding
Imports ePigeonUtils.TN.Math.Conversion

Namespace TN.Security
''' <summary>
''' Frames strings as "ePg", a two-byte big-endian length and one byte per character. Decrypt
''' unpacks a whole array, and DecryptQ unpacks incrementally from bytes queued in TCPMsgQueue.
''' </summary>
Public Class Encryption
    Public Event EncryptionError(ByVal ErrDesc As String)
    Public TCPMsgQueue As Queue = New Queue(512)

    ''' <summary>
    ''' Payload length of the packet whose header DecryptQ has already consumed. A value of 0 means
    ''' the next queued bytes should be a header.
    ''' </summary>
    Private TCPMsgLenght As Integer
    Private EncLock As String = "SyncLock"

    Public Function Encrypt(ByVal Source As String) As Byte()
        SyncLock EncLock
            Try
                Dim LSourceTotal As Integer
                Dim BKeyHigh As Byte
                Dim BKeyLow As Byte
                Dim i As Integer
                Dim Output As Byte()

                LSourceTotal = Len(Source)
                ReDim Output(LSourceTotal + 4)
                Output(0) = Asc("e")
                Output(1) = Asc("P")
                Output(2) = Asc("g")
                ' For example, 300 characters give 1 and 44. A length of 65536 or more overflows
                ' the Byte conversion and is rethrown wrapped.
                BKeyHigh = CType(Int(LSourceTotal / 256), Byte)
                BKeyLow = CType(LSourceTotal Mod 256, Byte)

                Output(3) = BKeyHigh
                Output(4) = BKeyLow

                For i = 1 To LSourceTotal
                    Output(i + 4) = Asc(Mid$(Source, i, 1))
                Next i

                Return Output

            Catch Ex As Exception
                Dim ErrorDesc As String
                ErrorDesc = "Encryption.Encrypt(" + Source + "):" + ControlChars.NewLine + Ex.Message
                Throw New Exception(ErrorDesc)
            End Try

        End SyncLock

    End Function

    Public Function Decrypt(ByVal bClearText() As Byte) As String
        Dim bOutput() As Byte
        Dim LSourceText As Integer
        Dim bKeyHigh As Byte
        Dim bKeyLow As Byte
        Dim LKey As Integer

        Try
            ' Input not starting with ePg leaves the Try, and the function returns Nothing.
            If Left$(UTF8.GetChars(bClearText), 3) <> "ePg" Then
                Exit Try
            End If

            bKeyHigh = bClearText(3)
            bKeyLow = bClearText(4)
            LKey = bKeyHigh * 256 + bKeyLow

            ' The array must be exactly the header plus the declared length. A mismatch raises
            ' EncryptionError and also returns Nothing. A 3- or 4-byte array starting with ePg
            ' fails on indexing and is rethrown wrapped.
            If bClearText.Length <> LKey + 5 Then
                RaiseEvent EncryptionError("Encrypted text too short")
                Exit Try
            End If

            ReDim bOutput(LKey - 1)
            For LSourceText = 0 To LKey - 1
                bOutput(LSourceText) = bClearText(LSourceText + 5)
            Next LSourceText

            ' One character a byte, as Encrypt writes them and DecryptQ reads them.
            Return New String(Array.ConvertAll(bOutput, Function(B) Chr(B)))

        Catch Ex As Exception
            Dim ErrorDesc As String
            ErrorDesc = "Encryption.Decrypt():" + ControlChars.NewLine + Ex.Message
            Throw New Exception(ErrorDesc)
        End Try


    End Function

    Public Function DecryptQ() As String
        Dim TCPMsg() As Byte
        Dim X As Integer
        Dim Msg As StringBuilder

        ' TCPMsgLenght keeps the header's length across calls, so payload bytes may arrive over
        ' several calls.
        If TCPMsgLenght = 0 Then
            '--- Begin of msg not found!
            If TCPMsgQueue.Count < 5 Then
                Return ""
            End If

            Dim W As Byte = CType(TCPMsgQueue.Dequeue, Byte)
            If W <> Asc("e") Then
                ' A wrong signature byte discards everything queued, including any partly received
                ' data.
                TCPMsgQueue.Clear()
                Return ""
            End If

            W = CType(TCPMsgQueue.Dequeue, Byte)
            If W <> Asc("P") Then
                TCPMsgQueue.Clear()
                Return ""
            End If

            W = CType(TCPMsgQueue.Dequeue, Byte)
            If W <> Asc("g") Then
                TCPMsgQueue.Clear()
                Return ""
            End If

            Dim B1 As Byte = CType(TCPMsgQueue.Dequeue, Byte)
            Dim B2 As Byte = CType(TCPMsgQueue.Dequeue, Byte)

            TCPMsgLenght = CType(B1 * 256 + B2, Integer)

        End If

        ' Returns "" until the full payload is queued. The header is already consumed, so later
        ' calls come straight here.
        If TCPMsgQueue.Count < TCPMsgLenght Then
            Return ""
        End If

        ReDim TCPMsg(TCPMsgLenght - 1)
        Msg = New StringBuilder
        For X = 0 To TCPMsgLenght - 1
            TCPMsg(X) = CType(TCPMsgQueue.Dequeue, Byte)
            Msg.Append(Chr(TCPMsg(X)))
        Next X

        ' Reset so the next call expects a new header. A zero-length packet returns "", just like
        ' an incomplete one.
        TCPMsgLenght = 0
        Return Msg.ToString

    End Function

    Public Shared Function GetMD5Hash(ByVal Texte As String) As String
        Dim ByteSourceText() As Byte
        Dim ByteHash() As Byte
        Dim Md5 As MD5CryptoServiceProvider
        Dim Ascii As New ASCIIEncoding()

        Md5 = New MD5CryptoServiceProvider()
        ByteSourceText = Ascii.GetBytes(Texte)
        ByteHash = Md5.ComputeHash(ByteSourceText)

        ' ASCIIEncoding turns hash bytes above 127 into "?", so the result is a 16-character
        ' string, not hex.
        Return Ascii.GetString(ByteHash)
    End Function

    Public Shared Function Encode(ByVal Texte As String) As String
        Try
            Dim B() As Byte = UTF8.GetBytes(Texte)
            Dim premier As Long = B(B.GetLowerBound(0))
            Dim valeur As Long
            Dim A As Integer

            For A = B.GetLowerBound(0) To B.GetUpperBound(0)
                valeur += B(A)
            Next A
            valeur *= premier
            ' The result is (sum of UTF-8 bytes + 8765) times the first byte, then passed to
            ' Dec2Any with 18. For example, "AB" gives (65+66+8765)*65 = 578240. Empty text fails
            ' on B(0) and returns "".
            valeur += 8765 * premier

            Return Dec2Any(valeur, 18)

        Catch
            Return ""

        End Try

    End Function

End Class
End Namespace
