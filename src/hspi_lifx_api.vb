' Loads the LIFX product catalogue and answers lookups against it. GetLIFXProducts downloads the
' public products JSON and reshapes it so JavaScriptSerializer can read it into LIFXProducts. It
' saves the result to the given file and then parses that file. ColorSupported and GetProductPid
' search the list held in hspi_plugin.gLIFXProducts. Product and Feature mirror one catalogue
' entry and its capability flags.
Imports System.Collections.Generic
Imports System.Text
Imports System.IO
Imports HomeSeerAPI
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization

Public Class hspi_lifx_api

    Dim _token As String = String.Empty
    Dim _refresh_token As String = String.Empty
    Dim _token_type As String = String.Empty
    Dim _expires_in As Integer = 0

    Dim _querySuccess As UInt64 = 0
    Dim _queryFailure As UInt64 = 0

    Public Sub New()

    End Sub

    ''' <summary>The messages that set a light's power and its colour, as SetIOMulti sends them.</summary>
    Public Enum LIFXMessageTypesType
        StateLights = LIFXPacketType.LightSetPower
        StateColor = LIFXPacketType.LightSetColor
    End Enum

    Public Function QuerySuccessCount() As UInt64
        Return Me._querySuccess
    End Function
    Public Function QueryFailureCount() As UInt64
        Return Me._queryFailure
    End Function

    ''' <summary>
    ''' If any step fails, the error is logged and the function returns the fresh instance, whose
    ''' products list is Nothing.
    ''' </summary>
    Public Function GetLIFXProducts(strFileName As String)
        Dim LIFXProducts As HSPI_ULTRALIGHTING3.hspi_lifx_api.LIFXProducts = New LIFXProducts
        Try
            ' Makes sure the plugin's data folder under the HomeSeer application path exists
            ' before anything is written.
            Dim strDirectoryName As String = hspi_utils.FixPath(String.Format("{0}\Data\{1}\", hspi_main.hs.GetAppPath, "UltraLighting3".ToLower))
            If Not Directory.Exists(strDirectoryName) Then Directory.CreateDirectory(strDirectoryName)

            Try
                Dim url As String = "https://raw.githubusercontent.com/LIFX/products/master/products.json"
                hspi_logging.WriteMessage(url, hspi_logging.MessageType.Debug, "#000000", 0, "UltraLighting3", 0)
                Using wc = New WebClient
                    wc.Headers(HttpRequestHeader.ContentType) = "application/json"

                    Dim data As String = wc.DownloadString(url)

                    'make some corrections to the data so it serializes
                    data = Regex.Replace(data, "^\[\s+", "")
                    ' With the line above, this removes the outer opening and closing brackets and
                    ' the whitespace beside them, so the array's content deserializes directly
                    ' into LIFXProducts. The next two lines turn bare true and false values into
                    ' quoted strings.
                    data = Regex.Replace(data, "\]\s+$", "")
                    data = Regex.Replace(data, ": true", ": ""true""")
                    data = Regex.Replace(data, ": false", ": ""false""")

                    ' StrFileName is overwritten only when the download succeeds. A failed
                    ' download is logged, and the parse below reads whatever copy the file already
                    ' holds.
                    Using stream = File.Create(strFileName)
                        Dim info As Byte() = New UTF8Encoding(True).GetBytes(data)
                        stream.Write(info, 0, info.Length)
                    End Using
                End Using
            Catch ex As Exception
                hspi_logging.ProcessError(ex, "GetLIFXProducts()")
            End Try


            ' The file is read whether or not the download worked. JavaScriptSerializer maps JSON
            ' members by name onto the public members of LIFXProducts, Product and Feature.
            Using reader As StreamReader = New StreamReader(strFileName)
                Dim data As String = reader.ReadToEnd

                Dim serializer As System.Web.Script.Serialization.JavaScriptSerializer
                serializer = New System.Web.Script.Serialization.JavaScriptSerializer

                LIFXProducts = serializer.Deserialize(Of LIFXProducts)(data)

            End Using

        Catch ex As Exception
            hspi_logging.ProcessError(ex, "GetLIFXProducts()")
        End Try
        Return LIFXProducts
    End Function

    ''' <summary>
    ''' Looks up the product by pid in the global catalogue. An unknown pid returns False through
    ''' the Nothing check. A catalogue that is not loaded, or a product with no features, throws,
    ''' and the catch returns False.
    ''' </summary>
    Function ColorSupported(pid As Integer) As Boolean
        Try
            Dim LIFXProduct As Product

            LIFXProduct = hspi_plugin.gLIFXProducts.products.Find(Function(s) s.pid = pid)
            If Not LIFXProduct Is Nothing Then
                Return LIFXProduct.features.color
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds the first product whose name equals ProductName. A result of 0 means either that no
    ''' product matched or that the search threw, and callers cannot tell these apart.
    ''' </summary>
    Function GetProductPid(ProductName As String) As Integer
        Try
            Dim LIFXProduct As Product

            LIFXProduct = hspi_plugin.gLIFXProducts.products.Find(Function(s) s.name = ProductName)
            If Not LIFXProduct Is Nothing Then
                Return LIFXProduct.pid
            Else
                Return 0
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function

    <Serializable()>
    Public Class LIFXProducts
        ''' <summary>
        ''' Stays Nothing until it is set, for example by deserialization.
        ''' </summary>
        Private _products As List(Of Product)

        Public Property products As List(Of Product)
            Get
                Return Me._products
            End Get
            Set(ByVal value As List(Of Product))
                Me._products = value
            End Set
        End Property
    End Class


    <Serializable()>
    Public Class Product
        Private _pid As Integer = 0
        Private _name As String = String.Empty
        ''' <summary>
        ''' A public field rather than a property. It stays Nothing when the JSON has no features
        ''' member.
        ''' </summary>
        Public features As Feature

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
    End Class

    <Serializable()>
    Public Class Feature
        ''' <summary>
        ''' Each flag starts as False, so a flag missing from the JSON reads as unsupported.
        ''' </summary>
        Private _color As Boolean = False
        Private _infrared As Boolean = False
        Private _multizone As Boolean = False
        Private _chain As Boolean = False

        Public Property color As Boolean
            Get
                Return Me._color
            End Get
            Set(ByVal value As Boolean)
                Me._color = value
            End Set
        End Property
        Public Property infrared As Boolean
            Get
                Return Me._infrared
            End Get
            Set(ByVal value As Boolean)
                Me._infrared = value
            End Set
        End Property
        Public Property multizone As Boolean
            Get
                Return Me._multizone
            End Get
            Set(ByVal value As Boolean)
                Me._multizone = value
            End Set
        End Property
        Public Property chain As Boolean
            Get
                Return Me._chain
            End Get
            Set(ByVal value As Boolean)
                Me._chain = value
            End Set
        End Property
    End Class

End Class
