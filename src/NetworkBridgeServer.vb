Imports CalviTor.RealWeather.Library.Common
Imports CalviTor.RealWeather.Library.Common.Environment
Imports CalviTor.RealWeather.Library.Client.Connectors
Imports CalviTor.RealWeather.Library.Client.Connectors.P3dV60
Imports CalviTor.RealWeather.Library.Client.Connectors.P3dV61

''' <summary>
''' Runs a TCP bridge that lets a remote client drive an FSUIPC connector and an ESP simulator
''' connector. StartBridge starts a listener thread on Port and blocks until that port is bound. On
''' that port a client sends one line per connection, and the begin-event-writer line starts a
''' second thread that listens on DataPort and replies with that port number. The second thread
''' reads lines of the form command§arguments, looks the command up in CommandHandlers and runs the
''' handler, which calls a connector and writes one reply line back on the same stream. Simulator
''' events queue text in LateraxMessages under ReaderWriterLock until a client drains them, and
''' StopBridge sets IsClosing so the resulting thread failures are logged as a normal shutdown.
''' </summary>
Public Class NetworkBridgeServer

#Region " Class Members "

    ''' <summary>
    ''' Backing field for CommandHandlers; it stays Nothing until the property is first read, and
    ''' then it is filled in one pass.
    ''' </summary>
    Private Shared _commandHandlers As Dictionary(Of String, CommandHandler) = Nothing
    ''' <summary>
    ''' Guards LateraxMessages between connector event callbacks and EspGetLateraxMessages. Only the
    ''' write lock is ever taken, because both sides change the list.
    ''' </summary>
    Private Shared ReadOnly Property ReaderWriterLock As New System.Threading.ReaderWriterLockSlim

    ''' <summary>
    ''' Port of the command listener; set it before StartBridge, because DoListen reads it once when
    ''' it binds.
    ''' </summary>
    Friend Shared Property Port As Integer = 0
    Private Shared Property ListenerServer As System.Net.Sockets.TcpListener = Nothing
    Private Shared Property ClientConnection As System.Net.Sockets.TcpClient = Nothing
    Private Shared Property ListenerThread As System.Threading.Thread = Nothing
    ''' <summary>
    ''' Set True by the listener thread only after its socket is bound; StartBridge polls it to know
    ''' when to return.
    ''' </summary>
    Private Shared Property Listening As Boolean = False
    ''' <summary>
    ''' Failure raised by the listener thread; StartBridge rethrows it if it arrives while
    ''' StartBridge is still waiting.
    ''' </summary>
    Private Shared Property ListenerException As Exception = Nothing
    ''' <summary>
    ''' Set by StopBridge so that DoListen treats the exceptions caused by closing its sockets as
    ''' shutdown, not as errors.
    ''' </summary>
    Private Shared Property IsClosing As Boolean = False
    ''' <summary>
    ''' Port that the event thread binds; its value is sent back to the client as the reply to the
    ''' begin-event-writer command.
    ''' </summary>
    Friend Shared Property DataPort As Integer = 0
    Private Shared Property EventServerListener As System.Net.Sockets.TcpListener = Nothing
    Private Shared Property EventServerConnection As System.Net.Sockets.TcpClient = Nothing
    ''' <summary>
    ''' Writer for every handler reply; it is created by DoEventListen, so any handler that runs
    ''' before a data connection exists cannot reply.
    ''' </summary>
    Private Shared Property EventStreamWriter As System.IO.StreamWriter = Nothing
    ''' <summary>
    ''' Set True whenever CloseEventStream runs and reset to False before each new event thread
    ''' starts.
    ''' </summary>
    Private Shared Property EventStreamDisconnected As Boolean = False

    ''' <summary>
    ''' Lazily built map from command name to handler. The event thread looks it up with the
    ''' lower-cased command, so only keys whose literal text is lower case can ever match.
    ''' Dictionary.Add throws on a duplicate key, so two equal literals would make every read of
    ''' this property fail.
    ''' </summary>
    Private Shared ReadOnly Property CommandHandlers As Dictionary(Of String, CommandHandler)
        Get
            If _commandHandlers Is Nothing Then
                _commandHandlers = New Dictionary(Of String, CommandHandler)
                With _commandHandlers
                    .Add(StringLiterals.NetworkBridgeServerFsuipcOpen, AddressOf FsuipcOpen)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcClose, AddressOf FsuipcClose)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcReadByte, AddressOf FsuipcReadByte)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcReadBytes, AddressOf FsuipcReadBytes)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcReadShort, AddressOf FsuipcReadShort)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcReadUShort, AddressOf FsuipcReadUShort)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcReadInteger, AddressOf FsuipcReadInteger)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcReadUInteger, AddressOf FsuipcReadUInteger)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcReadLong, AddressOf FsuipcReadLong)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcReadULong, AddressOf FsuipcReadULong)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcReadSingle, AddressOf FsuipcReadSingle)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcReadDouble, AddressOf FsuipcReadDouble)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcReadString, AddressOf FsuipcReadString)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcGetByte, AddressOf FsuipcGetByte)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcGetBytes, AddressOf FsuipcGetBytes)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcGetShort, AddressOf FsuipcGetShort)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcGetUShort, AddressOf FsuipcGetUShort)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcGetInteger, AddressOf FsuipcGetInteger)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcGetUInteger, AddressOf FsuipcGetUInteger)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcGetLong, AddressOf FsuipcGetLong)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcGetULong, AddressOf FsuipcGetULong)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcGetSingle, AddressOf FsuipcGetSingle)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcGetDouble, AddressOf FsuipcGetDouble)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcGetString, AddressOf FsuipcGetString)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcWriteByte, AddressOf FsuipcWriteByte)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcWriteBytes, AddressOf FsuipcWriteBytes)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcWriteShort, AddressOf FsuipcWriteShort)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcWriteUShort, AddressOf FsuipcWriteUShort)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcWriteInteger, AddressOf FsuipcWriteInteger)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcWriteUInteger, AddressOf FsuipcWriteUInteger)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcWriteLong, AddressOf FsuipcWriteLong)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcWriteULong, AddressOf FsuipcWriteULong)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcWriteSingle, AddressOf FsuipcWriteSingle)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcWriteDouble, AddressOf FsuipcWriteDouble)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcWriteString, AddressOf FsuipcWriteString)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcProcess, AddressOf FsuipcProcess)
                    .Add(StringLiterals.NetworkBridgeServerFsuipcSetWeather, AddressOf FsuipcSetWeather)
                    .Add(StringLiterals.NetworkBridgeServerEspConnect, AddressOf EspConnect)
                    .Add(StringLiterals.NetworkBridgeServerEspDisconnect, AddressOf EspDisconnect)
                    .Add(StringLiterals.NetworkBridgeServerEspGetSystemState, AddressOf EspGetSystemState)
                    .Add(StringLiterals.NetworkBridgeServerEspGetServerVersion, AddressOf EspGetServerVersion)
                    .Add(StringLiterals.NetworkBridgeServerEspGetPosition, AddressOf EspGetPosition)
                    .Add(StringLiterals.NetworkBridgeServerEspGetGroundSpeed, AddressOf EspGetGroundSpeed)
                    .Add(StringLiterals.NetworkBridgeServerEspGetLateraxMessages, AddressOf EspGetLateraxMessages)
                    .Add(StringLiterals.NetworkBridgeServerEspIsAircraftOnGround, AddressOf EspIsAircraftOnGround)
                    .Add(StringLiterals.NetworkBridgeServerEspSetDynamicUpdateRate, AddressOf EspSetDynamicUpdateRate)
                    .Add(StringLiterals.NetworkBridgeServerEspSetStationMode, AddressOf EspSetStationMode)
                    .Add(StringLiterals.NetworkBridgeServerEspSetGlobalMode, AddressOf EspSetGlobalMode)
                    ' EspSetClearWeather has no parameter; Visual Basic relaxed delegate
                    ' conversion lets it bind to CommandHandler, and the args array is discarded.
                    .Add(StringLiterals.NetworkBridgeServerEspSetClearWeather, AddressOf EspSetClearWeather)
                    .Add(StringLiterals.NetworkBridgeServerEspAddMenuItem, AddressOf EspAddMenuItem)
                    .Add(StringLiterals.NetworkBridgeServerEspAddSubMenuItem, AddressOf EspAddSubMenuItem)
                    .Add(StringLiterals.NetworkBridgeServerEspDeleteMenuItem, AddressOf EspDeleteMenuItem)
                    .Add(StringLiterals.NetworkBridgeServerEspDeleteSubMenuItem, AddressOf EspDeleteSubMenuItem)
                    .Add(StringLiterals.NetworkBridgeServerEspSetWeather, AddressOf EspSetWeather)
                    .Add(StringLiterals.NetworkBridgeServerEspSetGlobalWeather, AddressOf EspSetGlobalWeather)
                    .Add(StringLiterals.NetworkBridgeServerEspGetWeather, AddressOf EspGetWeather)
                    .Add(StringLiterals.NetworkBridgeServerEspCreateWeatherStation, AddressOf EspCreateWeatherStation)
                    .Add(StringLiterals.NetworkBridgeServerEspRemoveWeatherStation, AddressOf EspRemoveWeatherStation)
                    .Add(StringLiterals.NetworkBridgeServerEspDisplayText, AddressOf EspDisplayText)
                End With
            End If
            Return _commandHandlers
        End Get
    End Property

    ''' <summary>
    ''' Created by the first FsuipcOpen and then reused by every later open; the Fsuipc handlers
    ''' that run before that open fail and reply with an exception line.
    ''' </summary>
    Private Shared Property Fsuipc As FsuipcConnector = Nothing
    ''' <summary>
    ''' Replaced on every EspConnect and set to Nothing by EspDisconnect.
    ''' </summary>
    Private Shared Property Esp As EspConnector = Nothing
    ''' <summary>
    ''' Queue of simulator event texts, created by the first EspConnect; it is Nothing before that.
    ''' </summary>
    Private Shared Property LateraxMessages As List(Of String)

