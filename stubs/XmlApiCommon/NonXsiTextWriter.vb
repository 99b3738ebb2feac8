' Stand-in for the call server's message library XmlApiCommon: an XmlTextWriter that leaves out
' the xmlns:xsi and xmlns:xsd declarations, so that a message's root tag carries only its xmlns.
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class NonXsiTextWriter
    Inherits XmlTextWriter

    Private skipping As Boolean

    Public Sub New(ByVal stream As Stream, ByVal encoding As Encoding)
        MyBase.New(stream, encoding)
    End Sub

    Public Overrides Sub WriteStartAttribute(ByVal prefix As String, ByVal localName As String, ByVal ns As String)
        skipping = (prefix = "xmlns" AndAlso (localName = "xsi" OrElse localName = "xsd"))
        If Not skipping Then MyBase.WriteStartAttribute(prefix, localName, ns)
    End Sub

    Public Overrides Sub WriteString(ByVal text As String)
        If Not skipping Then MyBase.WriteString(text)
    End Sub

    Public Overrides Sub WriteEndAttribute()
        If skipping Then
            skipping = False
        Else
            MyBase.WriteEndAttribute()
        End If
    End Sub
End Class
