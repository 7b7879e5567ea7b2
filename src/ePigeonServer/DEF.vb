''' <summary>
''' Holds named integer limits as Public Shared fields, read as DEF.Name without creating an
''' instance; the _size group comes first and the _Length group follows.
''' </summary>
Public Class DEF
    Public shared AdminID_size as integer = 50
    Public shared Description_size as integer = 255
    Public shared GroupName_size as integer = 255
    Public shared MachineID_size as integer = 50
    Public shared MsgID_size as integer = 14
    Public shared OwnerID_size as integer = 50
    Public shared ReceiptID_size as integer = 14
    Public shared RefID_size as integer = 14
    Public shared UserID_size as integer = 50
    Public shared UserName_size as integer = 80 

    ''' <summary>
    ''' These fields are not Const or ReadOnly, so any code may change a limit at run time, and
    ''' every later reader then sees the new value.
    ''' </summary>
    Public shared Message_Length as integer = 1024
    Public shared Target_Length as integer = 1024
    Public shared Subject_Length as integer = 30
    Public shared Attachment_Length as integer = 255
End Class
