Imports Simulator

' The simulator's offsets through FSUIPC: each read and write is queued under a Guid, Process
' carries the queue out in order, and each Get converts the bytes that its read brought back.
Public Class FsuipcConnector

    ''' <summary>
    ''' Set by Open and cleared by Close; every queue and result call reaches it through the
    ''' checking property below.
    ''' </summary>
    Private _simulator As FlightSimulator
    ''' <summary>
    ''' Pending requests in call order; Data is Nothing for a read and holds the bytes to write for
    ''' a write.
    ''' </summary>
    Private ReadOnly _queue As New Queue(Of (Id As Guid, Offset As Integer, Length As Integer, Data As Byte()))
    ''' <summary>
    ''' Holds only the results of the last Process, keyed by each read's Guid; writes never appear
    ''' here.
    ''' </summary>
    Private _results As New Dictionary(Of Guid, Byte())

    ' The caller's settings; the stand-in needs none of them.
    Public Sub New(traceEnabled As Boolean, traceFolder As String, traceFile As String, owner As Object, timeout As Integer)
    End Sub

    ''' <summary>
    ''' Throws InvalidOperationException before Open, after Close, or once the simulator has quit.
    ''' </summary>
    Private ReadOnly Property Simulator As FlightSimulator
        Get
            If _simulator Is Nothing Then
                Throw New InvalidOperationException("FSUIPC is not open.")
            End If
            _simulator.EnsureRunning()
            Return _simulator
        End Get
    End Property

    Public Sub Open(simulatorVersion As String, backwardsCompatible As Byte, retry As Boolean)
        ' A simulator that has quit throws here, and the connector stays as it was.
        FlightSimulator.Current.EnsureRunning()
        _simulator = FlightSimulator.Current
    End Sub

    Public Sub Close()
        ' Also drops unprocessed requests and all results, so ids handed out earlier can no longer
        ' be answered.
        _simulator = Nothing
        _queue.Clear()
        _results.Clear()
    End Sub

    ' Carries out the queued reads and writes in order; the Gets then answer from these reads.
    Public Sub Process()
        ' This is the simulator's own array, so the writes below change it in place, and later
        ' reads, even in the same batch, see them.
        Dim memory As Byte() = Simulator.Memory
        ' Built fresh, so results from an earlier Process are dropped even when this batch holds
        ' no reads.
        Dim results As New Dictionary(Of Guid, Byte())
        While _queue.Count > 0
            ' If an offset and length run past the 65536 bytes, Array.Copy throws: the requests
            ' before it are done, this one is lost, later ones stay queued, and _results keeps the
            ' previous batch.
            Dim request = _queue.Dequeue()
            If request.Data Is Nothing Then
                ' A length of 4 makes an array with indexes 0 to 3.
                Dim bytes(request.Length - 1) As Byte
                Array.Copy(memory, request.Offset, bytes, 0, request.Length)
                results(request.Id) = bytes
            Else
                ' A write ignores Length and uses the data's own length.
                Array.Copy(request.Data, 0, memory, request.Offset, request.Data.Length)
            End If
        End While
        _results = results
    End Sub

    Private Function Enqueue(offset As Integer, length As Integer, Optional data As Byte() = Nothing) As Guid
        ' Each request gets a fresh Guid, so two reads of the same offset get separate results.
        Dim id As Guid = Guid.NewGuid
        _queue.Enqueue((id, offset, length, data))
        Return id
    End Function

    Public Function ReadByte(offset As Integer) As Guid
        Return Enqueue(offset, 1)
    End Function

    Public Function ReadBytes(offset As Integer, length As Short) As Guid
        ' Length is in bytes; GetBytes on this id returns exactly that many.
        Return Enqueue(offset, length)
    End Function

    Public Function ReadShort(offset As Integer) As Guid
        Return Enqueue(offset, 2)
    End Function

    Public Function ReadUShort(offset As Integer) As Guid
        Return Enqueue(offset, 2)
    End Function

    Public Function ReadInteger(offset As Integer) As Guid
        Return Enqueue(offset, 4)
    End Function

    Public Function ReadUInteger(offset As Integer) As Guid
        Return Enqueue(offset, 4)
    End Function

    Public Function ReadLong(offset As Integer) As Guid
        Return Enqueue(offset, 8)
    End Function

    Public Function ReadULong(offset As Integer) As Guid
        Return Enqueue(offset, 8)
    End Function

    Public Function ReadSingle(offset As Integer) As Guid
        Return Enqueue(offset, 4)
    End Function

    Public Function ReadDouble(offset As Integer) As Guid
        Return Enqueue(offset, 8)
    End Function

    Public Function ReadString(offset As Integer, length As Short) As Guid
        Return Enqueue(offset, length)
    End Function

    Public Function GetByte(id As Guid) As Byte
        ' An id that was not a read in the last Process, including a write's id, throws
        ' KeyNotFoundException.
        Return _results(id)(0)
    End Function

    Public Function GetBytes(id As Guid) As Byte()
        Return _results(id)
    End Function

    Public Function GetShort(id As Guid) As Short
        ' BitConverter uses the machine's byte order, the same one the Write methods use, so a
        ' value written and read back at one offset comes back unchanged; a result shorter than 2
        ' bytes throws.
        Return BitConverter.ToInt16(_results(id), 0)
    End Function

    Public Function GetUShort(id As Guid) As UShort
        Return BitConverter.ToUInt16(_results(id), 0)
    End Function

    Public Function GetInteger(id As Guid) As Integer
        ' Needs at least 4 bytes: an id from ReadByte throws, and an id from ReadLong gives a
        ' value from its first four bytes.
        Return BitConverter.ToInt32(_results(id), 0)
    End Function

    Public Function GetUInteger(id As Guid) As UInteger
        Return BitConverter.ToUInt32(_results(id), 0)
    End Function

    Public Function GetLong(id As Guid) As Long
        Return BitConverter.ToInt64(_results(id), 0)
    End Function

    Public Function GetULong(id As Guid) As ULong
        Return BitConverter.ToUInt64(_results(id), 0)
    End Function

    Public Function GetSingle(id As Guid) As Single
        Return BitConverter.ToSingle(_results(id), 0)
    End Function

    Public Function GetDouble(id As Guid) As Double
        Return BitConverter.ToDouble(_results(id), 0)
    End Function

    ' ASCII up to the first NUL.
    Public Function GetString(id As Guid) As String
        Dim bytes As Byte() = _results(id)
        ' For "EGLL" followed by zeros in a 16-byte read, IndexOf gives 4, so 4 bytes are decoded;
        ' with no NUL it gives -1, and the whole array is decoded.
        Dim length As Integer = Array.IndexOf(bytes, CByte(0))
        Return Text.Encoding.ASCII.GetString(bytes, 0, If(length < 0, bytes.Length, length))
    End Function

    Public Function WriteByte(offset As Integer, value As Byte) As Guid
        ' Length and data are both 1 byte, so Process copies one byte.
        Return Enqueue(offset, 1, {value})
    End Function

    Public Function WriteBytes(offset As Integer, value As Byte()) As Guid
        Return Enqueue(offset, value.Length, value)
    End Function

    Public Function WriteShort(offset As Integer, value As Short) As Guid
        Return Enqueue(offset, 2, BitConverter.GetBytes(value))
    End Function

    Public Function WriteUShort(offset As Integer, value As UShort) As Guid
        Return Enqueue(offset, 2, BitConverter.GetBytes(value))
    End Function

    Public Function WriteInteger(offset As Integer, value As Integer) As Guid
        Return Enqueue(offset, 4, BitConverter.GetBytes(value))
    End Function

    Public Function WriteUInteger(offset As Integer, value As UInteger) As Guid
        Return Enqueue(offset, 4, BitConverter.GetBytes(value))
    End Function

    Public Function WriteLong(offset As Integer, value As Long) As Guid
        Return Enqueue(offset, 8, BitConverter.GetBytes(value))
    End Function

    Public Function WriteULong(offset As Integer, value As ULong) As Guid
        Return Enqueue(offset, 8, BitConverter.GetBytes(value))
    End Function

    Public Function WriteSingle(offset As Integer, value As Single) As Guid
        Return Enqueue(offset, 4, BitConverter.GetBytes(value))
    End Function

    Public Function WriteDouble(offset As Integer, value As Double) As Guid
        Return Enqueue(offset, 8, BitConverter.GetBytes(value))
    End Function

    ' ASCII with a closing NUL.
    Public Function WriteString(offset As Integer, value As String) As Guid
        ' "EGLL" becomes 5 bytes; ASCIIEncoding replaces any non-ASCII character with "?".
        Dim bytes As Byte() = Text.Encoding.ASCII.GetBytes(value & vbNullChar)
        Return Enqueue(offset, bytes.Length, bytes)
    End Function

    ' Hands the weather, a METAR whose first word is its station, to the simulator and returns
    ' whether it took it. The stand-in holds nothing that the three flags and the value act on.
    Public Function SetWeather(metar As String, flag1 As Boolean, flag2 As Boolean, flag3 As Boolean, value As Integer) As Boolean
        ' Not queued: the observation goes to the simulator at once, without waiting for Process.
        Return Simulator.TakeObservation(metar)
    End Function

End Class
