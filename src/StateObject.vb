Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' State of one asynchronous receive: the socket, the buffer each read lands in and the text
''' gathered so far.
''' </summary>
Public Class StateObject
    Public workSocket As Socket = Nothing
    Public buffer(1023) As Byte
    Public sb As New StringBuilder()
End Class
