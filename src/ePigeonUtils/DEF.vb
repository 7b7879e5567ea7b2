''' <summary>
''' Shared, changeable size limits: the five ID sizes from OwnerID_size to UserID_size are 30,
''' UserName 80, GroupName and Description 255, MsgID and ReceiptID 14.
''' </summary>
Public Class DEF
    Public Shared OwnerID_size As Integer = 30
    Public Shared RefID_size As Integer = 30
    Public Shared MachineID_size As Integer = 30
    Public Shared AdminID_size As Integer = 30
    Public Shared UserID_size As Integer = 30
    Public Shared UserName_size As Integer = 80
    Public Shared GroupName_size As Integer = 255
    Public Shared Description_size As Integer = 255

    Public Shared MsgID_size As Integer = 14
    Public Shared ReceiptID_size As Integer = 14

End Class
