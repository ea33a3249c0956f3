' Enumerations for LIFX triggers, transient colour choice, waveforms and power states, with each
' member tagged with a Description attribute that holds its readable label.
Imports System.ComponentModel
#Region "LIFX Trigger enumerations"

Public Enum LIFXTriggers

    <Description("Weather Alert")> WeatherAlert = 1

End Enum

#End Region

#Region "LIFX Transient color enumeration"

Public Enum LIFXTransient

    <Description("Last Effect Color")> LastColor = 0
    <Description("Previous Color")> PreviousColor = 1

End Enum

#End Region

#Region "LIFX Wave form enumeration"

Public Enum LIFXWaveform

    <Description("Saw")> Saw = 0
    <Description("Sine")> Sine = 1
    <Description("HalfSine")> HalfSine = 2
    <Description("Triangle")> Triangle = 3
    <Description("Pulse")> Pulse = 4

End Enum

#End Region

#Region "LIFX power state enumeration"

Public Enum LIFXPowerStates

    <Description("Off")> PowerOff = &H0
    ''' <summary>
    ''' On is the full 16-bit value 65535 and Off is zero, and this enumeration defines no levels in
    ''' between.
    ''' </summary>
    <Description("On")> PowerOn = &HFFFF

End Enum

#End Region
