' The names under which the bridge and its threads log.
Public NotInheritable Class ApplicationPrefix

    Public Const NetworkBridgeServer As String = "NetworkBridgeServer"
    Public Const NetworkBridgeServerThread As String = "NetworkBridgeServer - Listener"
    Public Const NetworkBridgeServerEventThread As String = "NetworkBridgeServer - Event"

End Class
