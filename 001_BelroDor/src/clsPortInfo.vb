''' <summary>
''' Serializable description of one port: ID, type, name, settings string and text fields.
''' </summary>
<Serializable()> _
Public Class clsPortInfo
    Public PortID As Long
    Public PortType As enumPortType
    Public PortName As String
    Public PortDescription As String
    ''' <summary>
    ''' GPIO ports split this on commas: index 0 IP, 2 GPI/GPO, 3 port number, 4 "T" quote flag.
    ''' </summary>
    Public PortSettings As String
    Public PortEOM As String
    Public PortInitData As String

    Enum enumPortType
        enmSerial
        enmTCPServer
        enmUDPServer
        enmTCPClient
        enmUDPClient
        enmAxiaDriverGPO
    End Enum

End Class
