' Stand-in for HomeSeer HS3, the host program that runs plug-ins. It does HomeSeer's part for one
' plug-in on this machine: it listens on 127.0.0.1 for the plug-in's connection, calls InitIO, keeps
' devices (saved under Config/), INI files under Config/ and event data in memory, and reads typed
' commands from standard input, one a line, printing each answer and then the line "hs>".
Imports System.Collections.Specialized
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text
Imports System.Threading
Imports System.Web
Imports HomeSeerAPI
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp
Imports HSCF.Communication.ScsServices.Service
Imports Scheduler.Classes

Public Class HomeSeerApplication
    Inherits ScsService
    Implements IHSApplication

    Public Plugin As IPlugInAPI
    Public ReadOnly Links As New List(Of WebPageDesc)
    Public ReadOnly HelpLinks As New List(Of WebPageDesc)
    ''' <summary>The pages whose requests go to the plug-in.</summary>
    Public ReadOnly Pages As New List(Of String)
    Public ReadOnly Users As New Dictionary(Of String, Integer) From {{"admin", 2}}
    Public LoggedInUser As String = "admin"
    Private ReadOnly AppPath As String
    Private ReadOnly DevicesFile As String
    Private ReadOnly Devices As New SortedDictionary(Of Integer, DeviceClass)
    Private ReadOnly Started As Date = Now
    Private ReadOnly IniLock As New Object

    Public Sub New(appPath As String)
        Me.AppPath = appPath
        Directory.CreateDirectory(Path.Combine(appPath, "Config"))
        DevicesFile = Path.Combine(appPath, "Config", "devices.dat")
        If File.Exists(DevicesFile) Then
            Using fs = File.OpenRead(DevicesFile)
                For Each dv As DeviceClass In CType(New BinaryFormatter().Deserialize(fs), List(Of DeviceClass))
                    Devices(dv.DeviceRef) = dv
                Next
            End Using
        End If
    End Sub

    ''' <summary>The plug-in says it is ready: HomeSeer then starts it with InitIO, on a thread of its own.</summary>
    Public Function Connect(PlugInName As String, PlugInInstance As String) As String Implements IHSApplication.Connect
        Program.Print("plug-in {0} connected", PlugInName)
        Dim t As New Thread(Sub() Program.Print("InitIO returned '{0}'", Plugin.InitIO("")))
        t.Start()
        Return ""
    End Function

    Public Function GetDevice(dvRef As Integer) As DeviceClass
        SyncLock Devices
            Return If(Devices.ContainsKey(dvRef), Devices(dvRef), Nothing)
        End SyncLock
    End Function

    Public Function DeviceList() As List(Of DeviceClass)
        SyncLock Devices
            Return New List(Of DeviceClass)(Devices.Values)
        End SyncLock
    End Function

    Public Function DeviceExistsAddress(Address As String, CaseSensitive As Boolean) As Integer Implements IHSApplication.DeviceExistsAddress
        Dim cmp = If(CaseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
        Dim dv = DeviceList().Find(Function(d) String.Equals(d.DeviceAddress, Address, cmp))
        Return If(dv Is Nothing, -1, dv.DeviceRef)
    End Function

    Public Function DeviceVGP_AddPair(dvRef As Integer, Pair As VSVGPairs.VGPair) As Boolean Implements IHSApplication.DeviceVGP_AddPair
        Dim dv = GetDevice(dvRef)
        If dv Is Nothing Then Return False
        dv.VGPairs.Add(Pair)
        Return True
    End Function

    Public Sub DeviceVGP_ClearAll(dvRef As Integer, TrueConfirm As Boolean) Implements IHSApplication.DeviceVGP_ClearAll
        Dim dv = GetDevice(dvRef)
        If TrueConfirm AndAlso dv IsNot Nothing Then dv.VGPairs.Clear()
    End Sub

    Public Function DeviceVSP_AddPair(dvRef As Integer, Pair As VSVGPairs.VSPair) As Boolean Implements IHSApplication.DeviceVSP_AddPair
        Dim dv = GetDevice(dvRef)
        If dv Is Nothing Then Return False
        dv.VSPairs.Add(Pair)
        Return True
    End Function

    Public Sub DeviceVSP_ClearAll(dvRef As Integer, TrueConfirm As Boolean) Implements IHSApplication.DeviceVSP_ClearAll
        Dim dv = GetDevice(dvRef)
        If TrueConfirm AndAlso dv IsNot Nothing Then dv.VSPairs.Clear()
    End Sub

    Public Function DeviceValueEx(dvRef As Integer) As Double Implements IHSApplication.DeviceValueEx
        Return GetDevice(dvRef).Value
    End Function

    Public Function GetAppPath() As String Implements IHSApplication.GetAppPath
        Return AppPath
    End Function

    Public Function GetDeviceByRef(dvRef As Integer) As DeviceClass Implements IHSApplication.GetDeviceByRef
        Return GetDevice(dvRef)
    End Function

    Public Function GetDeviceEnumerator() As clsDeviceEnumeration Implements IHSApplication.GetDeviceEnumerator
        Return New clsDeviceEnumeration(DeviceList())
    End Function

    Public Function GetDeviceRef(Code As String) As Integer Implements IHSApplication.GetDeviceRef
        Return DeviceExistsAddress(Code, False)
    End Function

    Private Function IniPath(FileName As String) As String
        Return Path.Combine(AppPath, "Config", If(FileName = "", "settings.ini", FileName))
    End Function

    ''' <summary>An INI file as section -> key -> value; a file that is not there reads as empty.</summary>
    Private Function ReadIni(FileName As String) As Dictionary(Of String, Dictionary(Of String, String))
        Dim ini As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
        If Not File.Exists(IniPath(FileName)) Then Return ini
        Dim section As Dictionary(Of String, String) = Nothing
        For Each line In File.ReadAllLines(IniPath(FileName))
            line = line.Trim
            If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                section = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                ini(line.Substring(1, line.Length - 2)) = section
            ElseIf section IsNot Nothing AndAlso line.Contains("=") Then
                section(line.Substring(0, line.IndexOf("="))) = line.Substring(line.IndexOf("=") + 1)
            End If
        Next
        Return ini
    End Function

    Public Function GetINISetting(Section As String, Key As String, Optional DefaultValue As String = "", Optional FileName As String = "") As String Implements IHSApplication.GetINISetting
        SyncLock IniLock
            Dim ini = ReadIni(FileName)
            If ini.ContainsKey(Section) AndAlso ini(Section).ContainsKey(Key) Then Return ini(Section)(Key)
            Return DefaultValue
        End SyncLock
    End Function

    Public Sub SaveINISetting(Section As String, Key As String, Value As String, FileName As String) Implements IHSApplication.SaveINISetting
        SyncLock IniLock
            Dim ini = ReadIni(FileName)
            If Not ini.ContainsKey(Section) Then ini(Section) = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            ini(Section)(Key) = Value
            Dim stb As New StringBuilder
            For Each s In ini
                stb.AppendFormat("[{0}]{1}", s.Key, vbLf)
                For Each kv In s.Value
                    stb.AppendFormat("{0}={1}{2}", kv.Key, kv.Value, vbLf)
                Next
            Next
            File.WriteAllText(IniPath(FileName), stb.ToString)
        End SyncLock
    End Sub

    Public Function GetPageHeader(PageName As String, Title As String, ExtraHead As String, OnLoad As String, HideMenu As Boolean, NoHeader As Boolean, NoFooter As Boolean, NoTitle As Boolean, NoLinks As Boolean) As String Implements IHSApplication.GetPageHeader
        ' Only Title and ExtraHead are used, and every other argument is ignored. HomeSeer builds
        ' its own header and menu, shaped by those flags. This stub gives just a bare html head
        ' and an opening body tag.
        Return String.Format("<html><head><title>{0}</title>{1}</head><body>", HttpUtility.HtmlEncode(Title), ExtraHead)
    End Function

    Public Function GetUsers() As String Implements IHSApplication.GetUsers
        SyncLock Users
            Return String.Join(",", Users.Select(Function(u) u.Key & "|" & u.Value))
        End SyncLock
    End Function

    ''' <summary>This stand-in holds no licence.</summary>
    Public Function IsLicensed() As Boolean Implements IHSApplication.IsLicensed
        Return False
    End Function

    Public Function NewDeviceRef(Name As String) As Integer Implements IHSApplication.NewDeviceRef
        SyncLock Devices
            Dim dvRef = If(Devices.Count = 0, 1, Devices.Keys.Max + 1)
            Devices(dvRef) = New DeviceClass(dvRef, Name)
            Return dvRef
        End SyncLock
    End Function

    Public Function RegisterHelpLink(Desc As WebPageDesc) As Boolean Implements IHSApplication.RegisterHelpLink
        HelpLinks.Add(Desc)
        Return True
    End Function

    Public Function RegisterLink(Desc As WebPageDesc) As Boolean Implements IHSApplication.RegisterLink
        Links.Add(Desc)
        Return True
    End Function

    Public Function RegisterPage(PageName As String, PlugInName As String, PlugInInstance As String) As String Implements IHSApplication.RegisterPage
        Pages.Add(PageName)
        Return ""
    End Function

    Public Sub SaveEventsDevices() Implements IHSApplication.SaveEventsDevices
        SyncLock Devices
            Using fs = File.Create(DevicesFile)
                Call New BinaryFormatter().Serialize(fs, New List(Of DeviceClass)(Devices.Values))
            End Using
        End SyncLock
    End Sub

    Public Sub SetDeviceString(dvRef As Integer, Value As String, ResetValue As Boolean) Implements IHSApplication.SetDeviceString
        GetDevice(dvRef).DevString = Value
    End Sub

    Public Sub SetDeviceValueByRef(dvRef As Integer, Value As Double, Trigger As Boolean) Implements IHSApplication.SetDeviceValueByRef
        Dim dv = GetDevice(dvRef)
        ' Trigger is ignored here. In HomeSeer, passing True lets events that trigger on this
        ' value change fire, but this stub fires nothing and only stores the value and prints it.
        dv.Value = Value
        dv.LastChange = Now
        Program.Print("device {0} ({1}) value {2}", dvRef, dv.DeviceName, Value)
    End Sub

    Public Function SystemUpTime() As String Implements IHSApplication.SystemUpTime
        Return (Now - Started).ToString("d\.hh\:mm\:ss")
    End Function

    Public Function Version() As String Implements IHSApplication.Version
        ' This is a fixed string. HomeSeer reports the version that is actually running.
        Return "3.0.0.0 (stand-in)"
    End Function

    Public Function WEBLoggedInUser() As String Implements IHSApplication.WEBLoggedInUser
        Return LoggedInUser
    End Function

    Public Sub WriteLog(LogType As String, Message As String) Implements IHSApplication.WriteLog
        Program.Print("LOG {0}: {1}", LogType, Message)
    End Sub
End Class

Module Program
    Private App As HomeSeerApplication
    Private ReadOnly ActionData As New Dictionary(Of Integer, Byte())
    Private ReadOnly TriggerData As New Dictionary(Of Integer, Byte())

    Public Sub Print(format As String, ParamArray args As Object())
        SyncLock Console.Out
            Console.WriteLine(format, args)
        End SyncLock
    End Sub

    Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, Integer.Parse(args(0)), 10400)
        App = New HomeSeerApplication(Environment.CurrentDirectory)
        Dim host As New ScsServiceHost(New ScsTcpEndPoint("127.0.0.1", port), App)
        AddHandler host.ClientConnected, Sub(client) App.Plugin = CType(client, IPlugInAPI)
        Print("HomeSeer stand-in listening on 127.0.0.1:{0}, folder {1}", port, Environment.CurrentDirectory)
        Do
            Dim line = Console.ReadLine()
            If line Is Nothing Then line = "quit"
            If line.Trim = "" Then Continue Do
            Try
                Run(line.Trim)
            Catch ex As Exception
                Print("error: {0}", If(ex.InnerException, ex).Message)
            End Try
            Print("hs>")
        Loop
    End Sub

    ''' <summary>The words of a command line: at most count of them, the last holding the rest.</summary>
    Private Function Words(line As String, count As Integer) As String()
        Return line.Split(New Char() {" "c}, count, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Private Function Info(w As String(), data As Dictionary(Of Integer, Byte())) As IPlugInAPI.strTrigActInfo
        Dim ti As New IPlugInAPI.strTrigActInfo
        ti.TANumber = Integer.Parse(w(1))
        ti.UID = Integer.Parse(w(2))
        ti.evRef = ti.UID
        ti.DataIn = If(data.ContainsKey(ti.UID), data(ti.UID), Nothing)
        Return ti
    End Function

    ''' <summary>Posted form data, in a collection that can cross to the plug-in.</summary>
    Private Function Posted(data As String) As NameValueCollection
        Return New NameValueCollection(HttpUtility.ParseQueryString(data))
    End Function

    ''' <summary>A value typed on the command line, as a number where it is one.</summary>
    Private Function Typed(text As String) As Object
        Dim i As Integer, l As Long
        If Integer.TryParse(text, i) Then Return i
        If Long.TryParse(text, l) Then Return l
        Return text
    End Function

    Private Function Show(result As Object) As String
        If result Is Nothing Then Return "(nothing)"
        If TypeOf result Is DataSet Then
            Dim stb As New StringBuilder
            For Each table As DataTable In CType(result, DataSet).Tables
                For Each row As DataRow In table.Rows
                    stb.AppendLine("row: " & String.Join(" | ", row.ItemArray))
                Next
            Next
            Return stb.ToString.TrimEnd
        End If
        Return result.ToString
    End Function

    ''' <summary>True for a page the plug-in registered; for any other it says there is no such page.</summary>
    Private Function Registered(page As String) As Boolean
        If App.Pages.Contains(page) Then Return True
        Print("there is no page {0}", page)
        Return False
    End Function

    Private Sub Run(line As String)
        Dim w = Words(line, 2)
        Dim p = App.Plugin
        Dim rights = App.Users(App.LoggedInUser)
        Select Case w(0).ToLower
            Case "devices"
                For Each dv In App.DeviceList()
                    Print("ref={0} name=""{1}"" address=""{2}"" type=""{3}"" location=""{4}"" location2=""{5}"" value={6} string=""{7}"" relationship={8} misc=({9}) associations=[{10}] vs=[{11}] vg=[{12}]",
                          dv.DeviceRef, dv.DeviceName, dv.DeviceAddress, dv.TypeString, dv.DeviceLocation, dv.DeviceLocation2, dv.Value, dv.DevString,
                          dv.DeviceRelationship, dv.Misc, String.Join(",", dv.Associations), String.Join("; ", dv.VSPairs), String.Join("; ", dv.VGPairs))
                Next
            Case "control"
                w = Words(line, 3)
                Dim ctl As New CAPI.CAPIControl With {.Ref = Integer.Parse(w(1)), .ControlValue = Double.Parse(w(2))}
                p.SetIOMulti(New List(Of CAPI.CAPIControl) From {ctl})
                Print("SetIOMulti sent ref {0} value {1}", ctl.Ref, ctl.ControlValue)
            Case "user"
                w = Words(line, 3)
                SyncLock App.Users
                    App.Users(w(1)) = Integer.Parse(w(2))
                End SyncLock
                App.LoggedInUser = w(1)
                Print("logged in as {0}, rights {1}", w(1), w(2))
            Case "page"
                w = Words(line, 3)
                If Registered(w(1)) Then Print(p.GetPagePlugin(w(1), App.LoggedInUser, rights, If(w.Length > 2, w(2), "")))
            Case "post"
                w = Words(line, 3)
                If Registered(w(1)) Then Print(p.PostBackProc(w(1), If(w.Length > 2, w(2), ""), App.LoggedInUser, rights))
            Case "config"
                Print(p.ConfigDevice(Integer.Parse(w(1)), App.LoggedInUser, rights, False))
            Case "configpost"
                w = Words(line, 3)
                Print(p.ConfigDevicePost(Integer.Parse(w(1)), If(w.Length > 2, w(2), ""), App.LoggedInUser, rights).ToString)
            Case "links"
                For Each l In App.Links
                    Print("page link={0} text=""{1}"" title=""{2}"" plugin={3}", l.link, l.linktext, l.page_title, l.plugInName)
                Next
                For Each l In App.HelpLinks
                    Print("help link={0} text=""{1}"" plugin={2}", l.link, l.linktext, l.plugInName)
                Next
            Case "actions"
                For i = 1 To p.ActionCount
                    Print("action {0}: {1}", i, p.ActionName(i))
                Next
            Case "actionui"
                Print(p.ActionBuildUI("", Info(Words(line, 3), ActionData)))
            Case "actionpost"
                w = Words(line, 4)
                Dim ret = p.ActionProcessPostUI(Posted(If(w.Length > 3, w(3), "")), Info(w, ActionData))
                ActionData(ret.TrigActInfo.UID) = ret.DataOut
                Dim ti = Info(w, ActionData)
                Print("configured={0}", p.ActionConfigured(ti))
                Print(p.ActionFormatUI(ti))
            Case "runaction"
                Print("HandleAction returned {0}", p.HandleAction(Info(Words(line, 3), ActionData)))
            Case "triggers"
                Print("HasTriggers={0}", p.HasTriggers)
                For i = 1 To p.TriggerCount
                    Print("trigger {0}: {1} ({2} sub-triggers)", i, p.TriggerName(i), p.SubTriggerCount(i))
                Next
            Case "triggerui"
                Print(p.TriggerBuildUI("", Info(Words(line, 3), TriggerData)))
            Case "triggerpost"
                w = Words(line, 4)
                Dim ret = p.TriggerProcessPostUI(Posted(If(w.Length > 3, w(3), "")), Info(w, TriggerData))
                TriggerData(ret.TrigActInfo.UID) = ret.DataOut
                Dim ti = Info(w, TriggerData)
                Print("configured={0}", p.TriggerConfigured(ti))
                Print(p.TriggerFormatUI(ti))
            Case "function"
                Dim parms As Object() = If(w.Length > 1 AndAlso Words(w(1), 2).Length > 1, {Typed(Words(w(1), 2)(1))}, Nothing)
                Print(Show(p.PluginFunction(Words(w(1), 2)(0), parms)))
            Case "property"
                Dim pw = Words(w(1), 2)
                If pw.Length > 1 Then
                    p.PluginPropertySet(pw(0), Typed(pw(1)))
                    Print("set {0} to {1}", pw(0), pw(1))
                Else
                    Print(Show(p.PluginPropertyGet(pw(0), Nothing)))
                End If
            Case "quit"
                If p IsNot Nothing Then p.ShutdownIO()
                Print("ShutdownIO done, HomeSeer stand-in ends.")
                Environment.Exit(0)
            Case Else
                Print("unknown command: {0}", w(0))
        End Select
    End Sub
End Module
