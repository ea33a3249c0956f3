Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' The rules the jobs rest on, run in this process against the stand-in HomeSeer's own class. An error
''' that the plug-in logs during a test fails that test.
''' </summary>
<TestFixture, NonParallelizable>
Public Class RulesTests
    Private Folder As String
    Private StandardOut As TextWriter
    ''' <summary>
    ''' Collects what the plug-in writes to the console during one test, so the teardown can look
    ''' for logged errors.
    ''' </summary>
    Private ReadOnly Log As New StringWriter

    <OneTimeSetUp>
    Public Sub UseAStandInHomeSeer()
        Folder = Path.Combine(Path.GetTempPath, "ul3-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(Folder)
        ' These shared fields are what the plug-in's code reads, so they are set before any test
        ' calls it; the products file lets product ids be given names.
        hspi_main.hs = New HomeSeerApplication(Folder)
        hspi_main.hspi_instance = New HSPI
        hspi_plugin.LIFXAPI = New hspi_lifx_api
        hspi_plugin.gLIFXProducts = hspi_plugin.LIFXAPI.GetLIFXProducts(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "ultralighting3", "LIFX-Products.json"))
    End Sub

    <SetUp>
    Public Sub NoLights()
        ' The light list is shared by every test, so each starts empty; the log is cleared for the
        ' same reason.
        hspi_plugin.gLIFXLights.Clear()
        Log.GetStringBuilder.Clear()
        StandardOut = Console.Out
        Console.SetOut(Log)
    End Sub

    <TearDown>
    Public Sub NoErrorLogged()
        ' The console is restored before the assert, so a failure and any later output reach the
        ' real console.
        Console.SetOut(StandardOut)
        StringAssert.DoesNotContain("UltraLighting3 Error", Log.ToString)
    End Sub

    <OneTimeTearDown>
    Public Sub CloseSocket()
        ' Closes the UDP client that sending commands leaves open.
        hspi_plugin.CloseUDPClient()
    End Sub

    Private Shared Function Packet(type As LIFXPacketType, target As ULong, source As UInteger, payload As Byte()) As Byte()
        ' Gives the 36-byte header plus the payload, since VB's bound is the last index; size,
        ' source, target and type go at offsets 0, 4, 8 and 32, little-endian, and the rest stays
        ' zero.
        Dim p(35 + payload.Length) As Byte
        BitConverter.GetBytes(CUShort(p.Length)).CopyTo(p, 0)
        BitConverter.GetBytes(source).CopyTo(p, 4)
        BitConverter.GetBytes(target).CopyTo(p, 8)
        BitConverter.GetBytes(CUShort(type)).CopyTo(p, 32)
        payload.CopyTo(p, 36)
        Return p
    End Function

    ''' <summary>
    ''' Sender given to every packet; its address must become the light's IP address.
    ''' </summary>
    Private Shared ReadOnly From As New IPEndPoint(IPAddress.Parse("127.0.0.2"), 56700)

    <Test>
    Public Sub OnlyAStateServiceAddsALight()
        ' A StateLabel from a light not yet known, and a 21-byte packet shorter than any header,
        ' must both add no light.
        hspi_plugin.ProcessPacket(Packet(LIFXPacketType.StateLabel, 7, 0, New Byte(31) {}), From)
        hspi_plugin.ProcessPacket(New Byte(20) {}, From)
        Assert.AreEqual(0, hspi_plugin.gLIFXLights.Count)
        ' The payload is service 1 followed by the port as a little-endian UInt32, so bytes 34 12
        ' give port 0x1234.
        hspi_plugin.ProcessPacket(Packet(LIFXPacketType.StateService, 7, 0, {1, &H34, &H12, 0, 0}), From)
        Dim light = hspi_plugin.gLIFXLights.Single
        Assert.AreEqual("7", light.id)
        Assert.AreEqual("127.0.0.2", light.DeviceIPAddress)
        Assert.AreEqual(&H1234UI, light.ServicePort)
        ' A new light has eight questions queued, and the status tab shows the same count as its
        ' queue.
        Assert.AreEqual(8, light.CommandCount, "the new light is asked for its state and details")
        StringAssert.IsMatch("Queue:</strong></td>\s*<td style=""text-align: right"">8</td>", New hspi_webconfig("UltraLighting3").BuildTabStatus)
    End Sub

    <Test>
    Public Sub StateMessagesUpdateTheirLight()
        hspi_plugin.ProcessPacket(Packet(LIFXPacketType.StateService, 9, 0, {1, &HFC, &HDC, 0, 0}), From)
        ' Hue, saturation, brightness and kelvin are little-endian UInt16s, so AC 0D is 3500; two
        ' zero bytes precede power FF FF, and then comes the label "Desk", padded with zeros.
        Dim state = New Byte() {1, 2, 3, 4, 5, 6, &HAC, &HD, 0, 0, &HFF, &HFF}.Concat(Text.Encoding.UTF8.GetBytes("Desk")).Concat(New Byte(35) {}).ToArray
        hspi_plugin.ProcessPacket(Packet(LIFXPacketType.LightState, 9, 0, state), From)
        ' A group state starts with a 16-byte id and then the label.
        hspi_plugin.ProcessPacket(Packet(LIFXPacketType.StateGroup, 9, 0, New Byte(15) {}.Concat(Text.Encoding.UTF8.GetBytes("Office")).Concat(New Byte(33) {}).ToArray), From)
        ' Three UInt32s: vendor 1, product 29 and version 2.
        hspi_plugin.ProcessPacket(Packet(LIFXPacketType.StateVersion, 9, 0, {1, 0, 0, 0, 29, 0, 0, 0, 2, 0, 0, 0}), From)
        ' After 16 bytes, the version's low half 80 is the minor number and its high half 2 the
        ' major one, read as "2.80".
        hspi_plugin.ProcessPacket(Packet(LIFXPacketType.StateHostFirmware, 9, 0, New Byte(15) {}.Concat({80, 0, 2, 0}).ToArray), From)
        ' The acknowledgement's header source, 4242, is what the light records as AckSource.
        hspi_plugin.ProcessPacket(Packet(LIFXPacketType.Acknowledgement, 9, 4242, {}), From)
        Dim light = hspi_plugin.gLIFXLights.Single
        Assert.AreEqual({&H201US, &H403US, &H605US, 3500US, 65535US}, {light.ColorHue, light.ColorSaturation, light.ColorBrightness, light.ColorKelvin, light.PowerLevel})
        Assert.AreEqual("Desk", light.Label)
        Assert.AreEqual("Office", light.GroupLabel)
        Assert.AreEqual(29, light.Product)
        Assert.AreEqual("LIFX+ A19", light.ProductName)
        Assert.AreEqual("2.80", light.HostFirmware)
        Assert.AreEqual(4242UL, light.AckSource)
        ' The MAC address is the target's bytes, lowest first, so target 9 gives
        ' 09:00:00:00:00:00.
        Assert.AreEqual("09:00:00:00:00:00", light.MacAddress)
        Assert.AreEqual(9, light.CommandCount, "once its product is known, a light with infrared is asked for its level")
    End Sub

    Private Shared Function Named(type As LIFXPacketType, name As String) As Byte()
        Dim payload(55) As Byte
        ' A label sits at the start of a StateLabel payload, but after the 16-byte id in group and
        ' location states.
        Text.Encoding.UTF8.GetBytes(name).CopyTo(payload, If(type = LIFXPacketType.StateLabel, 0, 16))
        Return Packet(type, 21, 0, payload)
    End Function

    <Test>
    Public Sub RenamedLightRenamesItsDeviceOnlyWithDeviceSync()
        hspi_plugin.ProcessPacket(Packet(LIFXPacketType.StateService, 21, 0, {1, &H7C, &HDD, 0, 0}), From)
        ' Product 27 must give the device the type LIFX A19; the group becomes its location and
        ' the location its location2.
        hspi_plugin.ProcessPacket(Packet(LIFXPacketType.StateVersion, 21, 0, {1, 0, 0, 0, 27, 0, 0, 0, 0, 0, 0, 0}), From)
        hspi_plugin.ProcessPacket(Named(LIFXPacketType.StateGroup, "Hall"), From)
        hspi_plugin.ProcessPacket(Named(LIFXPacketType.StateLocation, "Home"), From)
        hspi_plugin.gDeviceSync = False
        hspi_plugin.ProcessPacket(Named(LIFXPacketType.StateLabel, "Lamp"), From)
        Dim dv = hspi_main.hs.GetDeviceByRef(hspi_main.hs.DeviceExistsAddress("21", False))
        Assert.AreEqual({"Lamp", "LIFX A19", "Hall", "Home"}, {dv.DeviceName, dv.TypeString, dv.DeviceLocation, dv.DeviceLocation2})
        ' With DeviceSync off, a later label is still taken by the light, but the device keeps
        ' "Lamp".
        hspi_plugin.ProcessPacket(Named(LIFXPacketType.StateLabel, "Desk Lamp"), From)
        Assert.AreEqual("Lamp", dv.DeviceName)
        hspi_plugin.gDeviceSync = True
        ' Once sync is on, the next state message of any kind, here a group, gives the device both
        ' the stored label and the new group.
        hspi_plugin.ProcessPacket(Named(LIFXPacketType.StateGroup, "Study"), From)
        Assert.AreEqual({"Desk Lamp", "Study"}, {dv.DeviceName, dv.DeviceLocation})
    End Sub

    <Test>
    Public Sub UnacknowledgedCommandIsTriedMaxAttemptsThenDropped()
        Using silent As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Dim light As New hspi_lifx_light(5) With {.DeviceIPAddress = "127.0.0.1", .ServicePort = CUInt(CType(silent.Client.LocalEndPoint, IPEndPoint).Port)}
            ' With 0.3 seconds × 3 attempts, SendCommand takes at least 0.9 seconds before giving
            ' up with False.
            hspi_plugin.gCommandTimeout = 0.3F
            hspi_plugin.gCommandMaxAttempts = 3
            Dim watch = Stopwatch.StartNew
            Assert.IsFalse(hspi_plugin.SendCommand(light, New hspi_lifx_command(hspi_lifx_api.LIFXMessageTypesType.StateLights, 5, 65535)))
            Assert.GreaterOrEqual(watch.Elapsed.TotalSeconds, 0.9)
            Dim remote As New IPEndPoint(IPAddress.Any, 0)
            For i = 1 To 3
                ' The type field at offset 32 of each datagram must be LightSetPower, and exactly
                ' three must arrive.
                Assert.AreEqual(CUShort(LIFXPacketType.LightSetPower), BitConverter.ToUInt16(silent.Receive(remote), 32))
            Next
            Assert.AreEqual(0, silent.Available, "no fourth attempt")

            ' A question asks for no acknowledgement: it is sent once and not waited for.
            watch.Restart()
            Assert.IsTrue(hspi_plugin.SendCommand(light, New hspi_lifx_command(LIFXPacketType.LightGet, 5)))
            ' The question gets no acknowledgement wait, so it must return in less than one
            ' timeout.
            Assert.Less(watch.Elapsed.TotalSeconds, 0.3)
        End Using
    End Sub

    <Test>
    Public Sub OptionsTakeEffectWhenSaved()
        ' Saving under Options updates the matching shared fields at once, as well as the stored
        ' value.
        hspi_plugin.SaveSetting("Options", "CommandTimeout", "4.5")
        hspi_plugin.SaveSetting("Options", "CommandMaxAttempts", "5")
        hspi_plugin.SaveSetting("Options", "DeviceSync", "True")
        Assert.AreEqual(4.5F, hspi_plugin.gCommandTimeout)
        Assert.AreEqual(5, hspi_plugin.gCommandMaxAttempts)
        Assert.IsTrue(hspi_plugin.gDeviceSync)
        Assert.AreEqual("4.5", hspi_plugin.GetSetting("Options", "CommandTimeout", ""))
        hspi_plugin.SaveSetting("Other", "DeviceSync", "False")
        Assert.IsTrue(hspi_plugin.gDeviceSync, "only the Options section sets globals")
    End Sub

    <Test>
    Public Sub AdminsAndAuthorizedRolesMayOpenThePage()
        Dim hs = CType(hspi_main.hs, HomeSeerApplication)
        hs.Users("guest") = 1
        hs.Users("local") = 4
        hs.Users("boss") = 2 Or 8
        ' Boss shares no role with the allowed 1, yet its role 2 lets it in.
        Assert.IsTrue(hspi_main.WEBUserIsAuthorized("boss", 1))
        ' Local's role 4 is among the allowed roles 4 or 8 (12), so it may open the page.
        Assert.IsTrue(hspi_main.WEBUserIsAuthorized("local", 4 Or 8))
        Assert.IsFalse(hspi_main.WEBUserIsAuthorized("guest", 4 Or 8))
        ' An unknown user is refused even when roles 1, 2, 4 and 8 (15) are all allowed.
        Assert.IsFalse(hspi_main.WEBUserIsAuthorized("nobody", 15))
    End Sub

    <Test>
    Public Sub ActionNeedsEverySettingAndAKnownLight()
        hspi_plugin.gLIFXLights.Add(New hspi_lifx_light(11))
        ' With UID 1, the posted field names carry the suffix _1.
        Dim info As New IPlugInAPI.strTrigActInfo With {.TANumber = LIFXActions.SetPower, .UID = 1}
        ' The returned DataOut is fed back as DataIn each time, so each post adds its fields to
        ' those posted before.
        Dim post = Function(data As String) hspi_plugin.ActionProcessPostUI(Web.HttpUtility.ParseQueryString(data), info).DataOut
        info.DataIn = post("Light_1=11&Power_1=0")
        Assert.IsFalse(hspi_plugin.ActionConfigured(info), "no transition time")
        ' Posting only the transition keeps the earlier light and power, which is enough to make
        ' the action configured.
        info.DataIn = post("Transition_1=250")
        Assert.IsTrue(hspi_plugin.ActionConfigured(info))
        ' Light 11 has no label, so nothing comes between "light" and the colon, and power 0 reads
        ' as Off.
        Assert.AreEqual("Set Power on LIFX light : Power Off, Transition 250", hspi_plugin.ActionFormatUI(info))
        info.DataIn = post("Light_1=12")
        Assert.IsFalse(hspi_plugin.ActionConfigured(info), "a light the plug-in does not know")
        ' HandleAction refuses to run an action whose light is unknown.
        Assert.IsFalse(hspi_plugin.HandleAction(info))
    End Sub
End Class
