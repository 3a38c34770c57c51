' Holds shared helpers for the plugin: a string-keyed dictionary that also records its keys in a
' VB Collection so entries can be reached by position, a comparer for descending string sorts, a
' per-topic MQTT settings record, and a trace log writer. MqttReport has no constructor that fills
' its fields, so Init must run before any VGP method, because VGPList is only created there. The
' VGP list is capped by VgpMax, and the VGP methods mark their changes with VGPIsDirty. StartTrace
' moves the live trace file into one of ten numbered slots before opening a fresh one, and
' StopTrace detaches and closes it.
Imports System.Security.Permissions
Imports System.Web
Imports Newtonsoft.Json
Imports System.ComponentModel
Imports Eval3
Imports System.IO
Imports System.Collections
Imports System.Runtime.Serialization

Module classes
    ''' <summary>
    ''' Its Add takes the value before the key, like a VB Collection. It keeps a parallel KeyIndex
    ''' so entries can also be read through Item(Integer) by the order in which their keys were
    ''' first added.
    ''' </summary>
    <Serializable> Public Class hsCollection
        Inherits Dictionary(Of String, Object)

        ''' <summary>
        ''' Keys in insertion order, each stored under itself as the Collection key, so a position
        ''' gives back the dictionary key and a key can be removed by name. Only Add puts keys here;
        ''' overwriting an existing key leaves it untouched.
        ''' </summary>
        Private ReadOnly KeyIndex As New Collection

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Deserialization constructor: the base rebuilds the dictionary entries, while KeyIndex
        ''' comes from its field initializer and starts empty.
        ''' </summary>
        Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        ''' <summary>
        ''' A new key goes into both the dictionary and KeyIndex. An existing key only has its value
        ''' replaced, so its position stays where it was first added.
        ''' </summary>
        Public Overloads Sub Add(ByVal value As Object, ByVal Key As String)
            If Not ContainsKey(Key) Then
                MyBase.Add(Key, value)
                KeyIndex.Add(Key, Key)
            Else
                MyBase.Item(Key) = value
            End If
        End Sub

        Public Overloads Sub Remove(ByVal Key As String)
            ' A missing key makes Collection.Remove raise an error; Resume Next swallows it, so
            ' removing an absent key does nothing.
            On Error Resume Next
            MyBase.Remove(Key)
            KeyIndex.Remove(Key)
        End Sub

        Public Overloads Sub Remove(ByVal Index As Integer)
            ' The index is 1-based because it goes through the VB Collection: with keys added as
            ' a, b, c, Remove(2) removes b. The key is read before the Collection entry is
            ' removed, since afterwards that position would name the next key.
            MyBase.Remove(KeyIndex(Index))
            KeyIndex.Remove(Index)
        End Sub

        ''' <summary>
        ''' Default property that returns the key at a 0-based position in the dictionary's own
        ''' enumeration order, unlike Item(Integer). For keys a, b, c, index 1 gives b. An index
        ''' past the end leaves the loop variable on the last key, so index 5 gives c, and an empty
        ''' dictionary gives Nothing.
        ''' </summary>
        Default Public Overloads ReadOnly Property Keys(ByVal index As Integer) As Object
            Get
                Dim counter As Integer
                Dim key As String = Nothing
                For Each key In MyBase.Keys
                    If counter = index Then
                        Exit For
                    End If
                    counter += 1
                Next

                Return key

            End Get
        End Property

        ''' <summary>
        ''' The position is 1-based through KeyIndex, so Item(1) is the first key added; an index
        ''' outside the Collection raises an error.
        ''' </summary>
        Public Overloads Property Item(ByVal index As Integer) As Object
            Get
                Return MyBase.Item(KeyIndex.Item(index))
            End Get
            Set(ByVal value As Object)
                MyBase.Item(KeyIndex.Item(index)) = value
            End Set
        End Property

        Public Overloads Property Item(ByVal Key As String)
            Get
                ' An absent key makes the base indexer throw KeyNotFoundException; Resume Next
                ' turns that into a return of Nothing.
                On Error Resume Next

                Return MyBase.Item(Key)
            End Get
            Set(ByVal value)
                ' New keys go through Add so that KeyIndex stays in step with the dictionary.
                If Not ContainsKey(Key) Then
                    Add(value, Key)
                Else
                    MyBase.Item(Key) = value
                End If
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Reverses the ordinary culture-sensitive string order by comparing y to x. Compare("a", "b")
    ''' returns a positive value, so "b" sorts ahead of "a".
    ''' </summary>
    Public Class ReverseSortComparer
        Implements IComparer(Of String)

        Public Function Compare(x As String, y As String) As Integer _
           Implements IComparer(Of String).Compare
            Return y.CompareTo(x)
        End Function
    End Class

