''' <summary>
''' Immutable record that pairs a numeric value with a status text, an image string and an integer
''' type. All four are set once through the constructor and can only be read afterwards, since no
''' member changes them.
''' </summary>
Public Class hspi_device_pairs

    Private _value As Double = 0
    Private _status As String = ""
    Private _image As String = ""
    Private _type As Integer = 0

    Public ReadOnly Property Value As Double
        Get
            Return _value
        End Get
    End Property

    Public ReadOnly Property Status As String
        Get
            Return _status
        End Get
    End Property

    Public ReadOnly Property Image As String
        Get
            Return _image
        End Get
    End Property

    Public ReadOnly Property Type As Integer
        Get
            Return _type
        End Get
    End Property

    Public Sub New(ByVal Value As Double, ByVal Status As String, ByVal Image As String, ByVal Type As Integer)
        _value = Value
        _status = Status
        _image = Image
        _type = Type
    End Sub
End Class
