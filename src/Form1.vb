Imports System.Net
Imports System.Text
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Main window. Connects over TCP, sends a line-status request on each timer tick, and fills
''' ListView1 with one row per line from the XML reply.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' This also marks the back-off state. An interval equal to this value is read as "backed off"
    ''' in UiUpdate_OnRxVoiceguideMsg, and a user choice of "5 seconds" matches it too.
    ''' </summary>
    Private Const DROP_BACK_SPEED_ON_TRX_ERROR As Integer = 5000        '5 second

    ' ClientSocket variables
    Private sockVg As Socket = Nothing
    Private strRxWholeMessage As String

    Public Sub New()
        Try
            InitializeComponent()
            ' The constructor runs on the GUI thread, so this hash is what isMainThread compares
            ' against to decide whether a call must be marshalled.
            _mainThreadId = System.Threading.Thread.CurrentThread.GetHashCode
        Catch ex As Exception
            MsgBox("[NewWindowsForm]:" + ex.Message)
        End Try
    End Sub

    Public Shared Function isMainThread() As Boolean
        Try
            Dim nCurrentThreadId As Integer = System.Threading.Thread.CurrentThread.GetHashCode
            If nCurrentThreadId = _mainThreadId Then
                isMainThread = True
            Else
                isMainThread = False
            End If
        Catch ex As Exception
            MsgBox("[isMainThread]:" + ex.Message)
        End Try
    End Function

    Protected Delegate Sub HandleInitiateConnectionExceptionDelegate(ByVal ex As Exception)
    Protected Sub HandleInitiateConnectionException(ByVal ex As Exception)
        Try
            If Not isMainThread() Then
                ' Invoke blocks this thread until the GUI thread has run the handler.
                Me.Invoke(New HandleInitiateConnectionExceptionDelegate(AddressOf HandleInitiateConnectionException), New Object() {ex}) ' Re-Invoke the GUI thread
                Exit Sub
            End If
            ' A refused connection takes the short path, whatever the runtime's message text.
            ' Any other failure falls through to the full dump below.
            If TypeOf ex Is SocketException AndAlso CType(ex, SocketException).SocketErrorCode = SocketError.ConnectionRefused Then
                MsgBox("Connection could not be made. Check if VoiceGuide is running.")
                ListView1.Items.Clear()
                Exit Sub
            End If
            MsgBox(ex.GetType().ToString() + ":" + ex.Message + vbCrLf + ex.StackTrace.ToString())
        Catch ex2 As Exception
            MsgBox("[HandleInitiateConnectionException]:" + ex.Message)
        End Try
    End Sub

    Protected Delegate Sub HandleExceptionDelegate(ByVal ex As Exception)
    Protected Sub HandleException(ByVal ex As Exception)
        Try
            If Not isMainThread() Then
                Me.Invoke(New HandleExceptionDelegate(AddressOf HandleException), New Object() {ex}) ' Re-Invoke the GUI thread
                Exit Sub
            End If
            MsgBox("[HandleException]1:" + ex.GetType().ToString() + ":" + ex.Message + vbCrLf + ex.StackTrace.ToString())
        Catch ex2 As Exception
            MsgBox("[HandleException]2:" + ex.Message)
        End Try
    End Sub

    Private Sub btnConnect_Click(sender As Object, e As EventArgs) Handles btnConnect.Click
        Try
            ' A non-numeric port makes CInt throw. That lands in the Catch and the button stays
            ' enabled for another try.
            sockVg = ConnectSocket(txtIP.Text, CInt(txtPort.Text))
            If sockVg IsNot Nothing Then
                btnConnect.Text = "Connected"
                btnConnect.Enabled = False
                timerStatusPoll.Start()
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox("[btnConnect_Click]:" + ex.Message)
        End Try
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Try
            ListView1.View = View.Details
            ListView1.GridLines = True
            ListView1.FullRowSelect = True  'Clicking an item will select all subitem on that row
            ListView1.Columns.Add("Device", 100, HorizontalAlignment.Left)
            ListView1.Columns.Add("Status", -2, HorizontalAlignment.Left)
            cmbRefreshInterval.Items.Add("Disabled")
            cmbRefreshInterval.Items.Add("100ms")
            cmbRefreshInterval.Items.Add("200ms")
            cmbRefreshInterval.Items.Add("500ms")
            cmbRefreshInterval.Items.Add("1 second")
            cmbRefreshInterval.Items.Add("2 seconds")
            cmbRefreshInterval.Items.Add("5 seconds")
            cmbRefreshInterval.Items.Add("10 seconds")
            cmbRefreshInterval.Items.Add("20 seconds")
            cmbRefreshInterval.Items.Add("1 minute")
            ' Setting SelectedIndex raises SelectedIndexChanged, which sets the interval and
            ' starts the timer before any connection exists. Ticks then do nothing while sockVg is
            ' Nothing.
            cmbRefreshInterval.SelectedIndex = 4        ' 1 sec default
            timerStatusPoll.Interval = 1000
            cmbRefreshInterval.DropDownStyle = ComboBoxStyle.DropDownList       'Set User input to nothing (View only)
            Me.Text = "VoiceGuide Status Monitor v1.2"
            ' Autoscaling after InitializeComponent moves what Form1_Resize placed; place it again.
            Form1_Resize(Me, EventArgs.Empty)
        Catch ex As Exception
            MsgBox("[Form1_Load]:" + ex.Message)
        End Try
    End Sub

    Private Sub Form1_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        Try
            'Readjust Control positions
            ListView1.Width = Me.Width - 10
            ' Resize can fire before Form1_Load adds the columns, when Columns(1) does not exist
            ' yet. The failure is swallowed here.
            Try
                ' A width of -2 sizes the Status column to fill the rest of the list's width.
                ListView1.Columns.Item(1).Width = -2
            Catch ex2 As Exception
            End Try
            ' Keeps the drop-down right-aligned with the list, and its label just left of it.
            cmbRefreshInterval.Left = ListView1.Left + ListView1.Width - cmbRefreshInterval.Width
            lblRefreshInterval.Left = cmbRefreshInterval.Left - lblRefreshInterval.Width
        Catch ex As Exception
            MsgBox("[Form1_Resize]:" + ex.Message)
        End Try
    End Sub

    Private Sub ListView1_ClientSizeChanged(sender As Object, e As EventArgs)
        Try
            ListView1.Columns.Item(1).Width = -2
        Catch ex As Exception
            MsgBox("[ListView1_ClientSizeChanged]:" + ex.Message)
        End Try
    End Sub

    Private Function ConnectSocket(ByVal server As String, ByVal port As Integer) As Socket
        Try
            Dim s As Socket = Nothing
            Dim hostEntry As IPHostEntry = Nothing
            Dim lastError As SocketException = Nothing

            'Get host related info.
            hostEntry = Dns.GetHostEntry(server)

            'Loop through the AddressList to obtain the supported AddressFamily. 
            'This is to avoid an exception that occurs when the host IP Address 
            'is not compatible with the address family 
            '(typically in the IPv6 case).
            For Each address As IPAddress In hostEntry.AddressList
                Dim ipe As New IPEndPoint(address, port)
                Dim tempSocket As New Socket(ipe.AddressFamily, SocketType.Stream, ProtocolType.Tcp)

                ' A refused or failed Connect goes on to the next address in the list.
                Try
                    tempSocket.Connect(ipe)
                Catch ex As SocketException
                    tempSocket.Close()
                    lastError = ex
                    Continue For
                End Try

                If tempSocket.Connected Then
                    s = tempSocket
                    Exit For
                Else
                    tempSocket.Close()
                    MsgBox("[ConnectSocket]:Connection could not be made to " + server + " : " + CStr(port))
                    Continue For
                End If

            Next address

            ' When no address connected, the last refused or failed Connect goes to the Catch below.
            If s Is Nothing AndAlso lastError IsNot Nothing Then
                Throw lastError
            End If
            ' Otherwise Nothing, as when the address list is empty.
            Return s

        Catch ex As Exception
            HandleInitiateConnectionException(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 on success or the SocketException error code on a socket failure. Any other
    ''' exception shows a box and returns the default 0.
    ''' </summary>
    Public Function SocketTx(ByRef sock As Socket, ByVal strTx As String) As Integer
        Try
            Dim msgTx As Byte() = Encoding.UTF8.GetBytes(strTx)

            Try
                ' Send the message to the connected TcpServer.
                sock.Send(msgTx)

            Catch e As SocketException
                Console.WriteLine("{0} Error code: {1}.", e.Message, e.ErrorCode)
                Return e.ErrorCode
            End Try

            Return 0

        Catch ex As Exception
            MsgBox("[SocketTx]:" + ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Runs on a thread-pool thread, not the GUI thread. UiUpdate_OnRxVoiceguideMsg marshals
    ''' itself.
    ''' </summary>
    Public Sub SocketRxCallback(ByVal ar As IAsyncResult)
        Dim strRx As String = String.Empty

        Try
            Dim state As StateObject = CType(ar.AsyncState, StateObject)
            Dim handler As Socket = state.workSocket
            ' Zero bytes means the peer closed. Nothing is done and no further receive is posted.
            Dim bytesRead As Integer = handler.EndReceive(ar)
            If bytesRead > 0 Then
                ' There might be more data, so store the data received so far.
                state.sb.Append(Encoding.ASCII.GetString(state.buffer, _
                    0, bytesRead))
                ' Check for end-of-file tag. If it is not there, read 
                ' more data.
                strRx = state.sb.ToString()
                ' The reply counts as complete once the closing tag appears anywhere in the text
                ' gathered so far, across any number of 1024-byte reads.
                If strRx.IndexOf("</voiceguideMsg>") > -1 Then
                    UiUpdate_OnRxVoiceguideMsg(strRx)
                Else
                    ' Not all data received. Get more.
                    handler.BeginReceive(state.buffer, 0, 1024, 0, _
                        AddressOf SocketRxCallback, state)
                End If
            End If
        Catch ex As Exception
            MsgBox("[SocketRxCallback]:" + ex.Message)
        End Try
    End Sub

    Protected Delegate Sub UiUpdate_OnRxVoiceguideMsgDelegate(ByVal strRx As String)
    ''' <summary>
    ''' strRx always contains the 16-character closing tag here, so Substring cannot go negative.
    ''' </summary>
    Protected Sub UiUpdate_OnRxVoiceguideMsg(ByVal strRx As String)
        Dim doc As New System.Xml.XmlDocument()

        If isMainThread() = False Then
            Me.Invoke(New UiUpdate_OnRxVoiceguideMsgDelegate(AddressOf UiUpdate_OnRxVoiceguideMsg), New Object() {strRx})  ' Re-Invoke the GUI thread
            Exit Sub
        End If

        'Check the $strRx vars for overflow
        If strRx.Substring(strRx.Length - 16, 16) <> "</voiceguideMsg>" Then
            'If we have an overflow, then backoff from our polling a bit
            timerStatusPoll.Interval = DROP_BACK_SPEED_ON_TRX_ERROR
            ' Text after the closing tag, such as the start of another reply, is treated as
            ' overflow. The whole reply is dropped and the poll goes on at the back-off interval.
            If cmbRefreshInterval.SelectedItem.ToString <> "Disabled" Then
                timerStatusPoll.Start()
            End If
            Exit Sub
        Else
            'else reset our polling speed to what it used to be 
            If timerStatusPoll.Interval = DROP_BACK_SPEED_ON_TRX_ERROR Then
                ' Leaves back-off only when the interval still equals the back-off value.
                setTimerStatusPollIntervalAsPerDropdownBox()
            End If
        End If

        'Make sure to use Xml-Doc Parsing. Don't use String Parsing to keep the code robust and 
        'expandable

        'Parse the XML
        Dim node As System.Xml.XmlNode
        Dim nodeList As System.Xml.XmlNodeList
        Dim xmlstring As String
        Try
            ' The reply may hold several top-level elements. Wrapping them in root gives LoadXml
            ' the single root element XML requires.
            xmlstring = ("<?xml version=""1.0"" ?><root>" + strRx + "</root>")
            doc.LoadXml(xmlstring)
        Catch ex As Exception
            MsgBox("[UiUpdate_OnRxVoiceguideMsg]1: " + ex.Message + vbCrLf + strRx)
            ' A bad reply is dropped; polling goes on once the box is closed.
            If cmbRefreshInterval.SelectedItem.ToString <> "Disabled" Then
                timerStatusPoll.Start()
            End If
            Exit Sub
        End Try

        'Populate our Listview
        Try
            nodeList = doc.SelectNodes("//line")
            Dim lvitm As ListViewItem
            Dim strLineId As String
            Dim strLineDevices As String
            Dim strLineStatus As String

            ' The first reply, and any reply with another number of lines, builds the rows. A reply
            ' with the same number of lines updates the rows in place, by position.
            If ListView1.Items.Count <> nodeList.Count Then
                'starting situation
                ListView1.Items.Clear()
                For Each node In nodeList
                    ' SelectSingleNode returns Nothing when the child is missing. InnerText then
                    ' throws, and the Catch below ends the update.
                    strLineId = node.SelectSingleNode("id").InnerText()
                    strLineStatus = node.SelectSingleNode("status").InnerText()
                    lvitm = New ListViewItem()
                    lvitm.Checked = False
                    lvitm.Text = strLineId
                    lvitm.ToolTipText = "Line Name or ID"
                    lvitm.SubItems.Add(strLineStatus)
                    ListView1.Items.Add(lvitm)
                Next
            Else
                'Later process routine. Update the existing listview info, dont delete and re-add again, as that causes a lot of visual flickering
                Dim nCounter As Integer = 0
                For Each node In nodeList
                    strLineId = node.SelectSingleNode("id").InnerText()
                    ' The update path also requires a devices child, which the first pass does
                    ' not.
                    strLineDevices = node.SelectSingleNode("devices").InnerText()
                    strLineStatus = node.SelectSingleNode("status").InnerText()

                    lvitm = ListView1.Items(nCounter)
                    ' Only changed text is written, so unchanged rows are not repainted.
                    If lvitm.Text <> strLineId Then
                        lvitm.Text = strLineId
                    End If
                    If lvitm.SubItems(1).Text <> strLineStatus Then
                        lvitm.SubItems(1).Text = strLineStatus
                    End If
                    nCounter = nCounter + 1
                Next
            End If

            lblLastUpdate.Text = "Last Update: " + Now.ToLocalTime

            ' The timer restarts only once the reply is handled, keeping at most one request
            ' outstanding.
            If cmbRefreshInterval.SelectedItem.ToString <> "Disabled" Then
                timerStatusPoll.Start()
            End If
        Catch ex As Exception
            MsgBox("[UiUpdate_OnRxVoiceguideMsg]2: " + ex.Message)
            If cmbRefreshInterval.SelectedItem.ToString <> "Disabled" Then
                timerStatusPoll.Start()
            End If
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' "Disabled" turns the timer off. Every other choice sets only Interval and leaves starting to
    ''' the caller.
    ''' </summary>
    Private Sub setTimerStatusPollIntervalAsPerDropdownBox()
        Try
            Select Case cmbRefreshInterval.SelectedItem.ToString
                Case "Disabled"
                    timerStatusPoll.Enabled = False
                Case "100ms"
                    timerStatusPoll.Interval = 100
                Case "200ms"
                    timerStatusPoll.Interval = 200
                Case "500ms"
                    timerStatusPoll.Interval = 500
                Case "1 second"
                    timerStatusPoll.Interval = 1000
                Case "2 seconds"
                    timerStatusPoll.Interval = 2000
                Case "5 seconds"
                    timerStatusPoll.Interval = 5000
                Case "10 seconds"
                    timerStatusPoll.Interval = 10000
                Case "20 seconds"
                    timerStatusPoll.Interval = 20000
                Case "1 minute"
                    timerStatusPoll.Interval = 60000
            End Select
        Catch ex As Exception
            MsgBox("[setTimerStatusPollIntervalAsPerDropdownBox]: " + ex.Message)
        End Try
    End Sub

    Private Sub cmbRefreshInterval_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbRefreshInterval.SelectedIndexChanged
        Try
            setTimerStatusPollIntervalAsPerDropdownBox()
            If cmbRefreshInterval.SelectedItem.ToString = "Disabled" Then
                timerStatusPoll.Enabled = False
            Else
                timerStatusPoll.Enabled = True
                timerStatusPoll.Start()
            End If
        Catch ex As Exception
            MsgBox("[ListView1_ClientSizeChanged]: " + ex.Message)
        End Try
    End Sub

    Private Sub timerStatusPoll_Tick(sender As Object, e As EventArgs) Handles timerStatusPoll.Tick
        Try
            ' Stopped until the reply is processed (see the Start in UiUpdate_OnRxVoiceguideMsg),
            ' so a slow server never gets overlapping requests.
            timerStatusPoll.Stop()
            If sockVg IsNot Nothing Then

                'IMPORTANT - A connected socket is ASYNC by definition,
                'If ($sock.BeginReceive() is not called properly in advance all, the below TX
                'will be lost. This could affect our polling.
                'It makes sense to precede the $sock.Send with $sock.BeginReceive.
                'BeginReceive will act like a passive listen and the data will be handled by our Rx Callback
                Dim state As StateObject = New StateObject()
                state.workSocket = sockVg
                ' The receive is posted before the send so the reply has a pending read to land
                ' in. Each tick uses a fresh StateObject, so no text carries over between replies.
                sockVg.BeginReceive(state.buffer, 0, 1024, 0, _
                    AddressOf SocketRxCallback, state)
                ' The return code is not checked. A failed send leaves the posted receive waiting
                ' and the timer stopped.
                SocketTx(sockVg, "<request><type>linestatus</type></request>")
            End If
        Catch ex As Exception
            MsgBox("[timerStatusPoll_Tick]: " + ex.Message)
        End Try
    End Sub

	Public Const Port_RemoteVG As Integer = 14710
	Public Const Port_LocalListening As Integer = 14711

	Dim _listener As TcpListener
	Public Event ShowMessage(ByVal message As System.Windows.Forms.Message)

	' Catch the main Thread ID first time app comes up
	Private Shared _mainThreadId As Integer = Nothing


	Private Sub lblLastUpdate_Click(sender As System.Object, e As System.EventArgs) Handles lblLastUpdate.Click

	End Sub
End Class
