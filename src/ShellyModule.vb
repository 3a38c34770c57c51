''' <summary>
''' Turns graphic type codes into HomeSeer status graphics for a feature, and prepares a JavaScript
''' program for a Shelly device by splitting it into string chunks. AddGraphic clears a feature's
''' graphics and adds images keyed either to single values with labels taken from arrStatus or to
''' numeric ranges. Three type codes hand their range graphics to helper routines, and DimIcons is
''' the one shown. SetupBLUScript reads the version out of the embedded script, splits the script
''' into chunks stored in arrBLUScript and trims that array to fit, so it must run before
''' arrBLUScript or SHELLYBLU_VERSION is read. ShellyScriptDictionary holds BLUScript records under
''' string keys for callers elsewhere.
''' </summary>
Public Module ShellyModule

#Region "Shelly BLU Graphics"
    ''' <summary>
    ''' Graphic type codes passed to AddGraphic as iGraphicType; every value from 0 to 42 is used
    ''' once, so each code can match at most one Case in AddGraphic's Select.
    ''' </summary>
    Public Const SWITCH As Integer = 0
    Public Const THERMOMETER As Integer = 1
    Public Const HOT As Integer = 2
    Public Const RGB As Integer = 3
    Public Const ROLLER As Integer = 4
    Public Const RELAY As Integer = 5
    Public Const ENERGYICON As Integer = 6
    Public Const BRIGHTNESS As Integer = 7
    Public Const BATTERY As Integer = 8
    Public Const COLOR As Integer = 9
    Public Const WHITE As Integer = 10
    Public Const EFFECT As Integer = 11
    Public Const HUMIDITY As Integer = 12
    Public Const FIRE As Integer = 13
    Public Const MOTION As Integer = 14
    Public Const LUX As Integer = 15
    Public Const FLOOD As Integer = 16
    Public Const MONITOR As Integer = 17
    Public Const RATE As Integer = 18
    Public Const COUNTER As Integer = 19
    Public Const GAS As Integer = 20
    Public Const OPERATION As Integer = 21
    Public Const ALARM As Integer = 22
    Public Const BUT As Integer = 23
    Public Const COUNT As Integer = 24
    Public Const KEYPAD As Integer = 25
    Public Const SHORTLONG As Integer = 26
    Public Const TILT As Integer = 27
    Public Const VIBRATION As Integer = 28
    Public Const OPENCLOSE As Integer = 29
    Public Const OVERCURRENT As Integer = 30
    Public Const TWILIGHT As Integer = 31
    Public Const ISON As Integer = 32
    Public Const COVER As Integer = 33
    Public Const SHADES As Integer = 34
    Public Const SMOKE As Integer = 35
    Public Const WIFI As Integer = 36
    Public Const ID As Integer = 37
    Public Const MUTE As Integer = 38
    Public Const ALERT As Integer = 39
    Public Const MODE4 As Integer = 40
    Public Const ONLINEICON As Integer = 41
    Public Const PRESS As Integer = 42

    ''' <summary>
    ''' The AddGraphic codes of the features OpenMQTTGateway pairs with a Shelly BLU device.
    ''' </summary>
    Public Enum ePairType
        ''' <summary>
        ''' Each member takes the value of one graphic type constant, so converting a member to
        ''' Integer gives a code that AddGraphic accepts directly; for example, Button is 42 and
        ''' reaches the PRESS case.
        ''' </summary>
        VoltageBattery = BATTERY
        Lightness_Lux = LUX
        Rotation = TILT
        Contact = OPENCLOSE
        Button = PRESS
        Generic_On_Off = MOTION
    End Enum

    ''' <summary>
    ''' Replaces every status graphic on the feature iChildRef with the set chosen by iGraphicType.
    ''' Cases built from single values read labels from arrStatus by position, so arrStatus needs at
    ''' least as many entries as the highest index that case reads, or an IndexOutOfRangeException
    ''' is thrown after the old graphics are already gone. Range cases ignore arrStatus.
    ''' </summary>
    Public Sub AddGraphic(ByVal iChildRef As Integer, ByVal iGraphicType As Integer, ByVal arrStatus() As String)

        ' Clearing first lets this be called again on the same feature without stacking a second
        ' copy of each image.
        hs.ClearStatusGraphicsByRef(iChildRef)
        Dim sImagesPath As String = "/images/HomeSeer/status/"
        ' A code with no Case, such as GAS, leaves the feature with no graphics at all, because
        ' they were cleared above.
        Select Case iGraphicType
            Case SWITCH, RELAY
                ' This StatusGraphic overload ties one exact value to an image and a label, so
                ' value 0 shows off.gif with the text in arrStatus(0).
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "off.gif", 0, arrStatus(0)))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "on.gif", 1, arrStatus(1)))
            ' MONITOR reads three labels, arrStatus(0) to arrStatus(2), and its third state at
            ' value 2 uses the alarm image.
            Case MONITOR
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "off.gif", 0, arrStatus(0)))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "on.gif", 1, arrStatus(1)))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "alarm.png", 2, arrStatus(2)))
            ' Thermometer, brightness and battery features get several range graphics from helper
            ' routines rather than single-value entries.
            Case THERMOMETER
                ThermometerIcons(iChildRef)
            Case HOT
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "blue.png", 0, arrStatus(0)))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "alarm.png", 1, arrStatus(1)))
            ' Values 0 and 1 share the same partial image, and all three labels are empty, so
            ' arrStatus is never read here.
            Case ROLLER
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "Garage-Partial.png", 0, ""))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "Garage-Partial.png", 1, ""))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "Garage-Stopped.png", 2, ""))
            Case KEYPAD
                ' Integer.MinValue to Integer.MaxValue makes one range that covers every value, so
                ' the feature always shows the same icon whatever its state. The other full-range
                ' cases below work the same way.
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "entrydelayinprogress.png", Integer.MinValue, Integer.MaxValue))
            Case BRIGHTNESS
                DimIcons(iChildRef)
            Case BATTERY
                BatteryIcons(iChildRef)
            Case OVERCURRENT
                ' Two adjacent ranges: a value of 120 shows blue.png and 400 shows alarm.png.
                ' Values below 0 or above 999.99 fall in neither range.
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "blue.png", 0, 349.99))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "alarm.png", 350, 999.99))
            Case ENERGYICON
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "electricity.gif", Integer.MinValue, Integer.MaxValue))
            Case COLOR
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "magenta.png", 0, arrStatus(0)))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "white.png", 1, arrStatus(1)))
            Case WHITE
                ' The split is at 4750: a value of 4000 shows the warm image and 6500 shows the
                ' cool one.
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "white-warm.png", Integer.MinValue, 4749.9999))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "white-cool.png", 4750, Integer.MaxValue))
            Case EFFECT
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "record.png", Integer.MinValue, Integer.MaxValue))
            Case HUMIDITY
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "water.gif", Integer.MinValue, Integer.MaxValue))
            Case COUNTER
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "timers.png", Integer.MinValue, Integer.MaxValue))
            Case MOTION
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "nomotion.gif", 0, arrStatus(0)))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "motion.gif", 1, arrStatus(1)))
            Case RGB
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "custom-color.png", Integer.MinValue, Integer.MaxValue))
            Case COUNT
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "counters.png", Integer.MinValue, Integer.MaxValue))
            Case TILT
                ' One image covers values 0 to 360, the range used for rotation in degrees.
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "swipe-right.png", 0, 360))
            Case VIBRATION
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "green.png", 0, arrStatus(0)))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "Glass-Breakage.png", 1, arrStatus(1)))
            Case OPENCLOSE
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "closed.png", 0, arrStatus(0)))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "opened.png", 1, arrStatus(1)))
            Case BUT
                ' BUT needs seven labels, arrStatus(0) to arrStatus(6), for values 0 to 6.
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "Scene-Released.png", 0, arrStatus(0)))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "Scene-Pressed-1.png", 1, arrStatus(1)))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "Scene-Pressed-2.png", 2, arrStatus(2)))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "Scene-Pressed-3.png", 3, arrStatus(3)))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "Scene-Pressed-4.png", 4, arrStatus(4)))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "Scene-Pressed-5.png", 5, arrStatus(5)))
                ' Value 6 reuses the fifth pressed image, so states 5 and 6 look the same and
                ' differ only by label.
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "Scene-Pressed-5.png", 6, arrStatus(6)))
            Case SHORTLONG
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "Scene-Pressed-1.png", 0, arrStatus(0)))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "Scene-Held.png", 1, arrStatus(1)))
            Case LUX
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "luminance-100.png", Integer.MinValue, Integer.MaxValue))
            Case TWILIGHT
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "luminance-00.png", 0, arrStatus(0)))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "luminance-25.png", 1, arrStatus(1)))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "luminance-75.png", 2, arrStatus(2)))
            Case FLOOD
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "pump-off.png", 0, arrStatus(0)))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "pump-on.png", 1, arrStatus(1)))
            Case ALARM
                ' ALARM needs five labels. Values 2 and 3 share the smoke alarm image.
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "no-status.png", 0, arrStatus(0)))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "ok.png", 1, arrStatus(1)))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "alarmsmoke.png", 2, arrStatus(2)))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "alarmsmoke.png", 3, arrStatus(3)))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "alarmtest.png", 4, arrStatus(4)))
            Case OPERATION
                Dim arrColors() As String = {"no-status.png", "yellow.png", "green.png", "red.png", "alarmtest.png"}
                ' The loop runs over the labels passed in, so two labels add only no-status.png
                ' and yellow.png.
                For I As Integer = 0 To arrStatus.Length - 1 Step 1
                    hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & arrColors(I), I, arrStatus(I)))
                Next
            Case RATE
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "eject.png", Integer.MinValue, Integer.MaxValue))
            Case ISON
                ' ISON keys its graphics to the negative values -2, -3 and -4 rather than 0 and 1,
                ' so the feature's value must use those codes for these images to match.
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "off.gif", -2, arrStatus(0)))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "on.gif", -3, arrStatus(1)))
                ' The third, alarm state is added only when exactly three labels are passed; two
                ' labels give a plain off/on pair.
                If arrStatus.Length = 3 Then
                    hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "alarm.png", -4,
                    arrStatus(2)))
                End If
            Case COVER
                ' The first three states always need labels 0 to 2.
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "Garage-Closed.png", 0, arrStatus(0)))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "Garage-Stopped.png", 1, arrStatus(1)))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "Garage-Open.png", 2, arrStatus(2)))
                ' Any list longer than three is treated as the full six-state set, so it must hold
                ' six labels, arrStatus(3) to arrStatus(5).
                If arrStatus.Length > 3 Then
                    hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "Garage-Unknown3.png", 3, arrStatus(3)))
                    hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "Garage-Opening.png", 4, arrStatus(4)))
                    hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "Garage-Closing.png", 5, arrStatus(5)))
                End If
            Case SHADES
                ' Fully closed at 0 and fully open at 100 are single values, and everything
                ' strictly between falls in the middle range, so 37.5 shows the partially open
                ' image.
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "Shades-Closed.png", 0, ""))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "Shades-Partially-Open.png", 0.01, 99.99))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "Shades-Open.png", 100, ""))
            Case FIRE
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "heat.png", Integer.MinValue, Integer.MaxValue))
            Case SMOKE
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "alarmtest.png", 0, arrStatus(0)))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "alarmsmoke.png", 1, arrStatus(1)))
            Case WIFI
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "cyan.png", Integer.MinValue, Integer.MaxValue))
            Case ID
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "white.png", Integer.MinValue, Integer.MaxValue))
            Case MUTE
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "volumeup.png", 0, arrStatus(0)))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "mute.png", 1, arrStatus(1)))
            Case ALERT
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "ok.png", 0, arrStatus(0)))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "alarm.png", 1, arrStatus(1)))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "off.gif", 2, arrStatus(2)))
            Case MODE4
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "cool.png", 0, arrStatus(0)))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "heat.png", 1, arrStatus(1)))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "auto-mode.png", 2, arrStatus(2)))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "off.gif", 3, arrStatus(3)))
            Case ONLINEICON
                ' Values 0 and 1 show closed and open valve images, with labels from arrStatus(0)
                ' and arrStatus(1).
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "valveclosed.png", 0, arrStatus(0)))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "valveopen.png", 1, arrStatus(1)))
            Case PRESS
                ' Same released/pressed pair as the first two BUT states, with only two labels
                ' needed.
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "Scene-Released.png", 0, arrStatus(0)))
                hs.AddStatusGraphicToFeature(iChildRef, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "Scene-Pressed-1.png", 1, arrStatus(1)))
        End Select
    End Sub

    ''' <summary>
    ''' Adds eleven brightness ranges of about ten points each. It does not clear existing graphics,
    ''' so it relies on AddGraphic having done that first.
    ''' </summary>
    Private Sub DimIcons(ByVal reference As Integer)
        Dim sImagesPath As String = "/images/HomeSeer/status/"
        ' Each upper bound sits just under the next lower bound, so a value of 37 falls in 35 to
        ' 44.999999 and shows dim-40.gif. Anything from 95 to 100 shows the full-on image.
        hs.AddStatusGraphicToFeature(reference, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "dim-00.gif", 0, 4.999999))
        hs.AddStatusGraphicToFeature(reference, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "dim-10.gif", 5, 14.999999))
        hs.AddStatusGraphicToFeature(reference, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "dim-20.gif", 15, 24.999999))
        hs.AddStatusGraphicToFeature(reference, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "dim-30.gif", 25, 34.999999))
        hs.AddStatusGraphicToFeature(reference, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "dim-40.gif", 35, 44.999999))
        hs.AddStatusGraphicToFeature(reference, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "dim-50.gif", 45, 54.999999))
        hs.AddStatusGraphicToFeature(reference, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "dim-60.gif", 55, 64.999999))
        hs.AddStatusGraphicToFeature(reference, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "dim-70.gif", 65, 74.999999))
        hs.AddStatusGraphicToFeature(reference, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "dim-80.gif", 75, 84.999999))
        hs.AddStatusGraphicToFeature(reference, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "dim-90.gif", 85, 94.999999))
        hs.AddStatusGraphicToFeature(reference, New HomeSeer.PluginSdk.Devices.StatusGraphic(sImagesPath & "on.gif", 95, 100))
    End Sub
