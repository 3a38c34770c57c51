' Tracks which room each device reported on MQTT topics of the form
' espresense/devices/<device>/<room> is in, and shows it as a room number on a HomeSeer feature.
' EspresenseInit loads rooms and devices from the INI file, seeds a room-by-device matrix of
' distances and timestamps, and starts a poll timer. AssignDeviceToRoom stores each reported
' distance and picks the room to show. TimerElapsed ages out stale readings and either falls back
' to Home or Away or replays the nearest remaining room through AssignDeviceToRoom. The
' module-level dictionaries, index arrays and matrix must stay sized alike; ResizeMatrix and
' RemoveUnassociatedEspresense reshape them while a shared flag makes the other two return early.
' Room 0 is Away, room 1 is Home, and real rooms start at index 2.
Option Strict Off
Option Explicit On
Imports System.IO
Imports System.Threading
Imports MQTTnet
Imports System.Windows.Forms
Imports System.Timers
Imports HomeSeer.PluginSdk.Devices


Module Espresense
    ''' <summary>
    ''' INI section names with one entry per room and per device; room values are
    ''' "index;radius;exitDwell" and device values are "ref;txGain;sqlite;influx".
    ''' </summary>
    Public ESPRESENSE_ROOM_GROUP As String = "ESPRESENSEROOM"
    Public ESPRESENSE_DEVICE_GROUP As String = "ESPRESENSEDEVICE"

    ''' <summary>
    ''' Used as the root name and as the prefix "espresense/&lt;device&gt;" of the virtual devices
    ''' created for tracked devices; the parent key names the INI setting that stores the parent
    ''' ref.
    ''' </summary>
    Public ESPRESENSEX As String = "espresense"
    Public ESPRESENSEPARENT As String = "EspresenseParent"

    ''' <summary>
    ''' Indexed (room index, device index); each cell holds the latest scaled distance from that
    ''' room, when it was last observed, and when an exit began. A distance of 999.9 means no valid
    ''' distance, and 1/1/2000 means no exit is in progress.
    ''' </summary>
    Public EspresenseMatrix(,) As EspresenseInfo
    ''' <summary>
    ''' Keyed by room name and device name as they appear in the topic; each value's Index addresses
    ''' the matrix, so Index values must stay unique and contiguous from zero.
    ''' </summary>
    Public EspresenseRoomList As Dictionary(Of String, EspresenseRoom)
    Public EspresenseDeviceList As Dictionary(Of String, EspresenseDevice)

    ''' <summary>
    ''' The first maps a room index back to its room name; the second maps a device index to the
    ''' room index currently shown on that device's feature.
    ''' </summary>
    Public EspresenseRoomIndex() As String
    Public EspresenseAssignedRoom() As String
    ''' <summary>
    ''' The parent ref is -1 until a parent device exists. MinExitDwell is the smallest positive
    ''' room exit dwell in seconds, and the timer period is half of it.
    ''' </summary>
    Public gEspresenseParentRef As Integer
    Public gEspresenseRawData As Boolean
    ''' <summary>
    ''' When set, unknown devices in incoming messages are not added.
    ''' </summary>
    Public gEspresenseInhibit As Boolean
    Public gEspresenseMinExitDwell As Double

    ''' <summary>
    ''' Defaults for rooms found in topics or read from old entries; EspresenseInit sets
    ''' defaultRadius to 7 (feet) or 2 (metres).
    ''' </summary>
    Private defaultExitDwell As Integer = 30
    Private defaultRadius As Double
    Private WithEvents pollTimer As System.Timers.Timer

    ''' <summary>
    ''' Computed once when the module loads, so it is a fixed time one day before start-up, used as
    ''' an "observed long ago" date for new cells.
    ''' </summary>
    Private yesterday As Date = DateAdd(DateInterval.Day, -1, Now)

    ''' <summary>
    ''' While True, TimerElapsed and AssignDeviceToRoom return at once, so they never read the
    ''' matrix while it is being rebuilt.
    ''' </summary>
    Private bResizingMatrix As Boolean = False

    Structure EspresenseInfo
        Dim Distance As Double
        Dim LastDate As Date
        Dim ExitDate As Date
    End Structure

    ''' <summary>
    ''' TxGain multiplies every distance reported for this device; Ref is -1 while the device has no
    ''' HomeSeer feature.
    ''' </summary>
    Structure EspresenseDevice
        Dim Name As String
        Dim Index As Integer
        Dim Ref As Integer
        Dim TxGain As Double
        Dim Sqlite As Boolean
        Dim InfluxDB As Boolean
    End Structure

    ''' <summary>
    ''' Radius is in the same unit as the scaled distances; ExitDwellSeconds is how long a room
    ''' keeps the device after its readings stop.
    ''' </summary>
    Structure EspresenseRoom
        Dim Name As String
        Dim Index As Integer
        Dim Radius As Double
        Dim ExitDwellSeconds As Integer
    End Structure

    ''' <summary>
    ''' Builds all module state from the INI file: the fixed Away and Home rooms, the configured
    ''' rooms and devices, the matrix seeded from each feature's last change and value, the status
    ''' graphics, and the poll timer when any device exists. Any exception is logged, and state
    ''' stays as far as it got.
    ''' </summary>
    Public Sub EspresenseInit()
        EspresenseRoomList = New Dictionary(Of String, EspresenseRoom)
        EspresenseDeviceList = New Dictionary(Of String, EspresenseDevice)
        Dim gEspresenseRoomsSect As Dictionary(Of String, String)
        Dim gEspresenseDeviceSect As Dictionary(Of String, String)

        ' The temperature-scale flag also selects the distance unit, feet when set and metres
        ' otherwise, matching the 3.2808399 conversion in AssignDeviceToRoom.
        If gGlobalTempScaleF Then
            defaultRadius = 7
        Else
            defaultRadius = 2
        End If

        Dim SplitArray() As String
        Dim DeviceStruct As EspresenseDevice
        Dim iDev As Integer
        Dim iRadius As Double

        Try
            ' With Option Strict off the INI strings convert implicitly; the two flags are true
            ' only for the exact text "1".
            gEspresenseParentRef = hs.GetINISetting("General", ESPRESENSEPARENT, "-1", MQTT_INI_FILE)
            gEspresenseRawData = hs.GetINISetting("General", "EspresenseRawData", "0", MQTT_INI_FILE) = "1"
            gEspresenseInhibit = hs.GetINISetting("General", "EspresenseInhibit", "0", MQTT_INI_FILE) = "1"

            ' Away (0) and Home (1) are fixed pseudo-rooms with no radius or dwell; real rooms
            ' take indices from 2.
            EspresenseRoomList.Add("Away", New EspresenseRoom() With {.Name = "Away", .Index = 0, .Radius = 0, .ExitDwellSeconds = 0})
            EspresenseRoomList.Add("Home", New EspresenseRoom() With {.Name = "Home", .Index = 1, .Radius = 0, .ExitDwellSeconds = 0})

            gEspresenseRoomsSect = hs.GetIniSection(ESPRESENSE_ROOM_GROUP, MQTT_INI_FILE)
            Dim r As Integer

            If gEspresenseRoomsSect.Count > 0 Then
                For Each kvp In gEspresenseRoomsSect
                    ' An INI entry named Away or Home is skipped, so the built-in indices stay.
                    If Not EspresenseRoomList.ContainsKey(kvp.Key) Then
                        SplitArray = kvp.Value.Split(";")
                        If SplitArray.Length = 3 Then
                            ' For example "3;2.5;45" gives index 3, radius 2.5 and a 45-second
                            ' exit dwell; any other field count keeps only the index and takes the
                            ' defaults.
                            EspresenseRoomList.Add(kvp.Key, New EspresenseRoom() With {.Name = kvp.Key, .Index = CInt(SplitArray(0)), .Radius = SplitArray(1), .ExitDwellSeconds = SplitArray(2)})
                        Else
                            'Old ini file or error
                            EspresenseRoomList.Add(kvp.Key, New EspresenseRoom() With {.Name = kvp.Key, .Index = CInt(SplitArray(0)), .Radius = defaultRadius, .ExitDwellSeconds = defaultExitDwell})
                        End If
                    End If
                Next
            End If

            gEspresenseMinExitDwell = 999.9
            ' Each room's Index must lie below the room count, or the assignment below fails and
            ' the rest of the init goes to the catch.
            ReDim EspresenseRoomIndex(EspresenseRoomList.Count - 1)
            For Each en As EspresenseRoom In EspresenseRoomList.Values
                EspresenseRoomIndex(en.Index) = en.Name
                ' Zero dwells (Away and Home) are ignored. For example, dwells of 30 and 45 give
                ' 30, so the timer fires every 15 seconds; with no positive dwell the fallback of
                ' 120 gives 60 seconds.
                If en.ExitDwellSeconds > 0 And en.ExitDwellSeconds < gEspresenseMinExitDwell Then
                    gEspresenseMinExitDwell = en.ExitDwellSeconds
                End If
            Next

            If gEspresenseMinExitDwell = 999.9 Then
                gEspresenseMinExitDwell = 120
            End If

            gEspresenseDeviceSect = hs.GetIniSection(ESPRESENSE_DEVICE_GROUP, MQTT_INI_FILE)
            ' Device indices follow the order of the INI section, counting from zero.
            iDev = 0

            If gEspresenseDeviceSect.Count > 0 Then
                For Each kvp In gEspresenseDeviceSect
                    If Not EspresenseDeviceList.ContainsKey(kvp.Key) Then
                        SplitArray = kvp.Value.Split(";")
                        ' The current format is "ref;txGain;sqlite;influx"; the two-field form has
                        ' no recording flags, and a single field is only the ref.
                        If SplitArray.Length = 4 Then
                            If SplitArray(0) <> "" Then
                                iRadius = CDbl(SplitArray(1))
                                ' A zero gain becomes 1, so scaled distances never collapse to
                                ' zero and the division in TimerElapsed never divides by zero.
                                If iRadius = 0 Then iRadius = 1
                                EspresenseDeviceList.Add(kvp.Key, New EspresenseDevice() With {.Name = kvp.Key, .Index = iDev, .Ref = CInt(SplitArray(0)), .TxGain = iRadius, .Sqlite = CBool(SplitArray(2)), .InfluxDB = CBool(SplitArray(3))})
                            End If
                        ElseIf SplitArray.Length = 2 Then
                            'Old ini file or error
                            iRadius = CDbl(SplitArray(1))
                            If iRadius = 0 Then iRadius = 1
                            If SplitArray(0) <> "" Then EspresenseDeviceList.Add(kvp.Key, New EspresenseDevice() With {.Name = kvp.Key, .Index = iDev, .Ref = CInt(SplitArray(0)), .TxGain = iRadius, .Sqlite = False, .InfluxDB = False})
                        Else
                            'Very old ini file or error
                            EspresenseDeviceList.Add(kvp.Key, New EspresenseDevice() With {.Name = kvp.Key, .Index = iDev, .Ref = CInt(SplitArray(0)), .TxGain = 1, .Sqlite = False, .InfluxDB = False})
                        End If
                        ' Associated devices are registered for history recording when their own
                        ' flag asks for it or the global history setting is 1 (SQLite) or 2
                        ' (InfluxDB).
                        With EspresenseDeviceList(kvp.Key)
                            If .Ref <> -1 Then
                                gValueCallback = True
                                If .Sqlite Or gDeviceHistoryAll = 1 Then AddSqliteRecording(.Ref)
                                If .InfluxDB Or gDeviceHistoryAll = 2 Then AddInfluxRecording(.Ref)
                            End If
                        End With
                        iDev += 1
                    End If
                Next
            End If

            ' One row per room and one column per device; with no devices the second dimension has
            ' upper bound -1 and holds nothing.
            ReDim EspresenseMatrix(EspresenseRoomList.Count - 1, EspresenseDeviceList.Count - 1)

            ReDim Preserve EspresenseAssignedRoom(EspresenseDeviceList.Count - 1)
            Dim DeviceNameArray(EspresenseDeviceList.Count - 1) As String
            ' A copy of the keys is iterated because entries are removed and re-added below, which
            ' would break a For Each over the dictionary itself.
            EspresenseDeviceList.Keys.CopyTo(DeviceNameArray, 0)
            Dim d As Integer
            Dim sMQTTName As String
            Dim EspInfo As EspresenseInfo
            Dim iExp As Integer
            Dim iKeepRef As Integer
            For Each rm In EspresenseRoomList.Values
                r = rm.Index
                For Each sMQTTName In DeviceNameArray
                    DeviceStruct = EspresenseDeviceList(sMQTTName)
                    d = DeviceStruct.Index
                    EspInfo = New EspresenseInfo
                    iKeepRef = EspresenseDeviceList(sMQTTName).Ref
                    ' Every cell starts as unobserved: seen a day before start-up, with no
                    ' distance and no exit in progress.
                    EspInfo.LastDate = yesterday
                    EspInfo.Distance = 999.9
                    EspInfo.ExitDate = #1/1/2000#

                    If iKeepRef <> -1 Then
                        ' When the stored ref no longer exists, a new virtual device is created
                        ' under the parent and its ref is written back to the dictionary and the
                        ' INI; later rooms in the loop then read the new ref.
                        If Not hs.DoesRefExist(iKeepRef) Then
                            iExp = hs.GetPropertyByRef(iKeepRef, EProperty.Value)
                            If iExp = r Then EspInfo.LastDate = Now
                            iKeepRef = UseNextVirtualDevice(ESPRESENSEX & "/" & sMQTTName, ESPRESENSEX & "/" & sMQTTName, ESPRESENSEX, gEspresenseParentRef, False)
                            ' EspresenseDevice is a Structure, so DeviceStruct is a copy; the
                            ' entry is replaced to store the new ref.
                            DeviceStruct.Ref = iKeepRef
                            EspresenseDeviceList.Remove(sMQTTName)
                            EspresenseDeviceList.Add(sMQTTName, DeviceStruct)
                            hs.SaveINISetting(ESPRESENSE_DEVICE_GROUP, sMQTTName, DeviceStruct.Ref.ToString & ";" & DeviceStruct.TxGain.ToString & ";" & DeviceStruct.Sqlite.ToString & ";" & DeviceStruct.InfluxDB.ToString, MQTT_INI_FILE)
                        Else
                            ' For existing features, every room's cell takes the feature's last
                            ' change time as its last observation, so rooms start as recently seen
                            ' rather than a day old.
                            EspInfo.LastDate = hs.GetPropertyByRef(iKeepRef, EProperty.LastChange)
                        End If
                    End If
                    EspresenseMatrix(r, d) = EspInfo
                Next
            Next

            For Each sMQTTName In DeviceNameArray
                With EspresenseDeviceList(sMQTTName)
                    If .Ref <> -1 Then
                        ' The feature's value is the room index it last showed, which restores the
                        ' assignment across restarts; unassociated devices start in Away.
                        EspresenseAssignedRoom(.Index) = hs.GetPropertyByRef(.Ref, EProperty.Value)
                    Else
                        EspresenseAssignedRoom(.Index) = 0
                    End If
                End With
            Next

            MakeRoomVSPs()

            ' The timer is only needed once a device exists, and AssignDeviceToRoom starts it when
            ' the first device arrives later. The interval is half the smallest dwell, in
            ' milliseconds.
            If EspresenseDeviceList.Count > 0 Then
                Dim interval As Double = gEspresenseMinExitDwell / 2 * 1000
                pollTimer = New System.Timers.Timer(interval) With {.Interval = interval, .AutoReset = True, .Enabled = True}
            End If

        Catch ex As Exception
            hsWritelogEx("branelorMQTT Debug", "EspresenseInit", ex)
        End Try

    End Sub

    ''' <summary>
    ''' Rewrites the device section only when some device has no feature, which drops those
    ''' unassociated entries from the INI; otherwise the INI is left as it is.
    ''' </summary>
    Public Sub EspresenseShutdown()
        For Each en As EspresenseDevice In EspresenseDeviceList.Values
            If en.Ref = -1 Then
                SaveEspresenceDevicesToIni()
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' The section is cleared first, so only devices with a ref remain, written in the four-field
    ''' format that EspresenseInit reads.
    ''' </summary>
    Private Sub SaveEspresenceDevicesToIni()
        hs.ClearIniSection(ESPRESENSE_DEVICE_GROUP, MQTT_INI_FILE)
        For Each DeviceStruct In EspresenseDeviceList.Values
            If DeviceStruct.Ref <> -1 Then
                hs.SaveINISetting(ESPRESENSE_DEVICE_GROUP, DeviceStruct.Name, DeviceStruct.Ref.ToString & ";" & DeviceStruct.TxGain.ToString & ";" & DeviceStruct.Sqlite.ToString & ";" & DeviceStruct.InfluxDB.ToString, MQTT_INI_FILE)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Compacts device indices so only devices with a feature remain: their matrix columns and
    ''' assigned rooms move down, then the matrix shrinks and the INI is rewritten. Indices must be
    ''' unique, because the sorted dictionary rejects duplicates.
    ''' </summary>
    Public Sub RemoveUnassociatedEspresense()
        bResizingMatrix = True

        Try
            'First reorder list according to index
            Dim EspresenseSortedList As New SortedDictionary(Of Integer, EspresenseDevice)
            For Each DeviceStruct In EspresenseDeviceList.Values
                EspresenseSortedList.Add(DeviceStruct.Index, DeviceStruct)
            Next

            ' NewIndexList maps each kept old index to its new one. For example, old indices 0
            ' (kept), 1 (no ref) and 2 (kept) map 0→0 and 2→1, and the device at 1 is queued for
            ' removal.
            Dim newIndex As Integer = 0
            Dim NewIndexList As New Dictionary(Of Integer, Integer)
            Dim RemoveList As New List(Of String)
            'Call out associated devices
            For Each EspInt As KeyValuePair(Of Integer, EspresenseDevice) In EspresenseSortedList
                If EspInt.Value.Ref <> -1 Then
                    NewIndexList.Add(EspInt.Key, newIndex)
                    newIndex += 1
                Else
                    RemoveList.Add(EspInt.Value.Name)
                End If
            Next

            'Reorder matrix
            For index As Integer = 0 To EspresenseDeviceList.Count - 1
                ' New indices are never larger than old ones and columns move in ascending order,
                ' so each copy lands on a column already moved or dropped; in the example, column
                ' 2 is copied into column 1.
                If NewIndexList.ContainsKey(index) Then
                    Dim j As Integer = NewIndexList(index)
                    If j <> index Then
                        'Reorder matrix devices
                        For r As Integer = 0 To EspresenseRoomList.Count - 1
                            EspresenseMatrix(r, j) = EspresenseMatrix(r, index)
                        Next
                        EspresenseAssignedRoom(j) = EspresenseAssignedRoom(index)
                    End If
                End If
            Next

            ' Index is updated on a copy of the struct, so the dictionary entry is replaced.
            For Each DeviceStruct In EspresenseSortedList.Values
                If NewIndexList.ContainsKey(DeviceStruct.Index) Then
                    DeviceStruct.Index = NewIndexList(DeviceStruct.Index)
                    EspresenseDeviceList.Remove(DeviceStruct.Name)
                    EspresenseDeviceList.Add(DeviceStruct.Name, DeviceStruct)
                End If
            Next

            For Each en In RemoveList
                EspresenseDeviceList.Remove(en)
            Next

            ' Shrinking keeps the first columns, which now hold the kept devices; ResizeMatrix
            ' also clears the resizing flag on its way out.
            ResizeMatrix(EspresenseRoomList.Count - 1, EspresenseDeviceList.Count - 1)
            SaveEspresenceDevicesToIni()

        Catch ex As Exception
            hsWritelogEx("branelorMQTT Debug", "RemoveUnassociatedEspresense", ex)
        End Try

        bResizingMatrix = False
    End Sub

    ''' <summary>
    ''' Registers a feature for InfluxDB recording only when an InfluxDB address is set. Its
    ''' location and location2 are added once each to the shared room and floor lists, and its name,
    ''' parent name and tag go into the field-name dictionary.
    ''' </summary>
    Public Sub AddInfluxRecording(iRef As Integer)
        If gInfluxIP = "" Then Exit Sub
        If hs.DoesRefExist(iRef) Then
            Dim Room As String = hs.GetPropertyByRef(iRef, EProperty.Location)
            If Room IsNot Nothing Then
                If Room <> "" Then
                    If Not RoomList.Contains(Room) Then RoomList.Add(Room)
                End If
            End If
            Dim Floor As String = hs.GetPropertyByRef(iRef, EProperty.Location2)
            If Floor IsNot Nothing Then
                If Floor <> "" Then
                    If Not FloorList.Contains(Floor) Then FloorList.Add(Floor)
                End If
            End If
            Dim iFeature As String = hs.GetPropertyByRef(iRef, EProperty.Name)
            Dim Parent As String = GetParentName(iRef)
            AddToInfluxFieldNameDictionary(iRef, Floor, Room, Parent, iFeature, TagForRef(iRef))
        End If
    End Sub

    ''' <summary>
    ''' Adds the ref to the SQLite list once and records its location and location2 in the room and
    ''' floor lists the first time; refs that don't exist are ignored.
    ''' </summary>
    Public Sub AddSqliteRecording(iRef As Integer)
        If hs.DoesRefExist(iRef) Then
            If Not SQLiteDeviceList.Contains(iRef) Then
                Dim Room As String = hs.GetPropertyByRef(iRef, EProperty.Location)
                If Room IsNot Nothing Then
                    If Room <> "" Then
                        If Not RoomList.Contains(Room) Then RoomList.Add(Room)
                    End If
                End If
                Dim Floor As String = hs.GetPropertyByRef(iRef, EProperty.Location2)
                If Floor IsNot Nothing Then
                    If Floor <> "" Then
                        If Not FloorList.Contains(Floor) Then FloorList.Add(Floor)
                    End If
                End If

                SQLiteDeviceList.Add(iRef)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the status graphics of every associated device feature, or only the one whose topic
    ''' name equals sFingerprint, with one entry per room: value 0 for Away, 1 for Home, and each
    ''' real room by its index and name. It is re-run when a room is added, so the new value gets a
    ''' label.
    ''' </summary>
    Public Sub MakeRoomVSPs(Optional sFingerprint As String = "")
        Dim AssetPrefix As String = "/images/HomeSeer/status/"
        Dim AssetStr As String

        For Each DeviceStruct In EspresenseDeviceList
            If sFingerprint = "" OrElse DeviceStruct.Key = sFingerprint Then
                If DeviceStruct.Value.Ref <> -1 Then
                    hs.ClearStatusGraphicsByRef(DeviceStruct.Value.Ref)
                    For Each EspRoom In EspresenseRoomList
                        If EspRoom.Value.Index = 0 Then
                            AssetStr = AssetPrefix & "open.png"
                        ElseIf EspRoom.Value.Index = 1 Then
                            AssetStr = AssetPrefix & "on-open-motion.png"
                        Else
                            AssetStr = AssetPrefix & "off-closed-nomotion.png"
                        End If

                        Dim cSG As New StatusGraphic(AssetStr, EspRoom.Value.Index, EspRoom.Key)
                        hs.AddStatusGraphicToFeature(DeviceStruct.Value.Ref, cSG)
                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Runs on each timer tick to age out stale readings. For each associated device in Home or a
    ''' real room, once the assigned room has not reported within its exit dwell, that cell is
    ''' cleared and the closest other room that is still fresh is looked for.
    ''' </summary>
    Public Sub TimerElapsed(ByVal sender As Object, ByVal eventArgs As EventArgs) Handles pollTimer.Elapsed
        Try
            Dim iBest As Integer
            Dim dDist As Double
            Dim dLastDate As Date
            Dim iSeconds As Integer
            Dim Room As String

            If bResizingMatrix Then Exit Sub
            Dim iRoom As Integer

            For Each MqttName As EspresenseDevice In EspresenseDeviceList.Values
                If MqttName.Ref <> -1 Then
                    iRoom = EspresenseAssignedRoom(MqttName.Index)
                    ' Devices in Away are left alone here until a new message arrives. Home has a
                    ' zero dwell, so a device in Home is re-checked on every tick once a second
                    ' has passed since its last reading.
                    If iRoom > 0 Then
                        Dim EspInfo = EspresenseMatrix(iRoom, MqttName.Index)
                        Room = EspresenseRoomIndex(iRoom)
                        iSeconds = EspresenseRoomList(Room).ExitDwellSeconds
                        ' Kept before clearing, so a device falling back to Home can keep its last
                        ' distance.
                        Dim dCurdist As Double = EspInfo.Distance
                        If DateDiff(DateInterval.Second, EspInfo.LastDate, Now) > iSeconds Then
                            EspInfo.Distance = 999.9
                            EspInfo.ExitDate = Now
                            EspresenseMatrix(iRoom, MqttName.Index) = EspInfo
                            'Re-assign device
                            Dim iBit As Integer = 0
                            dDist = 999.9
                            dLastDate = #1/1/2000#
                            ' Rows 0 and 1 are skipped. dLastDate becomes the latest observation
                            ' in any real room, including the one just cleared, and other rooms
                            ' whose readings have passed their own dwell are cleared as well.
                            For r As Integer = 2 To EspresenseRoomList.Count - 1
                                EspInfo = EspresenseMatrix(r, MqttName.Index)
                                If EspInfo.LastDate > dLastDate Then dLastDate = EspInfo.LastDate
                                If r <> iRoom Then
                                    If EspInfo.Distance < 999.9 Then
                                        Room = EspresenseRoomIndex(r)
                                        iSeconds = EspresenseRoomList(Room).ExitDwellSeconds
                                        If DateDiff(DateInterval.Second, EspInfo.LastDate, Now) > iSeconds Then
                                            EspInfo.Distance = 999.9
                                            EspInfo.ExitDate = Now
                                            EspresenseMatrix(r, MqttName.Index) = EspInfo
                                        Else
                                            If EspInfo.Distance < dDist Then
                                                dDist = EspInfo.Distance
                                                iBit = r
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                            ' With no fresh room, the device goes to Away if nothing was seen for
                            ' over 60 seconds, and otherwise to Home with its last distance (dDist
                            ' is still 999.9 here, so a valid dCurdist wins). The chosen row's
                            ' cell is reset with the current time.
                            If iBit = 0 Then
                                'No rooms to assign device to
                                If DateDiff(DateInterval.Second, dLastDate, Now) > 60 Then
                                    iBest = 0
                                    dDist = 999.9
                                    dLastDate = Now
                                Else
                                    iBest = 1
                                    dLastDate = Now
                                    If dCurdist < dDist Then
                                        dDist = dCurdist
                                    End If
                                End If
                                Dim eRoomDev = EspresenseMatrix(iBest, MqttName.Index)
                                hs.UpdateFeatureValueByRef(MqttName.Ref, iBest)
                                EspresenseAssignedRoom(MqttName.Index) = iBest
                                EspresenseMatrix(iBest, MqttName.Index) = New EspresenseInfo() With {.LastDate = dLastDate, .Distance = dDist, .ExitDate = #1/1/2000#}

                            Else
                                ' Otherwise the nearest fresh room is replayed as a message
                                ' through AssignDeviceToRoom, so the same room-choice rules apply.
                                Dim Room2 As String = ""
                                Room = ""
                                For Each EspRoom As KeyValuePair(Of String, EspresenseRoom) In EspresenseRoomList
                                    If EspRoom.Value.Index = iBit Then
                                        Room = EspRoom.Key
                                        Exit For
                                    End If
                                Next

                                For Each EspDev As KeyValuePair(Of String, EspresenseDevice) In EspresenseDeviceList
                                    If EspDev.Value.Index = MqttName.Index Then
                                        Room2 = EspDev.Key
                                        Exit For
                                    End If
                                Next
                                Dim sDestTopic = "espresense/devices/" & Room2 & "/" & Room
                                ' This undoes the unit and gain scaling that AssignDeviceToRoom
                                ' applies. For example, a stored 6.56 ft with gain 2 becomes 2 m
                                ' and then 1; AssignDeviceToRoom turns 1 back into 3.28 ft and
                                ' then 6.56. The last argument stops the replay from refreshing
                                ' the room's last-seen time.
                                If gGlobalTempScaleF Then dDist /= 3.2808399
                                dDist /= MqttName.TxGain
                                AssignDeviceToRoom(sDestTopic, dDist.ToString, True)
                            End If
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            hsWritelogEx("branelorMQTT Debug", "Espresense TimerElapsed", ex)
        End Try
    End Sub


    ''' <summary>
    ''' Handles one distance message, with topic "espresense/devices/&lt;device&gt;/&lt;room&gt;"
    ''' and the distance as payload. Unknown rooms and devices are added and sized into the matrix.
    ''' For a known device the scaled distance is stored, and for an associated one the room to show
    ''' is chosen and written to its feature.
    ''' </summary>
    Public Sub AssignDeviceToRoom(ByVal sTopic As String, ByVal sDistance As String, Optional bDontChangeObservedDate As Boolean = False)
        Try
            If bResizingMatrix Then Exit Sub

            Dim TopicArray() As String = sTopic.Split("/")
            ' Only parts 2 and 3 are used, and a topic with any other part count is ignored.
            If TopicArray.Length <> 4 Then Exit Sub

            Dim sMQTTDevice As String = TopicArray(2)
            Dim sMQTTRoom As String = TopicArray(3)
            Dim DeviceStruct As EspresenseDevice

            If Not EspresenseRoomList.ContainsKey(sMQTTRoom) Then
                ' A new room gets the next index, equal to the current count, which keeps indices
                ' contiguous. It is saved with the defaults and gets a new matrix row and a status
                ' graphic label.
                Dim iData As Integer = EspresenseRoomList.Count
                ReDim Preserve EspresenseRoomIndex(iData)
                EspresenseRoomIndex(iData) = sMQTTRoom
                EspresenseRoomList.Add(sMQTTRoom, New EspresenseRoom() With {.Name = sMQTTRoom, .Index = iData, .Radius = defaultRadius, .ExitDwellSeconds = defaultExitDwell})
                hs.SaveINISetting(ESPRESENSE_ROOM_GROUP, sMQTTRoom, iData.ToString & ";" & defaultRadius.ToString & ";" & defaultExitDwell.ToString, MQTT_INI_FILE)
                ResizeMatrix(iData, EspresenseDeviceList.Count - 1)
                MakeRoomVSPs()
            End If
            If Not EspresenseDeviceList.ContainsKey(sMQTTDevice) Then
                ' When inhibited, unknown devices are dropped. Otherwise the device is added
                ' without a feature, and this first message only sizes the matrix; its distance is
                ' not stored.
                If gEspresenseInhibit Then Exit Sub
                Dim iData As Integer = EspresenseDeviceList.Count
                EspresenseDeviceList.Add(sMQTTDevice, New EspresenseDevice() With {.Ref = -1, .Index = iData, .Name = sMQTTDevice, .TxGain = 1, .Sqlite = False, .InfluxDB = False})
                If EspresenseDeviceList.Count = 1 Then
                    'First device added. Start timer

                    gEspresenseMinExitDwell = 999.9
                    ' Same minimum-dwell search as EspresenseInit, needed because no timer exists
                    ' when no devices were loaded; it also rebuilds the room-name array.
                    ReDim EspresenseRoomIndex(EspresenseRoomList.Count - 1)
                    For Each en As EspresenseRoom In EspresenseRoomList.Values
                        EspresenseRoomIndex(en.Index) = en.Name
                        If en.ExitDwellSeconds > 0 And en.ExitDwellSeconds < gEspresenseMinExitDwell Then
                            gEspresenseMinExitDwell = en.ExitDwellSeconds
                        End If
                    Next

                    If gEspresenseMinExitDwell = 999.9 Then
                        gEspresenseMinExitDwell = 120
                    End If

                    Dim interval As Double = gEspresenseMinExitDwell / 2 * 1000
                    pollTimer = New System.Timers.Timer(interval) With {.Interval = interval, .AutoReset = True, .Enabled = True}

                End If
                ResizeMatrix(EspresenseRoomList.Count - 1, iData)
                MakeRoomVSPs(sMQTTDevice)
                Exit Sub
            Else
                DeviceStruct = EspresenseDeviceList(sMQTTDevice)
            End If

            Dim iDeviceIndex As Integer = DeviceStruct.Index
            Dim iDeviceRef As Integer = DeviceStruct.Ref

            Dim FloatStr As Double
            ' With Option Strict off, the string converts to Double after the point is swapped for
            ' the separator held in gDecimal; metres become feet when the feet unit is in use.
            If IsNumeric(sDistance) Then
                FloatStr = sDistance.Replace(".", gDecimal)
                If gGlobalTempScaleF Then FloatStr *= 3.2808399
            Else
                Exit Sub
            End If

            'This message's room
            Dim iRoomIndex As Integer = EspresenseRoomList(sMQTTRoom).Index

            Dim EspInfo = EspresenseMatrix(iRoomIndex, iDeviceIndex)
            ' For example, payload "1.5" with gain 2 in metre mode stores 3.0. A result that is
            ' not positive keeps the previous distance but still refreshes the last-seen time.
            FloatStr *= DeviceStruct.TxGain
            If FloatStr > 0 Then EspInfo.Distance = FloatStr
            If Not bDontChangeObservedDate Then EspInfo.LastDate = Now
            EspresenseMatrix(iRoomIndex, iDeviceIndex) = EspInfo

            If (iDeviceRef = -1) Then Exit Sub 'If not associated with a HS device, just store a matrix value but don't assign it
            'Below is all device to room assignment stuff 

            Dim iCurrentRoom As Integer = EspresenseAssignedRoom(iDeviceIndex)
            ' The current room's record supplies the exit dwell used when deciding whether to
            ' leave it.
            Dim sCurrentRoom As String = EspresenseRoomIndex(iCurrentRoom)
            Dim eccRoom As EspresenseRoom = EspresenseRoomList(sCurrentRoom)

            Dim iBest As Integer = iCurrentRoom

            'OK, this is message for this device - is it closest?
            Dim dClosest As Double = 999.9
            Dim sClosest As String = ""
            Dim iClosest As Integer = 0
            Dim bSetClosestHome As Boolean = False
            ' Rows 0 and 1 are skipped, and only cells below 999.9 can win, so iClosest stays 0
            ' and nothing changes when no real room has a valid distance.
            For a As Integer = 2 To EspresenseRoomList.Count - 1
                EspInfo = EspresenseMatrix(a, iDeviceIndex)
                If EspInfo.Distance < dClosest Then
                    dClosest = EspInfo.Distance
                    iClosest = a
                End If
            Next

            Dim bDone As Boolean = False
            If iClosest <> 0 Then
                ' the above only assigns new rooms. Here, we check whether the current device assignment can be ended
                Dim Room As EspresenseRoom = EspresenseRoomList(EspresenseRoomIndex(iClosest))
                ' For example, with a Kitchen of radius 2 and dwell 30, a closest distance of 1.5
                ' whose Kitchen cell was seen 0 seconds ago makes Kitchen the room and resets its
                ' exit clock; a distance beyond the radius or a stale cell falls through.
                Dim iDwell As Long = DateDiff(DateInterval.Second, EspresenseMatrix(Room.Index, iDeviceIndex).LastDate, Now)
                If Room.Radius > dClosest AndAlso iDwell < Room.ExitDwellSeconds Then

                    ' the closest room is closer than this room, and we are first activity in that room and it is not done (yet)...
                    EspresenseMatrix(Room.Index, iDeviceIndex).ExitDate = #1/1/2000#
                    iBest = Room.Index
                    bDone = True
                Else
                    'We are no longer in this room, but did we move directly to the next room?
                    For Each Room In EspresenseRoomList.Values
                        If Room.Index > 1 Then  'Get to closest non-Home room
                            Dim iDwell2 As Long = DateDiff(DateInterval.Second, EspresenseMatrix(Room.Index, iDeviceIndex).LastDate, Now)
                            ' This uses the distance of this message, not the stored one, and
                            ' takes the first qualifying room in dictionary order.
                            If FloatStr < Room.Radius AndAlso iDwell2 < Room.ExitDwellSeconds Then
                                ' ... this room has an earlier response - we've moved directly to another room
                                ' but it is not ready to take control
                                EspresenseMatrix(Room.Index, iDeviceIndex).ExitDate = #1/1/2000#
                                iBest = Room.Index
                                bDone = True
                                Exit For
                            End If
                        End If
                    Next
                End If
                If Not bDone Then
                    Dim bNotHome As Boolean = False
                    ' In a real room, the first pass with no qualifying room starts the exit clock
                    ' by setting ExitDate and keeps the room; the device moves to Home only once
                    ' that clock exceeds the room's exit dwell. From Away or Home it goes straight
                    ' to Home.
                    If iCurrentRoom > 1 Then
                        Dim EspInfoRoom = EspresenseMatrix(iCurrentRoom, iDeviceIndex)
                        Dim iRoomDwell As Integer = DateDiff(DateInterval.Second, EspInfoRoom.LastDate, Now)
                        If EspInfoRoom.ExitDate = #1/1/2000# Then
                            'We have just entered this room
                            EspresenseMatrix(iCurrentRoom, iDeviceIndex).ExitDate = Now
                        Else
                            'We have entered an inner ring. Check if exit dwell time has passed
                            iRoomDwell = DateDiff(DateInterval.Second, EspInfoRoom.ExitDate, Now)
                            If iRoomDwell > eccRoom.ExitDwellSeconds Then
                                bNotHome = True
                            End If
                        End If
                    Else
                        bNotHome = True
                    End If
                    If bNotHome Then
                        'We must have already passed the exit dwell period of the current room, OR current room is Away with a last change more than 60 seconds ago
                        iBest = 1
                    End If
                End If
                ' The feature is written only on a change, and its value is the room index that
                ' the status graphics label.
                If iBest <> iCurrentRoom Then
                    hs.UpdateFeatureValueByRef(iDeviceRef, iBest)
                    EspresenseAssignedRoom(iDeviceIndex) = iBest
                End If

                ' While in Home, the Home row mirrors the cell of the room this message came from,
                ' so TimerElapsed sees the latest distance and time for Home.
                If iCurrentRoom = 1 Then
                    Dim sAwayName As String = "Home-" & sMQTTDevice
                    EspresenseMatrix(1, iDeviceIndex) = EspresenseMatrix(iRoomIndex, iDeviceIndex)
                End If
            End If

        Catch ex As Exception
            hsWritelogEx("branelorMQTT Debug", "Espresense AssignDeviceToRoom", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Reallocates the matrix to the given upper bounds. The overlapping region is copied from a
    ''' clone, because ReDim discards the contents, and a grown last row or column is set to
    ''' unobserved. Only the last row and column are filled, so growth is expected one step at a
    ''' time.
    ''' </summary>
    Public Sub ResizeMatrix(ByVal iRoom As Integer, ByVal iDevice As Integer)
        bResizingMatrix = True
        Try
            Dim iOldRoom As Integer = UBound(EspresenseMatrix, 1)
            ' Clamping to the new bounds means iRoom <> iOldRoom afterwards only when the matrix
            ' grows; shrinking copies the kept part and fills nothing.
            If iOldRoom > iRoom Then iOldRoom = iRoom
            Dim iOldDevice As Integer = UBound(EspresenseMatrix, 2)
            If iOldDevice > iDevice Then iOldDevice = iDevice
            Dim OldMatrix(,) As EspresenseInfo = EspresenseMatrix.Clone()
            ReDim EspresenseMatrix(iRoom, iDevice)
            For r = 0 To iOldRoom
                For d = 0 To iOldDevice
                    EspresenseMatrix(r, d) = OldMatrix(r, d)
                Next
            Next

            If iRoom <> iOldRoom Then
                Dim EspInfo As EspresenseInfo
                EspInfo = New EspresenseInfo
                EspInfo.LastDate = yesterday
                EspInfo.Distance = 999.9
                EspInfo.ExitDate = #1/1/2000#

                For d As Integer = 0 To EspresenseDeviceList.Count - 1
                    EspresenseMatrix(iRoom, d) = EspInfo
                Next
            End If

            If iDevice <> iOldDevice Then
                ' Preserve keeps the existing assignments; the new device's slot defaults to 0,
                ' Away.
                ReDim Preserve EspresenseAssignedRoom(iDevice)
                Dim EspInfo As EspresenseInfo
                EspInfo = New EspresenseInfo
                EspInfo.LastDate = yesterday
                EspInfo.Distance = 999.9
                EspInfo.ExitDate = #1/1/2000#
                For r As Integer = 1 To EspresenseRoomList.Count - 1
                    EspresenseMatrix(r, iDevice) = EspInfo
                Next

            End If

        Catch ex As Exception
            hsWritelogEx("branelorMQTT Debug", "ResizeMatrix", ex)
        End Try
        bResizingMatrix = False
    End Sub

    ''' <summary>
    ''' Gives a device a feature. It creates the parent device first if it is missing and saves its
    ''' ref, then creates a child virtual device named espresense/&lt;name&gt;, stores the ref on
    ''' the dictionary entry, adds its status graphics and saves the device to the INI. It returns
    ''' the new ref.
    ''' </summary>
    Public Function AddExprenceDeviceToHS(Device As EspresenseDevice) As Integer
        If gEspresenseParentRef = -1 OrElse Not hs.DoesRefExist(gEspresenseParentRef) Then
            gEspresenseParentRef = UseNextVirtualDevice(ESPRESENSEX, ESPRESENSEX, ESPRESENSEX, -1, True)
            hs.SaveINISetting("General", ESPRESENSEPARENT, gEspresenseParentRef.ToString, MQTT_INI_FILE)
        End If

        Dim sName As String = Device.Name
        Dim iNewRef As Integer = UseNextVirtualDevice(ESPRESENSEX & "/" & sName, ESPRESENSEX & "/" & sName, ESPRESENSEX, gEspresenseParentRef, False)
        Device.Ref = iNewRef

        EspresenseDeviceList.Remove(sName)
        EspresenseDeviceList.Add(sName, Device)

        MakeRoomVSPs(Device.Name)
        hs.SaveINISetting(ESPRESENSE_DEVICE_GROUP, sName, Device.Ref.ToString & ";" & Device.TxGain.ToString & ";" & Device.Sqlite.ToString & ";" & Device.InfluxDB.ToString, MQTT_INI_FILE)
        Return iNewRef
    End Function

    ''' <summary>
    ''' Deletes the feature, then rewrites the device section if any device is unassociated.
    ''' </summary>
    Public Sub RemoveEspresenseDeviceFromHS(iRef As Integer)
        hs.DeleteDevice(iRef)
        EspresenseShutdown()
    End Sub

End Module
