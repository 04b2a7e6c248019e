Imports System.Text
Imports System.Speech
Imports System.Speech.Synthesis

Module DataMod

    ''' <summary>
    ''' Contract for a port object: its settings, an open flag, a state text, a send call whose sub
    ''' ID defaults to -1, and two events whose delegate signatures match SubscripPortStateChanged
    ''' and SubscripPortDataReceived below.
    ''' </summary>
    Friend Interface IPort

        Delegate Sub PortStateChangedEventHandler( _
            ByVal strState As String, ByVal lngPortID As Long)
        Delegate Sub DataReceivedEventHandler( _
            ByVal strData As String, ByVal lngPortID As Long, ByVal lngSubID As Long)

        Property PortInfo As clsPortInfo
        Property PortOpen As Boolean
        ReadOnly Property PortState As String
        Sub SendData(ByVal strData As String, Optional ByVal lngSubID As Long = -1)
        Event DataReceived As DataReceivedEventHandler
        Event PortStateChanged As PortStateChangedEventHandler

    End Interface

    ' ==== CONSTANTS ==========================================================
    Friend Const LISTENPORT As Integer = 11051

    ' ==== GLOBAL VARIABLES ===================================================
    Dim Talker As SpeechSynthesizer = New SpeechSynthesizer
    ''' <summary>
    ''' Holds the UserName and Password that LOGIN checks against; RefreshPorts replaces it with a
    ''' freshly deserialized copy on every call.
    ''' </summary>
    Private MasterData As New clsStoreData

    ''' <summary>
    ''' Both are created once, by the first RefreshPorts call. SubScripData keeps any unfinished
    ''' line left over from one DataReceived call so the next call can complete it.
    ''' </summary>
    Friend SubScripPort As clsTCPServer, _
           SubScripData As StringBuilder
    ''' <summary>
    ''' Maps a Long connection ID to its clsClientState. Entries are added on ClientConnected and
    ''' removed on ClientDisconnected, and LOGIN and CheckAuthentication read them.
    ''' </summary>
    Private ClientStates As Hashtable

    '==== PROCEDURE_TRACKING =================================================
    '   PROCEDURE NAME:       StartService
    '   CREATION DATE:        2007-03-23
    '   INPUT PARMS:          none
    '   RETURN VALUES:        True when the configuration was loaded
    '   ACCESS:               friend
    '   DATA EFFECTS:         stuff
    '   DESCRIPTION:          Loads the port configuration for the service
    '   DEPENDS ON:           none
    '=========================================================================

    Friend Function StartService() As Boolean

        Dim bolSuccess As Boolean = False

        ' Any exception from RefreshPorts is swallowed and reported only as False, for example the
        ' FileNotFoundException raised when the XML file is absent.
        Try
            ' Force a simple loading of configuration information
            RefreshPorts()

            bolSuccess = True
        Catch ex As Exception
            bolSuccess = False
        End Try


        Return bolSuccess

    End Function

    '==== PROCEDURE_TRACKING =================================================
    '   PROCEDURE NAME:       SubscripPortDataReceived
    '   CREATION DATE:        2007-03-01
    '   INPUT PARMS:          none
    '   RETURN VALUES:        none
    '   ACCESS:               internal
    '   DATA EFFECTS:         stuff
    '   DEPENDS ON:           none
    '=========================================================================
    Friend Sub SubscripPortDataReceived(ByVal strData As String, ByVal lngPortID As Long, ByVal lngSubID As Long)
        ' An exception anywhere below silently stops work on the rest of this chunk. Lines already
        ' handled stay handled, and the buffer has already been reset.
        Try

            ' New data is joined to the leftover partial line before splitting, so a command split
            ' across two receives is rebuilt whole.
            SubScripData.Append(strData)

            Dim myarray() As String, myStr As String, _
                coll As ArrayList, intCount As Integer, _
                lngUBound As Long, strLine As String, _
                MyClientState As clsClientState, _
                AudioFilePath As String = Nothing, _
                TextToSpeech As String

            strLine = SubScripData.ToString

            myarray = Split(strLine, vbCrLf)

            ' Worked example: a buffer of "VER" & vbCrLf & "LOG" splits into {"VER","LOG"}.
            ' Because it does not end in CRLF, "LOG" goes back into the buffer and the loop runs
            ' only to index 0. A buffer of "VER" & vbCrLf splits into {"VER",""}, so the buffer is
            ' cleared and the empty last element is skipped below.
            If strLine.Substring(Len(strLine) - 2) = vbCrLf Then
                SubScripData.Length = 0
                lngUBound = myarray.GetUpperBound(0)
            Else
                SubScripData.Length = 0
                SubScripData.Append(myarray(myarray.GetUpperBound(0)))
                lngUBound = myarray.GetUpperBound(0) - 1
            End If
            For intCount = 0 To lngUBound
                ' Empty lines, including the one left after a trailing CRLF, are ignored. A line
                ' holding only spaces still reaches ParseLine and gets a bad command reply.
                If Len(myarray(intCount)) > 0 Then
                    myStr = Trim(myarray(intCount))
                    coll = ParseLine(myStr)
                    ' The first token is the command, matched without regard to case.
                    Select Case UCase(coll(0))
                        Case "VER"
                            SubScripPort.SendData("SA_AudioPlay Version 1.00" & vbCrLf, -1)
                        Case "LOGIN"
                            If ClientStates.ContainsKey(lngSubID) Then
                                MyClientState = ClientStates.Item(lngSubID)
                                ' At least three tokens are needed: the command, the user and the
                                ' password. The user name is compared case-insensitively and the
                                ' password exactly. The flag is never reset, so after one success
                                ' a later LOGIN with wrong values still replies success.
                                If coll.Count > 2 Then
                                    If (LCase(coll(1)) = LCase(MasterData.UserName) And coll(2) = MasterData.Password) Then
                                        MyClientState.HasLoggedIn = True
                                    End If
                                End If
                                If MyClientState.HasLoggedIn Then
                                    SubScripPort.SendData("Login Succeeded" & vbCrLf, -1)
                                Else
                                    SubScripPort.SendData("Login Failed" & vbCrLf, -1)
                                End If
                            Else
                                SubScripPort.SendData("Login Failed" & vbCrLf, -1)
                            End If
                        Case "PLAYAUDIO"
                            If CheckAuthentication(lngSubID) Then
                                ' "PLAYAUDIO" is 9 characters, so Substring(10) skips it and one
                                ' separator. The path is the rest of the trimmed line taken raw,
                                ' spaces and quotes included. For example, "PLAYAUDIO C:\a b.wav"
                                ' gives "C:\a b.wav".
                                If myStr.Length > 9 Then
                                    AudioFilePath = myStr.Substring(10)
                                    ' When the file does not exist, no reply is sent.
                                    If My.Computer.FileSystem.FileExists(AudioFilePath) Then
                                        Try
                                            ' With its default play mode, Audio.Play returns
                                            ' without waiting for playback to end, so the
                                            ' "Playing" reply follows right away.
                                            My.Computer.Audio.Play(AudioFilePath)
                                            SubScripPort.SendData("Playing " & AudioFilePath & vbCrLf, -1)
                                        Catch mErr As Exception
                                            SubScripPort.SendData("Error Playing " & AudioFilePath & vbCrLf, -1)
                                        End Try
                                    End If

                                End If
                            Else
                                ' AudioFilePath is only set on the authenticated path, so this
                                ' reply carries no path text.
                                SubScripPort.SendData("Error Please Login " & AudioFilePath & vbCrLf, -1)
                            End If
                            Exit Select
                        Case "TEXTTOSPEECH"
                            If CheckAuthentication(lngSubID) Then
                                ' "TEXTTOSPEECH" is 12 characters, so Substring(13) skips it and
                                ' one separator. The text is spoken exactly as it appears in the
                                ' line.
                                If myStr.Length > 12 Then
                                    TextToSpeech = myStr.Substring(13)
                                    ' SpeakAsync queues the text and returns at once, so the reply
                                    ' is sent before speaking finishes, and several requests play
                                    ' one after another.
                                    Talker.SpeakAsync(TextToSpeech)
                                    SubScripPort.SendData("Speaking " & TextToSpeech & vbCrLf, -1)
                                End If
                            Else
                                SubScripPort.SendData("Error Please Login " & AudioFilePath & vbCrLf, -1)
                            End If
                            Exit Select
                        Case Else

                            ' Unlike the other replies, which pass -1, this passes the sender's
                            ' sub ID.
                            SendBadCommandErr(lngSubID)
                    End Select
                End If
            Next

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Reloads the credentials from SAAPStoreData.xml beside the executing assembly on every call.
    ''' FileMode.Open throws when the file is missing, and that exception propagates to the caller.
    ''' </summary>
    Friend Sub RefreshPorts()
        'The login is read from the file beside the exe
        Dim serialStoreData As New Xml.Serialization.XmlSerializer(GetType(clsStoreData))
        Using fsStoreData As New IO.FileStream(IO.Path.Combine(IO.Path.GetDirectoryName( _
            Reflection.Assembly.GetExecutingAssembly().Location), "SAAPStoreData.xml"), IO.FileMode.Open)
            MasterData = serialStoreData.Deserialize(fsStoreData)
        End Using

        ' The server is built only once, so later calls just refresh MasterData and leave the
        ' existing connections and buffers alone.
        If SubScripPort Is Nothing Then
            SubScripData = New StringBuilder
            ClientStates = New Hashtable
            SubScripPort = New clsTCPServer
            ' Handlers are attached and the buffer and table are created before the port is
            ' opened, so events never find them missing.
            AddHandler SubScripPort.DataReceived, AddressOf SubscripPortDataReceived
            AddHandler SubScripPort.PortStateChanged, AddressOf SubscripPortStateChanged
            AddHandler SubScripPort.ClientConnected, AddressOf SubscripPortClientConnected
            AddHandler SubScripPort.ClientDisconnected, AddressOf SubscripPortClientDisconnected
            'Empty settings listen on LISTENPORT
            SubScripPort.PortOpen = True
        End If
    End Sub

    Private Sub SendBadCommandErr(ByVal lngSubID As Long)
        '==== PROCEDURE_TRACKING =================================================
        '   PROCEDURE NAME:       SendBadCommandErr
        '   CREATION DATE:        2007-06-28
        '   INPUT PARMS:          none
        '   RETURN VALUES:        none
        '   ACCESS:               private
        '   DATA EFFECTS:         stuff
        '   DESCRIPTION:          dumps status info for the calling port
        '   DEPENDS ON:           none
        '=========================================================================

        Try
            ' The reply is addressed to the sub ID of the client that sent the line.
            SubScripPort.SendData("ERROR bad command" & vbCrLf, lngSubID)
        Catch ex As Exception
            ' AssertDebug has an empty body, so send failures are dropped.
            AssertDebug("DataMod_SendBadCommand Error - " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Port state changes are received but ignored.
    ''' </summary>
    Friend Sub SubscripPortStateChanged(ByVal strState As String, ByVal lngPortID As Long)
        '==== PROCEDURE_TRACKING =================================================
        '   PROCEDURE NAME:       SubscripPortStateChanged
        '   CREATION DATE:        2007-03-01
        '   INPUT PARMS:          none
        '   RETURN VALUES:        none
        '   ACCESS:               internal
        '   DATA EFFECTS:         stuff
        '   DEPENDS ON:           none
        '=========================================================================

        Try
        Catch ex As Exception
        End Try

    End Sub

    Friend Sub SubscripPortClientConnected(ByVal lngPortID As Long)
        Try
            Dim MyClientState As New clsClientState
            ' Hashtable.Add throws on a duplicate ID. The catch keeps the earlier state, including
            ' its login flag, and sends the message to AssertDebug, which discards it.
            ClientStates.Add(lngPortID, MyClientState)
        Catch ex As Exception
            AssertDebug("Could not remove the entering port - " & ex.Message)
        End Try
    End Sub


    Friend Sub SubscripPortClientDisconnected(ByVal lngPortID As Long)
        Try
            ' Removing an ID that is not present does nothing.
            ClientStates.Remove(lngPortID)
        Catch ex As Exception
            AssertDebug("Could not remove the closing port - " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Splits on single spaces but rejoins tokens while the running count of quote characters is
    ''' odd, so quoted groups stay one item with their quotes kept. Example: PLAYAUDIO "a b" gives
    ''' {PLAYAUDIO, "a b"}. A group still open at the end of the line is dropped, and consecutive
    ''' spaces yield empty items.
    ''' </summary>
    Private Function ParseLine(ByVal strLine As String) As ArrayList
        Const CStrSeparator As String = " "

        Dim Coll As New ArrayList
        Try
            'The "source" string will be split on single space
            Dim strOrig() As String = strLine.Split(CStrSeparator)
            Dim strPart As String = Nothing
            Dim intCount As Integer = 0
            Dim intCurPos As Integer
            ' Count the occurances of the quote character
            ' The modulus of that will be 0 (appended) or 1 (new concat)
            Dim intItem As Integer
            For intItem = 0 To strOrig.Length - 1
                intCurPos = strOrig(intItem).IndexOf(""""c)
                Do Until intCurPos = -1
                    intCount = intCount + 1
                    intCurPos = strOrig(intItem).IndexOf(""""c, intCurPos + 1)
                Loop
                ' An even total closes the current group. That includes a token that has no quotes
                ' and a token that holds a matched pair.
                If intCount Mod 2 = 0 Then
                    If Len(strPart) > 0 Then
                        Coll.Add(strPart & CStrSeparator & strOrig(intItem))
                    Else
                        Coll.Add(strOrig(intItem))
                    End If
                    strPart = Nothing
                    intCount = 0
                Else
                    If Len(strPart) > 0 Then
                        strPart = strPart & CStrSeparator & strOrig(intItem)
                    Else
                        strPart = strOrig(intItem)
                    End If
                End If
            Next
        Catch ex As Exception
            AssertDebug("DataMod_PareseLineErr - " & ex.Message)
        End Try

        Return Coll

    End Function

    ''' <summary>
    ''' Returns the stored login flag for the ID. It returns False for an unknown ID and on any
    ''' error, so commands that check it fail closed.
    ''' </summary>
    Private Function CheckAuthentication(ByVal lngID As Long) As Boolean

        Dim MyClientState As clsClientState, _
            HasSuccessfullyLoggedIn As Boolean

        Try
            HasSuccessfullyLoggedIn = False
            If ClientStates.ContainsKey(lngID) Then
                MyClientState = ClientStates.Item(lngID)
                HasSuccessfullyLoggedIn = MyClientState.HasLoggedIn
            Else
                HasSuccessfullyLoggedIn = False
            End If
            Return HasSuccessfullyLoggedIn
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Every message routed here, from the catch blocks above, is discarded because the body is
    ''' empty.
    ''' </summary>
    Sub AssertDebug(ByVal strData As String)
    End Sub

End Module
