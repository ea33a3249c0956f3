' Stand-in for HomeSeer's HomeSeerAPI assembly: only the types and members that the plug-in calls.
' HomeSeer itself is not here; stubs/HomeSeer is the program that plays its part.
Imports System.Collections.Specialized

Namespace HomeSeerAPI

    ''' <summary>What the plug-in asks of HomeSeer. The stand-in HomeSeer implements it.</summary>
    Public Interface IHSApplication
        Function Connect(PlugInName As String, PlugInInstance As String) As String
        Function DeviceExistsAddress(Address As String, CaseSensitive As Boolean) As Integer
        Function DeviceVGP_AddPair(dvRef As Integer, Pair As VSVGPairs.VGPair) As Boolean
        Sub DeviceVGP_ClearAll(dvRef As Integer, TrueConfirm As Boolean)
        Function DeviceVSP_AddPair(dvRef As Integer, Pair As VSVGPairs.VSPair) As Boolean
        Sub DeviceVSP_ClearAll(dvRef As Integer, TrueConfirm As Boolean)
        Function DeviceValueEx(dvRef As Integer) As Double
        Function GetAppPath() As String
        Function GetDeviceByRef(dvRef As Integer) As Scheduler.Classes.DeviceClass
        Function GetDeviceEnumerator() As Scheduler.Classes.clsDeviceEnumeration
        Function GetDeviceRef(Code As String) As Integer
        Function GetINISetting(Section As String, Key As String, Optional DefaultValue As String = "", Optional FileName As String = "") As String
        Function GetPageHeader(PageName As String, Title As String, ExtraHead As String, OnLoad As String, HideMenu As Boolean, NoHeader As Boolean, NoFooter As Boolean, NoTitle As Boolean, NoLinks As Boolean) As String
        Function GetUsers() As String
        Function IsLicensed() As Boolean
        Function NewDeviceRef(Name As String) As Integer
        Function RegisterHelpLink(Desc As WebPageDesc) As Boolean
        Function RegisterLink(Desc As WebPageDesc) As Boolean
        Function RegisterPage(PageName As String, PlugInName As String, PlugInInstance As String) As String
        Sub SaveEventsDevices()
        Sub SaveINISetting(Section As String, Key As String, Value As String, FileName As String)
        Sub SetDeviceString(dvRef As Integer, Value As String, ResetValue As Boolean)
        Sub SetDeviceValueByRef(dvRef As Integer, Value As Double, Trigger As Boolean)
        Function SystemUpTime() As String
        Function Version() As String
        Function WEBLoggedInUser() As String
        Sub WriteLog(LogType As String, Message As String)
    End Interface

    ''' <summary>What HomeSeer asks of a plug-in.</summary>
    Public Interface IPlugInAPI
        <Serializable()> Structure strTrigActInfo
            Public evRef As Integer
            Public UID As Integer
            Public TANumber As Integer
            Public DataIn As Byte()
        End Structure
        <Serializable()> Structure strMultiReturn
            Public sResult As String
            Public DataOut As Byte()
            Public TrigActInfo As strTrigActInfo
        End Structure
        <Serializable()> Structure PollResultInfo
            Public Value As Double
        End Structure
        Enum enumInterfaceStatus
            OK = 0
        End Enum
        <Serializable()> Structure strInterfaceStatus
            Public intStatus As enumInterfaceStatus
        End Structure

        ReadOnly Property Name As String
        Function Capabilities() As Integer
        Function AccessLevel() As Integer
        Function InstanceFriendlyName() As String
        Function SupportsMultipleInstances() As Boolean
        Function SupportsMultipleInstancesSingleEXE() As Boolean
        Function SupportsAddDevice() As Boolean
        ReadOnly Property HSCOMPort As Boolean
        Sub SetIOMulti(colSend As List(Of CAPI.CAPIControl))
        Function InterfaceStatus() As strInterfaceStatus
        Function InitIO(port As String) As String
        Sub ShutdownIO()
        Function PluginFunction(proc As String, parms As Object()) As Object
        Function PluginPropertyGet(proc As String, parms As Object()) As Object
        Sub PluginPropertySet(proc As String, value As Object)
        Function Search(SearchString As String, RegEx As Boolean) As SearchReturn()
        Function SupportsConfigDevice() As Boolean
        Function SupportsConfigDeviceAll() As Boolean
        Function ConfigDevice(ref As Integer, user As String, userRights As Integer, newDevice As Boolean) As String
        Function ConfigDevicePost(ref As Integer, data As String, user As String, userRights As Integer) As Enums.ConfigDevicePostReturn
        Function PollDevice(dvref As Integer) As PollResultInfo
        Property Condition(TrigInfo As strTrigActInfo) As Boolean
        ReadOnly Property HasConditions(TriggerNumber As Integer) As Boolean
        ReadOnly Property HasTriggers As Boolean
        Function TriggerTrue(TrigInfo As strTrigActInfo) As Boolean
        ReadOnly Property TriggerCount As Integer
        ReadOnly Property SubTriggerCount(TriggerNumber As Integer) As Integer
        ReadOnly Property TriggerName(TriggerNumber As Integer) As String
        ReadOnly Property SubTriggerName(TriggerNumber As Integer, SubTriggerNumber As Integer) As String
        ReadOnly Property TriggerConfigured(TrigInfo As strTrigActInfo) As Boolean
        Function TriggerBuildUI(sUnique As String, TrigInfo As strTrigActInfo) As String
        Function TriggerProcessPostUI(PostData As NameValueCollection, TrigInfoIn As strTrigActInfo) As strMultiReturn
        Function TriggerFormatUI(TrigInfo As strTrigActInfo) As String
        Property ActionAdvancedMode As Boolean
        Function ActionConfigured(ActInfo As strTrigActInfo) As Boolean
        Function ActionCount() As Integer
        Function ActionFormatUI(ActInfo As strTrigActInfo) As String
        Function ActionProcessPostUI(PostData As NameValueCollection, TrigInfoIN As strTrigActInfo) As strMultiReturn
        ReadOnly Property ActionName(ActionNumber As Integer) As String
        Function HandleAction(ActInfo As strTrigActInfo) As Boolean
        Function ActionReferencesDevice(ActInfo As strTrigActInfo, dvRef As Integer) As Boolean
        Function TriggerReferencesDevice(TrigInfo As strTrigActInfo, dvRef As Integer) As Boolean
        Function ActionBuildUI(sUnique As String, ActInfo As strTrigActInfo) As String
        Function GetPagePlugin(pageName As String, user As String, userRights As Integer, queryString As String) As String
        Function PostBackProc(pageName As String, data As String, user As String, userRights As Integer) As String
        Function GenPage(link As String) As String
        Function PagePut(data As String) As String
        Sub SpeakIn(device As Integer, txt As String, w As Boolean, host As String)
        Sub HSEvent(EventType As Enums.HSEvent, parms As Object())
        Function RaisesGenericCallbacks() As Boolean
    End Interface

    Public Class CAPI
        ''' <summary>One control a user pressed: the device and the value it sends.</summary>
        <Serializable()> Public Class CAPIControl
            Public Ref As Integer
            Public ControlValue As Double
            Public ControlType As Enums.CAPIControlType
        End Class
    End Class

    <Serializable()> Public Class SearchReturn
    End Class

    <Serializable()> Public Class WebPageDesc
        Public link As String
        Public linktext As String
        Public page_title As String
        Public plugInName As String
        Public plugInInstance As String
    End Class

    Public Class Enums
        Public Enum HSEvent
            VALUE_CHANGE = 1
        End Enum
        Public Enum ConfigDevicePostReturn
            DoneAndCancelAndStay = 1
        End Enum
        Public Enum CAPIControlType
            Values = 1
            Button = 2
            ValuesRangeSlider = 3
        End Enum
        <Flags()> Public Enum dvMISC As UInteger
            NO_LOG = 1
            STATUS_ONLY = 2
            NO_STATUS_TRIGGER = 4
            SHOW_VALUES = 8
            AUTO_VOICE_COMMAND = 16
        End Enum
        ''' <summary>A root is 2 and its child 4: hspi_devices compares the numbers.</summary>
        Public Enum eRelationship
            Parent_Root = 2
            Child = 4
        End Enum
        Public Enum eCapabilities
            CA_IO = 1
        End Enum
    End Class

    Public Enum ePairStatusControl
        Status = 1
        Control = 2
        Both = 3
    End Enum

    Public Enum ePairControlUse
        Not_Specified = 0
        _On = 1
        _Off = 2
        _Dim = 3
    End Enum

    Public Class VSVGPairs
        Public Enum VSVGPairType
            SingleValue = 1
            Range = 2
        End Enum

        <Serializable()> Public Class RenderLocation
            Public Row As Integer
            Public Column As Integer
            Public ColumnSpan As Integer
        End Class

        ''' <summary>A value/status pair: what a value reads as, and how its control is drawn.</summary>
        <Serializable()> Public Class VSPair
            Public PairType As VSVGPairType
            Public Value As Double
            Public Status As String = ""
            Public Render As Enums.CAPIControlType
            Public ControlUse As ePairControlUse
            Public Render_Location As New RenderLocation
            Public RangeStart As Double
            Public RangeEnd As Double
            Public RangeStatusPrefix As String = ""
            Public RangeStatusSuffix As String = ""
            ''' <summary>
            ''' The argument is dropped in this stub, whereas HomeSeer's VSPair keeps it as the
            ''' pair's ControlStatus, which says whether the pair gives status, control or both.
            ''' </summary>
            Public Sub New(ControlStatus As ePairStatusControl)
            End Sub
            Public Overrides Function ToString() As String
                If PairType = VSVGPairType.Range Then Return String.Format("{0}-{1}={2}#{3}", RangeStart, RangeEnd, RangeStatusPrefix, RangeStatusSuffix)
                Return String.Format("{0}={1}", Value, Status)
            End Function
        End Class

        ''' <summary>A value/graphic pair: the image shown for a value or a range of values.</summary>
        <Serializable()> Public Class VGPair
            Public PairType As VSVGPairType
            Public Set_Value As Double
            Public RangeStart As Double
            Public RangeEnd As Double
            Public Graphic As String = ""
            Public Overrides Function ToString() As String
                If PairType = VSVGPairType.Range Then Return String.Format("{0}-{1}={2}", RangeStart, RangeEnd, Graphic)
                Return String.Format("{0}={1}", Set_Value, Graphic)
            End Function
        End Class
    End Class

    Public Class DeviceTypeInfo_m
        <Serializable()> Public Class DeviceTypeInfo
            Public Enum eDeviceAPI
                Plug_In = 1
            End Enum
            Public Enum eDeviceType_Plugin
                Root = 1
            End Enum
            Public Device_API As eDeviceAPI
            Public Device_Type As Integer
        End Class
    End Class

End Namespace
