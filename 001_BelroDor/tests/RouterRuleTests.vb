Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' The rules the router's jobs rest on.
''' </summary>
Public Class RouterRuleTests
    Implements IDisposable

    Public Sub Dispose() Implements IDisposable.Dispose
        StopRouter()
    End Sub

    <Fact>
    Public Sub SearchGridFindsRemovesAndChecksBounds()
        ' After AddRow(3) the grid has rows 0 to 3, since removing one leaves a count of 3.
        ' Columns 0 to 2 exist, since column 3 throws.
        Dim Grid As New clsSearchGrid(0, 2)
        Grid.AddRow(3)
        Grid(1, 1) = 5
        Grid(2, 1) = 7
        Grid(3, 1) = 5
        ' FindNext(startRow, column, value) includes the start row and returns a row index or -1.
        ' A start past the last row, or a missing column, gives -1 instead of throwing.
        Assert.Equal(1, Grid.FindNext(1, 1, 5))
        Assert.Equal(3, Grid.FindNext(2, 1, 5))
        Assert.Equal(-1, Grid.FindNext(1, 1, 9))
        Assert.Equal(-1, Grid.FindNext(4, 1, 5))
        Assert.Equal(-1, Grid.FindNext(1, 3, 5))
        'empty cells match 0
        Assert.Equal(0, Grid.FindNext(0, 0, 0))
        ' Removing row 1 moves the rows below it up, so the 5 that was in row 3 is now found at
        ' row 2. Removing a row that does not exist, such as 9, changes nothing.
        Grid.RemoveRow(1)
        Assert.Equal(3, Grid.RowCount)
        Assert.Equal(2, Grid.FindNext(1, 1, 5))
        Grid.RemoveRow(9)
        Assert.Equal(3, Grid.RowCount)
        ' Reading or writing a cell outside the grid throws "Row or Column Does Not Exist", and a
        ' negative row also throws.
        Assert.Contains("Row or Column Does Not Exist", Assert.ThrowsAny(Of Exception)(Function() Grid(3, 0)).Message)
        Assert.Contains("Row or Column Does Not Exist", Assert.ThrowsAny(Of Exception)(Sub() Grid(0, 3) = 1).Message)
        Assert.ThrowsAny(Of Exception)(Function() Grid(-1, 0))
    End Sub

    <Fact>
    Public Sub IPAddressesTurnIntoNumbersAndBack()
        Assert.Equal(2130706433L, IPToLong("127.0.0.1"))
        Assert.Equal(4294967295L, IPToLong("255.255.255.255"))
        Assert.Equal(0L, IPToLong("127.0.1"))
        Assert.Equal("127.0.0.1", IPNumToAddress(2130706433L))
        Assert.Equal("255.255.255.255", IPNumToAddress(4294967295L))
        Assert.Equal("0.0.1.44", IPNumToAddress(300L))
    End Sub

    <Fact>
    Public Sub EscapesInEOMAndInitDataAreDecoded()
        ' Port 1's EOM "%7C" decodes to "|". In its init data, the valid escape "%21" is decoded
        ' while "%ZZ", which is not hex, is left as it stands.
        StartRouter(21200, False, Port(1, clsPortInfo.enumPortType.enmTCPServer, "21201", "%7C", "100%ZZ%21"), _
            Port(2, clsPortInfo.enumPortType.enmTCPServer, "21202", "%7C"))
        Using Control As New Peer(21200), Source As New Peer(21201), Routed As New Peer(21202)
            Source.WaitFor("100%ZZ!")
            Control.Send("ActivateRoute 2 1" & vbCrLf)
            Source.Send("a|b|c")
            ' With "|" as the end of message, "a|b|c" forwards "a|b|" and holds back "c".
            Assert.Equal("a|b|", Routed.Quiet())
        End Using
    End Sub

    <Fact>
    Public Sub GpioSettingsWithoutPortNumberAddNoBase()
        ' If the GPIO settings lack the port number, or give one that is not numeric, no base is
        ' made and the state reads "GPIO Port Error Getting State".
        For Each strSettings As String In New String() {"127.0.0.2,93,GPO", "127.0.0.2,93,GPO,x"}
            Dim GPIO As New clsGPIOPort
            GPIO.PortInfo = New clsPortInfo With {.PortSettings = strSettings}
            Assert.Equal("GPIO Port Error Getting State", GPIO.PortState)
        Next
    End Sub

    <Fact>
    Public Sub TcpClientFollowsNewSettingsAndLetsGoWhenDisposed()
        Dim First As New TcpListener(IPAddress.Loopback, 21210), Second As New TcpListener(IPAddress.Loopback, 21211)
        First.Start()
        Second.Start()
        Try
            Dim Client As New clsTCPClient
            ' Setting PortInfo on an open clsTCPClient makes it close its connection and connect
            ' to the new host.
            Client.PortInfo = New clsPortInfo With {.PortSettings = "127.0.0.1,21210"}
            Client.PortOpen = True
            Using Far As Peer = Accept(First)
                Client.PortInfo = New clsPortInfo With {.PortSettings = "127.0.0.1,21211"}
                Assert.True(Far.Closed())
            End Using
            Using Far As Peer = Accept(Second)
                Client.Dispose()
                Assert.True(Far.Closed())
            End Using
            ' After Dispose, 600 ms pass with no new connection waiting, so the disposed client
            ' does not reconnect.
            Thread.Sleep(600)
            Assert.False(Second.Pending())
        Finally
            First.Stop()
            Second.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub DisposedServerClientIsClosedAndNotReportedAgain()
        Dim Listener As New TcpListener(IPAddress.Loopback, 21212)
        Listener.Start()
        Try
            Using Far As New Peer(21212)
                Dim intReports As Integer
                Dim Connector As New clsTCPConnector
                ' Both callbacks are set before AcceptConnection. After Dispose the far side sees
                ' the close, but ClosedClientReport is never called.
                Connector.ReceivedDataCallback = Sub(strData As String, lngID As Long) Exit Sub
                Connector.ClosedClientReport = Sub(Closed As clsTCPConnector) intReports += 1
                Connector.AcceptConnection(Listener.AcceptTcpClient())
                Connector.Dispose()
                Assert.True(Far.Closed())
                Thread.Sleep(600)
                Assert.Equal(0, intReports)
            End Using
        Finally
            Listener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub SerialSettingsAreParsedAndShownInItsState()
        Dim Serial As New clsSerial
        ' Serial settings are "name,baud,parity,data bits,stop bits". A port that is not open
        ' shows "Serial Closed", a tab and the settings.
        Serial.PortInfo = New clsPortInfo With {.PortSettings = "ttyS9,19200,E,7,2"}
        Assert.Equal("Serial Closed" & vbTab & "ttyS9,19200,E,7,2", Serial.PortState)
        For Each strSettings As String In New String() {"ttyS9,9600", "ttyS9,fast,N,8,1", "ttyS9,9600,N,eight,1"}
            ' Settings with too few fields, or a non-numeric baud rate or data bit count, make the
            ' PortInfo setter throw with this message.
            Dim exp As Exception = Assert.ThrowsAny(Of Exception)(Sub() Serial.PortInfo = New clsPortInfo With {.PortSettings = strSettings})
            Assert.StartsWith("Generic Port Set PortIfno Error - Serial Port PortInfo Changed Error", exp.Message)
        Next
    End Sub

End Class
