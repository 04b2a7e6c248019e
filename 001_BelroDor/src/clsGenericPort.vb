''' <summary>
''' Base port that implements DataMod.IPort with do-nothing members, for derived ports to override:
''' SendData, PortOpen, PortState and PortInfoChanged. Setting PortInfo stores the new value and
''' then calls PortInfoChanged with the previous one, so a subclass can compare old and new settings
''' and reconnect or re-register. TripDataReceived and TripPortStateChanged let subclasses raise the
''' interface events.
''' </summary>
Class clsGenericPort
    Implements DataMod.IPort

    ''' <summary>
    ''' Starts as an empty clsPortInfo, so the first PortInfo assignment hands PortInfoChanged a
    ''' non-null OldInfo whose fields are all unset.
    ''' </summary>
    Private prvtPortInfo As New clsPortInfo

    Friend Event DataReceived As DataMod.IPort.DataReceivedEventHandler Implements DataMod.IPort.DataReceived
    Friend Event PortStateChanged As DataMod.IPort.PortStateChangedEventHandler Implements DataMod.IPort.PortStateChanged

    Friend Overridable Sub SendData(ByVal strData As String, Optional ByVal lngSubID As Long = -1) Implements DataMod.IPort.SendData
        'do nothing here
    End Sub

    ''' <summary>
    ''' The getter returns nothing explicitly, so the base port always reports False.
    ''' </summary>
    Friend Overridable Property PortOpen() As Boolean Implements DataMod.IPort.PortOpen
        Get
            'do nothing here
        End Get
        Set(ByVal Value As Boolean)
            'do nothing here
        End Set
    End Property

    Friend Overridable ReadOnly Property PortState() As String Implements DataMod.IPort.PortState
        Get
            Return "Generic Unknown State"
        End Get
    End Property

    Friend Property PortInfo() As clsPortInfo Implements DataMod.IPort.PortInfo
        Get
            Return prvtPortInfo
        End Get
        Set(ByVal Value As clsPortInfo)
            Try
                Dim OldInfo As clsPortInfo
                ' The old info must be captured before the swap: overrides read the new values
                ' through PortInfo and the old ones through this parameter.
                OldInfo = prvtPortInfo
                prvtPortInfo = Value
                'send the old info back
                PortInfoChanged(OldInfo)
            Catch exp As Exception
                ' Any exception from a PortInfoChanged override, including a derived
                ' ApplicationException, is rethrown here wrapped in a plain Exception.
                Throw New Exception("Generic Port Set PortIfno Error - " & Err.Description)
            End Try
        End Set
    End Property

    'a port that needs to know about port info changed can override this sub
    Friend Overridable Sub PortInfoChanged(ByVal OldInfo As clsPortInfo)
        'do nothing generic
    End Sub

    ''' <summary>
    ''' VB only allows RaiseEvent inside the class that declares the event, so derived ports call
    ''' this helper to raise DataReceived.
    ''' </summary>
    Friend Sub TripDataReceived(ByRef strData As String, ByVal lngPortID As Long, Optional ByVal lngSubID As Long = -1)
        RaiseEvent DataReceived(strData, lngPortID, lngSubID)
    End Sub

    ''' <summary>
    ''' Used by derived ports, such as after a settings change, to report their current state text
    ''' for the given port ID.
    ''' </summary>
    Friend Sub TripPortStateChanged(ByRef strState As String, ByVal lngPortID As Long)
        RaiseEvent PortStateChanged(strState, lngPortID)
    End Sub
End Class
