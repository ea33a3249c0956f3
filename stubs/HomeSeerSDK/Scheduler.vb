' Stand-in for HomeSeer's Scheduler assembly: the device class, the device enumeration, the jQuery
' controls and the page builder, with only the members that the plug-in calls. The controls render
' plain HTML from what they were given.
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Web
Imports HomeSeerAPI

Namespace Scheduler.Classes

    ''' <summary>
    ''' One HomeSeer device. It lives in the HomeSeer process; the plug-in gets a remote reference,
    ''' so each property it sets lands in HomeSeer at once.
    ''' </summary>
    <Serializable()> Public Class DeviceClass
        Inherits MarshalByRefObject

        Public ReadOnly DeviceRef As Integer
        Public DeviceName As String = ""
        Public DeviceAddress As String = ""
        Public TypeString As String = ""
        Public DeviceLocation As String = ""
        Public DeviceLocation2 As String = ""
        Public DeviceInterface As String = ""
        Public DeviceInstance As String = ""
        Public Value As Double
        Public DevString As String = ""
        Public Misc As Enums.dvMISC
        Public DeviceRelationship As Enums.eRelationship
        Public Associations As New List(Of Integer)
        Public VSPairs As New List(Of VSVGPairs.VSPair)
        Public VGPairs As New List(Of VSVGPairs.VGPair)
        Public DeviceType As DeviceTypeInfo_m.DeviceTypeInfo
        Public LastChange As Date
        Public StatusSupport As Boolean

        Public Sub New(dvRef As Integer, dvName As String)
            DeviceRef = dvRef
            DeviceName = dvName
        End Sub

        Public Overrides Function InitializeLifetimeService() As Object
            Return Nothing
        End Function

        Public ReadOnly Property Ref(hs As IHSApplication) As Integer
            Get
                Return DeviceRef
            End Get
        End Property
        Public Property Name(hs As IHSApplication) As String
            Get
                Return DeviceName
            End Get
            Set(value As String)
                DeviceName = value
            End Set
        End Property
        Public Property Address(hs As IHSApplication) As String
            Get
                Return DeviceAddress
            End Get
            Set(value As String)
                DeviceAddress = value
            End Set
        End Property
        Public Property Device_Type_String(hs As IHSApplication) As String
            Get
                Return TypeString
            End Get
            Set(value As String)
                TypeString = value
            End Set
        End Property
        Public Property Location(hs As IHSApplication) As String
            Get
                Return DeviceLocation
            End Get
            Set(value As String)
                DeviceLocation = value
            End Set
        End Property
        Public Property Location2(hs As IHSApplication) As String
            Get
                Return DeviceLocation2
            End Get
            Set(value As String)
                DeviceLocation2 = value
            End Set
        End Property
        Public Property [Interface](hs As IHSApplication) As String
            Get
                Return DeviceInterface
            End Get
            Set(value As String)
                DeviceInterface = value
            End Set
        End Property
        Public Property InterfaceInstance(hs As IHSApplication) As String
            Get
                Return DeviceInstance
            End Get
            Set(value As String)
                DeviceInstance = value
            End Set
        End Property
        Public Property Relationship(hs As IHSApplication) As Enums.eRelationship
            Get
                Return DeviceRelationship
            End Get
            Set(value As Enums.eRelationship)
                DeviceRelationship = value
            End Set
        End Property
        Public Property DeviceType_Set(hs As IHSApplication) As DeviceTypeInfo_m.DeviceTypeInfo
            Get
                Return DeviceType
            End Get
            Set(value As DeviceTypeInfo_m.DeviceTypeInfo)
                DeviceType = value
            End Set
        End Property
        Public Property Last_Change(hs As IHSApplication) As Date
            Get
                Return LastChange
            End Get
            Set(value As Date)
                LastChange = value
            End Set
        End Property
        Public Property Status_Support(hs As IHSApplication) As Boolean
            Get
                Return StatusSupport
            End Get
            Set(value As Boolean)
                StatusSupport = value
            End Set
        End Property

        Public Sub MISC_Set(hs As IHSApplication, flag As Enums.dvMISC)
            Misc = Misc Or flag
        End Sub
        Public Sub MISC_Clear(hs As IHSApplication, flag As Enums.dvMISC)
            Misc = Misc And Not flag
        End Sub
        Public Sub AssociatedDevice_Add(hs As IHSApplication, dvRef As Integer)
            If Not Associations.Contains(dvRef) Then Associations.Add(dvRef)
        End Sub
        Public Sub AssociatedDevice_ClearAll(hs As IHSApplication)
            Associations.Clear()
        End Sub
    End Class

    ''' <summary>Walks a snapshot of HomeSeer's devices.</summary>
    Public Class clsDeviceEnumeration
        Inherits MarshalByRefObject

        Private ReadOnly Devices As List(Of DeviceClass)
        Private Position As Integer

        Public Sub New(Devices As IEnumerable(Of DeviceClass))
            Me.Devices = New List(Of DeviceClass)(Devices)
        End Sub
        Public ReadOnly Property Finished As Boolean
            Get
                Return Position >= Devices.Count
            End Get
        End Property
        Public Function GetNext() As DeviceClass
            If Finished Then Return Nothing
            Position += 1
            Return Devices(Position - 1)
        End Function
    End Class

End Namespace

Namespace Scheduler

    ''' <summary>The accessor forms get_Address(hs) and get_Device_Type_String(hs) that callers use.</summary>
    Public Module DeviceClassAccessors
        <Extension()> Public Function get_Address(dv As Classes.DeviceClass, hs As IHSApplication) As String
            Return dv.Address(hs)
        End Function
        <Extension()> Public Function get_Device_Type_String(dv As Classes.DeviceClass, hs As IHSApplication) As String
            Return dv.Device_Type_String(hs)
        End Function
    End Module

    Public Class clsJQuery

        Private Shared Function Attr(name As String, value As String) As String
            Return String.Format(" {0}='{1}'", name, HttpUtility.HtmlAttributeEncode(value))
        End Function

        Public Class jqButton
            ''' <summary>
            ''' The constructor keeps none of its arguments and the class has no Build here, unlike
            ''' HomeSeer's jqButton, which renders a button from its name and label.
            ''' </summary>
            Public Sub New(name As String, label As String, pageName As String, submitForm As Boolean)
            End Sub
        End Class

        Public Class jqDropList
            Public id As String
            Public name As String
            Public toolTip As String = ""
            Public autoPostBack As Boolean
            Private ReadOnly Items As New StringBuilder
            Public Sub New(name As String, pageName As String, large As Boolean)
                Me.name = name
                Me.id = name
            End Sub
            Public Sub AddItem(text As String, value As String, selected As Boolean)
                Items.AppendFormat("<option{0}{1}>{2}</option>", Attr("value", value), If(selected, " selected", ""), HttpUtility.HtmlEncode(text))
            End Sub
            Public Function Build() As String
                Return String.Format("<select{0}{1}{2}{3}>{4}</select>", Attr("id", id), Attr("name", name), Attr("title", toolTip), If(autoPostBack, " data-autopostback", ""), Items)
            End Function
        End Class

        Public Class jqTextBox
            Public id As String
            Public name As String
            Public type As String
            Public value As String
            Public size As Integer
            Public promptText As String = ""
            Public toolTip As String = ""
            Public Sub New(name As String, type As String, value As String, pageName As String, size As Integer, submitForm As Boolean)
                Me.name = name
                Me.id = name
                Me.type = type
                Me.value = value
                Me.size = size
            End Sub
            Public Function Build() As String
                Return String.Format("<input{0}{1}{2}{3}{4}{5}>", Attr("type", type), Attr("id", id), Attr("name", name), Attr("value", value), Attr("size", size.ToString), Attr("title", toolTip))
            End Function
        End Class

        Public Class jqCheckBox
            Public id As String
            Public name As String
            Public label As String
            Public checked As Boolean
            Public enabled As Boolean = True
            ''' <summary>
            ''' autoPostBack and submitForm are dropped here, so ticking the box posts nothing back,
            ''' whereas HomeSeer's check box posts to its page when autoPostBack is set.
            ''' </summary>
            Public Sub New(name As String, label As String, pageName As String, autoPostBack As Boolean, submitForm As Boolean)
                Me.name = name
                Me.id = name
                Me.label = label
            End Sub
            Public Function Build() As String
                Return String.Format("<input type='checkbox'{0}{1}{2}{3}><label>{4}</label>", Attr("id", id), Attr("name", name), If(checked, " checked", ""), If(enabled, "", " disabled"), HttpUtility.HtmlEncode(label))
            End Function
        End Class

        Public Class Tab
            Public tabTitle As String
            Public tabDIVID As String
            Public tabContent As String
        End Class

        Public Class jqTabs
            Public id As String
            Public postOnTabClick As Boolean
            Public tabs As New List(Of Tab)
            Public Sub New(name As String, pageName As String)
                Me.id = name
            End Sub
            Public Function Build() As String
                Dim stb As New StringBuilder
                stb.AppendFormat("<div{0}><ul>", Attr("id", id))
                For Each t In tabs
                    stb.AppendFormat("<li><a href='#{0}'>{1}</a></li>", t.tabDIVID, HttpUtility.HtmlEncode(t.tabTitle))
                Next
                stb.Append("</ul>")
                For Each t In tabs
                    stb.AppendFormat("<div{0}>{1}</div>", Attr("id", t.tabDIVID), t.tabContent)
                Next
                Return stb.Append("</div>").ToString
            End Function
        End Class

    End Class

