Imports System.IO
Imports System.Xml.Serialization
Imports System.Threading

''' <summary>
''' Shared state and logic for a text-routing service. It loads XML settings from the executable's
''' folder and builds one IPort per configured port. Text arriving on a port is forwarded to the
''' destinations named in RouteTable and MultiplexTable. Routes are changed and queried through a
''' line-based command protocol on RouteControl, and the route tables are written back to XML.
''' </summary>
Module DataMod

    'Storage Containers
    Public MasterSettings As clsMasterSettings
    ''' <summary>
    ''' Holds the IPort objects built by RefreshPorts. Every lookup in this module finds a port by
    ''' comparing PortInfo.PortID, and uses the first match.
    ''' </summary>
    Friend arrAllPorts As ArrayList
    ''' <summary>
    ''' Columns are 0 = source port ID, 1 = destination port ID and 2 = lock flag (0 or 1).
    ''' RefreshPorts appends exactly one row per port it creates, keyed by destination. Row 0 is
    ''' skipped by every search, which starts at 1.
    ''' </summary>
    Friend RouteTable As clsSearchGrid
    ''' <summary>
    ''' Same three columns as RouteTable, but a destination may have several rows. Each row names an
    ''' extra source whose data is also delivered to that destination, in addition to the RouteTable
    ''' source.
    ''' </summary>
    Friend MultiplexTable As clsSearchGrid

    ''' <summary>
    ''' Holds clsTCPClient connections, one per GPIO driver IP address, keyed by IPToLong of that
    ''' address. It is a 1-based VB Collection, so index loops run from 1 to Count.
    ''' </summary>
    Private collGPIOBasePorts As New Collection

    'Route "Server" Port
    Friend RouteControl As clsTCPServer

    'Other Variables and Objects
    Private WithEvents timSaveRoutes As System.Timers.Timer
    ''' <summary>
    ''' Ends with the directory separator, so every settings file name is appended directly, for
    ''' example strApplicationPath &amp; "SAPRRouteTable.xml".
    ''' </summary>
    Public strApplicationPath As String
    ''' <summary>
    ''' Watches the application folder. Its handlers only enable the refresh timers; the real reload
    ''' happens when a timer elapses.
    ''' </summary>
    Private WithEvents FSysWatch As System.IO.FileSystemWatcher
    ''' <summary>
    ''' Acts as a one-shot delay: the Elapsed handler disables the timer before reloading. Repeated
    ''' file events within the interval therefore lead to a single RefreshPorts call.
    ''' </summary>
    Private WithEvents timRefreshPorts As System.Timers.Timer
    ''' <summary>
    ''' Acts as a one-shot delay like timRefreshPorts, but it reloads MasterSettings instead.
    ''' </summary>
    Private WithEvents timRefreshMasterSettings As System.Timers.Timer

    ''' <summary>
    ''' Returns False without touching any state when CheckLicense fails. Otherwise it returns True
    ''' after RunService. Exceptions thrown by RunService, such as unreadable settings files, pass
    ''' straight to the caller.
    ''' </summary>
    Friend Function StartService() As Boolean
        'Nothing starts without a valid license
        If Not CheckLicense() Then Return False
        RunService()
        Return True
    End Function

    ''' <summary>
    ''' The order of steps matters. The path must be set before any file is read, and MasterSettings
    ''' must be loaded before RouteControl takes its port number. The tables must exist before
    ''' RefreshPorts appends rows. GetRouteInfo runs after RefreshPorts because it only fills rows
    ''' that already exist, so saved routes for ports missing from the port file are dropped.
    ''' </summary>
    Friend Sub RunService()
        'Settings files lie beside the exe
        strApplicationPath = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location) & Path.DirectorySeparatorChar
        GetMasterSettings()

        'Storage Containers, row 0 of each table is a placeholder
        arrAllPorts = New ArrayList
        ' A fresh table holds only the placeholder row. PopulateStoreRouteList therefore sizes its
        ' array as RowCount - 2: with three ports RowCount is 4, giving array indices 0 to 2.
        RouteTable = New clsSearchGrid(0, 2)
        MultiplexTable = New clsSearchGrid(0, 2)
        ' Called here with an empty arrAllPorts, so the removal pass does nothing. Every
        ' configured port is created, opened and given a RouteTable row with source 0 and lock 0.
        RefreshPorts()
        If File.Exists(strApplicationPath & "SAPRRouteTable.xml") Then GetRouteInfo()

        ' System.Timers.Timer created with only an interval starts disabled. Each timer runs only
        ' after something sets Enabled to True, either a route change or a file event. The
        ' intervals are in milliseconds.
        timSaveRoutes = New System.Timers.Timer(2000)
        timRefreshPorts = New System.Timers.Timer(1000)
        timRefreshMasterSettings = New System.Timers.Timer(1000)

        'Route "Server" Port
        RouteControl = New clsTCPServer
        ' The listening port for the command protocol comes only from MasterSettings at startup. A
        ' later reload of MasterSettings does not reconfigure this open port.
        RouteControl.PortInfo.PortSettings = MasterSettings.intRouterControlPort
        AddHandler RouteControl.DataReceived, AddressOf RouteControlReceivedHandler
        ' The handler is attached before the port is opened, so the first command from a client is
        ' not lost.
        RouteControl.PortOpen = True

        'Start Monitoring Changes
        FSysWatch = New FileSystemWatcher(strApplicationPath)
        FSysWatch.EnableRaisingEvents = True
    End Sub

    ''' <summary>
    ''' Returns False if any step throws, and the steps after the failing one are skipped. The event
    ''' handlers are detached from each port so that a closing port no longer feeds
    ''' DataReceivedHandler. StoreRoutingInfo runs after the ports and timers are shut down but
    ''' before RouteTable and MultiplexTable are released, because it reads both tables.
    ''' </summary>
    Friend Function StopService() As Boolean
        Try
            'Stop Monitoring Changes
            FSysWatch.Dispose()
            FSysWatch = Nothing

            'Kill any memory hogs
            MasterSettings = Nothing

            'Kill Ports
            Dim intIndex As Integer
            Dim TempPort As IPort
            ' Closes each port and detaches its handlers, then clears its slot. The list itself is
            ' released after the loop.
            For intIndex = 0 To arrAllPorts.Count - 1
                TempPort = arrAllPorts.Item(intIndex)
                TempPort.PortOpen = False
                RemoveHandler TempPort.DataReceived, AddressOf DataReceivedHandler
                RemoveHandler TempPort.PortStateChanged, AddressOf PortStateChangedHandler
                arrAllPorts.Item(intIndex) = Nothing
            Next
            arrAllPorts = Nothing

            'Kill Route Control
            RouteControl.PortOpen = False
            RouteControl = Nothing

            'Kill Save Route Timer
            timSaveRoutes.Enabled = False
            timSaveRoutes.Dispose()
            timSaveRoutes = Nothing

            'Kill Refresh Ports Timer
            timRefreshPorts.Enabled = False
            timRefreshPorts.Dispose()
            timRefreshPorts = Nothing

            'Kill Refresh MasterSettings Timer
            timRefreshMasterSettings.Enabled = False
            timRefreshMasterSettings.Dispose()
            timRefreshMasterSettings = Nothing

            'Store Routing Info
            StoreRoutingInfo()

            'Kill Route Table
            RouteTable = Nothing
            ' Both tables are released only after StoreRoutingInfo has written them to disk.
            MultiplexTable = Nothing

            Return True

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Replaces the whole MasterSettings object with a freshly deserialized one. Only
    ''' InvalidOperationException, which XmlSerializer raises for malformed XML, is rewrapped with a
    ''' message. Other errors, such as FileNotFoundException from FileMode.Open, propagate
    ''' unchanged.
    ''' </summary>
    Friend Sub GetMasterSettings()
        Try
            'Get Master Settings from File
            Dim serialMasterSettings As XmlSerializer
            'Read Master Settings from File
            serialMasterSettings = New XmlSerializer(GetType(clsMasterSettings))
            ' The Using block closes the file right after reading, so StoreMasterSettings can
            ' rewrite the same file later.
            Using fsMasterSettings As New FileStream(strApplicationPath & "SAPRMasterSettings.xml", FileMode.Open)
                MasterSettings = serialMasterSettings.Deserialize(fsMasterSettings)
            End Using
        Catch ex As InvalidOperationException
            Throw New Exception("Error Getting Master Settings - " & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a new clsFilePortSettings on every call. RefreshPorts assigns its clsPortInfo
    ''' objects directly to ports, so a port holds the instance loaded at its last create or
    ''' settings change.
    ''' </summary>
    Friend Function GetPortSettings() As clsFilePortSettings
        Try
            'Get Port Settings from File
            Dim FileSettingsStorageMaster As clsFilePortSettings
            Dim serialPortSettings As XmlSerializer
            'Read Port Settings from File
            serialPortSettings = New XmlSerializer(GetType(clsFilePortSettings))
            Using fsPortSettings As New FileStream(strApplicationPath & "SAPRPortSettings.xml", FileMode.Open)
                FileSettingsStorageMaster = serialPortSettings.Deserialize(fsPortSettings)
            End Using

            Return FileSettingsStorageMaster
        Catch ex As InvalidOperationException
            Throw New Exception("Error Getting Port Settings - " & Err.Description)
        End Try
    End Function

    ''' <summary>
    ''' Syncs arrAllPorts with SAPRPortSettings.xml in two passes. First, ports whose PortID is no
    ''' longer in the file are closed and removed. Second, each file entry is matched by PortID. If
    ''' the type changed, the port and its RouteTable row are dropped and the port is rebuilt as
    ''' new, with source 0. If the settings changed, PortInfo is replaced and the port reopened if
    ''' it was open. An unmatched entry becomes a new, opened port with a new RouteTable row.
    ''' </summary>
    Friend Sub RefreshPorts()
        'Update Ports to File Settings
        Try
            Dim TempPort As IPort
            Dim blnPortFound As Boolean
            Dim intPortIndex As Integer
            Dim intSettingIndex As Integer

            'Get Settings From File
            Dim FileSettingsStorageMaster As clsFilePortSettings
            FileSettingsStorageMaster = GetPortSettings()
            ' Decodes %XX escapes in PortEOM and PortInitData before the values are copied into
            ' ports, so ports receive the real characters, for example %0D%0A becomes CR LF.
            UnescapeStringData(FileSettingsStorageMaster)
            If FileSettingsStorageMaster Is Nothing Then Exit Sub

            'Kill Ports Not Listed in File
            For intPortIndex = arrAllPorts.Count - 1 To 0 Step -1
                blnPortFound = False
                TempPort = arrAllPorts.Item(intPortIndex)
                ' GetUpperBound(0) of an empty array is -1, so with no file entries the inner loop
                ' never runs and every port is removed.
                For intSettingIndex = 0 To FileSettingsStorageMaster.arrPorts.GetUpperBound(0)
                    If TempPort.PortInfo.PortID = FileSettingsStorageMaster.arrPorts(intSettingIndex).PortID Then
                        blnPortFound = True
                        Exit For
                    End If
                Next
                If Not blnPortFound Then
                    TempPort.PortOpen = False
                    RemoveHandler TempPort.DataReceived, AddressOf DataReceivedHandler
                    RemoveHandler TempPort.PortStateChanged, AddressOf PortStateChangedHandler
                    TempPort = Nothing
                    arrAllPorts.RemoveAt(intPortIndex)
                End If
            Next

            'Create new ports or refresh existing ports
            Dim intOldPortIndex As Integer
            For intPortIndex = 0 To FileSettingsStorageMaster.arrPorts.GetUpperBound(0)
                blnPortFound = False
                ' Also walks backwards, because the type-change branch calls RemoveAt inside this
                ' loop.
                For intOldPortIndex = arrAllPorts.Count - 1 To 0 Step -1
                    TempPort = arrAllPorts.Item(intOldPortIndex)
                    If TempPort.PortInfo.PortID = FileSettingsStorageMaster.arrPorts(intPortIndex).PortID Then
                        blnPortFound = True
                        With FileSettingsStorageMaster.arrPorts(intPortIndex)
                            If TempPort.PortInfo.PortType <> .PortType Then
                                'Port Type Has Changed
                                TempPort.PortOpen = False
                                arrAllPorts.RemoveAt(intOldPortIndex)
                                ' Finds the row whose destination column equals this PortID. The
                                ' search starts at row 1 to skip the placeholder.
                                Dim intConvRouteIndex As Integer = RouteTable.FindNext(1, 1, TempPort.PortInfo.PortID)
                                If intConvRouteIndex > -1 Then
                                    RouteTable.RemoveRow(intConvRouteIndex)
                                End If
                                ' Resetting the flag sends this entry to the creation block below.
                                ' The port comes back with the new type and a new RouteTable row
                                ' whose source is 0.
                                blnPortFound = False
                            Else

                                'Sometimes EOM does not save in the file if it is truly no data and written as a settings file from within notepad.
                                TempPort.PortInfo.PortEOM = .PortEOM

                                ' This is a plain string comparison. PortName, PortDescription and
                                ' the other fields only take effect when PortSettings also
                                ' differs, because PortInfo is replaced as a whole only here;
                                ' PortEOM is the one field copied every time.
                                If TempPort.PortInfo.PortSettings <> .PortSettings Then
                                    'Update Port Settings
                                    Dim blnPortWasOpen As Boolean = TempPort.PortOpen
                                    TempPort.PortOpen = False
                                    ' The open state is saved first so that a port that was closed
                                    ' stays closed after its settings change.
                                    TempPort.PortInfo = FileSettingsStorageMaster.arrPorts(intPortIndex)
                                    If blnPortWasOpen Then TempPort.PortOpen = True
                                End If
                            End If
                        End With
                    End If
                Next
                If Not blnPortFound Then
                    'New Port Is Added to Array
                    Select Case FileSettingsStorageMaster.arrPorts(intPortIndex).PortType
                        Case clsPortInfo.enumPortType.enmAxiaDriverGPO : TempPort = New clsGPIOPort()
                        Case clsPortInfo.enumPortType.enmSerial : TempPort = New clsSerial()
                        Case clsPortInfo.enumPortType.enmTCPClient : TempPort = New clsTCPClient()
                        Case clsPortInfo.enumPortType.enmTCPServer : TempPort = New clsTCPServer()
                        Case clsPortInfo.enumPortType.enmUDPClient : TempPort = New clsGenericPort()
                        Case clsPortInfo.enumPortType.enmUDPServer : TempPort = New clsGenericPort()
                        Case Else : TempPort = New clsGenericPort()
                    End Select
                    TempPort.PortInfo = FileSettingsStorageMaster.arrPorts(intPortIndex)
                    AddHandler TempPort.DataReceived, AddressOf DataReceivedHandler
                    AddHandler TempPort.PortStateChanged, AddressOf PortStateChangedHandler
                    ' An open failure is ignored so that one bad port does not stop the rest of
                    ' the file from loading. The port is still listed and still gets a route row.
                    Try
                        TempPort.PortOpen = True
                    Catch ex As Exception
                        'Do Nothing
                    End Try
                    arrAllPorts.Add(TempPort)
                    ' The new destination row starts with source 0 and unlocked. GetRouteInfo, or
                    ' an ActivateRoute command, can change it later.
                    RouteTable.AddRow()
                    RouteTable(RouteTable.RowCount - 1, 0) = 0
                    RouteTable(RouteTable.RowCount - 1, 1) = FileSettingsStorageMaster.arrPorts(intPortIndex).PortID
                    RouteTable(RouteTable.RowCount - 1, 2) = 0
                End If
            Next

        Catch ex As Exception
            Throw New Exception("Refresh Ports Error - " & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Forwards text received on port lngID. A destination is collected from every RouteTable row
    ''' and every MultiplexTable row whose source column equals lngID. The text is then sent to the
    ''' first port whose PortID matches each destination. A destination listed in both tables
    ''' receives the text twice.
    ''' </summary>
    Friend Sub DataReceivedHandler(ByVal strData As String, ByVal lngID As Long, ByVal lngSubID As Long)
        Try
            Dim blnGPIO As Boolean
            Dim collDestinations As New Collection
            Dim TempPort As IPort
            Dim intRowIndex As Integer
            Dim strVisibleData As String
            strVisibleData = strData

            'Find Port Determine if GPIO Port
            For Each TempPort In arrAllPorts
                If TempPort.PortInfo.PortID = lngID Then
                    If TempPort.PortInfo.PortType = clsPortInfo.enumPortType.enmAxiaDriverGPO Then
                        blnGPIO = True
                    End If
                    Exit For
                End If
            Next

            'If GPIO Check for or clear CMD
            If blnGPIO Then
                ' GPIO text is only forwarded if it contains CMD:" (case-insensitive), and only
                ' the quoted part is sent. For X CMD:"AB", InStr gives 3 and Len is 10. Since 10 >
                ' 8, Right keeps 10-3-4 = 3 characters (AB"), and the closing quote is then
                ' trimmed, leaving AB.
                intRowIndex = InStr(strVisibleData, "CMD:" & Chr(34), CompareMethod.Text)
                If intRowIndex > 0 Then
                    ' Needs at least two characters after the opening quote. For CMD:"" the length
                    ' is 6, which is not greater than 1+5, so nothing is sent.
                    If Len(strVisibleData) > intRowIndex + 5 Then
                        strVisibleData = Right(strVisibleData, Len(strVisibleData) - intRowIndex - 4)
                        strVisibleData = Replace(strVisibleData, vbCrLf, vbNullString)
                        If Len(strVisibleData) > 0 Then
                            If Right(strVisibleData, 1) = Chr(34) Then
                                strVisibleData = Left(strVisibleData, Len(strVisibleData) - 1)
                            End If
                        End If
                        If InStr(strVisibleData, "%0A") > 0 Then
                            strVisibleData = Replace(strVisibleData, "%0A", vbLf)
                        End If
                        If InStr(strVisibleData, "%0D") > 0 Then
                            strVisibleData = Replace(strVisibleData, "%0D", vbCr)
                        End If
                        ' %25 is decoded last. That way %250A becomes the literal text %0A instead
                        ' of a line feed.
                        If InStr(strVisibleData, "%25") > 0 Then
                            strVisibleData = Replace(strVisibleData, "%25", "%")
                        End If
                    Else
                        strVisibleData = Nothing
                    End If
                Else
                    strVisibleData = Nothing
                End If

            End If

            ' VB compares Nothing as an empty string here. Both dropped GPIO text and an empty
            ' string skip forwarding.
            If strVisibleData <> Nothing Then
                'Get Map
                intRowIndex = RouteTable.FindNext(1, 0, lngID)
                ' Stops once the last row matches, so FindNext is never started past the end of
                ' the table. The same guard is used in the loop below.
                While intRowIndex <> -1
                    collDestinations.Add(RouteTable(intRowIndex, 1))
                    If intRowIndex >= RouteTable.RowCount - 1 Then Exit While
                    intRowIndex = RouteTable.FindNext(intRowIndex + 1, 0, lngID)
                End While

                'Get Multiplexer Additions
                intRowIndex = MultiplexTable.FindNext(1, 0, lngID)
                While intRowIndex <> -1
                    collDestinations.Add(MultiplexTable(intRowIndex, 1))
                    If intRowIndex >= MultiplexTable.RowCount - 1 Then Exit While
                    intRowIndex = MultiplexTable.FindNext(intRowIndex + 1, 0, lngID)
                End While

                For intRowIndex = 1 To collDestinations.Count
                    For Each TempPort In arrAllPorts
                        If TempPort.PortInfo.PortID = CLng(collDestinations(intRowIndex)) Then
                            'Send Text
                            TempPort.SendData(strVisibleData)
                            Exit For
                        End If
                    Next

                Next
            End If
        Catch ex As Exception
            Throw New Exception("Data Received Handler Error - " & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Applies saved routes to the destination rows that RefreshPorts already created. An entry is
    ''' ignored when no row has its destination. The multiplex file, when present, replaces
    ''' MultiplexTable entirely. Any error while reading it is swallowed, and the existing
    ''' MultiplexTable is kept. For the route file, only InvalidOperationException is rewrapped.
    ''' </summary>
    Friend Sub GetRouteInfo()
        'Retrieve Routing Info from File
        Dim tempRouteIndex As Integer
        Try

            'Read Route Table from File into Temp Storage Container
            Dim StoreRouteList As New clsStoreRouteTable
            Dim serialRouteStore As New XmlSerializer(GetType(clsStoreRouteTable))
            ' The stream is opened before the Using statement, and Using still disposes it when
            ' the block ends.
            Dim fsRouteStoreFile As New FileStream(strApplicationPath & "SAPRRouteTable.xml", FileMode.Open)
            Using fsRouteStoreFile
                StoreRouteList = serialRouteStore.Deserialize(fsRouteStoreFile)
            End Using

            'Load Route Table
            For tempRouteIndex = 0 To StoreRouteList.arrRoutes.GetUpperBound(0)
                ' Matches on column 1 (destination), then restores both the source and the lock
                ' flag from the file.
                Dim intRowIndex As Integer = RouteTable.FindNext(1, 1, StoreRouteList.arrRoutes(tempRouteIndex).Destination)
                If intRowIndex > -1 Then
                    RouteTable(intRowIndex, 0) = StoreRouteList.arrRoutes(tempRouteIndex).Source
                    RouteTable(intRowIndex, 2) = StoreRouteList.arrRoutes(tempRouteIndex).LockStat
                End If
            Next tempRouteIndex

            fsRouteStoreFile = Nothing
            serialRouteStore = Nothing

            'Get Multiplexors
            Try
                serialRouteStore = New XmlSerializer(GetType(clsStoreRouteTable))
                If File.Exists(strApplicationPath & "SAPRMultiplexTable.xml") Then
                    fsRouteStoreFile = New FileStream(strApplicationPath & "SAPRMultiplexTable.xml", FileMode.Open)
                    Using fsRouteStoreFile
                        StoreRouteList = serialRouteStore.Deserialize(fsRouteStoreFile)
                    End Using
                    ' The new table is built only after deserialization succeeds, so a malformed
                    ' multiplex file leaves the previous rows in place.
                    MultiplexTable = New clsSearchGrid(0, 2)
                    For tempRouteIndex = 0 To StoreRouteList.arrRoutes.GetUpperBound(0)
                        MultiplexTable.AddRow()
                        MultiplexTable(MultiplexTable.RowCount - 1, 0) = StoreRouteList.arrRoutes(tempRouteIndex).Source
                        MultiplexTable(MultiplexTable.RowCount - 1, 1) = StoreRouteList.arrRoutes(tempRouteIndex).Destination
                        MultiplexTable(MultiplexTable.RowCount - 1, 2) = StoreRouteList.arrRoutes(tempRouteIndex).LockStat
                    Next tempRouteIndex
                    fsRouteStoreFile = Nothing
                    serialRouteStore = Nothing
                End If
            Catch ex As Exception
                'Do Nothing
            End Try

        Catch ex As InvalidOperationException
            Throw New Exception("Error Getting Route Info - " & Err.Description)
        End Try


    End Sub

    ''' <summary>
    ''' Overwrites SAPRRouteTable.xml and SAPRMultiplexTable.xml from the current tables.
    ''' StreamWriter truncates an existing file. The timer and StopService both call it.
    ''' InvalidOperationException from the serializer is replaced by a fixed message; other errors
    ''' propagate.
    ''' </summary>
    Friend Sub StoreRoutingInfo()
        'Store Routing Info to File
        Try
            Dim serialRouteStore As XmlSerializer
            Dim StoreRouteList As New clsStoreRouteTable

            'Store in clsStoreRouteTable class
            StoreRouteList = PopulateStoreRouteList()

            'Write Report to File
            serialRouteStore = New XmlSerializer(GetType(clsStoreRouteTable))
            Dim swRouteStoreFile As New StreamWriter(strApplicationPath & "SAPRRouteTable.xml")
            serialRouteStore.Serialize(swRouteStoreFile, StoreRouteList)
            swRouteStoreFile.Close()

            StoreRouteList = New clsStoreRouteTable

            'Store Multiplex Info
            StoreRouteList = PopulateMultiplexList()

            'Write Report to File
            serialRouteStore = New XmlSerializer(GetType(clsStoreRouteTable))
            swRouteStoreFile = New StreamWriter(strApplicationPath & "SAPRMultiplexTable.xml")
            serialRouteStore.Serialize(swRouteStoreFile, StoreRouteList)
            swRouteStoreFile.Close()

        Catch ex As InvalidOperationException
            Throw New Exception("Check class cItem, all derrived classes must be listed with the" & _
                                 " [ XmlInclude(GetType(derrivedClass)) ]" & _
                                 " attribute!")
        End Try
    End Sub

    ''' <summary>
    ''' Copies grid rows 1 to RowCount-1 into arrRoutes indices 0 to RowCount-2, leaving out the
    ''' placeholder row. With only the placeholder, RowCount is 1 and the ReDim upper bound is -1,
    ''' giving an empty array.
    ''' </summary>
    Friend Function PopulateStoreRouteList() As clsStoreRouteTable
        Dim StoreList As New clsStoreRouteTable
        Try
            Dim intRowIndex As Integer
            ReDim StoreList.arrRoutes(RouteTable.RowCount - 2)
            For intRowIndex = 1 To RouteTable.RowCount - 1
                StoreList.arrRoutes(intRowIndex - 1).Source = RouteTable(intRowIndex, 0)
                StoreList.arrRoutes(intRowIndex - 1).Destination = RouteTable(intRowIndex, 1)
                StoreList.arrRoutes(intRowIndex - 1).LockStat = RouteTable(intRowIndex, 2)
            Next intRowIndex
        Catch ex As Exception
            Throw New Exception("Populate Store Route List Error - " & Err.Description)
        End Try
        Return StoreList
    End Function

    ''' <summary>
    ''' Builds the same list shape from MultiplexTable. When only the placeholder row exists, it
    ''' takes the explicit empty-array branch.
    ''' </summary>
    Friend Function PopulateMultiplexList() As clsStoreRouteTable
        Dim StoreList As New clsStoreRouteTable
        Try
            Dim intRowIndex As Integer
            If MultiplexTable.RowCount > 1 Then
                ReDim StoreList.arrRoutes(MultiplexTable.RowCount - 2)
                For intRowIndex = 1 To MultiplexTable.RowCount - 1
                    StoreList.arrRoutes(intRowIndex - 1).Source = MultiplexTable(intRowIndex, 0)
                    StoreList.arrRoutes(intRowIndex - 1).Destination = MultiplexTable(intRowIndex, 1)
                    StoreList.arrRoutes(intRowIndex - 1).LockStat = MultiplexTable(intRowIndex, 2)
                Next intRowIndex
            Else
                ' An upper bound of -1 gives a zero-length array. The serializer writes an empty
                ' list, and GetRouteInfo's loop later runs zero times.
                ReDim StoreList.arrRoutes(-1)
            End If
        Catch ex As Exception
            Throw New Exception("Populate Multiplex Route List Error - " & Err.Description)
        End Try
        Return StoreList
    End Function

    ''' <summary>
    ''' Disabling first makes each route-change burst produce one save. A change enables the timer
    ''' only if it is off, so the write happens 2 seconds after the first unsaved change.
    ''' </summary>
    Private Sub timSaveRoutes_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles timSaveRoutes.Elapsed
        timSaveRoutes.Enabled = False
        StoreRoutingInfo()
    End Sub

    ''' <summary>
    ''' Compares the lowercased name, so any capitalisation of the two settings file names triggers
    ''' a reload. Changes to the route or multiplex files trigger nothing.
    ''' </summary>
    Private Sub FSysWatch_Changed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles FSysWatch.Changed
        Dim strFileName As String
        strFileName = LCase(e.Name)
        Select Case strFileName
            Case "saprportsettings.xml"
                timRefreshPorts.Enabled = True
            Case "saprmastersettings.xml"
                timRefreshMasterSettings.Enabled = True
        End Select
    End Sub

    ''' <summary>
    ''' A newly created settings file is handled exactly like a changed one.
    ''' </summary>
    Private Sub FSysWatch_Created(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles FSysWatch.Created
        FSysWatch_Changed(sender, e)
    End Sub

    ''' <summary>
    ''' Runs once per enable, because the handler disables the timer before calling RefreshPorts.
    ''' </summary>
    Private Sub timRefreshPorts_Elapsed(ByVal sender As Object, _
        ByVal e As System.Timers.ElapsedEventArgs) Handles timRefreshPorts.Elapsed
        timRefreshPorts.Enabled = False
        RefreshPorts()
    End Sub

    ''' <summary>
    ''' Reloads MasterSettings one second after the file event. Only the object is replaced;
    ''' RouteControl keeps its current port.
    ''' </summary>
    Private Sub timRefreshMasterSettings_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles timRefreshMasterSettings.Elapsed
        timRefreshMasterSettings.Enabled = False
        GetMasterSettings()
    End Sub

    Friend Sub AddGPIOBase(ByVal strIPAddress As String, ByVal boolIsGPO As Boolean, ByVal intGPPort As Integer)
        Try
            'One base connection per GPIO driver IP
            Dim lngPortID As Long
            lngPortID = IPToLong(strIPAddress)
            Dim tcpBasePort As clsTCPClient
            For Each tcpBasePort In collGPIOBasePorts
                If tcpBasePort.PortInfo.PortID = lngPortID Then Exit Sub
            Next
            Dim BaseInfo As New clsPortInfo
            BaseInfo.PortID = lngPortID
            BaseInfo.PortSettings = strIPAddress & ",93"
            BaseInfo.PortInitData = "LOGIN" & vbCrLf & "ADD GPI" & vbCrLf & "ADD GPO" & vbCrLf
            tcpBasePort = New clsTCPClient
            tcpBasePort.strEOM = vbCrLf
            tcpBasePort.PortInfo = BaseInfo
            ' Handlers are attached before PortOpen so that neither the first message nor the
            ' first state change from the base is missed.
            AddHandler tcpBasePort.DataReceived, AddressOf GPIOMessageReceivedFromBase
            AddHandler tcpBasePort.PortStateChanged, AddressOf GPIOBaseStateChangedHandler
            collGPIOBasePorts.Add(tcpBasePort)
            tcpBasePort.PortOpen = True
        Catch ex As Exception
            Throw New Exception("Add GPIO Base Error - " & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Leaves the base connected while any enmAxiaDriverGPO port still has this IP as the first
    ''' comma field of PortSettings. Otherwise it closes, detaches and removes every base with the
    ''' matching ID. It walks backwards so that Collection.Remove does not skip entries.
    ''' </summary>
    Friend Sub ClearGPIOBase(ByVal strIPAddress As String, ByVal boolIsGPO As Boolean, ByVal intGPPort As Integer)
        Try
            'Keep the base while a GPIO port still uses that IP
            Dim TempPort As IPort
            For Each TempPort In arrAllPorts
                If TempPort.PortInfo.PortType = clsPortInfo.enumPortType.enmAxiaDriverGPO AndAlso _
                    Split(TempPort.PortInfo.PortSettings, ",")(0) = strIPAddress Then Exit Sub
            Next
            Dim lngPortID As Long
            lngPortID = IPToLong(strIPAddress)
            Dim intIndex As Integer
            Dim tcpBasePort As clsTCPClient
            For intIndex = collGPIOBasePorts.Count To 1 Step -1
                tcpBasePort = collGPIOBasePorts(intIndex)
                If tcpBasePort.PortInfo.PortID = lngPortID Then
                    tcpBasePort.PortOpen = False
                    RemoveHandler tcpBasePort.DataReceived, AddressOf GPIOMessageReceivedFromBase
                    RemoveHandler tcpBasePort.PortStateChanged, AddressOf GPIOBaseStateChangedHandler
                    collGPIOBasePorts.Remove(intIndex)
                End If
            Next
        Catch ex As Exception
            Throw New Exception("Clear GPIO Base Error - " & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Sends to the first base with the matching ID. When no base exists, nothing is sent and no
    ''' error is raised.
    ''' </summary>
    Friend Sub SendGPIOMessageToBase(ByVal strIPAddress As String, _
        ByVal strData As String)
        Try
            Dim lngPortID As Long
            lngPortID = IPToLong(strIPAddress)
            Dim tcpBasePort As clsTCPClient
            For Each tcpBasePort In collGPIOBasePorts
                If tcpBasePort.PortInfo.PortID = lngPortID Then
                    tcpBasePort.SendData(strData)
                    Exit For
                End If
            Next
        Catch ex As Exception
            Throw New Exception("Send GPIO Message to Base Error - " & Err.Description)
        End Try
    End Sub

    Friend Sub GPIOMessageReceivedFromBase(ByVal strData As String, ByVal lngID As Long, ByVal lngSubID As Long)
        Try
            Dim strPortSettings As String
            Dim strIPAddress As String
            strIPAddress = IPNumToAddress(lngID)
            Dim arrPacket() As String
            arrPacket = Split(strData, " ")
            If strIPAddress <> Nothing AndAlso _
                UBound(arrPacket) > 1 AndAlso _
                IsNumeric(arrPacket(1)) Then
                If arrPacket(0) = "GPI" Then
                    strPortSettings = strIPAddress & ",93,GPI," & Trim(arrPacket(1))
                ElseIf arrPacket(0) = "GPO" Then
                    strPortSettings = strIPAddress & ",93,GPO," & Trim(arrPacket(1))
                End If
            End If

            ' strPortSettings is still Nothing when the first token is neither GPI nor GPO, or
            ' when the checks above failed, so the message is dropped.
            If strPortSettings <> Nothing Then
                'Find GPIO Port and send data as if port received data
                Dim TempPort As IPort
                For Each TempPort In arrAllPorts
                    If TempPort.PortInfo.PortType = clsPortInfo.enumPortType.enmAxiaDriverGPO AndAlso _
                        TempPort.PortInfo.PortSettings = strPortSettings Then
                        ' The whole original line is passed on with sub ID -1. DataReceivedHandler
                        ' then applies its CMD extraction to it.
                        DataReceivedHandler(strData, TempPort.PortInfo.PortID, -1)
                        Exit For
                    End If
                Next
            End If


        Catch ex As Exception
            Throw New Exception("GPIO Message Received from Base Error - " & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Reads four dot-separated parts as base-256 digits. Val reads leading digits only, so a
    ''' non-numeric part counts as 0. Input that is not exactly four parts returns 0.
    ''' </summary>
    Friend Function IPToLong(ByVal strAddress As String) As Long
        Try
            Dim arrIP() As String
            Dim lngAddress As Long
            arrIP = Split(strAddress, ".")
            If UBound(arrIP) = 3 Then
                lngAddress = ((Val(arrIP(0)) * 256 + Val(arrIP(1))) * 256 + Val(arrIP(2))) * 256 + Val(arrIP(3))
            End If
            Return lngAddress
        Catch ex As Exception
            Throw New Exception("IP To Long Error - " & Err.Description)
        End Try
    End Function

    ''' <summary>
    ''' Reverses IPToLong by dividing out 16777216 (256^3), 65536 and 256 in turn. For 167772161 the
    ''' steps give 10, then remainder 1 gives 0 and 0, with 1 left, so the result is 10.0.0.1. Str
    ''' adds a leading space to positive numbers, and Trim removes it. Any error returns Nothing.
    ''' </summary>
    Friend Function IPNumToAddress(ByVal lngNumber As Long) As String
        Try
            Dim dblA As Double
            Dim dblN As Double
            Dim dblDiv As Double
            Dim strIP As String
            If lngNumber >= 16777216 Then
                dblA = Int(lngNumber / 16777216)
                dblDiv = dblA * 16777216
                dblN = lngNumber - dblDiv
            Else
                dblA = 0
                dblN = lngNumber
            End If
            strIP = Trim(Str(dblA)) & "."
            If dblN >= 65536 Then
                dblA = Int(dblN / 65536)
                dblDiv = dblA * 65536
                dblN = dblN - dblDiv
            Else
                dblA = 0
                dblN = dblN
            End If
            strIP = strIP & Trim(Str(dblA)) & "."
            If dblN >= 256 Then
                dblA = Int(dblN / 256)
                dblDiv = dblA * 256
                dblN = dblN - dblDiv
            Else
                dblA = 0
                dblN = dblN
            End If

            strIP = strIP & Trim(Str(dblA)) & "." & Trim(Str(dblN))
            Return strIP
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Pushes a base connection's state to RouteControl as GPIOBasePortState &lt;ip&gt;
    ''' &lt;state&gt;. No sub ID is given, so the default -1 is used, the same value
    ''' RouteControlReceivedHandler substitutes when a route changes.
    ''' </summary>
    Friend Sub GPIOBaseStateChangedHandler(ByVal strState As String, ByVal lngID As Long)
        Try
            Dim strCommand As String
            strCommand = "GPIOBasePortState " & IPNumToAddress(lngID) & " " & strState & vbNewLine
            If RouteControl IsNot Nothing Then
                RouteControl.SendData(strCommand & vbNewLine & ">>")
            End If
        Catch ex As Exception
            Throw New Exception("GPIO Base State Changed Handler Error - " & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the matching base's PortState. When no base matches or an exception occurs, it
    ''' returns the fixed text Error Getting State.
    ''' </summary>
    Friend Function GetBasePortState(ByVal strIPAddress As String) As String
        Try
            Dim lngPortID As Long
            lngPortID = IPToLong(strIPAddress)
            Dim tcpBasePort As clsTCPClient
            Dim strBasePortState As String
            strBasePortState = "Error Getting State"
            For Each tcpBasePort In collGPIOBasePorts
                If tcpBasePort.PortInfo.PortID = lngPortID Then
                    strBasePortState = tcpBasePort.PortState
                    Exit For
                End If
            Next
            Return strBasePortState
        Catch ex As Exception
            Return "Error Getting State"
        End Try

    End Function

    ''' <summary>
    ''' Edits the clsPortInfo objects in place; ByRef is not what makes the change visible to the
    ''' caller. A Nothing argument makes For Each throw, and the exception is rewrapped.
    ''' </summary>
    Private Sub UnescapeStringData(ByRef ConvSettings As clsFilePortSettings)
        Try
            Dim PtInfo As clsPortInfo
            For Each PtInfo In ConvSettings.arrPorts

                PtInfo.PortEOM = UnescapeString(PtInfo.PortEOM)
                PtInfo.PortInitData = UnescapeString(PtInfo.PortInitData)

            Next
        Catch ex As Exception
            Throw New Exception("Unescape String Data Error - " & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Replaces %XX hex escapes with characters. InStr gives the 1-based position of %, which is
    ''' also the 0-based Substring index of the first hex digit. Replace swaps every copy of that
    ''' escape at once. For %0D%0A, pass one turns every %0D into CR; pass two finds % at position 2
    ''' and turns %0A into LF. Invalid sequences such as %ZZ stay as they are, and any error returns
    ''' the input unchanged.
    ''' </summary>
    Private Function UnescapeString(ByVal strData As String) As String
        Try
            Dim intPosition As Integer
            UnescapeString = strData
            intPosition = InStr(1, UnescapeString, "%", CompareMethod.Binary)
            Do While intPosition <> 0
                If intPosition > 0 AndAlso Len(UnescapeString) > intPosition + 1 AndAlso IsNumeric("&H" & UnescapeString.Substring(intPosition, 2)) = True Then
                    UnescapeString = Replace(UnescapeString, UnescapeString.Substring(intPosition - 1, 3), Chr("&H" & UnescapeString.Substring(intPosition, 2)), 1, -1, CompareMethod.Binary)
                End If
                If intPosition >= Len(UnescapeString) Then Exit Do
                intPosition = InStr(intPosition + 1, UnescapeString, "%", CompareMethod.Binary)
            Loop

        Catch ex As Exception
            UnescapeString = strData
        End Try
    End Function

    ''' <summary>
    ''' Removes every MultiplexTable row whose destination column equals intDest. Each search
    ''' restarts at row 0 because RemoveRow shifts later rows up. Errors are ignored.
    ''' </summary>
    Private Sub ClearMultiplexDest(ByVal intDest As Integer)
        Try
            Dim intRowIndex As Long
            intRowIndex = MultiplexTable.FindNext(0, 1, intDest)
            Do Until intRowIndex = -1
                MultiplexTable.RemoveRow(intRowIndex)
                intRowIndex = MultiplexTable.FindNext(0, 1, intDest)
            Loop
        Catch ex As Exception
            'Do Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Builds the multiplex suffix for a destination. Rows (5, 3) and (7, 3) give _5_7, so
    ''' RouteStat can report 3 2_5_7 in the same form that ActivateRoute accepts. When no row
    ''' matches, it returns Nothing, which concatenates as an empty string.
    ''' </summary>
    Private Function GetMultiplexAddendum(ByVal intDest As Integer) As String
        Dim intRowIndex As Long
        Dim strResult As String = Nothing
        Try
            intRowIndex = MultiplexTable.FindNext(intRowIndex, 1, intDest)
            Do Until intRowIndex = -1
                strResult = strResult & "_" & MultiplexTable(intRowIndex, 0)
                If intRowIndex + 1 > MultiplexTable.RowCount - 1 Then
                    Exit Do
                Else
                    intRowIndex = MultiplexTable.FindNext(intRowIndex + 1, 1, intDest)
                End If
            Loop
        Catch ex As Exception
            'Do Nothing
        End Try

        Return strResult

    End Function

    ''' <summary>
    ''' Handles one command line from a RouteControl client. CR and LF are removed, the line is
    ''' trimmed and then split on single spaces. A second token of ? returns help for the first
    ''' token. Command names are matched case-insensitively. Each reply ends with a blank line and
    ''' the &gt;&gt; prompt.
    ''' </summary>
    Friend Sub RouteControlReceivedHandler(ByVal strData As String, ByVal lngID As Long, ByVal lngSubID As Long)
        Dim strCommand As String = Nothing
        ' Replies go to the requesting client's sub ID. When ActivateRoute actually changes a
        ' source, it is set to -1 so the reply uses the same sub ID as the state-change
        ' notifications.
        Dim lngSaveSID As Long = lngSubID
        Try
            Dim arrParams() As String
            Dim arrLines() As String
            Dim arrMultiplexers() As String
            Dim blnHelpReturn As Boolean
            blnHelpReturn = False
            Dim intActivationSource As Integer
            Dim intActivationDest As Integer
            Dim strTempData As String
            Dim intTempIndex As Integer
            Dim strMultiplexAdditions As String
            Dim intMultiplexer As Integer
            Dim intSearchRowIndex As Integer
            Dim intOldSource As Integer

            strTempData = Replace(strData, vbCr, vbNullString)
            strTempData = Trim(Replace(strTempData, vbLf, vbNullString))

            arrParams = Split(strTempData, " ")
            'Check for Help Request
            If arrParams.GetUpperBound(0) > 0 Then
                If arrParams(1) = "?" Then
                    blnHelpReturn = True
                    RouteControl.SendData(RetrieveHelp(arrParams(0)), lngSaveSID)
                End If
            End If

            If Not blnHelpReturn Then
                'Process Commands
                Select Case LCase(arrParams(0))
                    Case "activateroute"
                        ' Expects at least ActivateRoute <dest> <source>_<mux>_<mux> [true]. For
                        ' ActivateRoute 3 2_5_7 true, the multiplex rows for 3 are cleared and
                        ' rows (5, 3, 1) and (7, 3, 1) are added. Destination 3 then gets source 2
                        ' in RouteTable. The true token only sets the lock column of the new
                        ' multiplex rows.
                        If arrParams.GetUpperBound(0) > 1 Then
                            If IsNumeric(arrParams(1)) Then
                                intActivationDest = CInt(arrParams(1))
                                strMultiplexAdditions = arrParams(2)
                                arrMultiplexers = Split(strMultiplexAdditions, "_")

                                If intActivationDest > 0 Then
                                    ClearMultiplexDest(intActivationDest)
                                    'Check for Multiplexers
                                    If arrMultiplexers.GetUpperBound(0) > 0 Then
                                        Dim intCurr As Integer
                                        For intCurr = 1 To arrMultiplexers.GetUpperBound(0)

                                            ' Empty, non-numeric or non-positive multiplex tokens
                                            ' are skipped. A trailing underscore, as in 2_,
                                            ' therefore adds no row.
                                            If Trim(arrMultiplexers(intCurr)) <> Nothing AndAlso IsNumeric(arrMultiplexers(intCurr)) Then
                                                intMultiplexer = CInt(arrMultiplexers(intCurr))
                                                If intMultiplexer > 0 Then
                                                    'Add row to multiplexer table
                                                    MultiplexTable.AddRow()
                                                    MultiplexTable(MultiplexTable.RowCount - 1, 0) = intMultiplexer
                                                    MultiplexTable(MultiplexTable.RowCount - 1, 1) = intActivationDest
                                                    If arrParams.GetUpperBound(0) > 2 Then
                                                        If LCase(arrParams(3)) = "true" Then
                                                            MultiplexTable(MultiplexTable.RowCount - 1, 2) = 1
                                                        Else
                                                            MultiplexTable(MultiplexTable.RowCount - 1, 2) = 0
                                                        End If
                                                    Else
                                                        MultiplexTable(MultiplexTable.RowCount - 1, 2) = 0
                                                    End If
                                                End If
                                            End If

                                        Next

                                    End If

                                    ' The first token before any underscore is the new RouteTable
                                    ' source. 0 is accepted and clears the route.
                                    If IsNumeric(arrMultiplexers(0)) Then
                                        intActivationSource = CInt(arrMultiplexers(0))
                                        intTempIndex = RouteTable.FindNext(1, 1, intActivationDest)
                                        If intTempIndex > -1 Then
                                            intOldSource = RouteTable(intTempIndex, 0)
                                            If Not intOldSource = intActivationSource Then lngSaveSID = -1
                                            RouteTable(intTempIndex, 0) = intActivationSource
                                            ' The lock column only chooses the True or False text
                                            ' here; the new source has already been written.
                                            If RouteTable(intTempIndex, 2) = 0 Then
                                                strCommand = "RouteStat " & RouteTable(intTempIndex, 1) & _
                                                    " " & RouteTable(intTempIndex, 0) & GetMultiplexAddendum(RouteTable(intTempIndex, 1)) & _
                                                    " False" & vbNewLine
                                            Else
                                                strCommand = "RouteStat " & RouteTable(intTempIndex, 1) & _
                                                    " " & RouteTable(intTempIndex, 0) & GetMultiplexAddendum(RouteTable(intTempIndex, 1)) & _
                                                    " True" & vbNewLine
                                            End If
                                            'Initiate Save Route Table Timer
                                            If timSaveRoutes.Enabled = False Then timSaveRoutes.Enabled = True

                                            'Check if should perform autoreverse
                                            If MasterSettings.boolAutoReverseRoute Then
                                                ' When auto-reverse is on, the paired route is
                                                ' updated as well. Example: with routes 3←2 and 2←3,
                                                ' ActivateRoute 3 0 also clears 2, because its
                                                ' source was 3. ActivateRoute 3 2 instead sets
                                                ' destination 2's source to 3, making the pair
                                                ' two-way. Each changed row appends another
                                                ' RouteStat line to the reply.
                                                If intActivationSource = 0 Then
                                                    intTempIndex = RouteTable.FindNext(1, 1, intOldSource)
                                                    If intTempIndex > -1 Then
                                                        If RouteTable(intTempIndex, 0) = intActivationDest Then
                                                            If RouteTable(intTempIndex, 0) <> 0 Then lngSaveSID = -1
                                                            RouteTable(intTempIndex, 0) = 0
                                                            If RouteTable(intTempIndex, 2) = 0 Then
                                                                strCommand = strCommand & "RouteStat " & RouteTable(intTempIndex, 1) & _
                                                                    " " & RouteTable(intTempIndex, 0) & GetMultiplexAddendum(RouteTable(intTempIndex, 1)) & _
                                                                    " False" & vbNewLine
                                                            Else
                                                                strCommand = strCommand & "RouteStat " & RouteTable(intTempIndex, 1) & _
                                                                    " " & RouteTable(intTempIndex, 0) & GetMultiplexAddendum(RouteTable(intTempIndex, 1)) & _
                                                                    " True" & vbNewLine
                                                            End If
                                                            'Initiate Save Route Table Timer
                                                            If timSaveRoutes.Enabled = False Then timSaveRoutes.Enabled = True
                                                        End If
                                                    End If
                                                Else
                                                    intTempIndex = RouteTable.FindNext(1, 1, intActivationSource)
                                                    If intTempIndex > -1 Then
                                                        If RouteTable(intTempIndex, 0) <> intActivationDest Then lngSaveSID = -1
                                                        RouteTable(intTempIndex, 0) = intActivationDest
                                                        If RouteTable(intTempIndex, 2) = 0 Then
                                                            strCommand = strCommand & "RouteStat " & RouteTable(intTempIndex, 1) & _
                                                                " " & RouteTable(intTempIndex, 0) & GetMultiplexAddendum(RouteTable(intTempIndex, 1)) & _
                                                                " False" & vbNewLine
                                                        Else
                                                            strCommand = strCommand & "RouteStat " & RouteTable(intTempIndex, 1) & _
                                                                " " & RouteTable(intTempIndex, 0) & GetMultiplexAddendum(RouteTable(intTempIndex, 1)) & _
                                                                " True" & vbNewLine
                                                        End If
                                                        'Initiate Save Route Table Timer
                                                        If timSaveRoutes.Enabled = False Then timSaveRoutes.Enabled = True
                                                    End If
                                                End If
                                            End If

                                        Else
                                            strCommand = "Error" & vbNewLine
                                        End If
                                    Else
                                        strCommand = "Error" & vbNewLine
                                    End If
                                Else
                                    strCommand = "Error" & vbNewLine
                                End If
                            Else
                                strCommand = "Error" & vbNewLine
                            End If
                        Else
                            strCommand = "Error" & vbNewLine
                        End If
                        ' A single reply carries the result, which may be one or two RouteStat
                        ' lines or Error, followed by the prompt.
                        RouteControl.SendData(strCommand & vbNewLine & ">>", lngSaveSID)
                    Case "routestat"
                        If arrParams.GetUpperBound(0) > 0 Then
                            If IsNumeric(arrParams(1)) Then
                                intTempIndex = RouteTable.FindNext(1, 1, CInt(arrParams(1)))
                                If intTempIndex > -1 Then
                                    If RouteTable(intTempIndex, 2) = 0 Then
                                        strCommand = "RouteStat " & RouteTable(intTempIndex, 1) & _
                                            " " & RouteTable(intTempIndex, 0) & GetMultiplexAddendum(RouteTable(intTempIndex, 1)) & _
                                            " False" & vbNewLine
                                    Else
                                        strCommand = "RouteStat " & RouteTable(intTempIndex, 1) & _
                                            " " & RouteTable(intTempIndex, 0) & GetMultiplexAddendum(RouteTable(intTempIndex, 1)) & _
                                            " True" & vbNewLine
                                    End If
                                Else
                                    strCommand = "Error" & vbNewLine
                                End If
                            Else
                                strCommand = "Error" & vbNewLine
                            End If
                        Else
                            ' With only the placeholder row, the upper bound is -1 and Join
                            ' returns an empty string, so the reply is just line breaks and the
                            ' prompt.
                            ReDim arrLines(RouteTable.RowCount - 2)
                            For intSearchRowIndex = 1 To RouteTable.RowCount - 1
                                If RouteTable(intSearchRowIndex, 2) = 0 Then

                                    arrLines(intSearchRowIndex - 1) = "RouteStat " & RouteTable(intSearchRowIndex, 1) & _
                                        " " & RouteTable(intSearchRowIndex, 0) & GetMultiplexAddendum(RouteTable(intSearchRowIndex, 1)) & " False"

                                Else

                                    arrLines(intSearchRowIndex - 1) = "RouteStat " & RouteTable(intSearchRowIndex, 1) & _
                                        " " & RouteTable(intSearchRowIndex, 0) & GetMultiplexAddendum(RouteTable(intSearchRowIndex, 1)) & " True"

                                End If
                            Next
                            strCommand = Join(arrLines, vbNewLine) & vbNewLine
                        End If
                        RouteControl.SendData(strCommand & vbNewLine & ">>", lngSaveSID)
                    ' For a numeric ID that matches no port, strCommand stays Nothing and the
                    ' client receives Error.
                    Case "portstate"
                        strCommand = Nothing
                        If arrParams.GetUpperBound(0) > 0 Then
                            If IsNumeric(arrParams(1)) Then
                                Dim TempPort As IPort
                                For Each TempPort In arrAllPorts
                                    If TempPort.PortInfo.PortID = CLng(arrParams(1)) Then
                                        strCommand = "PortState " & TempPort.PortInfo.PortID & " " & TempPort.PortState & vbNewLine
                                        Exit For
                                    End If
                                Next
                            Else
                                strCommand = "Error" & vbNewLine
                            End If
                        Else
                            ' The array has one slot more than there are ports. The last slot
                            ' stays Nothing, so the joined text ends with an extra vbNewLine
                            ' before the prompt.
                            ReDim arrLines(arrAllPorts.Count)
                            For intSearchRowIndex = 0 To arrAllPorts.Count - 1
                                Dim TempPort As IPort
                                TempPort = arrAllPorts.Item(intSearchRowIndex)
                                arrLines(intSearchRowIndex) = "PortState " & TempPort.PortInfo.PortID & " " & TempPort.PortState
                            Next
                            strCommand = Join(arrLines, vbNewLine)
                        End If
                        If strCommand <> Nothing Then
                            RouteControl.SendData(strCommand & vbNewLine & ">>", lngSaveSID)
                        Else
                            RouteControl.SendData("Error" & vbNewLine & ">>", lngSaveSID)
                        End If
                    ' Both spellings are accepted. The reply puts a tab between PortName and
                    ' PortDescription.
                    Case "portnames", "portname"
                        strCommand = Nothing
                        If arrParams.GetUpperBound(0) > 0 Then
                            If IsNumeric(arrParams(1)) Then
                                Dim TempPort As IPort
                                For intSearchRowIndex = 0 To arrAllPorts.Count - 1
                                    TempPort = arrAllPorts.Item(intSearchRowIndex)
                                    If TempPort.PortInfo.PortID = CLng(arrParams(1)) Then
                                        strCommand = "PortName " & TempPort.PortInfo.PortID & " " & _
                                            TempPort.PortInfo.PortName & vbTab & TempPort.PortInfo.PortDescription
                                        Exit For
                                    End If
                                Next
                            Else
                                strCommand = "Error" & vbNewLine
                            End If
                        Else
                            ReDim arrLines(arrAllPorts.Count)
                            For intSearchRowIndex = 0 To arrAllPorts.Count - 1
                                Dim TempPort As IPort
                                TempPort = arrAllPorts.Item(intSearchRowIndex)
                                arrLines(intSearchRowIndex) = "PortName " & TempPort.PortInfo.PortID & " " & _
                                    TempPort.PortInfo.PortName & vbTab & TempPort.PortInfo.PortDescription
                            Next
                            strCommand = Join(arrLines, vbNewLine)
                        End If
                        If strCommand <> Nothing Then
                            RouteControl.SendData(strCommand & vbNewLine & ">>", lngSaveSID)
                        Else
                            RouteControl.SendData("Error" & vbNewLine & ">>", lngSaveSID)
                        End If
                    ' A bare ? lists the commands; ? <name> gives help for one command.
                    Case "?"
                        If arrParams.GetUpperBound(0) > 0 Then
                            RouteControl.SendData(RetrieveHelp(arrParams(1)), lngSaveSID)
                        Else
                            RouteControl.SendData(RetrieveHelp(), lngSaveSID)
                        End If
                    ' Any unrecognised first token, including an empty line, is answered with
                    ' Error and the prompt.
                    Case Else
                        RouteControl.SendData("Error" & vbNewLine & ">>", lngSaveSID)
                End Select
            End If
        Catch ex As Exception
            Throw New Exception("Route Control Received Handler Error - " & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' With no argument, it returns the command list. Otherwise it matches the trimmed, lowercased
    ''' name, so portnames falls through to Help Not Found. Every reply except the exception
    ''' fallback ends with the &gt;&gt; prompt.
    ''' </summary>
    Private Function RetrieveHelp(Optional ByVal strCommand As String = Nothing) As String
        Try
            If strCommand = Nothing Then
                Return "ActivateRoute, RouteStat, PortState, PortName" & vbNewLine & vbNewLine & _
                        "Type the name of a command plus a space and a question mark" & vbNewLine & _
                        "for detailed help on a command." & vbNewLine & vbNewLine & _
                        "Example:" & vbNewLine & _
                        "ActivateRoute ?" & vbNewLine & vbNewLine & _
                        ">>"
            Else
                Select Case Trim(LCase(strCommand))
                    Case "activateroute"
                        Return "Change a particular Route Point." & vbNewLine & _
                            "Usage Syntax:" & vbNewLine & _
                            "ActivateRoute <DestinationNumber> <NewSourceNumber>" & vbNewLine & vbNewLine & _
                            ">>"
                    Case "routestat"
                        Return "Display Current Route Statistics of a specific destination" & vbNewLine & _
                            "or all destinations." & vbNewLine & vbNewLine & _
                            "If No Specific Destination Point is listed," & vbNewLine & _
                            "this command returns Status of all the points. " & vbNewLine & vbNewLine & _
                            "Return Command is formatted as follows:" & vbNewLine & _
                            "RouteStat <DestinationNumber> <SourceNumber> <LockCondition>" & vbNewLine & vbNewLine & _
                            "Usage Syntax:" & vbNewLine & _
                            "RouteStat" & vbNewLine & _
                            "Or" & vbNewLine & _
                            "RouteStat <DestinationNumber>" & vbNewLine & vbNewLine & _
                            ">>"
                    Case "portstate"
                        Return "Displays the Port Type and State for a port or all ports." & vbNewLine & vbNewLine & _
                            "If No Specific Port Number is listed this command returns" & vbNewLine & _
                            "the Port Type and State of all Ports. " & vbNewLine & vbNewLine & _
                            "Return Command is formatted as follows:" & vbNewLine & _
                            "PortState <PortNumber> <PortType> <CurrentState>" & vbNewLine & _
                            "Or" & vbNewLine & _
                            "PortState <PortNumber> <PortType> <CurrentState><Tab><CurrentSettings>" & vbNewLine & vbNewLine & _
                            "Usage Syntax:" & vbNewLine & _
                            "PortState" & vbNewLine & _
                            "Or" & vbNewLine & _
                            "PortState <PortNumber>" & vbNewLine & vbNewLine & _
                            ">>"
                    Case "portname"
                        Return "Displays the Port Name and Description for a port or all ports." & vbNewLine & vbNewLine & _
                            "If No Specific Port Number is listed, this command returns the" & vbNewLine & _
                            "Port Name and Description of all Ports. " & vbNewLine & vbNewLine & _
                            "Return Command is formatted as follows:" & vbNewLine & _
                            "PortName <PortNumber> <PortName><Tab><PortDescription>" & vbNewLine & vbNewLine & _
                            "Usage Syntax:" & vbNewLine & _
                            "PortName" & vbNewLine & _
                            "Or" & vbNewLine & _
                            "PortName <PortNumber>" & vbNewLine & vbNewLine & _
                            ">>"
                    Case Else
                        Return "Help Not Found" & vbNewLine & ">>"
                End Select
            End If
        Catch ex As Exception
            Return "No Help Available"
        End Try
    End Function

    ''' <summary>
    ''' Writes the settings exactly as given. Because FSysWatch watches this file, the write also
    ''' causes RefreshPorts to run about one second later. On that load, %XX sequences in PortEOM
    ''' and PortInitData are decoded.
    ''' </summary>
    Friend Sub StorePortSettings(ByRef PortSettingsToStore As clsFilePortSettings)
        'Store Port Settings to File
        Try
            Dim serialPortStore As XmlSerializer

            serialPortStore = New XmlSerializer(GetType(clsFilePortSettings))
            Dim swPortStoreFile As New StreamWriter(strApplicationPath & "SAPRPortSettings.xml")
            serialPortStore.Serialize(swPortStoreFile, PortSettingsToStore)
            swPortStoreFile.Close()
        Catch ex As InvalidOperationException
            Throw New Exception("Check class cItem, all derrived classes must be listed with the" & _
                                    " [ XmlInclude(GetType(derrivedClass)) ]" & _
                                    " attribute!")
        End Try
    End Sub

    ''' <summary>
    ''' Writing this watched file causes GetMasterSettings to reload it about one second later,
    ''' which replaces the MasterSettings object with a fresh copy.
    ''' </summary>
    Friend Sub StoreMasterSettings()
        'Store Master Settings to File
        Try
            Dim serialMasterSettingStore As XmlSerializer

            serialMasterSettingStore = New XmlSerializer(GetType(clsMasterSettings))
            Dim swMasterSettingFile As New StreamWriter(strApplicationPath & "SAPRMasterSettings.xml")
            serialMasterSettingStore.Serialize(swMasterSettingFile, MasterSettings)
            swMasterSettingFile.Close()
        Catch ex As InvalidOperationException
            Throw New Exception("Check class cItem, all derrived classes must be listed with the" & _
                                    " [ XmlInclude(GetType(derrivedClass)) ]" & _
                                    " attribute!")
        End Try
    End Sub

    ''' <summary>
    ''' Pushes PortState &lt;id&gt; &lt;state&gt; to RouteControl using the default sub ID. It is
    ''' skipped when RouteControl is Nothing, for example after StopService.
    ''' </summary>
    Friend Sub PortStateChangedHandler(ByVal strState As String, ByVal lngID As Long)
        Dim strCommand As String
        Try

            strCommand = "PortState " & lngID & " " & strState & vbNewLine
            If RouteControl IsNot Nothing Then
                RouteControl.SendData(strCommand & vbNewLine & ">>")
            End If
        Catch ex As Exception
            Throw New Exception("Port State Changed Handler Error - " & Err.Description)
        End Try
    End Sub

    ''' <summary>
    ''' Contract shared by every port class built in RefreshPorts. DataReceived supplies the text,
    ''' the sending PortID and a sub ID. The handlers here match that signature, so
    ''' GPIOMessageReceivedFromBase can call DataReceivedHandler directly.
    ''' </summary>
    Friend Interface IPort
        Property PortInfo As clsPortInfo
        Property PortOpen As Boolean
        ReadOnly Property PortState As String
        Sub SendData(ByVal strData As String, Optional ByVal lngSubID As Long = -1)
        Event DataReceived(ByVal strData As String, ByVal lngPortID As Long, ByVal lngSubID As Long)
        Event PortStateChanged(ByVal strState As String, ByVal lngPortID As Long)
    End Interface

End Module
