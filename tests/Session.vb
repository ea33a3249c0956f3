Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>A program of bin/ run under Mono, with what it prints kept line by line.</summary>
Public Class Runner
    ''' <summary>
    ''' Standard output and error lines in arrival order; the lock on the list guards every read and
    ''' write.
    ''' </summary>
    Public ReadOnly Lines As New List(Of String)
    Private ReadOnly Proc As Process

    Public Sub New(exe As String, args As String, folder As String)
        ' The program runs under mono from the test's own base folder, with its path quoted in
        ' case it holds spaces.
        Dim psi As New ProcessStartInfo("mono", String.Format("""{0}"" {1}", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exe), args))
        psi.WorkingDirectory = folder
        ' Shell execution must be off for the streams to be redirected.
        psi.UseShellExecute = False
        psi.RedirectStandardInput = True
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        Proc = Process.Start(psi)
        ' The handlers are attached before the Begin...ReadLine calls, which start the events.
        AddHandler Proc.OutputDataReceived, AddressOf Keep
        AddHandler Proc.ErrorDataReceived, AddressOf Keep
        Proc.BeginOutputReadLine()
        Proc.BeginErrorReadLine()
    End Sub

    Private Sub Keep(sender As Object, e As DataReceivedEventArgs)
        ' A Nothing line marks the end of the stream and is not kept.
        If e.Data Is Nothing Then Return
        ' Lines arrive on other threads while tests read them, hence the lock.
        SyncLock Lines
            Lines.Add(e.Data)
        End SyncLock
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            SyncLock Lines
                Return Lines.Count
            End SyncLock
        End Get
    End Property

    Public Function Text(from As Integer) As String
        SyncLock Lines
            Return String.Join(vbLf, Lines.Skip(from))
        End SyncLock
    End Function

    ''' <summary>The index of the first line from index 'from' on that matches, waiting for it; the test fails when none comes.</summary>
    Public Function WaitForIndex(pattern As String, Optional from As Integer = 0, Optional seconds As Integer = 30) As Integer
        Dim deadline = Now.AddSeconds(seconds)
        ' Checks every 50 ms until a line matches; Assert.Fail throws, which ends the loop. 'from'
        ' must not exceed the line count, or FindIndex throws.
        Do
            SyncLock Lines
                Dim found = Lines.FindIndex(from, Function(l) Regex.IsMatch(l, pattern))
                If found >= 0 Then Return found
            End SyncLock
            If Now > deadline Then Assert.Fail("No line matched {0} in:{1}{2}", pattern, vbLf, Text(from))
            Thread.Sleep(50)
        Loop
    End Function

    Public Function WaitFor(pattern As String, Optional from As Integer = 0, Optional seconds As Integer = 30) As String
        Dim found = WaitForIndex(pattern, from, seconds)
        SyncLock Lines
            ' The index stays valid, because lines are only ever added.
            Return Lines(found)
        End SyncLock
    End Function

    ''' <summary>Types a command to the stand-in HomeSeer and returns its answer, up to its prompt.</summary>
    Public Function Command(line As String) As String
        ' The count is taken before typing, so the answer is only this command's lines up to the
        ' "hs>" prompt; commands must be sent one at a time.
        Dim from = Count
        Proc.StandardInput.WriteLine(line)
        WaitFor("^hs>$", from)
        Return Text(from)
    End Function

    Public Sub Send(line As String)
        Proc.StandardInput.WriteLine(line)
    End Sub

    Public Function Ended(seconds As Integer) As Boolean
        Return Proc.WaitForExit(seconds * 1000)
    End Function

    Public Sub Kill()
        If Not Proc.HasExited Then Proc.Kill()
        ' Waits for the exit so that the next Runner started on the same folder does not overlap
        ' this one.
        Proc.WaitForExit()
    End Sub
End Class

''' <summary>
''' The stand-in HomeSeer in a new folder of its own, holding the products file and an INI file
''' that points discovery at 127.0.0.1, with the plug-in started against it.
''' </summary>
Public Class Session
    ''' <summary>
    ''' A fresh folder for each session keeps the INI file, the database and the devices from
    ''' carrying over.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath, "ul3-" & Guid.NewGuid.ToString("N"))
    Public HomeSeer As Runner
    Public Plugin As Runner

    Public Sub New(ini As String)
        Dim data = Path.Combine(Folder, "Data", "ultralighting3")
        Directory.CreateDirectory(data)
        Directory.CreateDirectory(Path.Combine(Folder, "Config"))
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Data", "ultralighting3", "LIFX-Products.json"), Path.Combine(data, "LIFX-Products.json"))
        ' The extra ini text is written under the [Options] section, after the discovery address.
        File.WriteAllText(IniFile, "[Options]" & vbLf & "DiscoveryAddress=127.0.0.1" & vbLf & ini)
    End Sub

    Public ReadOnly Property IniFile As String
        Get
            Return Path.Combine(Folder, "Config", "UltraLighting3.ini")
        End Get
    End Property

    Public Sub Start()
        HomeSeer = New Runner("HomeSeer.exe", "", Folder)
        HomeSeer.WaitFor("listening")
        Plugin = New Runner("HSPI_ULTRALIGHTING3.exe", "", Folder)
        HomeSeer.WaitFor("^InitIO returned")
    End Sub

    ''' <summary>Asks for the devices until the pattern matches one; returns that device's line.</summary>
    Public Function WaitForDevice(pattern As String, Optional seconds As Integer = 30) As String
        Dim deadline = Now.AddSeconds(seconds)
        Do
            ' Asks for a fresh device list every 500 ms and returns the first line that matches.
            Dim found = HomeSeer.Command("devices").Split(CChar(vbLf)).FirstOrDefault(Function(l) Regex.IsMatch(l, pattern))
            If found IsNot Nothing Then Return found
            If Now > deadline Then Assert.Fail("No device matched {0}", pattern)
            Thread.Sleep(500)
        Loop
    End Function

    Public Function DeviceRef(name As String) As Integer
        ' The name must match exactly within its quotes; the ref is then parsed from that line.
        Return Integer.Parse(Regex.Match(WaitForDevice("name=""" & name & """"), "ref=(\d+)").Groups(1).Value)
    End Function

    Public Sub Quit()
        HomeSeer.Send("quit")
        Assert.That(HomeSeer.Ended(20), "the stand-in HomeSeer ended")
        Assert.That(Plugin.Ended(20), "the plug-in ended")
        ' Both have already exited, so the one second is only for output lines still arriving.
        Plugin.WaitFor("^The plug-in was shut down\.$", 0, 1)
    End Sub

    Public Sub Kill()
        ' Either Runner may still be Nothing if Start was never reached.
        If HomeSeer IsNot Nothing Then HomeSeer.Kill()
        If Plugin IsNot Nothing Then Plugin.Kill()
    End Sub
End Class
