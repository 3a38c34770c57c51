' Stand-in for the HomeSeer HS4 plugin SDK, which no registry serves: only the types and members VALNEVIA calls.
' Namespaces HomeSeer.PluginSdk, .Enums, .Energy, .Events and .Logging.

Namespace HomeSeer.PluginSdk

    ''' <summary>
    ''' The state a plugin reports to HomeSeer.
    ''' </summary>
    Public Class PluginStatus

        ''' <summary>Empty when the plugin is running normally.</summary>
        Public Property StatusText As String = ""

        ''' <summary>
        ''' The status of a plugin that runs normally.
        ''' </summary>
        Public Shared Function Ok() As PluginStatus
            Return New PluginStatus
        End Function

    End Class

    ''' <summary>
    ''' Constants shared by HomeSeer and its plugins.
    ''' </summary>
    Public Class Constants

        ''' <summary>
        ''' Events a plugin registers for with RegisterEventCB and receives in HSEvent.
        ''' </summary>
        Public Enum HSEvent
            LOG = &H1
            VALUE_SET = &H400
            VALUE_CHANGE = &H800
            STRING_CHANGE = &H1000
        End Enum

        ''' <summary>
        ''' Energy options of a device (bits).
        ''' </summary>
        Public Enum enumEnergyDevice
            AllEnergyOptions = &HFF
        End Enum

        ''' <summary>
        ''' Whether an energy record was drawn from the grid or sent to it.
        ''' </summary>
        Public Enum enumEnergyDirection
            Import = 1
            Export = 2
        End Enum

    End Class

End Namespace

Namespace HomeSeer.PluginSdk.Enums

    ''' <summary>
    ''' How a status is kept: fixed, a heartbeat, or a commandable value.
    ''' </summary>
    Public Enum eStatusType
        [Static] = 0
        HeartBeat = 1
        Commandable = 2
    End Enum

End Namespace

Namespace HomeSeer.PluginSdk.Energy

    ''' <summary>
    ''' One energy record for a device: an amount over a time span.
    ''' </summary>
    Public Class EnergyData

        Public Property dvRef As Integer
        Public Property Direction As HomeSeer.PluginSdk.Constants.enumEnergyDirection
        Public Property Amount As Double
        Public Property Amount_Start As Date
        Public Property Amount_End As Date
        Public Property Rate As Double

        Public Sub New()
        End Sub

        Public Sub New(direction As HomeSeer.PluginSdk.Constants.enumEnergyDirection)
            Me.Direction = direction
        End Sub

    End Class

End Namespace

Namespace HomeSeer.PluginSdk.Events

    ''' <summary>
    ''' A plugin trigger or action as it is set in a HomeSeer event.
    ''' </summary>
    Public Class TrigActInfo

        ''' <summary>Unique id of the trigger or action within its event.</summary>
        Public Property UID As Integer
        ''' <summary>Ref of the event that holds it.</summary>
        Public Property evRef As Integer
        ''' <summary>The plugin's own data for it.</summary>
        Public Property DataIn As Byte()

    End Class

End Namespace

Namespace HomeSeer.PluginSdk.Logging

    ''' <summary>
    ''' Kinds of entries written to the HomeSeer log.
    ''' </summary>
    Public Enum ELogType
        Info = 0
    End Enum

End Namespace
