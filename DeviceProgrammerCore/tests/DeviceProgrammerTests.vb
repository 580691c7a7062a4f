Imports System.Threading
Imports DeviceProgrammer.Core.DeviceIO

''' <summary>
''' The device jobs, run through a socat pty pair against the device stand-in or, where a test
''' plays the unit itself or wants no answer, against nothing.
''' </summary>
Public Class DeviceProgrammerTests
    Implements IClassFixture(Of DevicePorts)

    ''' <summary>
    ''' Fixture shared by all tests of the class; its Port is the default, and tests that move to a
    ''' silent pair set programmer.Port back to ports.Port afterwards.
    ''' </summary>
    Private ReadOnly ports As DevicePorts
    Private ReadOnly programmer As New DeviceIO.DeviceProgrammer()
    ''' <summary>
    ''' Collects every progress event of the test; both the handler and the assertions hold SyncLock
    ''' on it, since the events and the checks may run on different threads.
    ''' </summary>
    Private ReadOnly progress As New List(Of ProgrammingProgressChangedEventArgs)

    Public Sub New(ByVal ports As DevicePorts)
        Me.ports = ports
        programmer.Port = ports.Port
        AddHandler programmer.ProgrammingProgressChanged, Sub(sender, e)
                                                              SyncLock progress
                                                                  progress.Add(e)
                                                              End SyncLock
                                                          End Sub
    End Sub

    ''' <summary>
    ''' Runs FindDevice outside xunit's context, which would wait for the operation that FindDevice
    ''' starts and never ends, and returns what InquiryCompleted reported.
    ''' </summary>
    Private Function Find() As InquiryCompletedEventArgs
        Dim found As InquiryCompletedEventArgs = Nothing
        ' Keeps only the last InquiryCompleted of this call; the handler is removed afterwards so
        ' a later Find in the same test starts with its own.
        Dim handler As EventHandler(Of InquiryCompletedEventArgs) = Sub(sender, e) found = e
        AddHandler programmer.InquiryCompleted, handler
        SynchronizationContext.SetSynchronizationContext(Nothing)
        ' found is read as soon as FindDevice returns, so the tests rely on InquiryCompleted
        ' having been raised by then.
        Assert.True(programmer.FindDevice())
        RemoveHandler programmer.InquiryCompleted, handler
        Return found
    End Function

    <Fact>
    Public Sub FindDevice_ReportsTheUnitAndRemembersItsProduct()
        Dim pm As ProductManager = Manager()
        Dim found As InquiryCompletedEventArgs = Find()

        Assert.Null(found.Error)
        Assert.Equal({"SB2A", "1", "2", "0"}, {found.DeviceInfo.DeviceId, found.DeviceInfo.ProductId.ToString(), found.DeviceInfo.MajorVersion.ToString(), found.DeviceInfo.MinorVersion.ToString()})
        Assert.Equal(1, pm.LastProductId)
        ' The same product selected with 1, 0 is not taken as the last one, but with 2, 5 it is,
        ' so IsLastProductSelected looks at more than the name.
        SelectProduct("SB-200", 1, 0)
        Assert.False(pm.IsLastProductSelected())
        SelectProduct("SB-200", 2, 5)
        Assert.True(pm.IsLastProductSelected())
    End Sub

    <Fact>
    Public Sub FindDevice_WithNothingAnswering_ReportsATimeout()
        Using silent As New DevicePorts(False)
            programmer.Port = silent.Port
            Dim found As InquiryCompletedEventArgs = Find()
            Assert.IsType(Of TimeoutException)(found.Error)
            ' Comparing hash codes with a default DeviceInfo shows a timeout leaves no field of
            ' the reply filled in.
            Assert.Equal(New DeviceInfo().GetHashCode(), found.DeviceInfo.GetHashCode())
        End Using
    End Sub

    <Fact>
    Public Sub WriteAndRead_OfAWholeProduct_BringTheWrittenValuesBack()
        Dim product As Product = SelectProduct("SB-200", 2, 0)
        ' CObj makes the property sets late bound, so Gain and Owner are reached on each element
        ' without casting to its command type.
        CObj(product.ElementAt(0)).Gain = 30
        CObj(product.ElementAt(1)).Gain = 40
        CObj(product.ElementAt(2)).Owner = "Smith"

        Dim written As ProgrammingCompletedEventArgs = RunToEnd(programmer, Sub() programmer.WriteDeviceSettings(product))
        ' A second, untouched selection, so the read can only get these values from the unit.
        Dim fresh As Product = SelectProduct("SB-200", 2, 0)
        Dim read As ProgrammingCompletedEventArgs = RunToEnd(programmer, Sub() programmer.ReadDeviceSettings(fresh))

        Assert.Equal({False, False, True}, {written.Error IsNot Nothing, written.WasRead, read.WasRead})
        Assert.Null(read.Error)
        Assert.Equal(DataOf(product), DataOf(fresh))
        SyncLock progress
            ' Percentage is the command's position over the count: 1 of 4 gives 25, 4 of 4 gives
            ' 100.
            Assert.Contains(progress, Function(p) p.Message = "Writing  Channel (command 1 of 4)" AndAlso p.ProgressPercentage = 25)
            Assert.Contains(progress, Function(p) p.Message = "Reading  TcpIpInformationCommand (command 4 of 4)" AndAlso p.ProgressPercentage = 100)
        End SyncLock
    End Sub

    <Fact>
    Public Sub WriteCommand_AndReadCommand_MoveOneCommand()
        Dim unit As Command = SelectProduct("SB-200", 2, 0).ElementAt(2)
        CObj(unit).Owner = "Jones"
        ' A separate copy of the same element, so the Owner checked below comes from the unit and
        ' not from the written object.
        Dim freshUnit As Command = SelectProduct("SB-200", 2, 0).ElementAt(2)

        Assert.Null(RunToEnd(programmer, Sub() programmer.WriteCommand(unit)).Error)
        Assert.Null(RunToEnd(programmer, Sub() programmer.ReadCommand(freshUnit)).Error)

        Assert.Equal("Jones", CObj(freshUnit).Owner)
    End Sub

    ''' <summary>
    ''' Plays the unit: waits for what the programmer sends on its end of the pair and sends the reply.
    ''' A large read takes the bytes straight from the pty, past the buffer the write would flush.
    ''' </summary>
    Private Shared Function Answer(ByVal unit As FileStream, ByVal reply() As Byte) As Byte()
        Dim request(255) As Byte
        ' Keeps only what one Read returned, at most 256 bytes.
        Dim count As Integer = unit.Read(request, 0, request.Length)
        unit.Write(reply, 0, reply.Length)
        unit.Flush()
        Return request.Take(count).ToArray()
    End Function

    <Fact>
    Public Sub CancelOperation_EndsARunningJob_AndTheProgrammerRunsAgainOnAnotherPort()
        Dim product As Product = SelectProduct("SB-200", 2, 0)
        Dim cancelled As ProgrammingCompletedEventArgs
        Using silent As New DevicePorts(False)
            programmer.Port = silent.Port
            ' On a pair where nothing answers the job never ends on its own; while it runs a
            ' second start must throw, and after 300 ms it is cancelled.
            cancelled = RunToEnd(programmer, Sub() programmer.ReadDeviceSettings(product),
                                 Sub() Assert.Throws(Of InvalidOperationException)(Sub() programmer.ReadDeviceSettings(product)),
                                 Sub() Thread.Sleep(300),
                                 Sub() programmer.CancelOperation())
        End Using
        ' Back on the answering pair, a new job must complete normally, showing cancellation left
        ' no job marked as running.
        programmer.Port = ports.Port
        Dim again As ProgrammingCompletedEventArgs = RunToEnd(programmer, Sub() programmer.ReadDeviceSettings(product))

        Assert.True(cancelled.Cancelled)
        Assert.False(again.Cancelled)
        Assert.Null(again.Error)

        Using silent As New DevicePorts(False)
            programmer.Port = silent.Port
            ' Find blocks the test thread until the inquiry ends, so the cancel has to come from
            ' another thread.
            Dim canceller As New Thread(Sub()
                                            Thread.Sleep(300)
                                            programmer.CancelOperation()
                                        End Sub)
            canceller.Start()
            Assert.True(Find().Cancelled)
        End Using
        programmer.Port = ports.Port
        Assert.Null(Find().Error)
    End Sub

    <Fact>
    Public Sub AReplyWithABadChecksum_IsNotTaken_AndTheRequestIsSentAgain()
        Dim version As New FirmwareVersionCommand()
        ' Flipping the low bit of byte 7 gives a reply the programmer must reject.
        Dim reply() As Byte = New Packet() With {.Command = &H39, .Data = {3, 1}}.GetBytes()
        Dim corrupt() As Byte = DirectCast(reply.Clone(), Byte())
        corrupt(7) = CByte(reply(7) Xor 1)
        Dim requests As New List(Of Byte())
        ' unit opens the device end of the silent pair, so the test itself is the unit.
        Using silent As New DevicePorts(False), unit As New FileStream(silent.DevicePort, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
            programmer.Port = silent.Port

            ' Answered in order: the corrupt reply first, then the good one to the resent request.
            Dim result As ProgrammingCompletedEventArgs = RunToEnd(programmer, Sub() programmer.ReadCommand(version),
                                                                   Sub() requests.Add(Answer(unit, corrupt)),
                                                                   Sub() requests.Add(Answer(unit, reply)))

            Assert.Null(result.Error)
        End Using
        ' The resent request must match the first byte for byte.
        Assert.Equal(requests(0), requests(1))
        ' The revisions come from the data bytes 3 and 1 of the accepted reply.
        Assert.Equal({3, 1}, {version.MajorRevision, version.MinorRevision})
    End Sub
End Class