End Namespace

Namespace Scheduler.PageBuilderAndMenu

    ''' <summary>
    ''' Builds a plug-in page from the header and body it is given. A post-back queues div updates
    ''' and page commands, and postBackProc answers with them, one a line, then forgets them.
    ''' </summary>
    Public Class clsPageBuilder
        Public ReadOnly PageName As String
        Public RefreshIntervalMilliSeconds As Integer
        Public divToUpdate As New Collections.Specialized.NameValueCollection
        Public pageCommands As New Collections.Specialized.NameValueCollection
        Private Body As New StringBuilder

        Public Sub New(pageName As String)
            Me.PageName = pageName
        End Sub

        Public Sub reset()
            Body.Clear()
            divToUpdate.Clear()
            pageCommands.Clear()
        End Sub

        Public Sub AddBody(html As String)
            Body.Append(html)
        End Sub

        Public Function BuildPage() As String
            Return Body.ToString & "</body></html>"
        End Function

        Public Function AddAjaxHandlerPost(data As String, pageName As String) As String
            ' The script holds only a comment, so the page never posts on a timer, unlike
            ' HomeSeer's page builder, whose script posts the data to the page every
            ' RefreshIntervalMilliSeconds.
            Return String.Format("<script>/* every {0} ms post '{1}' to {2} */</script>", RefreshIntervalMilliSeconds, data, pageName)
        End Function

        Public Overridable Function postBackProc(page As String, data As String, user As String, userRights As Integer) As String
            Dim stb As New StringBuilder
            For Each key As String In divToUpdate.AllKeys
                stb.AppendFormat("div {0}: {1}{2}", key, divToUpdate(key), vbLf)
            Next
            For Each key As String In pageCommands.AllKeys
                stb.AppendFormat("command {0}: {1}{2}", key, pageCommands(key), vbLf)
            Next
            divToUpdate.Clear()
            pageCommands.Clear()
            Return stb.ToString
        End Function

        Public Shared Function DivStart(id As String, attributes As String) As String
            Return String.Format("<div id='{0}' {1}>", id, attributes)
        End Function
        Public Shared Function DivEnd() As String
            Return "</div>"
        End Function
        Public Shared Function FormStart(id As String, name As String, method As String, Optional action As String = "") As String
            Return String.Format("<form id='{0}' name='{1}' method='{2}' action='{3}'>", id, name, method, action)
        End Function
        Public Shared Function FormEnd() As String
            Return "</form>"
        End Function
    End Class

End Namespace