#End Region

#Region " Class Methods "

#Region " Internal "

    ''' <summary>
    ''' Blocks the caller until the command port is listening, or rethrows the listener thread's
    ''' startup failure.
    ''' </summary>
    Friend Shared Sub StartBridge()

        ' The resolver is registered before any thread starts, so the connector assemblies can be
        ' found when their types are first used. Each call to StartBridge adds the handler again.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf LoadAssembly

        ' Clears the state left by an earlier run, so a stale True does not end the wait at once
        ' and an old exception is not rethrown.
        Listening = False
        ListenerException = Nothing

        ListenerThread = New Threading.Thread(AddressOf DoListen)
        ListenerThread.Start()

        ' Polls every 100 ms. If the thread fails after setting Listening, this loop has already
        ' ended and the failure is only logged.
        While Listening = False

            If ListenerException IsNot Nothing Then
                Throw ListenerException
            End If

            Threading.Thread.Sleep(100)

            ' Pumps Windows Forms messages, so a user-interface caller stays responsive during the
            ' wait.
            System.Windows.Forms.Application.DoEvents()

        End While

    End Sub

    ''' <summary>
    ''' The order matters. IsClosing is set first so that DoListen rethrows and logs the shutdown as
    ''' information. Stopping ListenerServer ends its blocked AcceptTcpClient with an exception, and
    ''' EventStreamDisconnected is set before the event socket closes. The empty Catch means an
    ''' exception from one step, such as ListenerServer still being Nothing, skips every step after
    ''' it.
    ''' </summary>
    Friend Shared Sub StopBridge()

        Try

            IsClosing = True
            ClientConnection?.Close()
            ListenerServer.Stop()
            EventStreamDisconnected = True
            EventServerConnection?.Close()
            EventServerListener?.Stop()

        Catch ex As Exception

        End Try

    End Sub

#End Region

#Region " Private "

#Region " Create Listener Thread "

    ''' <summary>
    ''' Control loop of the listener thread. Each accepted connection is read for exactly one line,
    ''' and then the loop closes that client and waits for the next. The loop ends only through the
    ''' outer Catch, which stores the exception for StartBridge and tears down any event thread.
    ''' </summary>
    Private Shared Sub DoListen()

        Dim clientStream As IO.Stream = Nothing
        Dim clientReader As IO.StreamReader = Nothing
        Dim writer As IO.StreamWriter = Nothing
        Dim eventThread As Threading.Thread = Nothing
        Dim commandData As String = ""

        Try

            CommonConfiguration.RegisterThread(ApplicationPrefix.NetworkBridgeServerThread)
            CommonConfiguration.LogInformation("DoListen -> Port = " & Port.ToString, ApplicationPrefix.NetworkBridgeServerThread)

            ' Create a TcpListener object
            ListenerServer = New System.Net.Sockets.TcpListener(Net.IPAddress.Any, Port)
            ' Start listening
            ListenerServer.Start()
            ' Set only after Start succeeds, so StartBridge returns only once the port is actually
            ' bound.
            Listening = True

            ' Ends only through an exception that escapes the inner Try, which happens when
            ' IsClosing is True.
            While 1 = 1

                Try

                    ' Get a connection upon the connection of a client
                    ' This operation is blocking - no more code is executed until the client connects 
                    ClientConnection?.Close()
                    ClientConnection = ListenerServer.AcceptTcpClient()
                    ' If no line arrives within 2000 ms, ReadLine throws an IOException, which is
                    ' caught below and drops this connection.
                    ClientConnection.ReceiveTimeout = 2000
                    clientStream = ClientConnection.GetStream()
                    clientReader = New System.IO.StreamReader(clientStream)
                    writer = New IO.StreamWriter(clientStream)
                    ' AutoFlush sends the DataPort reply at once, without waiting for the writer
                    ' to fill its buffer.
                    writer.AutoFlush = True

                    Try
                        ' Read the data
                        commandData = clientReader.ReadLine()
                    Catch ex As System.IO.IOException
                        ' A timed-out or failed read skips the command; the next pass closes this
                        ' client and accepts another.
                        Continue While
                    End Try

                    ' Resolve what to do with the data that was sent
                    Select Case commandData?.ToLower

                        Case StringLiterals.NetworkBridgeServerBeginEventWriter
                            ' The old event thread must release DataPort before a new listener can
                            ' bind it. Closing its stream unblocks its ReadLine or
                            ' AcceptTcpClient, and the wait then lets it finish.
                            If eventThread IsNot Nothing Then
                                CommonConfiguration.LogInformation("DoListen -> Detected non-null stream, closing", ApplicationPrefix.NetworkBridgeServerThread)
                                CloseEventStream()
                                WaitForThreadDone(eventThread)
                                eventThread = Nothing
                            End If
                            ' Cleared so the new event thread starts out treated as a live stream.
                            EventStreamDisconnected = False
                            eventThread = New Threading.Thread(AddressOf DoEventListen)
                            eventThread.Start()
                            ' The client learns from this reply which port to connect to for
                            ' commands.
                            writer.WriteLine(DataPort.ToString)

                    End Select

                Catch ex As Exception

                    ' Any other failure, such as AcceptTcpClient throwing after
                    ' ListenerServer.Stop, also shuts down the event thread. Unless IsClosing is
                    ' set, the loop then goes on accepting connections.
                    If eventThread IsNot Nothing Then
                        CloseEventStream()
                        WaitForThreadDone(eventThread)
                        eventThread = Nothing
                    End If

                    If IsClosing Then
                        Throw
                    End If

                End Try

            End While

        Catch ex As Exception

            If eventThread IsNot Nothing Then
                CloseEventStream()
                WaitForThreadDone(eventThread)
                eventThread = Nothing
            End If

            ' Only useful while StartBridge is still polling; after that, nothing reads it until
            ' the next StartBridge clears it.
            ListenerException = ex

            If Not IsClosing Then
                CommonConfiguration.LogError("Create Listener Thread", ex, ApplicationPrefix.NetworkBridgeServerThread)
            Else
                CommonConfiguration.LogInformation("Create Listener Thread Closing", ApplicationPrefix.NetworkBridgeServerThread)
            End If

            ' Marks the listener as stopped once the thread is about to end.
            Listening = False

        End Try

    End Sub

