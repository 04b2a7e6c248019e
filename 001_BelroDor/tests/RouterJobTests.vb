Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Xml.Serialization

''' <summary>
''' The router's jobs, each begun behind the licence check through RunService.
''' </summary>
Public Class RouterJobTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance for each Fact and disposes it afterwards, so the router is
    ''' stopped and its ports are freed between tests. Each test also uses its own block of port
    ''' numbers.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        StopRouter()
    End Sub

    <Fact>
    Public Sub WithoutLicenceStartServiceFailsAndNothingListens()
        ' StartService is called directly here, not through RunService as in StartRouter. It must
        ' return False and leave both the control port 21900 and the server port 21901 refusing
        ' connections.
        WriteMaster(21900, False)
        WritePorts(Server(1, 21901))
        Assert.False(StartService())
        Assert.True(Peer.Refused(21900))
        Assert.True(Peer.Refused(21901))
    End Sub

    <Fact>
    Public Sub HelpListsCommandsAndExplainsOne()
        StartRouter(21000, False, Server(1, 21001))
        Using Control As New Peer(21000)
            ' A bare "?" lists the command names, "<command> ?" gives that command's syntax, and
            ' an unknown name gets "Help Not Found".
            Control.Send("?" & vbCrLf)
            Control.WaitFor("ActivateRoute, RouteStat, PortState, PortName")
            Control.Send("ActivateRoute ?" & vbCrLf)
            Control.WaitFor("ActivateRoute <DestinationNumber> <NewSourceNumber>")
            Control.Send("Bogus ?" & vbCrLf)
            Control.WaitFor("Help Not Found")
        End Using
    End Sub

    <Fact>
    Public Sub StatusCommandsReportRoutesPortsAndNames()
        StartRouter(21010, False, Server(1, 21011), Server(2, 21012))
        Using Control As New Peer(21010)
            Control.Send("RouteStat" & vbCrLf)
            ' With no argument, RouteStat prints one line per port as "RouteStat <destination>
            ' <source> False". A source of 0 means nothing is routed there.
            Assert.Contains("RouteStat 1 0 False" & vbCrLf & "RouteStat 2 0 False", Control.WaitFor(">>"))
            Control.Send("RouteStat 2" & vbCrLf)
            ' With a port number, only that port's line comes back, then a blank line and the ">>"
            ' prompt. Waiting for ">>" marks the end of one reply.
            Assert.Equal("RouteStat 2 0 False" & vbCrLf & vbCrLf & ">>", Control.WaitFor(">>"))
            Control.Send("PortState" & vbCrLf)
            Dim strStates As String = Control.WaitFor(">>")
            ' A PortState line holds the type, the state with the client count, a tab, and then
            ' the port's settings.
            Assert.Contains("PortState 1 TCPServer Listening - 0 Clients Connected" & vbTab & "21011", strStates)
            Assert.Contains("PortState 2 TCPServer Listening - 0 Clients Connected" & vbTab & "21012", strStates)
            Control.Send("PortName 2" & vbCrLf)
            Assert.Equal("PortName 2 Port2" & vbTab & "Test port 2" & vbCrLf & ">>", Control.WaitFor(">>"))
            Control.Send("PortNames" & vbCrLf)
            ' "PortNames" lists every port as name, tab, description, in port order.
            Assert.Contains("PortName 1 Port1" & vbTab & "Test port 1" & vbCrLf & "PortName 2 Port2", Control.WaitFor(">>"))
        End Using
    End Sub

    <Fact>
    Public Sub ActivateRouteWithAutoReverseRoutesBothWaysAndClearsBoth()
        ' With auto reverse on, "ActivateRoute 2 1" also routes 2 into 1, and the reply shows both
        ' lines. Setting source 0 then clears both directions.
        StartRouter(21020, True, Server(1, 21021), Server(2, 21022))
        Using Control As New Peer(21020)
            Control.Send("ActivateRoute 2 1" & vbCrLf)
            Assert.Contains("RouteStat 2 1 False" & vbCrLf & "RouteStat 1 2 False", Control.WaitFor(">>"))
            Control.Send("ActivateRoute 2 0" & vbCrLf)
            Assert.Contains("RouteStat 2 0 False" & vbCrLf & "RouteStat 1 0 False", Control.WaitFor(">>"))
        End Using
    End Sub

    <Fact>
    Public Sub ActivateRouteWithMultiplexersAddsAndReplacesThem()
        StartRouter(21030, False, Server(1, 21031), Server(2, 21032), Server(3, 21033))
        Using Control As New Peer(21030)
            ' The source "1_2" joins two sources with an underscore. RouteStat repeats that list,
            ' and a later plain "ActivateRoute 3 2" replaces the whole list rather than adding to
            ' it.
            Control.Send("ActivateRoute 3 1_2 true" & vbCrLf)
            Assert.StartsWith("RouteStat 3 1_2 False" & vbCrLf, Control.WaitFor(">>"))
            Control.Send("RouteStat 3" & vbCrLf)
            Assert.StartsWith("RouteStat 3 1_2 False" & vbCrLf, Control.WaitFor(">>"))
            Control.Send("ActivateRoute 3 2" & vbCrLf)
            Assert.StartsWith("RouteStat 3 2 False" & vbCrLf, Control.WaitFor(">>"))
        End Using
    End Sub

    <Fact>
    Public Sub UnknownCommandsAndPortsGiveError()
        StartRouter(21040, False, Server(1, 21041), Server(2, 21042))
        Using Control As New Peer(21040)
            ' These inputs cover an unknown command, an unknown destination, a non-numeric
            ' destination or source, a missing source, and unknown ports for each status command.
            For Each strCommand As String In New String() {"Bogus", "ActivateRoute 9 1", "ActivateRoute x 1", "ActivateRoute 2 x", "ActivateRoute 2", _
                                                             "RouteStat 9", "PortState 9", "PortName 9"}
                Control.Send(strCommand & vbCrLf)
                ' Blank lines are collapsed, so the reply passes whether or not the router puts an
                ' empty line before the prompt.
                Assert.Equal("Error" & vbCrLf & ">>", Control.WaitFor(">>").Replace(vbCrLf & vbCrLf, vbCrLf))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub DataIsRoutedByRouteAndMultiplexerFramedByEOM()
        StartRouter(21050, False, Server(1, 21051), Server(2, 21052), Server(3, 21053))
        ' All peers connect before any route is made: Source is port 1, Routed is port 2 and
        ' Multiplexed is port 3.
        Using Control As New Peer(21050), Source As New Peer(21051), Routed As New Peer(21052), Multiplexed As New Peer(21053)
            Control.Send("ActivateRoute 2 1" & vbCrLf)
            ' Port 3 takes the source list "0_1", so data from port 1 reaches it as well as port
            ' 2.
            Control.Send("ActivateRoute 3 0_1" & vbCrLf)
            Source.Send("hello" & vbCrLf)
            Routed.WaitFor("hello" & vbCrLf)
            Multiplexed.WaitFor("hello" & vbCrLf)
            ' "par" has no CR LF end of message, so it is held back and nothing is forwarded
            ' within Quiet's 600 ms.
            Source.Send("par")
            Assert.Equal("", Routed.Quiet())
            ' Once "tial" plus CR LF completes the held part, "partial" and "next" are forwarded
            ' as two whole messages.
            Source.Send("tial" & vbCrLf & "next" & vbCrLf)
            Assert.Equal("partial" & vbCrLf & "next" & vbCrLf, Routed.Quiet())
            ' Auto reverse is off, so the route 2 from 1 carries nothing from port 2 back to port
            ' 1.
            Routed.Send("back" & vbCrLf)
            Assert.Equal("", Source.Quiet())
        End Using
    End Sub

    <Fact>
    Public Sub TcpClientPortConnectsSendsInitDataAndRoutesBothWays()
        ' Remote plays the host that port 2 first connects to. Moved plays the host its settings
        ' are later changed to.
        Dim Remote As New TcpListener(IPAddress.Loopback, 21062), Moved As New TcpListener(IPAddress.Loopback, 21063)
        Remote.Start()
        Try
            ' A TCP client port's settings are "host,port". Its init data "HELLO%0D%0A" is decoded
            ' and sent once connected.
            StartRouter(21060, False, Server(1, 21061), _
                Port(2, clsPortInfo.enumPortType.enmTCPClient, "127.0.0.1,21062", strInitData:="HELLO%0D%0A"))
            ' Remote is accepted first, because the router's client port connects as soon as the
            ' router starts.
            Using Far As Peer = Accept(Remote), Control As New Peer(21060), Near As New Peer(21061)
                Far.WaitFor("HELLO" & vbCrLf)
                Control.Send("ActivateRoute 1 2" & vbCrLf)
                ' Auto reverse is off, so both directions between ports 1 and 2 are routed one by
                ' one.
                Control.Send("ActivateRoute 2 1" & vbCrLf)
                Control.Send("PortState 2" & vbCrLf)
                Control.WaitFor("PortState 2 TCPClient Connected" & vbTab & "127.0.0.1,21062")
                Far.Send("abc" & vbCrLf)
                Near.WaitFor("abc" & vbCrLf)
                Near.Send("xyz" & vbCrLf)
                Far.WaitFor("xyz" & vbCrLf)
                'Its settings edited while running: it leaves the old host for the new one
                Moved.Start()
                ' Rewriting the ports file while the router runs moves port 2 to 21063. The old
                ' connection must close within the two seconds Closed waits, and a new one arrives
                ' at Moved with the init data again.
                WritePorts(Server(1, 21061), _
                    Port(2, clsPortInfo.enumPortType.enmTCPClient, "127.0.0.1,21063", strInitData:="HELLO%0D%0A"))
                Assert.True(Far.Closed())
                Using MovedFar As Peer = Accept(Moved)
                    MovedFar.WaitFor("HELLO" & vbCrLf)
                End Using
            End Using
        Finally
            Remote.Stop()
            Moved.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub TcpServerPortOnAPortInUseStaysClosedWhileTheRestRuns()
        ' Busy holds 21132 on every address, so the router cannot listen there. Port 1 still
        ' accepts the Open peer, and port 2 reports "Not Connected".
        Dim Busy As New TcpListener(IPAddress.Any, 21132)
        Busy.Start()
        Try
            StartRouter(21130, False, Server(1, 21131), Server(2, 21132))
            Using Control As New Peer(21130), Open As New Peer(21131)
                Control.Send("PortState" & vbCrLf)
                Control.WaitFor("PortState 2 TCPServer Not Connected" & vbTab & "21132")
            End Using
        Finally
            Busy.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub GpioPortsShareOneBaseAndRouteThroughTheDriver()
        'The GPIO driver is played by a listener on its TCP port 93
        Dim Driver As New TcpListener(IPAddress.Loopback, 93)
        Driver.Start()
        Try
            ' Both GPIO ports name the same driver address in settings of the form "host,port,GPO
            ' or GPI,number", with a further "T" on port 3.
            StartRouter(21070, False, Server(1, 21071), _
                Port(2, clsPortInfo.enumPortType.enmAxiaDriverGPO, "127.0.0.1,93,GPO,1"), _
                Port(3, clsPortInfo.enumPortType.enmAxiaDriverGPO, "127.0.0.1,93,GPI,2,T"))
            Using Base As Peer = Accept(Driver), Control As New Peer(21070), Panel As New Peer(21071)
                ' Both ports share one connection to the driver, which logs in once and then adds
                ' GPI and GPO.
                Base.WaitFor("LOGIN" & vbCrLf & "ADD GPI" & vbCrLf & "ADD GPO" & vbCrLf)
                Thread.Sleep(300)
                ' No second connection is waiting, so the two ports did not each open their own.
                Assert.False(Driver.Pending())
                Control.Send("PortState 3" & vbCrLf)
                Control.WaitFor("PortState 3 GPIO Port TCPClient Connected" & vbTab & "127.0.0.1,93")
                Control.Send("ActivateRoute 2 1" & vbCrLf)
                Control.Send("ActivateRoute 3 1" & vbCrLf)
                Control.Send("ActivateRoute 1 2" & vbCrLf)
                Panel.Send("hi" & vbCrLf)
                Dim strOut As String = Base.Quiet()
                ' Text routed to port 2 goes out as "GPO 1 CMD:" with the escaped text in quotes.
                ' Port 3, which has the "T" field, sends the escaped text without quotes.
                Assert.Contains("GPO 1 CMD:""hi%0D%0A""" & vbCrLf, strOut)
                Assert.Contains("GPI 2 CMD:hi%0D%0A" & vbCrLf, strOut)
                ' A driver line for GPO 1 with a quoted CMD is unescaped and forwarded over the
                ' route 1 from 2. The "GPO 1 ready" line has no CMD and forwards nothing.
                Base.Send("GPO 1 CMD:""yo%0D%0A""" & vbCrLf)
                Assert.Equal("yo" & vbCrLf, Panel.Quiet())
                Base.Send("GPO 1 ready" & vbCrLf)
                Assert.Equal("", Panel.Quiet())
            End Using
            'Both ports move to another driver: its base is made, the old one dropped
            Dim MovedDriver As New TcpListener(IPAddress.Parse("127.0.0.3"), 93)
            MovedDriver.Start()
            Try
                WritePorts(Server(1, 21071), _
                    Port(2, clsPortInfo.enumPortType.enmAxiaDriverGPO, "127.0.0.3,93,GPO,1"), _
                    Port(3, clsPortInfo.enumPortType.enmAxiaDriverGPO, "127.0.0.3,93,GPI,2,T"))
                Using Base As Peer = Accept(MovedDriver)
                    Base.WaitFor("LOGIN" & vbCrLf)
                    ' Once both ports point at the new driver, the old host has no base left, so
                    ' its state reads "Error Getting State".
                    Assert.Equal("Error Getting State", GetBasePortState("127.0.0.1"))
                End Using
            Finally
                MovedDriver.Stop()
            End Try
        Finally
            Driver.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub PortStateChangesArePushedToControlClients()
        StartRouter(21080, False, Server(1, 21081))
        Using Control As New Peer(21080)
            Using New Peer(21081)
                ' Connecting a client to port 1 pushes an unasked PortState line with one client
                ' to the control peer. Closing it pushes another with zero clients.
                Control.WaitFor("PortState 1 TCPServer Listening - 1 Clients Connected" & vbTab & "21081" & vbCrLf)
            End Using
            Control.WaitFor("PortState 1 TCPServer Listening - 0 Clients Connected")
        End Using
    End Sub

    <Fact>
    Public Sub RoutesAreSavedAfterActivateRouteAndReadAtNextStart()
        StartRouter(21090, False, Server(1, 21091), Server(2, 21092), Server(3, 21093))
        Using Control As New Peer(21090)
            Control.Send("ActivateRoute 2 1" & vbCrLf)
            Control.Send("ActivateRoute 3 0_1" & vbCrLf)
        End Using
        Dim dtUntil As Date = Now.AddSeconds(5)
        ' The route table is written after ActivateRoute but not at once, so the test polls for
        ' the file for up to five seconds.
        Do Until File.Exists(AppPath & "SAPRRouteTable.xml") OrElse Now > dtUntil
            Thread.Sleep(100)
        Loop
        Assert.True(File.Exists(AppPath & "SAPRRouteTable.xml"))
        ' The restart goes through StopService and RunService, not StartRouter, which would delete
        ' the saved tables.
        StopService()
        RunService()
        Thread.Sleep(300)
        Using Control As New Peer(21090)
            Control.Send("RouteStat" & vbCrLf)
            Assert.Contains("RouteStat 2 1 False" & vbCrLf & "RouteStat 3 0_1 False", Control.WaitFor(">>"))
        End Using
    End Sub

    <Fact>
    Public Sub PortSettingsEditedWhileRunningAddRemoveAndChangePorts()
        StartRouter(21100, False, Server(1, 21101), Server(2, 21102), Server(3, 21103))
        ' The new ports file drops port 2, moves port 3 to 21104 and adds port 4. The 2.5 s sleep
        ' gives the running router time to take it up.
        WritePorts(Server(1, 21101), Server(3, 21104), Server(4, 21105))
        Thread.Sleep(2500)
        Using Control As New Peer(21100)
            Control.Send("PortName" & vbCrLf)
            ' The reply up to port 4's line must contain no entry for the removed port 2.
            Assert.DoesNotContain("PortName 2 ", Control.WaitFor("PortName 4 Port4"))
            Control.Send("PortState 3" & vbCrLf)
            Control.WaitFor("PortState 3 TCPServer Listening - 0 Clients Connected" & vbTab & "21104")
        End Using
        Assert.True(Peer.Refused(21102))
        Assert.True(Peer.Refused(21103))
        Assert.False(Peer.Refused(21104))
    End Sub

    <Fact>
    Public Sub MasterSettingsEditedWhileRunningTurnAutoReverseOn()
        StartRouter(21110, False, Server(1, 21111), Server(2, 21112), Server(3, 21113))
        Using Control As New Peer(21110)
            Control.Send("ActivateRoute 2 1" & vbCrLf)
            Assert.Equal("RouteStat 2 1 False" & vbCrLf & vbCrLf & ">>", Control.WaitFor(">>"))
            ' The master file is rewritten with the same control port, so the Control connection
            ' stays open while auto reverse is switched on.
            WriteMaster(21110, True)
            Thread.Sleep(2500)
            Control.Send("ActivateRoute 3 1" & vbCrLf)
            ' After the change, one ActivateRoute adds the reverse route too, unlike the single
            ' line at 415.
            Assert.Contains("RouteStat 3 1 False" & vbCrLf & "RouteStat 1 3 False", Control.WaitFor(">>"))
        End Using
    End Sub

    <Fact>
    Public Sub StopServiceClosesPortsAndStoresRoutes()
        StartRouter(21120, False, Server(1, 21121), Server(2, 21122))
        Using Control As New Peer(21120), Source As New Peer(21121)
            Control.Send("ActivateRoute 2 1" & vbCrLf)
            ' StopService returns True, drops the control client and the port client, and stops
            ' listening. It also writes the route table, which is read back below to find the
            ' route 2 from 1.
            Assert.True(StopService())
            Assert.True(Control.Closed())
            Assert.True(Source.Closed())
        End Using
        Assert.True(Peer.Refused(21120))
        Assert.True(Peer.Refused(21121))
        Dim Stored As clsStoreRouteTable
        Using Reader As New StreamReader(AppPath & "SAPRRouteTable.xml")
            Stored = New XmlSerializer(GetType(clsStoreRouteTable)).Deserialize(Reader)
        End Using
        Assert.Contains(Stored.arrRoutes, Function(Point) Point.Source = 1 AndAlso Point.Destination = 2)
    End Sub

End Class
