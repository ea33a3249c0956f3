Imports System.ComponentModel
Imports System.Collections.Specialized
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text
Imports System.Threading
Imports Scheduler

Module hspi_plugin

#Region "Globals and settings"
    Public gINIFile As String = "UltraLighting3.ini"
    ''' <summary>Ends with a separator: device images are joined to it as they are.</summary>
    Public gImageDir As String = "/images/hspi_ultralighting3/"
    Public gHSInitialized As Boolean = False
    Public gMonitoring As Boolean = True
    Public gCommandMaxAttempts As Byte = 3
    Public gCommandTimeout As Single = 2.0F
    Public gAPIConsumerKey As String = ""
    Public gAPISecretKey As String = ""
    Public gDeviceImage As Boolean = True
    Public gDeviceSync As Boolean = False
    ''' <summary>Where GetService goes to find lights: the broadcast address unless the INI file names another.</summary>
    Public gDiscoveryAddress As String = "255.255.255.255"

    Public LIFXAPI As hspi_lifx_api
    Public gLIFXProducts As hspi_lifx_api.LIFXProducts
    Public gLIFXLights As New List(Of hspi_lifx_light)
    Public gLIFXLightsLock As New Object

    Public Function GetSetting(ByVal strSection As String, ByVal strKey As String, ByVal strValueDefault As String) As String
        Return hs.GetINISetting(strSection, strKey, strValueDefault, gINIFile)
    End Function

    ''' <summary>Saves to the INI file; an Options key also sets its global, so it takes effect at once.</summary>
    Public Sub SaveSetting(ByVal strSection As String, ByVal strKey As String, ByVal strValue As String)
        hs.SaveINISetting(strSection, strKey, strValue, gINIFile)
        If strSection <> "Options" Then Exit Sub
        Select Case strKey
            Case "CommandTimeout" : gCommandTimeout = Single.Parse(strValue)
            Case "CommandMaxAttempts" : gCommandMaxAttempts = Byte.Parse(strValue)
            Case "DeviceSync" : gDeviceSync = CBool(strValue)
            Case "DeviceImage" : gDeviceImage = CBool(strValue)
            Case "LogLevel" : gLogLevel = Integer.Parse(strValue)
        End Select
    End Sub
#End Region

#Region "Statistics"
    ''' <summary>How many known lights are of the product pid, or all of them for "LIFX Total".</summary>
    Public Function GetLIFXProductCount(ByVal product As Object) As Integer
        SyncLock gLIFXLightsLock
            If product.ToString = "LIFX Total" Then Return gLIFXLights.Count
            Return gLIFXLights.FindAll(Function(l) l.Product = CInt(product)).Count
        End SyncLock
    End Function

    Public Function GetStatistics(ByVal strName As String) As Integer
        SyncLock gLIFXLightsLock
            Select Case strName
                Case "CommandQueue" : Return gLIFXLights.Sum(Function(l) l.CommandCount)
            End Select
        End SyncLock
        Return 0
    End Function

    Public Function GetLIFXLastSendEvent() As String
        Return LatestEvent(Function(l) l._LastSendEvent)
    End Function

    Public Function GetLIFXLastReceiveEvent() As String
        Return LatestEvent(Function(l) l._LastReceiveEvent)
    End Function

    ''' <summary>The latest of an event over the known lights; empty while there are none.</summary>
    Private Function LatestEvent(ByVal selector As Func(Of hspi_lifx_light, Date)) As String
        SyncLock gLIFXLightsLock
            Return If(gLIFXLights.Count = 0, "", gLIFXLights.Max(selector).ToString)
        End SyncLock
    End Function
#End Region

#Region "LIFX network"
    Public Const LIFX_PORT As Integer = 56700
    Const POLL_SECONDS As Integer = 5
    ''' <summary>Every this many polls each light is asked for its details as well as its state.</summary>
    Const DETAIL_POLLS As Integer = 12
    ''' <summary>A light that has sent nothing for this long of polls is offline.</summary>
    Const OFFLINE_SECONDS As Integer = 3 * POLL_SECONDS

    Private UDPClient As UdpClient
    Private ReadOnly UDPClientLock As New Object

    ''' <summary>The plug-in's one UDP socket, bound to the Options IPAddress (empty: any) on a free port.</summary>
    Private Function UDPSocket() As UdpClient
        SyncLock UDPClientLock
            If UDPClient Is Nothing Then
                Dim strIPAddress As String = GetSetting("Options", "IPAddress", "")
                UDPClient = New UdpClient(New IPEndPoint(If(strIPAddress = "", IPAddress.Any, IPAddress.Parse(strIPAddress)), 0))
                UDPClient.EnableBroadcast = True
            End If
            Return UDPClient
        End SyncLock
    End Function

    Public Sub CloseUDPClient()
        SyncLock UDPClientLock
            If UDPClient IsNot Nothing Then UDPClient.Close()
            UDPClient = Nothing
        End SyncLock
    End Sub

    Private Sub SendPacket(ByVal packet() As Byte, ByVal strAddress As String, ByVal port As Integer)
        UDPSocket.Send(packet, packet.Length, New IPEndPoint(IPAddress.Parse(strAddress), port))
    End Sub

    ''' <summary>Thread: reads each packet that arrives and hands it to ProcessPacket.</summary>
    Public Sub LIFXReceiveQueue()
        Do
            Try
                Dim remote As New IPEndPoint(IPAddress.Any, 0)
                Dim packet() As Byte = UDPSocket.Receive(remote)
                ProcessPacket(packet, remote)
            Catch ex As SocketException
                ' The socket was closed by ShutdownIO.
                If UDPClient Is Nothing Then Exit Do
                ProcessError(ex, "LIFXReceiveQueue")
            Catch ex As ObjectDisposedException
                Exit Do
            Catch ex As Exception When Not TypeOf ex Is ThreadAbortException
                ProcessError(ex, "LIFXReceiveQueue")
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Reads a packet's header and gives its payload to the light with that target. A StateService
    ''' from a target that is not known adds a light; anything else from one is ignored.
    ''' </summary>
    Public Sub ProcessPacket(ByVal packet() As Byte, ByVal remote As IPEndPoint)
        If packet.Length < 36 Then Exit Sub
        Dim source As UInteger = BitConverter.ToUInt32(packet, 4)
        Dim target As ULong = BitConverter.ToUInt64(packet, 8)
        Dim type As UShort = BitConverter.ToUInt16(packet, 32)
        Dim payload(packet.Length - 37) As Byte
        Array.Copy(packet, 36, payload, 0, payload.Length)

        Dim light As hspi_lifx_light
        Dim bNewLight As Boolean = False
        SyncLock gLIFXLightsLock
            light = FindLight(target.ToString)
            If light Is Nothing Then
                If type <> LIFXPacketType.StateService Then Exit Sub
                light = New hspi_lifx_light(target)
                gLIFXLights.Add(light)
                bNewLight = True
            End If
        End SyncLock
        light.DeviceIPAddress = remote.Address.ToString
        light.Update(type, source, payload)
        ' Once the light has said its product, a light with infrared is asked for its level.
        If type = LIFXPacketType.StateVersion Then
            Dim lp = gLIFXProducts.products.Find(Function(p) p.pid = light.Product)
            If lp IsNot Nothing AndAlso lp.features IsNot Nothing AndAlso lp.features.infrared Then light.AddCommand(New hspi_lifx_command(LIFXPacketType.LightGetInfrared, light.id))
        End If
        If bNewLight Then
            WriteMessage(String.Format("Found LIFX light {0} at {1}:{2}.", light.MacAddress, light.DeviceIPAddress, light.ServicePort), MessageType.Informational)
            QueryLight(light, True)
        End If
        UpdateHomeSeerDevice(light)
    End Sub

    ''' <summary>Queues the questions whose answers the light's device and device page show.</summary>
    Private Sub QueryLight(ByVal light As hspi_lifx_light, ByVal bDetails As Boolean)
        Dim queries As New List(Of LIFXPacketType) From {LIFXPacketType.LightGet}
        If bDetails Then
            queries.AddRange({LIFXPacketType.GetLabel, LIFXPacketType.GetVersion, LIFXPacketType.GetGroup, LIFXPacketType.GetLocation,
                              LIFXPacketType.GetHostFirmware, LIFXPacketType.GetWifiInfo, LIFXPacketType.GetInfo})
        End If
        For Each query In queries
            light.AddCommand(New hspi_lifx_command(query, light.id))
        Next
    End Sub

    ''' <summary>
    ''' Makes or renames the light's HomeSeer device once it has said its product, label, group and
    ''' location, and sets the device's value: -1 offline, 0 off, 1 to 99 the brightness in
    ''' percent, 100 full.
    ''' </summary>
    Private Sub UpdateHomeSeerDevice(ByVal light As hspi_lifx_light)
        If light.Product = 0 OrElse light.Label Is Nothing OrElse light.GroupLabel Is Nothing OrElse light.LocationLabel Is Nothing Then Exit Sub
        Dim strNaming As String = String.Join("|", light.Label, light.GroupLabel, light.LocationLabel)
        If light.DeviceNaming <> strNaming Then
            hspi_devices.GetHomeSeerDevice("LIFX Lights", "LIFX Lights", "UltraLighting3-LIFX-Root",
                                           light.Label, light.ProductName, light.Product, light.id,
                                           light.GroupLabel, light.LocationLabel, gDeviceSync)
            light.DeviceNaming = strNaming
        End If
        Dim value As Integer = 0
        If light.State = "Offline" Then
            value = -1
        ElseIf light.PowerLevel > 0 Then
            value = Math.Max(1, CInt(Math.Round(light.ColorBrightness / 65535 * 100)))
        End If
        hspi_devices.SetDeviceValue(light.id, value.ToString)
    End Sub

    ''' <summary>Thread: sends each light's waiting commands, one light after another.</summary>
    Public Sub LIFXCommandQueue()
        Do
            Try
                Dim lights() As hspi_lifx_light
                SyncLock gLIFXLightsLock
                    lights = gLIFXLights.ToArray
                End SyncLock
                For Each light In lights
                    Dim command = light.NextCommand
                    If command IsNot Nothing Then SendCommand(light, command)
                Next
                Thread.Sleep(20)
            Catch ex As Exception When Not TypeOf ex Is ThreadAbortException
                ProcessError(ex, "LIFXCommandQueue")
            End Try
        Loop
    End Sub

    ''' <summary>
    ''' Sends a command to the light. One that asks for an acknowledgement is sent again until the
    ''' light acknowledges it, waiting gCommandTimeout seconds each time, at most gCommandMaxAttempts
    ''' times; then it is dropped with a warning and False is returned.
    ''' </summary>
    Public Function SendCommand(ByVal light As hspi_lifx_light, ByVal command As hspi_lifx_command) As Boolean
        Dim bAckRequired As Boolean = (command.HeaderPacket(22) And 2) <> 0
        Do
            command.Attempts = CByte(command.Attempts + 1)
            SendPacket(command.HeaderPacket, light.DeviceIPAddress, CInt(light.ServicePort))
            light._LastSendEvent = Now
            If Not bAckRequired Then Return True
            Dim dtDeadline As Date = Now.AddSeconds(gCommandTimeout)
            Do While Now < dtDeadline
                If light.AckSource = command.Source Then Return True
                Thread.Sleep(10)
            Loop
        Loop While command.Attempts < gCommandMaxAttempts
        WriteMessage(String.Format("LIFX light {0} did not acknowledge command {1} after {2} attempt(s); the command was dropped.", light.Label, command.Command, command.Attempts), MessageType.Warning)
        Return False
    End Function

    ''' <summary>
    ''' Thread: while monitoring is on, looks for lights now and then, asks each known light for its
    ''' state (and now and then its details), and marks a light that stopped answering offline.
    ''' </summary>
    Public Sub LIFXDeviceQueue()
        Dim iPoll As Integer = 0
        ' When the polls began: time in which monitoring was off, and nothing was asked of a light, does not count.
        Dim dtPollsBegan As Date = Date.MinValue
        Do
            Try
                If gMonitoring Then
                    If dtPollsBegan = Date.MinValue Then dtPollsBegan = Now
                    SendPacket(New hspi_lifx_command(LIFXPacketType.GetService, 0).HeaderPacket, gDiscoveryAddress, LIFX_PORT)
                    Dim lights() As hspi_lifx_light
                    SyncLock gLIFXLightsLock
                        lights = gLIFXLights.ToArray
                    End SyncLock
                    For Each light In lights
                        Dim dtAsked As Date = If(light._LastReceiveEvent > dtPollsBegan, light._LastReceiveEvent, dtPollsBegan)
                        If light.State = "Online" AndAlso Now.Subtract(dtAsked).TotalSeconds > OFFLINE_SECONDS Then
                            light.State = "Offline"
                            WriteMessage(String.Format("LIFX light {0} is offline.", light.Label), MessageType.Warning)
                            UpdateHomeSeerDevice(light)
                        End If
                        ' With Synchronize Device Naming on, each detail poll gives the light's names to its device again.
                        If gDeviceSync AndAlso iPoll Mod DETAIL_POLLS = 0 Then light.DeviceNaming = Nothing
                        QueryLight(light, iPoll Mod DETAIL_POLLS = 0)
                    Next
                    iPoll += 1
                Else
                    dtPollsBegan = Date.MinValue
                End If
            Catch ex As Exception When Not TypeOf ex Is ThreadAbortException
                ProcessError(ex, "LIFXDeviceQueue")
            End Try
            Thread.Sleep(POLL_SECONDS * 1000)
        Loop
    End Sub
#End Region

#Region "Actions and triggers"
    ''' <summary>The settings each action needs, in the order its UI shows them.</summary>
    Private ReadOnly ActionSettings As New Dictionary(Of LIFXActions, String()) From {
        {LIFXActions.SetColor, {"Light", "Color", "Transition"}},
        {LIFXActions.SetWhite, {"Light", "Kelvin", "Brightness", "Transition"}},
        {LIFXActions.SetPower, {"Light", "Power", "Transition"}},
        {LIFXActions.SetBrightness, {"Light", "Brightness", "Transition"}},
        {LIFXActions.SetWaveform, {"Light", "Color", "Transient", "Period", "Cycles", "DutyCycle", "Waveform"}}}

    ''' <summary>Settings chosen from a list, and the enumeration that lists them.</summary>
    Private ReadOnly SettingChoices As New Dictionary(Of String, Type) From {
        {"Power", GetType(LIFXPowerStates)}, {"Transient", GetType(LIFXTransient)},
        {"DutyCycle", GetType(LIFXDutyCycle)}, {"Waveform", GetType(LIFXWaveform)}}

    Private Function GetDescription(ByVal value As [Enum]) As String
        Dim attrs = value.GetType.GetField(value.ToString).GetCustomAttributes(GetType(DescriptionAttribute), False)
        Return If(attrs.Length > 0, CType(attrs(0), DescriptionAttribute).Description, value.ToString)
    End Function

    Private Function SerializeObject(ByVal obj As Object) As Byte()
        Using ms As New MemoryStream
            Call New BinaryFormatter().Serialize(ms, obj)
            Return ms.ToArray
        End Using
    End Function

    ''' <summary>The object kept in DataIn, or Nothing when it is empty.</summary>
    Private Function DeserializeObject(ByVal data() As Byte) As Object
        If data Is Nothing OrElse data.Length = 0 Then Return Nothing
        Using ms As New MemoryStream(data)
            Return New BinaryFormatter().Deserialize(ms)
        End Using
    End Function

    Private Function GetAction(ByVal ActInfo As IPlugInAPI.strTrigActInfo) As hs_classes.action
        Return If(CType(DeserializeObject(ActInfo.DataIn), hs_classes.action), New hs_classes.action)
    End Function

    Private Function GetTrigger(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As hs_classes.trigger
        Return If(CType(DeserializeObject(TrigInfo.DataIn), hs_classes.trigger), New hs_classes.trigger)
    End Function

    Private Function FindLight(ByVal strId As String) As hspi_lifx_light
        SyncLock gLIFXLightsLock
            Return gLIFXLights.Find(Function(l) l.id = strId)
        End SyncLock
    End Function

    Public Function ActionCount() As Integer
        Return ActionSettings.Count
    End Function

    Public Function ActionName(ByVal ActionNumber As Integer) As String
        Return GetDescription(CType(ActionNumber, LIFXActions))
    End Function

    ''' <summary>The light to act on and each setting the action needs, the saved values selected.</summary>
    Public Function ActionBuildUI(ByVal sUnique As String, ByVal ActInfo As IPlugInAPI.strTrigActInfo) As String
        Dim act = GetAction(ActInfo)
        Dim strSuffix As String = String.Format("_{0}{1}", ActInfo.UID, sUnique)
        Dim stb As New StringBuilder
        For Each strKey In ActionSettings(CType(ActInfo.TANumber, LIFXActions))
            If strKey = "Light" OrElse SettingChoices.ContainsKey(strKey) Then
                Dim jqList As New clsJQuery.jqDropList(strKey & strSuffix, "Events", True)
                jqList.autoPostBack = True
                jqList.AddItem("", "", act(strKey) = "")
                If strKey = "Light" Then
                    SyncLock gLIFXLightsLock
                        For Each light In gLIFXLights
                            jqList.AddItem(light.Label, light.id, act(strKey) = light.id)
                        Next
                    End SyncLock
                Else
                    For Each value As [Enum] In [Enum].GetValues(SettingChoices(strKey))
                        jqList.AddItem(GetDescription(value), Convert.ToInt32(value).ToString, act(strKey) = Convert.ToInt32(value).ToString)
                    Next
                End If
                stb.AppendFormat("{0}: {1} ", strKey, jqList.Build)
            Else
                Dim jqText As New clsJQuery.jqTextBox(strKey & strSuffix, "text", act(strKey), "Events", 10, True)
                stb.AppendFormat("{0}: {1} ", strKey, jqText.Build)
            End If
        Next
        Return stb.ToString
    End Function

    ''' <summary>Keeps each posted setting, named without its suffix, in DataOut.</summary>
    Public Function ActionProcessPostUI(ByVal PostData As NameValueCollection, ByVal TrigInfoIN As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn
        Dim act = GetAction(TrigInfoIN)
        For Each strKey As String In PostData.AllKeys
            If strKey IsNot Nothing Then act(strKey.Split("_"c)(0)) = PostData(strKey)
        Next
        Dim ret As New IPlugInAPI.strMultiReturn
        ret.sResult = ""
        ret.TrigActInfo = TrigInfoIN
        ret.DataOut = SerializeObject(act)
        Return ret
    End Function

    ''' <summary>True once every setting the action needs is there and its light is one the plug-in knows.</summary>
    Public Function ActionConfigured(ByVal ActInfo As IPlugInAPI.strTrigActInfo) As Boolean
        Dim act = GetAction(ActInfo)
        If Not ActionSettings.ContainsKey(CType(ActInfo.TANumber, LIFXActions)) Then Return False
        For Each strKey In ActionSettings(CType(ActInfo.TANumber, LIFXActions))
            If act(strKey) = "" Then Return False
        Next
        Return FindLight(act("Light")) IsNot Nothing
    End Function

    Public Function ActionFormatUI(ByVal ActInfo As IPlugInAPI.strTrigActInfo) As String
        Dim act = GetAction(ActInfo)
        Dim light = FindLight(act("Light"))
        Dim settings As New List(Of String)
        For Each strKey In ActionSettings(CType(ActInfo.TANumber, LIFXActions))
            If strKey = "Light" Then Continue For
            Dim strValue As String = act(strKey)
            If SettingChoices.ContainsKey(strKey) AndAlso strValue <> "" Then strValue = GetDescription(CType([Enum].ToObject(SettingChoices(strKey), Integer.Parse(strValue)), [Enum]))
            settings.Add(String.Format("{0} {1}", strKey, strValue))
        Next
        Return String.Format("{0} on LIFX light {1}: {2}", ActionName(ActInfo.TANumber), If(light Is Nothing, act("Light"), light.Label), String.Join(", ", settings))
    End Function

    ''' <summary>Queues the action's command on its light; the command thread sends it.</summary>
    Public Function HandleAction(ByVal ActInfo As IPlugInAPI.strTrigActInfo) As Boolean
        Try
            If Not ActionConfigured(ActInfo) Then
                WriteMessage(String.Format("Action {0} is not configured and was not run.", ActionName(ActInfo.TANumber)), MessageType.Warning)
                Return False
            End If
            Dim act = GetAction(ActInfo)
            Dim light = FindLight(act("Light"))
            Dim hsbk As New hspi_lifx_hsbk
            Select Case CType(ActInfo.TANumber, LIFXActions)
                Case LIFXActions.SetColor
                    hsbk.SetColor(act("Color"))
                    light.AddCommand(New hspi_lifx_command(LIFXPacketType.LightSetColor, light.id, 0, UInteger.Parse(act("Transition")),
                                                           hsbk.Hue, hsbk.Saturation, hsbk.Brightness, light.ColorKelvin))
                Case LIFXActions.SetWhite
                    light.AddCommand(New hspi_lifx_command(LIFXPacketType.LightSetColor, light.id, 0, UInteger.Parse(act("Transition")),
                                                           0, 0, Percent(act("Brightness")), UShort.Parse(act("Kelvin"))))
                Case LIFXActions.SetPower
                    light.AddCommand(New hspi_lifx_command(LIFXPacketType.LightSetPower, light.id, UShort.Parse(act("Power")), UInteger.Parse(act("Transition"))))
                Case LIFXActions.SetBrightness
                    light.AddCommand(New hspi_lifx_command(LIFXPacketType.LightSetColor, light.id, 0, UInteger.Parse(act("Transition")),
                                                           light.ColorHue, light.ColorSaturation, Percent(act("Brightness")), light.ColorKelvin))
                Case LIFXActions.SetWaveform
                    hsbk.SetColor(act("Color"))
                    ' The duty cycle's -1, 0 and 1 stretch to the skew ratio's whole range.
                    light.AddCommand(New hspi_lifx_command(LIFXPacketType.LightSetWaveform, light.id, 0, 0,
                                                           hsbk.Hue, hsbk.Saturation, hsbk.Brightness, light.ColorKelvin,
                                                           Byte.Parse(act("Transient")), UInteger.Parse(act("Period")), Single.Parse(act("Cycles")),
                                                           CShort(Integer.Parse(act("DutyCycle")) * Short.MaxValue), Byte.Parse(act("Waveform"))))
            End Select
            Return True
        Catch ex As Exception
            ProcessError(ex, "HandleAction")
            Return False
        End Try
    End Function

    ''' <summary>A brightness in percent as the light's 0 to 65535.</summary>
    Private Function Percent(ByVal strValue As String) As UShort
        Return CUShort(Math.Min(100, Math.Max(0, Double.Parse(strValue))) / 100 * 65535)
    End Function

    Public ReadOnly Property HasTriggers As Boolean
        Get
            Return TriggerCount > 0
        End Get
    End Property

    Public Function TriggerCount() As Integer
        Return [Enum].GetValues(GetType(LIFXTriggers)).Length
    End Function

    Public Function TriggerName(ByVal TriggerNumber As Integer) As String
        Return GetDescription(CType(TriggerNumber, LIFXTriggers))
    End Function

    Public Function SubTriggerCount(ByVal TriggerNumber As Integer) As Integer
        Return 0
    End Function

    Public Function SubTriggerName(ByVal TriggerNumber As Integer, ByVal SubTriggerNumber As Integer) As String
        Return ""
    End Function

    ''' <summary>No trigger can serve as a condition, so HomeSeer never sets or asks for one.</summary>
    Public Function HasConditions(ByVal TriggerNumber As Integer) As Boolean
        Return False
    End Function

    Public Property Condition(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean
        Get
            Return GetTrigger(TrigInfo).Condition
        End Get
        Set(ByVal value As Boolean)
        End Set
    End Property

    ''' <summary>Nothing raises a trigger, so none is ever true.</summary>
    Public Function TriggerTrue(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean
        Return False
    End Function

    ''' <summary>A trigger has no settings to choose.</summary>
    Public Function TriggerBuildUI(ByVal sUnique As String, ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As String
        Return ""
    End Function

    Public Function TriggerProcessPostUI(ByVal PostData As NameValueCollection, ByVal TrigInfoIn As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn
        Dim ret As New IPlugInAPI.strMultiReturn
        ret.sResult = ""
        ret.TrigActInfo = TrigInfoIn
        ret.DataOut = SerializeObject(GetTrigger(TrigInfoIn))
        Return ret
    End Function

    Public Function TriggerConfigured(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean
        Return True
    End Function

    Public Function TriggerFormatUI(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As String
        Return String.Format("A LIFX {0}", TriggerName(TrigInfo.TANumber))
    End Function
#End Region

End Module
