' STAND-IN for the flight simulator (Prepar3D, with its FSUIPC and SimConnect interfaces), which
' can't be had here. It holds what a running simulator would hold and raises what it would raise;
' the connectors in lib/ do the work. SelectMenuItem and Quit stand for what the simulator's user does.
Public Class FlightSimulator

    ' The simulator running on this machine; a new one stands for the simulator started afresh.
    Public Shared Property Current As New FlightSimulator

    Public Event MenuSelected(id As Integer)
    Public Event Quitting()

    Public Property IsRunning As Boolean = True
    Public ReadOnly Property Version As New Version(6, 1)

    ' FSUIPC: the 64 KiB offset memory.
    Public ReadOnly Property Memory As Byte() = New Byte(&HFFFF) {}

    ' SimConnect: the connected client, the aircraft, weather, menus and shown text.
    Public Property ClientVersion As Version
    Public Property MaxClients As Byte
    Public Property UserInControl As Boolean
    Public Property Latitude As Double
    Public Property Longitude As Double
    Public Property GroundSpeed As Double
    Public Property OnGround As Boolean
    Public Property WeatherMode As String = ""
    Public Property WeatherTheme As String = ""
    Public Property DynamicUpdateRate As Integer
    ' The observations of each station, the latest first.
    Public ReadOnly Property Observations As New Dictionary(Of String, List(Of String))
    Public ReadOnly Property WeatherStations As New Dictionary(Of String, (Name As String, Latitude As Single, Longitude As Single, Altitude As Single))
    Public ReadOnly Property MenuItems As New Dictionary(Of Integer, String)
    Public ReadOnly Property MenuParents As New Dictionary(Of Integer, Integer)
    Public Property ShownText As String
    Public Property ShownSeconds As Integer

    Public Sub EnsureRunning()
        If Not IsRunning Then
            Throw New InvalidOperationException("The simulator is not running.")
        End If
    End Sub

    ' Takes a METAR for the station that its first word names; one that names no station is refused.
    Public Function TakeObservation(metar As String) As Boolean
        Dim station As String = metar.Split(" "c)(0).ToUpperInvariant
        If station.Length <> 4 OrElse Not station.All(AddressOf Char.IsLetterOrDigit) Then
            Return False
        End If
        If Not Observations.ContainsKey(station) Then
            Observations(station) = New List(Of String)
        End If
        Observations(station).Insert(0, metar)
        Return True
    End Function

    ' Removes a menu item with its sub-items.
    Public Sub RemoveMenuItem(id As Integer)
        MenuItems.Remove(id)
        MenuParents.Remove(id)
        For Each subId As Integer In MenuParents.Where(Function(item) item.Value = id).Select(Function(item) item.Key).ToList
            RemoveMenuItem(subId)
        Next
    End Sub

    ' The user selects the menu item that shows this text.
    Public Sub SelectMenuItem(text As String)
        RaiseEvent MenuSelected(MenuItems.First(Function(item) item.Value = text).Key)
    End Sub

    ' The user quits the simulator.
    Public Sub Quit()
        IsRunning = False
        RaiseEvent Quitting()
    End Sub

End Class
