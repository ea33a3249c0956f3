' Stand-in for HomeSeer's HSCF assembly: the connection between HomeSeer and a plug-in's process.
' It carries calls both ways over TCP with .NET Remoting: the plug-in gets a reference to HomeSeer's
' application object and hands HomeSeer a reference to its own plug-in object.
Imports System.Collections
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Runtime.Serialization.Formatters
Imports HSCF.Communication.Scs.Communication
Imports HSCF.Communication.Scs.Communication.EndPoints
Imports HSCF.Communication.ScsServices.Service

Namespace HSCF.Communication.Scs.Communication
    Public Enum CommunicationStates
        Connected
        Disconnected
    End Enum
End Namespace

Namespace HSCF.Communication.Scs.Communication.Messages
    ''' <summary>The name under which HomeSeer's side of a connection is published.</summary>
    Public Module ScsMessageNames
        Public Const ServiceUri As String = "HSCF"
    End Module
End Namespace

Namespace HSCF.Communication.Scs.Communication.EndPoints
    Public MustInherit Class ScsEndPoint
        Public ReadOnly IpAddress As String
        Public ReadOnly TcpPort As Integer
        Protected Sub New(ipAddress As String, port As Integer)
            Me.IpAddress = ipAddress
            Me.TcpPort = port
        End Sub

        ''' <summary>Registers this process's TCP channel once: it listens on the given port for calls.</summary>
        Friend Shared Sub RegisterChannel(bindTo As String, port As Integer)
            SyncLock GetType(ScsEndPoint)
                If ChannelServices.GetChannel("tcp") IsNot Nothing Then Return
                Dim props As New Hashtable From {{"port", port}, {"bindTo", bindTo}, {"machineName", bindTo}}
                Dim server As New BinaryServerFormatterSinkProvider With {.TypeFilterLevel = TypeFilterLevel.Full}
                ChannelServices.RegisterChannel(New TcpChannel(props, New BinaryClientFormatterSinkProvider, server), False)
            End SyncLock
        End Sub
    End Class
End Namespace

Namespace HSCF.Communication.Scs.Communication.EndPoints.Tcp
    Public Class ScsTcpEndPoint
        Inherits ScsEndPoint
        Public Sub New(ipAddress As String, port As Integer)
            MyBase.New(ipAddress, port)
        End Sub
    End Class
End Namespace

Namespace HSCF.Communication.ScsServices.Service

    ''' <summary>Base of an object that is used from the other process by reference; it never expires.</summary>
    Public Class ScsService
        Inherits MarshalByRefObject
        Public Overrides Function InitializeLifetimeService() As Object
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' HomeSeer's side: publishes the service object on an end point; each client that connects
    ''' hands in its own object, which ClientConnected receives.
    ''' </summary>
    Public Class ScsServiceHost
        Inherits ScsService
        Private ReadOnly Service As Object
        Public Event ClientConnected(client As Object)

        Public Sub New(endPoint As ScsEndPoint, service As Object)
            Me.Service = service
            ScsEndPoint.RegisterChannel(endPoint.IpAddress, endPoint.TcpPort)
            RemotingServices.Marshal(Me, Messages.ServiceUri)
        End Sub

        Public Function Connect(client As Object) As Object
            RaiseEvent ClientConnected(client)
            Return Service
        End Function

        Public Sub Ping()
        End Sub
    End Class

End Namespace

Namespace HSCF.Communication.ScsServices.Client

    Public Interface IScsServiceClient(Of T)
        Sub Connect()
        Sub Disconnect()
        ReadOnly Property ServiceProxy As T
        ReadOnly Property CommunicationState As CommunicationStates
    End Interface

    Public NotInheritable Class ScsServiceClientBuilder
        Public Shared Function CreateClient(Of T)(endPoint As ScsEndPoint, clientObject As Object) As IScsServiceClient(Of T)
            Return New ScsServiceClient(Of T)(endPoint, clientObject)
        End Function
    End Class

    Friend Class ScsServiceClient(Of T)
        Implements IScsServiceClient(Of T)
        Private ReadOnly EndPoint As ScsEndPoint
        Private ReadOnly ClientObject As Object
        Private Host As ScsServiceHost
        Private Proxy As T

        Public Sub New(endPoint As ScsEndPoint, clientObject As Object)
            Me.EndPoint = endPoint
            Me.ClientObject = clientObject
        End Sub

        Public Sub Connect() Implements IScsServiceClient(Of T).Connect
            ' Calls back to this process arrive on a free port of the address that reaches HomeSeer.
            ScsEndPoint.RegisterChannel(If(EndPoint.IpAddress = "127.0.0.1", EndPoint.IpAddress, "0.0.0.0"), 0)
            Host = CType(Activator.GetObject(GetType(ScsServiceHost), String.Format("tcp://{0}:{1}/{2}", EndPoint.IpAddress, EndPoint.TcpPort, Messages.ServiceUri)), ScsServiceHost)
            Proxy = CType(Host.Connect(ClientObject), T)
        End Sub

        Public Sub Disconnect() Implements IScsServiceClient(Of T).Disconnect
            Host = Nothing
        End Sub

        Public ReadOnly Property ServiceProxy As T Implements IScsServiceClient(Of T).ServiceProxy
            Get
                Return Proxy
            End Get
        End Property

        Public ReadOnly Property CommunicationState As CommunicationStates Implements IScsServiceClient(Of T).CommunicationState
            Get
                Try
                    Host.Ping()
                    Return CommunicationStates.Connected
                Catch ex As Exception
                    Return CommunicationStates.Disconnected
                End Try
            End Get
        End Property
    End Class

End Namespace
