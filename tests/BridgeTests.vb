Imports System.Diagnostics
Imports System.IO
Imports CalviTor.RealWeather.NetworkBridge.WindowsUi
Imports Simulator
Imports Xunit

''' <summary>
''' Shares the one bridge fixture. xUnit runs the tests of one collection one after another, which
''' the shared FlightSimulator.Current needs.
''' </summary>
<Collection("Bridge")>
Public Class BridgeTests

    ' The program as a user starts it: no argument, config.pref beside the exe, another working folder.
    <Fact>
    Public Sub StartOpensTheBridgeOnThePortsOfConfigPref()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString)
        Directory.CreateDirectory(folder)
        ' The build output is copied so that config.pref can sit beside the exe while the working
        ' folder is elsewhere.
        For Each file As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            IO.File.Copy(file, Path.Combine(folder, Path.GetFileName(file)))
        Next
        Dim port As Integer = BridgeFixture.FreePort()
        Dim dataPort As Integer = BridgeFixture.FreePort()
        ' Written as "port;dataPort".
        IO.File.WriteAllText(Path.Combine(folder, "config.pref"), port & ";" & dataPort)
        ' Runs under mono with the exe path quoted, because the temp path may hold spaces.
        Dim startInfo As New ProcessStartInfo("mono", """" & Path.Combine(folder, "CalviTorRealWeatherNetworkBridge.exe") & """") With {
            .WorkingDirectory = Path.GetTempPath(), .UseShellExecute = False}
        Using program As Process = Process.Start(startInfo)
            Try
                ' A first begineventwriter whose data port listens (a second later) unconnected is replaced by the next.
                Using unanswered As New Channel(port, False)
                    Threading.Thread.Sleep(1000)
                    Using channel As New Channel(port)
                        ' The data port answered is the one config.pref named.
                        Assert.Equal(dataPort, channel.DataPort)
                    End Using
                End Using
            Finally
                ' Kill sits in Finally, so a failed assertion leaves no program running.
                program.Kill()
            End Try
        End Using
        ' A config.pref that holds no port shows the start-up error box, not a crash.
        IO.File.WriteAllText(Path.Combine(folder, "config.pref"), "port")
        Using program As Process = Process.Start(startInfo)
            Try
                ' False means the program still ran after 5 s, waiting on its error box instead of
                ' exiting.
                Assert.False(program.WaitForExit(5000))
            Finally
                program.Kill()
                Directory.Delete(folder, True)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub AnUnknownCommandKeepsTheChannelAndADroppedClientClosesIt()
        Dim channel As Channel = Channel.Opened(New FlightSimulator, "fsuipcopen§P3D$1")
        ' Both lines go out in one write; the first line back must be ack, which shows the unknown
        ' line did not close the channel.
        Assert.Equal("ack", channel.Send("nosuchcommand" & vbLf & "fsuipcclose"))
        channel.Drop()
        Dim deadline As Date = Date.Now.AddSeconds(10)
        While True
            Try
                ' Connecting is retried while it still succeeds, and the assertion fails once 10 s
                ' have passed; the first refusal ends the loop.
                Dim client As New Net.Sockets.TcpClient("127.0.0.1", channel.DataPort)
                client.Close()
                Assert.True(Date.Now < deadline, "the data port still listens")
                Threading.Thread.Sleep(100)
            Catch ex As Net.Sockets.SocketException
                Exit While
            End Try
        End While
    End Sub

    <Fact>
    Public Sub EndEventWriterEndsTheChannelAndBeginEventWriterOpensANewOne()
        Using first As Channel = Channel.Opened(New FlightSimulator, "fsuipcopen§P3D$1")
            ' Send marks the channel ended, so Dispose sends no second endeventwriter.
            Assert.Null(first.Send("endeventwriter"))
        End Using
        Using second As New Channel(NetworkBridgeServer.Port)
            ' A fresh begineventwriter on the same control port gives a working channel.
            Assert.Equal("ack", second.Send("fsuipcclose"))
        End Using
    End Sub

End Class
