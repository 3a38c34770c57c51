' Stand-ins for the sensor gateways and hubs of the Local page, which can't be had here: a PowerView hub, an Ecowitt
' gateway, an OpenMQTTGateway and an ESPresense node.
' Usage: mono LocalSensors.exe powerview <address> <port> [room=<name>] [shade=<name>@<room>:<percent>]
'                                        [scene=<name>@<room>:<shade>=<percent>,...] [collection=<name>:<scene>,...]
'        mono LocalSensors.exe ecowitt <receiver host> <port> <passkey> <interval s> <key>=<value> ...
'        mono LocalSensors.exe omg <broker> <port> <gateway topic> <interval s> <MAC>=<decoded json> ...
'        mono LocalSensors.exe espresense <broker> <port> <room> <interval s> <device>=<distance m> ...
' Each runs until its standard input closes; what it is asked is printed.
Module Program

    Function Main(args As String()) As Integer
        If args.Length >= 3 AndAlso args(0) = "powerview" Then
            Using oHub As New PowerViewHub(args(1), CInt(args(2)))
                For Each sDef As String In args.Skip(3)
                    Dim sKind As String = sDef.Split("="c)(0), sValue As String = sDef.Substring(sKind.Length + 1)
                    Dim sName As String = sValue.Split({"@"c, ":"c})(0)
                    Dim sRoom As String = If(sValue.Contains("@"), sValue.Split("@"c)(1).Split(":"c)(0), "")
                    Dim sRest As String = If(sValue.Contains(":"), sValue.Substring(sValue.IndexOf(":"c) + 1), "")
                    Dim oRoom As PowerViewHub.Room = oHub.Rooms.FirstOrDefault(Function(r) r.Name = sRoom)
                    Select Case sKind
                        Case "room" : oHub.AddRoom(sName)
                        Case "shade" : oHub.AddShade(sName, oRoom, If(sRest = "", 0, CDbl(sRest) / 100))
                        Case "scene"
                            Dim oScene As PowerViewHub.Scene = oHub.AddScene(sName, oRoom)
                            For Each sMove As String In sRest.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                                oScene.Positions(oHub.Shades.First(Function(s) s.Name = sMove.Split("="c)(0)).Id) = CDbl(sMove.Split("="c)(1)) / 100
                            Next
                        Case "collection"
                            Dim oCollection As PowerViewHub.SceneCollection = oHub.AddSceneCollection(sName)
                            For Each sScene As String In sRest.Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                                oCollection.SceneIds.Add(oHub.Scenes.First(Function(s) s.Name = sScene).Id)
                            Next
                    End Select
                Next
                Console.WriteLine("PowerView hub on " & args(1) & ":" & args(2) & " with " & oHub.Shades.Count & " shades, " & oHub.Scenes.Count & " scenes")
                Dim oPrinter As New Threading.Thread(Sub()
                                                         Dim iSeen As Integer = 0
                                                         Do
                                                             Threading.Thread.Sleep(200)
                                                             SyncLock oHub.Commands
                                                                 While iSeen < oHub.Commands.Count
                                                                     Console.WriteLine(oHub.Commands(iSeen))
                                                                     iSeen += 1
                                                                 End While
                                                             End SyncLock
                                                         Loop
                                                     End Sub) With {.IsBackground = True}
                oPrinter.Start()
                Console.In.ReadToEnd()
            End Using
        ElseIf args.Length >= 5 AndAlso args(0) = "ecowitt" Then
            Using oGateway As New EcowittGateway(args(1), CInt(args(2)), args(3))
                For Each sReading As String In args.Skip(5)
                    oGateway.SetReading(sReading.Split("="c)(0), sReading.Split("="c)(1))
                Next
                Repeat(CInt(args(4)), Sub() Console.WriteLine("upload " & If(oGateway.Upload(), "sent", "failed")))
            End Using
        ElseIf args.Length >= 5 AndAlso args(0) = "omg" Then
            Using oGateway As New OmgGateway(args(1), CInt(args(2)), args(3))
                Repeat(CInt(args(4)), Sub()
                                          For Each sAdvert As String In args.Skip(5)
                                              Dim sMac As String = sAdvert.Substring(0, sAdvert.IndexOf("="c))
                                              oGateway.Advertise(sMac, sAdvert.Substring(sMac.Length + 1))
                                          Next
                                          SyncLock oGateway.ConfigReceived
                                              For Each sConfig As String In oGateway.ConfigReceived
                                                  Console.WriteLine("config " & sConfig)
                                              Next
                                              oGateway.ConfigReceived.Clear()
                                          End SyncLock
                                      End Sub)
            End Using
        ElseIf args.Length >= 5 AndAlso args(0) = "espresense" Then
            Using oNode As New EspresenseNode(args(1), CInt(args(2)), args(3))
                Repeat(CInt(args(4)), Sub()
                                          For Each sDevice As String In args.Skip(5)
                                              oNode.Measure(sDevice.Split("="c)(0), Double.Parse(sDevice.Split("="c)(1), Globalization.CultureInfo.InvariantCulture))
                                          Next
                                      End Sub)
            End Using
        Else
            Console.Error.WriteLine("usage: powerview <address> <port> [definitions] | ecowitt <host> <port> <passkey> <interval> <key=value>... | omg <broker> <port> <gateway> <interval> <MAC=json>... | espresense <broker> <port> <room> <interval> <device=distance>...")
            Return 1
        End If
        Return 0
    End Function

    ''' <summary>Runs the action every iSeconds until standard input closes.</summary>
    Private Sub Repeat(iSeconds As Integer, fAction As Action)
        Dim oDone As New Threading.ManualResetEvent(False)
        Dim oReader As New Threading.Thread(Sub()
                                                Console.In.ReadToEnd()
                                                oDone.Set()
                                            End Sub) With {.IsBackground = True}
        oReader.Start()
        Do
            fAction()
        Loop Until oDone.WaitOne(Math.Max(iSeconds, 1) * 1000)
    End Sub

End Module
