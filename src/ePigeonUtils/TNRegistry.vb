Option Strict On
Option Explicit On 
Imports Microsoft.Win32

Public Class TNRegistry

    ''' <summary>
    ''' The ByRef arguments are never modified. Any failure, such as no write access to
    ''' HKEY_LOCAL_MACHINE, yields False rather than an exception.
    ''' </summary>
    Public Shared Function SaveProperty(ByRef propKey As String, ByRef propName As String, ByRef propValue As String) As Boolean
        ' Save a string in the HKLM registry. The data will be store in a key named propKey in the
        ' ePigeon key in the SOFTWARE that exists in HKEY_LOCAL_MACHINE.
        ' The data will be stored as name/value pair using propName as the name of the property and
        ' propValue as the value of the property.
        ' If the key ePigeon\propKey already exists, its values will be updated.
        ' If the key or the value cannot be created the function returns false.
        Dim regKey As RegistryKey
        Try
            ' Opens the key if present, otherwise creates it with any missing parents. A propKey
            ' containing backslashes names nested subkeys.
            regKey = Registry.LocalMachine.CreateSubKey("Software\ZaldeTec Inc.\ePigeon\" & propKey)
            regKey.SetValue(propName, propValue)
            Return True
        Catch
            Return False
        Finally
            ' Runs after the Return in either branch, so an opened key is always closed.
            If Not (regKey Is Nothing) Then regKey.Close()
        End Try
    End Function
    Public Shared Function ReadProperty(ByRef propKey As String, ByRef propName As String, ByVal defaultValue As String) As String
        ' Read a string from the HKLM registry. The data will be read from a key named propKey in the
        ' ePigeon key in the SOFTWARE that exists in HKEY_LOCAL_MACHINE.
        ' The data will be read as name/value pair using propName as the name of the property and
        ' read the value of the property.
        ' If the key or the value does not exists, return the deafultValue
        Dim regKey As RegistryKey
        Try
            ' Opened read-only. A missing key gives Nothing, so the next line throws and the Catch
            ' returns defaultValue.
            regKey = Registry.LocalMachine.OpenSubKey("Software\ZaldeTec Inc.\ePigeon\" & propKey, False)
            ' A stored value that cannot convert to String also ends in defaultValue.
            Return CType(regKey.GetValue(propName, defaultValue), String)
        Catch
            Return defaultValue
        Finally
            If Not (regKey Is Nothing) Then regKey.Close()
        End Try
    End Function
End Class
