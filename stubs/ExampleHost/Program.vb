' Example host: does HomeSeer HS4's part for the plugin and no more. It prepares the app folder (the html
' views copied in as the installer would), creates the in-memory HomeSeer stand-in and the plugin class,
' starts the plugin and answers on 127.0.0.1 the way HS4 serves a plugin.
' Usage: mono ExampleHost.exe <port> <app folder> <plugin name>
Imports System.IO
Imports System.Net
Imports System.Text
Imports HomeSeer.PluginSdk
Imports HomeSeer.PluginSdk.Devices
Imports HomeSeer.PluginSdk.Devices.Controls
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports VALNEVIA

Module Program

    Private hs As HsController
    Private oPlugin As HS4Plugin
    Private sName As String
    Private ReadOnly oStopped As New Threading.ManualResetEvent(False)

    Function Main(args As String()) As Integer
        If args.Length < 3 Then
            Console.WriteLine("Usage: ExampleHost <port> <app folder> <plugin name>")
            Return 1
        End If
        Dim iPort As Integer = CInt(args(0))
        Dim sApp As String = Path.GetFullPath(args(1))
        sName = args(2)

        Dim sHtml As String = Path.Combine(sApp, "html", sName)
        Directory.CreateDirectory(sHtml)
        For Each sView As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "html"))
            File.Copy(sView, Path.Combine(sHtml, Path.GetFileName(sView)), True)
        Next
        ' HS4 runs a plugin in HomeSeer's folder.
        Directory.SetCurrentDirectory(sApp)

        hs = New HsController(sApp)
        oPlugin = New HS4Plugin(hs, sName)
        hs.EventCallback = AddressOf oPlugin.HsEvent
        hs.AddPlugin(sName, oPlugin)
        oPlugin.InitIO()

        Dim oListener As New HttpListener
        oListener.Prefixes.Add("http://127.0.0.1:" & iPort & "/")
        oListener.Start()
        Console.WriteLine("Listening on http://127.0.0.1:" & iPort & "/ for " & sName)
        AddHandler Console.CancelKeyPress, Sub(s, e)
                                               e.Cancel = True
                                               oStopped.Set()
                                           End Sub
        Dim oThread As New Threading.Thread(Sub()
                                                While oListener.IsListening
                                                    Dim oContext As HttpListenerContext
                                                    Try
                                                        oContext = oListener.GetContext()
                                                    Catch
                                                        Exit While
                                                    End Try
                                                    Threading.ThreadPool.QueueUserWorkItem(Sub() Answer(oContext))
                                                End While
                                            End Sub) With {.IsBackground = True}
        oThread.Start()
        oStopped.WaitOne()
        oPlugin.OnShutdown()
        hs.SaveDevices()
        oListener.Stop()
        Console.WriteLine("Stopped")
        Return 0
    End Function

    Private Sub Answer(oContext As HttpListenerContext)
        Dim sReply As String = ""
        Dim bFile As Byte() = Nothing
        Dim bStop As Boolean = False
        Dim sType As String = "text/plain"
        Dim iStatus As Integer = 200
        Try
            Dim oRequest As HttpListenerRequest = oContext.Request
            Dim sBody As String = ""
            If oRequest.HasEntityBody Then
                Using oReader As New StreamReader(oRequest.InputStream, Encoding.UTF8)
                    sBody = oReader.ReadToEnd()
                End Using
            End If
            Dim sPath As String = Uri.UnescapeDataString(oRequest.Url.AbsolutePath)
            Dim sPage As String = Path.GetFileNameWithoutExtension(sPath)
            Dim sFile As String = Path.Combine(hs.GetAppPath(), "html", sPath.TrimStart("/"c))

            If oRequest.HttpMethod = "GET" AndAlso Not sPath.EndsWith(".html") AndAlso Not sPath.Contains("..") AndAlso File.Exists(sFile) Then
                ' The other files of HS's html folder (scripts the plugin writes there, charts) as they are.
                bFile = File.ReadAllBytes(sFile)
                Select Case Path.GetExtension(sFile).ToLower
                    Case ".js" : sType = "application/javascript"
                    Case ".css" : sType = "text/css"
                    Case ".png" : sType = "image/png"
                    Case ".jpg", ".jpeg" : sType = "image/jpeg"
                    Case Else : sType = "application/octet-stream"
                End Select
            ElseIf sPath.StartsWith("/" & sName & "/") AndAlso sPath.EndsWith(".html") Then
                If oRequest.HttpMethod = "POST" Then
                    ' The user is passed as an empty string and the rights as 0, whereas HS4
                    ' passes the name and rights of the user who is logged in to its web server.
                    sReply = oPlugin.PostBackProc(sPage & ".html", sBody, "", 0)
                Else
                    ' HS4 fills the view's plugin_function tag with the plugin's PagePreLoad answer;
                    ' each query parameter follows the page name after a "?".
                    Dim sView As String = Path.Combine(hs.GetAppPath(), "html", sName, sPage & ".html")
                    Dim sQuery As String = sPage & oRequest.Url.Query.Replace("&", "?")
                    Dim sFill As String = CStr(oPlugin.PluginFunction("PagePreLoad", {sPage, If(oRequest.Url.Query = "", "", sQuery)}))
                    ' Only this exact literal tag is filled in, and any other template tag in a
                    ' view is sent as written, whereas HS4 runs the whole page through its
                    ' template engine before serving it.
                    sReply = File.ReadAllText(sView).Replace("{{plugin_function PagePreLoad}}", sFill)
                    sType = "text/html"
                End If
            Else
                Select Case oRequest.HttpMethod & " " & sPath
                    Case "GET /devices"
                        Dim oDevices As New JArray
                        For Each iRef As Integer In hs.GetAllRefs()
                            oDevices.Add(New JObject From {
                                {"ref", iRef},
                                {"device", hs.IsRefDevice(iRef)},
                                {"name", CStr(hs.GetPropertyByRef(iRef, EProperty.Name))},
                                {"address", CStr(hs.GetPropertyByRef(iRef, EProperty.Address))},
                                {"value", CDbl(hs.GetPropertyByRef(iRef, EProperty.Value))},
                                {"string", CStr(hs.GetPropertyByRef(iRef, EProperty.StatusString))}})
                        Next
                        sReply = oDevices.ToString
                        sType = "application/json"
                    Case "POST /device"
                        ' {"name":"lamp","value":3}: a plain HomeSeer device of no plugin; the answer is its ref.
                        Dim oBody As JObject = JObject.Parse(sBody)
                        Dim iRef As Integer = hs.CreateDevice(DeviceFactory.CreateDevice("").WithName(CStr(oBody("name"))).PrepareForHs())
                        If oBody("value") IsNot Nothing Then hs.UpdateFeatureValueByRef(iRef, CDbl(oBody("value")))
                        sReply = iRef.ToString
                    Case "POST /control"
                        ' {"ref":12,"value":1} or {"ref":12,"string":"text"}: the control a click in HS sends.
                        ' A device that is not the plugin's HS sets itself, raising the events the plugin registered for.
                        Dim oBody As JObject = JObject.Parse(sBody)
                        Dim oControl As New ControlEvent(CInt(oBody("ref"))) With {
                            .ControlValue = If(oBody("value") Is Nothing, 0, CDbl(oBody("value"))),
                            .ControlString = If(oBody("string") Is Nothing, "", CStr(oBody("string")))}
                        If CStr(hs.GetPropertyByRef(oControl.TargetRef, EProperty.Interface)) <> sName Then
                            If oBody("string") Is Nothing Then hs.SendControlForFeatureByValue(oControl.TargetRef, oControl.ControlValue) Else hs.UpdateFeatureValueStringByRef(oControl.TargetRef, oControl.ControlString)
                            sReply = "OK"
                            Exit Select
                        End If
                        Dim oStatus As StatusControl = hs.GetStatusControlForValue(oControl.TargetRef, oControl.ControlValue)
                        If oStatus IsNot Nothing Then
                            oControl.ControlType = oStatus.ControlType
                            oControl.ControlUse = oStatus.ControlUse
                            oControl.Label = oStatus.Label
                        End If
                        oPlugin.SetIOMulti(New List(Of ControlEvent) From {oControl})
                        sReply = "OK"
                    Case "POST /function"
                        ' {"proc":"Name","parms":[...]}, as a script calls the plugin.
                        Dim oBody As JObject = JObject.Parse(sBody)
                        Dim oParms As String() = If(oBody("parms") Is Nothing, {}, oBody("parms").Select(Function(t) CStr(t)).ToArray)
                        sReply = JsonConvert.SerializeObject(oPlugin.PluginFunction(CStr(oBody("proc")), oParms))
                        sType = "application/json"
                    Case "POST /action"
                        ' {"action":1,"data":"topic=payload"}: one of the plugin's event actions.
                        Dim oBody As JObject = JObject.Parse(sBody)
                        sReply = oPlugin.HandleAction(CInt(oBody("action")), CStr(oBody("data"))).ToString
                    Case "POST /trigger"
                        ' {"type":1,"evRef":5,"uid":1,"data":{"Topic":"a/b","Payload":"on"}}: an event's trigger.
                        Dim oBody As JObject = JObject.Parse(sBody)
                        hs.AddTrigger(sName, CInt(oBody("type")), New Events.TrigActInfo With {
                            .evRef = CInt(oBody("evRef")), .UID = CInt(oBody("uid")),
                            .DataIn = Encoding.UTF8.GetBytes(oBody("data").ToString(Formatting.None))})
                        oPlugin.RebuildTriggers()
                        sReply = "OK"
                    Case "GET /triggers"
                        sReply = JsonConvert.SerializeObject(hs.GetFiredTriggers().Select(Function(t) New With {t.TriggerNumber, t.Trigger.evRef, t.Trigger.UID, t.Time}))
                        sType = "application/json"
                    Case "GET /log"
                        sReply = String.Join(vbLf, hs.GetLog())
                    Case "POST /shutdown"
                        ' The plugin is stopped once this answer is sent.
                        sReply = "OK"
                        bStop = True
                    Case Else
                        iStatus = 404
                End Select
            End If
        Catch ex As Exception
            iStatus = 500
            sReply = ex.ToString
        End Try
        Try
            Dim bReply As Byte() = If(bFile, Encoding.UTF8.GetBytes(If(sReply, "")))
            oContext.Response.StatusCode = iStatus
            oContext.Response.ContentType = sType & If(bFile Is Nothing, "; charset=utf-8", "")
            oContext.Response.ContentLength64 = bReply.Length
            oContext.Response.OutputStream.Write(bReply, 0, bReply.Length)
            oContext.Response.Close()
        Catch
        End Try
        If bStop Then oStopped.Set()
    End Sub

End Module
