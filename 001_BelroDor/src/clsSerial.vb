' Drives a serial port through the shared clsGenericPort interface. PortInfoChanged parses the
' comma-separated PortSettings into port name, baud, parity, data bits and stop bits. PortOpen
' opens or closes the device and sends any PortInitData, and SendData writes text only while the
' port is open. Incoming bytes arrive on the SerialPort's DataReceived event and are gathered in
' IncomingData until the PortEOM marker appears, then passed on one message at a time through
' TripDataReceived. Changes of open state or of settings are announced with TripPortStateChanged.
Imports System.IO.Ports

Friend Class clsSerial
    Inherits clsGenericPort

    ''' <summary>
    ''' All settings and I/O go through this one SerialPort, and WithEvents wires its DataReceived
    ''' event to commDevice_DataReceived.
    ''' </summary>
    Private WithEvents commDevice As New SerialPort
    ''' <summary>
    ''' Holds received text that has not yet ended in PortEOM, carried over from one DataReceived
    ''' event to the next.
    ''' </summary>
    Private IncomingData As New System.Text.StringBuilder()

    ''' <summary>
    ''' Gives the open state and the settings string separated by a tab, e.g. "Serial Open", a tab,
    ''' then "COM1,9600,N,8,1".
    ''' </summary>
    Friend Overrides ReadOnly Property PortState() As String
        Get
            If Not commDevice Is Nothing Then
                If commDevice.IsOpen Then
                    Return "Serial Open" & vbTab & PortInfo.PortSettings
                Else
                    Return "Serial Closed" & vbTab & PortInfo.PortSettings
                End If
            Else
                Return "Serial Closed" & vbTab & PortInfo.PortSettings
            End If
        End Get
    End Property

    ''' <summary>
    ''' The device is closed while the handshake changes and reopened afterwards only if it had been
    ''' open, so the port is left in the state it was found in.
    ''' </summary>
    Private Property HandShake() As Handshake
        Get
            Return commDevice.Handshake
        End Get
        Set(ByVal value As Handshake)
            Dim shouldClose As Boolean
            Try
                If commDevice.IsOpen Then
                    shouldClose = True
                    commDevice.Close()
                End If

                commDevice.Handshake = value

                If shouldClose Then commDevice.Open()
            Catch ex As Exception
                Throw New Exception("Serial Port Set Handshake Error - " & Err.Description)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Uses the same close, set and reopen pattern as HandShake; when PortInfoChanged calls it the
    ''' port is already closed, so it only stores the rate.
    ''' </summary>
    Private Property Baud() As Integer
        Get
            Return commDevice.BaudRate
        End Get
        Set(ByVal value As Integer)
            Dim shouldClose As Boolean
            Try
                If commDevice.IsOpen Then
                    shouldClose = True
                    commDevice.Close()
                End If

                commDevice.BaudRate = value

                If shouldClose Then commDevice.Open()
            Catch ex As Exception
                Throw New Exception("Serial Port Set Baud Error - " & Err.Description)
            End Try

        End Set
    End Property

    ''' <summary>
    ''' Acts only when the settings string differs from the old one. Fields are read by position,
    ''' e.g. "COM1,9600,E,7,1" gives COM1, 9600 baud, even parity, 7 data bits and StopBits.One;
    ''' fewer than five fields fails on the index and is rethrown with this routine's message.
    ''' </summary>
    Friend Overrides Sub PortInfoChanged(ByVal OldInfo As clsPortInfo)
        Try
            If OldInfo.PortSettings <> PortInfo.PortSettings Then
                Dim SettingsArray() As String
                Dim WasOpen As Boolean
                SettingsArray = Split(PortInfo.PortSettings, ",")
                WasOpen = commDevice.IsOpen
                If WasOpen Then commDevice.Close()
                'Port,Baud,Parity,Bits,Stop
                commDevice.PortName = SettingsArray(0)
                Me.Baud = CInt(SettingsArray(1))
                ' Matching ignores case; a letter other than N, E, O, M or S leaves the parity as
                ' it was.
                Select Case UCase$(SettingsArray(2))
                    Case "N" : commDevice.Parity = Parity.None
                    Case "E" : commDevice.Parity = Parity.Even
                    Case "O" : commDevice.Parity = Parity.Odd
                    Case "M" : commDevice.Parity = Parity.Mark
                    Case "S" : commDevice.Parity = Parity.Space
                End Select
                commDevice.DataBits = CInt(SettingsArray(3))
                ' The number maps straight onto the StopBits enumeration, so 1 is One, 2 is Two
                ' and 3 is OnePointFive.
                commDevice.StopBits = CType(CInt(SettingsArray(4)), StopBits)

                ' Reopened only when it was open before, so changing the settings of a closed port
                ' does not open it.
                If WasOpen Then commDevice.Open()
                TripPortStateChanged(PortState, PortInfo.PortID)
            End If
        Catch ex As Exception
            Throw New Exception("Serial Port PortInfo Changed Error - " & Err.Description)
        End Try
    End Sub

    Friend Overrides Property PortOpen() As Boolean
        Get
            Return commDevice.IsOpen
        End Get
        Set(ByVal value As Boolean)
            Try
                ' Nothing happens when the port is already in the requested state, so no state
                ' event or init data is repeated.
                If commDevice.IsOpen <> value Then
                    If value Then
                        commDevice.Open()
                        TripPortStateChanged(PortState, PortInfo.PortID)
                        ' Init data goes out right after each open, through the same SendData path
                        ' as other traffic.
                        If PortInfo.PortInitData <> vbNullString Then SendData(PortInfo.PortInitData)
                    Else
                        commDevice.Close()
                        TripPortStateChanged(PortState, PortInfo.PortID)
                    End If
                End If
            Catch ex As Exception
                Throw New Exception("Serial Port Set PortOpen Error - " & Err.Description)
            End Try
        End Set
    End Property

    Private Sub commDevice_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles commDevice.DataReceived
        Dim Position As Integer
        Dim IncomingDataString As String
        Dim EOM_With_Data As Boolean
        Dim UpperBound As Integer
        Dim MessageArray() As String
        Dim DataString As String

        Try
            ' Without a PortEOM, each read is passed on as it arrives, with no buffering.
            If PortInfo.PortEOM <> vbNullString Then
                IncomingData.Append(commDevice.ReadExisting())
                DataString = IncomingData.ToString
                If InStr(DataString, PortInfo.PortEOM) > 0 Then
                    ' we have a full message

                    ' if the message ends with an EOM
                    EOM_With_Data = False
                    ' Example with PortEOM "|": buffer "A|B" does not end in "|", so it splits
                    ' into A and B, trips "A|" and keeps B; buffer "A|B|" is trimmed to "A|B" and
                    ' trips both "A|" and "B|".
                    If Right(DataString, Len(PortInfo.PortEOM)) = PortInfo.PortEOM Then
                        EOM_With_Data = True
                        DataString = Left(DataString, Len(DataString) - Len(PortInfo.PortEOM))
                    End If


                    ' Split it up into messages
                    MessageArray = Split(DataString, PortInfo.PortEOM)

                    ' Cleared before the leftover fragment is put back, so only the unfinished
                    ' tail stays buffered.
                    IncomingData.Length = 0
                    If EOM_With_Data = False Then
                        ' if not, the last message is a continuation of the next
                        UpperBound = MessageArray.GetUpperBound(0) - 1
                        IncomingData.Append(MessageArray(MessageArray.GetUpperBound(0)))
                    Else
                        UpperBound = MessageArray.GetUpperBound(0)
                    End If

                    ' Trip the data received for everything except the EOM
                    For Position = 0 To UpperBound
                        IncomingDataString = MessageArray(Position) & PortInfo.PortEOM
                        TripDataReceived(IncomingDataString, PortInfo.PortID)
                    Next Position
                End If
            Else
                IncomingDataString = commDevice.ReadExisting()
                TripDataReceived(IncomingDataString, PortInfo.PortID)
            End If

        Catch ex As Exception
            ' This runs on the serial port's own event thread, where an exception thrown on
            ' would end the whole process, so the error goes no further.
            Err.Clear()
        End Try
    End Sub

    Friend Overrides Sub SendData(ByVal strData As String, Optional ByVal lngSubID As Long = -1)
        Try
            ' While the port is closed, the data is dropped with no error.
            If commDevice.IsOpen Then commDevice.Write(strData)
        Catch ex As Exception
            Throw New Exception("Serial Port SendData Error - " & Err.Description)
        End Try
    End Sub
End Class
