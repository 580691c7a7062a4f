Imports DeviceProgrammer.Core.DeviceIO

''' <summary>
''' Checks the packet frame and how commands build requests and judge responses on top of it. Frame
''' encodes through Packet.GetBytes, so each expected frame comes from the same encoder that the
''' commands use.
''' </summary>
Public Class FramingTests
    Private Shared Function Frame(ByVal command As Byte, ByVal data() As Byte) As Byte()
        Return New Packet() With {.Command = command, .Data = data}.GetBytes()
    End Function

    <Fact>
    Public Sub Packet_RoundTripsThroughItsBytesAndRejectsABadChecksum()
        Dim bytes() As Byte = Frame(&H39, {2, 5})

        ' The layout is header A0, total length 8 (two data bytes plus six), two zero bytes,
        ' command, data and checksum. A0+08+39+02+05 = E8, and adding 18 brings the sum to 100, so
        ' here all eight bytes add to zero modulo 256.
        Assert.Equal(New Byte() {&HA0, 8, 0, 0, &H39, 2, 5, &H18}, bytes)
        Assert.True(ChecksumHelper.ValidateChecksum(bytes))
        Assert.Equal(New Packet() With {.Command = &H39, .Data = {2, 5}}, New Packet(bytes))
        ' Changing only the checksum byte must make both the check and the Packet constructor
        ' fail.
        bytes(7) = &H19
        Assert.False(ChecksumHelper.ValidateChecksum(bytes))
        Assert.Throws(Of ArgumentException)(Function() New Packet(bytes))

        Dim added() As Byte = {&H10, &H20, 0}
        ChecksumHelper.FillChecksum(added, ChecksumHelper.ChecksumMode.StraightAdd)
        Assert.True(ChecksumHelper.ValidateChecksum(added, ChecksumHelper.ChecksumMode.StraightAdd))
    End Sub

    <Fact>
    Public Sub Command_RequestsCarryItsBytesAndOnlyMatchingResponsesAreValid()
        Dim product As Product = SelectProduct("SB-200", 1, 0)
        Dim channelA As Command = product.ElementAt(0)
        Dim channelB As Command = product.ElementAt(1)

        Assert.Equal(Frame(&H10, {1}), channelB.GetReadRequestBytes())
        Assert.Equal(Frame(&H12, channelB.Data), channelB.GetWriteRequestBytes())
        Assert.Equal(Frame(&H38, {}), New FirmwareVersionCommand().GetReadRequestBytes())

        Assert.True(channelB.IsValidReadResponse(Frame(&H11, channelB.Data)))
        ' The first data byte is the parameter set, so a reply that carries set A's data does not
        ' match set B.
        Assert.False(channelB.IsValidReadResponse(Frame(&H11, channelA.Data)))
        Assert.False(channelB.IsValidReadResponse(Frame(&H13, channelB.Data)))
        Assert.False(channelB.IsValidReadResponse(Frame(&H11, {1})))
        Assert.True(channelB.IsValidWriteResponse(Frame(&H13, {1})))
        Assert.False(channelB.IsValidWriteResponse(Frame(&H13, {0})))
        Dim corrupt() As Byte = Frame(&H13, {1})
        ' Index 6 of this seven-byte frame is its checksum, so the frame is intact except for its
        ' sum.
        corrupt(6) += CByte(1)
        Assert.False(channelB.IsValidWriteResponse(corrupt))
    End Sub
End Class
