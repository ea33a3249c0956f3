' Holds one product's pid, name and colour-support flag, which the constructor fills and the
' matching properties can replace. Unlike the deserialized Product type, it is built directly from
' values. _vid starts at 1 and nothing here exposes or changes it.
Imports HomeSeerAPI

Imports System.Web.Script.Serialization

Public Class hspi_lifx_products
    Dim _vid As Integer = 1
    Dim _pid As Integer = 0
    Dim _name As String = String.Empty
    Dim _color As Boolean = False


    Public Sub New(ByVal pid As Integer, ByVal name As String, ByVal color As Boolean)
        Me._pid = pid
        Me._name = name
        Me._color = color
    End Sub
    Public Property pid As Integer
        Get
            Return Me._pid
        End Get
        Set(ByVal value As Integer)
            Me._pid = value
        End Set
    End Property
    Public Property name As String
        Get
            Return Me._name
        End Get
        Set(ByVal value As String)
            Me._name = value
        End Set
    End Property
    Public Property color As Boolean
        Get
            Return Me._color
        End Get
        Set(ByVal value As Boolean)
            Me._color = value
        End Set
    End Property
End Class
