Imports System.Net
Imports System.Reflection
Imports DeviceProgrammer.Core.DeviceIO
Imports NetworkCommands
Imports NetworkCommands.fenranor_cs.Forms

''' <summary>
''' The TCP/IP settings command, loaded from the SB-200 file's newer version by its code key.
''' </summary>
Public Class NetworkCommandTests
    Implements IClassFixture(Of DevicePorts)

    ''' <summary>
    ''' Drives the TCP/IP settings command of SB-200 from version 2.0 through its form boxes, its
    ''' validation, a write and a read over the fixture's port, its response check, and a save and
    ''' load. The class fixture gives every test in the class one DevicePorts instance, so the
    ''' device program on the far end keeps earlier writes for as long as the class runs. pm is the
    ''' shared product manager, and each test selects the product again so that it works on fresh
    ''' commands.
    ''' </summary>
    Private ReadOnly ports As DevicePorts
    Private ReadOnly pm As ProductManager = Manager()

    Public Sub New(ByVal ports As DevicePorts)
        Me.ports = ports
    End Sub

    ''' <summary>
    ''' Single fails unless the product holds exactly one network command.
    ''' </summary>
    Private Shared Function NetworkOf(ByVal product As Product) As TcpIpInformationCommand
        Return product.OfType(Of TcpIpInformationCommand)().Single()
    End Function

    Private Shared Sub Fill(ByVal network As TcpIpInformationCommand)
        network.LocalIP = IPAddress.Parse("192.168.1.10")
        network.RemoteIP = IPAddress.Parse("10.0.0.2")
        network.Gateway = IPAddress.Parse("10.0.0.1")
        network.SubnetMask = IPAddress.Parse("255.255.255.0")
        network.LocalPort = 8080
        network.RemotePort = 502
    End Sub

    Private Shared Function Fields(ByVal network As TcpIpInformationCommand) As String()
        Return {network.LocalIP.ToString(), network.RemoteIP.ToString(), network.Gateway.ToString(), network.SubnetMask.ToString(), network.LocalPort.ToString(), network.RemotePort.ToString()}
    End Function

    ''' <summary>
    ''' This is the text each field reads back as; the typed inputs below differ from it only in
    ''' form.
    ''' </summary>
    Private ReadOnly filled() As String = {"192.168.1.10", "10.0.0.2", "10.0.0.1", "255.255.255.0", "8080", "502"}

    <Fact>
    Public Sub SelectingTheNewerVersion_MakesTheBoxesOfTheNetworkCommand_AndValuesMoveBothWays()
        Dim product As Product = SelectProduct("SB-200", 2, 0)
        ' The six network boxes follow the first five secondary controls and come in the same
        ' order as filled.
        Dim boxes() As Control = pm.SecondaryInputControls.Skip(5).ToArray()

        Assert.Equal({"Local IP", "Remote IP", "Gateway", "Subnet Mask", "Local Port", "Remote Port"}, pm.SecondaryLabels.Skip(5).Select(Function(l) l.Text))
        Assert.Equal(4, boxes.Take(4).OfType(Of IPAddressTextBox)().Count())
        Assert.Equal(2, boxes.Skip(4).OfType(Of ValidatorTextBox)().Count())
        ' The first address has a leading space and zero-padded octets. It must still read back as
        ' 192.168.1.10.
        Dim typed() As String = {" 192.168.001.010", "10.0.0.2", "10.0.0.1", "255.255.255.0", "8080", "502"}
        For i As Integer = 0 To boxes.Length - 1
            boxes(i).Text = typed(i)
        Next
        product.UpdateCommands(boxes)
        Assert.Equal(filled, Fields(NetworkOf(product)))

        ' Clearing the boxes first proves that the text after UpdateControls comes from the
        ' command and not from what was typed.
        For Each box As Control In boxes
            box.Text = ""
        Next
        product.UpdateControls(boxes)
        Assert.Equal(filled, boxes.Select(Function(b) b.Text))
    End Sub

    <Fact>
    Public Sub AnAddressOrPortThatDoesNotParse_FailsValidation_AndThePortBoxTakesDigitsOnly()
        Dim product As Product = SelectProduct("SB-200", 2, 0)
        Dim boxes() As Control = pm.SecondaryInputControls.Skip(5).ToArray()
        Dim message As String = Nothing

        boxes(0).Text = "10.0.x.1"
        Assert.False(product.ValidateControl(boxes(0), message))
        Assert.NotEmpty(message)
        message = Nothing
        boxes(4).Text = "80a"
        Assert.False(product.ValidateControl(boxes(4), message))
        Assert.NotEmpty(message)

        ' OnKeyPress is protected on TextBox, so it is called by reflection. A Handled value of
        ' True means the key is dropped.
        Dim onKeyPress As MethodInfo = GetType(TextBox).GetMethod("OnKeyPress", BindingFlags.Instance Or BindingFlags.NonPublic)
        Dim letter As New KeyPressEventArgs("a"c)
        Dim digit As New KeyPressEventArgs("5"c)
        onKeyPress.Invoke(boxes(4), {letter})
        onKeyPress.Invoke(boxes(4), {digit})
        Assert.Equal({True, False}, {letter.Handled, digit.Handled})
    End Sub

    <Fact>
    Public Sub WriteAndRead_SendTheSixFieldsToTheDeviceAndBringThemBack()
        Dim network As TcpIpInformationCommand = NetworkOf(SelectProduct("SB-200", 2, 0))
        Fill(network)
        ' A second selection gives a command that was never filled, so matching values after the
        ' read can only have come from the device.
        Dim fresh As TcpIpInformationCommand = NetworkOf(SelectProduct("SB-200", 2, 0))
        Dim programmer As New DeviceIO.DeviceProgrammer() With {.Port = ports.Port}

        Assert.Null(RunToEnd(programmer, Sub() programmer.WriteCommand(network)).Error)
        Assert.Null(RunToEnd(programmer, Sub() programmer.ReadCommand(fresh)).Error)

        Assert.Equal(filled, Fields(fresh))
    End Sub

    <Fact>
    Public Sub CheckResponse_RejectsAReplyForAnotherField()
        Dim network As New TcpIpInformationCommand()
        network.ResetByteGetter()

        ' The two replies differ only in their first data byte. After ResetByteGetter, only the
        ' reply beginning with 0 is taken as the awaited one.
        Assert.False(network.CheckResponse(True, New Packet() With {.Command = 85, .Data = {1, 10, 0, 0, 2, 0}}.GetBytes()))
        Assert.True(network.CheckResponse(True, New Packet() With {.Command = 85, .Data = {0, 10, 0, 0, 2, 0}}.GetBytes()))
    End Sub

    <Fact>
    Public Sub SaveAndLoad_KeepTheSixValues()
        Dim fileName As String = Path.GetTempFileName()
        Dim product As Product = SelectProduct("SB-200", 2, 0)
        Fill(NetworkOf(product))
        product.Save(fileName)

        Dim fresh As Product = SelectProduct("SB-200", 2, 0)
        fresh.Load(fileName)

        Assert.Equal(filled, Fields(NetworkOf(fresh)))
    End Sub
End Class
