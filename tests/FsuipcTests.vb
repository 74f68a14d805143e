Imports CalviTor.RealWeather.NetworkBridge.WindowsUi
Imports Simulator
Imports Xunit

''' <summary>
''' Shares the bridge fixture and runs one test at a time with the other members of the collection.
''' </summary>
<Collection("Bridge")>
Public Class FsuipcTests

    Private Shared Function OpenChannel() As Channel
        Return Channel.Opened(New FlightSimulator, "fsuipcopen§P3D$1")
    End Function

    <Fact>
    Public Sub OpenAndCloseAnswerTheAcknowledgeAndOpenNeedsARunningSimulator()
        Using channel As Channel = OpenChannel()
            Assert.Equal("ack", channel.Send("fsuipcclose"))
            ' Close cleared the simulator, so Process finds none open and answers an exception
            ' line.
            Assert.StartsWith("exception:", channel.Send("fsuipcprocess"))
            ' Quit stops the current simulator, so the next open is refused.
            FlightSimulator.Current.Quit()
            Assert.StartsWith("exception:", channel.Send("fsuipcopen§P3D$1"))
        End Using
    End Sub

    ' Single and Double cross as millionths, bytes joined by "~".
    <Fact>
    Public Sub EachTypeWrittenIsReadBack()
        ' Extremes and negatives check each type's range and sign; for single, 1500000 is 1.5, and
        ' for double, -2250000 is -2.25.
        Dim cases = {("byte", "200"), ("bytes", "1~2~250"), ("short", "-2"), ("ushort", "65535"), ("integer", "-42"),
            ("uinteger", "4294967295"), ("long", "-9000000000"), ("ulong", "18446744073709551615"),
            ("single", "1500000"), ("double", "-2250000"), ("string", "EGLL")}
        Using channel As Channel = OpenChannel()
            ' Offsets 16 apart keep each value's bytes separate; even the longest, the 16-byte
            ' string read, fits.
            Dim offset As Integer = &H100
            For Each item In cases
                ' Only the bytes and string reads name a length, 3 and 16.
                Dim length As String = If(item.Item1 = "bytes", "$3", If(item.Item1 = "string", "$16", ""))
                ' A write answers with a Guid; Guid.Parse throws if it answered anything else.
                Guid.Parse(channel.Send("fsuipcwrite" & item.Item1 & "§" & offset & "$" & item.Item2))
                ' Process runs between the write and the read, and again before the get, because a
                ' get answers only from the last batch.
                Assert.Equal("ack", channel.Send("fsuipcprocess"))
                Dim id As String = channel.Send("fsuipcread" & item.Item1 & "§" & offset & length)
                Assert.Equal("ack", channel.Send("fsuipcprocess"))
                Assert.Equal(item.Item2, channel.Send("fsuipcget" & item.Item1 & "§" & id))
                offset += 16
            Next
        End Using
    End Sub

    <Fact>
    Public Sub SetWeatherAnswersWhetherTheSimulatorTookIt()
        Using channel As Channel = OpenChannel()
            Assert.Equal("True", channel.Send("fsuipcsetweather§EGLL 151250Z 24010KT 9999 FEW030 08/03 Q1021$true$false$true$5"))
            ' "no" is not a four-character station, so the simulator refuses it and nothing is
            ' stored.
            Assert.Equal("False", channel.Send("fsuipcsetweather§no station$true$false$true$5"))
            Assert.Equal({"EGLL 151250Z 24010KT 9999 FEW030 08/03 Q1021"}, FlightSimulator.Current.Observations("EGLL"))
        End Using
    End Sub

    <Fact>
    Public Sub AGetWithAMalformedUnknownOrUnprocessedIdAnswersTheExceptionAndTheChannelStaysOpen()
        Using channel As Channel = OpenChannel()
            ' A string that is not a Guid, a Guid never handed out, and a read not yet processed
            ' each answer an exception line on the same channel.
            Assert.StartsWith("exception:", channel.Send("fsuipcgetinteger§not-a-guid"))
            Assert.StartsWith("exception:", channel.Send("fsuipcgetinteger§" & Guid.NewGuid.ToString))
            Dim id As String = channel.Send("fsuipcreadinteger§16")
            Assert.StartsWith("exception:", channel.Send("fsuipcgetinteger§" & id))
            Assert.Equal("ack", channel.Send("fsuipcprocess"))
            ' Offset 16 of a fresh simulator holds zeros, so the processed read gives 0.
            Assert.Equal("0", channel.Send("fsuipcgetinteger§" & id))
        End Using
    End Sub

End Class
