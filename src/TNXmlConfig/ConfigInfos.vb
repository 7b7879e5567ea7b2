Imports System.IO
Imports System.Xml

''' <summary>
''' A configuration file in XML: one element per section, holding one element per key. The file is
''' read when the object is made and written by Dispose; it is not kept open in between.
''' </summary>
Public Class ConfigInfos
    Implements IDisposable

    Private ReadOnly _FileName As String
    Private ReadOnly _Document As New XmlDocument

    Public Sub New(ByVal FileName As String)
        _FileName = FileName
        If File.Exists(_FileName) Then
            ' Read and written through streams: the name may hold characters that a URL would change.
            Using Stream As New FileStream(_FileName, FileMode.Open, FileAccess.Read)
                _Document.Load(Stream)
            End Using
        Else
            _Document.AppendChild(_Document.CreateElement("Configuration"))
        End If
    End Sub

    Public ReadOnly Property FileExists() As Boolean
        Get
            Return File.Exists(_FileName)
        End Get
    End Property

    Public Function GetKeyValue(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String) As String
        Dim Node As XmlNode = _Document.DocumentElement.SelectSingleNode(Section & "/" & Key)
        If Node Is Nothing Then Return DefaultValue
        Return Node.InnerText
    End Function

    Public Sub PutKeyValue(ByVal Section As String, ByVal Key As String, ByVal Value As String)
        Dim SectionNode As XmlNode = _Document.DocumentElement.SelectSingleNode(Section)
        If SectionNode Is Nothing Then SectionNode = _Document.DocumentElement.AppendChild(_Document.CreateElement(Section))
        Dim KeyNode As XmlNode = SectionNode.SelectSingleNode(Key)
        If KeyNode Is Nothing Then KeyNode = SectionNode.AppendChild(_Document.CreateElement(Key))
        KeyNode.InnerText = Value
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Using Stream As New FileStream(_FileName, FileMode.Create, FileAccess.Write)
            _Document.Save(Stream)
        End Using
    End Sub
End Class
