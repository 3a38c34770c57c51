' Holds the per-page state of a web UI and hands queued field updates to the browser through Ajax
' postbacks. Other code adds key/value pairs to AjaxUpdateList, and postBackProc drains them into
' a bracketed, comma-separated string of alternating quoted keys and values. SetPageId records
' which page is shown and stamps dPostbackDate, which postBackProc also refreshes on every call.
' PostbackDate exposes that timestamp.
Imports System.Web
Imports System.Threading

Partial Friend Class MQTTASP
    ' ReSharper disable InconsistentNaming
    Private arrIndex() As String
    Private disposed As Boolean = False
    Private QueryThread As Thread

    Public SendRowDictionary As New Dictionary(Of Integer, String)
    Public ReceiveRowDictionary As New Dictionary(Of String, String)

    Private gChartAllIndex As Integer = -1
    Private gChartAllIndexMod As Integer
    Private gChartList() As String
    Private sSort As String
    Private pSort As String
    Private sDirection As String
    Private sHistSort As String
    Private pHistSort As String
    Private sHistDirection As String
    Private sDeviceHistSort As String
    Private pDeviceHistSort As String
    Private sDeviceHistDirection As String
    Private iEditRef As Integer = -1
    Private sEditTopic As String = ""
    Private bInvalidEntry As Boolean = False
    Private NonPluginSubscriptionList As New List(Of Integer)
    Private bPageBuilt As Boolean = False
    Private MyPageId As String = "?"
    ''' <summary>
    ''' Starts as the construction time. It is then refreshed by SetPageId and by each postBackProc
    ''' call, so it holds the time of the latest page activity.
    ''' </summary>
    Private dPostbackDate As DateTime = Now

    Private bUserEntry As Boolean = False

    ' Associations Table - array dimensions:
    ' (0)PlatformCode (1)PluginCode (2)DataItem (3)Subscribe (4)Publish (5)Publish Topic (6)LastUpdate (7)LastValue (8)Devices.ref (9)Interface
    ' Note that the devices.ref in the associations table is in string format
    Private iAssocTableSize As Integer = -1
    Private arrAssociationTable() As String
    Private arrHistoryTable() As String
    Private arrDeviceHistoryTable() As String
    Private iRowPerPage As Integer = 20
    Private iDisplayRow As Integer
    Private iHistDisplayRow As Integer
    Private iDeviceHistDisplayRow As Integer
    Private sAssociationTableHeader As String
    Private sHistoryTableHeader As String
    Private sDeviceHistoryTableHeader As String
    Private sEditSelect As String = ""
    Private bDontCreateDevice As Boolean = False
    Private bInhibitEditUpdate As Boolean = False
    Private bEditPopup As Boolean = False

    Private oSortedChartDictionary As SortedDictionary(Of String, String)

    Private arrPubList() As String = Nothing
    ''' <summary>
    ''' A VB array bound of 3 gives four elements, indices 0 to 3.
    ''' </summary>
    Private arrPublistSubstitution(3) As String
    Private ObsoleteList As New List(Of String)

    Private oPostbackCollection As New Queue

    ''' <summary>
    ''' Pending updates waiting for the next postback, keyed by name. postBackProc removes each
    ''' entry it returns, so each value is sent once.
    ''' </summary>
    Private AjaxUpdateList As New Collections.Specialized.NameValueCollection
    Private bShowingDeviceHistory As Boolean = False
    Private sSelectedDeviceRef As String = ""
    Private bShowingInfluxHistory As Boolean = False
    Private bRefreshSelect As Boolean = False
    Private iUpdateCountsMod As Integer = 0      '  For updating array element 1 counts
    Private iSignRef As Integer = -1

    Private sChartTitle As String = ""
    Private sChartMax1 As String = ""
    Private sChartMax2 As String = ""
    Private sChartMin1 As String = ""
    Private sChartMin2 As String = ""
    Private bLockChartAxis As Boolean = False

    Private ajaxReturn As String = ""

    Private Const MQTTSEND As String = "true"
    Private Const hexchars As String = "0123456789ABCDEF"
    Private Const DARK As Integer = 0
    Private Const LIGHT As Integer = 1
    Private Const LIGHT_STRING As String = "1"
    Private Const NONPLUGINRECORD As Boolean = True
    Private Const PLUGINRECORD As Boolean = False

    ' =============================================================================
    ReadOnly Property PostbackDate As DateTime
        Get
            Return dPostbackDate
        End Get
    End Property

    ' =============================================================================
    WriteOnly Property SetPageId() As String
        Set(value As String)
            MyPageId = value
            ' The chart parameters are loaded only when a chart is selected. Any exception is
            ' logged and swallowed, so assigning the page id never throws.
            Try
                dPostbackDate = Now
                If gChartSelect <> "" Then GetChartParameters(gChartSelect)
            Catch ex As Exception
                hsCommon.hsWritelogEx(PLUGIN_NAME, "Starting oMQTTPostback Thread ", ex)
            End Try
        End Set
    End Property

#Region "Ajax"

    ' ================================================================================
    Public Function postBackProc(page As String, data As String, user As String, userRights As Integer) As String

        Dim ajaxReturn As String = ""
        Dim strb As Text.StringBuilder
        Dim first As Boolean
        Dim sCollectionKey As String
        Dim Keys() As String

        dPostbackDate = Now

        Try

            ' AjaxUpdate runs on the postback thread, so the lock keeps an update from landing
            ' between the read of a key's value and its removal, where it would be lost.
            SyncLock AjaxUpdateList
                ' AllKeys is a snapshot array, so removing entries inside the loop does not
                ' disturb the enumeration.
                Keys = AjaxUpdateList.AllKeys

                strb = New Text.StringBuilder
                first = True
                For Each sCollectionKey In Keys
                    ' A Nothing key is skipped, and its value stays in the collection.
                    If sCollectionKey IsNot Nothing Then
                        If first Then
                            strb.Append("[")
                            first = False
                        Else
                            strb.Append(",")
                        End If
                        strb.Append(Chr(34))
                        ' Backslashes are doubled first so that the backslashes added later for
                        ' quotes and apostrophes are not doubled again. For example, a\"b becomes
                        ' a\\"b and then a\\\"b.
                        strb.Append(Replace(Replace(Replace(sCollectionKey, "\", "\\"), Chr(34), "\" & Chr(34)), "'", "\'"))
                        strb.Append(Chr(34))
                        strb.Append(",")
                        strb.Append(Chr(34))
                        strb.Append(Replace(Replace(Replace(AjaxUpdateList(sCollectionKey), "\", "\\"), Chr(34), "\" & Chr(34)), "'", "\'"))        ' Quoted replace to avoid colorizing error
                        ' The value is read before removal and both happen under the lock, so no
                        ' value is dropped between the two steps.
                        AjaxUpdateList.Remove(sCollectionKey)
                        strb.Append(Chr(34))
                    End If
                Next
                If first = False Then
                    strb.Append("]")
                End If
                ajaxReturn = strb.ToString
                strb = Nothing
            End SyncLock

        Catch ex As Exception
            hsCommon.hsWritelogEx("branelorMQTT Debug", "MQTT Postback Ajax", ex)
            AjaxUpdateList = New Collections.Specialized.NameValueCollection
        End Try

        Return ajaxReturn

    End Function

#End Region

End Class
