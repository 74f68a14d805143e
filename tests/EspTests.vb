Imports CalviTor.RealWeather.NetworkBridge.WindowsUi
Imports Simulator
Imports Xunit

' The stand-in plays the simulator's user: its aircraft, menu selections and quitting.
<Collection("Bridge")>
Public Class EspTests

    Private Shared Function ConnectedChannel(simulator As FlightSimulator) As Channel
        ' Connects as P3dV61, so ClientVersion is 6.1 in these tests.
        Return Channel.Opened(simulator, "espconnect§P3dV61$1")
    End Function

    <Fact>
    Public Sub ConnectTakesEitherSimulatorAndAnUnknownOneAnswersTheException()
        ' Opened makes this simulator Current before the bridge connects.
        Using channel As Channel = Channel.Opened(New FlightSimulator, "espconnect§P3dV60$1")
            Assert.Equal(New Version(6, 0), FlightSimulator.Current.ClientVersion)
            Assert.Equal("ack", channel.Send("espdisconnect"))
            ' Disconnect cleared the version, so the same channel can connect again under the
            ' other name.
            Assert.Null(FlightSimulator.Current.ClientVersion)
            Assert.Equal("ack", channel.Send("espconnect§P3dV61$1"))
            Assert.Equal(New Version(6, 1), FlightSimulator.Current.ClientVersion)
            Assert.Equal("ack", channel.Send("espdisconnect"))
            ' An unknown simulator name answers a line starting "exception:" instead of closing
            ' the channel.
            Assert.StartsWith("exception:", channel.Send("espconnect§FSX$1"))
        End Using
    End Sub

    <Fact>
    Public Sub TheAircraftAndSystemAnswerWhatTheSimulatorHolds()
        Dim simulator As New FlightSimulator With {.UserInControl = True, .Latitude = 47.5, .Longitude = -122.25, .GroundSpeed = 143.6, .OnGround = True}
        Using channel As Channel = ConnectedChannel(simulator)
            ' UserInControl set to True gives 1.
            Assert.Equal("1", channel.Send("espgetsystemstate"))
            Assert.Equal("6.1", channel.Send("espgetserverversion"))
            ' Degrees cross as millionths, latitude before longitude, joined by "§": 47.5 gives
            ' 47500000 and -122.25 gives -122250000.
            Assert.Equal("47500000§-122250000", channel.Send("espgetposition"))
            ' 143.6 knots rounds to 144.
            Assert.Equal("144", channel.Send("espgetgroundspeed"))
            Assert.Equal("True", channel.Send("espisaircraftonground"))
            Assert.Equal("ack", channel.Send("espdisconnect"))
        End Using
    End Sub

    <Fact>
    Public Sub SelectedMenuItemsAndQuittingComeBackAsLateraxMessages()
        Dim simulator As New FlightSimulator
        Using channel As Channel = ConnectedChannel(simulator)
            Assert.Equal("ack", channel.Send("espaddmenuitem§weather$RealWeather"))
            Assert.Equal("ack", channel.Send("espaddsubmenuitem§weather$refresh$Refresh now"))
            ' Each selection raises MenuSelected with the item's id, which the connector turns
            ' back into the client's name.
            simulator.SelectMenuItem("RealWeather")
            simulator.SelectMenuItem("Refresh now")
            ' Both selections come back in order in one answer; the second request finds them
            ' already taken and answers empty.
            Assert.Equal("menuclicked:weather§menuclicked:refresh", channel.Send("espgetlateraxmessages"))
            Assert.Equal("", channel.Send("espgetlateraxmessages"))
            Assert.Equal("ack", channel.Send("espdeletesubmenuitem§weather$refresh"))
            ' Deleting the sub-item removes only its text from the simulator.
            Assert.DoesNotContain("Refresh now", simulator.MenuItems.Values)
            Assert.Equal("ack", channel.Send("espdeletemenuitem§weather"))
            ' The parent was the last item, so nothing remains.
            Assert.Empty(simulator.MenuItems)
            ' Quit stops the simulator and raises Quitting, which comes back to the client as
            ' "terminated".
            simulator.Quit()
            Assert.Equal("terminated", channel.Send("espgetlateraxmessages"))
            ' espdisconnect still answers ack after quitting, because Disconnect never checks
            ' whether the simulator runs.
            Assert.Equal("ack", channel.Send("espdisconnect"))
        End Using
    End Sub

    <Fact>
    Public Sub WeatherReachesTheSimulator()
        Const metar As String = "KJFK 151251Z 31015KT 10SM FEW050 M02/M11 A3012"
        Dim simulator As New FlightSimulator
        Using channel As Channel = ConnectedChannel(simulator)
            Assert.Equal("ack", channel.Send("espsetstationmode"))
            Assert.Equal("Station", simulator.WeatherMode)
            Assert.Equal("ack", channel.Send("espsetclearweather"))
            Assert.Equal(("Theme", "Clear"), (simulator.WeatherMode, simulator.WeatherTheme))
            Assert.Equal("ack", channel.Send("espsetdynamicupdaterate§5"))
            Assert.Equal(5, simulator.DynamicUpdateRate)
            Assert.Equal("ack", channel.Send("espsetweather§" & metar))
            ' The single observation held for KJFK comes back as sent.
            Assert.Equal(metar, channel.Send("espgetweather§KJFK"))
            ' The METARs are separated by "$"; global mode is set first, then each METAR is taken.
            Assert.Equal("ack", channel.Send("espsetglobalweather§GLOB 151250Z 27005KT CAVOK 15/05 Q1013$EGLL 151250Z 24010KT CAVOK 08/03 Q1021"))
            Assert.Equal("Global", simulator.WeatherMode)
            ' Each global METAR is filed under its first word, so EGLL answers with only its own.
            Assert.Equal("EGLL 151250Z 24010KT CAVOK 08/03 Q1021", channel.Send("espgetweather§EGLL"))
            Assert.Equal("ack", channel.Send("espsetglobalmode"))
            ' Latitude, longitude and altitude also cross as millionths: 120000000 gives 120.
            Assert.Equal("ack", channel.Send("espcreateweatherstation§KXYZ$Home field$47500000$-122250000$120000000"))
            Assert.Equal(("Home field", 47.5F, -122.25F, 120.0F), simulator.WeatherStations("KXYZ"))
            Assert.Equal("ack", channel.Send("espremoveweatherstation§KXYZ"))
            Assert.Empty(simulator.WeatherStations)
            Assert.Equal("ack", channel.Send("espdisconnect"))
        End Using
    End Sub

    <Fact>
    Public Sub DisplayTextReachesTheSimulator()
        Dim simulator As New FlightSimulator
        Using channel As Channel = ConnectedChannel(simulator)
            ' The text and the seconds are separated by "$".
            Assert.Equal("ack", channel.Send("espdisplaytext§Weather updated$10"))
            Assert.Equal(("Weather updated", 10), (simulator.ShownText, simulator.ShownSeconds))
            Assert.Equal("ack", channel.Send("espdisconnect"))
        End Using
    End Sub

End Class
