Imports System.Text.RegularExpressions

''' <summary>The plug-in started by its Sub Main against the stand-in HomeSeer, with no lights.</summary>
<TestFixture, NonParallelizable>
Public Class StartTests
    Private S As Session

    <OneTimeSetUp>
    Public Sub StartPlugin()
        ' The log level 8 is set in the INI so the second test can read it back.
        S = New Session("LogLevel=8" & vbLf)
        S.Start()
    End Sub

    <OneTimeTearDown>
    Public Sub StopPlugin()
        S.Kill()
    End Sub

    <Test, Order(1)>
    Public Sub InitIOCreatesTheStateDeviceAndRegistersThePages()
        ' Start waits only for InitIO to return, so the completion line is awaited here.
        S.HomeSeer.WaitFor("UltraLighting3 version [\d.]+ initialization complete\.")
        Dim devices = S.HomeSeer.Command("devices")
        ' The state device, value 1, is a child, and the root device is its parent.
        StringAssert.IsMatch("name=""UltraLighting3 State"" address=""UltraLighting3-State"" .* value=1 .*relationship=Child", devices)
        StringAssert.IsMatch("name=""Welcome Plugin"" address=""UltraLighting3-Root"" .*relationship=Parent_Root", devices)
        Dim links = S.HomeSeer.Command("links")
        StringAssert.Contains("page link=UltraLighting3 ", links)
        StringAssert.Contains("help link=/hspi_ultralighting3/UltraLighting3_HSPI_Users_Guide.pdf", links)
    End Sub

    <Test, Order(2)>
    Public Sub OtherPluginsCallPublicMembers()
        ' QueryDatabase answers with rows from SQLite, here its version.
        StringAssert.IsMatch("row: 3\.\d+", S.HomeSeer.Command("function QueryDatabase select sqlite_version()"))
        StringAssert.IsMatch("(?m)^8$", S.HomeSeer.Command("property LoggingLevel"))
        S.HomeSeer.Command("property LoggingLevel 6")
        StringAssert.IsMatch("(?m)^6$", S.HomeSeer.Command("property LoggingLevel"))
        ' An unknown method name is answered with a message.
        StringAssert.Contains("Method NoSuchMethod does Not exist", S.HomeSeer.Command("function NoSuchMethod"))
    End Sub

    <Test, Order(3)>
    Public Sub QuitEndsBothAndASecondStartReusesTheDevices()
        ' Refs and names are gathered before Quit; after a restart the same list must come back in
        ' the same order, holding only two devices.
        Dim before = Regex.Matches(S.HomeSeer.Command("devices"), "ref=\d+ name=""[^""]*""").Cast(Of Match).Select(Function(m) m.Value).ToList
        S.Quit()
        S.Start()
        Dim after = Regex.Matches(S.HomeSeer.Command("devices"), "ref=\d+ name=""[^""]*""").Cast(Of Match).Select(Function(m) m.Value).ToList
        CollectionAssert.AreEqual(before, after)
        Assert.AreEqual(2, after.Count)
    End Sub

    <Test, Order(4)>
    Public Sub QuitShutsDownAfterTheDatabaseFailedToOpen()
        S.Quit()
        S = New Session("")
        ' A directory where the database file should be makes opening it fail, and Quit must still
        ' end both programs cleanly.
        IO.Directory.CreateDirectory(IO.Path.Combine(S.Folder, "Data", "ultralighting3", "ultralighting3.db3"))
        S.Start()
        S.HomeSeer.WaitFor("InitializeMainDatabase raised error")
        S.Quit()
    End Sub
End Class