End Module

''' <summary>
''' Settings and last-seen state for one MQTT topic mapping. Its fields hold nothing useful until
''' Init runs.
''' </summary>
Class MqttReport

    Private sSource As String
    Private dLastDate As Date
    Private sSubaddress As String
    Private sTopic As String
    Private sKey As String
    Private sPayload As String
    Private bAccept As Boolean
    Private bReject As Boolean
    Private bHistory As Boolean
    Private bChart As Boolean
    Private bInfluxDB As Boolean
    Private iPluginDevice As Integer
    Private bSubscribe As Boolean
    Private bRetain As Boolean
    Private sRegex() As String
    ''' <summary>
    ''' Keyed by the trimmed MQTT key, while each VGPItem keeps its MQTTKey as given.
    ''' </summary>
    Private VGPList As Dictionary(Of String, VGPItem)
    Private iStatusType As Integer
    Private iQOS As Byte
    Private iRef As Integer
    Private bVGPIsDirty As Boolean
    Private bIsDirty As Boolean
    Private bExpress As Boolean
    Private iElevate As Integer
    Private iMisc As UInt32
    Private sTemplate As String
    Private oTransform As Transform
    Private oSign As Sign
    Private iChangeType As Integer
    Private iBroker As Integer
    Private iURIEncode As Integer
    Private sElevateKeys As String
    Private iStorePayload As Integer
    Private sRefList As String
    Private sTag As String
    Private iEnergy As Integer
    Private iBeaconTimeout As Integer
    Private iBeaconRSSI As Integer
    Private iVGPMax As Integer
    Private sLastPublishedPayload As String
    Private iMinSecs As Integer

    ''' <summary>
    ''' Resets the fields to defaults, taking QOS, retain, payload template, space-encoding mode and
    ''' beacon settings from the globals, and creates a new empty VGP list. Sign copies QOS, Retain
    ''' and History as they stand at this point, so later changes through those properties do not
    ''' reach it.
    ''' </summary>
    Public Sub Init()
        sSource = ""
        dLastDate = Now
        sSubaddress = ""
        sTopic = ""
        sKey = ""
        sPayload = ""
        bAccept = False
        bReject = False
        bHistory = False
        bChart = False
        bInfluxDB = False
        iPluginDevice = 0
        bSubscribe = False
        bRetain = gDefaultRetain
        sRegex = New String() {"", "", "0"}

        VGPList = New Dictionary(Of String, VGPItem)
        iStatusType = CInt("0")
        iQOS = gDefaultQOS
        iRef = -1
        bVGPIsDirty = False
        bIsDirty = False
        bExpress = False
        iElevate = 0
        iMisc = DEFAULTMISC
        sTemplate = gDefaultPayloadTemplate
        iChangeType = 1
        iBroker = 0
        iURIEncode = gDontHTMLEncodeSpace
        sElevateKeys = ""
        iStorePayload = 0
        sRefList = ""
        sTag = ""
        iEnergy = 0
        iBeaconTimeout = gBeaconTimeout
        iBeaconRSSI = gBeaconRSSI
        iVGPMax = 12

        sLastPublishedPayload = "123456789"
        iMinSecs = 0

        With oTransform
            .RateDevice = -1
            .RateSensitivity = 1
            .RateInterval = RateIntervals.None
            .AccumDevice = -1
            .AccumReset = 2
            .AccumMidnight = 0
            .FilterSensitivity = 1
            .Expression = ""
        End With

        With oSign
            .Row = 1
            .Color = "FFFFFF"
            .Duration = 65535
            .ImageScale = 150
            .Text = ""
            .QOS = iQOS
            .Retain = bRetain
            .History = bHistory
        End With

    End Sub

    Public Property VGPIsDirty As Boolean
        Get
            Return bVGPIsDirty
        End Get
        Set(value As Boolean)
            bVGPIsDirty = value
        End Set
    End Property

    Public Property IsDirty As Boolean
        Get
            Return bIsDirty
        End Get
        Set(value As Boolean)
            bIsDirty = value
        End Set
    End Property

    ''' <summary>
    ''' Looks up the trimmed topic, so " on " is found under "on". An empty or unknown topic gives a
    ''' new VGPItem with HSValue -1 rather than Nothing, so callers test HSValue instead of checking
    ''' for null.
    ''' </summary>
    Public Function VGPValue(ByVal sTopicIn As String) As VGPItem
        Dim sTopic As String
        If sTopicIn = "" Then Return New VGPItem With {.HSValue = -1}
        sTopic = sTopicIn.Trim
        If VGPList.ContainsKey(sTopic) Then Return VGPList.Item(sTopic)
        Return New VGPItem With {.HSValue = -1}
    End Function

    ''' <summary>
    ''' Any entry under the same trimmed key is removed first, so replacing an entry still works
    ''' when the list is exactly at the cap. A new key arriving while the list is already at iVGPMax
    ''' is dropped without an error and without setting the dirty flag.
    ''' </summary>
    Public Sub AddVGP(ByVal VGP As VGPItem)
        Dim sTopic As String
        If VGP.MQTTKey = "" Then Exit Sub
        sTopic = VGP.MQTTKey.Trim
        If VGPList.ContainsKey(sTopic) Then VGPList.Remove(sTopic)
        If VGPList.Count >= iVGPMax Then Exit Sub
        VGPList.Add(sTopic, VGP)
        bVGPIsDirty = True
    End Sub

    ''' <summary>
    ''' Sets the dirty flag even when the list was already empty.
    ''' </summary>
    Public Sub ClearVGP()
        VGPList.Clear()
        bVGPIsDirty = True
    End Sub

    ''' <summary>
    ''' The dirty flag is set only when an entry was actually removed.
    ''' </summary>
    Public Sub RemoveVGP(ByVal sItem As String)
        Dim sTopic As String
        If sItem = "" Then Exit Sub
        sTopic = sItem.Trim
        If VGPList.ContainsKey(sTopic) Then
            VGPList.Remove(sTopic)
            bVGPIsDirty = True
        End If
    End Sub

    ''' <summary>
    ''' Returns False for an empty item (Exit Function leaves the default value), for a key already
    ''' present, or for a full list; otherwise it returns True.
    ''' </summary>
    Public Function AddVGPNew(ByVal sItem As String, ByVal sStatusIn As String, Optional ByVal sLabelIn As String = "") As Boolean
        ' creates a new VGP and automatically assigns the next available unique HSValue number
        If sItem = "" Then Exit Function
        Dim sStatus As String
        ' A missing status falls back to the item text, and a missing label falls back to the
        ' status: AddVGPNew("ON", "") stores "ON" as both status and label.
        If sStatusIn = "" Then sStatus = sItem Else sStatus = sStatusIn
        Dim sLabel As String
        If sLabelIn = "" Then sLabel = sStatus Else sLabel = sLabelIn

        Dim sTopic As String = sItem.Trim
        ' Unlike AddVGP, an existing key is never replaced here.
        If VGPList.ContainsKey(sTopic) OrElse VGPList.Count >= iVGPMax Then Return False

        ' The new HSValue is one more than the largest existing value, or 0 if the list is empty
        ' or holds only negative values: existing values 0, 3 and 1 give 4. An existing
        ' Integer.MaxValue makes the call return False, since adding one would overflow.
        Dim iIndex As Integer = 0
        If VGPList.Count > 0 Then
            For Each oItem As VGPItem In VGPList.Values
                If oItem.HSValue = Integer.MaxValue Then Return False
                If oItem.HSValue >= iIndex Then iIndex = oItem.HSValue + 1
            Next
        End If

        Dim oVGP As New VGPItem
        ' MQTTKey keeps the untrimmed text, while the dictionary key is trimmed.
        oVGP.MQTTKey = sItem
        oVGP.HSValue = iIndex
        oVGP.HSStatus = sStatus
        oVGP.HSControl = sLabel

        VGPList.Add(sTopic, oVGP)
        bVGPIsDirty = True
        Return True
    End Function

    ''' <summary>
    ''' Returns the live dictionary rather than a copy, so changes made through it skip the VgpMax
    ''' cap and the dirty flag.
    ''' </summary>
    Public ReadOnly Property GetVGP() As Dictionary(Of String, VGPItem)
        Get
            Return VGPList
        End Get
    End Property

    Public Property Transform As Transform
        Get
            Return (oTransform)
        End Get
        Set(ByVal Value As Transform)
            oTransform = Value
        End Set
    End Property

    Public Property Sign As Sign
        Get
            Return (oSign)
        End Get
        Set(ByVal Value As Sign)
            oSign = Value
        End Set
    End Property

    ''' <summary>
    ''' Values under 10 read back as 10, while the stored value is kept as set: setting 5 reads as
    ''' 10.
    ''' </summary>
    Public Property BeaconTimeout As Integer
        Get
            If iBeaconTimeout < 10 Then Return 10
            Return iBeaconTimeout
        End Get
        Set(value As Integer)
            iBeaconTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' Changing the cap does not trim an existing list; it only limits later AddVGP and AddVGPNew
    ''' calls.
    ''' </summary>
    Public Property VgpMax As Integer
        Get
            Return iVGPMax
        End Get
        Set(value As Integer)
            iVGPMax = value
        End Set
    End Property

    Public Property MinSecs As Integer
        Get
            Return iMinSecs
        End Get
        Set(value As Integer)
            iMinSecs = value
        End Set
    End Property

    Public Property BeaconRSSI As Integer
        Get
            Return (iBeaconRSSI)
        End Get
        Set(value As Integer)
            iBeaconRSSI = value
        End Set
    End Property

    Public Property ChangeType As Integer
        Get
            Return (iChangeType)
        End Get
        Set(value As Integer)
            iChangeType = value
        End Set
    End Property

    Public Property Energy As Integer
        Get
            Return (iEnergy)
        End Get
        Set(value As Integer)
            iEnergy = value
        End Set
    End Property

    Public Property Ref As Integer
        Get
            Return (iRef)
        End Get
        Set(value As Integer)
            iRef = value
        End Set
    End Property

    Public Property StorePayload As Integer
        Get
            Return (iStorePayload)
        End Get
        Set(value As Integer)
            iStorePayload = value
        End Set
    End Property

    Public Property Broker As Integer
        Get
            Return (iBroker)
        End Get
        Set(Value As Integer)
            iBroker = Value
        End Set
    End Property

    ''' <summary>
    ''' Stored as UInt32 but exposed as Integer; the conversions keep a value unchanged only within
    ''' 0 to Integer.MaxValue.
    ''' </summary>
    Public Property Misc As Integer
        Get
            Return CInt(iMisc)
        End Get
        Set(ByVal Value As Integer)
            iMisc = CUInt(Value)
        End Set
    End Property

    Public Property QOS As Byte
        Get
            Return (iQOS)
        End Get
        Set(ByVal Value As Byte)
            If iQOS <> Value Then iQOS = Value
        End Set
    End Property

    Public Property StatusType As Integer
        Get
            Return iStatusType
        End Get
        Set(ByVal Value As Integer)
            iStatusType = Value
        End Set
    End Property

    Public Property URIEncode As Integer
        Get
            Return iURIEncode
        End Get
        Set(ByVal Value As Integer)
            iURIEncode = Value
        End Set
    End Property

    Public Property Subscribe As Boolean
        Get
            Return (bSubscribe)
        End Get
        Set(ByVal Value As Boolean)
            bSubscribe = Value
        End Set
    End Property

    Public Property Retain As Boolean
        Get
            Return (bRetain)
        End Get
        Set(ByVal Value As Boolean)
            If bRetain <> Value Then
                bRetain = Value
            End If
        End Set
    End Property

    Public Property PluginDevice As Integer
        Get
            Return (iPluginDevice)
        End Get
        Set(ByVal Value As Integer)
            iPluginDevice = Value
        End Set
    End Property

    Public Property Accept As Boolean
        Get
            Return (bAccept)
        End Get
        Set(ByVal Value As Boolean)
            bAccept = Value
        End Set
    End Property

    Public Property Chart As Boolean
        Get
            Return (bChart)
        End Get
        Set(ByVal Value As Boolean)
            bChart = Value
        End Set
    End Property

    Public Property InfluxDB As Boolean
        Get
            Return (bInfluxDB)
        End Get
        Set(ByVal Value As Boolean)
            bInfluxDB = Value
        End Set
    End Property

    Public Property History As Boolean
        Get
            Return (bHistory)
        End Get
        Set(ByVal Value As Boolean)
            If bHistory <> Value Then bHistory = Value
        End Set
    End Property

    Public Property Reject As Boolean
        Get
            Return (bReject)
        End Get
        Set(ByVal Value As Boolean)
            bReject = Value
        End Set
    End Property

    Public Property Express As Boolean
        Get
            Return (bExpress)
        End Get
        Set(ByVal Value As Boolean)
            bExpress = Value
        End Set
    End Property

    Public Property Elevate As Integer
        Get
            Return iElevate
        End Get
        Set(ByVal Value As Integer)
            iElevate = Value
        End Set
    End Property

    Public Property ElevateKeys As String
        Get
            Return sElevateKeys
        End Get
        Set(value As String)
            sElevateKeys = value
        End Set
    End Property

    Public Property Tag As String
        Get
            Return (sTag)
        End Get
        Set(ByVal Value As String)
            sTag = Value
        End Set
    End Property

    Public Property Regex As String()
        Get
            Return (sRegex)
        End Get
        Set(ByVal Value As String())
            sRegex = Value
        End Set
    End Property

    Public Property LastPublishedPayload As String
        Get
            Return (sLastPublishedPayload)
        End Get
        Set(ByVal Value As String)
            sLastPublishedPayload = Value
        End Set
    End Property

    Public Property RefList As String
        Get
            Return (sRefList)
        End Get
        Set(ByVal Value As String)
            sRefList = Value
        End Set
    End Property

    Public Property Source As String
        Get
            Return (sSource)
        End Get
        Set(ByVal Value As String)
            sSource = Value
        End Set
    End Property

    Public Property Template As String
        Get
            Return (sTemplate)
        End Get
        Set(ByVal Value As String)
            sTemplate = Value
        End Set
    End Property

    Public Property Topic As String
        Get
            Return (sTopic)
        End Get
        Set(ByVal Value As String)
            sTopic = Value
        End Set
    End Property

    Public Property LastDate As Date
        Get
            Return (dLastDate)
        End Get
        Set(ByVal Value As Date)
            dLastDate = Value
        End Set
    End Property

    Public Property Payload As String
        Get
            Return (sPayload)
        End Get
        Set(ByVal Value As String)
            sPayload = Value
        End Set
    End Property

    ''' <summary>
    ''' Shallow copy: the clone shares the original's VGPList dictionary and Regex array, so a
    ''' change made to either through one object shows in the other.
    ''' </summary>
    Public Function Clone() As MqttReport
        Return DirectCast(MemberwiseClone(), MqttReport)
    End Function

End Class

Module WritelogFile
    ''' <summary>
    ''' Measures milliseconds since StartTrace opened the file; StartTrace replaces it and StopTrace
    ''' sets it to Nothing.
    ''' </summary>
    Private oStopwatch As New System.Diagnostics.Stopwatch
    Private oStream As FileStream
    Private oListener As Diagnostics.TextWriterTraceListener
    Private bEnableTrace As Boolean

    Public Property EnableTrace As Boolean
        Get
            Return (bEnableTrace)
        End Get
        Set(ByVal Value As Boolean)
            bEnableTrace = Value
        End Set
    End Property

    Public Sub StartTrace()

        ' gDataPath is taken to end with a separator, which is stripped to name the directory. An
        ' empty path or any IO failure lands in the outer Catch and is logged instead of raised.
        Try
            Dim sPrefix As String = "branelorMQTT Debug"
            Dim di As New IO.DirectoryInfo(gDataPath.Substring(0, gDataPath.Length - 1))
            Dim ldict As New SortedDictionary(Of Date, String)
            ' The ? wildcard matches zero or one character, so this finds the live file named with
            ' the prefix alone, the numbered backups 0 to 9, and any other single-character name.
            Dim aryFi As IO.FileInfo() = di.GetFiles(sPrefix & "?.txt")
            Dim fi As IO.FileInfo
            Dim dateLast As Date = Now()
            Dim sFirstUsed As String = sPrefix & ".txt"
            Dim index As String = "0"
            Dim strl As String = "0"

            ' Fewer than 11 matches means a free slot may remain, so the first digit from 0 to 9
            ' with no file is chosen. The live file gives "." after the prefix, which is not
            ' numeric and is skipped. With the live file plus backups 0 and 1, slot 2 is chosen.
            If aryFi.Length < 11 Then
                Dim lIndex(9) As Boolean
                For Each fi In aryFi
                    strl = fi.Name.Substring(sPrefix.Length, 1)
                    If IsNumeric(strl) Then lIndex(CInt(strl)) = True
                Next
                For i = 0 To 9
                    If lIndex(i) = False Then
                        strl = CStr(i)
                        Exit For
                    End If
                Next
            Else
                ' With every slot taken, the file with the oldest LastWriteTime is reused. If that
                ' is the live file, its character is ".", so slot 0 is used instead.
                For Each fi In aryFi
                    If fi.LastWriteTime < dateLast Then
                        dateLast = fi.LastWriteTime
                        sFirstUsed = fi.Name
                    End If
                Next
                strl = sFirstUsed.Substring(sPrefix.Length, 1) 'trim {sPrefix & "[0-9].txt"}
                If Not IsNumeric(strl) Then strl = "0"
            End If

            Dim sFilename As String = gDataPath & sPrefix & strl & ".txt"
            Dim sTargetFileMove As String = gDataPath & sPrefix
            Dim sTargetFileWrite As String = sTargetFileMove & ".txt"

            ' Runs only when no trace is open: the chosen slot is cleared and the live file moved
            ' into it, then a fresh live file is opened. Failures in the delete or move are
            ' ignored, and OpenOrCreate then opens any file left in place and writes from its
            ' start.
            If oStream Is Nothing Then
                Try
                    If File.Exists(sFilename) Then File.Delete(sFilename)
                    If File.Exists(sTargetFileWrite) Then File.Move(sTargetFileWrite, sFilename)

                Catch
                End Try
                oStream = New FileStream(sTargetFileWrite, FileMode.OpenOrCreate)
                Dim strTrace As New Diagnostics.TextWriterTraceListener(oStream)
                Trace.Listeners.Add(strTrace)
                oListener = strTrace
                ' A new stopwatch makes the elapsed times in WriteTrace count from this start.
                oStopwatch = New Stopwatch
                oStopwatch.Start()
            End If
        Catch ex As Exception
            hsCommon.hsWritelogEx(PLUGIN_NAME, "StartTrace ", ex)
        End Try
    End Sub

    Public Sub StopTrace()

        ' The flush comes before the listener is removed so that buffered lines reach the file.
        ' The listener is detached before the stream closes so that later Trace calls no longer go
        ' to it.
        If oStream Is Nothing Then Exit Sub
        Trace.Flush()
        If oListener IsNot Nothing Then Trace.Listeners.Remove(oListener)
        oListener = Nothing
        oStream.Close()
        oStream = Nothing
        oStopwatch.Stop()
        oStopwatch = Nothing

    End Sub

    Public Sub WriteTrace(ByVal sData As String)
        ' Each line holds the current time, a tab, the milliseconds from the stopwatch, a tab, and
        ' "| " before the text. Flushing after every line keeps the file current.
        Trace.WriteLine(Now & vbTab & oStopwatch.ElapsedMilliseconds & vbTab & "| " & sData)
        Trace.Flush()
    End Sub

    Private Function App_Path() As String
        Return AppDomain.CurrentDomain.BaseDirectory
    End Function
End Module
