''' <summary>
''' Builds one outgoing device command as a ready-to-send byte array. The constructor stores the
''' settings, draws a source id from a random generator shared by all instances, and serializes
''' everything at once through BuildHeaderPacket. Nothing rebuilds the bytes, so HeaderPacket
''' reflects only the constructor's arguments. Attempts is the one writable value, a counter left to
''' callers.
''' </summary>
Public Class hspi_lifx_command
    Private Shared _r As New Random

    Private _type As UShort = 0
    Private _target As ULong = 0
    Private _attempts As Byte = 0
    Private _level As UShort = 0
    Private _duration As UInteger = 0
    Private _hue As UShort = 0
    Private _saturation As UShort = 0
    Private _brightness As UShort = 0
    Private _kelvin As UShort = 0
    Private _infrared As UShort = 0
    Private _transient As Byte = 0
    Private _period As UInteger = 0
    Private _cycles As Single = 0
    Private _duty_cycle As Short = 0
    Private _waveform As Byte = 0
    Private _source As UInteger = 0
    Private _tagged As UShort = 0
    Private _ack_required As Byte = 0
    Private _res_required As Byte = 0
    Private _reserved_8 As Byte = 0
    Private _reserved_16 As UShort = 0
    Private _reserved_64 As ULong = 0
    Private _header_packet() As Byte


    Public ReadOnly Property Command As UInteger
        Get
            Return _type
        End Get
    End Property

    Public Sub New(ByVal type As String,
                   ByVal target As ULong,
                   Optional ByVal level As UShort = 0,
                   Optional ByVal duration As UInteger = 0,
                   Optional ByVal hue As UShort = 0,
                   Optional ByVal saturation As UShort = 0,
                   Optional ByVal brightness As UShort = 0,
                   Optional ByVal kelvin As UShort = 0,
                   Optional ByVal transient As Byte = 0,
                   Optional ByVal period As UInteger = 0,
                   Optional ByVal cycles As Single = 0,
                   Optional ByVal duty_cycle As Short = 0,
                   Optional ByVal waveform As Byte = 0,
                   Optional ByVal infrared As UShort = 0)
        ' type arrives as text and is converted to the numeric packet type here, so it must hold a
        ' number that fits a UShort, such as a LIFXPacketType value.
        _type = type
        _target = target
        _level = level
        _duration = duration
        _hue = hue
        _saturation = saturation
        _brightness = brightness
        _kelvin = kelvin
        _transient = transient
        _period = period
        _cycles = cycles
        _duty_cycle = duty_cycle
        _waveform = waveform
        _infrared = infrared
        _attempts = 0
        ' Next(Short.MaxValue) yields 0 to 32766, so the four source bytes never use their upper
        ' bits.
        _source = _r.Next(Short.MaxValue)

        ' Must run last, because BuildHeaderPacket reads every field set above.
        _header_packet = BuildHeaderPacket()
    End Sub

    ''' <summary>
    ''' Lays out a 36-byte header followed by a payload chosen by _type. On any exception
    ''' ProcessError is called and the bytes built so far are still returned.
    ''' </summary>
    Private Function BuildHeaderPacket() As Byte()
        Dim packet() As Byte = New Byte(35) {}

        Try
            Dim size As UShort = 36

            ' Picks the total length and header flags: 36 header bytes plus 2 for SetPower and
            ' LightSetInfrared, 6 for LightSetPower, 13 for LightSetColor and 22 for
            ' LightSetWaveform. Any other type is header only.
            Select Case _type
                Case LIFXPacketType.GetService
                    _tagged = 1
                Case LIFXPacketType.LightGetInfrared
                    _res_required = 1
                Case LIFXPacketType.SetPower
                    _ack_required = 1
                    _res_required = 1
                    size = 38
                Case LIFXPacketType.LightSetPower
                    _ack_required = 1
                    _res_required = 1
                    size = 42
                Case LIFXPacketType.LightSetColor
                    _ack_required = 1
                    _res_required = 1
                    size = 49
                Case LIFXPacketType.LightSetWaveform
                    _ack_required = 1
                    _res_required = 1
                    size = 58
                Case LIFXPacketType.LightSetInfrared
                    _ack_required = 1
                    _res_required = 1
                    size = 38
            End Select


            ' ReDim without Preserve swaps in a fresh zero-filled array of the chosen length, so
            ' reserved and unwritten bytes stay zero.
            ReDim packet(0 To size - 1)
            ' BitConverter writes in the machine's byte order, little-endian on the usual
            ' platforms, here and for every field below.
            BitConverter.GetBytes(size).CopyTo(packet, 0)
            ' Bits 14-15 stay zero, bit 13 carries _tagged, bit 12 is set and 1024 fills the low
            ' bits, giving 5120 normally and 13312 for GetService.
            BitConverter.GetBytes(CType(CType(0, UShort) << 14 Or CType(_tagged, UShort) << 13 Or 1 << 12 Or 1024, UShort)).CopyTo(packet, 2)
            BitConverter.GetBytes(_source).CopyTo(packet, 4)
            BitConverter.GetBytes(_target).CopyTo(packet, 8)
            BitConverter.GetBytes(_reserved_64).CopyTo(packet, 16)
            ' Ack-required is bit 2 and response-required bit 1, so the Set commands give 6 and
            ' LightGetInfrared gives 2.
            Dim f As Integer = _ack_required << 2 Or _res_required << 1
            BitConverter.GetBytes(CShort(f)).CopyTo(packet, 22)
            ' Each write is two bytes, so together they leave f in both byte 22 and byte 23. The
            ' zero that lands in byte 24 is covered again by the next line.
            BitConverter.GetBytes(CShort(f)).CopyTo(packet, 23)
            BitConverter.GetBytes(_reserved_64).CopyTo(packet, 24)
            BitConverter.GetBytes(_type).CopyTo(packet, 32)
            BitConverter.GetBytes(_reserved_16).CopyTo(packet, 34)

            ' Fields are written in ascending offset order on purpose. Each CShort of a one-byte
            ' value writes a zero high byte that the following field overwrites. So LightSetColor
            ' keeps only byte 36 reserved, with hue at 37-38. LightSetWaveform puts transient at
            ' 37, hue at 38 and the waveform in the last byte, 57.
            Select Case _type
                Case LIFXPacketType.SetPower
                    BitConverter.GetBytes(_level).CopyTo(packet, 36)
                Case LIFXPacketType.LightSetPower
                    BitConverter.GetBytes(_level).CopyTo(packet, 36)
                    BitConverter.GetBytes(_duration).CopyTo(packet, 38)
                Case LIFXPacketType.LightSetColor
                    BitConverter.GetBytes(CShort(_reserved_8)).CopyTo(packet, 36)
                    BitConverter.GetBytes(_hue).CopyTo(packet, 37)
                    BitConverter.GetBytes(_saturation).CopyTo(packet, 39)
                    BitConverter.GetBytes(_brightness).CopyTo(packet, 41)
                    BitConverter.GetBytes(_kelvin).CopyTo(packet, 43)
                    BitConverter.GetBytes(_duration).CopyTo(packet, 45)
                Case LIFXPacketType.LightSetWaveform
                    BitConverter.GetBytes(CShort(_reserved_8)).CopyTo(packet, 36)
                    BitConverter.GetBytes(CShort(_transient)).CopyTo(packet, 37)
                    BitConverter.GetBytes(_hue).CopyTo(packet, 38)
                    BitConverter.GetBytes(_saturation).CopyTo(packet, 40)
                    BitConverter.GetBytes(_brightness).CopyTo(packet, 42)
                    BitConverter.GetBytes(_kelvin).CopyTo(packet, 44)
                    BitConverter.GetBytes(_period).CopyTo(packet, 46)
                    BitConverter.GetBytes(_cycles).CopyTo(packet, 50)
                    BitConverter.GetBytes(_duty_cycle).CopyTo(packet, 54)
                    BitConverter.GetBytes(CShort(_waveform)).CopyTo(packet, 56)
                Case LIFXPacketType.LightSetInfrared
                    BitConverter.GetBytes(_infrared).CopyTo(packet, 36)
            End Select
        Catch ex As Exception
            ProcessError(ex, "BuildPacket()")
        End Try

        Return packet
    End Function

    Public ReadOnly Property Source As ULong
        Get
            Return _source
        End Get
    End Property

    Public ReadOnly Property Target As ULong
        Get
            Return _target
        End Get
    End Property

    Public Property Attempts As Byte
        Get
            Return _attempts
        End Get
        Set(value As Byte)
            _attempts = value
        End Set
    End Property

    Public ReadOnly Property HeaderPacket As Byte()
        Get
            Return _header_packet
        End Get
    End Property
End Class
