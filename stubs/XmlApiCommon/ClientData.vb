' Stand-in for the call server's message library XmlApiCommon: the receive state of one client
' connection, which XmlApiClient's parser works on.
Imports System.Net.Sockets
Imports System.Text

Public Class ClientData
    Public workerSocket As Socket
    Public workingBuffer As Byte()
    Public messageBuffer As Byte()
    Public startIndex As Integer
    Public parseState As PARSE_STATES
    Public className As String
    Public typeID As Type
    Public encoding As Encoding = New UTF8Encoding(False)

    Public Sub New(ByVal socket As Socket)
        workerSocket = socket
    End Sub

    ''' <summary>
    ''' Starts the parse of the next message at the front of workingBuffer, which is kept.
    ''' </summary>
    Public Sub Reset()
        startIndex = 0
        parseState = PARSE_STATES.WAIT_FOR_START_OF_VERSION
    End Sub
End Class
