Imports System.ComponentModel
Imports System.Threading
Imports System.IO.Ports

Namespace DeviceIO
    ''' <summary>
    ''' Component that runs one device operation at a time over a SerialPort. Read and write
    ''' operations run on a thread pool thread and report through an AsyncOperation, while
    ''' FindDevice runs on the calling thread. Replies arrive on the port's DataReceived thread, are
    ''' parsed into the shared resp packet and signal ReceiveResponse for SendCommand.
    ''' </summary>
    Public Class DeviceProgrammer
        Inherits Component

#Region "Definitions"

        Private Delegate Sub ProgramDelegate(ByVal product As Product, ByVal read As Boolean, ByVal asyncOp As AsyncOperation)

        Private Delegate Sub ProgramCommandDelegate(ByVal cmd As Command, ByVal read As Boolean, ByVal asyncOp As AsyncOperation)

        ''' <summary>
        ''' Parser states for SetNextByte, in the order the bytes of a frame arrive. Header, value
        ''' 0, is the starting state.
        ''' </summary>
        Private Enum NextByte
            Header = 0
            Length = 1
            Rack = 2
            Channel = 3
            Command = 4
            Data = 5
            Checksum = 6
        End Enum

#End Region

#Region "Construction"

        Public Sub New()
            ' Subscribed once here, so every byte read from the port goes through SetNextByte for
            ' the life of the component.
            AddHandler Me.sp.DataReceived, AddressOf Me.SerialDataReceived
        End Sub

#End Region

#Region "Public Properties"

        Public Property Port() As String
            Get
                Return Me.sp.PortName
            End Get
            Set(ByVal value As String)
                If value = Me.sp.PortName Then
                    Return
                End If

                Me.sp.PortName = value
            End Set
        End Property

        Public Property BaudRate() As Integer
            Get
                Return Me.sp.BaudRate
            End Get
            Set(ByVal value As Integer)
                Me.sp.BaudRate = value
            End Set
        End Property

        Public Property DataBits() As Integer
            Get
                Return Me.sp.DataBits
            End Get
            Set(ByVal value As Integer)
                Me.sp.DataBits = value
            End Set
        End Property

        Public Property Parity() As Parity
            Get
                Return Me.sp.Parity
            End Get
            Set(ByVal value As Parity)
                Me.sp.Parity = value
            End Set
        End Property

        Public Property StopBits() As StopBits
            Get
                Return Me.sp.StopBits
            End Get
            Set(ByVal value As StopBits)
                Me.sp.StopBits = value
            End Set
        End Property

        ''' <summary>
        ''' EnsurePortOpen sets the handshake to None whenever it opens the port, so a value set
        ''' here before that point is replaced.
        ''' </summary>
        Public Property Handshake() As Handshake
            Get
                Return Me.sp.Handshake
            End Get
            Set(ByVal value As Handshake)
                Me.sp.Handshake = value
            End Set
        End Property

#End Region