#End Region
#Region "Shelly BLU Script"
    ''' <summary>
    ''' Record stored as a value in ShellyScriptDictionary. Because it is a Structure, reading an
    ''' entry from the dictionary yields a copy, so a changed field must be written back under its
    ''' key to take effect.
    ''' </summary>
    Public Structure BLUScript
        Dim DeviceId As String
        Dim State As String
        Dim PutIndex As Integer
        Dim ScriptId As String
        Dim Broker As Integer
        Dim Ip As String
        Dim Update As Boolean
    End Structure
    ''' <summary>
    ''' Keyed by string. Adding a key that already exists with Add throws, while assigning through
    ''' the indexer replaces the stored record.
    ''' </summary>
    Public ShellyScriptDictionary As New Dictionary(Of String, BLUScript)

    ''' <summary>
    ''' JavaScript program with "~" marking line breaks, which SetupBLUScript splits on, so the
    ''' script text itself must not contain "~". On the device it scans BLE advertisements, decodes
    ''' BTHome v2 service data under 'fcd2', skips encrypted data and repeated packet ids, then
    ''' publishes JSON to ShellyBLU/&lt;device id&gt;/BTtoMQTT/&lt;address without colons&gt;.
    ''' Scaled readings multiply by f: temperature bytes 0xC4 0x09 read little-endian as 2500,
    ''' giving 25.00. lastPacketId starts at 0x100, which no uint8 pid can equal, so the first
    ''' packet always passes.
    ''' </summary>
    Private Const SHELLYSCRIPT As String = "const CONFIG = {" _
        & "~ active: false," _
        & "~ debug: false," _
        & "~ version: '1.0'," _
        & "~ ip: 'unknown'" _
        & "~};" _
        & "~" _
        & "~const BTHOME_SVC_ID_STR = 'fcd2';" _
        & "~" _
        & "~const uint8 = 0;" _
        & "~const int8 = 1;" _
        & "~const uint16 = 2;" _
        & "~const int16 = 3;" _
        & "~const uint24 = 4;" _
        & "~const int24 = 5;" _
        & "~" _
        & "~const BTH = {" _
        & "~ 0x00: {n: 'pid', t: uint8 }," _
        & "~ 0x01: {n: 'batt', t: uint8, u: '%' }," _
        & "~ 0x02: {n: 'temp', t: int16, f: 0.01, u: 'tC' }," _
        & "~ 0x03: {n: 'hum', t: uint16, f: 0.01, u: '%' }," _
        & "~ 0x05: {n: 'lux', t: uint24, f: 0.01 }," _
        & "~ 0x21: {n: 'mot', t: uint8 }," _
        & "~ 0x2d: {n: 'open', t: uint8 }," _
        & "~ 0x3a: {n: 'button', t: uint8 }," _
        & "~ 0x3f: {n: 'rot', t: int16, f: 0.1 }," _
        & "~};" _
        & "~" _
        & "~function getByteSize(type) {" _
        & "~ if (type === uint8 || type === int8) return 1;" _
        & "~ if (type === uint16 || type === int16) return 2;" _
        & "~ if (type === uint24 || type === int24) return 3;" _
        & "~ return 255;" _
        & "~}" _
        & "~" _
        & "~const BTHomeDecoder = {" _
        & "~ utoi: function (num, bitsz) {" _
        & "~ const mask = 1 << (bitsz - 1);" _
        & "~ return num & mask ? num - (1 << bitsz) : num;" _
        & "~ }," _
        & "~ getUInt8: function (buffer) {" _
        & "~ return buffer.at(0);" _
        & "~ }," _
        & "~ getInt8: function (buffer) {" _
        & "~ return this.utoi(this.getUInt8(buffer), 8);" _
        & "~ }," _
        & "~ getUInt16LE: function (buffer) {" _
        & "~ return 0xffff & ((buffer.at(1) << 8) | buffer.at(0));" _
        & "~ }," _
        & "~ getInt16LE: function (buffer) {" _
        & "~ return this.utoi(this.getUInt16LE(buffer), 16);" _
        & "~ }," _
        & "~ getUInt24LE: function (buffer) {" _
        & "~ return (" _
        & "~ 0x00ffffff & ((buffer.at(2) << 16) | (buffer.at(1) << 8) | buffer.at(0))" _
        & "~ );" _
        & "~ }," _
        & "~ getInt24LE: function (buffer) {" _
        & "~ return this.utoi(this.getUInt24LE(buffer), 24);" _
        & "~ }," _
        & "~ getBufValue: function (type, buffer) {" _
        & "~ if (buffer.length < getByteSize(type)) return null;" _
        & "~ let res = null;" _
        & "~ if (type === uint8) res = this.getUInt8(buffer);" _
        & "~ if (type === int8) res = this.getInt8(buffer);" _
        & "~ if (type === uint16) res = this.getUInt16LE(buffer);" _
        & "~ if (type === int16) res = this.getInt16LE(buffer);" _
        & "~ if (type === uint24) res = this.getUInt24LE(buffer);" _
        & "~ if (type === int24) res = this.getInt24LE(buffer);" _
        & "~ return res;" _
        & "~ }," _
        & "~" _
        & "~ unpack: function (buffer) {" _
        & "~ //beacons might not provide BTH service data" _
        & "~ if (typeof buffer !== 'string' || buffer.length === 0) return null;" _
        & "~ let result = {};" _
        & "~ let _dib = buffer.at(0);" _
        & "~ result['encryption'] = _dib & 0x1 ? true : false;" _
        & "~ result['BTHome_version'] = _dib >> 5;" _
        & "~ if (result['BTHome_version'] !== 2) return null;" _
        & "~ //can not handle encrypted data" _
        & "~ if (result['encryption']) return result;" _
        & "~ buffer = buffer.slice(1);" _
        & "~" _
        & "~ let _bth;" _
        & "~ let _value;" _
        & "~ while (buffer.length > 0) {" _
        & "~ _bth = BTH[buffer.at(0)];" _
        & "~ if (typeof _bth === 'undefined') {" _
        & "~ console.log('BTH: Unknown type');" _
        & "~ break;" _
        & "~ }" _
        & "~ buffer = buffer.slice(1);" _
        & "~ _value = this.getBufValue(_bth.t, buffer);" _
        & "~ if (_value === null) break;" _
        & "~ if (typeof _bth.f !== 'undefined') _value = _value * _bth.f;" _
        & "~" _
        & "~ if (typeof result[_bth.n] === 'undefined') {" _
        & "~ result[_bth.n] = _value;" _
        & "~ }" _
        & "~ else {" _
        & "~ if (Array.isArray(result[_bth.n])) {" _
        & "~ result[_bth.n].push(_value);" _
        & "~ }" _
        & "~ else {" _
        & "~ result[_bth.n] = [" _
        & "~ result[_bth.n]," _
        & "~ _value" _
        & "~ ];" _
        & "~ }" _
        & "~ }" _
        & "~" _
        & "~ buffer = buffer.slice(getByteSize(_bth.t));" _
        & "~ }" _
        & "~ return result;" _
        & "~ }," _
        & "~};" _
        & "~" _
        & "~function emitData(data) {" _
        & "~ if (typeof data !== 'object') {" _
        & "~ return;" _
        & "~ }" _
        & "~" _
        & "~ let mac = data.id.toUpperCase();" _
        & "~ for (let i = 0; i < 5; i++) {" _
        & "~ mac = mac.replace(':','');" _
        & "~ }" _
        & "~ MQTT.publish('ShellyBLU/' + CONFIG.device_id + '/BTtoMQTT/' + mac, JSON.stringify(data), 0, false);" _
        & "~}" _
        & "~" _
        & "~let lastPacketId = 0x100;" _
        & "~" _
        & "~function BLEScanCallback(event, result) {" _
        & "~ if (event !== BLE.Scanner.SCAN_RESULT) {" _
        & "~ return;" _
        & "~ }" _
        & "~" _
        & "~ if (" _
        & "~ typeof result.service_data === 'undefined' ||" _
        & "~ typeof result.service_data[BTHOME_SVC_ID_STR] === 'undefined'" _
        & "~ ) {" _
        & "~ return;" _
        & "~ }" _
        & "~" _
        & "~ let unpackedData = BTHomeDecoder.unpack(" _
        & "~ result.service_data[BTHOME_SVC_ID_STR]" _
        & "~ );" _
        & "~" _
        & "~ if (" _
        & "~ unpackedData === null ||" _
        & "~ typeof unpackedData === 'undefined' ||" _
        & "~ unpackedData['encryption']" _
        & "~ ) {" _
        & "~ console.log('Error: Encrypted devices are not supported');" _
        & "~ return;" _
        & "~ }" _
        & "~" _
        & "~ if (lastPacketId === unpackedData.pid) {" _
        & "~ return;" _
        & "~ }" _
        & "~" _
        & "~ lastPacketId = unpackedData.pid;" _
        & "~" _
        & "~ unpackedData.rssi = result.rssi;" _
        & "~ unpackedData.id = result.addr;" _
        & "~ unpackedData.model = result.local_name;" _
        & "~ unpackedData.brand = 'Shelly';" _
        & "~ unpackedData.version = CONFIG.version;" _
        & "~ unpackedData.ip = CONFIG.ip;" _
        & "~" _
        & "~ emitData(unpackedData);" _
        & "~}" _
        & "~" _
        & "~function init() {" _
        & "~ if (typeof CONFIG === 'undefined') {" _
        & "~ console.log('Error: Undefined config');" _
        & "~ return;" _
        & "~ }" _
        & "~" _
        & "~ const BLEConfig = Shelly.getComponentConfig('ble');" _
        & "~" _
        & "~ if (!BLEConfig.enable) {" _
        & "~ console.log(" _
        & "~ 'Error: The Bluetooth is not enabled, please enable it from settings'" _
        & "~ );" _
        & "~ return;" _
        & "~ }" _
        & "~" _
        & "~ //get parameters used for MQTT publish" _
        & "~ Shelly.call('Shelly.GetDeviceInfo', null, function (info) {" _
        & "~ CONFIG.device_id = info.id;" _
        & "~ });" _
        & "~" _
        & "~ Shelly.call('Shelly.GetStatus', null, function (result) {" _
        & "~ CONFIG.ip = result.wifi.sta_ip;" _
        & "~ });" _
        & "~" _
        & "~ if (BLE.Scanner.isRunning()) {" _
        & "~ console.log('Info: The BLE gateway is running, the BLE scan configuration is managed by the device');" _
        & "~ }" _
        & "~ else {" _
        & "~ const bleScanner = BLE.Scanner.Start({" _
        & "~ duration_ms: BLE.Scanner.INFINITE_SCAN," _
        & "~ active: CONFIG.active" _
        & "~ });" _
        & "~" _
        & "~ if(!bleScanner) {" _
        & "~ console.log('Error: Can not start new scanner');" _
        & "~ }" _
        & "~ }" _
        & "~" _
        & "~ BLE.Scanner.Subscribe(BLEScanCallback);" _
        & "~" _
        & "~ if (!CONFIG.debug) {" _
        & "~ console.log = function() {};" _
        & "~ }" _
        & "~}" _
        & "~init();"
    ''' <summary>
    ''' Holds up to 101 chunks, indexes 0 to 100, until SetupBLUScript trims it to the number of
    ''' chunks actually produced.
    ''' </summary>
    Public arrBLUScript() As String = New String(100) {}
    ''' <summary>
    ''' Starts at "1.0" and is overwritten by SetupBLUScript with the version found in the script
    ''' text.
    ''' </summary>
    Public SHELLYBLU_VERSION As String = "1.0"
    ''' <summary>
    ''' Fills arrBLUScript with consecutive pieces of SHELLYSCRIPT, about chunkSize characters each,
    ''' and sets SHELLYBLU_VERSION. Joining the chunks in order gives back the whole script, with
    ''' the literal two characters \n after every line.
    ''' </summary>
    Public Sub SetupBLUScript()
        ' chunkNum starts at -1 so the first flush writes to index 0. writeCount counts characters
        ' added since the last flush.
        Dim chunkSize As Integer = 900, writeCount As Integer = 0, chunkNum As Integer = -1

        ' Extract version from first script line
        Dim L As Integer, LL As Integer = InStr(SHELLYSCRIPT, "version", CompareMethod.Binary)
        ' InStr returns 1-based positions and 0 when nothing is found, so each step checks for a
        ' value above 0 before using it.
        If LL > 0 Then
            ' Finds the opening quote after the first "version" text, which is the version entry
            ' in CONFIG.
            L = InStr(LL, SHELLYSCRIPT, "'")
            If L > 0 Then
                ' Starts one past the opening quote so the search finds the closing quote instead.
                LL = InStr(L + 1, SHELLYSCRIPT, "'")
                ' Because InStr is 1-based and Substring is 0-based, index L is the first
                ' character after the opening quote, and LL - L - 1 is the count of characters
                ' between the quotes. For "version: '1.0'" with the opening quote at L and the
                ' closing quote at L + 4, the result is the three characters 1.0.
                If LL > 0 Then SHELLYBLU_VERSION = SHELLYSCRIPT.Substring(L, LL - L - 1)
            End If
        End If

        ' Turns the "~" markers back into separate script lines.
        Dim scriptArray() As String = SHELLYSCRIPT.Split("~"c)
        Dim chunkString As New Text.StringBuilder
        ' Accumulate scriptArray fragments into chunks of about chunkSize
        For Each chunk As String In scriptArray
            ' Fragments are appended whole, so a line is never split across two chunks.
            chunkString.Append(chunk)
            ' VB strings have no escape sequences, so this appends a backslash and the letter n,
            ' two characters, rather than a newline character.
            chunkString.Append("\n")
            ' Adding 2 counts the two characters of the \n just appended, so writeCount matches
            ' the length of the text built since the last flush.
            writeCount += 2 + chunk.Length
            ' The check runs after appending, so a chunk can exceed chunkSize by up to one line
            ' plus its \n. Producing more than 101 chunks would run past the end of arrBLUScript.
            If writeCount >= chunkSize Then ' chunk limit reached
                chunkNum += 1
                writeCount = 0
                ' Stores the finished chunk in the next slot and empties the builder to start the
                ' next one.
                arrBLUScript(chunkNum) = chunkString.ToString
                chunkString.Clear()
            End If
        Next
        ' Stores whatever is left after the loop as the last chunk.
        chunkNum += 1
        arrBLUScript(chunkNum) = chunkString.ToString
        ' Preserve keeps the stored chunks while shrinking the array to chunkNum + 1 entries, so
        ' arrBLUScript.Length equals the number of chunks. For example, eight chunks leave indexes
        ' 0 to 7.
        ReDim Preserve arrBLUScript(chunkNum)

    End Sub

#End Region
End Module
