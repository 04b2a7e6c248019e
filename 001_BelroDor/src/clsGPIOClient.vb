Class clsGPIOClient
    Inherits clsTCPClient

    Dim intPortNum As Integer = 1
    Dim strGPIOType As String = "GPO"

    Friend Overrides Sub SendData(ByVal strData As String, Optional ByVal lngSubID As Long = -1)
        Dim strEncodeData As String
        Try
            ' If the lock is not obtained within 100 ms, the timeout exception is swallowed by the
            ' outer Catch and nothing is queued.
            SendLock.AcquireWriterLock(100)
            Try
                'if this is a login in to the GPIO service change the string
                'and do not encode anything
                If strData = "LOGIN" & vbCrLf & "ADD GPI" & vbCrLf & "ADD GPO" & vbCrLf Then
                    strEncodeData = strData
                Else
                    'the string has characters that will interfere with the
                    'desired command formatting, so convert these characters
                    'to the ASCII equivalent in hex
                    strEncodeData = Replace(strData, Chr(13), "%0D")
                    ' With the defaults, "ON" & vbCrLf becomes GPO 1 CMD:"ON%0D%0A" followed by
                    ' CRLF. No line feed is left for the inner Replace to remove.
                    strEncodeData = Replace(strEncodeData, Chr(10), "%0A")

                    'now add the command word for the GPIO client and 
                    'get the message ready to send.  Note the GPIO device
                    'MUST be GPO in this case
                    strEncodeData = strGPIOType & " " & intPortNum & " CMD:" & """" & Replace(strEncodeData, Chr(10), vbNullString) & """" & vbCrLf
                End If

                'now trigger the write to the client
                SendList.Enqueue(strEncodeData)

            Catch exp As Exception

            Finally
                SendLock.ReleaseWriterLock()
            End Try
        Catch exp As Exception

        End Try
    End Sub

    Friend Overrides Sub PortInfoChanged(ByVal OldInfo As clsPortInfo)
        Dim ArrSplit() As String
        Dim boolSkipConnect As Boolean
        Try
            'parse the settings for the GPIO info
            ArrSplit = Split(PortInfo.PortSettings, ",")

            ' Settings are comma separated, with field 2 the GPIO type and field 3 the port
            ' number. Missing fields keep the previous values. A non-numeric port number fails the
            ' conversion and ends in the ApplicationException below.
            If UBound(ArrSplit) > 1 Then
                strGPIOType = ArrSplit(2)
            End If

            If UBound(ArrSplit) > 2 Then
                intPortNum = ArrSplit(3)
            End If
            If Not (WinsockClient Is Nothing) Then
                If WinsockClient.Connected = False Then
                    boolSkipConnect = True
                End If
                ' The client reconnects only when the settings text changed, closing an open
                ' connection first.
                If PortInfo.PortSettings <> OldInfo.PortSettings Then
                    If WinsockClient.Connected Then
                        PortOpen = False
                    End If
                    ' Connect only builds a new client when this is Nothing.
                    WinsockClient = Nothing
                    Connect()
                End If
            End If
            ' The state is reported after every settings assignment, even when nothing changed.
            TripPortStateChanged(PortState, PortInfo.PortID)
        Catch exp As Exception
            Throw New ApplicationException("GPIO Client Port Info Changed Error")
        End Try
    End Sub
End Class