#Region "Private Helper Methods"
        ''' <summary>
        ''' Opens the port on first use, and again after CancelOperation has closed it. Callers hold
        ''' the sp lock, the same lock CancelOperation closes under, so a close cannot fall between
        ''' this check and a write.
        ''' </summary>
        Private Sub EnsurePortOpen()
            If sp.IsOpen Then
                Return
            End If

            Me.sp.Handshake = Handshake.None
            Me.sp.DtrEnable = False
            Me.sp.RtsEnable = False
            Me.sp.Open()
        End Sub

        ''' <summary>
        ''' Sends a command and blocks until it is answered, cancelled, or out of retries. Commands
        ''' with a code exchange a series of packets from GetNextBytesByCode and finish when it
        ''' returns Nothing; other commands send one read or write request. Each failure resends the
        ''' current packet, and five failures in a row end in a TimeoutException.
        ''' </summary>
        Private Sub SendCommand(ByVal cmd As Command, ByVal read As Boolean)
            Dim bytes As Byte()

            If cmd.HasCode Then
                cmd.ResetByteGetter()
                bytes = cmd.GetNextBytesByCode(read)

            Else
                If read Then
                    bytes = cmd.GetReadRequestBytes()
                Else
                    bytes = cmd.GetWriteRequestBytes()
                End If
            End If

            SyncLock Me.sp
                ' A cancelled operation sends nothing, so its closed port stays closed. The check
                ' is made under the lock that CancelOperation closes the port under.
                If Me.IsCancelled Then Return
                Me.EnsurePortOpen()
                Me.sp.Write(bytes, 0, bytes.Length)
            End SyncLock

            Dim valid As Boolean = False
            Dim tries As Integer = 0

            While tries < MAX_TRIES AndAlso Not valid AndAlso Not Me.IsCancelled
                ' SerialDataReceived sets ReceiveResponse only when a frame's checksum matches, so
                ' a 500 ms timeout here also covers corrupt replies.
                If Me.ReceiveResponse.WaitOne(TIMEOUT, False) Then
                    ' Locking resp stops SetNextByte from overwriting the packet while it is
                    ' checked and copied.
                    SyncLock Me.resp
                        If cmd.HasCode Then
                            If cmd.CheckResponse(read, Me.resp.GetBytes()) Then
                                If read Then
                                    cmd.ProcessReadResponse(Me.resp.GetBytes())
                                End If

                                ' After an accepted reply, the try counter restarts and the next
                                ' packet is fetched. valid stays False while packets remain, so
                                ' the resend branch below sends the next packet and counts it as a
                                ' try. The first packet therefore gets five waits, and each later
                                ' packet gets four.
                                tries = 0
                                bytes = cmd.GetNextBytesByCode(read)
                                valid = (bytes Is Nothing)
                            End If
                        Else
                            If read Then
                                valid = cmd.IsValidReadResponse(Me.resp.GetBytes())

                                If valid Then
                                    ' The reply's data is copied into the command's own array,
                                    ' then assigned back through the Data property so that its
                                    ' setter runs on the new contents.
                                    Array.Copy(Me.resp.Data, cmd.Data, cmd.Data.Length)
                                    cmd.Data = cmd.Data
                                End If
                            Else
                                valid = cmd.IsValidWriteResponse(Me.resp.GetBytes())
                            End If
                        End If
                    End SyncLock
                End If

                If Not valid Then
                    tries += 1
                    SyncLock Me.sp
                        If Me.IsCancelled Then Exit While
                        Me.EnsurePortOpen()
                        Me.sp.Write(bytes, 0, bytes.Length)
                    End SyncLock
                End If
            End While

            ' Only an uncancelled run that used up its tries throws. The calling worker or
            ' GetDeviceInfo catches the exception and reports it in the completion arguments.
            If Not Me.IsCancelled AndAlso Not valid AndAlso tries >= MAX_TRIES Then
                Throw New TimeoutException()
            End If
        End Sub

        ''' <summary>
        ''' Runs on the serial port's event thread, reading everything buffered and feeding it to
        ''' the parser one byte at a time. If a chunk holds several complete frames, the event keeps
        ''' only one signal and resp holds only the latest frame.
        ''' </summary>
        Private Sub SerialDataReceived(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs)
            If e.EventType <> SerialData.Chars Then
                Return
            End If

            If Me.sp.BytesToRead = 0 Then
                ' Spurious event?
                Return
            End If

            Dim responseBuffer As Byte() = New Byte(Me.sp.BytesToRead - 1) {}
            Me.sp.Read(responseBuffer, 0, responseBuffer.Length)

            Dim responseComplete As Boolean
            For i As Integer = 0 To responseBuffer.Length - 1
                responseComplete = Me.SetNextByte(responseBuffer(i))
                If responseComplete Then ReceiveResponse.Set()
            Next
        End Sub
#End Region

