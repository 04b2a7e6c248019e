Option Explicit On 

Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Collections

Public Class clsTCPConnector
    Implements IDisposable

    'Class created when TCPServer receives an external connection
    'A clsTCPServer holds a number of this class (in collection)
    ' one for each of the connected clients
    Private WinsockClient As TcpClient
    Private threadReceive As Thread
    Private streamSocket As NetworkStream
    Friend SocketID As Long

    Private threadSend As Thread
    Private SendList As New Queue           'Holds list of data to send
    Private SendLock As New ReaderWriterLock
    Private boolPortErrorOrRemoteClosed As Boolean 'Flags that the port has been closed by remote possibly through error
    Private WithEvents timTestOpen As New Timers.Timer(250)     'Checks when port is closed by remote host

    'Declare variables when creating via other class - typically TCPServer
    Friend WinsockPort As Integer                           'Port to attempt connection
    Friend RemoteHost As String                             'remote host
    Friend ReceivedDataCallback As ProcessReceivedData      'Delegate
    Friend Event RemotePortClosed As RemotePortClosedEventHandler
    Friend ClosedClientReport As ReportClosedClientConnection
    Friend strEOM As String             'End of message marker for server - if present emulates RS232 connection
    ' eg frame socket incoming data before passing on 

    'Connect is used if this classs is creating the tcp connection - never used until needed
    Friend Sub Connect()

        If Me.WinsockClient Is Nothing Then
            'no winsock client - cannot connect, should create a new one
            Exit Sub
        Else
            'already have a winsock client - tcp only - you have to work it out
            Exit Sub
        End If


    End Sub

    'AcceptConnection is used when the TCP server socket receives a connection
    'Only when the server receives a connection is this method used and called
    'remote winsock is passed to this method
    Friend Sub AcceptConnection(ByRef objClient As System.Net.Sockets.TcpClient)
        Try

            If objClient Is Nothing Then
                Exit Sub            ' no valid connection passed - exit
            End If

            WinsockClient = objClient
            streamSocket = WinsockClient.GetStream          'setup network stream
            threadSend = New Thread(AddressOf Me.SendThreadEntry)     'thread send - this sends data in the queue
            'this is only an intermediary thread as symetry send/receive
            'so if not using this thread then this function could be run from SOMEWHERE ELSE
            threadSend.Start()

            threadReceive = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf Me.ReceiveThreadEntry))
            threadReceive.Start() 'thread receive
            timTestOpen.Enabled = True
        Catch ex As Exception
            Throw New Exception("TCP Connector AcceptConnection Error - " & Err.Description)
        End Try

    End Sub

    Protected Sub SendThreadEntry()
        Dim encoding As ASCIIEncoding
        Dim strTemp As String
        Dim SendCopy As New Queue

        Try

            encoding = New ASCIIEncoding

            Do While True
                Thread.Sleep(5)

                If WinsockClient Is Nothing Or WinsockClient.Connected = False Then
                    boolPortErrorOrRemoteClosed = True
                    Exit Do
                End If

                SendLock.AcquireWriterLock(-1)
                SendCopy.Clear()
                For Each strTemp In SendList
                    SendCopy.Enqueue(strTemp)
                Next
                SendList.Clear()
                SendLock.ReleaseWriterLock()

                For Each strTemp In SendCopy
                    Me.streamSocket.Write(encoding.GetBytes(strTemp), 0, Len(strTemp))
                Next


            Loop
        Catch ex As Exception
            boolPortErrorOrRemoteClosed = True      ' A failed write closes this port too
            Err.Clear()
        End Try
    End Sub

    Protected Sub ReceiveThreadEntry()
        Dim bytesRead As Integer
        Dim recData(WinsockClient.ReceiveBufferSize) As Byte
        Dim strReceived As String
        Dim strStack As New StringBuilder
        Dim arySplitString() As String
        Dim lngCount, lngUpperBound As Integer
        Dim boolSeparatorChop As Boolean

        Do While True                                       'Always keep receiving
            If ReceivedDataCallback IsNot Nothing Then
                Try
                    bytesRead = Me.streamSocket.Read(recData, _
                    0, WinsockClient.ReceiveBufferSize)         'Get waiting characters

                    If WinsockClient.Connected = False Or bytesRead = 0 Then      'remote client no longer connected
                        Exit Do
                    End If

                    If strEOM <> Nothing Then

                        Try
                            strStack.Append(Encoding.ASCII.GetString(recData, 0, bytesRead))
                            strReceived = strStack.ToString

                            ' 121107 deal with condition where data received but EOM is in the header
                            ' not at the end of the data string
                            If InStr(strReceived, strEOM) > 0 Then
                                boolSeparatorChop = False
                                If Right(strReceived, Len(strEOM)) = strEOM Then            ' easy end of msg present
                                    boolSeparatorChop = True
                                    strReceived = Left(strReceived, Len(strReceived) - Len(strEOM))
                                End If
                                arySplitString = Split(strReceived, strEOM)
                                strStack.Length = 0
                                If boolSeparatorChop = False Then
                                    lngUpperBound = arySplitString.GetUpperBound(0) - 1
                                    strStack.Append(arySplitString(arySplitString.GetUpperBound(0)))    ' save last entry only if 
                                    ' it was a really splitting
                                Else
                                    lngUpperBound = arySplitString.GetUpperBound(0)
                                End If

                                For lngCount = 0 To lngUpperBound
                                    ReceivedDataCallback.Invoke(arySplitString(lngCount) & strEOM, SocketID)
                                Next


                            End If
                        Catch ex As Exception
                            strStack.Length = 0
                        End Try
                    Else
                        strReceived = Encoding.ASCII.GetString(recData, 0, bytesRead)
                        ReceivedDataCallback.Invoke(strReceived, SocketID)          'Use function delegate to return to base class
                    End If
                Catch ex As Exception
                    If WinsockClient.Client Is Nothing OrElse WinsockClient.Client.Connected = False Then
                        Err.Clear()
                        Exit Do
                    Else
                        Err.Clear()
                    End If
                End Try
            End If
        Loop
        boolPortErrorOrRemoteClosed = True      ' We are exiting should endup closing this port
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        'Stop the closed check, then closing the client ends its stream and both threads
        timTestOpen.Dispose()
        If WinsockClient IsNot Nothing Then WinsockClient.Close()
        Me.Finalize()
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub timTestOpen_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles timTestOpen.Elapsed
        Try
            If boolPortErrorOrRemoteClosed Then
                timTestOpen.Enabled = False
                boolPortErrorOrRemoteClosed = False
                RaiseEvent RemotePortClosed(WinsockClient)
                If Me.ClosedClientReport IsNot Nothing Then
                    Me.ClosedClientReport.Invoke(Me)
                End If
            End If
        Catch ex As Exception
            Throw New Exception("TCP Connector Test Open Timer Error - " & Err.Description)
        End Try
    End Sub

    'Address and port of the connected client, as "0.0.0.0:0" when there is none
    Friend Function GetRemoteAddress() As String
        Try
            Return WinsockClient.Client.RemoteEndPoint.ToString
        Catch ex As Exception
            Return "0.0.0.0:0"
        End Try
    End Function

    'Takes items put into above cray to be sent and puts them into queue
    Friend Sub SendData(ByVal strData As String)
        'try/catch needed to get aroudn COM port error
        ' raised on serial port when there is actually no data
        Try
            If Me.WinsockClient.Connected Then

                Me.SendLock.AcquireWriterLock(100)
                Try
                    Me.SendList.Enqueue(strData)
                Catch ex As Exception
                    Err.Clear()
                Finally
                    Me.SendLock.ReleaseWriterLock()
                End Try

            End If
        Catch ex As Exception
            Err.Clear()
        End Try
    End Sub

    'Delegate function for client in TCPServer
    'TCPServer handles of a number of these

    'Holds a whole number of these as collection
    'TCPserver handles events of this class
    'Each TCPServer clientclass has own winsock connection while listening, winsock connection for each class

    'Client class
    Friend Delegate Sub ProcessReceivedData(ByVal strData As String, _
    ByVal lngID As Long)

    Friend Delegate Sub RemotePortClosedEventHandler(ByVal ClientPort As TcpClient)

    Friend Delegate Sub ReportClosedClientConnection(ByVal ClientPort As clsTCPConnector)
End Class
