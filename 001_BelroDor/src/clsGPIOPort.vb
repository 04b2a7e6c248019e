''' <summary>
''' GPIO port that formats commands and passes them to a shared GPIO base by IP address. It
''' registers through AddGPIOBase and is removed with ClearGPIOBase.
''' </summary>
Class clsGPIOPort
    Inherits clsGenericPort

    Dim intPortNum As Integer = 1
    Dim strGPIOType As String = "GPO"
    Dim strIPAddress As String
    Dim boolSkipQuotes As Boolean

    Friend Overrides ReadOnly Property PortState() As String
        Get
            Return "GPIO Port " & GetBasePortState(strIPAddress)
        End Get
    End Property

    ''' <summary>
    ''' Settings are read as IP,field 1,type,port number,optional T. Field 1 is not used here.
    ''' </summary>
    Friend Overrides Sub PortInfoChanged(ByVal OldInfo As clsPortInfo)
        Dim ArrSplit() As String
        Try
            'the port settings were changed fix the GPIO base
            'if the old info was different then the new info
            If OldInfo.PortSettings <> PortInfo.PortSettings Then
                'remove from the old stuff
                Dim boolIsGPO As Boolean = False
                Dim intGPPort As Integer = 0
                ' This local shadows the class field. The field is set through Me.strIPAddress,
                ' and only when the new settings pass the check below.
                Dim strIPAddress As String = Nothing
                If OldInfo.PortSettings <> Nothing Then
                    ArrSplit = Split(OldInfo.PortSettings, ",")
                    strIPAddress = ArrSplit(0)
                    ' At least four fields are needed; otherwise the port number stays 0 and
                    ' nothing is cleared. Any type other than GPO, after trimming and
                    ' upper-casing, counts as GPI.
                    If UBound(ArrSplit) > 2 Then
                        'part 2 is the port type check if it is GPO
                        If Trim(UCase(ArrSplit(2))) = "GPO" Then
                            'this is a GPO port so fill in the array
                            boolIsGPO = True
                        End If
                        'now store teh port number
                        If IsNumeric(ArrSplit(3)) Then
                            'fill in the GPIO port number
                            intGPPort = ArrSplit(3)
                        End If
                    End If
                    'check for valid info
                    If strIPAddress <> Nothing And intGPPort > 0 Then
                        ClearGPIOBase(strIPAddress, boolIsGPO, intGPPort)
                    End If
                End If

                'add in the new stuff
                boolIsGPO = False
                intGPPort = 0
                strIPAddress = Nothing
                If PortInfo.PortSettings <> Nothing Then
                    ArrSplit = Split(PortInfo.PortSettings, ",")

                    'figure out is this is uses normal dos quotes
                    'like the old framework then flag this to be true
                    boolSkipQuotes = False
                    ' Only an exact, case-sensitive "T" in field 4 drops the quotes. This flag is
                    ' updated even when the rest of the new settings fail the check.
                    If UBound(ArrSplit) > 3 Then
                        If ArrSplit(4) = "T" Then
                            boolSkipQuotes = True
                        End If
                    End If

                    strIPAddress = ArrSplit(0)
                    If UBound(ArrSplit) > 2 Then
                        'part 2 is the port type check if it is GPO
                        If Trim(UCase(ArrSplit(2))) = "GPO" Then
                            'this is a GPO port so fill in the array
                            boolIsGPO = True
                        End If
                        'now store the port number
                        If IsNumeric(ArrSplit(3)) Then
                            'fill in the GPIO port number
                            intGPPort = ArrSplit(3)
                        End If
                    End If
                    'check for valid info
                    If strIPAddress <> Nothing And intGPPort > 0 Then
                        AddGPIOBase(strIPAddress, boolIsGPO, intGPPort)
                        'fill in teh class variables
                        intPortNum = intGPPort
                        Me.strIPAddress = strIPAddress
                        If boolIsGPO Then
                            strGPIOType = "GPO"
                        Else
                            strGPIOType = "GPI"
                        End If
                    End If
                End If
            End If
        Catch exp As Exception
            Throw New ApplicationException("GPIO Port Port Info Changed Error")
        End Try
    End Sub

    Friend Overrides Sub SendData(ByVal strData As String, Optional ByVal lngSubID As Long = -1)
        Dim strDataOut As String
        Try
            'the string has characters that will interfere with the
            'desired command formatting, so convert these characters
            'to the ASCII equivilent in hex
            strDataOut = Replace(strData, Chr(13), "%0D")
            strDataOut = Replace(strDataOut, Chr(10), "%0A")

            'now add the command word for the GPIO client and 
            'get the message ready to send.  Note the GPIO device
            'MUST be GPO in this case
            If boolSkipQuotes Then
                ' For example, GPI port 3 sending "ON" & vbCr gives GPI 3 CMD:ON%0D with the T
                ' flag, or GPI 3 CMD:"ON%0D" without it, each followed by CRLF.
                strDataOut = strGPIOType & " " & intPortNum & " CMD:" & Replace(strDataOut, Chr(10), vbNullString) & vbCrLf
            Else
                'This uses the exact old way to format the command
                'this is required for the older BTSC stuff
                strDataOut = strGPIOType & " " & intPortNum & " CMD:" & """" & Replace(strDataOut, Chr(10), vbNullString) & """" & vbCrLf
            End If

            'Send to the GPIO base class
            SendGPIOMessageToBase(strIPAddress, strDataOut)
        Catch exp As Exception
            Throw New ApplicationException("GPIO Port Send Data Error")
        End Try
    End Sub

End Class
