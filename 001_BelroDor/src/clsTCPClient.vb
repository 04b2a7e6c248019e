' Runs a TCP connection behind the clsGenericPort interface, either by connecting out to the host
' and port in PortSettings or by taking over a TcpClient handed to AcceptConnection. Once
' connected, a send thread drains SendList every 5 ms under SendLock. A receive thread reads the
' stream and splits the text into strEOM-terminated messages for TripDataReceived. Either thread
' sets boolPortErrorOrRemoteClosed when it stops; timTestOpen checks that flag every 250 ms, then
' stops the sender, drops the client and connects again. A failed connect attempt is retried by
' timReconnect after 2 seconds.
Imports System.Net.Sockets
Imports System.Threading

Friend Class clsTCPClient
    Inherits clsGenericPort
    Implements IDisposable

    ''' <summary>
    ''' Nothing means no connection and no attempt in progress; Connect only starts an attempt while
    ''' it is Nothing, and ConnectCallback compares against it to detect attempts that have been
    ''' superseded.
    ''' </summary>
    Friend WinsockClient As TcpClient
    Private threadReceive As Thread
    Private streamSocket As NetworkStream
    Private SocketID As Long
    Private threadSend As Thread
    ''' <summary>
    ''' Written by SendData and emptied by the send thread; both touch it only while holding
    ''' SendLock as writer.
    ''' </summary>
    Friend SendList As New Queue
    Friend SendLock As New ReaderWriterLock()

    ''' <summary>
    ''' Set by either I/O thread when it ends, and read by timTestOpen_Elapsed, which clears it and
    ''' reconnects.
    ''' </summary>
    Private boolPortErrorOrRemoteClosed As Boolean

    ''' <summary>
    ''' Polls every 250 ms for the flag above; it is enabled only once a connection is up.
    ''' </summary>
    Private WithEvents timTestOpen As New System.Timers.Timer(250)
    ''' <summary>
    ''' Used as a one-shot timer: it is enabled after a failed connect and disables itself on its
    ''' first tick.
    ''' </summary>
    Private WithEvents timReconnect As New System.Timers.Timer(2000)

    Friend RemoteHost As String

    Friend Delegate Sub ProcessReceivedData(ByVal strData As String, ByVal lngID As Long)
    Friend ReceivedDataCallback As ProcessReceivedData

    Friend Event RemotePortClosed(ByVal ClientPort As TcpClient)

    Friend Delegate Sub ReportClosedClientConnection(ByVal ClientPort As clsTCPClient)
    Friend ClosedClientReport As ReportClosedClientConnection

    ''' <summary>
    ''' Message terminator used by the receive thread instead of PortInfo.PortEOM; when it is empty,
    ''' data passes through without being split.
    ''' </summary>
    Friend strEOM As String
    ''' <summary>
    ''' Tells the current send thread to exit; ConnectCallback clears it before starting a new send
    ''' thread.
    ''' </summary>
    Private boolAbort As Boolean = False

    ''' <summary>
    ''' Reports whether the client is connected, then a tab and the settings string; a client that
    ''' is still connecting counts as not connected.
    ''' </summary>
    Friend Overrides ReadOnly Property PortState() As String
        Get
            If Not WinsockClient Is Nothing Then
                If WinsockClient.Connected Then
                    Return "TCPClient Connected" & vbTab & PortInfo.PortSettings
                Else
                    Return "TCPClient Not Connected" & vbTab & PortInfo.PortSettings
                End If
            Else
                Return "TCPClient Not Connected" & vbTab & PortInfo.PortSettings
            End If
        End Get
    End Property


    ''' <summary>
    ''' Restarts the connection only if a client exists and the settings changed; with no client,
    ''' the next Connect picks up the new settings. A state event is raised in either case.
    ''' </summary>
    Friend Overrides Sub PortInfoChanged(ByVal OldInfo As clsPortInfo)
        Dim boolConnect As Boolean
        Try
            If Not WinsockClient Is Nothing Then
                If Not WinsockClient.Connected Then boolConnect = True
                If PortInfo.PortSettings <> OldInfo.PortSettings Then
                    ' Closing through PortOpen also turns off timTestOpen before the client is
                    ' replaced.
                    If WinsockClient.Connected Then Me.PortOpen = False
                    WinsockClient = Nothing
                    Me.Connect()
                End If
            End If
            TripPortStateChanged(PortState, PortInfo.PortID)
        Catch ex As Exception
            Throw New Exception("TCP Client Port Port Info Changed Error - " & Err.Description)
        End Try
    End Sub

    Friend Overrides Property PortOpen() As Boolean
        Get
            Try
                If Not WinsockClient Is Nothing Then
                    If WinsockClient.Connected Then Return True Else Return False
                Else
                    Return False
                End If
            Catch ex As Exception
                Throw New Exception("TCP Client Port Get PortOpen Error - " & Err.Description)
            End Try
        End Get
        Set(ByVal value As Boolean)
            Try
                ' A false value with no client, or a true value on a connected client, does
                ' nothing. A client that exists but is not yet connected keeps its pending
                ' attempt, since Connect returns at once while WinsockClient is set.
                If WinsockClient Is Nothing Then
                    If value Then Call Connect()
                Else
                    If WinsockClient.Connected Then
                        If Not value Then
                            timTestOpen.Enabled = False
                            WinsockClient.Close()
                            ' Cleared so that opening the port again connects anew.
                            WinsockClient = Nothing
                            TripPortStateChanged(PortState, PortInfo.PortID)
                        End If
                    Else
                        If value Then Call Connect()
                    End If
                End If
            Catch ex As Exception
                Throw New Exception("TCP Client Port PortOpen Error - " & Err.Description)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Starts an asynchronous connect and returns at once, leaving the outcome to ConnectCallback.
    ''' PortSettings is read as host then port, e.g. "host,4000" connects to port 4000 on that host.
    ''' </summary>
    Friend Sub Connect()
        Dim strParts() As String
        Try
            If WinsockClient Is Nothing Then
                ' Cleared for the new connection; timTestOpen_Elapsed reconnects whenever it finds
                ' this flag set.
                boolPortErrorOrRemoteClosed = False
                WinsockClient = New TcpClient()
                strParts = Split(PortInfo.PortSettings, ",")
                ' With fewer than two fields no attempt starts, but the new client stays in
                ' WinsockClient, so later Connect calls do nothing until it is cleared.
                If strParts.GetUpperBound(0) >= 1 Then
                    ' The client itself is passed as the async state, which ConnectCallback
                    ' compares with the current WinsockClient.
                    WinsockClient.BeginConnect( _
                        strParts(0), CInt(strParts(1)), _
                            New AsyncCallback(AddressOf ConnectCallback), WinsockClient)

                End If
            End If
        Catch ex As Exception
            Throw New Exception("TCP Client Port Connect Error - " & Err.Description)
        End Try
    End Sub

    Private Sub ConnectCallback(ByVal ar As System.IAsyncResult)
        Try
            ' A client that was replaced or dropped while it connected is only closed.
            If ar.AsyncState IsNot WinsockClient Then ar.AsyncState.Close() : Exit Sub
            ' Connected is false here when the attempt failed.
            If WinsockClient.Connected Then
                ' This one stream is shared by both I/O threads.
                streamSocket = WinsockClient.GetStream 'make sure to close this
                ' Cleared before the new send thread first looks at it.
                boolAbort = False

                'make a thread to send (multiple TCP writes can be blocking)
                'multiple TCP reads may be blocking , so we need an IO pump for that too
                threadSend = New Thread(AddressOf SendThreadEntry)
                threadSend.Start()
                threadReceive = New Thread(AddressOf ReceiveThreadEntry)
                threadReceive.Start()

                ' Monitoring starts only at this point; after a failed attempt it stays off and
                ' the retry is left to timReconnect.
                timTestOpen.Enabled = True
                TripPortStateChanged(PortState, PortInfo.PortID)
                ' Init data is queued like any other send, so it goes out on the send thread's
                ' next pass.
                If PortInfo.PortInitData <> vbNullString Then SendData(PortInfo.PortInitData)
            Else
                ' Closing and dropping the client lets the next Connect proceed. timReconnect
                ' retries after 2 seconds, so failures repeat every 2 seconds until one succeeds.
                WinsockClient.Close()
                WinsockClient = Nothing
                timReconnect.Enabled = True
            End If
        Catch ex As Exception
            Throw New Exception("TCP Client Port Connect Callback Error - " & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Takes over a client that is already connected and starts the same two I/O threads and
    ''' monitoring as a successful outbound connect. Unlike ConnectCallback, it neither clears
    ''' boolAbort nor raises a state event.
    ''' </summary>
    Friend Sub AcceptConnection(ByRef objClient As TcpClient)
        Try
            If Not objClient Is Nothing Then
                WinsockClient = objClient      ' Accepts a waiting connection.
                ' Grabs the NetworkStream used to send data.

                streamSocket = WinsockClient.GetStream 'make sure to close this

                'make a thread to send (multiple TCP writes can be blocking)
                'multiple TCP reads may be blocking , so we need an IO pump for that too
                threadSend = New Thread(AddressOf SendThreadEntry)
                threadSend.Start()
                threadReceive = New Thread(AddressOf ReceiveThreadEntry)
                threadReceive.Start()

                timTestOpen.Enabled = True
            End If
        Catch ex As Exception
            Throw New Exception("TCP Client Port Accept Connection Error - " & Err.Description)
        End Try
    End Sub


    ''' <summary>
    ''' Every 5 ms it exits if aborted or disconnected. Otherwise it moves the queued strings into a
    ''' local queue under the writer lock and writes them after releasing the lock, so SendData is
    ''' not held up by a slow socket write.
    ''' </summary>
    Protected Sub SendThreadEntry()
        Dim strTempData As String
        Dim LocalSendList As New Queue
        Dim encoding As New System.Text.ASCIIEncoding

        Try
            Do
                Thread.Sleep(5)
                If boolAbort Then
                    boolPortErrorOrRemoteClosed = True
                    Exit Sub
                End If

                If WinsockClient Is Nothing Then
                    boolPortErrorOrRemoteClosed = True
                    Exit Sub
                Else
                    If Not WinsockClient.Connected Then
                        boolPortErrorOrRemoteClosed = True
                        Exit Sub
                    End If
                End If
                'Tran blocks for more data
                SendLock.AcquireWriterLock(-1)
                LocalSendList.Clear()
                For Each strTempData In SendList
                    LocalSendList.Enqueue(strTempData)
                Next
                SendList.Clear()

                SendLock.ReleaseWriterLock()

                For Each strTempData In LocalSendList
                    ' ASCII gives one byte per character, so Len equals the byte count; characters
                    ' outside ASCII are sent as '?'.
                    streamSocket.Write(encoding.GetBytes(strTempData), 0, Len(strTempData))
                Next

            Loop

        Catch ex As Exception
            ' Any write failure ends the thread and leaves the reconnect to timTestOpen.
            boolPortErrorOrRemoteClosed = True
        End Try
    End Sub

    ''' <summary>
    ''' Runs until the remote end closes (a read of 0 bytes), the socket disconnects, or a read
    ''' fails with the socket gone, then flags the port for timTestOpen.
    ''' </summary>
    Protected Sub ReceiveThreadEntry()
        Dim DataArray() As Byte
        Dim BytesRead As Integer
        ' Local to this thread, so a partial message still buffered when the connection ends is
        ' discarded.
        Dim IncomingData As New System.Text.StringBuilder()
        Dim IncomingDataString As String
        Dim MessageArray() As String
        Dim CompleteMessage As Boolean
        Dim UpperBound As Integer
        Dim Position As Integer

        ' ReDim takes an upper bound, so the array has ReceiveBufferSize + 1 elements, one more
        ' than any read asks for.
        ReDim DataArray(WinsockClient.ReceiveBufferSize)
        Do
            Try
                'This will block
                BytesRead = streamSocket.Read(DataArray, 0, WinsockClient.ReceiveBufferSize)

                If Not WinsockClient.Connected Or BytesRead = 0 Then
                    Exit Do
                Else
                    If Not strEOM = vbNullString Then
                        Try
                            'If EOM is defined, buffer data until it shows up completely
                            IncomingData.Append(System.Text.Encoding.ASCII.GetString(DataArray, 0, BytesRead))
                            IncomingDataString = IncomingData.ToString
                            If InStr(IncomingDataString, strEOM) > 0 Then
                                ' we have a full message

                                ' if the message ends with an EOM
                                CompleteMessage = False
                                ' Example with strEOM ";": "X;Y" trips "X;" and keeps Y, while
                                ' "X;Y;" trips "X;" and "Y;" and keeps nothing.
                                If Right$(IncomingDataString, Len(strEOM)) = strEOM Then
                                    CompleteMessage = True
                                    IncomingDataString = Left$(IncomingDataString, Len(IncomingDataString) - Len(strEOM))
                                End If
                                ' Split it up into messages
                                MessageArray = Split(IncomingDataString, strEOM)
                                ' Trip the data received for everything except the EOM
                                IncomingData.Length = 0
                                If Not CompleteMessage Then
                                    ' if not, the last message is a continuation of the next
                                    UpperBound = MessageArray.GetUpperBound(0) - 1
                                    IncomingData.Append(MessageArray(MessageArray.GetUpperBound(0)))
                                Else
                                    UpperBound = MessageArray.GetUpperBound(0)
                                End If
                                For Position = 0 To UpperBound
                                    IncomingDataString = MessageArray(Position) & strEOM
                                    TripDataReceived(IncomingDataString, PortInfo.PortID)
                                Next
                            End If
                        Catch ex As Exception
                            ' Kill the anomaly
                            IncomingData.Length = 0
                        End Try
                    Else ' no EOM string is defined, process the data as it comes
                        ' Each chunk goes out as it was read, so one message may arrive split
                        ' across several events, or several messages may arrive in one.
                        IncomingDataString = System.Text.Encoding.ASCII.GetString(DataArray, 0, BytesRead)
                        TripDataReceived(IncomingDataString, PortInfo.PortID)
                    End If
                End If
            Catch ex As Exception 'trap any errors during streamSocket.Read

                ' After a read error the loop keeps reading unless the client is gone or its
                ' socket is closed or no longer connected.
                If WinsockClient Is Nothing Then
                    Exit Do
                Else
                    If WinsockClient.Client Is Nothing OrElse Not WinsockClient.Client.Connected Then
                        Exit Do
                    End If
                End If
            End Try
        Loop

        ' Set on every exit from the loop, including a close started by Dispose or timTestOpen.
        boolPortErrorOrRemoteClosed = True

    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' The timers are stopped first so that nothing reconnects, and closing the client
        ' ends its stream and both I/O threads.
        timTestOpen.Enabled = False
        timReconnect.Enabled = False
        If PortOpen Then WinsockClient.Close()
        WinsockClient = Nothing
        Finalize()
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' System.Timers.Timer raises this on a thread-pool thread. Setting boolAbort stops the send
    ''' thread, closing the client makes the receive thread's blocking Read fail, and Connect then
    ''' starts a fresh attempt with a new client.
    ''' </summary>
    Private Sub timTestOpen_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles timTestOpen.Elapsed
        Try
            If boolPortErrorOrRemoteClosed Then
                boolAbort = True
                timTestOpen.Enabled = False
                boolPortErrorOrRemoteClosed = False
                WinsockClient.Close()
                WinsockClient = Nothing
                Me.Connect()
                TripPortStateChanged(PortState, PortInfo.PortID)
            End If
        Catch ex As Exception
            Throw New Exception("TCP Client Test Open Timer Error - " & Err.Description)
        End Try

    End Sub

    ''' <summary>
    ''' Only queues the text, which the send thread writes. If the lock is not obtained within 100
    ''' ms, or the client is Nothing, the exception ends in the outer Catch and the data is dropped
    ''' with no error.
    ''' </summary>
    Friend Overrides Sub SendData(ByVal strData As String, Optional ByVal lngSubID As Long = -1)
        Try
            If WinsockClient.Connected Then
                SendLock.AcquireWriterLock(100)
                Try
                    SendList.Enqueue(strData)
                Catch ex As Exception
                Finally
                    SendLock.ReleaseWriterLock()
                End Try
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub timReconnect_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles timReconnect.Elapsed
        ' Turned off before Connect, so each tick makes a single attempt.
        timReconnect.Enabled = False
        Me.Connect()
    End Sub
End Class
