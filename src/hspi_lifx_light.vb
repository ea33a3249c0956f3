Imports System.Text

''' <summary>
''' One LIFX light on the network: what it last reported and the commands waiting to be sent to it.
''' Its id is the target of its packets (the MAC address in the low six bytes) in decimal, as its
''' HomeSeer device's address is, so the two compare as text.
''' </summary>
Public Class hspi_lifx_light
    Private ReadOnly _commands As New Queue(Of hspi_lifx_command)

    Public ReadOnly Property id As String
    Public Property DeviceIPAddress As String = ""
    Public Property ServiceType As Byte
    Public Property ServicePort As UInteger = hspi_plugin.LIFX_PORT
    Public Property State As String = "Online"
    ''' <summary>Nothing until the light has said it.</summary>
    Public Property Label As String
    Public Property GroupLabel As String
    Public Property LocationLabel As String
    Public Property Product As Integer
    Public Property Version As UInteger
    Public Property HostFirmware As String = ""
    Public Property WifiSignal As Single
    Public Property WifiTx As UInteger
    Public Property WifiRx As UInteger
    ''' <summary>The light's clock and its time since power-on, in nanoseconds.</summary>
    Public Property Time As ULong
    Public Property UpTime As ULong
    Public Property ColorHue As UShort
    Public Property ColorSaturation As UShort
    Public Property ColorBrightness As UShort
    Public Property ColorKelvin As UShort
    Public Property PowerLevel As UShort
    Public Property InfraredLevel As UShort
    ''' <summary>The source of the last command the light acknowledged.</summary>
    Public Property AckSource As ULong
    ''' <summary>The label, group and location last given to the light's HomeSeer device.</summary>
    Public Property DeviceNaming As String
    Public Property _LastSendEvent As Date
    Public Property _LastReceiveEvent As Date

    Public Sub New(ByVal id As ULong)
        Me.id = id.ToString
        _LastReceiveEvent = Now
    End Sub

    Public ReadOnly Property MacAddress As String
        Get
            Return BitConverter.ToString(BitConverter.GetBytes(CULng(id)), 0, 6).Replace("-", ":")
        End Get
    End Property

    Public ReadOnly Property ProductName As String
        Get
            Dim lp = hspi_plugin.gLIFXProducts.products.Find(Function(p) p.pid = Product)
            Return If(lp Is Nothing, "", lp.name)
        End Get
    End Property

    Public Sub AddCommand(ByVal command As hspi_lifx_command)
        SyncLock _commands
            _commands.Enqueue(command)
        End SyncLock
    End Sub

    ''' <summary>Takes the oldest waiting command, or Nothing.</summary>
    Public Function NextCommand() As hspi_lifx_command
        SyncLock _commands
            Return If(_commands.Count = 0, Nothing, _commands.Dequeue)
        End SyncLock
    End Function

    Public ReadOnly Property CommandCount As Integer
        Get
            SyncLock _commands
                Return _commands.Count
            End SyncLock
        End Get
    End Property

    Public Sub ShutdownIO()
        SyncLock _commands
            _commands.Clear()
        End SyncLock
    End Sub

    ''' <summary>Takes in what the light sent: the message type, the header's source and the payload.</summary>
    Public Sub Update(ByVal type As UShort, ByVal source As UInteger, ByVal payload() As Byte)
        _LastReceiveEvent = Now
        State = "Online"
        Select Case type
            Case LIFXPacketType.StateService
                ServiceType = payload(0)
                ServicePort = BitConverter.ToUInt32(payload, 1)
            Case LIFXPacketType.StateHostFirmware
                Dim v As UInteger = BitConverter.ToUInt32(payload, 16)
                HostFirmware = String.Format("{0}.{1}", v >> 16, v And &HFFFF)
            Case LIFXPacketType.StateWifiInfo
                WifiSignal = BitConverter.ToSingle(payload, 0)
                WifiTx = BitConverter.ToUInt32(payload, 4)
                WifiRx = BitConverter.ToUInt32(payload, 8)
            Case LIFXPacketType.StatePower, LIFXPacketType.LightStatePower
                PowerLevel = BitConverter.ToUInt16(payload, 0)
            Case LIFXPacketType.StateLabel
                Label = GetText(payload, 0, 32)
            Case LIFXPacketType.StateVersion
                Product = CInt(BitConverter.ToUInt32(payload, 4))
                Version = BitConverter.ToUInt32(payload, 8)
            Case LIFXPacketType.StateInfo
                Time = BitConverter.ToUInt64(payload, 0)
                UpTime = BitConverter.ToUInt64(payload, 8)
            Case LIFXPacketType.Acknowledgement
                AckSource = source
            Case LIFXPacketType.StateLocation
                LocationLabel = GetText(payload, 16, 32)
            Case LIFXPacketType.StateGroup
                GroupLabel = GetText(payload, 16, 32)
            Case LIFXPacketType.LightState
                ColorHue = BitConverter.ToUInt16(payload, 0)
                ColorSaturation = BitConverter.ToUInt16(payload, 2)
                ColorBrightness = BitConverter.ToUInt16(payload, 4)
                ColorKelvin = BitConverter.ToUInt16(payload, 6)
                PowerLevel = BitConverter.ToUInt16(payload, 10)
                Label = GetText(payload, 12, 32)
            Case LIFXPacketType.LightStateInfrared
                InfraredLevel = BitConverter.ToUInt16(payload, 0)
        End Select
    End Sub

    ''' <summary>A fixed-size UTF-8 field, ended by its first NUL.</summary>
    Private Shared Function GetText(ByVal payload() As Byte, ByVal offset As Integer, ByVal length As Integer) As String
        Return Encoding.UTF8.GetString(payload, offset, length).Split(Chr(0))(0)
    End Function
End Class
