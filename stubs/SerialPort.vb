' Stand-in for System.IO.Ports.SerialPort, compiled into the core only off Windows. Mono's
' SerialPort never raises DataReceived, and its Open fails on a pseudo-terminal, so here the port
' is opened as a file (a pty made by socat, or a serial device) and read on a background thread.
' Only the members DeviceProgrammer uses are here; the line settings are kept but not applied.
Imports System.IO
Imports System.IO.Ports
Imports System.Threading

Namespace DeviceIO
    Friend Class SerialPort
        ' One stream for each direction: a FileStream shares one buffer between reads and writes.
        Private _stream As FileStream
        Private _output As FileStream
        Private _reader As Thread
        Private _received As New List(Of Byte)

        Public Sub New(ByVal portName As String)
            Me.PortName = portName
        End Sub

        Public Property PortName As String
        Public Property BaudRate As Integer = 9600
        Public Property DataBits As Integer = 8
        Public Property Parity As Parity
        Public Property StopBits As StopBits = StopBits.One
        Public Property Handshake As Handshake
        Public Property DtrEnable As Boolean
        Public Property RtsEnable As Boolean

        Public Event DataReceived As EventHandler(Of SerialDataReceivedEventArgs)

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return _stream IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' Puts the terminal in raw mode with reads that return after a tenth of a second, so the
        ''' reading thread sees Close in time.
        ''' </summary>
        Public Sub Open()
            If IsOpen Then Throw New InvalidOperationException("The port is already open.")
            Using stty As Process = Process.Start(New ProcessStartInfo("stty", "-F """ & PortName & """ raw -echo min 0 time 1") With {.UseShellExecute = False})
                stty.WaitForExit()
            End Using
            Dim stream As New FileStream(PortName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
            _output = New FileStream(PortName, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
            _stream = stream
            _reader = New Thread(Sub() ReadLoop(stream))
            _reader.IsBackground = True
            _reader.Start()
        End Sub

        Public Sub Close()
            Dim stream As FileStream = _stream
            If stream Is Nothing Then Return
            _stream = Nothing
            If Thread.CurrentThread IsNot _reader Then _reader.Join()
            stream.Close()
            _output.Close()
            SyncLock _received
                _received.Clear()
            End SyncLock
        End Sub

        Public Sub Write(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer)
            If Not IsOpen Then Throw New InvalidOperationException("The port is closed.")
            _output.Write(buffer, offset, count)
            _output.Flush()
        End Sub

        Public ReadOnly Property BytesToRead As Integer
            Get
                SyncLock _received
                    Return _received.Count
                End SyncLock
            End Get
        End Property

        Public Function Read(ByVal buffer() As Byte, ByVal offset As Integer, ByVal count As Integer) As Integer
            SyncLock _received
                count = Math.Min(count, _received.Count)
                _received.CopyTo(0, buffer, offset, count)
                _received.RemoveRange(0, count)
                Return count
            End SyncLock
        End Function

        Private Sub ReadLoop(ByVal stream As FileStream)
            Dim buffer(255) As Byte
            While _stream Is stream
                Dim count As Integer = stream.Read(buffer, 0, buffer.Length)
                If count > 0 AndAlso _stream Is stream Then
                    SyncLock _received
                        _received.AddRange(buffer.Take(count))
                    End SyncLock
                    RaiseEvent DataReceived(Me, New SerialDataReceivedEventArgs(SerialData.Chars))
                End If
            End While
        End Sub
    End Class

    Friend Class SerialDataReceivedEventArgs
        Inherits EventArgs

        Public Sub New(ByVal eventType As SerialData)
            Me.EventType = eventType
        End Sub

        Public ReadOnly Property EventType As SerialData
    End Class
End Namespace
