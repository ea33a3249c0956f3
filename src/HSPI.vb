Imports System.Text
Imports System.Web
Imports System.Threading
Imports System.Reflection
Imports System.Data.SQLite

Imports HomeSeerAPI
Imports Scheduler
Imports System.Text.RegularExpressions
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Client
Imports System.Web.Script.Serialization
Imports HSCF.Communication.Scs.Communication.EndPoints
Imports HSCF.Communication.ScsServices.Service
Imports HSCF.Communication.Scs.Communication.Messages
Imports hspi_ultralighting3.hspi_plugin

''' <summary>
''' Each member below is a HomeSeer plugin interface callback. Nearly all real work is handed off to
''' the hspi_plugin, hspi_devices, hspi_logging and Database modules, and to the shared gLIFXLights
''' list that the background threads and these callbacks both read.
''' </summary>
Public Class HSPI
    Inherits ScsService
    Implements IPlugInAPI

    Dim WebConfigPage As hspi_webconfig '   web server page handler
    Dim WebPage As Object               '   web page object

    Public Shadows ReadOnly Property Name() As String Implements IPlugInAPI.Name
        Get
            Return "UltraLighting3"
        End Get
    End Property
    ''' <summary>
    ''' Reports the CA_IO capability, which HomeSeer uses to route device control requests to
    ''' SetIOMulti.
    ''' </summary>
    Public Function Capabilities() As Integer Implements IPlugInAPI.Capabilities
        Return HomeSeerAPI.Enums.eCapabilities.CA_IO
    End Function
    Public Function AccessLevel() As Integer Implements IPlugInAPI.AccessLevel
        Return 2
    End Function
    Public OurInstanceFriendlyName As String = "" 'this is set by homeseer when you provide the friendly name on plugin config menu

    Public Function InstanceFriendlyName() As String Implements IPlugInAPI.InstanceFriendlyName
        'HomeSeer calls this when the system/webpage needs a string to display on webpage as the name/friendly name of the specific instance of the plugin, not the plugin type
        'this is typically called after PI_IF_X.initio has been called
        hspi_logging.WriteMessage("Entered InstanceFriendlyName() function.", MessageType.Debug)
        ' Returns the instance string captured for this plugin; with SupportsMultipleInstances
        ' returning False it stays at its initial value unless another caller assigns it.
        Return instance
    End Function
    Public instance As String = "" 'must store this in a global variable on initialization, HS expects to get it back from us, and it is passed in ShutdownIO
    Public Function SupportsMultipleInstances() As Boolean Implements IPlugInAPI.SupportsMultipleInstances
        'return false if you support only a single instance (single module of your plugin active).
        'homeseer will never call InitIO if return false here
        Return False
    End Function
    Public Function SupportsMultipleInstancesSingleEXE() As Boolean Implements IPlugInAPI.SupportsMultipleInstancesSingleEXE
        'return true only if you support multiple instances as well as running multiple instances in a single instance of the EXE
        'return false if you want your plugin to run in its own instance of the exe (ie: Mono for linux)
        'homeseer will never call InitIO if this and SuportsMutipleInstnaces both return true here
        Return False
    End Function

    Public Function SupportsAddDevice() As Boolean Implements IPlugInAPI.SupportsAddDevice
        'indicates to HomeSeer if plugin supports adding a device
        'used with Boolean IPlugInAPI.SupportsConfigDeviceAll() to access the user interface
        'In the AddDevice page the user will be presented with options to add another hs device
        Return False
    End Function
    Public ReadOnly Property HSCOMPort As Boolean Implements IPlugInAPI.HSCOMPort
        'this plugin doesn't utilize the hs com port, so return false
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Handles device control requests from HomeSeer one item at a time. The device's type string
    ''' decides the path: the plugin's own state device toggles monitoring, and any type that
    ''' resolves to a known product id is turned into queued light commands. Each item has its own
    ''' Try, so a failure on one item is logged and the rest of the batch is still processed.
    ''' </summary>
    Public Sub SetIOMulti(ByVal colSend As System.Collections.Generic.List(Of HomeSeerAPI.CAPI.CAPIControl)) Implements IPlugInAPI.SetIOMulti
        ' Compared against each product's colour support to pick one of the two command branches
        ' below; because it is fixed at True, colour-capable products take the first branch and
        ' the others take the second.
        Dim bAttemptToCreateLifxLightsFromHS As Boolean = True
        hspi_logging.WriteMessage(String.Format("Entered {0} {1}", "SetIOMulti", "Subroutine"), MessageType.Debug)
        For Each CI As CAPI.CAPIControl In colSend
            'iterate all commands in the list of commands sent here, looking for ones that this plugin should handle
            If CI Is Nothing Then Continue For
            hspi_logging.WriteMessage(String.Format("SetIOMulti set value: {0}, type {1}, ref:{2}", CI.ControlValue.ToString, CI.ControlType.ToString, CI.Ref.ToString), hspi_logging.MessageType.Debug)
            Try
                ' A reference that no longer resolves to a device is skipped quietly instead of
                ' raising an error.
                Dim hs_dev As Scheduler.Classes.DeviceClass = hspi_main.hs.GetDeviceByRef(CI.Ref)
                If hs_dev Is Nothing Then Continue For
                ' The device type string is what separates the plugin's state device from light
                ' devices, and it is also the key used to look up the product id.
                Dim hs_dev_type As String = hs_dev.get_Device_Type_String(hspi_main.hs)
                ' The device address must equal a light's id in gLIFXLights; this is the only link
                ' between a HomeSeer device and a discovered light.
                Dim hs_dev_address As String = hs_dev.get_Address(hspi_main.hs)

                If hs_dev_type = "UltraLighting3 State" Then
                    ' Only -1 (enable) and -2 (disable) have a meaning here; any other control
                    ' value sent to the state device falls through without effect.
                    Select Case CType(CI.ControlValue, Integer)
                        Case -1
                            hspi_plugin.gMonitoring = True
                            ' The monitoring flag is saved to the INI file at once so it survives
                            ' a restart; InitIO reads the same key back.
                            hspi_main.hs.SaveINISetting("Options", "Monitoring", hspi_plugin.gMonitoring.ToString(), hspi_plugin.gINIFile)
                            ' Writes 1 or 0 back to the device so its displayed value matches the
                            ' flag just set, here 1 after enabling.
                            Dim hs_value As Integer = IIf(hspi_plugin.gMonitoring, 1, 0)
                            hspi_main.hs.SetDeviceValueByRef(CI.Ref, hs_value, True)
                            hspi_logging.WriteMessage("UltraLighting3 checking is enabled.", hspi_logging.MessageType.Informational)
                        Case -2
                            hspi_plugin.gMonitoring = False
                            hspi_main.hs.SaveINISetting("Options", "Monitoring", hspi_plugin.gMonitoring.ToString(), hspi_plugin.gINIFile)
                            Dim hs_value As Integer = IIf(hspi_plugin.gMonitoring, 1, 0)
                            hspi_main.hs.SetDeviceValueByRef(CI.Ref, hs_value, True)
                            hspi_logging.WriteMessage("UltraLighting3 checking is disabled.", hspi_logging.MessageType.Informational)
                    End Select
                Else
                    ' A result of 0 or lower means the type string matches no known product, and
                    ' the request is logged as unsupported further down.
                    Dim iPID As Integer = hspi_plugin.LIFXAPI.GetProductPid(hs_dev_type)
                    If iPID > 0 Then
                        Dim bColorSupported As Boolean = hspi_plugin.LIFXAPI.ColorSupported(iPID)
                        If bColorSupported = bAttemptToCreateLifxLightsFromHS Then
                            Dim iControlValue As Integer = CType(CI.ControlValue, Integer)
                            ' Lookup is by exact string equality between the light id and the
                            ' device address. A light that has not been discovered yet (no match)
                            ' makes the command be dropped without a log entry.
                            Dim LifxLightFound = hspi_plugin.gLIFXLights.Find(Function(t) t.id = hs_dev_address)
                            If LifxLightFound IsNot Nothing Then
                                ' 0 is off, 1 to 99 is a brightness percentage, 100 is full
                                ' brightness plus power on, and 101 is power on at the current
                                ' colour. Values outside 0 to 101 do nothing.
                                Select Case CI.ControlValue
                                    Case 0
                                        ' Commands are only queued on the light here; sending them
                                        ' is done elsewhere, presumably by the command thread
                                        ' started in InitIO.
                                        LifxLightFound.AddCommand(New hspi_lifx_command(hspi_lifx_api.LIFXMessageTypesType.StateLights, LifxLightFound.id, LIFXPowerStates.PowerOff))
                                    Case 1 To 99
                                        ' Keeps the light's current hue, saturation and kelvin so
                                        ' that only brightness changes. The percentage is scaled
                                        ' to the 0 to 65535 range and rounded to the nearest
                                        ' value, so 50 gives 32767.5, which rounds to 32768, and 1
                                        ' gives 655.
                                        LifxLightFound.AddCommand(New hspi_lifx_command(hspi_lifx_api.LIFXMessageTypesType.StateColor,
                                                    LifxLightFound.id, 65535, 0, LifxLightFound.ColorHue, LifxLightFound.ColorSaturation, _
                                                    CType(iControlValue / 100 * 65535, UShort), LifxLightFound.ColorKelvin, 0))
                                        ' Power-on is queued after the colour command, and only if
                                        ' the light is currently off. That way the light comes up
                                        ' at the new brightness and no redundant power command is
                                        ' sent to a light that is already on.
                                        If LifxLightFound.PowerLevel = LIFXPowerStates.PowerOff Then LifxLightFound.AddCommand(New hspi_lifx_command(hspi_lifx_api.LIFXMessageTypesType.StateLights, LifxLightFound.id, LIFXPowerStates.PowerOn))
                                    Case 100 'set to white
                                        ' Same as the 1 to 99 case, but with brightness fixed at
                                        ' the top of the scale, 65535.
                                        LifxLightFound.AddCommand(New hspi_lifx_command(hspi_lifx_api.LIFXMessageTypesType.StateColor, _
                                                                                        LifxLightFound.id, 65535, 0, LifxLightFound.ColorHue, LifxLightFound.ColorSaturation, _
                                                                                        65535, LifxLightFound.ColorKelvin, 0))
                                        ' Unlike the 1 to 99 case, power-on is queued every time,
                                        ' whatever the light's current power state.
                                        LifxLightFound.AddCommand(New hspi_lifx_command(hspi_lifx_api.LIFXMessageTypesType.StateLights, LifxLightFound.id, LIFXPowerStates.PowerOn))
                                    Case 101 'on
                                        ' Power-on alone leaves the colour and brightness the
                                        ' light last had.
                                        LifxLightFound.AddCommand(New hspi_lifx_command(hspi_lifx_api.LIFXMessageTypesType.StateLights, LifxLightFound.id, LIFXPowerStates.PowerOn))
                                End Select
                            End If
                        Else
                            Dim iControlValue As Integer = CType(CI.ControlValue, Integer)
                            Dim LifxLightFound = hspi_plugin.gLIFXLights.Find(Function(t) t.id = hs_dev_address)
                            If LifxLightFound IsNot Nothing Then
                                ' Uses the same control value mapping as the branch above: 0 off,
                                ' 1 to 99 brightness percent, 100 full brightness and on, 101 on.
                                Select Case CI.ControlValue
                                    Case 0
                                        LifxLightFound.AddCommand(New hspi_lifx_command(hspi_lifx_api.LIFXMessageTypesType.StateLights, LifxLightFound.id, LIFXPowerStates.PowerOff))
                                    Case 1 To 99
                                        LifxLightFound.AddCommand(New hspi_lifx_command(hspi_lifx_api.LIFXMessageTypesType.StateColor, _
                                                    LifxLightFound.id, 65535, 0, LifxLightFound.ColorHue, LifxLightFound.ColorSaturation,
                                                    CType(iControlValue / 100 * 65535, UShort), LifxLightFound.ColorKelvin, 0))
                                        If LifxLightFound.PowerLevel = LIFXPowerStates.PowerOff Then LifxLightFound.AddCommand(New hspi_lifx_command(hspi_lifx_api.LIFXMessageTypesType.StateLights, LifxLightFound.id, LIFXPowerStates.PowerOn))
                                    Case 100 'set to white
                                        LifxLightFound.AddCommand(New hspi_lifx_command(hspi_lifx_api.LIFXMessageTypesType.StateColor, _
                                                    LifxLightFound.id, 65535, 0, LifxLightFound.ColorHue, LifxLightFound.ColorSaturation,
                                                    65535, LifxLightFound.ColorKelvin, 0))
                                        LifxLightFound.AddCommand(New hspi_lifx_command(hspi_lifx_api.LIFXMessageTypesType.StateLights, LifxLightFound.id, LIFXPowerStates.PowerOn))
                                    Case 101 'on
                                        LifxLightFound.AddCommand(New hspi_lifx_command(hspi_lifx_api.LIFXMessageTypesType.StateLights, LifxLightFound.id, LIFXPowerStates.PowerOn))
                                End Select
                            End If
                        End If
                    Else
                        ' Reached only when the device type resolves to no product id, so devices
                        ' whose type string is neither the state device nor a known product are
                        ' logged and skipped.
                        hspi_logging.WriteMessage(String.Format("Received unsupported SetIOMulti action For {0}", hs_dev_type), MessageType.Warning)
                    End If
                End If

            Catch ex As Exception
                ' Logging here and continuing means one bad device reference or command cannot
                ' abort the rest of colSend.
                hspi_logging.ProcessError(ex, "SetIOMulti")
            End Try
        Next
    End Sub
    Public Function InterfaceStatus() As HomeSeerAPI.IPlugInAPI.strInterfaceStatus Implements HomeSeerAPI.IPlugInAPI.InterfaceStatus
        'if we have issues or the status of the hspi is not OK then homeseer will call this to check the health of the plugin
        Dim InterfaceStatusData As New HomeSeerAPI.IPlugInAPI.strInterfaceStatus
        ' Always reports OK; no health check is done.
        InterfaceStatusData.intStatus = HomeSeerAPI.IPlugInAPI.enumInterfaceStatus.OK
        Return InterfaceStatusData
    End Function
    ''' <summary>
    ''' Startup sequence: load settings from the INI file, load and normalise the product catalogue,
    ''' create plugin devices, open the database, start the worker threads if the database opened,
    ''' then register the web pages. It returns an empty string on success; on any exception it
    ''' returns the exception message and leaves gHSInitialized False, which is how HomeSeer sees a
    ''' failed start.
    ''' </summary>
    Public Function InitIO(ByVal port As String) As String Implements IPlugInAPI.InitIO
        Dim retAs As String = ""
        Try
            ' The HomeSeer version, licence state and uptime are written to the log before
            ' anything else, so they are on record even if a later step fails.
            hspi_logging.WriteToDisk("HomeSeerV", hspi_main.hs.Version(), False)
            hspi_logging.WriteToDisk("HomeSeerL", CStr(hspi_main.hs.IsLicensed()), True)
            hspi_logging.WriteToDisk("HomeSeerU", hspi_main.hs.SystemUpTime(), True)
            hspi_logging.WriteMessage("Entered InitIO() Function.", MessageType.Debug)
            hspi_logging.WriteMessage(String.Format("{0} version {1} initializing...", Name, Version), hspi_logging.MessageType.Informational)

            'GetSettingFromIniFile() hard-coded defaults are used until database connection is established
            hspi_logging.gLogLevel = Integer.Parse(hspi_main.hs.GetINISetting("Options", "LogLevel", CStr(6), hspi_plugin.gINIFile))
            hspi_plugin.gMonitoring = CBool(hspi_main.hs.GetINISetting("Options", "Monitoring", CStr(True), hspi_plugin.gINIFile))
            ' The current value of gCommandMaxAttempts is used as the INI default, so a missing
            ' key keeps the compiled-in value. Byte.Parse throws on values outside 0 to 255, which
            ' ends initialization.
            hspi_plugin.gCommandMaxAttempts = Byte.Parse(hspi_main.hs.GetINISetting("Options", "CommandMaxAttempts", hspi_plugin.gCommandMaxAttempts, hspi_plugin.gINIFile))
            ' Same pattern as the previous line: the compiled-in timeout is the fallback, and an
            ' unparsable INI value aborts InitIO.
            hspi_plugin.gCommandTimeout = Single.Parse(hspi_main.hs.GetINISetting("Options", "CommandTimeout", hspi_plugin.gCommandTimeout, hspi_plugin.gINIFile))
            hspi_plugin.gAPIConsumerKey = hspi_main.hs.GetINISetting("API", "ConsumerKey", , hspi_plugin.gINIFile)
            hspi_plugin.gAPISecretKey = hspi_main.hs.GetINISetting("API", "SecretKey", , hspi_plugin.gINIFile)
            hspi_plugin.gDeviceImage = CBool(hspi_main.hs.GetINISetting("Options", "DeviceImage", CStr(hspi_plugin.gDeviceImage), hspi_plugin.gINIFile))
            hspi_plugin.gDeviceSync = CBool(hspi_main.hs.GetINISetting("Options", "DeviceSync", CStr(hspi_plugin.gDeviceSync), hspi_plugin.gINIFile))
            ' The discovery address likewise falls back to its current in-memory value when the
            ' INI key is absent.
            hspi_plugin.gDiscoveryAddress = hspi_main.hs.GetINISetting("Options", "DiscoveryAddress", hspi_plugin.gDiscoveryAddress, hspi_plugin.gINIFile)

            ' initialize the plugin device array.
            ' We have to wait until this point so that hs is initialized.
            hspi_plugin.LIFXAPI = New hspi_lifx_api
            ' The path is built with backslashes and passed through FixPath, and the folder name
            ' uses the lower-cased plugin Name.
            Dim LIFXProductsURI As String = hspi_utils.FixPath(String.Format("{0}\Data\{1}\LIFX-Products.json", hspi_main.hs.GetAppPath, Name.ToLower))
            hspi_plugin.gLIFXProducts = CType(hspi_plugin.LIFXAPI.GetLIFXProducts(LIFXProductsURI), hspi_lifx_api.LIFXProducts)
            ' Fewer than 20 products is treated as a failed load, and initialization stops with
            ' the path in the error message returned to HomeSeer.
            If (hspi_plugin.gLIFXProducts.products.Count < 20) Then Throw New Exception(String.Format("The LIFX Product list could not be loaded from {0}.  Unable to continue.", LIFXProductsURI))
            'some LIFX products do not specify a vendor in the LIFX json file, fix names so that they all lead with LIFX (for child device labeling)
            For Each lp As hspi_lifx_api.Product In hspi_plugin.gLIFXProducts.products
                ' A product name without the prefix gets it prepended, so every name begins the
                ' same way when used to label child devices.
                If Not lp.name.StartsWith("LIFX") Then
                    lp.name = String.Format("{0} {1}", "LIFX", lp.name).Replace("LIFX+", "LIFX +")
                End If
                ' Runs for every product, not only the renamed ones, so a name that already began
                ' with the prefix but contained the joined "+" form is also split to "LIFX +".
                lp.name = lp.name.Replace("LIFX+", "LIFX +")
            Next
            ' Must come after the product list is loaded and before the database step; the device
            ' setup can rely on gLIFXProducts being filled and normalised.
            hspi_devices.InitPluginDevices()

            ' The result is kept in Database.bDBInitialized, and everything inside the following
            ' If depends on it. If it is False, no worker threads are started, yet the web pages
            ' are still registered and InitIO still reports success.
            Database.bDBInitialized = InitializeMainDatabase()
            'settings are now going to come from the database
            If bDBInitialized Then

                Dim RunningVersionHasChanged As Boolean = False
                ' The running version is compared with the one stored in the database, and the new
                ' version is saved once it differs, so the maintenance message appears only on the
                ' first start after an update.
                If GetSetting("Settings", "Version", "") <> Version() Then RunningVersionHasChanged = True
                If RunningVersionHasChanged Then
                    hspi_logging.WriteMessage("Running version has changed, performing maintenance ...", MessageType.Informational)
                    SaveSetting("Settings", "Version", Version())
                End If

                'start the various threads used by this plugin
                LIFXReceiveThread = New Threading.Thread(AddressOf LIFXReceiveQueue)
                LIFXReceiveThread.Name = "LIFXReceiveThread"
                LIFXReceiveThread.Start()
                hspi_logging.WriteMessage(String.Format("{0} Thread Started", LIFXReceiveThread.Name), MessageType.Debug)

                LIFXCommandThread = New Threading.Thread(AddressOf LIFXCommandQueue)
                LIFXCommandThread.Name = "LIFXCommandThread"
                LIFXCommandThread.Start()
                hspi_logging.WriteMessage(String.Format("{0} Thread Started", LIFXCommandThread.Name), MessageType.Debug)

                LIFXDeviceThread = New Threading.Thread(AddressOf LIFXDeviceQueue)
                LIFXDeviceThread.Name = "LIFXDeviceThread"
                LIFXDeviceThread.Start()
                hspi_logging.WriteMessage(String.Format("{0} Thread Started", LIFXDeviceThread.Name), MessageType.Debug)

            End If

            ' Force a Web Page
            WebConfigPage = New hspi_webconfig(Me.Name)
            ' The page handler keeps a reference back to this instance so it can call members such
            ' as GetSetting and QueryDatabase.
            WebConfigPage.hspiref = Me      ' set reference to this plugin instance for access


            ' Register Web Config Page
            hspi_utils.RegisterWebPage(WebConfigPage.PageName, Me.Name, "UltraLighting3 HSPI", instance)

            ' Register Help Page
            hspi_utils.RegisterHelpPage("/hspi_ultralighting3/UltraLighting3_HSPI_Users_Guide.pdf", "UltraLighting3 Help File", Name, "")

            hspi_logging.WriteMessage(String.Concat(Name, " version ", Version, " initialization complete."), MessageType.Informational)
            ' Set only after every step above succeeded; other modules can read this flag to tell
            ' whether startup completed.
            hspi_plugin.gHSInitialized = True

        Catch ex As Exception
            hspi_logging.ProcessError(ex, "InitIO")
            hspi_plugin.gHSInitialized = False
            ' Returning a non-empty string is how the failure is reported back to HomeSeer.
            retAs = ex.Message
        End Try
        Return retAs
    End Function
    ''' <summary>
    ''' Stops the worker threads, releases the network client and every light while holding
    ''' gLIFXLightsLock, then saves HomeSeer devices. gHSInitialized is cleared in Finally, so it
    ''' ends up False even when shutdown throws.
    ''' </summary>
    Public Sub ShutdownIO() Implements IPlugInAPI.ShutdownIO
        Try
            hspi_logging.WriteMessage("Entered ShutdownIO() subroutine.", MessageType.Debug)
            ' Holding the lock while aborting threads and emptying the list keeps any other code
            ' that takes gLIFXLightsLock from seeing a half-cleared list.
            SyncLock (gLIFXLightsLock)
                ' The null-conditional test covers threads that were never created, as happens
                ' when the database failed to initialize in InitIO; a Nothing result counts as
                ' False.
                If LIFXDeviceThread?.IsAlive Then LIFXDeviceThread.Abort()
                If LIFXCommandThread?.IsAlive Then LIFXCommandThread.Abort()
                If LIFXReceiveThread?.IsAlive Then LIFXReceiveThread.Abort()
                ' The UDP client is closed after the threads are aborted, so the receive thread is
                ' stopped before its client goes away.
                CloseUDPClient()
                For Each light In gLIFXLights
                    ' Each light gets its own ShutdownIO call before it is removed from the list.
                    light.ShutdownIO()
                Next
                ' Removing from the end keeps the remaining indexes valid while the list shrinks.
                For i As Integer = gLIFXLights.Count - 1 To 0 Step -1
                    gLIFXLights.RemoveAt(i)
                Next
            End SyncLock
            ' Has its own Try so that a failed device save is logged and does not skip setting
            ' bShutDown below.
            Try
                hspi_main.hs.SaveEventsDevices()
            Catch ex As Exception
                hspi_logging.WriteMessage("Could Not save devices", hspi_logging.MessageType.Error)
            End Try
            ' Only an empty instance sets the process-wide shutdown flag in hspi_main.
            If instance = "" Then hspi_main.bShutDown = True
        Catch ex As Exception
            hspi_logging.ProcessError(ex, "ShutdownIO")
        Finally
            hspi_plugin.gHSInitialized = False
        End Try
    End Sub
    ''' <summary>
    ''' Lets other plugins call any public instance method of this class by name through reflection,
    ''' passing parms as the arguments.
    ''' </summary>
    Public Function PluginFunction(ByVal proc As String, ByVal parms As Object()) As Object Implements IPlugInAPI.PluginFunction
        'called from another homeseer plugin to request some action.
        Try
            ' GetMethod(String) finds only public methods. A name with several overloads throws
            ' AmbiguousMatchException, which the Catch turns into a Nothing result.
            Dim CI As MethodInfo = Me.GetType.GetMethod(proc)
            If CI Is Nothing Then
                hspi_logging.WriteMessage(String.Format("Method {0} does Not exist In {1}.", proc, Name), MessageType.Error)
                Return Nothing
            End If

            ' Argument count and types must match the target method; a mismatch throws, is logged,
            ' and returns Nothing.
            Return CI.Invoke(Me, parms)

        Catch ex As Exception
            hspi_logging.ProcessError(ex, "PluginFunction")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Reads a public property by name through reflection; parms is passed as index arguments, so
    ''' it should be Nothing or empty for a plain property.
    ''' </summary>
    Public Function PluginPropertyGet(ByVal proc As String, ByVal parms As Object()) As Object Implements IPlugInAPI.PluginPropertyGet
        'called from another homeseer plugin to get a property exposed to other plugins, rarely used but part of the spec
        Try
            Dim CI As PropertyInfo = Me.GetType.GetProperty(proc)
            If CI Is Nothing Then
                hspi_logging.WriteMessage(String.Format("Property {0} does Not exist In {1}.", proc, Name), MessageType.Error)
                Return Nothing
            End If

            ' LoggingLevel, for example, can be read this way with parms set to Nothing.
            Return CI.GetValue(Me, parms)

        Catch ex As Exception
            hspi_logging.ProcessError(ex, "PluginPropertyGet")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Writes a public property by name through reflection; a missing name is logged as an error
    ''' and nothing is changed.
    ''' </summary>
    Public Sub PluginPropertySet(ByVal proc As String, ByVal value As Object) Implements IPlugInAPI.PluginPropertySet
        'called from another homeseer plugin to set a property, rarely used but this plugin must implement this in order to be told by HS to perform work in ScriptEngine, if you expose properties to other plugins please see this subroutine
        Try
            Dim CI As PropertyInfo = Me.GetType.GetProperty(proc)
            If CI Is Nothing Then
                hspi_logging.WriteMessage(String.Format("Property {0} does Not exist In {1}.", proc, Name), MessageType.Error)
                Return
            End If

            ' The value must be convertible to the property's type, or SetValue throws and the
            ' error is logged. A read-only property such as Name also throws here.
            CI.SetValue(Me, value, Nothing)
            Return

        Catch ex As Exception
            hspi_logging.ProcessError(ex, "PluginPropertySet")
        End Try
    End Sub

    Public Function Search(ByVal SearchString As String, ByVal RegEx As Boolean) As HomeSeerAPI.SearchReturn() Implements IPlugInAPI.Search
        'callback from HomeSeer to let the plugin handle a global search for text
        'this allows the plugin to get in the search results dialog that you see in HS and add links for devices owned by that plugin specifically
        Dim SearchReturnArray() As SearchReturn
        Return SearchReturnArray
    End Function

    ''' <summary>
    ''' Returning True makes HomeSeer call ConfigDevice and ConfigDevicePost for this plugin's
    ''' devices.
    ''' </summary>
    Public Function SupportsConfigDevice() As Boolean Implements IPlugInAPI.SupportsConfigDevice
        'tell homeseer if your plugin will handle config changes for a device
        Return True
    End Function
    Public Function SupportsConfigDeviceAll() As Boolean Implements IPlugInAPI.SupportsConfigDeviceAll
        'tell homeseer if your plugin will handle config changes for all devices, good for an AddDevice type of all in one page for the plugin AND individual devices
        Return False
    End Function
    ''' <summary>
    ''' Builds a read-only HTML table of the light's details for the device configuration tab. It
    ''' finds the light whose id equals the device address; if the device or the light is missing, a
    ''' short message is returned instead of the table.
    ''' </summary>
    Public Function ConfigDevice(ByVal ref As Integer, ByVal user As String, ByVal userRights As Integer, ByVal newDevice As Boolean) As String Implements IPlugInAPI.ConfigDevice
        'return the html string to put in the device's config page based on the device ref.
        'Ref will be 0 for new devices
        'new record won't yet be created at time of call, to config it's items before
        Dim stb As New StringBuilder
        Dim btn_save As New Scheduler.clsJQuery.jqButton("btnSave", "Save", "DeviceUtility", True)
        Try
            hspi_logging.WriteMessage("Entered ConfigDevice() Function.", hspi_logging.MessageType.Debug)
            Dim dvDevice As Scheduler.Classes.DeviceClass = hspi_main.hs.GetDeviceByRef(ref)
            ' These early returns skip the trailing div appended after the Try, so the caller gets
            ' only the bare message.
            If dvDevice Is Nothing Then Return "Error"
            Dim dvAddress = dvDevice.get_Address(hspi_main.hs)
            Dim LifxLight = hspi_plugin.gLIFXLights.Find(Function(t) t.id = dvAddress)
            If LifxLight Is Nothing Then Return "LIFX LED light Not found."

            stb.AppendLine("<div id='Device_InformationID' style='display: block;'>")
            stb.AppendLine("<form id='frmConfigDevice' name='SampleTab' method='Post'>")
            stb.AppendLine("<br>")

            stb.AppendLine("<table cellspacing='0' width='100%'>")
            stb.AppendLine(" <tr>")
            stb.AppendFormat("  <td class='tablecell_label' style='width:150px'>{0}</td>", "Location:")
            stb.AppendFormat("  <td class='tablecell'>{0}</td>", LifxLight.LocationLabel)
            stb.AppendLine(" </tr>")
            stb.AppendLine(" <tr>")
            stb.AppendFormat("  <td class='tablecell_label' style='width:150px'>{0}</td>", "Group:")
            stb.AppendFormat("  <td class='tablecell'>{0}</td>", LifxLight.GroupLabel)
            stb.AppendLine(" </tr>")
            stb.AppendLine(" <tr>")
            stb.AppendFormat("  <td class='tablecell_label' style='width:150px'>{0}</td>", "Device Name:")
            stb.AppendFormat("  <td class='tablecell'>{0}</td>", LifxLight.Label)
            stb.AppendLine(" </tr>")
            stb.AppendLine(" <tr>")
            stb.AppendFormat("  <td class='tablecell_label' style='width:150px'>{0}</td>", "Device Id:")
            stb.AppendFormat("  <td class='tablecell'>{0}</td>", LifxLight.id.ToString)
            stb.AppendLine(" </tr>")
            stb.AppendLine(" <tr>")
            stb.AppendFormat("  <td class='tablecell_label' style='width:150px'>{0}</td>", "Product Name:")
            stb.AppendFormat("  <td class='tablecell'>{0}</td>", LifxLight.ProductName)
            stb.AppendLine(" </tr>")
            stb.AppendLine(" <tr>")
            stb.AppendFormat("  <td class='tablecell_label' style='width:150px'>{0}</td>", "Product Version:")
            stb.AppendFormat("  <td class='tablecell'>{0}</td>", LifxLight.Version)
            stb.AppendLine(" </tr>")
            ' The extra infrared row is shown only for product values "29" and "30"; the match is
            ' a string comparison.
            Select Case LifxLight.Product
                Case "29", "30"
                    stb.AppendLine(" <tr>")
                    stb.AppendFormat("  <td class='tablecell_label'>{0}</td>", "Infrared Power Level:")
                    stb.AppendFormat("  <td class='tablecell'>{0}</td>", LifxLight.InfraredLevel)
                    stb.AppendLine(" </tr>")
            End Select
            stb.AppendLine(" <tr>")
            stb.AppendFormat("  <td class='tablecell_label' style='width:150px'>{0}</td>", "Host Firmware:")
            stb.AppendFormat("  <td class='tablecell'>{0}</td>", LifxLight.HostFirmware)
            stb.AppendLine(" </tr>")
            stb.AppendLine(" <tr>")
            stb.AppendFormat("  <td class='tablecell_label' style='width:150px'>{0}</td>", "IP Address:")
            stb.AppendFormat("  <td class='tablecell'>{0}</td>", LifxLight.DeviceIPAddress)
            stb.AppendLine(" </tr>")
            stb.AppendLine(" <tr>")
            stb.AppendFormat("  <td class='tablecell_label' style='width:150px'>{0}</td>", "MAC Address:")
            stb.AppendFormat("  <td class='tablecell'>{0}</td>", LifxLight.MacAddress)
            stb.AppendLine(" </tr>")
            stb.AppendLine(" <tr>")
            stb.AppendFormat("  <td class='tablecell_label' style='width:150px'>{0}</td>", "Service Type:")
            stb.AppendFormat("  <td class='tablecell'>{0}</td>", LifxLight.ServiceType)
            stb.AppendLine(" </tr>")
            stb.AppendLine(" <tr>")
            stb.AppendFormat("  <td class='tablecell_label' style='width:150px'>{0}</td>", "Service Port:")
            stb.AppendFormat("  <td class='tablecell'>{0}</td>", LifxLight.ServicePort)
            stb.AppendLine(" </tr>")
            stb.AppendLine(" <tr>")
            stb.AppendFormat("  <td class='tablecell_label' style='width:150px'>{0}</td>", "Service State:")
            stb.AppendFormat("  <td class='tablecell'>{0}</td>", LifxLight.State)
            stb.AppendLine(" </tr>")
            stb.AppendLine(" <tr>")
            stb.AppendFormat("  <td class='tablecell_label'>{0}</td>", "WiFi Version:")
            stb.AppendFormat("  <td class='tablecell'>{0}</td>", LifxLight.Version)
            stb.AppendLine(" </tr>")
            stb.AppendLine(" <tr>")
            stb.AppendFormat("  <td class='tablecell_label'>{0}</td>", "WiFi Signal:")
            stb.AppendFormat("  <td class='tablecell'>{0}</td>", LifxLight.WifiSignal)
            stb.AppendLine(" </tr>")
            stb.AppendLine(" <tr>")
            stb.AppendFormat("  <td class='tablecell_label'>{0}</td>", "WiFi Rx:")
            stb.AppendFormat("  <td class='tablecell'>{0}</td>", LifxLight.WifiRx)
            stb.AppendLine(" </tr>")
            stb.AppendLine(" <tr>")
            stb.AppendFormat("  <td class='tablecell_label'>{0}</td>", "WiFi Tx:")
            stb.AppendFormat("  <td class='tablecell'>{0}</td>", LifxLight.WifiTx)
            stb.AppendLine(" </tr>")
            stb.AppendLine(" <tr>")
            stb.AppendFormat("  <td class='tablecell_label'>{0}</td>", "Powered On Time:")
            ' The difference between the light's Time and UpTime is divided by 1,000,000,000 and
            ' rounded to a Long before it is converted to a date. A difference of 5,000,000,000,
            ' for example, is passed on as 5.
            stb.AppendFormat("  <td class='tablecell'>{0}</td>", ConvertEpochToDateTime(CType((LifxLight.Time - LifxLight.UpTime) / 1000000000, Long)).ToString)
            stb.AppendLine(" </tr>")
            stb.AppendLine(" <tr>")
            stb.AppendFormat("  <td class='tablecell_label' style='width:150px'>{0}</td>", "Last Send Event:")
            stb.AppendFormat("  <td class='tablecell'>{0}</td>", LifxLight._LastSendEvent)
            stb.AppendLine(" </tr>")
            stb.AppendLine(" <tr>")
            stb.AppendFormat("  <td class='tablecell_label' style='width:150px'>{0}</td>", "Last Receive Event:")
            stb.AppendFormat("  <td class='tablecell'>{0}</td>", LifxLight._LastReceiveEvent)
            stb.AppendLine(" </tr>")

            stb.AppendLine("</table>")

            stb.AppendLine("</form>")
            stb.AppendLine("</div>")

        Catch ex As Exception
            ' An exception part-way through leaves whatever HTML was already appended; the closing
            ' div below is still added and the partial string is returned.
            hspi_logging.ProcessError(ex, "ConfigDevice")
        End Try

        ' This empty div is appended on every path that reaches the end of the function, including
        ' after an exception.
        stb.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivStart("div_config_device", ""))
        stb.Append(Scheduler.PageBuilderAndMenu.clsPageBuilder.DivEnd)

        Return stb.ToString
    End Function
    ''' <summary>
    ''' Accepts posts from the configuration tab but changes nothing; every path returns
    ''' DoneAndCancelAndStay.
    ''' </summary>
    Public Function ConfigDevicePost(ByVal ref As Integer, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As HomeSeerAPI.Enums.ConfigDevicePostReturn Implements IPlugInAPI.ConfigDevicePost
        'config changes to device are posted here.
        Try
            hspi_logging.WriteMessage("Entered ConfigDevicePost() function.", hspi_logging.MessageType.Debug)
            Dim dvDevice As Scheduler.Classes.DeviceClass = hspi_main.hs.GetDeviceByRef(ref)
            If dvDevice Is Nothing Then
                Return Enums.ConfigDevicePostReturn.DoneAndCancelAndStay
            End If
        Catch ex As Exception
        End Try

        Return Enums.ConfigDevicePostReturn.DoneAndCancelAndStay
    End Function

    ''' <summary>
    ''' Returns a PollResultInfo with default field values; no device is read.
    ''' </summary>
    Public Function PollDevice(ByVal dvref As Integer) As IPlugInAPI.PollResultInfo Implements IPlugInAPI.PollDevice
        'unless the plugin is polling some web page or device this isn't needed
        hspi_logging.WriteMessage("Entered PollDevice() function.", hspi_logging.MessageType.Debug)
        Dim Result As New HomeSeerAPI.IPlugInAPI.PollResultInfo
        Return Result
    End Function

#Region "Trigger and Action Functions"
    ''' <summary>
    ''' This and the trigger and action members below pass straight through to the matching
    ''' hspi_plugin members, which hold the actual trigger and action logic.
    ''' </summary>
    Public Property Condition(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.Condition
        Get
            Return hspi_plugin.Condition(TrigInfo)
        End Get
        Set(ByVal value As Boolean)
            hspi_plugin.Condition(TrigInfo) = value
        End Set
    End Property
    Public ReadOnly Property HasConditions(ByVal TriggerNumber As Integer) As Boolean Implements IPlugInAPI.HasConditions
        Get
            Return hspi_plugin.HasConditions(TriggerNumber)
        End Get
    End Property
    Public ReadOnly Property HasTriggers() As Boolean Implements IPlugInAPI.HasTriggers
        Get
            Return hspi_plugin.HasTriggers
        End Get
    End Property
    Public Function TriggerTrue(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.TriggerTrue
        Return hspi_plugin.TriggerTrue(TrigInfo)
    End Function
    Public ReadOnly Property TriggerCount() As Integer Implements IPlugInAPI.TriggerCount
        Get
            Return hspi_plugin.TriggerCount
        End Get
    End Property
    Public ReadOnly Property SubTriggerCount(ByVal TriggerNumber As Integer) As Integer Implements IPlugInAPI.SubTriggerCount
        Get
            Return hspi_plugin.SubTriggerCount(TriggerNumber)
        End Get
    End Property
    Public ReadOnly Property TriggerName(ByVal TriggerNumber As Integer) As String Implements IPlugInAPI.TriggerName
        Get
            Return hspi_plugin.TriggerName(TriggerNumber)
        End Get
    End Property
    Public ReadOnly Property SubTriggerName(ByVal TriggerNumber As Integer, ByVal SubTriggerNumber As Integer) As String Implements IPlugInAPI.SubTriggerName
        Get
            Return hspi_plugin.SubTriggerName(TriggerNumber, SubTriggerNumber)
        End Get
    End Property
    Public ReadOnly Property TriggerConfigured(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.TriggerConfigured
        Get
            Return hspi_plugin.TriggerConfigured(TrigInfo)
        End Get
    End Property
    Public Function TriggerBuildUI(ByVal sUnique As String, ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.TriggerBuildUI
        Return hspi_plugin.TriggerBuildUI(sUnique, TrigInfo)
    End Function
    Public Function TriggerProcessPostUI(ByVal PostData As System.Collections.Specialized.NameValueCollection, ByVal TrigInfoIn As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn Implements IPlugInAPI.TriggerProcessPostUI
        Return hspi_plugin.TriggerProcessPostUI(PostData, TrigInfoIn)
    End Function
    Public Function TriggerFormatUI(ByVal TrigInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.TriggerFormatUI
        Return hspi_plugin.TriggerFormatUI(TrigInfo)
    End Function

    ''' <summary>
    ''' The advanced-mode flag is kept only in mvarActionAdvanced on this instance and is not
    ''' persisted.
    ''' </summary>
    Public Property ActionAdvancedMode() As Boolean Implements IPlugInAPI.ActionAdvancedMode
        Get
            Return Me.mvarActionAdvanced
        End Get
        Set(ByVal value As Boolean)
            Me.mvarActionAdvanced = value
        End Set
    End Property
    Public Function ActionConfigured(ByVal ActInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.ActionConfigured
        Return hspi_plugin.ActionConfigured(ActInfo)
    End Function
    Public Function ActionCount() As Integer Implements IPlugInAPI.ActionCount
        Return hspi_plugin.ActionCount
    End Function
    Public Function ActionFormatUI(ByVal ActInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.ActionFormatUI
        Return hspi_plugin.ActionFormatUI(ActInfo)
    End Function
    Public Function ActionProcessPostUI(ByVal PostData As System.Collections.Specialized.NameValueCollection, ByVal TrigInfoIN As IPlugInAPI.strTrigActInfo) As IPlugInAPI.strMultiReturn Implements IPlugInAPI.ActionProcessPostUI
        Return hspi_plugin.ActionProcessPostUI(PostData, TrigInfoIN)
    End Function
    Public ReadOnly Property ActionName(ByVal ActionNumber As Integer) As String Implements IPlugInAPI.ActionName
        Get
            Return hspi_plugin.ActionName(ActionNumber)
        End Get
    End Property
    Public Function HandleAction(ByVal ActInfo As IPlugInAPI.strTrigActInfo) As Boolean Implements IPlugInAPI.HandleAction
        Return hspi_plugin.HandleAction(ActInfo)
    End Function

    ''' <summary>
    ''' Backing field for ActionAdvancedMode.
    ''' </summary>
    Dim mvarActionAdvanced As Boolean
    Public Function ActionReferencesDevice(ByVal ActInfo As IPlugInAPI.strTrigActInfo, ByVal dvRef As Integer) As Boolean Implements IPlugInAPI.ActionReferencesDevice
    End Function
    ''' <summary>
    ''' Always reports that no trigger references the given device.
    ''' </summary>
    Public Function TriggerReferencesDevice(ByVal TrigInfo As IPlugInAPI.strTrigActInfo, ByVal dvRef As Integer) As Boolean Implements IPlugInAPI.TriggerReferencesDevice
        Return False
    End Function
    Public Function ActionBuildUI(ByVal sUnique As String, ByVal ActInfo As IPlugInAPI.strTrigActInfo) As String Implements IPlugInAPI.ActionBuildUI
        Return hspi_plugin.ActionBuildUI(sUnique, ActInfo)
    End Function
#End Region

    ' our simple web page object will
    ' be cast to this generic page object
    ' because they will share the same
    ' interface

    Private Function SelectPage(ByVal pageName As String) As Object
        hspi_logging.WriteMessage("Entered SelectPage() Function", hspi_logging.MessageType.Debug)
        hspi_logging.WriteMessage(String.Concat("pageName=", pageName), hspi_logging.MessageType.Debug)
        Dim result As Object = Nothing
        Try
            ' Every page name resolves to the single config page handler. If WebConfigPage was
            ' never created, reading PageName throws, the error is logged, and Nothing is
            ' returned.
            If pageName = WebConfigPage.PageName Then result = WebConfigPage Else result = WebConfigPage
        Catch ex As Exception
            hspi_logging.ProcessError(ex, "SelectPage")
        End Try
        Return result
    End Function
    ' homeseer will call this function after it changes the ui elements to
    ' let you know the new values in data.  Place them in the ui and return
    ' the new modified ui as a string.
    Public Function PostBackProc(ByVal pageName As String, ByVal data As String, ByVal user As String, ByVal userRights As Integer) As String Implements IPlugInAPI.PostBackProc
        Dim ret As String
        Try
            ' set the currently selected page
            ' we must do it this way since
            ' homeseer re-uses the web browser
            ' object
            ' calling this will make sure that
            ' we get an object to work with

            Me.WebPage = Me.SelectPage(pageName)

            ' The call is late-bound on an Object, so it depends on the handler exposing a
            ' postBackProc member with this signature; any failure is logged.
            ret = CStr(Me.WebPage.postBackProc(pageName, data, user, userRights))
        Catch ex As Exception
            hspi_logging.ProcessError(ex, "PostBackProc")
        End Try
        Return ret
    End Function
    Public Function GetPagePlugin(ByVal pageName As String, ByVal user As String, ByVal userRights As Integer, ByVal queryString As String) As String Implements IPlugInAPI.GetPagePlugin
        ' Every page request goes to the one config page handler, together with this instance's
        ' name.
        Return WebConfigPage.GetPagePlugin(pageName, user, userRights, queryString, instance)
    End Function
    ''' <summary>
    ''' Returns a raw HTTP 301 response, headers only, that redirects to the plugin's aspx page; an
    ''' exception while building it yields an empty string.
    ''' </summary>
    Public Function GenPage(ByVal link As String) As String Implements IPlugInAPI.GenPage
        'used for webpages you expose via your plugin, return HTML string for the page.....not suported in ScriptEngine or plugins.
        Dim stb As New StringBuilder
        Try
            stb.Append("HTTP/1.1 301 Moved Permanently" & vbCrLf)
            stb.AppendFormat("Location: {0}" & vbCrLf, "hspi_ultralighting3/hspi_ultralighting3.aspx")
            stb.Append(vbCrLf)
            Return stb.ToString
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Public Function PagePut(ByVal data As String) As String Implements IPlugInAPI.PagePut
        ' some web servers (hs2 does) call this when they receive an http PUT message passing the form data.
        ' your plugin is expected to handle these form data as if they were posted from the pages you created
        ' with GenPage()
        'Not implemented in HS2
        Return ""
    End Function
    Public Sub SpeakIn(ByVal device As Integer, ByVal txt As String, ByVal w As Boolean, ByVal host As String) Implements IPlugInAPI.SpeakIn
        'Not implemented in HS2
    End Sub
    ' the rest of the functions below are currently
    ' not implemented by homeseer, but they must be
    ' implemented by your plugin since they are
    ' part of the required IPlugInAPI interface
    Public Sub HSEvent(ByVal EventType As HomeSeerAPI.Enums.HSEvent, ByVal parms As Object()) Implements IPlugInAPI.HSEvent
        'not currently implemented by HomeSeer
        System.Console.WriteLine("HSEvent: " & EventType.ToString)

        ' No event types are handled; the event is only echoed to the console above.
        Select Case EventType
        End Select
    End Sub
    Public Function RaisesGenericCallbacks() As Boolean Implements IPlugInAPI.RaisesGenericCallbacks
        'not used by HomeSeer
        Return Nothing
    End Function
    Public Shared Shadows Function Version() As String
        Dim retAs As String = ""
        Try
            hspi_logging.WriteMessage("Entered Version() function.", MessageType.Debug)
            retAs = FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).ProductMajorPart & "." & FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).ProductMinorPart & "." & FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).ProductBuildPart & "." & FileVersionInfo.GetVersionInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).ProductPrivatePart
        Catch ex As Exception
            retAs = "??.??.??"
        End Try
        Return retAs
    End Function
    Public Function QueryDatabase(ByVal strSQL As String) As DataSet
        hspi_logging.WriteMessage("Entered QueryDatabase() subroutine.  ", hspi_logging.MessageType.Debug)
        Try
            ' A query is run only when the main connection is Open; otherwise the exception thrown
            ' here is caught by this function's own Catch.
            If DBConnectionMain.State = ConnectionState.Open Then QueryDatabase = Database.QueryDatabase(strSQL) Else Throw New Exception("Unable to complete database query because the database connection has not been initialized.")
        Catch ex As Exception
            hspi_logging.ProcessError(ex, "QueryDatabase()")
            ' Callers always get a DataSet back, empty on any failure, so they never see the
            ' exception.
            QueryDatabase = New DataSet
        End Try
    End Function
    Public Function ConvertDateTimeToEpoch(ByVal dateTime As Date) As Long
        Return Database.ConvertDateTimeToEpoch(dateTime)
    End Function
    Public Function ConvertEpochToDateTime(ByVal epochTicks As Long) As Date
        Return Database.ConvertEpochToDateTime(epochTicks)
    End Function
    ''' <summary>
    ''' GetSetting and SaveSetting forward to hspi_plugin; once the database is up, InitIO uses them
    ''' for the stored running version.
    ''' </summary>
    Public Function GetSetting(ByVal strSection As String, ByVal strKey As String, ByVal strValueDefault As String) As String
        Return hspi_plugin.GetSetting(strSection, strKey, strValueDefault)
    End Function
    Public Sub SaveSetting(ByVal strSection As String, ByVal strKey As String, ByVal strValue As String)
        hspi_plugin.SaveSetting(strSection, strKey, strValue)
    End Sub
    ''' <summary>
    ''' Reads and writes the same gLogLevel that InitIO loads from the INI file. Setting it here
    ''' changes only the in-memory level, not the stored one.
    ''' </summary>
    Public Property LoggingLevel() As Integer
        Get
            Return gLogLevel
        End Get
        Set(ByVal value As Integer)
            gLogLevel = value
        End Set
    End Property
    Public Function WEBUserRolesAuthorized() As Integer
        Return hspi_main.WEBUserRolesAuthorized()
    End Function
    Public Function WEBUserIsAuthorized(LoggedInUser As String, USER_ROLES_AUTHORIZED As Integer) As Boolean
        Return hspi_main.WEBUserIsAuthorized(LoggedInUser, USER_ROLES_AUTHORIZED)
    End Function

    ''' <summary>
    ''' The three worker threads are created only when the database initialized in InitIO, and
    ''' ShutdownIO aborts each one that is alive.
    ''' </summary>
    Public LIFXReceiveThread As Threading.Thread
    Public LIFXCommandThread As Threading.Thread
    Public LIFXDeviceThread As Threading.Thread

End Class
