Namespace P3dV61

    ' Prepar3D v6.1 through its SimConnect 6.1.
    Public Class P3dV61Connector
        Inherits EspConnector

        ''' <summary>
        ''' The name a client sends in espconnect to get this connector; the tests connect as P3dV61
        ''' and then find version 6.1 on the simulator.
        ''' </summary>
        Public Const VersionName As String = "P3dV61"

        Public Sub New(traceEnabled As Boolean, traceFolder As String, traceFile As String, owner As Object, timeout As Integer)
            MyBase.New(traceEnabled, traceFolder, traceFile, owner, timeout)
        End Sub

        ''' <summary>
        ''' Connect writes this onto the simulator's ClientVersion.
        ''' </summary>
        Protected Overrides ReadOnly Property SimConnectVersion As Version
            Get
                Return New Version(6, 1)
            End Get
        End Property

    End Class

End Namespace