#End Region

#Region " Create Event Thread "

    ''' <summary>
    ''' Body of the event thread. It binds DataPort, accepts a single client, then runs commands one
    ''' line at a time until the end-event-writer command arrives, the stream ends or an exception
    ''' occurs. Handlers run on this thread one after another, so replies leave in the same order as
    ''' requests.
    ''' </summary>
    Private Shared Sub DoEventListen()

        Dim clientStream As IO.Stream = Nothing
        Dim clientReader As IO.StreamReader = Nothing
        Dim commandData As String = ""
        Dim command As String = ""

        Try

            CommonConfiguration.RegisterThread(ApplicationPrefix.NetworkBridgeServerEventThread)

            CommonConfiguration.LogInformation("DoEventListen -> Port = " & DataPort.ToString, ApplicationPrefix.NetworkBridgeServerEventThread)
            ' A new listener is bound on each start; this fails if a previous event listener still
            ' holds DataPort, which is why DoListen closes and waits first.
            EventServerListener = New System.Net.Sockets.TcpListener(Net.IPAddress.Any, DataPort)
            EventServerListener.Start()
            ' Blocks until the client connects; CloseEventStream stopping the listener ends this
            ' wait with an exception.
            EventServerConnection = EventServerListener.AcceptTcpClient()
            clientStream = EventServerConnection.GetStream()
            clientReader = New System.IO.StreamReader(clientStream)
            EventStreamWriter = New IO.StreamWriter(clientStream)
            EventStreamWriter.AutoFlush = True

            While 1 = 1

                ' Returns Nothing when the client closes its end, which is handled in the Else
                ' branch below.
                commandData = clientReader.ReadLine()

                If commandData IsNot Nothing Then

                    Dim commandArray() As String = Nothing
                    ' The command is the text before the first §. For a line that contains the
                    ' separator, such as name§1234$7, the command is name and the args are
                    ' {"1234", "7"}. Any text after a second § is dropped.
                    command = commandData.Split("§"c)(0)

                    ' Without the separator, commandArray stays Nothing; handlers that read
                    ' args(0) then throw, and the client receives an exception line.
                    If commandData.Contains(StringLiterals.NetworkBridgeServerSeparator) Then
                        commandArray = commandData.Split("§"c)(1).Split("$"c)
                    End If

                    Select Case command.ToLower

                        ' Ends the session deliberately; the listener is stopped, and a new
                        ' begin-event-writer command is needed to open another one.
                        Case StringLiterals.NetworkBridgeServerEndEventWriter
                            CloseEventStream()
                            CommonConfiguration.LogInformation("Event Writer Releasing", ApplicationPrefix.NetworkBridgeServerEventThread)
                            Exit While

                        Case Else

                            ' An unknown command is only logged; no reply line is written for it.
                            If CommandHandlers.ContainsKey(command.ToLower) = False Then
                                CommonConfiguration.LogWarning("DoEventListen -> Undefined<" & command.ToLower, Nothing, ApplicationPrefix.NetworkBridgeServerEventThread)
                            Else
                                ' Each handler writes its own reply through EventStreamWriter
                                ' before this loop reads the next line.
                                CommandHandlers(command.ToLower).Invoke(commandArray)
                            End If

                    End Select

                Else
                    ' The client has closed the stream, so the socket and listener are released
                    ' and the thread ends.
                    CloseEventStream()
                    Exit While
                End If

            End While

        Catch ex As Exception

            ' Releases the connection and DataPort after any failure, so a later
            ' begin-event-writer command can bind the port again.
            CloseEventStream()

            If Not EventStreamDisconnected Then
                CommonConfiguration.LogError("Event Thread Closing", ex, ApplicationPrefix.NetworkBridgeServerEventThread)
            Else
                CommonConfiguration.LogInformation("Event Writer Releasing", ApplicationPrefix.NetworkBridgeServerEventThread)
            End If

        End Try

    End Sub

