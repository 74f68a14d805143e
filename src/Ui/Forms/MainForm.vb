' Main window of the network bridge. When first shown, it reads the ports from config.pref in the
' working directory, starts NetworkBridgeServer, shows the result and then hides to the tray icon.
' The ServerActive flag records a successful start, so the exit path calls StopBridge only when
' the server is running. Both exit paths end the process with End.
Namespace Ui.Forms
Public Class MainForm
    Private Property ServerActive As Boolean = False

    Private Sub CursorInProcess()
        Cursor = Cursors.WaitCursor

    End Sub

    Private Sub CursorStandBy()
        Cursor = Cursors.Default

    End Sub

    Private Sub MainForm_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Dim content As String = ""
        Dim version As Version = My.Application.Info.Version
        ' The build number is padded to four digits, so version 2.1.7 becomes "2.1.0007".
        Dim productVersion As String = version.Major & "." & version.Minor & "." & version.Build.ToString("0000")
        RealWeather.Library.Common.Environment.CommonConfiguration.RegisterThread("Forms - MainForm")
        ' CodeBase is a file URI, so GetDirectoryName yields a path starting with "file:\" and the
        ' Replace strips that prefix.
        RealWeather.Library.Common.Environment.CommonConfiguration _
            .WorkingPath = IO.Path _
            .GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().CodeBase) _
            .Replace("file:\", String.Empty)
        RealWeather.Library.Common.Environment.CommonConfiguration.LogInformation("Config.xml file: " & productVersion, "Main")
        Text = "[RealWeather] Network Bridge (" & productVersion & ")"

        StatusLabel.Text = "Starting Bridge..."
        LogoBox.Image = My.Resources.MenuBurgerIcon
        CursorInProcess()
        ' DoEvents lets the status text and icon repaint before Sleep blocks the UI thread for one
        ' second.
        Application.DoEvents()
        Threading.Thread.Sleep(1000)
        Application.DoEvents()

        'Check for launch arguments. If arguments are set, procedure is aborted (the user shall not use the Bridge in this way).
        If My.Application.CommandLineArgs.Count <> 0 Then
            CursorStandBy()
            MessageBox.Show(
                "The Network Bridge does not need any command line argument to start up." & vbCrLf & _
                "Instead, it will seek the public port from an existing configuration file.", "[RealWeather] Network Bridge", MessageBoxButtons.OK,
                MessageBoxIcon.Error)
            End
        End If

        ' Any exception here ends the process after a warning and a log entry, including a missing
        ' config file, a non-numeric port or a StartBridge failure.
        Try
        If My.Application.CommandLineArgs.Count > 0 Then
            'Socket port address has been defined as launch argument
            NetworkBridgeServer.Port = CInt(My.Application.CommandLineArgs(0))
            NetworkBridgeServer.DataPort = NetworkBridgeServer.Port + 1

            If My.Application.CommandLineArgs.Count > 1 Then
                NetworkBridgeServer.DataPort = CInt(My.Application.CommandLineArgs(1))
            End If
        Else
            'Read the bridge port settings from the configuration file.
            content = IO.File.ReadAllText(RealWeather.Library.Common.Environment.CommonConfiguration.WorkingPath & "config.pref")
            ' "5000;5002" gives Port 5000 and DataPort 5002, while a plain "5000" gives DataPort
            ' 5001.
            If content.Contains(";") Then
                NetworkBridgeServer.Port = CType(content.Split(";"c)(0), Integer)
                NetworkBridgeServer.DataPort = CType(content.Split(";"c)(1), Integer)
            Else
                NetworkBridgeServer.Port = CInt(content)
                NetworkBridgeServer.DataPort = NetworkBridgeServer.Port + 1
            End If
        End If

            NetworkBridgeServer.StartBridge()

        Catch ex As Exception
            CursorStandBy()
            MessageBox.Show("An error occured while starting up the Bridge." & vbCrLf & ex.Message, "[RealWeather] Network Bridge", _
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            RealWeather.Library.Common.Environment.CommonConfiguration.LogError("ex", ex, "Main")
            End
        End Try

        ' This line is reached only after StartBridge returns, so ExitLink_LinkClicked knows
        ' StopBridge is needed.
        ServerActive = True

        StatusLabel.Text = "The Bridge is currently opened on port " & NetworkBridgeServer.Port.ToString & ". The application will close when the socket server is closed."
        LogoBox.Image = My.Resources.MainIcon
        Application.DoEvents()
        Threading.Thread.Sleep(2000)

        ' This reuses the hide handler with empty event arguments, which that handler never reads.
        HideLink_LinkClicked(Me, Nothing)
        CursorStandBy()
    End Sub

    Private Sub ExitLink_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles ExitLink.LinkClicked
        ' The guard skips StopBridge when the server never started, and clearing the flag stops a
        ' second exit call from stopping it again.
        If ServerActive Then
            NetworkBridgeServer.StopBridge()
            ServerActive = False
        End If
        RealWeather.Library.Common.Environment.CommonConfiguration.LogInformation("Application closed", "ExitLink_LinkClicked")
        End

    End Sub

    Private Sub HideLink_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles HideLink.LinkClicked
        ' The tray icon and the window are always toggled opposite each other, so one of them
        ' stays available to the user.
        TrayIcon.Visible = True
        Visible = False
    End Sub

    Private Sub TrayIcon_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles TrayIcon.MouseDoubleClick
        TrayIcon.Visible = False
        Visible = True
    End Sub

    Private Sub ExitMenuItem_Click(sender As Object, e As EventArgs) Handles ExitMenuItem.Click
        ' The tray menu exit follows the same stop, log and End path as the exit link.
        ExitLink_LinkClicked(Me, Nothing)
    End Sub
End Class
End Namespace
