Option Explicit On 

Imports System.Net.Sockets
Imports System.Threading

Friend Class clsTCPServer
    Inherits clsGenericPort
    Implements IDisposable
    'Class representing our Server object.

    Private WinsockListen As TcpListener    'Winsock class for listening
    Private threadListener As Thread        'Listener class thread
    Private collClients As Collection       'Collection of TCPClient classes once connected
    Private SendLock As New ReaderWriterLock    'lock so does not send after closed

    Friend Overrides ReadOnly Property PortState() As String
        Get
            ' Returns the number of connections present
            If Me.WinsockListen IsNot Nothing Then
                Return "TCPServer Listening - " & collClients.Count & " Clients Connected" & vbTab & Me.PortInfo.PortSettings
            Else : Return "TCPServer Not Connected" & vbTab & Me.PortInfo.PortSettings
            End If
        End Get
    End Property

    Friend Overrides Sub PortInfoChanged(ByVal OldInfo As clsPortInfo)
        ' Portinfo has been changed - reopen
        Try
            Dim boolPortWasOpened As Boolean        ' Should we start the port again

            ' might be better just to leave - only change if settings changed

            ' Work with portinfo
            If Me.WinsockListen IsNot Nothing Then boolPortWasOpened = True     ' Was present was wasn't it :)
            If Me.PortInfo.PortSettings <> OldInfo.PortSettings Then
                Me.CloseAll()
                If boolPortWasOpened Then
                    Me.Listen()
                End If
            End If

            Me.TripPortStateChanged(Me.PortState, Me.PortInfo.PortID)        ' Set port open as flag

        Catch ex As Exception
            Throw New Exception("TCP Server PortInfo Changed Error - " & Err.Description)
        End Try
    End Sub

    Friend Overrides Property PortOpen() As Boolean
        Get
            If Me.WinsockListen Is Nothing Then Return False Else Return True
        End Get
        Set(ByVal Value As Boolean)
            Try
                If Me.WinsockListen Is Nothing Then
                    ' Ok already closed - are we opening?
                    If Value = True Then
                        Me.Listen()
                        Me.TripPortStateChanged(Me.PortState, Me.PortInfo.PortID)        ' Set port open as flag
                    End If
                Else
                    If Value Then
                        'Opened already - do nothing
                    Else
                        ' Already open - close
                        Me.CloseAll()
                        Me.TripPortStateChanged(Me.PortState, Me.PortInfo.PortID)        ' Set port open as flag
                    End If
                End If
                ' Here we start listening
            Catch ex As Exception
                Throw New Exception("TCP Server Set PortOpen Error - " & Err.Description)
            End Try
        End Set
    End Property

    Friend Sub New()
    End Sub

    Private Sub Listen()
        Try
            'Listen, start listener thread and wait for connections
            If Me.WinsockListen Is Nothing Then
                Me.collClients = New Collection         'Set collection of clients created by connections
                ' Here we listen for a remote connection on our port - 8000 is the traditional port
                ' The listener is started before its thread, so the state is right at once and a
                ' port in use or a bad setting leaves the port closed
                If CInt(Me.PortInfo.PortSettings) < 1 Then
                    Me.WinsockListen = New TcpListener(Net.IPAddress.Any, 8000)
                Else
                    Me.WinsockListen = New TcpListener(Net.IPAddress.Any, CInt(Me.PortInfo.PortSettings))
                End If
                Me.WinsockListen.Start()
                Me.threadListener = New Thread(AddressOf Me.ListenerThreadEntry)
                Me.threadListener.Start()
            End If
        Catch ex As Exception
            Me.WinsockListen = Nothing
            Err.Clear()
        End Try
    End Sub

    Protected Sub ListenerThreadEntry()
        Try
            Dim NewSocket As TcpClient
            Dim NewClient As clsTCPConnector
            Dim NewID As String

            Do While True
                'Start listerning, will pause here until a connection half completed
                NewSocket = Me.WinsockListen.AcceptTcpClient       'Accept incoming connection
                Try
                    NewClient = New clsTCPConnector             'New client class for each connection
                    NewClient.ReceivedDataCallback = AddressOf Me.ClientReceivedData
                    NewClient.ClosedClientReport = AddressOf Me.ClientClosed
                    NewClient.AcceptConnection(NewSocket)       'accept connection does all the processing of winsock connection and then transfer to class
                    NewClient.strEOM = Me.PortInfo.PortEOM      ' Give client knowledge of our end of message setting
                    ' Bit of a guess on our unique ID - time+1 of those connected in seconds
                    NewID = Format(Now, "yyyyMMddHHmmss")
                    NewID &= CStr(collClients.Count + 1)
                    NewClient.SocketID = CLng(NewID)
                    '120704 removed invalid operand based use of NewID which (unable to convert first 3 digits to single long no)
                    SyncLock collClients
                        Me.collClients.Add(NewClient)       ' Add to our collection of connected clients
                    End SyncLock
                    ' Server tcp - no eom - sends init data to confirm connections (like VBRS232 - EOM = ETX, init = STX)
                    If Me.PortInfo.PortInitData <> Nothing Then NewClient.SendData(Me.PortInfo.PortInitData)
                    Me.TripPortStateChanged(Me.PortState, Me.PortInfo.PortID)
                Catch ex As Exception
                    ' Drop only this connection and go on accepting
                    NewSocket.Close()
                End Try

            Loop
        Catch ex As Exception
            ' Close the listener
            Err.Clear()
        End Try
    End Sub

    Friend Sub ClientClosed(ByVal client As clsTCPConnector)
        'Called by remotec client, removes the client from the collection
        Dim t As Integer
        Try
            If Me.collClients IsNot Nothing Then
                SyncLock collClients
                    For t = collClients.Count To 1 Step -1
                        If collClients.Item(t) Is client Then
                            collClients.Item(t).Dispose()
                            collClients.Remove(t)
                        End If
                    Next
                End SyncLock
            End If

            Me.TripPortStateChanged(Me.PortState, Me.PortInfo.PortID)
        Catch ex As Exception
            Throw New Exception("TCP Server Client Closed Error - " & Err.Description)
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Finalize()
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub CloseAll()
        ' remove all connections

        Dim t As Integer
        If Me.WinsockListen IsNot Nothing Then
            Try
                Me.WinsockListen.Stop()
                Me.WinsockListen = Nothing
            Catch ex As Exception
                Err.Clear()
            End Try
        End If

        If Me.collClients IsNot Nothing Then
            SyncLock collClients
                For t = collClients.Count To 1 Step -1
                    collClients.Item(t).Dispose()
                    collClients.Remove(t)
                Next
            End SyncLock
        End If

        If Me.threadListener IsNot Nothing Then
            Me.threadListener.Join()
            Me.threadListener = Nothing
        End If

        Me.TripPortStateChanged(Me.PortState, Me.PortInfo.PortID)        ' Set port open as flag
    End Sub

    Friend Sub ClientReceivedData(ByVal strData As String, ByVal lngID As Long)
        'Called by remote client when it has received data
        'Transfer as event to highest level requesting data

        Me.TripDataReceived(strData, Me.PortInfo.PortID, lngID)
    End Sub

    Friend Overrides Sub SendData(ByVal strData As String, Optional ByVal lngSubID As Long = -1)
        'Pass onto each clientclass to send the data, add to queues
        Dim Client As clsTCPConnector

        Try
            SendLock.AcquireWriterLock(100) 'resource was locked with 100ms timeout
            Try
                ' Clients come and go on other threads under this lock
                SyncLock Me.collClients
                    ' Sub ID > 0 means send to 1 connection only, else send to all 
                    If lngSubID > 0 Then
                        For Each Client In Me.collClients
                            Try
                                If Client.SocketID = lngSubID Then Client.SendData(strData)         ' send to specific connection
                            Catch ex As Exception
                            End Try
                        Next
                    Else
                        ' Here we send tot he lot
                        For Each Client In Me.collClients
                            Try
                                Client.SendData(strData)
                            Catch ex As Exception
                            End Try
                        Next
                    End If
                End SyncLock
            Catch ex As Exception
            Finally
                SendLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception
            Throw New Exception("TCP Server SendData Error - " & Err.Description)
        End Try
    End Sub

End Class