#End Region

#Region " Close Event Socket "

    ''' <summary>
    ''' Called from both threads. It sets the flag before closing, so a blocked ReadLine fails on
    ''' the closed connection and a pending AcceptTcpClient ends on the stopped listener.
    ''' </summary>
    Private Shared Sub CloseEventStream()

        EventStreamDisconnected = True
        EventServerConnection?.Close()
        EventServerListener.Stop()

    End Sub

#End Region

    ''' <summary>
    ''' Reply for commands that return no value; the client gets the acknowledge literal as one
    ''' line.
    ''' </summary>
    Private Shared Sub WriteSocket()
        EventStreamWriter.WriteLine(StringLiterals.NetworkBridgeServerAcknowledge)
        EventStreamWriter.Flush()
    End Sub

    ''' <summary>
    ''' Each reply is a single line ended by WriteLine, and AutoFlush sends it at once.
    ''' </summary>
    Private Shared Sub WriteSocket(message As String)
        EventStreamWriter.WriteLine(message)
    End Sub

    ''' <summary>
    ''' The ExceptionLiteral prefix lets the client tell a failure apart from a value. Only the
    ''' message text is sent.
    ''' </summary>
    Private Shared Sub WriteSocket(exception As Exception)
        EventStreamWriter.WriteLine(StringLiterals.ExceptionLiteral + exception.Message)
    End Sub

    ''' <summary>
    ''' Every handler's Catch ends here, so a handler writes one reply line on both the success path
    ''' and the failure path. The method name comes from reflection inside each handler's Catch.
    ''' </summary>
    Private Shared Sub LogErrorAndWrite(exception As Exception, methodText As String)
        CommonConfiguration.LogError(StringLiterals.UnableToExecuteEventLiteral & methodText, exception, ApplicationPrefix.NetworkBridgeServer)
        WriteSocket(exception)
    End Sub

    ''' <summary>
    ''' Polls IsAlive every 100 ms with no timeout, so the caller stays blocked until the thread has
    ''' really ended.
    ''' </summary>
    Private Shared Sub WaitForThreadDone(thread As Threading.Thread)

        While 1 = 1

            If Not thread.IsAlive Then
                Exit While
            Else
                Threading.Thread.Sleep(100)
            End If

        End While

    End Sub

#Region " Fsuipc Library Functions "

#Region " Open "

    ''' <summary>
    ''' Expects args(0) as the version text and args(1) as a byte. A value outside 0 to 255, or text
    ''' that is not a number, throws, and the client gets an exception line.
    ''' </summary>
    Private Shared Sub FsuipcOpen(args() As String)

        Dim fsVersion As String = ""
        Dim backwardsCompatible As Byte = 0

        Try

            fsVersion = args(0)
            backwardsCompatible = Convert.ToByte(args(1))

            If Fsuipc Is Nothing Then
                ' The connector is built only once; later opens reuse it, with the same
                ' constructor arguments.
                Fsuipc = New FsuipcConnector(False, "", "", Nothing, 20)
            End If

            Fsuipc.Open(fsVersion, backwardsCompatible, False)
            WriteSocket()

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

#End Region

#Region " Close "

    Private Shared Sub FsuipcClose(args() As String)

        Try

            Fsuipc.Close()
            WriteSocket()

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

#End Region

#Region " Simulator Reads "

    ''' <summary>
    ''' Reads return a Guid, and its standard hyphenated text is sent back. The client later passes
    ''' that text to the matching Get command, which parses it with New Guid.
    ''' </summary>
    Private Shared Sub FsuipcReadByte(args() As String)

        Dim id As Guid = Guid.Empty
        Dim offset As Integer = 0

        Try

            ' Convert.ToInt32 expects decimal text; a missing or non-numeric offset fails the
            ' whole command.
            offset = Convert.ToInt32(args(0))
            id = Fsuipc.ReadByte(offset)

            WriteSocket(id.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub FsuipcReadBytes(args() As String)

        Dim id As Guid = Guid.Empty
        Dim offset As Integer = 0
        Dim length As Integer = 0

        Try

            offset = Convert.ToInt32(args(0))
            length = Convert.ToInt32(args(1))
            ' CShort limits the length to -32768 to 32767; for example, "40000" throws an
            ' OverflowException and the client receives an exception line.
            id = Fsuipc.ReadBytes(offset, CShort(length))

            WriteSocket(id.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub FsuipcReadShort(args() As String)

        Dim id As Guid = Guid.Empty
        Dim offset As Integer = 0

        Try

            offset = Convert.ToInt32(args(0))
            id = Fsuipc.ReadShort(offset)

            WriteSocket(id.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub FsuipcReadUShort(args() As String)

        Dim id As Guid = Guid.Empty
        Dim offset As Integer = 0

        Try

            offset = Convert.ToInt32(args(0))
            id = Fsuipc.ReadUShort(offset)

            WriteSocket(id.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub FsuipcReadInteger(args() As String)

        Dim id As Guid = Guid.Empty
        Dim offset As Integer = 0

        Try

            offset = Convert.ToInt32(args(0))
            id = Fsuipc.ReadInteger(offset)

            WriteSocket(id.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub FsuipcReadUInteger(args() As String)

        Dim id As Guid = Guid.Empty
        Dim offset As Integer = 0

        Try

            offset = Convert.ToInt32(args(0))
            id = Fsuipc.ReadUInteger(offset)

            WriteSocket(id.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub FsuipcReadLong(args() As String)

        Dim id As Guid = Guid.Empty
        Dim offset As Integer = 0

        Try

            offset = Convert.ToInt32(args(0))
            id = Fsuipc.ReadLong(offset)

            WriteSocket(id.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub FsuipcReadULong(args() As String)

        Dim id As Guid = Guid.Empty
        Dim offset As Integer = 0

        Try

            offset = Convert.ToInt32(args(0))
            id = Fsuipc.ReadULong(offset)

            WriteSocket(id.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub FsuipcReadSingle(args() As String)

        Dim id As Guid = Guid.Empty
        Dim offset As Integer = 0

        Try

            offset = Convert.ToInt32(args(0))
            id = Fsuipc.ReadSingle(offset)

            WriteSocket(id.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub FsuipcReadDouble(args() As String)

        Dim id As Guid = Guid.Empty
        Dim offset As Integer = 0

        Try

            offset = Convert.ToInt32(args(0))
            id = Fsuipc.ReadDouble(offset)

            WriteSocket(id.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub FsuipcReadString(args() As String)

        Dim id As Guid = Guid.Empty
        Dim offset As Integer = 0
        Dim length As Integer = 0

        Try

            offset = Convert.ToInt32(args(0))
            length = Convert.ToInt32(args(1))
            ' The length goes through CShort as in FsuipcReadBytes, so a length above 32767 fails
            ' before the connector is called.
            id = Fsuipc.ReadString(offset, CShort(length))

            WriteSocket(id.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

#End Region

#Region " Buffered Output Gets "

    ''' <summary>
    ''' The Get commands take the Guid text from a previous Read command as args(0); text that is
    ''' not a valid Guid throws a FormatException.
    ''' </summary>
    Private Shared Sub FsuipcGetByte(args() As String)

        Dim id As Guid = Guid.Empty
        Dim output As Byte = 0

        Try

            id = New Guid(args(0))
            output = Fsuipc.GetByte(id)

            WriteSocket(output.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    ''' <summary>
    ''' Sends the bytes as decimal numbers joined by "~", the same format that FsuipcWriteBytes
    ''' parses. For example, {1, 2, 255} becomes "1~2~255", and an empty array gives an empty line.
    ''' </summary>
    Private Shared Sub FsuipcGetBytes(args() As String)

        Const delimiter As String = "~"

        Dim id As Guid = Guid.Empty
        Dim output As String = ""

        Try

            id = New Guid(args(0))
            Dim values() As Byte = Fsuipc.GetBytes(id)

            For Each b As Byte In values
                ' The delimiter goes only between items, so the text never starts or ends with
                ' "~".
                If output.Length > 0 Then
                    output += delimiter
                End If
                output += b.ToString
            Next

            WriteSocket(output)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub FsuipcGetShort(args() As String)

        Dim id As Guid = Guid.Empty
        Dim output As Int16 = 0

        Try

            id = New Guid(args(0))
            output = Fsuipc.GetShort(id)

            WriteSocket(output.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub FsuipcGetUShort(args() As String)

        Dim id As Guid = Guid.Empty
        Dim output As UInt16 = 0

        Try

            id = New Guid(args(0))
            output = Fsuipc.GetUShort(id)

            WriteSocket(output.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub FsuipcGetInteger(args() As String)

        Dim id As Guid = Guid.Empty
        Dim output As Int32 = 0

        Try

            id = New Guid(args(0))
            output = Fsuipc.GetInteger(id)

            WriteSocket(output.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub FsuipcGetUInteger(args() As String)

        Dim id As Guid = Guid.Empty
        Dim output As UInt32 = 0

        Try

            id = New Guid(args(0))
            output = Fsuipc.GetUInteger(id)

            WriteSocket(output.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub FsuipcGetLong(args() As String)

        Dim id As Guid = Guid.Empty
        Dim output As Int64 = 0

        Try

            id = New Guid(args(0))
            output = Fsuipc.GetLong(id)

            WriteSocket(output.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub FsuipcGetULong(args() As String)

        Dim id As Guid = Guid.Empty
        Dim output As UInt64 = 0

        Try

            id = New Guid(args(0))
            output = Fsuipc.GetULong(id)

            WriteSocket(output.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    ''' <summary>
    ''' Floating values travel as fixed-point integers scaled by 1,000,000. For example, 0.25
    ''' becomes 250000. Assigning to Int64 rounds the product, so digits past the sixth decimal are
    ''' lost, and Single precision already limits the product before scaling.
    ''' </summary>
    Private Shared Sub FsuipcGetSingle(args() As String)

        Dim id As Guid = Guid.Empty
        Dim output As Int64 = 0

        Try

            id = New Guid(args(0))
            ' The Single product is narrowed to Int64 here; a magnitude above the Int64 range
            ' throws an OverflowException and the client gets an exception line.
            output = Fsuipc.GetSingle(id) * 1000000

            WriteSocket(output.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub FsuipcGetDouble(args() As String)

        Dim id As Guid = Guid.Empty
        Dim output As Int64 = 0

        Try

            id = New Guid(args(0))
            ' Same fixed-point format as FsuipcGetSingle, but the product is formed in Double. For
            ' example, 12.3456789 becomes 12345679.
            output = Fsuipc.GetDouble(id) * 1000000

            WriteSocket(output.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    ''' <summary>
    ''' The string is sent as one reply line.
    ''' </summary>
    Private Shared Sub FsuipcGetString(args() As String)

        Dim id As Guid = Guid.Empty

        Try

            id = New Guid(args(0))

            WriteSocket(Fsuipc.GetString(id))

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

#End Region

#Region " Simulator Writes "

    ''' <summary>
    ''' Writes return a Guid, and its text is sent back to the client. The value in args(1) must be
    ''' 0 to 255 or Convert.ToByte throws.
    ''' </summary>
    Private Shared Sub FsuipcWriteByte(args() As String)

        Dim id As Guid = Guid.Empty
        Dim offset As Integer = 0
        Dim value As Byte = 0

        Try

            offset = Convert.ToInt32(args(0))
            value = Convert.ToByte(args(1))
            id = Fsuipc.WriteByte(offset, value)

            WriteSocket(id.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub FsuipcWriteBytes(args() As String)

        Dim id As Guid = Guid.Empty
        Dim offset As Integer = 0
        Dim value As List(Of Byte) = New List(Of Byte)

        Try

            offset = Convert.ToInt32(args(0))
            ' args(1) holds decimal bytes joined by "~": "1~2~255" becomes {1, 2, 255}. An empty
            ' item, as in "1~~2" or an empty argument, throws a FormatException.
            For Each item As String In args(1).Split("~"c)
                value.Add(Convert.ToByte(item))
            Next
            id = Fsuipc.WriteBytes(offset, value.ToArray)

            WriteSocket(id.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub FsuipcWriteShort(args() As String)

        Dim id As Guid = Guid.Empty
        Dim offset As Integer = 0
        Dim value As Int16 = 0

        Try

            offset = Convert.ToInt32(args(0))
            ' Convert.ToInt16 rejects values outside -32768 to 32767 with an OverflowException.
            value = Convert.ToInt16(args(1))
            id = Fsuipc.WriteShort(offset, value)

            WriteSocket(id.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub FsuipcWriteUShort(args() As String)

        Dim id As Guid = Guid.Empty
        Dim offset As Integer = 0
        Dim value As UInt16 = 0

        Try

            offset = Convert.ToInt32(args(0))
            value = Convert.ToUInt16(args(1))
            id = Fsuipc.WriteUShort(offset, value)

            WriteSocket(id.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub FsuipcWriteInteger(args() As String)

        Dim id As Guid = Guid.Empty
        Dim offset As Integer = 0
        Dim value As Int32 = 0

        Try

            offset = Convert.ToInt32(args(0))
            value = Convert.ToInt32(args(1))
            id = Fsuipc.WriteInteger(offset, value)

            WriteSocket(id.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub FsuipcWriteUInteger(args() As String)

        Dim id As Guid = Guid.Empty
        Dim offset As Integer = 0
        Dim value As UInt32 = 0

        Try

            offset = Convert.ToInt32(args(0))
            value = Convert.ToUInt32(args(1))
            id = Fsuipc.WriteUInteger(offset, value)

            WriteSocket(id.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub FsuipcWriteLong(args() As String)

        Dim id As Guid = Guid.Empty
        Dim offset As Integer = 0
        Dim value As Int64 = 0

        Try

            offset = Convert.ToInt32(args(0))
            value = Convert.ToInt64(args(1))
            id = Fsuipc.WriteLong(offset, value)

            WriteSocket(id.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub FsuipcWriteULong(args() As String)

        Dim id As Guid = Guid.Empty
        Dim offset As Integer = 0
        Dim value As UInt64 = 0

        Try

            offset = Convert.ToInt32(args(0))
            value = Convert.ToUInt64(args(1))
            id = Fsuipc.WriteULong(offset, value)

            WriteSocket(id.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub FsuipcWriteSingle(args() As String)

        Dim id As Guid = Guid.Empty
        Dim offset As Integer = 0
        Dim value As Single = 0

        Try

            offset = Convert.ToInt32(args(0))
            ' This reverses the fixed-point format of the Get commands. For example, "1500000"
            ' becomes 1.5. The text must be a whole number, since "1.5" fails Convert.ToInt64, and
            ' the Double quotient is narrowed to Single.
            value = Convert.ToInt64(args(1)) / 1000000.0
            id = Fsuipc.WriteSingle(offset, value)

            WriteSocket(id.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub FsuipcWriteDouble(args() As String)

        Dim id As Guid = Guid.Empty
        Dim offset As Integer = 0
        Dim value As Double = 0

        Try

            offset = Convert.ToInt32(args(0))
            ' Same fixed-point parsing as FsuipcWriteSingle, but the quotient stays a Double.
            value = Convert.ToInt64(args(1)) / 1000000.0
            id = Fsuipc.WriteDouble(offset, value)

            WriteSocket(id.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub FsuipcWriteString(args() As String)

        Dim id As Guid = Guid.Empty
        Dim offset As Integer = 0
        Dim value As String = ""

        Try

            offset = Convert.ToInt32(args(0))
            ' Only args(1) is used. A value that contains "$" was already split into several args,
            ' so only its first part is written.
            value = args(1)
            id = Fsuipc.WriteString(offset, value)

            WriteSocket(id.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Takes no arguments and replies with an acknowledgment once the connector's Process call
    ''' returns.
    ''' </summary>
    Private Shared Sub FsuipcProcess(args() As String)

        Try

            Fsuipc.Process()
            WriteSocket()

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    ''' <summary>
    ''' Expects five args: a name, three booleans and an integer. Convert.ToBoolean accepts "True"
    ''' or "False" in any case. The result is sent back as "True" or "False".
    ''' </summary>
    Private Shared Sub FsuipcSetWeather(args() As String)

        Dim name As String = ""
        Dim flag1 As Boolean = False
        Dim flag2 As Boolean = False
        Dim flag3 As Boolean = False
        Dim value As Integer = 0
        Dim result As Boolean = False

        Try

            name = args(0)
            flag1 = Convert.ToBoolean(args(1))
            flag2 = Convert.ToBoolean(args(2))
            flag3 = Convert.ToBoolean(args(3))
            value = Convert.ToInt32(args(4))
            result = Fsuipc.SetWeather(name, flag1, flag2, flag3, value)

            WriteSocket(result.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

#End Region

#Region " ESP Connector Functions "

#Region " Connect "

    ''' <summary>
    ''' args(0) picks the connector class by its VersionName, and args(1) is the maximum client
    ''' count as a byte.
    ''' </summary>
    Private Shared Sub EspConnect(args() As String)

        Dim simulator As String = ""
        Dim maxClients As Byte = 0

        Try

            simulator = args(0)
            maxClients = Convert.ToByte(args(1))

            ' The old connector's events are unhooked before it is disconnected, so its callbacks
            ' cannot add to the queue of the new session.
            If Esp IsNot Nothing Then
                RemoveHandler Esp.SimulatorClosed, AddressOf OnSimulatorClosed
                RemoveHandler Esp.MenuItemClicked, AddressOf OnMenuItemClicked
                Esp.Disconnect()
            End If
            ' If the name matches neither version, Esp is not replaced. A first connect then fails
            ' on AddHandler with an exception reply, and a later connect reattaches to the
            ' previous instance and connects it again.
            Select Case simulator
                Case P3dV60Connector.VersionName
                    Esp = New P3dV60Connector(False, "", "", Nothing, 20)
                Case P3dV61Connector.VersionName
                    Esp = New P3dV61Connector(False, "", "", Nothing, 20)
            End Select
            AddHandler Esp.SimulatorClosed, AddressOf OnSimulatorClosed
            AddHandler Esp.MenuItemClicked, AddressOf OnMenuItemClicked
            ' The queue is created on first connect and cleared on every connect, so messages from
            ' an earlier session are never returned. This Clear runs without taking
            ' ReaderWriterLock.
            If LateraxMessages Is Nothing Then
                LateraxMessages = New List(Of String)
            End If
            LateraxMessages.Clear()

            Esp.Connect(maxClients)
            WriteSocket()

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

#End Region

#Region " Disconnect "

    ''' <summary>
    ''' Fails with an exception reply if Esp is Nothing, because the event unhooking runs first.
    ''' </summary>
    Private Shared Sub EspDisconnect(args() As String)

        Try

            RemoveHandler Esp.SimulatorClosed, AddressOf OnSimulatorClosed
            RemoveHandler Esp.MenuItemClicked, AddressOf OnMenuItemClicked

            With Esp
                .Disconnect()
                Esp = Nothing
                ' Messages not yet fetched are discarded on disconnect.
                LateraxMessages.Clear()
            End With

            WriteSocket()

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

#End Region

#Region " Esp Gets / Sets "

    ''' <summary>
    ''' The connector's system state is narrowed to a Byte and sent as decimal text.
    ''' </summary>
    Private Shared Sub EspGetSystemState(args() As String)

        Dim output As Byte = 0

        Try

            output = Esp.GetSystemState

            WriteSocket(output.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub EspGetServerVersion(args() As String)

        Try

            WriteSocket(Esp.GetServerVersion.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub EspGetPosition(args() As String)

        Dim value As PointF = Nothing

        Try

            value = Esp.GetAircraftPosition

            ' Both coordinates use the fixed-point format. X 45.5 and Y -73.25 become "45500000",
            ' then the separator, then "-73250000". Convert.ToInt64 rounds each product to the
            ' nearest integer.
            WriteSocket(Convert.ToInt64(value.X * 1000000).ToString & StringLiterals.NetworkBridgeServerSeparator & Convert.ToInt64(value.Y * 1000000).ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub EspGetGroundSpeed(args() As String)

        Dim value As Integer = 0

        Try

            value = Esp.GetAircraftGroundSpeed

            WriteSocket(value.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    ''' <summary>
    ''' Drains the event queue. The messages are joined with the separator, for example {"a", "b"}
    ''' becomes "a", the separator, then "b", and the queue is then cleared, so each message is
    ''' delivered once. An empty queue gives an empty line. Before any EspConnect the list is
    ''' Nothing, and the client gets an exception line.
    ''' </summary>
    Private Shared Sub EspGetLateraxMessages(args() As String)

        Dim output As String = ""

        Try

            ' The write lock is needed because the list is changed here and the connector event
            ' callbacks add to it at the same time.
            ReaderWriterLock.EnterWriteLock()

            For Each message As String In LateraxMessages
                If output.Length > 0 Then
                    output += StringLiterals.NetworkBridgeServerSeparator
                End If
                output += message
            Next

            LateraxMessages.Clear()

            WriteSocket(output)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        Finally
            ' Releases the lock only if it was taken, so a failure before EnterWriteLock succeeded
            ' does not cause a second error here.
            If ReaderWriterLock.IsWriteLockHeld Then
                ReaderWriterLock.ExitWriteLock()
            End If
        End Try

    End Sub

    Private Shared Sub EspIsAircraftOnGround(args() As String)

        Dim value As Boolean = False

        Try

            value = Esp.IsAircraftOnGround

            WriteSocket(value.ToString)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub EspSetDynamicUpdateRate(args() As String)

        Dim rate As Integer = 0

        Try

            ' The rate must be decimal text within the Int32 range; it is passed on unchanged.
            rate = Convert.ToInt32(args(0))
            Esp.SetDynamicUpdateRate(rate)
            WriteSocket()

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

#End Region

#Region " Menu Functions "

    ''' <summary>
    ''' Takes no arguments and replies with an acknowledgment once the mode change returns.
    ''' </summary>
    Private Shared Sub EspSetStationMode(args() As String)

        Try

            Esp.SetStationMode()
            WriteSocket()

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub EspSetGlobalMode(args() As String)

        Try

            Esp.SetGlobalMode()
            WriteSocket()

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    ''' <summary>
    ''' args(0) is the menu item name, and args(1) is its display text. The same name is what
    ''' OnMenuItemClicked later queues.
    ''' </summary>
    Private Shared Sub EspAddMenuItem(args() As String)

        Dim name As String = ""
        Dim text As String = ""

        Try

            name = args(0)
            text = args(1)
            Esp.AddMenuItem(name, text)
            WriteSocket()

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    ''' <summary>
    ''' Expects three args in order: the parent name, the sub-item name and the sub-item text.
    ''' </summary>
    Private Shared Sub EspAddSubMenuItem(args() As String)

        Dim parentName As String = ""
        Dim subName As String = ""
        Dim subText As String = ""

        Try

            parentName = args(0)
            subName = args(1)
            subText = args(2)
            Esp.AddSubMenuItem(parentName, subName, subText)
            WriteSocket()

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    ''' <summary>
    ''' The item is chosen by the name that was given when it was added.
    ''' </summary>
    Private Shared Sub EspDeleteMenuItem(args() As String)

        Dim name As String = ""

        Try

            name = args(0)
            Esp.DeleteMenuItem(name)
            WriteSocket()

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    ''' <summary>
    ''' Expects two args: the parent name and the sub-item name.
    ''' </summary>
    Private Shared Sub EspDeleteSubMenuItem(args() As String)

        Dim parentName As String = ""
        Dim subName As String = ""

        Try

            parentName = args(0)
            subName = args(1)
            Esp.DeleteSubMenuItem(parentName, subName)
            WriteSocket()

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

#End Region

#Region " Weather Functions "

    ''' <summary>
    ''' Only args(0) is passed to the connector.
    ''' </summary>
    Private Shared Sub EspSetWeather(args() As String)

        Dim name As String = ""

        Try

            name = args(0)
            Esp.SetWeather(name)
            WriteSocket()

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    ''' <summary>
    ''' The whole args array is passed through unchanged; it is Nothing when the command line had no
    ''' separator.
    ''' </summary>
    Private Shared Sub EspSetGlobalWeather(args() As String)

        Try

            Esp.SetWeatherGlobal(args)
            WriteSocket()

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    ''' <summary>
    ''' Bound through relaxed delegate conversion, so any arguments the client sends are ignored.
    ''' </summary>
    Private Shared Sub EspSetClearWeather()

        Try

            Esp.SetClearWeatherTheme()
            WriteSocket()

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub EspGetWeather(args() As String)

        Dim name As String = ""

        Try

            name = args(0)
            ' Only the first element the connector returns is sent. An empty result makes First
            ' throw an InvalidOperationException, and the client gets an exception line.
            WriteSocket(Esp.GetWeather(name).First)

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub EspCreateWeatherStation(args() As String)

        Dim guid As String = ""
        Dim name As String = ""
        Dim lat As Single = 0
        Dim lon As Single = 0
        Dim alt As Single = 0

        Try

            ' args(0) is passed on as text without being parsed as a Guid.
            guid = args(0)
            name = args(1)
            ' Latitude, longitude and altitude use the fixed-point format: "45500000" becomes
            ' 45.5. The text must be whole numbers, and each quotient is narrowed to Single.
            lat = Convert.ToInt64(args(2)) / 1000000.0
            lon = Convert.ToInt64(args(3)) / 1000000.0
            alt = Convert.ToInt64(args(4)) / 1000000.0
            Esp.CreateWeatherStation(guid, name, lat, lon, alt)
            WriteSocket()

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    ''' <summary>
    ''' The station is chosen by the text in args(0).
    ''' </summary>
    Private Shared Sub EspRemoveWeatherStation(args() As String)

        Dim name As String = ""

        Try

            name = args(0)
            Esp.RemoveWeatherStation(name)
            WriteSocket()

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

    Private Shared Sub EspDisplayText(args() As String)

        Dim text As String = ""
        Dim duration As Integer = 0

        Try

            text = args(0)
            ' The duration must be decimal text within the Int32 range.
            duration = Convert.ToInt32(args(1))
            Esp.DisplayText(text, duration)
            WriteSocket()

        Catch ex As Exception
            LogErrorAndWrite(ex, System.Reflection.MethodBase.GetCurrentMethod.Name)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Runs on whichever thread the connector raises the event, so it takes the same lock as
    ''' EspGetLateraxMessages before it adds the termination literal.
    ''' </summary>
    Private Shared Sub OnSimulatorClosed()
        ReaderWriterLock.EnterWriteLock()
        LateraxMessages.Add(StringLiterals.TerminationLiteral)
        ReaderWriterLock.ExitWriteLock()
    End Sub

    Private Shared Sub OnMenuItemClicked(name As String)
        ReaderWriterLock.EnterWriteLock()
        ' The clicked item's name is appended directly after MenuClickedLiteral. The client gets
        ' it from the next drain of the queue.
        LateraxMessages.Add(StringLiterals.MenuClickedLiteral & name)
        ReaderWriterLock.ExitWriteLock()
    End Sub

#End Region

    ' This EventHandler is called to locate related assemblies not automatically found
    Private Shared Function LoadAssembly(ByVal sender As Object, ByVal args As System.ResolveEventArgs) As Object

        ' The name of the assembly sought
        Dim assemblyFullName As String = args.Name

        ' The match is against the full requested assembly name, so the literal must equal it
        ' exactly. LoadFrom resolves the relative file name against the current directory, and
        ' returning Nothing leaves the default load failure in place.
        Select Case assemblyFullName

            Case StringLiterals.NetworkBridgeServerConnectorsAssemblyName
                Return Reflection.Assembly.LoadFrom("CalviTor.RealWeather.Library.Client.Connectors.dll")

            Case StringLiterals.NetworkBridgeServerEspConnectorsAssemblyName
                Return Reflection.Assembly.LoadFrom("CalviTor.RealWeather.Library.Package.Client.Connectors.Esp.dll")

            Case Else
                Return Nothing

        End Select

    End Function

#End Region

#End Region

    ''' <summary>
    ''' The args array passed to each handler is the list split on "$" after the first §, or Nothing
    ''' when the line had no separator.
    ''' </summary>
    Private Delegate Sub CommandHandler(args() As String)

End Class
