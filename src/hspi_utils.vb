''' <summary>
''' Converts backslash-written paths to the running system's separator, and registers the plug-in's
''' page and help links with the host through hs, with PageDesc filling each link's fields into a
''' WebPageDesc. A failure while registering is caught and reported through ProcessError under the
''' calling method's name instead of being thrown.
''' </summary>
Module hspi_utils

    ''' <summary>Paths are written with backslashes; this gives them this system's separator.</summary>
    Public Function FixPath(ByVal strPath As String) As String
        ' On a system whose separator is '/', "html\page.htm" becomes "html/page.htm".
        Return strPath.Replace("\", IO.Path.DirectorySeparatorChar)
    End Function

    ''' <summary>Registers the plug-in's page with HomeSeer, which then opens it through GetPagePlugin, and its link.</summary>
    Public Sub RegisterWebPage(ByVal link As String, ByVal linktext As String, ByVal page_title As String, ByVal Instance As String)
        Try
            hs.RegisterPage(link, "UltraLighting3", Instance)
            hs.RegisterLink(PageDesc(link, linktext, page_title, "UltraLighting3", Instance))
        Catch ex As Exception
            ProcessError(ex, "RegisterWebPage")
        End Try
    End Sub

    Public Sub RegisterHelpPage(ByVal link As String, ByVal linktext As String, ByVal plugInName As String, ByVal Instance As String)
        Try
            ' The link text doubles as the help page's title.
            hs.RegisterHelpLink(PageDesc(link, linktext, linktext, plugInName, Instance))
        Catch ex As Exception
            ProcessError(ex, "RegisterHelpPage")
        End Try
    End Sub

    Private Function PageDesc(ByVal link As String, ByVal linktext As String, ByVal page_title As String, ByVal plugInName As String, ByVal Instance As String) As WebPageDesc
        Dim wpd As New WebPageDesc
        wpd.link = link
        wpd.linktext = linktext
        wpd.page_title = page_title
        wpd.plugInName = plugInName
        wpd.plugInInstance = Instance
        Return wpd
    End Function

End Module
