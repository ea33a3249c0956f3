' Stand-in for LIFX lights: one UDP socket on 127.0.0.1 plays one or more lights with the LIFX LAN
' protocol. It answers the messages a light answers, applies the set messages to its state, sends an
' Acknowledgement when one is asked for, and prints each message it received and its state after it.
' Usage: LifxLight.exe [PORT] "LABEL,GROUP,LOCATION,PRODUCT" ...   (port 56700 when none is given)
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Class Light
    Public Mac As ULong
    Public Label As String
    Public Group As String
    Public Location As String
    Public Product As UInteger
    Public Power As UShort
    Public Hue As UShort
    Public Saturation As UShort
    Public Brightness As UShort = 65535
    Public Kelvin As UShort = 3500
    Public Infrared As UShort
    Public Waveform As String = "none"

    Public Overrides Function ToString() As String
        Return String.Format("{0}: power {1} hue {2} saturation {3} brightness {4} kelvin {5} infrared {6} waveform {7} label ""{0}"" group ""{8}"" location ""{9}""",
                             Label, Power, Hue, Saturation, Brightness, Kelvin, Infrared, Waveform, Group, Location)
    End Function
End Class

Module LifxLight
    Private ReadOnly Lights As New List(Of Light)
    Private ReadOnly Started As Date = Now
    Private Socket As UdpClient
    Private Port As Integer = 56700
    Private Received As UInteger
    Private Sent As UInteger

    Private ReadOnly Names As New Dictionary(Of Integer, String) From {
        {2, "GetService"}, {14, "GetHostFirmware"}, {16, "GetWifiInfo"}, {23, "GetLabel"}, {32, "GetVersion"},
        {34, "GetInfo"}, {48, "GetLocation"}, {51, "GetGroup"}, {101, "LightGet"}, {102, "LightSetColor"},
        {103, "LightSetWaveform"}, {117, "LightSetPower"}, {120, "LightGetInfrared"}}
    Private ReadOnly Waveforms As String() = {"saw", "sine", "half sine", "triangle", "pulse"}

    Sub Main(args As String())
        For Each arg In args
            If IsNumeric(arg) Then
                Port = Integer.Parse(arg)
                Continue For
            End If
            Dim f = arg.Split(","c)
            Lights.Add(New Light With {.Label = f(0), .Group = f(1), .Location = f(2), .Product = UInteger.Parse(f(3)),
                                       .Mac = BitConverter.ToUInt64(New Byte() {&HD0, &H73, &HD5, 0, 0, CByte(Lights.Count + 1), 0, 0}, 0)})
        Next
        Socket = New UdpClient(New IPEndPoint(IPAddress.Loopback, Port))
        For Each l In Lights
            Console.WriteLine("LIFX light stand-in {0} ({1}) on 127.0.0.1:{2}", l.Label, BitConverter.ToString(BitConverter.GetBytes(l.Mac), 0, 6), Port)
        Next
        Do
            Dim remote As New IPEndPoint(IPAddress.Any, 0)
            Dim packet = Socket.Receive(remote)
            Received += 1UI
            If packet.Length >= 36 Then Handle(packet, remote)
        Loop
    End Sub

    Private Sub Handle(packet As Byte(), remote As IPEndPoint)
        Dim tagged = (BitConverter.ToUInt16(packet, 2) And &H2000) <> 0
        Dim target = BitConverter.ToUInt64(packet, 8)
        Dim type As Integer = BitConverter.ToUInt16(packet, 32)
        Dim ackRequired = (packet(22) And 2) <> 0
        Dim resRequired = (packet(22) And 1) <> 0
        For Each l In Lights.FindAll(Function(x) tagged OrElse target = 0 OrElse x.Mac = target)
            Console.WriteLine("{0} <- {1} ({2}) from {3}", l.Label, If(Names.ContainsKey(type), Names(type), "?"), type, remote)
            Dim reply As Byte() = Nothing
            Dim replyType As Integer = 0
            Select Case type
                Case 2
                    replyType = 3 : reply = Concat({1}, BitConverter.GetBytes(CUInt(Port)))
                Case 14
                    replyType = 15 : reply = Concat(New Byte(15) {}, BitConverter.GetBytes(CUInt(3 << 16 Or 70)))
                Case 16
                    replyType = 17 : reply = Concat(BitConverter.GetBytes(0.0001F), BitConverter.GetBytes(Sent), BitConverter.GetBytes(Received), New Byte(1) {})
                Case 23
                    replyType = 25 : reply = Field(l.Label, 32)
                Case 117
                    ' The duration that follows the level is not read, so power changes at once
                    ' here, where a real LIFX light fades to the new level over that many
                    ' milliseconds.
                    l.Power = BitConverter.ToUInt16(packet, 36)
                    If resRequired Then replyType = 118 : reply = BitConverter.GetBytes(l.Power)
                Case 32
                    replyType = 33 : reply = Concat(BitConverter.GetBytes(1UI), BitConverter.GetBytes(l.Product), BitConverter.GetBytes(0UI))
                Case 34
                    Dim nowNs = CULng((Date.UtcNow - New Date(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).Ticks) * 100UL
                    replyType = 35 : reply = Concat(BitConverter.GetBytes(nowNs), BitConverter.GetBytes(CULng((Now - Started).Ticks) * 100UL), New Byte(7) {})
                Case 48
                    replyType = 50 : reply = Concat(New Byte(15) {}, Field(l.Location, 32), New Byte(7) {})
                Case 51
                    replyType = 53 : reply = Concat(New Byte(15) {}, Field(l.Group, 32), New Byte(7) {})
                Case 102
                    ' The duration at byte 45 is ignored, so the colour takes effect at once,
                    ' whereas a real light fades to it over that many milliseconds.
                    l.Hue = BitConverter.ToUInt16(packet, 37)
                    l.Saturation = BitConverter.ToUInt16(packet, 39)
                    l.Brightness = BitConverter.ToUInt16(packet, 41)
                    l.Kelvin = BitConverter.ToUInt16(packet, 43)
                Case 103
                    Dim transient = packet(37) <> 0
                    l.Waveform = String.Format("{0} to hue {1} saturation {2} brightness {3} kelvin {4} period {5} ms cycles {6} skew {7}{8}",
                        If(packet(56) < Waveforms.Length, Waveforms(packet(56)), "?"), BitConverter.ToUInt16(packet, 38), BitConverter.ToUInt16(packet, 40),
                        BitConverter.ToUInt16(packet, 42), BitConverter.ToUInt16(packet, 44), BitConverter.ToUInt32(packet, 46),
                        BitConverter.ToSingle(packet, 50), BitConverter.ToInt16(packet, 54), If(transient, " transient", ""))
                    ' A waveform that is not transient leaves the light at its colour.
                    If Not transient Then
                        l.Hue = BitConverter.ToUInt16(packet, 38)
                        l.Saturation = BitConverter.ToUInt16(packet, 40)
                        l.Brightness = BitConverter.ToUInt16(packet, 42)
                        l.Kelvin = BitConverter.ToUInt16(packet, 44)
                    End If
                Case 120
                    replyType = 121 : reply = BitConverter.GetBytes(l.Infrared)
            End Select
            Select Case type
                Case 101, 102, 103
                    If type = 101 OrElse resRequired Then
                        replyType = 107
                        reply = Concat(BitConverter.GetBytes(l.Hue), BitConverter.GetBytes(l.Saturation), BitConverter.GetBytes(l.Brightness),
                                       BitConverter.GetBytes(l.Kelvin), New Byte(1) {}, BitConverter.GetBytes(l.Power), Field(l.Label, 32), New Byte(7) {})
                    End If
            End Select
            If ackRequired Then Send(l, packet, 45, New Byte() {}, remote)
            If reply IsNot Nothing Then Send(l, packet, replyType, reply, remote)
            Console.WriteLine(l)
        Next
    End Sub

    ''' <summary>Sends a message from the light, with the request's source and sequence.</summary>
    Private Sub Send(l As Light, request As Byte(), type As Integer, payload As Byte(), remote As IPEndPoint)
        Dim packet(35 + payload.Length) As Byte
        BitConverter.GetBytes(CUShort(packet.Length)).CopyTo(packet, 0)
        BitConverter.GetBytes(CUShort(&H1400)).CopyTo(packet, 2)
        Array.Copy(request, 4, packet, 4, 4)
        BitConverter.GetBytes(l.Mac).CopyTo(packet, 8)
        packet(23) = request(23)
        BitConverter.GetBytes(CUShort(type)).CopyTo(packet, 32)
        payload.CopyTo(packet, 36)
        Socket.Send(packet, packet.Length, remote)
        Sent += 1UI
    End Sub

    Private Function Concat(ParamArray parts As Byte()()) As Byte()
        Return parts.SelectMany(Function(p) p).ToArray
    End Function

    Private Function Field(value As String, size As Integer) As Byte()
        Dim bytes(size - 1) As Byte
        Dim text = Encoding.UTF8.GetBytes(value)
        Array.Copy(text, bytes, Math.Min(size, text.Length))
        Return bytes
    End Function
End Module
