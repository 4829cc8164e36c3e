' The program ends itself with End, so each test runs the built program as its own process.
Module Launch

    ''' <summary>
    ''' Runs the built program as a separate process with the given switches and returns everything
    ''' it wrote to standard output.
    ''' </summary>
    Function Run(ByVal switches As String) As String
        Dim program_path As String = Path.Combine(AppContext.BaseDirectory, "DTVipcontrol.dll")
        ' The DLL path is quoted so a base directory containing spaces stays one argument to
        ' dotnet.
        Dim start As New ProcessStartInfo("dotnet", Chr(34) & program_path & Chr(34) & " " & switches) With {
            .RedirectStandardOutput = True}
        Using program As Process = Process.Start(start)
            ' Output is read to the end before waiting, so a full output pipe cannot stall the
            ' child while the test waits for it to exit.
            Run = program.StandardOutput.ReadToEnd()
            program.WaitForExit()
        End Using
    End Function

    Function Lines(ByVal output As String) As String()
        ' Splitting on both CR and LF and dropping empty entries gives the same lines for CRLF and
        ' LF endings.
        Return output.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Function FreePort() As Integer
        ' Port 0 lets the OS pick an unused loopback port; the listener is stopped right away so
        ' the caller can bind that port.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

End Module

Public Class UsageTests

    <Theory>
    <InlineData("", "Please make sure you use the proper commands and options")>
    <InlineData("/c abc", "CHANNEL: abc is not valid")>
    <InlineData("/c 10000", "CHANNEL: 10000 is not valid")>
    <InlineData("/i 300.1.1.1", "IP: 300.1.1.1 is not valid")>
    <InlineData("/p 70000", "PORT: 70000 is not valid")>
    <InlineData("/c 5 /m", "User must enter only one /c OR one /g OR one /m OR one /s entry at once")>
    <InlineData("/s up bogus", "COMMAND: bogus is not valid")>
    <InlineData("/g title bogus", "GET: bogus is not valid")>
    Public Sub WrongInputPrintsItsMessageAndTheUsage(ByVal switches As String, ByVal message As String)
        Dim output As String = Run(switches)
        Assert.Contains(message, output)
        Assert.Contains("Usage: dtvipcontrol /options", output)
    End Sub

    <Fact>
    Public Sub TuneWithNoReceiverListeningSaysSo()
        ' Nothing is listening on the fresh port, so the connection fails.
        Dim output As String = Run("/i 127.0.0.1 /p " & FreePort() & " /c 5")
        Assert.Contains("There was an issue sending channel to receiver", output)
    End Sub

End Class

' Each test gets its own stand-in receiver on a free loopback port.
Public Class ReceiverTests

    Private ReadOnly receiver As Receiver
    Private ReadOnly target As String

    Public Sub New()
        Dim port As Integer = FreePort()
        receiver = New Receiver(port)
        ' Serve loops forever, so it runs on a background thread that does not keep the test
        ' process alive.
        Dim server As New Threading.Thread(AddressOf receiver.Serve) With {.IsBackground = True}
        server.Start()
        target = "/i 127.0.0.1 /p " & port & " "
    End Sub

    <Fact>
    Public Sub TuneSendsMajorAndMinor()
        ' The test expects "505.27" to reach the receiver as major 505, minor 2; a bare 231
        ' arrives with minor 65535.
        Run(target & "/c 505.27")
        Assert.Equal({505, 2}, {receiver.Major, receiver.Minor})
        Run(target & "/c 231")
        Assert.Equal({231, 65535}, {receiver.Major, receiver.Minor})
    End Sub

    <Fact>
    Public Sub SendPressesEachKeyInOrder()
        Run(target & "/s poweroff up")
        Assert.Equal({"poweroff", "up"}, receiver.Keys)
    End Sub

    <Fact>
    Public Sub GetPrintsTheTunedFields()
        Run(target & "/c 505.2")
        Assert.Equal({"channel: 505.2", "callsign: SPORT2", "title: Match Highlights"}, Lines(Run(target & "/g channel callsign title")))
        Run(target & "/c 851")
        ' Channel 851 is the lineup row with a music object, and "song" is expected to be that
        ' object's title.
        Assert.Equal({"channel: 851", "song: Open Sky"}, Lines(Run(target & "/g channel song")))
    End Sub

    <Fact>
    Public Sub ModePrintsActiveThenStandbyAfterPowerOff()
        ' Mode starts at 0, and a poweroff key sets it to 1.
        Assert.Equal("0", Run(target & "/m").Trim())
        Run(target & "/s poweroff")
        Assert.Equal("1", Run(target & "/m").Trim())
    End Sub

End Class
