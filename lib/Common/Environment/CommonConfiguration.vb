Namespace Environment

    ' The program's folder and its log, one line an entry on standard output.
    Public NotInheritable Class CommonConfiguration

        <ThreadStatic>
        Private Shared _threadName As String
        Private Shared _workingPath As String = ""

        ' The program's folder, ending in the directory separator so that a file name can follow it.
        ' A "file:" form, as a code base's folder comes under Mono, is taken as its local path.
        Public Shared Property WorkingPath As String
            Get
                Return _workingPath
            End Get
            Set(value As String)
                If value.StartsWith("file:") Then
                    value = value.Substring("file:".Length)
                End If
                If Not value.EndsWith(IO.Path.DirectorySeparatorChar) Then
                    value &= IO.Path.DirectorySeparatorChar
                End If
                _workingPath = value
            End Set
        End Property

        ' Names the calling thread in the log lines it writes.
        Public Shared Sub RegisterThread(name As String)
            _threadName = name
        End Sub

        Public Shared Sub LogInformation(message As String, source As String)
            Log("INFO", message, Nothing, source)
        End Sub

        Public Shared Sub LogWarning(message As String, exception As Exception, source As String)
            Log("WARN", message, exception, source)
        End Sub

        Public Shared Sub LogError(message As String, exception As Exception, source As String)
            Log("ERROR", message, exception, source)
        End Sub

        Private Shared Sub Log(level As String, message As String, exception As Exception, source As String)
            Dim line As String = String.Join(" | ", Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff"), level, _threadName, source, message)
            If exception IsNot Nothing Then
                line &= " | " & exception.Message
            End If
            Console.WriteLine(line)
        End Sub

    End Class

End Namespace
