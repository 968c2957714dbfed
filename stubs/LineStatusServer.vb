' Stand-in for the telephony server's line-status port, which is not to be had here. It is not
' that server: it answers only the monitor's linestatus request, from a text file.
' Usage: LineStatusServer.exe LINES-FILE [PORT]   (PORT defaults to 14710; listens on 127.0.0.1)
' LINES-FILE has one line per telephone line: id,devices,status. It is read afresh for each
' request, so editing it changes what the monitor shows on its next poll.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security
Imports System.Text

Module LineStatusServer

    Sub Main(ByVal args As String())
        Dim linesFile As String = args(0)
        Dim port As Integer = If(args.Length > 1, CInt(args(1)), 14710)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("Line-status stand-in on 127.0.0.1:" & port & ", lines from " & linesFile)
        Do
            Using client As TcpClient = listener.AcceptTcpClient()
                Try
                    Serve(client.GetStream(), linesFile)
                Catch ex As IOException
                    ' The monitor went away; wait for the next one.
                End Try
            End Using
        Loop
    End Sub

    ' Answers each request on one connection until the monitor closes it.
    Private Sub Serve(ByVal stream As NetworkStream, ByVal linesFile As String)
        Dim buffer(1023) As Byte
        Dim pending As String = ""
        Do
            Dim n As Integer = stream.Read(buffer, 0, buffer.Length)
            If n = 0 Then Exit Sub
            pending &= Encoding.ASCII.GetString(buffer, 0, n)
            Dim endAt As Integer = pending.IndexOf("</request>")
            While endAt > -1
                Dim request As String = pending.Substring(0, endAt)
                pending = pending.Substring(endAt + "</request>".Length)
                If request.Contains("<type>linestatus</type>") Then
                    Dim reply As Byte() = Encoding.ASCII.GetBytes(LineStatusReply(linesFile))
                    stream.Write(reply, 0, reply.Length)
                End If
                endAt = pending.IndexOf("</request>")
            End While
        Loop
    End Sub

    ' One <line> per non-blank line of the file, ended by the closing tag the monitor waits for.
    Private Function LineStatusReply(ByVal linesFile As String) As String
        Dim reply As New StringBuilder("<voiceguideMsg>")
        For Each text As String In File.ReadAllLines(linesFile)
            If text.Trim() = "" Then Continue For
            Dim fields As String() = text.Split(","c)
            reply.Append("<line><id>" & SecurityElement.Escape(fields(0).Trim()) & "</id>")
            reply.Append("<devices>" & SecurityElement.Escape(fields(1).Trim()) & "</devices>")
            reply.Append("<status>" & SecurityElement.Escape(fields(2).Trim()) & "</status></line>")
        Next
        Return reply.Append("</voiceguideMsg>").ToString()
    End Function

End Module
