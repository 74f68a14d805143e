Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports CalviTor.RealWeather.NetworkBridge.WindowsUi
Imports Simulator
Imports Xunit

' The bridge and the simulator stand-in are process-wide: the tests that use them share one bridge.
<CollectionDefinition("Bridge")>
Public Class BridgeCollection
    Implements ICollectionFixture(Of BridgeFixture)
End Class

Public Class BridgeFixture

    Public Sub New()
        NetworkBridgeServer.Port = FreePort()
        NetworkBridgeServer.DataPort = FreePort()
        NetworkBridgeServer.StartBridge()
    End Sub

    Public Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    ' Connects, retrying while the port does not take connections yet; a read waits 10 s at most.
    Public Shared Function Connect(port As Integer) As TcpClient
        Dim deadline As Date = Date.Now.AddSeconds(60)
        While True
            Try
                Return New TcpClient("127.0.0.1", port) With {.ReceiveTimeout = 10000}
            Catch ex As SocketException When Date.Now < deadline
                Threading.Thread.Sleep(100)
            End Try
        End While
        Return Nothing
    End Function

End Class

' A client's data channel: begineventwriter on the port, then one answer line a command.
Public Class Channel
    Implements IDisposable

    Private ReadOnly _control As TcpClient
    Private ReadOnly _data As TcpClient
    Private ReadOnly _reader As StreamReader
    Private ReadOnly _writer As StreamWriter
    Private _ended As Boolean
    Public ReadOnly Property DataPort As Integer

    ' A channel to a simulator started afresh, after a first command that answers the acknowledge.
    Public Shared Function Opened(simulator As FlightSimulator, command As String) As Channel
        FlightSimulator.Current = simulator
        Opened = New Channel(NetworkBridgeServer.Port)
        Assert.Equal("ack", Opened.Send(command))
    End Function

    ' Without connectData it asks for the data port only, as a client that goes no further.
    Public Sub New(port As Integer, Optional connectData As Boolean = True)
        _control = BridgeFixture.Connect(port)
        Dim stream As NetworkStream = _control.GetStream()
        Dim controlWriter As New StreamWriter(stream) With {.AutoFlush = True}
        controlWriter.WriteLine("begineventwriter")
        DataPort = CInt(New StreamReader(stream).ReadLine())
        _ended = Not connectData
        If connectData Then
            _data = BridgeFixture.Connect(DataPort)
            _reader = New StreamReader(_data.GetStream())
            _writer = New StreamWriter(_data.GetStream()) With {.AutoFlush = True}
        End If
    End Sub

    ' Answers the bridge's line, or Nothing once it has closed the channel.
    Public Function Send(command As String) As String
        _ended = _ended OrElse command = "endeventwriter"
        _writer.WriteLine(command)
        Return _reader.ReadLine()
    End Function

    ' Closes both connections as a client that goes away without endeventwriter.
    Public Sub Drop()
        _ended = True
        Dispose()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _ended Then
            Send("endeventwriter")
        End If
        _data?.Close()
        _control.Close()
    End Sub

End Class
