Imports System.Drawing
Imports Simulator

' The simulator through SimConnect. The client names its menu items; the connector maps those names
' to the simulator's ids and back, so that a selected item comes back as MenuItemClicked(name).
Public MustInherit Class EspConnector

    ''' <summary>
    ''' Raised from the simulator's Quitting. From then on, every call through Simulator throws
    ''' because the simulator no longer runs.
    ''' </summary>
    Public Event SimulatorClosed()
    ''' <summary>
    ''' Carries the client's own name for the item, not the simulator's numeric id.
    ''' </summary>
    Public Event MenuItemClicked(name As String)

    ''' <summary>
    ''' Declared WithEvents, so assigning a simulator in Connect hooks its MenuSelected and Quitting
    ''' to the handlers below, and setting Nothing in Disconnect unhooks them.
    ''' </summary>
    Private WithEvents _simulator As FlightSimulator
    ''' <summary>
    ''' Maps each client name to a simulator menu id; a selection is mapped back by scanning the
    ''' values.
    ''' </summary>
    Private ReadOnly _menuIds As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' The last id handed out. Ids count up from 1 and are never reused, so 0 is free to mean "no
    ''' parent".
    ''' </summary>
    Private _lastMenuId As Integer = 0

    ' The caller's settings; the stand-in needs none of them.
    Protected Sub New(traceEnabled As Boolean, traceFolder As String, traceFile As String, owner As Object, timeout As Integer)
    End Sub

    ' The SimConnect version that the connector speaks.
    Protected MustOverride ReadOnly Property SimConnectVersion As Version

    ''' <summary>
    ''' Each use checks both that Connect ran and that the simulator still runs, and throws
    ''' InvalidOperationException otherwise.
    ''' </summary>
    Private ReadOnly Property Simulator As FlightSimulator
        Get
            If _simulator Is Nothing Then
                Throw New InvalidOperationException("SimConnect is not connected.")
            End If
            _simulator.EnsureRunning()
            Return _simulator
        End Get
    End Property

    Public Sub Connect(maxClients As Byte)
        ' A simulator that has quit throws here, before the connector takes it, so a failed
        ' Connect leaves any earlier connection as it was.
        FlightSimulator.Current.EnsureRunning()
        _simulator = FlightSimulator.Current
        _simulator.ClientVersion = SimConnectVersion
        _simulator.MaxClients = maxClients
    End Sub

    Public Sub Disconnect()
        ' Clearing ClientVersion tells the simulator no client is connected; because of the
        ' Nothing check, calling Disconnect twice does no harm.
        If _simulator IsNot Nothing Then
            _simulator.ClientVersion = Nothing
        End If
        _simulator = Nothing
    End Sub

    ' 1 while the user is in control of the aircraft, else 0.
    Public Function GetSystemState() As Byte
        Return CByte(If(Simulator.UserInControl, 1, 0))
    End Function

    Public Function GetServerVersion() As Version
        Return Simulator.Version
    End Function

    ' X is the latitude, Y the longitude, in degrees.
    Public Function GetAircraftPosition() As PointF
        ' Narrowed to Single precision; the bridge's tests read a latitude of 47.5 back as
        ' 47500000 millionths.
        Return New PointF(CSng(Simulator.Latitude), CSng(Simulator.Longitude))
    End Function

    ' In knots.
    Public Function GetAircraftGroundSpeed() As Integer
        ' Math.Round goes to the nearest whole number and sends halves to the even one: 143.6
        ' knots gives 144, and 142.5 gives 142.
        Return CInt(Math.Round(Simulator.GroundSpeed))
    End Function

    Public Function IsAircraftOnGround() As Boolean
        Return Simulator.OnGround
    End Function

    Public Sub SetDynamicUpdateRate(rate As Integer)
        Simulator.DynamicUpdateRate = rate
    End Sub

    Public Sub SetStationMode()
        Simulator.WeatherMode = "Station"
    End Sub

    Public Sub SetGlobalMode()
        Simulator.WeatherMode = "Global"
    End Sub

    Public Sub SetClearWeatherTheme()
        ' The mode is set first, then the theme that the mode uses.
        Simulator.WeatherMode = "Theme"
        Simulator.WeatherTheme = "Clear"
    End Sub

    Public Sub AddMenuItem(name As String, text As String)
        AddMenuItem(name, text, 0)
    End Sub

    Public Sub AddSubMenuItem(parentName As String, subName As String, subText As String)
        ' An unknown parent name throws KeyNotFoundException before any item is added.
        AddMenuItem(subName, subText, _menuIds(parentName))
    End Sub

    Private Sub AddMenuItem(name As String, text As String, parentId As Integer)
        Dim simulator As FlightSimulator = Me.Simulator
        ' Incremented before use, so the first item gets 1 and 0 stays the top-level marker tested
        ' below.
        _lastMenuId += 1
        simulator.MenuItems.Add(_lastMenuId, text)
        ' Top-level items get no parent entry.
        If parentId <> 0 Then
            simulator.MenuParents.Add(_lastMenuId, parentId)
        End If
        ' A name already in the map throws ArgumentException from the map's Add.
        _menuIds.Add(name, _lastMenuId)
    End Sub

    Public Sub DeleteMenuItem(name As String)
        ' The simulator also drops the sub-items of this id; an unknown name throws
        ' KeyNotFoundException.
        Simulator.RemoveMenuItem(_menuIds(name))
        _menuIds.Remove(name)
    End Sub

    Public Sub DeleteSubMenuItem(parentName As String, subName As String)
        DeleteMenuItem(subName)
    End Sub

    Private Sub OnMenuSelected(id As Integer) Handles _simulator.MenuSelected
        ' Maps the simulator's id back to the client's name; an id with no name in the map throws
        ' InvalidOperationException from First.
        RaiseEvent MenuItemClicked(_menuIds.First(Function(item) item.Value = id).Key)
    End Sub

    Private Sub OnQuitting() Handles _simulator.Quitting
        RaiseEvent SimulatorClosed()
    End Sub

    ' The observation, a METAR whose first word is its station.
    Public Sub SetWeather(metar As String)
        ' A refused METAR raises ArgumentException, so the caller sees the failure instead of a
        ' False.
        If Not Simulator.TakeObservation(metar) Then
            Throw New ArgumentException("The simulator did not take the observation " & metar)
        End If
    End Sub

    ' Global mode, then each observation.
    Public Sub SetWeatherGlobal(metars As String())
        SetGlobalMode()
        ' Stops at the first refused METAR; the ones before it stay with the simulator.
        For Each metar As String In metars
            SetWeather(metar)
        Next
    End Sub

    ' The observations held for the station, the latest first.
    Public Function GetWeather(station As String) As List(Of String)
        Dim observations As List(Of String) = Nothing
        ' Upper-cased to match the keys TakeObservation stores, so "kjfk" finds KJFK. The copy
        ' keeps callers from changing the simulator's list, and an unknown station gives an empty
        ' list, never Nothing.
        If Simulator.Observations.TryGetValue(station.ToUpperInvariant, observations) Then
            Return New List(Of String)(observations)
        End If
        Return New List(Of String)
    End Function

    Public Sub CreateWeatherStation(id As String, name As String, latitude As Single, longitude As Single, altitude As Single)
        ' A station id that is already present throws ArgumentException from Dictionary.Add.
        Simulator.WeatherStations.Add(id, (name, latitude, longitude, altitude))
    End Sub

    Public Sub RemoveWeatherStation(id As String)
        If Not Simulator.WeatherStations.Remove(id) Then
            Throw New ArgumentException("No weather station " & id)
        End If
    End Sub

    Public Sub DisplayText(text As String, seconds As Integer)
        ' Each access goes through Simulator, so each one re-checks that the simulator still runs.
        Simulator.ShownText = text
        Simulator.ShownSeconds = seconds
    End Sub

End Class
