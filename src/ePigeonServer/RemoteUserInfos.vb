' Holds a connected client's identity fields and the server's license state. RemoteUserInfos fills
' itself from a pipe-separated KEY=value string. License reads a stored key and registration name
' from the machine registry in its constructor and validates them through ExtractLicense. On any
' failure it falls back to five clients. Temporary keys are passed on to ExtractTempLicense for
' their expiry date, and SaveLicense writes the pair back only when the license is above the
' fallback client count.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.DateTime
Imports System.Net.Sockets
Imports SystemMonitor_v10.AsyncTCP
Imports System.NET


Imports Devshock.Tool
Imports Devshock.Network
Imports Dart.PowerTCP.Sockets

Imports Microsoft.VisualBasic

Imports ePigeonDatabase
Imports ePigeonUtils.Utils

Imports TNUtils.TN.Data
Imports TNUtils.TN.Utils
Imports TNUtils.TN.Security
Imports ePigeonUtils.TN.Math

Imports ePigeonXmit
Imports ePigeonXmit.XmitHelper

Public Class RemoteUserInfos
    Public UserID As String
    Public UserName As String
    Public MachineID As String
    Public MachineIP As String
    Public Language As Integer
    Public Agent As String
    Public PostMaster As Boolean
    ''' <summary>
    ''' Parses text such as MID=a|UID=b|LNG=1. Keys not listed below are ignored, and only the text
    ''' between the first and second '=' is kept as the value.
    ''' </summary>
    Public Sub ToObject(ByVal Codes As String)
        Dim Pairs As String() = Codes.Split("|")
        For Each Pair As String In Pairs
            Dim KeyValue As String() = Pair.Split("=")
            Select Case KeyValue(0)
                Case "MID"
                    MachineID = KeyValue(1)
                Case "UID"
                    UserID = KeyValue(1)
                Case "MIP"
                    MachineIP = KeyValue(1)
                Case "USN"
                    UserName = KeyValue(1)
                Case "AGN"
                    Agent = KeyValue(1)
                Case "LNG"
                    Language = CType(KeyValue(1), Long)
            End Select
        Next

    End Sub
End Class

    Public Class License
        Public Version As Integer
        Private Rand As Integer
        Private Multiplier As Integer
        Public RegistrationCode As String
        Private RegisteredInt As Integer
        Public Clients As Integer
        Public RegistrationKey As String
        Public Description As String
        Public Sub New(ByVal ServerVersion As Integer)
            Try
                ' A missing subkey or value makes this block throw, which lands in the catch and
                ' its evaluation defaults.
                With Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\ZaldeTec\ePigeon\Server")
                    ExtractLicense(.GetValue("RegKey"), .GetValue("RegCode"))

                    ' The key's version digit must match the running server. The exception is
                    ' caught just below, so ResetInfos' FreeWare label is replaced by Evaluation
                    ' while this description stays.
                    If Version <> ServerVersion Then
                        Description = ">> Wrong key version <<"
                        ResetInfos()
                        Throw New Exception("(ExtractLicense 901) Invalid license")
                    End If

                End With

            Catch ex As Exception
                Clients = 5
                RegistrationCode = "Evaluation"
            End Try
        End Sub
        Public Sub SaveLicense()
            ' Every fallback state carries five clients, so fallback states are never persisted. A
            ' failed write downgrades the in-memory license to FreeWare.
            If Clients < 6 Then Exit Sub
            Try
                With Microsoft.Win32.Registry.LocalMachine.CreateSubKey("Software\ZaldeTec\ePigeon\Server")
                    .SetValue("RegKey", RegistrationKey)
                    .SetValue("RegCode", RegistrationCode)
                End With
            Catch ex As Exception
                Clients = 5
                RegistrationCode = "FreeWare"
            End Try
        End Sub
        Public Sub ExtractLicense(ByVal RegKey As String, ByVal RegCode As String)
            ' RegisteredInt is the sum of the name's character codes, e.g. "AB" gives 65+66=131,
            ' and every later check is relative to it.
            If Len(RegCode) = 0 Then Throw New Exception("Invalid registration code")
            Description = "No valid registration key - To be used as trial for 120 days or as freeware for personal use only"
            RegistrationCode = RegCode
            RegistrationKey = RegKey
            RegisteredInt = 0
            For Each k As Char In RegistrationCode
                RegisteredInt += Asc(k)
            Next

            ' Group 0 holds the two-letter group, a version digit and a three-digit multiplier.
            ' Groups 1 to 4 feed the member, random, client and checksum values in that order.
            Dim Codes As String() = RegKey.Split("-")
            If Codes.GetLength(0) <> 5 Then
                ResetInfos()
                Throw New Exception("(ExtractLicense 001) Invalid license format")
            End If

            Try
                Version = Mid(Codes(0), 3, 1)
            Catch ex As Exception
                ResetInfos()
                Throw New Exception("(ExtractLicense 003) Invalid license")
            End Try

            Dim Expire As DateTime
            Select Case Left(Codes(0), 2)
                Case "EP"
                    Try
                        Multiplier = Mid(Codes(0), 4, 3)
                    Catch ex As Exception
                        ResetInfos()
                        Throw New Exception("(ExtractLicense 004) Invalid license")
                    End Try
                    ' Trace with name sum 131, Rand 9 and Multiplier 100: group 1 must decode
                    ' (Any2Dec with 31) to 14000. Group 3 must decode to 100*(131+C) for C
                    ' clients, so 14100 gives 10 clients. Group 4 must then decode to
                    ' (Version+100+131+9+10)*3.
                    Rand = Any2Dec(Codes(2), 31)
                    Dim tmpMember As Integer = Any2Dec(Codes(1), 31)
                    If tmpMember <> (RegisteredInt + Rand) * Multiplier Then
                        ResetInfos()
                        Throw New Exception("(ExtractLicense 005) Invalid license")
                    End If
                    Clients = Any2Dec(Codes(3), 31) / Multiplier - RegisteredInt

                    Dim tmpTotal As Integer = (Version + Multiplier + RegisteredInt + Rand + Clients) * 3
                    If tmpTotal <> Any2Dec(Codes(4), 31) Then
                        ResetInfos()
                        Throw New Exception("(ExtractLicense 006) Invalid license")
                    End If


                    Description = "Valid registration key !"
                Case "TM"
                    Try
                        ' Any failure inside this Try, including the expiry exception raised
                        ' below, is rethrown as error 011, so callers never see 010. A date from
                        ' today onward grants 99999 clients.
                        Expire = ExtractTempLicense(RegKey, RegCode)
                        If Expire >= Today Then
                            Description = ">> Temporary key ending: " & Expire.ToShortDateString() & " <<"
                            Clients = 99999
                        Else
                            Description = ">> Temporary key EXPIRED <<"
                            ResetInfos()
                            Throw New Exception("(ExtractLicense 010) Temporary key expired")
                        End If
                    Catch ex As Exception
                        ResetInfos()
                        Throw New Exception("(ExtractLicense 011) Invalid temporary expiration date")
                    End Try

                Case Else
                    ResetInfos()
                    Throw New Exception("(ExtractLicense 002) Invalid license group")
            End Select

        End Sub

        ''' <summary>
        ''' This is the shared fallback for every rejected key. Description is left as the caller
        ''' set it.
        ''' </summary>
        Private Sub ResetInfos()
            Clients = 5
            RegistrationCode = "FreeWare"
        End Sub
    End Class
