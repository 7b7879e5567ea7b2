''' <summary>
''' Shared enumerations for picking a data list and message-box buttons and icons, and for
''' describing messages by action, delivery mode, repeat step, level, status and edit action.
''' Members without explicit numbers take their position from zero.
''' </summary>
Public Enum DataList
    ''' <summary>
    ''' Explicit values pin each list's number, so reordering these members keeps their values
    ''' unchanged.
    ''' </summary>
    PigeonGroups = 0
    DomainGroups = 1
    MyGroups = 2
    Users = 3
End Enum
Public Enum MsgBoxButtons
    OK
    OK_Cancel
    Yes_No
    Yes_No_Cancel
End Enum
Public Enum MsgBoxButtonPressed
    OKButton
    CancelButton
    YesButton
    NoButton
End Enum
Public Enum MsgBoxIcon
    QuestionIcon
    ExclamationIcon
    InformationIcon
    ErrorIcon
    AttachmentIcon
    PackageReceivedIcon
    PackageInstalledIcon
    UsersIcon
    AdministratorsIcon
    DomainGroupsIcon
    PigeonGroupsIcon
    MyGroupsIcon
    InputIcon
End Enum

Namespace TN.Message
    Public Enum MessageAction
        Received
        Displaying
        Acknowledged
    End Enum
    Public Enum Delivery
        Immediate
        Logon
        Certified
        Scheduled
    End Enum
    ''' <summary>
    ''' Values follow position, so repLogon is 6; inserting a member shifts every later value.
    ''' </summary>
    Public Enum RepeatSteps
        repMinute
        repHour
        repDay
        repWeek
        repMonth
        repYear
        repLogon
    End Enum
    Public Enum Levels
        lvlMessage
        lvlWarning
        lvlAlert
        lvlAlarm
        lvlNotify
        lvlPackage
        lvlReply
    End Enum
    Public Enum MessageStatus
        Disabled
        Active
        Expired
        Deleted
        Executed
    End Enum
    Public Enum MessageEditAction
        actNew
        actEdit
        actDisplay
        actReply
    End Enum
End Namespace
