' Creates, updates and looks up the HomeSeer devices owned by the UltraLighting3 interface through
' the global hs object. InitPluginDevices drives CreatePluginDevice for the plug-in's state
' device, and GetHomeSeerDevice creates one dimmable device per light. Both find the device first
' by address with LocateDeviceByAddr, create it only when it is missing, and hang it as a child
' under a root device built by CreateRootDevice. Value-to-status and value-to-graphic pairs are
' cleared and rebuilt when a device is set up, and SaveEventsDevices persists each batch of
' changes. UpdateMiscDeviceSettings later walks all devices to reapply MISC flags, while
' SetDeviceValue and SetDeviceString push readings to devices found by address.
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.HttpUtility
Imports Scheduler
Imports HomeSeerAPI


Module hspi_devices

    ''' <summary>
    ''' Device code of the single plug-in device. InitPluginDevices passes it as a string and
    ''' CreatePluginDevice compares it against its own ToString(), so 1 becomes "1" on both sides.
    ''' </summary>
    Public DEV_INTERFACE As Byte = 1
    ''' <summary>
    ''' Module-private flag that is only read here. While it is True, CreatePluginDevice and
    ''' GetHomeSeerDevice attach each device to a root device and mark it as a child. It is declared
    ''' without a type, so it holds a boxed Boolean.
    ''' </summary>
    Dim bCreateRootDevice = True

    ''' <summary>
    ''' Walks every HomeSeer device and reapplies MISC flags to those whose interface is
    ''' "UltraLighting3". Roots become status-only with no status triggers, the state child loses
    ''' voice commands, and other children gain them. Passing False sets NO_LOG on each matching
    ''' device; passing True clears it.
    ''' </summary>
    Public Sub UpdateMiscDeviceSettings(bDeviceNoLog As Boolean)
        WriteMessage("Entered UpdateMiscDeviceSettings() function.")
        Try
            Dim dvEnumerator As Scheduler.Classes.clsDeviceEnumeration = hs.GetDeviceEnumerator()
            ' A Nothing enumerator ends the method quietly with no device touched.
            If dvEnumerator Is Nothing Then Exit Sub

            Do While Not dvEnumerator.Finished

                Dim dv As Scheduler.Classes.DeviceClass = dvEnumerator.GetNext()
                ' Skips empty entries from the enumerator without ending the loop.
                If dv Is Nothing Then Continue Do

                Dim dv_type As String = ""

                ' The interface is first compared to Nothing, so a device with no interface string
                ' is skipped before the string comparison.
                If dv.Interface(Nothing) Is Nothing = False Then
                    If dv.Interface(Nothing) = "UltraLighting3" Then

                        ' The type string separates the state device set by CreatePluginDevice
                        ' ("UltraLighting3 State") from the per-light devices.
                        dv_type = dv.Device_Type_String(hs)

                        ' Root devices only show a status, so they are kept out of status triggers
                        ' and control.
                        If dv.Relationship(hs) = Enums.eRelationship.Parent_Root Then
                            dv.MISC_Set(hs, Enums.dvMISC.NO_STATUS_TRIGGER)
                            dv.MISC_Set(hs, Enums.dvMISC.STATUS_ONLY)
                        ElseIf dv.Relationship(hs) = Enums.eRelationship.Child Then
                            If dv_type = "UltraLighting3 State" Then
                                dv.MISC_Clear(hs, Enums.dvMISC.NO_STATUS_TRIGGER)
                                dv.MISC_Clear(hs, Enums.dvMISC.STATUS_ONLY)
                                dv.MISC_Clear(hs, Enums.dvMISC.AUTO_VOICE_COMMAND)
                            Else
                                dv.MISC_Clear(hs, Enums.dvMISC.NO_STATUS_TRIGGER)
                                dv.MISC_Clear(hs, Enums.dvMISC.STATUS_ONLY)
                                dv.MISC_Set(hs, Enums.dvMISC.AUTO_VOICE_COMMAND)
                            End If

                        End If

                        If bDeviceNoLog = False Then
                            dv.MISC_Set(hs, Enums.dvMISC.NO_LOG)
                        Else
                            dv.MISC_Clear(hs, Enums.dvMISC.NO_LOG)
                        End If

                        ' Status_Support is cleared on every matching device, which is the same
                        ' value the creation methods set.
                        dv.Status_Support(hs) = False

                        ' Saves once per matching device inside the loop, so each device's flags
                        ' are persisted before the next device is handled.
                        hs.SaveEventsDevices()

                    End If
                End If

            Loop

        Catch ex As Exception
            ' Any exception stops the walk. Devices already saved keep their new flags.
            ProcessError(ex, "UpdateMiscDeviceSettings()")
        End Try

    End Sub

    ''' <summary>
    ''' Creates or refreshes each plug-in device code in the array, which here is only
    ''' DEV_INTERFACE. Returns "" on success. Otherwise it returns the first non-empty message from
    ''' CreatePluginDevice, or the exception text if the loop itself throws, so callers can treat
    ''' any non-empty result as failure.
    ''' </summary>
    Public Function InitPluginDevices() As String
        WriteMessage("Entered InitPluginDevices() function.")
        Try
            For Each intCode As Byte In {DEV_INTERFACE}
                Dim result = CreatePluginDevice("UltraLighting3", CStr(intCode))
                ' Stops at the first failure, so later codes are not attempted.
                If result.Length > 0 Then
                    Return result
                End If
            Next
            Return ""
        Catch e As Exception
            ProcessError(e, "InitPluginDevices()")
            Return e.ToString()
        End Try
    End Function

    ''' <summary>
    ''' Creates the state device for dev_code, or updates the device that already has the derived
    ''' address, and returns "" or an error message. Example: base_code "UltraLighting3" with
    ''' dev_code "1" gives the address "UltraLighting3-State". Any other dev_code throws, and the
    ''' Catch turns that into the generic failure message.
    ''' </summary>
    Public Function CreatePluginDevice(base_code As String, dev_code As String) As String
        Dim dv_ref As Integer = 0
        Dim dv_type As String = ""
        Dim dv_name As String = ""
        Dim dv_addr As String = ""
        Dim dvp_value_list As New ArrayList
        Dim dv_status_vsp As Boolean = False

        Try

            If dev_code = DEV_INTERFACE.ToString() Then
                ' HomeSeer device state.
                dv_type = "UltraLighting3 State"
                dv_name = "UltraLighting3 State"
                dv_addr = base_code + "-State"
            Else
                Throw New Exception($"Unable to create plug-in device for unsupported device name: {dev_code}")
            End If

            ' The address is the identity key, so a device already at this address is reused
            ' instead of a second one being created on every start.
            Dim dv = DirectCast(LocateDeviceByAddr(dv_addr), Scheduler.Classes.DeviceClass)
            Dim device_exists = Not (dv Is Nothing)

            If (device_exists) Then

                ' Device already defined within HS.

                dv_addr = dv.Address(hs)
                dv_ref = dv.Ref(hs)
                WriteMessage($"Updating existing HomeSeer {dv_type} device.")

            Else

                ' Device is undefined within HS.
                dv_ref = CInt(hs.NewDeviceRef(dv_type))

                ' A ref of 0 or less leaves dv as Nothing. The next property assignment then
                ' throws, and the Catch reports failure.
                If (dv_ref > 0) Then

                    dv = CType(hs.GetDeviceByRef(dv_ref), Scheduler.Classes.DeviceClass)

                End If

                WriteMessage($"Creating new HomeSeer {dv_type} device.")

            End If

            dv.Address(hs) = dv_addr
            dv.Interface(hs) = "UltraLighting3"
            dv.InterfaceInstance(hs) = hspi_instance.Instance

            ' Locations are only written on creation, so a location the user gave an existing
            ' device is left alone on later runs.
            If (device_exists = False) Then

                dv.Location(hs) = "UltraLighting3 Plugin"
                dv.Location2(hs) = "Plug-ins"

            End If

            ' UpdateMiscDeviceSettings relies on this exact type string to recognise the state
            ' device.
            dv.Device_Type_String(hs) = dv_name

            Dim dvt As New DeviceTypeInfo_m.DeviceTypeInfo
            dvt.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Plug_In
            dvt.Device_Type = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Plugin.Root

            dv.DeviceType_Set(hs) = dvt

            ' Associations are cleared before the root is linked, so repeated runs do not pile up
            ' links. The root receives this device's ref as its child, and this device gets the
            ' root's ref back only when that ref is positive.
            If (bCreateRootDevice = True) Then

                dv.AssociatedDevice_ClearAll(hs)

                Dim ivalue = CreateRootDevice("Plugin", "UltraLighting3", "UltraLighting3", "UltraLighting3", dv_ref)
                If ivalue > 0 Then
                    dv.AssociatedDevice_Add(hs, ivalue)
                End If

                dv.Relationship(hs) = Enums.eRelationship.Child

            End If

            ' Existing status and graphic pairs are dropped and saved before the rebuild, so the
            ' pairs added below are the complete set after every run.
            hs.DeviceVSP_ClearAll(dv_ref, True)
            hs.DeviceVGP_ClearAll(dv_ref, True)
            hs.SaveEventsDevices()

            dv.Last_Change(hs) = System.DateTime.Now

            ' Pairs: -2 and -1 are control values labelled Disable and Enable, 0 and 1 are status
            ' values shown as Disabled and Enabled, and -3 is a control with an empty label. Each
            ' value gets a matching single-value graphic from gImageDir.
            If dv_name = "UltraLighting3 State" Then

                dvp_value_list.Clear()
                dvp_value_list.Add(New hspi_device_pairs(-3, "", "state_disabled.png", ePairStatusControl.Control))
                dvp_value_list.Add(New hspi_device_pairs(-2, "Disable", "state_disabled.png", ePairStatusControl.Control))
                dvp_value_list.Add(New hspi_device_pairs(-1, "Enable", "state_enabled.png", ePairStatusControl.Control))
                dvp_value_list.Add(New hspi_device_pairs(0, "Disabled", "state_disabled.png", ePairStatusControl.Status))
                dvp_value_list.Add(New hspi_device_pairs(1, "Enabled", "state_enabled.png", ePairStatusControl.Status))
                For Each dvp As hspi_device_pairs In dvp_value_list
                    Dim vsp As New VSVGPairs.VSPair(dvp.Type)
                    vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
                    vsp.Value = dvp.Value
                    vsp.Status = dvp.Status
                    vsp.Render = Enums.CAPIControlType.Values
                    hs.DeviceVSP_AddPair(dv_ref, vsp)

                    Dim vgp As New VSVGPairs.VGPair
                    vgp.PairType = VSVGPairs.VSVGPairType.SingleValue
                    vgp.Set_Value = dvp.Value
                    vgp.Graphic = $"{hspi_plugin.gImageDir}{dvp.Image}"
                    hs.DeviceVGP_AddPair(dv_ref, vgp)
                Next
                ' Starts the device at 1 when gMonitoring is True and at 0 otherwise, so a
                ' refreshed device reflects the current monitoring state. The final argument here
                ' is False, whereas SetDeviceValue passes True.
                Dim init_value = CInt(IIf(hspi_plugin.gMonitoring, 1, 0))
                hs.SetDeviceValueByRef(dv_ref, init_value, False)

                dv_status_vsp = True

            End If

            ' Flags are reset to the child profile on every run: controllable, allowed to trigger
            ' events, and no voice command. SHOW_VALUES follows whether pairs were built. NO_LOG
            ' is only forced on a new device, so an existing device's logging setting is kept.
            dv.MISC_Clear(hs, Enums.dvMISC.STATUS_ONLY)
            dv.MISC_Clear(hs, Enums.dvMISC.NO_STATUS_TRIGGER)
            dv.MISC_Clear(hs, Enums.dvMISC.AUTO_VOICE_COMMAND)

            If (dv_status_vsp = True) Then dv.MISC_Set(hs, Enums.dvMISC.SHOW_VALUES)
            If (device_exists = False) Then dv.MISC_Set(hs, Enums.dvMISC.NO_LOG)

            dv.Status_Support(hs) = False

            hs.SaveEventsDevices()

            Return ""

        Catch ex As Exception
            ProcessError(ex, "CreatePluinDevice()")
            Return "Failed to create HomeSeer device due to error."
        End Try

    End Function

    ''' <summary>
    ''' Finds or creates a root device, adds dv_ref_child as one of its associated children, and
    ''' returns the root's ref. With dev_root_id "Plugin" the name is fixed to "Welcome Plugin" and
    ''' the address is dev_root_name plus "-Root", e.g. "UltraLighting3-Root". Any other id uses
    ''' dev_root_name and dev_root_addr as given. Errors are swallowed and the ref obtained so far
    ''' (0 if none) is returned, so callers link it only when it is greater than 0.
    ''' </summary>
    Public Function CreateRootDevice(dev_root_id As String, dev_root_name As String, dev_root_type As String, dev_root_addr As String, dv_ref_child As Integer) As Integer

        Dim dv_ref As Integer = 0
        Dim dv_name As String = ""
        Dim dv_type As String = ""
        Dim dv_addr As String = ""
        Dim dv_status_vsp As Boolean = False

        Try

            If dev_root_id = "Plugin" Then
                dv_name = "Welcome Plugin"
                dv_addr = $"{dev_root_name}-Root"
                dv_type = dev_root_type
            Else
                dv_name = dev_root_name
                dv_addr = dev_root_addr
                dv_type = dev_root_type
            End If

            Dim dv = DirectCast(LocateDeviceByAddr(dv_addr), Scheduler.Classes.DeviceClass)
            Dim device_exists = Not (dv Is Nothing)

            If (dv IsNot Nothing) Then

                ' Device already defined within HS.

                dv_addr = dv.Address(hs)
                dv_ref = dv.Ref(hs)
                WriteMessage($"Updating existing HomeSeer {dv_name} root device.")

            Else

                ' Device is undefined within HS.
                dv_ref = CInt(hs.NewDeviceRef(dv_name))

                If (dv_ref > 0) Then

                    dv = CType(hs.GetDeviceByRef(dv_ref), Scheduler.Classes.DeviceClass)

                End If

                WriteMessage($"Creating new HomeSeer {dv_name} root device.")

            End If

            dv.Address(hs) = dv_addr
            dv.Interface(hs) = "UltraLighting3"
            dv.InterfaceInstance(hs) = hspi_instance.Instance

            If (device_exists = False) Then

                dv.Location(hs) = "UltraLighting3 Plugin"
                ' Plug-in roots go under "Plug-ins"; other roots use their type as the second
                ' location. Both locations are set only on creation.
                dv.Location2(hs) = CStr(IIf(dev_root_id = "Plugin", "Plug-ins", dv_type))

            End If

            dv.Device_Type_String(hs) = dv_type

            Dim dvt As New DeviceTypeInfo_m.DeviceTypeInfo
            dvt.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Plug_In
            dvt.Device_Type = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Plugin.Root

            dv.DeviceType_Set(hs) = dvt

            ' Marking this device Parent_Root and adding the child ref forms the root's side of
            ' the link. The caller adds the reverse link and marks the child.
            dv.Relationship(hs) = Enums.eRelationship.Parent_Root
            dv.AssociatedDevice_Add(hs, dv_ref_child)

            Dim dvp_imageFile As String = "device_root.png"

            ' The root carries one status-only pair: value 0, shown as "Root" with
            ' device_root.png.
            Dim vsp As New VSVGPairs.VSPair(ePairStatusControl.Status)
            vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
            vsp.Value = 0
            vsp.Status = "Root"
            vsp.Render = Enums.CAPIControlType.Values
            hs.DeviceVSP_AddPair(dv_ref, vsp)

            Dim vgp As New VSVGPairs.VGPair
            vgp.PairType = VSVGPairs.VSVGPairType.SingleValue
            vgp.Set_Value = 0
            vgp.Graphic = $"{hspi_plugin.gImageDir}{dvp_imageFile}"
            hs.DeviceVGP_AddPair(dv_ref, vgp)

            ' The root is status-only and excluded from status triggers, which matches what
            ' UpdateMiscDeviceSettings enforces later.
            dv.MISC_Set(hs, Enums.dvMISC.STATUS_ONLY)
            dv.MISC_Set(hs, Enums.dvMISC.NO_STATUS_TRIGGER)
            dv.MISC_Clear(hs, Enums.dvMISC.AUTO_VOICE_COMMAND)

            If (dv_status_vsp = True) Then dv.MISC_Set(hs, Enums.dvMISC.SHOW_VALUES)
            If (device_exists = False) Then dv.MISC_Set(hs, Enums.dvMISC.NO_LOG)

            dv.Status_Support(hs) = False

            hs.SaveEventsDevices()

        Catch ex As Exception

        End Try

        Return dv_ref

    End Function

    ''' <summary>
    ''' Finds or creates the HomeSeer device for one light by dv_addr and returns its address. Every
    ''' call makes sure the device is a child of its root and, when dv_sync is True, copies dv_name
    ''' and both locations onto it. Only a newly created device gets its interface, type and pairs.
    ''' An existing device returns right after the root and sync steps, so its pairs are not rebuilt
    ''' here.
    ''' </summary>
    Public Function GetHomeSeerDevice(dv_root_name As String, dv_root_type As String, dv_root_addr As String,
                                      dv_name As String, dv_type As String, dv_product As Integer, dv_addr As String,
                                      dv_location1 As String, dv_location2 As String,
                                      dv_sync As Boolean) As String

        Dim dv_ref As Integer = 0
        Dim dvp_value_list As New ArrayList
        Dim dv_has_status As Boolean = False

        Try

            Dim dv = DirectCast(LocateDeviceByAddr(dv_addr), Scheduler.Classes.DeviceClass)
            Dim device_exists = Not (dv Is Nothing)

            If (device_exists) Then

                ' Device already defined within HS.

                dv_addr = dv.Address(hs)
                dv_ref = dv.Ref(hs)
                WriteMessage($"Updating existing HomeSeer {dv_name} device.")

            Else

                ' Device is undefined within HS.
                dv_ref = CInt(hs.NewDeviceRef(dv_name))

                If (dv_ref > 0) Then

                    dv = CType(hs.GetDeviceByRef(dv_ref), Scheduler.Classes.DeviceClass)

                End If

                WriteMessage($"Creating new HomeSeer {dv_name} device.")

            End If

            Dim vsp As VSVGPairs.VSPair
            Dim vgp As VSVGPairs.VGPair

            ' Check to verify that root feature has been created.

            If (dv.Relationship(hs) <> Enums.eRelationship.Child) Then

                ' The root step runs only for a device not yet marked Child, so later calls skip
                ' it. The root is looked up by dv_root_addr and receives this device's ref.
                If (bCreateRootDevice = True) Then

                    dv.AssociatedDevice_ClearAll(hs)

                    Dim ivalue = CreateRootDevice("", dv_root_name, dv_root_type, dv_root_addr, dv_ref)
                    If ivalue > 0 Then
                        dv.AssociatedDevice_Add(hs, ivalue)
                    End If

                    dv.Relationship(hs) = Enums.eRelationship.Child

                End If

                hs.SaveEventsDevices()

            End If

            ' Sync runs for new and existing devices, so the configuration overwrites a name or
            ' location changed in HomeSeer.
            If dv_sync = True Then
                ' Rename device to match configuration device name.
                dv.Name(hs) = dv_name
                dv.Location(hs) = dv_location1
                dv.Location2(hs) = dv_location2
                hs.SaveEventsDevices()
            End If

            ' An existing device returns here with the address read back from HomeSeer.
            If (device_exists) Then

                Return dv_addr

            Else
                dv.Last_Change(hs) = Date.Now
                dv.Address(hs) = dv_addr
                dv.Interface(hs) = "UltraLighting3"
                dv.InterfaceInstance(hs) = hspi_instance.Instance
                If (device_exists = False) Then
                    dv.Location(hs) = dv_location1
                    dv.Location2(hs) = dv_location2
                    dv.Last_Change(hs) = Date.Now
                End If
                dv.Device_Type_String(hs) = dv_type

                Dim dvt As New DeviceTypeInfo_m.DeviceTypeInfo
                dvt.Device_API = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceAPI.Plug_In
                dvt.Device_Type = DeviceTypeInfo_m.DeviceTypeInfo.eDeviceType_Plugin.Root
                dv.DeviceType_Set(hs) = dvt

                ' Pairs are cleared and saved before the build, so the pairs added below form the
                ' device's whole list.
                hs.DeviceVSP_ClearAll(dv_ref, True)
                hs.DeviceVGP_ClearAll(dv_ref, True)
                hs.SaveEventsDevices()

                ' The product id selects a branch through ColorSupported. Both branches add the
                ' same pairs in the same order.
                Dim is_color_supported = hspi_plugin.LIFXAPI.ColorSupported(dv_product)

                If is_color_supported = False Then

                    ' -1 is a status-only "Offline" value drawn with led_offline.png.
                    dvp_value_list.Clear()
                    dvp_value_list.Add(New hspi_device_pairs(-1, "Offline", "led_offline.png", ePairStatusControl.Status))
                    For Each dvp As hspi_device_pairs In dvp_value_list
                        vsp = New VSVGPairs.VSPair(dvp.Type)
                        vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
                        vsp.Value = dvp.Value
                        vsp.Status = dvp.Status
                        vsp.Render = Enums.CAPIControlType.Values
                        hs.DeviceVSP_AddPair(dv_ref, vsp)
                        vgp = New VSVGPairs.VGPair
                        vgp.PairType = VSVGPairs.VSVGPairType.SingleValue
                        vgp.Set_Value = dvp.Value
                        vgp.Graphic = $"{hspi_plugin.gImageDir}{dvp.Image}"
                        hs.DeviceVGP_AddPair(dv_ref, vgp)
                    Next

                    ' Value 0 is the Off button at row 1, column 1, and serves as both status and
                    ' control.
                    vsp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                    vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
                    vsp.Value = 0
                    vsp.Status = "Off"
                    vsp.ControlUse = ePairControlUse._Off
                    vsp.Render = Enums.CAPIControlType.Button
                    vsp.Render_Location.Row = 1
                    vsp.Render_Location.Column = 1
                    hs.DeviceVSP_AddPair(dv_ref, vsp)
                    vgp = New VSVGPairs.VGPair
                    vgp.PairType = VSVGPairs.VSVGPairType.SingleValue
                    vgp.Set_Value = 0
                    vgp.Graphic = $"{hspi_plugin.gImageDir}{"led_off.png"}"
                    hs.DeviceVGP_AddPair(dv_ref, vgp)

                    ' Values 1 to 99 form one range pair, drawn as a slider across row 2 and three
                    ' columns wide. A value of 40 shows as "Dim 40%".
                    vsp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                    vsp.PairType = VSVGPairs.VSVGPairType.Range
                    vsp.RangeStart = 1
                    vsp.RangeEnd = 99
                    vsp.ControlUse = ePairControlUse._Dim
                    vsp.RangeStatusPrefix = "Dim "
                    vsp.RangeStatusSuffix = "%"
                    vsp.Render = Enums.CAPIControlType.ValuesRangeSlider
                    vsp.Render_Location.Row = 2
                    vsp.Render_Location.Column = 1
                    vsp.Render_Location.ColumnSpan = 3
                    hs.DeviceVSP_AddPair(dv_ref, vsp)

                    ' Adds ten graphic ranges covering 1 to 99, all drawn with led_on.png. Level 0
                    ' gives 1–9, its start raised from 0 so that value 0 keeps led_off.png. Then
                    ' come 10–19, 20–29 and so on up to 90–99; after the 90 pass, level becomes
                    ' 100 and the loop ends.
                    Dim level As Double = 0
                    Do
                        Dim level_start = CInt(level)
                        If (level_start = 0) Then level_start = 1
                        vgp = New VSVGPairs.VGPair
                        vgp.PairType = VSVGPairs.VSVGPairType.Range
                        vgp.RangeStart = level_start
                        vgp.RangeEnd = level + 9
                        vgp.Graphic = $"{hspi_plugin.gImageDir}{"led_on.png"}"
                        hs.DeviceVGP_AddPair(dv_ref, vgp)
                        level = level + 10
                    Loop While (level <= 90)

                    ' 100 is the full On button and shares row 1, column 1 with Off.
                    vsp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                    vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
                    vsp.Value = 100
                    vsp.Status = "On"
                    vsp.ControlUse = ePairControlUse._On
                    vsp.Render = Enums.CAPIControlType.Button
                    vsp.Render_Location.Row = 1
                    vsp.Render_Location.Column = 1
                    hs.DeviceVSP_AddPair(dv_ref, vsp)
                    vgp = New VSVGPairs.VGPair
                    vgp.PairType = VSVGPairs.VSVGPairType.SingleValue
                    vgp.Set_Value = 100
                    vgp.Graphic = $"{hspi_plugin.gImageDir}{"led_on.png"}"
                    hs.DeviceVGP_AddPair(dv_ref, vgp)

                    ' 101 is a status-and-control value labelled "On Last Level" with no specific
                    ' ControlUse, drawn like On.
                    vsp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                    vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
                    vsp.Value = 101
                    vsp.Status = "On Last Level"
                    vsp.ControlUse = ePairControlUse.Not_Specified
                    vsp.Render = Enums.CAPIControlType.Button
                    vsp.Render_Location.Row = 1
                    vsp.Render_Location.Column = 1
                    hs.DeviceVSP_AddPair(dv_ref, vsp)
                    vgp = New VSVGPairs.VGPair
                    vgp.PairType = VSVGPairs.VSVGPairType.SingleValue
                    vgp.Set_Value = 101
                    vgp.Graphic = $"{hspi_plugin.gImageDir}{"led_on.png"}"
                    hs.DeviceVGP_AddPair(dv_ref, vgp)

                    dv_has_status = True

                Else

                    ' Same pair layout as the other branch: Offline at -1, Off at 0, a dim slider
                    ' for 1–99, On at 100 and On Last Level at 101.
                    dvp_value_list.Clear()
                    dvp_value_list.Add(New hspi_device_pairs(-1, "Offline", "led_offline.png", ePairStatusControl.Status))
                    For Each dvp As hspi_device_pairs In dvp_value_list
                        vsp = New VSVGPairs.VSPair(dvp.Type)
                        vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
                        vsp.Value = dvp.Value
                        vsp.Status = dvp.Status
                        vsp.Render = Enums.CAPIControlType.Values
                        hs.DeviceVSP_AddPair(dv_ref, vsp)
                        vgp = New VSVGPairs.VGPair
                        vgp.PairType = VSVGPairs.VSVGPairType.SingleValue
                        vgp.Set_Value = dvp.Value
                        vgp.Graphic = $"{hspi_plugin.gImageDir}{dvp.Image}"
                        hs.DeviceVGP_AddPair(dv_ref, vgp)
                    Next

                    vsp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                    vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
                    vsp.Value = 0
                    vsp.Status = "Off"
                    vsp.ControlUse = ePairControlUse._Off
                    vsp.Render = Enums.CAPIControlType.Button
                    vsp.Render_Location.Row = 1
                    vsp.Render_Location.Column = 1
                    hs.DeviceVSP_AddPair(dv_ref, vsp)
                    vgp = New VSVGPairs.VGPair
                    vgp.PairType = VSVGPairs.VSVGPairType.SingleValue
                    vgp.Set_Value = 0
                    vgp.Graphic = $"{hspi_plugin.gImageDir}{"led_off.png"}"
                    hs.DeviceVGP_AddPair(dv_ref, vgp)

                    vsp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                    vsp.PairType = VSVGPairs.VSVGPairType.Range
                    vsp.RangeStart = 1
                    vsp.RangeEnd = 99
                    vsp.RangeStatusPrefix = "Dim "
                    vsp.RangeStatusSuffix = "%"
                    vsp.ControlUse = ePairControlUse._Dim
                    vsp.Render = Enums.CAPIControlType.ValuesRangeSlider
                    vsp.Render_Location.Row = 2
                    vsp.Render_Location.Column = 1
                    vsp.Render_Location.ColumnSpan = 3
                    hs.DeviceVSP_AddPair(dv_ref, vsp)

                    ' Same ten graphic ranges, 1–9 through 90–99.
                    Dim level As Double = 0
                    Do
                        Dim level_start = CInt(level)
                        If (level_start = 0) Then level_start = 1
                        vgp = New VSVGPairs.VGPair
                        vgp.PairType = VSVGPairs.VSVGPairType.Range
                        vgp.RangeStart = level_start
                        vgp.RangeEnd = level + 9
                        vgp.Graphic = $"{hspi_plugin.gImageDir}{"led_on.png"}"
                        hs.DeviceVGP_AddPair(dv_ref, vgp)
                        level = level + 10
                    Loop While (level <= 90)

                    vsp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                    vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
                    vsp.Value = 100
                    vsp.Status = "On"
                    vsp.ControlUse = ePairControlUse._On
                    vsp.Render = Enums.CAPIControlType.Button
                    vsp.Render_Location.Row = 1
                    vsp.Render_Location.Column = 1
                    hs.DeviceVSP_AddPair(dv_ref, vsp)
                    vgp = New VSVGPairs.VGPair
                    vgp.PairType = VSVGPairs.VSVGPairType.SingleValue
                    vgp.Set_Value = 100
                    vgp.Graphic = $"{hspi_plugin.gImageDir}{"led_on.png"}"
                    hs.DeviceVGP_AddPair(dv_ref, vgp)

                    vsp = New VSVGPairs.VSPair(ePairStatusControl.Both)
                    vsp.PairType = VSVGPairs.VSVGPairType.SingleValue
                    vsp.Value = 101
                    vsp.Status = "On Last Level"
                    vsp.ControlUse = ePairControlUse.Not_Specified
                    vsp.Render = Enums.CAPIControlType.Button
                    vsp.Render_Location.Row = 1
                    vsp.Render_Location.Column = 1
                    hs.DeviceVSP_AddPair(dv_ref, vsp)
                    vgp = New VSVGPairs.VGPair
                    vgp.PairType = VSVGPairs.VSVGPairType.SingleValue
                    vgp.Set_Value = 101
                    vgp.Graphic = $"{hspi_plugin.gImageDir}{"led_on.png"}"
                    hs.DeviceVGP_AddPair(dv_ref, vgp)

                    dv_has_status = True

                End If

                ' Light devices are controllable, can trigger events and get voice commands, which
                ' UpdateMiscDeviceSettings keeps for non-state children. NO_LOG is applied only on
                ' creation.
                dv.MISC_Clear(hs, Enums.dvMISC.STATUS_ONLY)
                dv.MISC_Clear(hs, Enums.dvMISC.NO_STATUS_TRIGGER)
                dv.MISC_Set(hs, Enums.dvMISC.AUTO_VOICE_COMMAND)

                If (dv_has_status = True) Then dv.MISC_Set(hs, Enums.dvMISC.SHOW_VALUES)
                If (device_exists = False) Then dv.MISC_Set(hs, Enums.dvMISC.NO_LOG)

                dv.Status_Support(hs) = False

                hs.SaveEventsDevices()

            End If

        Catch ex As Exception

            ' After an error the address is still returned: either the one read from the existing
            ' device or the dv_addr passed in.
            ProcessError(ex, "GetHomeSeerDevice()")

        End Try

        Return dv_addr

    End Function

    ''' <summary>
    ''' Returns Address unchanged when the lookup gives a ref above 0. Returns "" when it does not,
    ''' or when the lookup throws.
    ''' </summary>
    Public Function GetDeviceAddress(Address As String) As String
        Try
            If hs.DeviceExistsAddress(Address, False) > 0 Then Return Address

            Return ""

        Catch ex As Exception
            ProcessError(ex, "GetDevCode")
            GetDeviceAddress = ""
        End Try

    End Function

    ''' <summary>
    ''' Looks a device up by code through GetDeviceRef and returns the device object, or Nothing
    ''' when none is found or an error occurs. The return type is undeclared, so callers get an
    ''' Object and must cast it.
    ''' </summary>
    Public Function LocateDeviceByCode(ByVal srDeviceCode As String)

        Dim dvRef As Long = 0

        Try

            dvRef = hs.GetDeviceRef(srDeviceCode)

            Dim foundDevice = hs.GetDeviceByRef(CInt(dvRef))

            If Not (foundDevice Is Nothing) Then Return foundDevice

        Catch ex As Exception

            ProcessError(ex, "LocateDeviceByCode")

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Address lookup behind every find-or-create method here: DeviceExistsAddress yields the ref,
    ''' and the device is then fetched by that ref. Returns Nothing when nothing is found or an
    ''' error occurs. Callers DirectCast the Object result to DeviceClass and treat Nothing as
    ''' "create a new device".
    ''' </summary>
    Public Function LocateDeviceByAddr(ByVal strDeviceAddr As String)

        Dim dvRef As Long = 0

        Try

            ' The ref is held in a Long and narrowed with CInt for GetDeviceByRef.
            dvRef = hs.DeviceExistsAddress(strDeviceAddr, False)

            Dim foundDevice = hs.GetDeviceByRef(CInt(dvRef))

            If Not (foundDevice Is Nothing) Then Return foundDevice

        Catch ex As Exception

            ProcessError(ex, "LocateDeviceByAddr")

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Writes a numeric value to the device at dv_addr only when it differs from the current value,
    ''' so repeated identical readings cause no call. Example: with a current value of 50, a new
    ''' "50" does nothing and "75" sets 75. Non-numeric strings are ignored, and an address reported
    ''' as -1 only logs a message.
    ''' </summary>
    Public Sub SetDeviceValue(dv_addr As String, dv_value As String)
        Const METHOD_NAME As String = "SetDeviceValue()"

        Try
            Dim dv_ref = hs.DeviceExistsAddress(dv_addr, False)
            If (dv_ref = -1) Then
                WriteMessage($"Device address {dv_addr} cannot be found.")
                Return
            End If

            If (IsNumeric(dv_value) = True) Then
                ' Both values are compared as Double, so "50" and "50.0" count as the same value.
                Dim dv_value_current As Double = Double.Parse(hs.DeviceValueEx(dv_ref))
                Dim dv_value_new As Double = Double.Parse(dv_value)

                If (dv_value_current <> dv_value_new) Then
                    hs.SetDeviceValueByRef(dv_ref, dv_value_new, True)
                End If
            End If

        Catch ex As Exception
            ProcessError(ex, METHOD_NAME)
        End Try
    End Sub

    ''' <summary>
    ''' Sets the string of the device at dv_addr after logging the address and string. An address
    ''' reported as -1 is logged as a warning and nothing is written.
    ''' </summary>
    Public Sub SetDeviceString(dv_addr As String, dv_string As String)
        Const METHOD_NAME As String = "SetDeviceString()"

        Try
            WriteMessage($"{dv_addr}->{dv_string}")

            Dim dv_ref As Integer = hs.DeviceExistsAddress(dv_addr, False)
            Dim dv_valid As Boolean = (dv_ref <> -1)

            WriteMessage($"Device address {dv_addr} was found.")

            If (dv_valid = False) Then
                WriteMessage($"Device address {dv_addr} cannot be found.", MessageType.Warning)
                Return
            End If

            hs.SetDeviceString(dv_ref, dv_string, True)

        Catch ex As Exception
            ProcessError(ex, METHOD_NAME)
        End Try

    End Sub

    ''' <summary>
    ''' Returns a unit suffix for a device type; only "Temperature" yields one. The unit comes from
    ''' the UnitType option in gINIFile: "1" means Celsius, and anything else, including the default
    ''' "0", means Fahrenheit. Keys ending in "rate" get "/h" appended, e.g. "heat_rate" gives "
    ''' °F/h" with the default setting. Other types, or any error, return an empty string.
    ''' </summary>
    Public Function GetDeviceSuffix(deviceKey As String, deviceType As String) As String
        Dim returnValue As String = String.Empty
        Try
            Dim unitType As String = hs.GetINISetting("Options", "UnitType", "0", gINIFile)
            Select Case deviceType
                Case "Temperature"
                    returnValue = $" °{IIf(unitType = "1", "C", "F")}"
                    ' EndsWith is case-sensitive here, so a key ending in "Rate" gets no "/h".
                    If deviceKey.EndsWith("rate") Then
                        returnValue = returnValue & "/h"
                    End If
            End Select
        Catch

        End Try
        Return returnValue
    End Function


End Module
