''' <summary>
''' Holds the settings for one Tasmota device definition as plain read/write properties: a device
''' type from MqttAppModule.StatusTypes, publish and subscribe topics, name, parent, suffix, scale,
''' offset, payload template and two string lists. No property validates or converts its value, so
''' scale and offset stay as text for whatever code reads them.
''' </summary>
Class TasmotaDefinition
    Private iDeviceType As MqttAppModule.StatusTypes
    ''' <summary>
    ''' Publish topic, scale, offset and payload template start as empty strings, while subscribe
    ''' topic, suffix, name and parent start as Nothing until assigned.
    ''' </summary>
    Private sPubTopic As String = ""
    Private sSubTopic As String
    ''' <summary>
    ''' Each instance gets its own empty lists, and the getters hand out these same list objects, so
    ''' adding to VSPlist or VGPlist changes this definition in place.
    ''' </summary>
    Private vsp As New List(Of String)
    Private vgp As New List(Of String)
    Private sSuffix As String
    Private sScale As String = ""
    Private sOffset As String = ""
    Private sName As String
    Private sPayloadTemplate As String = ""
    Private sParent As String

    Public Property DeviceType As MqttAppModule.StatusTypes
        Get
            Return iDeviceType
        End Get
        Set(value As MqttAppModule.StatusTypes)
            iDeviceType = value
        End Set
    End Property
    Public Property Parent As String
        Get
            Return sParent
        End Get
        Set(value As String)
            sParent = value
        End Set
    End Property
    Public Property SubTopic As String
        Get
            Return sSubTopic
        End Get
        Set(value As String)
            sSubTopic = value
        End Set
    End Property
    Public Property PubTopic As String
        Get
            Return sPubTopic
        End Get
        Set(value As String)
            sPubTopic = value
        End Set
    End Property
    Public Property Name As String
        Get
            Return sName
        End Get
        Set(value As String)
            sName = value
        End Set
    End Property
    Public Property Suffix As String
        Get
            Return sSuffix
        End Get
        Set(value As String)
            sSuffix = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as given, with no check that the text is numeric.
    ''' </summary>
    Public Property Scale As String
        Get
            Return sScale
        End Get
        Set(value As String)
            sScale = value
        End Set
    End Property
    Public Property Offset As String
        Get
            Return sOffset
        End Get
        Set(value As String)
            sOffset = value
        End Set
    End Property
    Public Property PayloadTemplate As String
        Get
            Return sPayloadTemplate
        End Get
        Set(value As String)
            sPayloadTemplate = value
        End Set
    End Property

    Public Property VSPlist As List(Of String)
        Get
            Return vsp
        End Get
        Set(value As List(Of String))
            ' Swaps in the caller's list reference, so assigning Nothing makes VSPlist return
            ' Nothing.
            vsp = value
        End Set
    End Property

    Public Property VGPlist As List(Of String)
        Get
            Return vgp
        End Get
        Set(value As List(Of String))
            ' Same as VSPlist: the caller's list replaces the current one by reference.
            vgp = value
        End Set
    End Property


End Class
