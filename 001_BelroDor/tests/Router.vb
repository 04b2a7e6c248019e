Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports System.Xml.Serialization

''' <summary>
''' Writes the settings files beside BelroDor.exe and starts the router behind the licence check.
''' </summary>
Friend Module Router

    ''' <summary>
    ''' AppPath is the folder of the assembly that holds clsPortInfo, with a trailing directory
    ''' separator so each settings file name can be appended directly.
    ''' </summary>
    Friend ReadOnly AppPath As String = Path.GetDirectoryName(GetType(clsPortInfo).Assembly.Location) & Path.DirectorySeparatorChar

    ''' <summary>
    ''' Port names each port "Port&lt;ID&gt;" and describes it as "Test port &lt;ID&gt;". The status
    ''' tests compare against these exact strings, so ID 2 must give "Port2" and "Test port 2". The
    ''' EOM default "%0D%0A" is the escaped CR LF that frames routed data.
    ''' </summary>
    Friend Function Port(ByVal lngID As Long, ByVal enmType As clsPortInfo.enumPortType, ByVal strSettings As String, _
                         Optional ByVal strEOM As String = "%0D%0A", Optional ByVal strInitData As String = Nothing) As clsPortInfo
        Return New clsPortInfo With {.PortID = lngID, .PortType = enmType, .PortName = "Port" & lngID, _
            .PortDescription = "Test port " & lngID, .PortSettings = strSettings, .PortEOM = strEOM, .PortInitData = strInitData}
    End Function

    Friend Function Server(ByVal lngID As Long, ByVal intPort As Integer) As clsPortInfo
        ' For a TCP server port the settings string is only the listening port number, so
        ' Server(1, 21011) gives settings "21011".
        Return Port(lngID, clsPortInfo.enumPortType.enmTCPServer, CStr(intPort))
    End Function

    Friend Sub WriteMaster(ByVal intControlPort As Integer, ByVal boolAutoReverse As Boolean)
        ' The Using block closes the writer, so the whole file is on disk before the router reads
        ' it.
        Using Writer As New StreamWriter(AppPath & "SAPRMasterSettings.xml")
            Dim Settings As New clsMasterSettings With {.intRouterControlPort = intControlPort, .boolAutoReverseRoute = boolAutoReverse}
            Call New XmlSerializer(GetType(clsMasterSettings)).Serialize(Writer, Settings)
        End Using
    End Sub

    Friend Sub WritePorts(ByVal ParamArray arrPorts() As clsPortInfo)
        Using Writer As New StreamWriter(AppPath & "SAPRPortSettings.xml")
            Call New XmlSerializer(GetType(clsFilePortSettings)).Serialize(Writer, New clsFilePortSettings With {.arrPorts = arrPorts})
        End Using
    End Sub

    ''' <summary>
    ''' Starts with no stored routes, the given control port and ports.
    ''' </summary>
    Friend Sub StartRouter(ByVal intControlPort As Integer, ByVal boolAutoReverse As Boolean, ByVal ParamArray arrPorts() As clsPortInfo)
        ' Deleting the stored route and multiplex tables means each start begins with no routes
        ' left over from an earlier test.
        File.Delete(AppPath & "SAPRRouteTable.xml")
        File.Delete(AppPath & "SAPRMultiplexTable.xml")
        ' Both settings files must be written before RunService, because the router reads them at
        ' start.
        WriteMaster(intControlPort, boolAutoReverse)
        WritePorts(arrPorts)
        RunService()
        'listeners start on their own threads
        Thread.Sleep(300)
    End Sub

    ''' <summary>
    ''' Takes the router's connection to a listener that plays its far end.
    ''' </summary>
    Friend Function Accept(ByVal Listener As TcpListener) As Peer
        ' Accept polls Pending for up to five seconds instead of calling AcceptTcpClient at once,
        ' which would block for good if the router never connects.
        Dim dtUntil As Date = Now.AddSeconds(5)
        Do Until Listener.Pending() OrElse Now > dtUntil
            Thread.Sleep(50)
        Loop
        ' If nothing arrived in time, this assert fails the test here rather than letting it hang.
        Assert.True(Listener.Pending())
        Return New Peer(Listener.AcceptTcpClient())
    End Function

    Friend Sub StopRouter()
        ' StopService is called only when RouteControl is set, so a test that never started the
        ' router can still dispose.
        If RouteControl IsNot Nothing Then StopService()
    End Sub

End Module
