Imports System.ComponentModel
#Region "LIFX PacketType enumerations"

''' <summary>
''' Each value is the LIFX LAN protocol message type number carried in the packet header, so
''' values must not be renumbered. The gaps between them are numbers this enum does not define.
''' </summary>
Public Enum LIFXPacketType

    ''' <summary>
    ''' The Description text repeats each member's name, so reading the DescriptionAttribute gives
    ''' the same string as the member name; &amp;H2 is type number 2.
    ''' </summary>
    <Description("GetService")> GetService = &H2
    <Description("StateService")> StateService = &H3
    ''' <summary>
    ''' &amp;HC is 12 and StateHostInfo at &amp;HD is 13, one higher, a step that most Get and State
    ''' pairs up to &amp;H23 follow.
    ''' </summary>
    <Description("GetHostInfo")> GetHostInfo = &HC
    <Description("StateHostInfo")> StateHostInfo = &HD
    <Description("GetHostFirmware")> GetHostFirmware = &HE
    <Description("StateHostFirmware")> StateHostFirmware = &HF
    <Description("GetWifiInfo")> GetWifiInfo = &H10
    <Description("StateWifiInfo")> StateWifiInfo = &H11
    <Description("GetWifiFirmware")> GetWifiFirmware = &H12
    <Description("StateWifiFirmware")> StateWifiFirmware = &H13
    <Description("GetPower")> GetPower = &H14
    <Description("SetPower")> SetPower = &H15
    <Description("StatePower")> StatePower = &H16
    <Description("GetLabel")> GetLabel = &H17
    <Description("SetLabel")> SetLabel = &H18
    <Description("StateLabel")> StateLabel = &H19
    <Description("GetVersion")> GetVersion = &H20
    <Description("StateVersion")> StateVersion = &H21
    <Description("GetInfo")> GetInfo = &H22
    <Description("StateInfo")> StateInfo = &H23
    ''' <summary>
    ''' Acknowledgement is &amp;H2D, which is 45, and has no Get or Set partner here.
    ''' </summary>
    <Description("Acknowledgement")> Acknowledgement = &H2D
    <Description("GetLocation")> GetLocation = &H30
    ''' <summary>
    ''' This pair steps by two: GetLocation &amp;H30 (48) and StateLocation &amp;H32 (50), as do
    ''' GetGroup &amp;H33 (51) and StateGroup &amp;H35 (53).
    ''' </summary>
    <Description("StateLocation")> StateLocation = &H32
    <Description("GetGroup")> GetGroup = &H33
    <Description("StateGroup")> StateGroup = &H35
    <Description("EchoRequest")> EchoRequest = &H3A
    <Description("EchoResponse")> EchoResponse = &H3B

    'light messages
    <Description("LightGet")> LightGet = &H65
    ''' <summary>
    ''' The light messages begin just above here at LightGet &amp;H65 (101), so LightSetColor is
    ''' 102, well past the last general number &amp;H3B (59).
    ''' </summary>
    <Description("LightSetColor")> LightSetColor = &H66
    <Description("LightSetWaveform")> LightSetWaveform = &H67
    <Description("LightState")> LightState = &H6B
    <Description("LightGetPower")> LightGetPower = &H74
    <Description("LightSetPower")> LightSetPower = &H75
    <Description("LightStatePower")> LightStatePower = &H76
    <Description("LightGetInfrared")> LightGetInfrared = &H78
    <Description("LightStateInfrared")> LightStateInfrared = &H79
    ''' <summary>
    ''' LightSetInfrared (&amp;H7A, 122) follows LightStateInfrared (&amp;H79, 121), so the members
    ''' are ordered by number rather than by Get, Set and State.
    ''' </summary>
    <Description("LightSetInfrared")> LightSetInfrared = &H7A

End Enum

#End Region
