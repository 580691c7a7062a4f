' Stand-in for the programmed unit, to use the program without hardware. It opens its end of a
' pty pair made by socat and answers the programmer's packets: the firmware version, the inquiry,
' and reads and writes of the commands in its settings file (Device.txt beside it). It keeps what
' each write sends, per command and parameter bytes, and answers a read from that (zeros until
' written). Usage: mono DeviceStandIn.exe PORT [SETTINGS]
Imports System.IO
Imports System.Text
Imports DeviceProgrammer.Core.DeviceIO

''' <summary>
''' Reads the port in chunks and keeps any unframed bytes in received, letting NextFrame pull out
''' whole checked frames for Answer. A command matches by request code and data length: parameters
''' alone for a read, and parameters plus value for a write. Both branches share the stored key,
''' which is built from the read code and the parameter bytes.
''' </summary>
Module Program
    Private Class CommandInfo
        Public Codes() As Byte
        Public ParameterLength As Integer
        Public ValueLength As Integer
    End Class

    Private deviceId As String = "    "
    Private productId As Byte
    Private firmware As New Version(0, 0)
    Private commands As New List(Of CommandInfo)
    Private stored As New Dictionary(Of String, Byte())

    Function Main(ByVal args() As String) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: DeviceStandIn PORT [SETTINGS]")
            Return 2
        End If
        LoadSettings(If(args.Length > 1, args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Device.txt")))

        Using port As New FileStream(args(0), FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
            Console.WriteLine("Listening on " & args(0))
            Dim received As New List(Of Byte)
            Dim buffer(255) As Byte
            Dim count As Integer = port.Read(buffer, 0, buffer.Length)
            While count > 0
                received.AddRange(buffer.Take(count))
                Dim request As Packet = NextFrame(received)
                While request IsNot Nothing
                    Dim reply As Packet = Answer(request)
                    Console.WriteLine("request {0:X2}: {1}", request.Command, If(reply Is Nothing, "no reply", "reply " & reply.Command.ToString("X2")))
                    If reply IsNot Nothing Then
                        Dim bytes() As Byte = reply.GetBytes()
                        port.Write(bytes, 0, bytes.Length)
                        port.Flush()
                    End If
                    request = NextFrame(received)
                End While
                count = port.Read(buffer, 0, buffer.Length)
            End While
        End Using
        Return 0
    End Function

    Private Function ParseNumber(ByVal value As String) As Integer
        value = value.Trim()
        If value.StartsWith("0x") Then Return Convert.ToInt32(value, 16)
        Return Integer.Parse(value)
    End Function

    Private Sub LoadSettings(ByVal fileName As String)
        For Each line As String In File.ReadAllLines(fileName)
            Dim parts() As String = line.Split("="c)
            If line.TrimStart().StartsWith("#") OrElse parts.Length <> 2 Then Continue For
            Dim value As String = parts(1).Trim()
            Select Case parts(0).Trim()
                Case "device"
                    deviceId = value
                Case "product"
                    productId = CByte(ParseNumber(value))
                Case "firmware"
                    firmware = Version.Parse(value)
                Case "command"
                    Dim numbers() As Integer = value.Split(","c).Select(AddressOf ParseNumber).ToArray()
                    commands.Add(New CommandInfo With {
                        .Codes = numbers.Take(4).Select(Function(n) CByte(n)).ToArray(),
                        .ParameterLength = numbers(4),
                        .ValueLength = numbers(5)})
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Takes the next whole frame with a valid checksum off the received bytes; bytes that start
    ''' no such frame are dropped.
    ''' </summary>
    Private Function NextFrame(ByVal received As List(Of Byte)) As Packet
        Do
            Dim start As Integer = received.IndexOf(Packet.Header)
            If start < 0 Then
                received.Clear()
                Return Nothing
            End If
            received.RemoveRange(0, start)
            If received.Count < 2 OrElse received.Count < received(1) Then Return Nothing
            Try
                Dim frame As New Packet(received.GetRange(0, received(1)).ToArray())
                received.RemoveRange(0, frame.Length)
                Return frame
            Catch ex As ArgumentException
                received.RemoveAt(0)
            End Try
        Loop
    End Function

    Private Function Reply(ByVal command As Byte, ByVal data As IEnumerable(Of Byte)) As Packet
        Dim pkt As New Packet()
        pkt.Command = command
        pkt.Data = data.ToArray()
        Return pkt
    End Function

    Private Function Answer(ByVal request As Packet) As Packet
        If request.Command = &H38 Then Return Reply(&H39, {CByte(firmware.Major), CByte(firmware.Minor)})
        If request.Command = &H88 Then Return Reply(&H89, Encoding.ASCII.GetBytes(deviceId).Concat({productId}))

        For Each cmd As CommandInfo In commands
            Dim params() As Byte = request.Data.Take(cmd.ParameterLength).ToArray()
            Dim key As String = cmd.Codes(0) & ":" & BitConverter.ToString(params)
            If request.Command = cmd.Codes(0) AndAlso request.Data.Length = cmd.ParameterLength Then
                Dim values() As Byte = Nothing
                If Not stored.TryGetValue(key, values) Then values = New Byte(cmd.ValueLength - 1) {}
                Return Reply(cmd.Codes(1), params.Concat(values))
            ElseIf request.Command = cmd.Codes(2) AndAlso request.Data.Length = cmd.ParameterLength + cmd.ValueLength Then
                stored(key) = request.Data.Skip(cmd.ParameterLength).ToArray()
                Return Reply(cmd.Codes(3), params)
            End If
        Next
        Return Nothing
    End Function
End Module
