Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>The plug-in with two stand-in lights: Kitchen Lamp (LIFX+ A19, pid 29) and Porch (white, pid 10).</summary>
<TestFixture, NonParallelizable>
Public Class LightsTests
    Private Const KitchenId As String = "1099525616592"
    Private Const LightsArgs As String = """Kitchen Lamp,Downstairs,Home,29"" ""Porch,Outside,Home,10"""
    Private S As Session
    Private Lights As Runner
    Private LightsStarted As Date
    Private Kitchen As Integer

    <OneTimeSetUp>
    Public Sub StartPluginAndLights()
        S = New Session("")
        LightsStarted = Now
        Lights = New Runner("LifxLight.exe", LightsArgs, S.Folder)
        Lights.WaitFor("stand-in Porch")
        S.Start()
        ' DeviceRef waits up to 30 seconds for the discovered Kitchen Lamp device and keeps its
        ' reference for every later test.
        Kitchen = S.DeviceRef("Kitchen Lamp")
    End Sub

    <OneTimeTearDown>
    Public Sub StopAll()
        S.Kill()
        Lights.Kill()
    End Sub

    Private Function Page(Optional query As String = "") As String
        Return S.HomeSeer.Command("page UltraLighting3 " & query)
    End Function

    ''' <summary>Posts an action, runs it, and returns the state line the light printed after the Set message.</summary>
    Private Function RunAction(action As Integer, data As String, light As String) As String
        ' The post must leave the action configured; otherwise the run below would exercise an
        ' incomplete action.
        StringAssert.Contains("configured=True", S.HomeSeer.Command(String.Format("actionpost {0} {0} {1}", action, data)))
        ' Counted before the run, so only lines the lights print after it are searched.
        Dim from = Lights.Count
        StringAssert.Contains("HandleAction returned True", S.HomeSeer.Command(String.Format("runaction {0} {0}", action)))
        ' The Set line this action caused is found first, then the first state line after its
        ' index, so an older state line of the same light can never be returned.
        Return Lights.WaitFor("^" & light & ": ", Lights.WaitForIndex("^" & light & " <- LightSet", from) + 1)
    End Function

    ''' <summary>The value beside a label on the device page.</summary>
    Private Shared Function Cell(page As String, label As String) As String
        ' The label cell must be followed directly by a tablecell; when the label is missing the
        ' group is empty and "" is returned, so the assert that uses it fails on the value.
        Return Regex.Match(page, label & "</td>\s*<td class='tablecell'>([^<]*)</td>").Groups(1).Value
    End Function

    <Test, Order(1)>
    Public Sub DiscoveredLightsGetDevices()
        ' The Kitchen device's address must be exactly KitchenId, and value 0 matches the off
        ' state.
        S.WaitForDevice("name=""Kitchen Lamp"" address=""" & KitchenId & """ type=""LIFX \+ A19"" location=""Downstairs"" location2=""Home"" value=0 ")
        ' Porch's address is only required to be numeric; the type's parentheses are escaped for
        ' the regex.
        S.WaitForDevice("name=""Porch"" address=""\d+"" type=""LIFX White 800 \(Low Voltage\)"" location=""Outside"" location2=""Home"" value=0 ")
    End Sub

    <Test, Order(2)>
    Public Sub ControlsReachTheLightAndTheValueFollows()
        ' Each step is the value sent, the state line Kitchen must print, and the device value
        ' expected after; percent scales to 65535, so 40 gives 26214. Sent after the off, 101
        ' brings back the earlier level, 40, so its line and value repeat the first step's.
        Dim steps = {({"40", "power 65535 hue \d+ saturation \d+ brightness 26214 ", "40"}),
                     ({"0", "power 0 ", "0"}),
                     ({"101", "power 65535 hue \d+ saturation \d+ brightness 26214 ", "40"}),
                     ({"100", "power 65535 hue \d+ saturation \d+ brightness 65535 ", "100"})}
        For Each st In steps
            ' Counting before each command keeps a state line from an earlier step from passing
            ' this one.
            Dim from = Lights.Count
            S.HomeSeer.Command(String.Format("control {0} {1}", Kitchen, st(0)))
            Lights.WaitFor("^Kitchen Lamp: " & st(1), from)
            S.WaitForDevice(String.Format("ref={0} .* value={1} ", Kitchen, st(2)))
        Next
    End Sub

    <Test, Order(3)>
    Public Sub DevicePageShowsTheLightsDetails()
        Dim page = S.HomeSeer.Command("config " & Kitchen)
        For Each detail In {"Kitchen Lamp", "LIFX + A19", "Infrared Power Level:", "3.70", "127.0.0.1", "D0:73:D5:00:00:01"}
            StringAssert.Contains(detail, page)
        Next
        Assert.AreEqual("1", Cell(page, "Service Type:"))
        ' Compared as a parsed Single, so the page may format the number in any way that parses to
        ' the same value.
        Assert.AreEqual(0.0001F, Single.Parse(Cell(page, "WiFi Signal:")))
        Assert.Less(Math.Abs((Date.Parse(Cell(page, "Powered On Time:")) - LightsStarted).TotalSeconds), 10)
        ' The state device belongs to no light, so its page reports that none was found.
        StringAssert.Contains("LIFX LED light Not found.", S.HomeSeer.Command("config " & S.DeviceRef("UltraLighting3 State")))
    End Sub

    <Test, Order(4)>
    Public Sub StatusTabCountsTheLights()
        Dim status = Page()
        StringAssert.IsMatch("Total&nbsp;Lights:</strong></td>\n\s*<td style=""text-align: right"">2</td>", status)
        StringAssert.IsMatch("\+&nbsp;A19:</strong></td>\s*<td style=""text-align: right"">1</td>", status)
        StringAssert.IsMatch("Last&nbsp;Receive&nbsp;Event:</strong></td>\s*<td style=""text-align: right"">\d+", status)
    End Sub

    <Test, Order(5)>
    Public Sub OptionsAreSavedAndShown()
        ' The answer carries the message shown and a timer restart, and the new timeout must
        ' already be written to the INI file.
        Dim answer = S.HomeSeer.Command("post UltraLighting3 id=selCommandTimeout&selCommandTimeout=3.5")
        StringAssert.Contains("div divMessage: The Command Timeout Option has been updated.", answer)
        StringAssert.Contains("command starttimer", answer)
        StringAssert.Contains("CommandTimeout=3.5", File.ReadAllText(S.IniFile))
        ' Reopening the options tab shows 3.5 selected, read back from the saved setting.
        StringAssert.Contains("<option value='3.5' selected>", S.HomeSeer.Command("post UltraLighting3 id=tabOptions"))
        S.HomeSeer.Command("post UltraLighting3 id=selLogLevel&selLogLevel=4")
        ' (?m) lets ^ and $ match one line of the multi-line answer, so the property must report
        ' the new level at once.
        StringAssert.IsMatch("(?m)^4$", S.HomeSeer.Command("property LoggingLevel"))
        StringAssert.Contains("LogLevel=4", File.ReadAllText(S.IniFile))
    End Sub

    <Test, Order(6)>
    Public Sub WebPageAccessFollowsTheAuthorizedRoles()
        ' Makes guest, with role 1, the user of the following requests, and guests are refused
        ' until granted access.
        S.HomeSeer.Command("user guest 1")
        StringAssert.Contains("Restricted To Authorized Users ONLY", Page())
        S.HomeSeer.Command("post UltraLighting3 id=WebPageAccess_Guest&chkWebPageAccess_Guest=checked")
        ' A guest trying to grant guests access must leave the INI file without any
        ' AuthorizedRoles entry.
        StringAssert.DoesNotContain("AuthorizedRoles", File.ReadAllText(S.IniFile), "a user not authorized changes nothing")
        S.HomeSeer.Command("user admin 2")
        ' The same post made as admin is stored, and only then may the guest open the status tab.
        S.HomeSeer.Command("post UltraLighting3 id=WebPageAccess_Guest&chkWebPageAccess_Guest=checked")
        StringAssert.Contains("AuthorizedRoles=3", File.ReadAllText(S.IniFile))
        S.HomeSeer.Command("user guest 1")
        StringAssert.Contains("tabStatus", Page())
        S.HomeSeer.Command("user boss 2")
        ' Boss also has role 2, so it may withdraw the guest access, and it can still open the
        ' page itself.
        S.HomeSeer.Command("post UltraLighting3 id=WebPageAccess_Guest&chkWebPageAccess_Guest=unchecked")
        StringAssert.Contains("tabStatus", Page())
        S.HomeSeer.Command("user guest 1")
        StringAssert.Contains("Restricted To Authorized Users ONLY", Page())
        ' Ends as admin so the posts made by later tests come from an authorized user.
        S.HomeSeer.Command("user admin 2")
    End Sub

    <Test, Order(7)>
    Public Sub SetColorAction()
        Dim ui = S.HomeSeer.Command("actionui 1 1")
        ' The light list offers Kitchen by its address, which is what the posted data below
        ' selects.
        StringAssert.Contains("<option value='" & KitchenId & "'>Kitchen Lamp</option>", ui)
        StringAssert.Contains("name='Color_1'", ui)
        ' #80FF80 has max 255 and min 128: hue 120° gives 120 × 65536 / 360 = 21845, saturation
        ' (255 − 128) / 255 × 65535 ≈ 32639, and brightness 255/255 gives 65535.
        StringAssert.IsMatch("hue 21845 saturation 32639 brightness 65535 ", RunAction(1, "Light_1=" & KitchenId & "&Color_1=%2380FF80&Transition_1=0", "Kitchen Lamp"))
        ' actionpost with no data returns the description of the action saved above.
        StringAssert.Contains("Set Color on LIFX light Kitchen Lamp: Color #80FF80, Transition 0", S.HomeSeer.Command("actionpost 1 1"))
    End Sub

    <Test, Order(8)>
    Public Sub SetWhiteAction()
        ' A white setting zeroes hue and saturation and keeps the kelvin; brightness 50 percent of
        ' 65535 rounds to 32768.
        StringAssert.IsMatch("hue 0 saturation 0 brightness 32768 kelvin 2700 ", RunAction(2, "Light=" & KitchenId & "&Kelvin=2700&Brightness=50&Transition=0", "Kitchen Lamp"))
    End Sub

    <Test, Order(9)>
    Public Sub SetPowerAction()
        StringAssert.Contains("<option value='65535'>On</option>", S.HomeSeer.Command("actionui 3 3"))
        ' The light is picked by address, and that address must be Porch's, since the Set is
        ' awaited on Porch's lines.
        StringAssert.StartsWith("Porch: power 65535 ", RunAction(3, "Light=2199037244368&Power=65535&Transition=0", "Porch"))
    End Sub

    <Test, Order(10)>
    Public Sub SetBrightnessAction()
        ' 25 percent of 65535 is 16383.75, printed as 16384.
        StringAssert.IsMatch("brightness 16384 ", RunAction(4, "Light=" & KitchenId & "&Brightness=25&Transition=0", "Kitchen Lamp"))
    End Sub

    <Test, Order(11)>
    Public Sub SetWaveformAction()
        ' #0000FF is hue 240°, 240 × 65536 / 360 = 43690, with full saturation and brightness;
        ' Waveform 1 prints as sine, DutyCycle 0 as skew 0 and Transient 1 as transient.
        StringAssert.IsMatch("waveform sine to hue 43690 saturation 65535 brightness 65535 kelvin \d+ period 1000 ms cycles 3 skew 0 transient",
            RunAction(5, "Light=" & KitchenId & "&Color=%230000FF&Transient=1&Period=1000&Cycles=3&DutyCycle=0&Waveform=1", "Kitchen Lamp"))
    End Sub

    <Test, Order(13)>
    Public Sub TriggerIsListedBuiltPostedAndFormatted()
        StringAssert.Contains("trigger 1: Weather Alert (0 sub-triggers)", S.HomeSeer.Command("triggers"))
        S.HomeSeer.Command("triggerui 1 7")
        ' triggerui builds the trigger's form before it is posted; the post must come back
        ' configured with its description.
        Dim posted = S.HomeSeer.Command("triggerpost 1 7")
        StringAssert.Contains("configured=True", posted)
        StringAssert.Contains("A LIFX Weather Alert", posted)
    End Sub

    <Test, Order(14)>
    Public Sub MonitoringSwitchStopsAndStartsThePolls()
        Dim state = S.DeviceRef("UltraLighting3 State")
        ' Control value -2 switches monitoring off: the state device drops to 0 and
        ' Monitoring=False is saved.
        S.HomeSeer.Command(String.Format("control {0} -2", state))
        S.WaitForDevice(String.Format("ref={0} .* value=0 ", state))
        StringAssert.Contains("Monitoring=False", File.ReadAllText(S.IniFile))
        ' The one-second pause lets a poll already on its way arrive before the mark below is
        ' taken.
        Thread.Sleep(1000)
        Dim from = Lights.Count
        ' Longer than a light that is polled may stay silent: while nothing is asked, none is offline.
        Thread.Sleep(16000)
        StringAssert.DoesNotContain("<- ", Lights.Text(from))
        Dim hsFrom = S.HomeSeer.Count
        ' Value -1 switches monitoring back on, and Porch must be asked for its state within 10
        ' seconds.
        S.HomeSeer.Command(String.Format("control {0} -1", state))
        S.WaitForDevice(String.Format("ref={0} .* value=1 ", state))
        Lights.WaitFor("^Porch <- LightGet", from, 10)
        ' HomeSeer's answer comes after any log line that poll wrote.
        S.HomeSeer.Command("devices")
        ' Although no light was heard for over 16 seconds, resuming must not report any of them
        ' offline.
        StringAssert.DoesNotContain("is offline", S.HomeSeer.Text(hsFrom))
    End Sub

    <Test, Order(15)>
    Public Sub StoppedLightGoesOfflineAndComesBack()
        Lights.Kill()
        S.WaitForDevice(String.Format("ref={0} .* value=-1 ", Kitchen), 40)
        Lights = New Runner("LifxLight.exe", LightsArgs, S.Folder)
        ' Restarted with the same arguments, the light gets the same address back, and its device
        ' returns to 0.
        S.WaitForDevice(String.Format("ref={0} .* value=0 ", Kitchen), 30)
    End Sub

    <Test, Order(16)>
    Public Sub DeviceSyncGivesTheLightsNamesToTheirDevices()
        Lights.Kill()
        ' The same lights, except that Kitchen now calls itself Kitchen Light.
        Lights = New Runner("LifxLight.exe", """Kitchen Light,Downstairs,Home,29"" ""Porch,Outside,Home,10""", S.Folder)
        Lights.WaitFor("^Kitchen Light <- LightGet")
        ' The plug-in has just polled the renamed light; the second's pause gives it time to take
        ' in the new label.
        Thread.Sleep(1000)
        ' With DeviceSync off, the device keeps its old name.
        S.WaitForDevice(String.Format("ref={0} name=""Kitchen Lamp"" ", Kitchen))
        S.HomeSeer.Command("post UltraLighting3 id=selDeviceSync&selDeviceSync=True")
        ' Once DeviceSync is saved as True, the device takes the light's new name within 75
        ' seconds.
        S.WaitForDevice(String.Format("ref={0} name=""Kitchen Light"" ", Kitchen), 75)
    End Sub
End Class