#Region "Property Programming"
        Public Sub ReadDeviceSettings(ByVal product As Product)
            If product Is Nothing Then
                Throw New ArgumentNullException("product")
            End If

            ' Returns at once; the outcome arrives through ProgrammingProgressChanged and
            ' ProgrammingCompleted.
            Me.ProgramDeviceSettings(product, True)
        End Sub

        Public Sub WriteDeviceSettings(ByVal product As Product)
            If product Is Nothing Then
                Throw New ArgumentNullException("product")
            End If

            Me.ProgramDeviceSettings(product, False)
        End Sub

        Private Sub ProgramDeviceSettings(ByVal product As Product, ByVal read As Boolean)
            ' taskID marks an operation in progress. CancelOperation clears it, and
            ' CancelOperation also runs when an operation finishes, so a further call is refused
            ' only while an earlier one is still running.
            If Me.taskID IsNot Nothing Then
                Throw New InvalidOperationException(My.Resources.ProgrammerSingleUseMessage)
            End If

            Me.taskID = New Object()
            ' CreateOperation captures the caller's synchronization context, so posted progress
            ' and completion callbacks run there, for example on a UI thread.
            Dim asyncOp As AsyncOperation = AsyncOperationManager.CreateOperation(Me.taskID)

            Dim d As New ProgramDelegate(AddressOf Me.ProgramWorker)
            d.BeginInvoke(product, read, asyncOp, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Walks the product's commands in enumeration order and sends each one that has a request
        ''' code for this direction, posting a progress report before each send. The first exception
        ''' stops the walk and becomes the completion error.
        ''' </summary>
        Private Sub ProgramWorker(ByVal product As Product, ByVal read As Boolean, ByVal asyncOp As AsyncOperation)
            Dim ex As Exception = Nothing
            Dim n As Integer

            If Not Me.IsCancelled Then
                Try
                    Dim total As Integer

                    If read Then
                        total = product.TotalReadCommandCount
                    Else
                        total = product.TotalWriteCommandCount
                    End If

                    For Each cmd As Command In product
                        If Me.IsCancelled Then
                            Exit For
                        End If

                        ' AndAlso binds tighter than OrElse, so this reads as (reading, HasRead
                        ' and a nonzero ReadRequest) or (writing, HasWrite and a nonzero
                        ' WriteRequest).
                        If read AndAlso cmd.HasRead AndAlso cmd.ReadRequest <> 0 OrElse _
                           Not read AndAlso cmd.HasWrite AndAlso cmd.WriteRequest <> 0 Then
                            n += 1
                            ' n counts only the commands that pass the filter, and the percentage
                            ' is rounded: the 3rd of 12 gives 3 * 100 / 12 = 25.
                            asyncOp.Post(AddressOf Me.DelegateProgrammingProgressChanged, New ProgrammingProgressChangedEventArgs(MakeProgressMessage(cmd, read, n, total), n, CInt(n * 100 / total), asyncOp.UserSuppliedState))

                            Me.SendCommand(cmd, read)
                        End If
                    Next
                Catch e As Exception
                    ex = e
                End Try
            End If

            Me.WorkerCompleted(ex, Me.IsCancelled, asyncOp, read)
        End Sub

        Public Sub ReadCommand(ByVal cmd As Command)
            If cmd Is Nothing Then
                Throw New ArgumentNullException("cmd")
            End If

            Me.ProgramCommand(cmd, True)
        End Sub

        Public Sub WriteCommand(ByVal cmd As Command)
            If cmd Is Nothing Then
                Throw New ArgumentNullException("cmd")
            End If

            Me.ProgramCommand(cmd, False)
        End Sub

        Private Sub ProgramCommand(ByVal cmd As Command, ByVal read As Boolean)
            If Me.taskID IsNot Nothing Then
                Throw New InvalidOperationException(My.Resources.ProgrammerSingleUseMessage)
            End If

            Me.taskID = New Object()
            Dim asyncOp As AsyncOperation = AsyncOperationManager.CreateOperation(Me.taskID)

            Dim d As New ProgramCommandDelegate(AddressOf Me.ProgramCommandWorker)
            d.BeginInvoke(cmd, read, asyncOp, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Uses the same filter as ProgramWorker but posts no progress. A command without a request
        ''' code for this direction completes at once, with no serial traffic.
        ''' </summary>
        Private Sub ProgramCommandWorker(ByVal cmd As Command, ByVal read As Boolean, ByVal asyncOp As AsyncOperation)
            Dim ex As Exception = Nothing

            If Not Me.IsCancelled Then
                Try
                    If read AndAlso cmd.HasRead AndAlso cmd.ReadRequest <> 0 OrElse _
                       Not read AndAlso cmd.HasWrite AndAlso cmd.WriteRequest <> 0 Then
                        Me.SendCommand(cmd, read)
                    End If
                Catch e As Exception
                    ex = e
                End Try
            End If

            Me.WorkerCompleted(ex, Me.IsCancelled, asyncOp, read)
        End Sub

        Private Sub WorkerCompleted(ByVal ex As Exception, ByVal cancelled As Boolean, ByVal asyncOp As AsyncOperation, ByVal wasRead As Boolean)
            ' On a normal or failed finish, CancelOperation clears taskID and closes the port.
            ' When the run was cancelled, taskID is already Nothing.
            If Not cancelled Then
                Me.CancelOperation()
            End If

            ' PostOperationCompleted raises ProgrammingCompleted on the captured context and ends
            ' the AsyncOperation, so nothing more can be posted on it.
            asyncOp.PostOperationCompleted(AddressOf Me.DelegateProgrammingCompleted, New ProgrammingCompletedEventArgs(ex, cancelled, asyncOp.UserSuppliedState, wasRead))
        End Sub

        ''' <summary>
        ''' Builds text such as "Reading  DeviceInquiryCommand (command 2 of 7)" from the command's
        ''' type name. The double space comes from the trailing space in the prefix plus the space
        ''' in the format.
        ''' </summary>
        Private Shared Function MakeProgressMessage(ByVal cmd As Command, ByVal read As Boolean, ByVal commandNumber As Integer, ByVal totalCommands As Integer) As String
            Dim s As String

            If read Then
                s = "Reading "
            Else
                s = "Writing "
            End If

            Return String.Format(CultureManager.NumberFormatter, "{0} {1} (command {2} of {3})", s, cmd.GetType().Name, commandNumber, totalCommands)
        End Function
#End Region

#Region "Device Detection"

        ''' <summary>
        ''' Unlike the other operations, this runs on the calling thread and blocks until both
        ''' commands finish or fail. It returns the Accepted value left by the InquiryCompleted
        ''' handlers.
        ''' </summary>
        Public Function FindDevice() As Boolean
            If Me.taskID IsNot Nothing Then
                Throw New InvalidOperationException(My.Resources.ProgrammerSingleUseMessage)
            End If

            Dim id As New DeviceInfo()
            Me.taskID = New Object()
            Dim asyncOp As AsyncOperation = AsyncOperationManager.CreateOperation(Me.taskID)

            Return Me.GetDeviceInfo(id, asyncOp)
        End Function

        ''' <summary>
        ''' The firmware version is read first and the inquiry second, so if the inquiry fails, info
        ''' keeps the version but not the id. info is a structure passed by value, so these changes
        ''' live in this copy until it is passed on.
        ''' </summary>
        Private Function GetDeviceInfo(ByVal info As DeviceInfo, ByVal asyncOp As AsyncOperation) As Boolean
            Dim ex As Exception = Nothing

            If Not Me.IsCancelled Then
                ' We have to read both the firmware version and the device ID, even though we
                ' want to use the device ID to differentiate firmware versions.
                Dim version As New FirmwareVersionCommand()
                Dim inquiry As New DeviceInquiryCommand()

                Try
                    Me.SendCommand(version, True)
                    info.MajorVersion = version.MajorRevision
                    info.MinorVersion = version.MinorRevision

                    Me.SendCommand(inquiry, True)
                    info.DeviceId = inquiry.DeviceId
                    info.ProductId = inquiry.ProductId
                Catch e As Exception
                    ex = e
                End Try
            End If

            Return Me.InquiryWorkerCompleted(ex, Me.IsCancelled, asyncOp, info)
        End Function

        ''' <summary>
        ''' InquiryCompleted is raised directly on the current thread, not through asyncOp. The
        ''' result is whatever Accepted holds after the handlers run: True unless one of them clears
        ''' it.
        ''' </summary>
        Private Function InquiryWorkerCompleted(ByVal ex As Exception, ByVal cancelled As Boolean, ByVal asyncOp As AsyncOperation, ByVal info As DeviceInfo) As Boolean
            If Not cancelled Then
                Me.CancelOperation()
            End If

            Dim e As New InquiryCompletedEventArgs(ex, cancelled, Nothing, info)
            Me.OnInquiryCompleted(e)
            Return e.Accepted
        End Function

#End Region

#Region "Serial Communications"
        ''' <summary>
        ''' Advances the frame parser by one byte and returns True only when a checksum byte matches
        ''' the frame collected in resp. Bytes before a header are dropped. For A0 07 01 02 39 05
        ''' cs, length 7 sizes the data at one byte, 05 fills it, and cs is compared with
        ''' resp.Checksum.
        ''' </summary>
        Public Function SetNextByte(ByVal value As Byte) As Boolean
            SyncLock Me.resp
                Select Case Me.state
                    Case NextByte.Header
                        If value = Packet.Header Then
                            Me.state = NextByte.Length
                        End If

                    Case NextByte.Length
                        ' A length below the 6-byte minimum sends the parser back to looking for a
                        ' header.
                        If value < 6 Then
                            Me.state = NextByte.Header
                        Else
                            ' Setting Length resizes resp.Data to Length - 6 bytes, which tells
                            ' the Data state how many bytes to expect.
                            Me.resp.Length = value
                            Me.state = NextByte.Rack
                        End If

                    Case NextByte.Rack
                        Me.resp.Rack = value
                        Me.state = NextByte.Channel

                    Case NextByte.Channel
                        Me.resp.Channel = value
                        Me.state = NextByte.Command

                    Case NextByte.Command
                        Me.resp.Command = value

                        If Me.resp.Length > 6 Then
                            ' Data packets
                            Me.state = NextByte.Data
                            Me.dataIndex = 0
                        Else
                            ' Code packets
                            Me.state = NextByte.Checksum
                        End If

                    Case NextByte.Data
                        Me.resp.Data(Me.dataIndex) = value
                        Me.dataIndex += 1
                        If Me.dataIndex >= Me.resp.Data.Length Then
                            Me.state = NextByte.Checksum
                        End If

                    Case NextByte.Checksum
                        ' This is the last state. The parser returns to the header state
                        ' whether or not the checksum is valid.
                        Me.state = NextByte.Header
                        Return (Me.resp.Checksum = value)
                End Select
            End SyncLock

            Return False
        End Function

        ''' <summary>
        ''' Clears taskID, which every loop checks through IsCancelled, and closes the port under
        ''' the sp lock so that no write is in progress. A waiting SendCommand sees the cancellation
        ''' once its current wait of up to 500 ms ends.
        ''' </summary>
        Public Sub CancelOperation()
            Me.taskID = Nothing

            SyncLock Me.sp
                Me.sp.Close()
            End SyncLock
        End Sub

        ''' <summary>
        ''' True whenever no operation holds a taskID, including before one starts and after it
        ''' completes.
        ''' </summary>
        Private Function IsCancelled() As Boolean
            Return Me.taskID Is Nothing
        End Function
#End Region

#Region "Events"
        Public Event ProgrammingProgressChanged As EventHandler(Of ProgrammingProgressChangedEventArgs)

        Private Sub DelegateProgrammingProgressChanged(ByVal state As Object)
            Me.OnProgrammingProgressChanged(DirectCast(state, ProgrammingProgressChangedEventArgs))
        End Sub

        Private Sub OnProgrammingProgressChanged(ByVal e As ProgrammingProgressChangedEventArgs)
            RaiseEvent ProgrammingProgressChanged(Me, e)
        End Sub

        Public Event ProgrammingCompleted As EventHandler(Of ProgrammingCompletedEventArgs)

        Private Sub DelegateProgrammingCompleted(ByVal state As Object)
            Me.OnProgrammingCompleted(DirectCast(state, ProgrammingCompletedEventArgs))
        End Sub

        Private Sub OnProgrammingCompleted(ByVal e As ProgrammingCompletedEventArgs)
            RaiseEvent ProgrammingCompleted(Me, e)
        End Sub

        Public Event InquiryCompleted As EventHandler(Of InquiryCompletedEventArgs)

        Private Sub OnInquiryCompleted(ByVal e As InquiryCompletedEventArgs)
            ' Only a successful inquiry updates ProductManager, and it does so before the handlers
            ' run. The Version is built from the device's major and minor revision, giving 2.5
            ' from bytes 2 and 5.
            If (Not e.Cancelled) AndAlso (e.Error Is Nothing) Then
                ProductManager.Instance.LastProductId = e.DeviceInfo.ProductId
                ProductManager.Instance.SetLastProductVersionToMin(New Version(e.DeviceInfo.MajorVersion, e.DeviceInfo.MinorVersion))
            End If
            RaiseEvent InquiryCompleted(Me, e)
        End Sub
#End Region

#Region "Private Consts"
        ''' <summary>
        ''' TIMEOUT is the number of milliseconds per wait for a reply; MAX_TRIES is the number of
        ''' consecutive failures SendCommand allows.
        ''' </summary>
        Private Const TIMEOUT As Integer = 500
        Private Const MAX_TRIES As Integer = 5
#End Region

#Region "Private Data Members"
        Private sp As New SerialPort("COM1")
        ''' <summary>
        ''' A single packet reused for every reply; both the parser and SendCommand lock it.
        ''' </summary>
        Private resp As New Packet()
        Private ReceiveResponse As New AutoResetEvent(False)
        Private triedBothMethods As Boolean = False
        Private state As NextByte
        Private dataIndex As Integer
        Private taskID As Object
#End Region

    End Class
End Namespace
