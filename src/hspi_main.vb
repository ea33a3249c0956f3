Imports System.Threading
Imports HSCF.Communication.Scs.Communication
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Client

Module hspi_main

    Public hs As IHSApplication
    ''' <summary>The plug-in object that HomeSeer drives.</summary>
    Public hspi_instance As HSPI
    Public bShutDown As Boolean = False

    ''' <summary>
    ''' Connects to HomeSeer (arguments server=ADDRESS and instance=NAME), hands it the plug-in
    ''' object and waits until ShutdownIO or a lost connection.
    ''' </summary>
    Sub Main(ByVal args As String())
        Dim strServer As String = "127.0.0.1"
        Dim strInstance As String = ""
        For Each arg As String In args
            Dim parts() As String = arg.Split("=".ToCharArray, 2)
            If parts.Length < 2 Then Continue For
            Select Case parts(0).ToLower
                Case "server" : strServer = parts(1)
                Case "instance" : strInstance = parts(1)
            End Select
        Next

        hspi_instance = New HSPI
        hspi_instance.instance = strInstance
        Dim client = ScsServiceClientBuilder.CreateClient(Of IHSApplication)(New ScsTcpEndPoint(strServer, 10400), hspi_instance)
        Try
            Console.WriteLine("Connecting to HomeSeer at {0} ...", strServer)
            client.Connect()
            hs = client.ServiceProxy
            hs.Connect(hspi_instance.Name, strInstance)
        Catch ex As Exception
            Console.WriteLine("Cannot connect to HomeSeer at {0}: {1}", strServer, ex.Message)
            Environment.Exit(1)
        End Try
        Console.WriteLine("Connected to HomeSeer.")

        Do
            Thread.Sleep(250)
        Loop While client.CommunicationState = CommunicationStates.Connected AndAlso Not bShutDown

        Console.WriteLine(If(bShutDown, "The plug-in was shut down.", "The connection to HomeSeer was lost."))
        client.Disconnect()
        Environment.Exit(0)
    End Sub

    ''' <summary>The web user roles allowed on the plug-in's pages (HomeSeer's rights bits); Admin by default.</summary>
    Public Function WEBUserRolesAuthorized() As Integer
        Return Integer.Parse(hs.GetINISetting("WEBUsers", "AuthorizedRoles", "2", hspi_plugin.gINIFile))
    End Function

    ''' <summary>True when the user's rights hold one of the roles, or the user is an admin (bit 2).</summary>
    Public Function WEBUserIsAuthorized(ByVal LoggedInUser As String, ByVal USER_ROLES_AUTHORIZED As Integer) As Boolean
        For Each strUser As String In hs.GetUsers().Split(","c)
            Dim parts() As String = strUser.Split("|"c)
            If parts.Length = 2 AndAlso parts(0) = LoggedInUser Then
                Dim userRights As Integer = Integer.Parse(parts(1))
                Return (userRights And 2) <> 0 OrElse (userRights And USER_ROLES_AUTHORIZED) <> 0
            End If
        Next
        Return False
    End Function

End Module
