Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Class clsTCPServer
    Inherits clsGenericPort
    Implements IDisposable

    '==== CLASS_TRACKING ===================================================
    '   CLASS NAME:       clsTCPServer
    '   CREATION DATE:    2007-06-29
    '   DESCRIPTION:      Listens for incoming client connections on the TCP/IP 
    '                     stack.  Depends on class clsTCPConnector to perform most
    '                     of the work. 
    '   DEPENDS ON:       class clsGenericPort
    '                     class clsTCPConnector
    '=======================================================================

    Private WinsockListen As TcpListener

    Private threadListener As Threading.Thread
    Private collClients As Collection
    Private SendLock As ReaderWriterLock

    Friend Event ClientConnected(ByVal lngSubID As Long)
    Friend Event ClientDisconnected(ByVal lngSubID As Long)

    Friend Overrides ReadOnly Property PortState() As String
        Get
            If WinsockListen Is Nothing Then
                Return "TCPServer Not Connected" & vbTab & PortInfo.PortSettings
            Else
                Return "TCPServer Listening - " & collClients.Count & " Clients Connected" & vbTab & PortInfo.PortSettings
            End If
        End Get
    End Property

    Friend Overrides Sub PortInfoChanged(ByVal OldInfo As clsPortInfo)

        Dim bolWasOpen As Boolean

        Try
            If Not WinsockListen Is Nothing Then
                bolWasOpen = True
            End If
            If PortInfo.PortSettings <> OldInfo.PortSettings Then
                CloseAll()
                If bolWasOpen Then
                    Listen()
                End If
            End If
            TripPortStateChanged(PortState, PortInfo.PortID)
        Catch ex As Exception
            Throw New Exception("TCP Server PortInfo Changed Error - " & Err.Description)
        End Try

    End Sub

    Friend Overrides Property PortOpen() As Boolean
        Get
            If WinsockListen Is Nothing Then
                Return False
            Else
                Return True
            End If
        End Get
        Set(ByVal Value As Boolean)
            Try
                If WinsockListen Is Nothing Then
                    If Value = True Then
                        Listen()
                        TripPortStateChanged(PortState, PortInfo.PortID)
                    End If
                Else
                    If Value = False Then
                        CloseAll()
                        TripPortStateChanged(PortState, PortInfo.PortID)
                    End If
                End If
            Catch ex As Exception
                Throw New Exception("TCP Server Set PortOpen Error - " & Err.Description)
            End Try
        End Set
    End Property

    Friend Sub New()

        MyBase.New()

        SendLock = New ReaderWriterLock

    End Sub

    Private Sub Listen()
        '==== PROCEDURE_TRACKING =================================================
        '   PROCEDURE NAME:       Listen
        '   CREATION DATE:        2007-03-01
        '   INPUT PARMS:          none
        '   RETURN VALUES:        none
        '   ACCESS:               private
        '   DATA EFFECTS:         stuff
        '   DESCRIPTION:          Spawns a thread and listens to a port for
        '                         incoming client connections
        '   DEPENDS ON:           none
        '=========================================================================

        Try

            If WinsockListen Is Nothing Then
                collClients = New Collection
                ' The listener is started before its thread, so the state is right at once and
                ' a port in use or a bad setting leaves the port closed
                If CInt(PortInfo.PortSettings) < 1 Then
                    WinsockListen = New TcpListener(IPAddress.Any, LISTENPORT)
                Else
                    WinsockListen = New TcpListener(IPAddress.Any, CInt(PortInfo.PortSettings))
                End If
                WinsockListen.Start()
                threadListener = New Thread(AddressOf ListenerThreadEntry)
                threadListener.Start()
            End If

        Catch ex As Exception
            WinsockListen = Nothing
        End Try

    End Sub

    Protected Sub ListenerThreadEntry()
        '==== PROCEDURE_TRACKING =================================================
        '   PROCEDURE NAME:       ListenerThreadEntry
        '   CREATION DATE:        2007-03-01
        '   INPUT PARMS:          none
        '   RETURN VALUES:        none
        '   ACCESS:               protected
        '   DATA EFFECTS:         stuff
        '   DEPENDS ON:           none
        '=========================================================================

        Dim WinClient As TcpClient
        Dim Client As clsTCPConnector
        Dim strID As String

        Try
            Do

                WinClient = WinsockListen.AcceptTcpClient()
                Try
                    Client = New clsTCPConnector
                    Client.ReceivedDataCallback = AddressOf ClientReceivedData
                    Client.ClosedClientReport = AddressOf ClientClosed
                    Client.AcceptConnection(WinClient)
                    Client.strEOM = PortInfo.PortEOM
                    ' Need a unique ID to identify each connection to client
                    ' Could be the handle or just some arbitrary number.  All will work
                    ' fine not sure about one over web
                    ' I am opting to use the date together with that client's
                    ' sequence count in collection
                    strID = Format(Now(), "yyyyMMddHHmmss") & (collClients.Count + 1).ToString
                    Client.SocketID = strID
                    SyncLock collClients
                        collClients.Add(Client)
                    End SyncLock

                    If Not PortInfo.PortInitData = Nothing Then
                        Client.SendData(PortInfo.PortInitData)
                    End If

                    TripPortStateChanged(PortState, PortInfo.PortID)
                    RaiseEvent ClientConnected(Client.SocketID)
                Catch ex As Exception
                    ' Drop only this connection and go on accepting
                    WinClient.Close()
                End Try
            Loop

        Catch ex As Exception

        End Try

    End Sub

    Friend Sub ClientClosed(ByVal client As clsTCPConnector)
        '==== PROCEDURE_TRACKING =================================================
        '   PROCEDURE NAME:       ClientClosed
        '   CREATION DATE:        2007-03-06
        '   RETURN VALUES:        none
        '   ACCESS:               internal
        '   DATA EFFECTS:         stuff
        '   DESCRIPTION:          Called by a child client when it closes its own
        '                         connection.  This is a "tickle" down that tells
        '                         the master server to drop that child
        '   DEPENDS ON:           none
        '=========================================================================

        Dim intCount As Integer

        Try
            If Not collClients Is Nothing Then
                SyncLock collClients
                    For intCount = collClients.Count To 1 Step -1
                        If collClients(intCount) Is client Then
                            collClients(intCount).Dispose()
                            collClients.Remove(intCount)
                            RaiseEvent ClientDisconnected(client.SocketID)
                        End If
                    Next
                End SyncLock
            End If
            TripPortStateChanged(PortState, PortInfo.PortID)
        Catch ex As Exception
            Throw New Exception("TCP Server Client Closed Error - " & Err.Description)
        End Try

    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        '==== PROCEDURE_TRACKING =================================================
        '   PROCEDURE NAME:       Dispose
        '   CREATION DATE:        2007-03-06
        '   RETURN VALUES:        none
        '   ACCESS:               public - interface - idisposable
        '   DESCRIPTION:          This is how we deal with disposable items
        '                         as we should.  Write it (this code) just
        '                         so you will remember and copy it to other
        '                         classes as needed so you can do this
        '   DEPENDS ON:           none
        '=========================================================================

        Finalize()
        GC.SuppressFinalize(Me)        'tell Dispose not to call Finalize

    End Sub

    Private Sub CloseAll()
        '==== PROCEDURE_TRACKING =================================================
        '   PROCEDURE NAME:       CloseAll
        '   CREATION DATE:        2007-03-06
        '   RETURN VALUES:        none
        '   ACCESS:               private
        '   DATA EFFECTS:         stops the listener, drops all clients and
        '                         waits for the listener thread
        '   DEPENDS ON:           none
        '=========================================================================

        Dim intCount As Integer

        If Not WinsockListen Is Nothing Then
            Try
                WinsockListen.Stop()
                WinsockListen = Nothing
            Catch ex As Exception
            End Try
        End If
        If Not collClients Is Nothing Then
            SyncLock collClients
                For intCount = collClients.Count To 1 Step -1
                    collClients(intCount).Dispose()
                    collClients.Remove(intCount)
                Next
            End SyncLock
        End If
        If Not threadListener Is Nothing Then
            threadListener.Join()
            threadListener = Nothing
        End If
        TripPortStateChanged(PortState, PortInfo.PortID)

    End Sub

    Friend Sub ClientReceivedData(ByVal strData As String, ByVal lngID As Long)

        TripDataReceived(strData, PortInfo.PortID, lngID)

    End Sub

    Friend Overrides Sub SendData(ByVal strData As String, Optional ByVal lngSubID As Long = -1)
        '==== PROCEDURE_TRACKING =================================================
        '   PROCEDURE NAME:       SendData
        '   CREATION DATE:        2007-03-19
        '   RETURN VALUES:        none
        '   ACCESS:               internal
        '   DATA EFFECTS:         stuff
        '   DEPENDS ON:           none
        '=========================================================================

        Dim Client As clsTCPConnector

        Try
            SendLock.AcquireWriterLock(500)
            Try
                ' Clients come and go on other threads under this lock
                SyncLock collClients
                    ' If -1 send it to all clients
                    ' else send it to an identified client
                    If lngSubID > 0 Then
                        For Each Client In collClients
                            If Client.SocketID = lngSubID Then
                                Client.SendData(strData)
                                Exit For
                            End If
                        Next
                    Else
                        For Each Client In collClients
                            Client.SendData(strData)
                        Next
                    End If
                End SyncLock
            Finally
                SendLock.ReleaseWriterLock()
            End Try
        Catch ex As Exception
            Throw New Exception("TCP Server SendData Error - " & Err.Description)
        End Try

    End Sub

    Friend Function GetClientAddress(ByVal lngID As Long) As String
        '==== PROCEDURE_TRACKING =================================================
        '   PROCEDURE NAME:       GetClientAddress
        '   CREATION DATE:        2007-03-19
        '   RETURN VALUES:        IP address and port of the client
        '   ACCESS:               internal
        '   DATA EFFECTS:         stuff
        '   DESCRIPTION:          takes a requested ID and returns the IP address
        '                         and port number for the associated client
        '   DEPENDS ON:           none
        '=========================================================================

        Dim Client As clsTCPConnector
        Dim strAddress As String = "0.0.0.0:0"

        For Each Client In collClients
            If Client.SocketID = lngID Then
                strAddress = Client.GetRemoteAddress()
                Exit For
            End If
        Next

        Return strAddress

    End Function

End Class
