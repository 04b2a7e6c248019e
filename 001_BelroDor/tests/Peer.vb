Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' A TCP peer on 127.0.0.1 for the tests: sends text and waits for what comes back.
''' </summary>
Friend Class Peer
    Implements IDisposable

    Private ReadOnly Client As TcpClient
    Private ReadOnly Received As New StringBuilder

    Friend Sub New(ByVal intPort As Integer)
        Client = New TcpClient("127.0.0.1", intPort)
        'let the server take the client in
        Thread.Sleep(300)
    End Sub

    Friend Sub New(ByVal AcceptedClient As TcpClient)
        Client = AcceptedClient
    End Sub

    Friend Sub Send(ByVal strText As String)
        Dim arrBytes() As Byte = Encoding.ASCII.GetBytes(strText)
        Client.GetStream.Write(arrBytes, 0, arrBytes.Length)
        'one command a read on the other side
        Thread.Sleep(150)
    End Sub

    ''' <summary>
    ''' Waits until strText has come, then returns and drops all that came up to its end.
    ''' </summary>
    Friend Function WaitFor(ByVal strText As String, Optional ByVal intMilliseconds As Integer = 5000) As String
        Dim dtUntil As Date = Now.AddMilliseconds(intMilliseconds)
        Do Until Received.ToString.Contains(strText) OrElse Now > dtUntil
            ReadAvailable()
            Thread.Sleep(20)
        Loop
        Assert.Contains(strText, Received.ToString)
        Dim intEnd As Integer = Received.ToString.IndexOf(strText) + strText.Length
        WaitFor = Received.ToString(0, intEnd)
        Received.Remove(0, intEnd)
    End Function

    ''' <summary>
    ''' Returns and drops what comes within the given time.
    ''' </summary>
    Friend Function Quiet(Optional ByVal intMilliseconds As Integer = 600) As String
        Thread.Sleep(intMilliseconds)
        ReadAvailable()
        Quiet = Received.ToString
        Received.Length = 0
    End Function

    Private Sub ReadAvailable()
        Dim arrBytes(4095) As Byte
        Do While Client.Available > 0
            Dim intCount As Integer = Client.GetStream.Read(arrBytes, 0, arrBytes.Length)
            Received.Append(Encoding.ASCII.GetString(arrBytes, 0, intCount))
        Loop
    End Sub

    ''' <summary>
    ''' True when the other side closes the connection within two seconds.
    ''' </summary>
    Friend Function Closed() As Boolean
        Dim dtUntil As Date = Now.AddSeconds(2)
        Do Until Now > dtUntil
            ReadAvailable()
            If Client.Client.Poll(100000, SelectMode.SelectRead) AndAlso Client.Available = 0 Then Return True
        Loop
        Return False
    End Function

    Friend Shared Function Refused(ByVal intPort As Integer) As Boolean
        Try
            Using Client As New TcpClient("127.0.0.1", intPort)
            End Using
            Return False
        Catch ex As SocketException
            Return True
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Client.Close()
    End Sub
End Class
