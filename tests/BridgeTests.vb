Imports System.Diagnostics
Imports System.IO
Imports CalviTor.RealWeather.NetworkBridge.WindowsUi
Imports Simulator
Imports Xunit

<Collection("Bridge")>
Public Class BridgeTests

    ' The program as a user starts it: no argument, config.pref beside the exe, another working folder.
    <Fact>
    Public Sub StartOpensTheBridgeOnThePortsOfConfigPref()
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString)
        Directory.CreateDirectory(folder)
        For Each file As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            IO.File.Copy(file, Path.Combine(folder, Path.GetFileName(file)))
        Next
        Dim port As Integer = BridgeFixture.FreePort()
        Dim dataPort As Integer = BridgeFixture.FreePort()
        IO.File.WriteAllText(Path.Combine(folder, "config.pref"), port & ";" & dataPort)
        Dim startInfo As New ProcessStartInfo("mono", """" & Path.Combine(folder, "CalviTorRealWeatherNetworkBridge.exe") & """") With {
            .WorkingDirectory = Path.GetTempPath(), .UseShellExecute = False}
        Using program As Process = Process.Start(startInfo)
            Try
                Using channel As New Channel(port)
                    Assert.Equal(dataPort, channel.DataPort)
                End Using
            Finally
                program.Kill()
                Directory.Delete(folder, True)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub EndEventWriterEndsTheChannelAndBeginEventWriterOpensANewOne()
        Using first As Channel = Channel.Opened(New FlightSimulator, "fsuipcopen§P3D$1")
            Assert.Null(first.Send("endeventwriter"))
        End Using
        Using second As New Channel(NetworkBridgeServer.Port)
            Assert.Equal("ack", second.Send("fsuipcclose"))
        End Using
    End Sub

End Class
