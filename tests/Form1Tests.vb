Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' Drives the real Form1 on the test's thread, which pumps its messages. The tests of this one
''' class run one after another, as Form1 keeps its GUI thread in a Shared field.
''' </summary>
Public Class Form1Tests

    ' What the loopback server answers to each request; a test changes it to change the lines.
    Private reply As String

    ' A reply with one line per status, ids from 1.
    Private Shared Function LinesReply(ByVal ParamArray statuses As String()) As String
        Dim lines As New StringBuilder("<voiceguideMsg>")
        For i As Integer = 0 To statuses.Length - 1
            lines.Append("<line><id>" & (i + 1) & "</id><devices>d</devices><status>" & statuses(i) & "</status></line>")
        Next
        Return lines.Append("</voiceguideMsg>").ToString()
    End Function

    ' A loopback listener that answers each linestatus request with the current reply.
    Private Function StartServer() As Integer
        ' Port 0 lets the system pick a free port, so tests do not collide; the chosen port is
        ' read back from LocalEndpoint when the method returns.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim server As New Thread(
            Sub()
                ' Only one client is accepted, and the listener stops once that connection ends,
                ' so each test needs its own server for its one form.
                Using client As TcpClient = listener.AcceptTcpClient()
                    Dim stream As NetworkStream = client.GetStream()
                    Dim buffer(1023) As Byte
                    Try
                        Dim n As Integer = stream.Read(buffer, 0, buffer.Length)
                        While n > 0
                            ' The whole read is compared with the exact request text, so a request
                            ' split over two reads, or two requests in one read, gets no answer.
                            If Encoding.ASCII.GetString(buffer, 0, n) = "<request><type>linestatus</type></request>" Then
                                ' The reply field is read at each request rather than once at
                                ' start, which is how a test that reassigns it changes the answer
                                ' to the next poll.
                                Dim bytes As Byte() = Encoding.ASCII.GetBytes(reply)
                                stream.Write(bytes, 0, bytes.Length)
                            End If
                            n = stream.Read(buffer, 0, buffer.Length)
                        End While
                    Catch ex As IOException
                        ' The form's socket is reset when the run ends.
                    End Try
                End Using
                listener.Stop()
            End Sub)
        ' A background thread cannot keep the test process alive while it is still blocked in
        ' AcceptTcpClient or Read.
        server.IsBackground = True
        server.Start()
        Return CType(listener.LocalEndpoint, IPEndPoint).Port
    End Function

    Private Shared Function ShowForm() As Form1
        Dim form As New Form1()
        form.Show()
        ' One pump lets the form handle the messages from showing it before the assertions look at
        ' its controls.
        Application.DoEvents()
        Return form
    End Function

    ' Pumps the form's messages until done holds or ten seconds pass.
    Private Shared Function PumpUntil(ByVal done As Func(Of Boolean)) As Boolean
        ' The ten-second deadline stops a condition that never holds from hanging the run. The
        ' final call to done() still counts a condition that became true on the last pump.
        Dim deadline As DateTime = DateTime.Now.AddSeconds(10)
        While Not done() AndAlso DateTime.Now < deadline
            Application.DoEvents()
            ' Sleeping between pumps avoids a busy spin while the form's timers still get to fire.
            Thread.Sleep(10)
        End While
        Return done()
    End Function

    Private Shared Function Connect(ByVal form As Form1, ByVal port As Integer) As Form1
        form.txtPort.Text = CStr(port)
        form.btnConnect.PerformClick()
        Return form
    End Function

    <Fact>
    Public Sub StartShowsColumnsAndRefreshChoices()
        Using form As Form1 = ShowForm()
            Assert.Equal("Device", form.ListView1.Columns(0).Text)
            Assert.Equal("Status", form.ListView1.Columns(1).Text)
            Assert.Equal(10, form.cmbRefreshInterval.Items.Count)
            Assert.Equal("1 second", form.cmbRefreshInterval.SelectedItem)
            Assert.True(form.cmbRefreshInterval.Right <= form.ClientSize.Width)
        End Using
    End Sub

    <Fact>
    Public Sub ConnectPollsAndUpdatesRowsInPlace()
        reply = LinesReply("Idle", "Ringing")
        Using form As Form1 = Connect(ShowForm(), StartServer())
            ' The test expects the button to change to Connected and turn disabled as soon as the
            ' click returns, before any reply has arrived.
            Assert.Equal("Connected", form.btnConnect.Text)
            Assert.False(form.btnConnect.Enabled)
            ' Rows arrive only after an asynchronous poll, so the test pumps messages until both
            ' rows exist.
            Assert.True(PumpUntil(Function() form.ListView1.Items.Count = 2))
            Dim row As ListViewItem = form.ListView1.Items(1)
            Assert.Equal("2", row.Text)
            Assert.Equal("Ringing", row.SubItems(1).Text)

            reply = LinesReply("Idle", "Connected")
            Assert.True(PumpUntil(Function() row.SubItems(1).Text = "Connected"))
            ' Assert.Same requires the very same ListViewItem object to remain, so a status change
            ' must update the row in place rather than rebuild the list.
            Assert.Same(row, form.ListView1.Items(1))
            Assert.Equal(2, form.ListView1.Items.Count)
            Assert.NotEqual("Last Update: none", form.lblLastUpdate.Text)
        End Using
    End Sub

    <Fact>
    Public Sub OverflowReplyBacksOffAndNextCleanReplyRestores()
        reply = LinesReply("Idle")
        Using form As Form1 = Connect(ShowForm(), StartServer())
            Assert.True(PumpUntil(Function() form.ListView1.Items.Count = 1))
            ' A second opening root tag is appended to an otherwise complete reply. The form is
            ' then expected to slow polling to 5000 ms, keep the timer running and leave the row
            ' at Idle instead of taking Ringing.
            reply = LinesReply("Ringing") & "<voiceguideMsg>"
            Assert.True(PumpUntil(Function() form.timerStatusPoll.Interval = 5000))
            Assert.True(form.timerStatusPoll.Enabled)
            Assert.Equal("Idle", form.ListView1.Items(0).SubItems(1).Text)

            reply = LinesReply("Connected")
            Assert.True(PumpUntil(Function() form.ListView1.Items(0).SubItems(1).Text = "Connected"))
            ' The next clean reply must bring polling back to 1000 ms, the "1 second" default.
            Assert.Equal(1000, form.timerStatusPoll.Interval)
        End Using
    End Sub

    <Fact>
    Public Sub BadReplyIsReportedAndPollingGoesOn()
        reply = LinesReply("Idle")
        Using form As Form1 = Connect(ShowForm(), StartServer())
            Assert.True(PumpUntil(Function() form.ListView1.Items.Count = 1))
            ' One reply that does not parse, one whose line lacks its status; each opens a box,
            ' which this timer closes.
            Dim boxes As Integer = 0
            ' Each error box blocks the pump. This timer still ticks inside the box's own message
            ' loop, closes the first open form that is not the tested one, and counts it.
            Using closer As New System.Windows.Forms.Timer With {.Interval = 100}
                AddHandler closer.Tick,
                    Sub()
                        For Each open As Form In Application.OpenForms
                            If open IsNot form Then
                                open.Close()
                                boxes += 1
                                Exit For
                            End If
                        Next
                    End Sub
                closer.Start()
                ' The line element is never closed, so the reply fails to parse; the reply after
                ' it parses but its line has no status.
                reply = "<voiceguideMsg><line></voiceguideMsg>"
                Assert.True(PumpUntil(Function() boxes = 1))
                reply = "<voiceguideMsg><line><id>1</id><devices>d</devices></line></voiceguideMsg>"
                Assert.True(PumpUntil(Function() boxes = 2))
            End Using
            ' After both errors, polling must carry on and pick up a new status.
            reply = LinesReply("Ringing")
            Assert.True(PumpUntil(Function() form.ListView1.Items(0).SubItems(1).Text = "Ringing"))
        End Using
    End Sub

    <Fact>
    Public Sub ReplyLongerThanOneReadBuildsAllRows()
        ' Forty lines of about 64 characters each come to well over 1024 bytes, so the reply
        ' cannot come in one read into a 1024-byte buffer and has to be gathered across several.
        reply = LinesReply(Enumerable.Repeat("Idle", 40).ToArray())
        Assert.True(reply.Length > 1024)
        Using form As Form1 = Connect(ShowForm(), StartServer())
            Assert.True(PumpUntil(Function() form.ListView1.Items.Count = 40))
            Assert.Equal("40", form.ListView1.Items(39).Text)
        End Using
    End Sub

    <Fact>
    Public Sub RefreshIntervalSetsThePollTimer()
        Using form As Form1 = ShowForm()
            ' The test expects "Disabled" to stop the timer, and "2 seconds" to set it to 2000 ms
            ' and start it again.
            form.cmbRefreshInterval.SelectedItem = "Disabled"
            Assert.False(form.timerStatusPoll.Enabled)
            form.cmbRefreshInterval.SelectedItem = "2 seconds"
            Assert.Equal(2000, form.timerStatusPoll.Interval)
            Assert.True(form.timerStatusPoll.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub ResizeKeepsDropDownRightAlignedWithList()
        Using form As Form1 = ShowForm()
            Dim listWidth As Integer = form.ListView1.Width
            ' When the form is widened by 200, the list must grow, the drop-down's right edge must
            ' stay flush with the list, and the label must end exactly where the drop-down begins.
            form.Width += 200
            Assert.True(form.ListView1.Width > listWidth)
            Assert.Equal(form.ListView1.Right, form.cmbRefreshInterval.Right)
            Assert.Equal(form.cmbRefreshInterval.Left, form.lblRefreshInterval.Right)
        End Using
    End Sub

End Class
