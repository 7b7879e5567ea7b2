Imports System.Runtime.InteropServices

''' <summary>
''' The Windows domain the machine belongs to, through netapi32. Where that library is absent the
''' call throws, and the caller treats it as no domain.
''' </summary>
Public Class NetApi
    Private Declare Unicode Function NetGetDCName Lib "netapi32.dll" (ByVal ServerName As String, ByVal DomainName As String, ByRef Buffer As IntPtr) As Integer
    Private Declare Function NetApiBufferFree Lib "netapi32.dll" (ByVal Buffer As IntPtr) As Integer

    ''' <summary>The primary domain controller's name, "" where there is none.</summary>
    Public Shared Function GetPrimaryDCName() As String
        Dim Buffer As IntPtr = IntPtr.Zero
        If NetGetDCName(Nothing, Nothing, Buffer) <> 0 Then Return ""
        Try
            Return Marshal.PtrToStringUni(Buffer).TrimStart("\"c)
        Finally
            NetApiBufferFree(Buffer)
        End Try
    End Function
End Class
