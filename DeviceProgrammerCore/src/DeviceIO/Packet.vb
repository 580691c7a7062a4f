Namespace DeviceIO
    ''' <summary>
    ''' One serial frame: header &amp;HA0, total length, rack, channel, command, Length - 6 data
    ''' bytes, then a checksum. Length counts every byte, header and checksum included, so a frame
    ''' with no data is 6 bytes long and a frame with 2 data bytes is 8.
    ''' </summary>
    Public NotInheritable Class Packet

#Region "Public Constants"
        Public Const Header As Byte = &HA0
#End Region

#Region "Public Constructors"
        ''' <summary>
        ''' Produces an empty 6-byte frame. The Length setter allocates a zero-length data array,
        ''' and rack, channel and command stay 0.
        ''' </summary>
        Public Sub New()
            ' Length must be set first, to use as much of the property setters as possible
            ' Particularly, to not replicate/maintain code with the Length setter.
            Me.Length = 6
        End Sub

        Public Sub New(ByVal buffer As Byte())
            If buffer Is Nothing Then
                Throw New ArgumentNullException("buffer")
            End If

            Const minLength As Integer = 6

            ' The checks run in order: size, header byte, length byte equal to the buffer size,
            ' then checksum. A buffer that fails several checks reports only the first.
            If buffer.Length < minLength Then
                Throw New ArgumentException("A packet must have at least 6 bytes of data.", "buffer")
            End If

            If buffer(0) <> Header Then
                Throw New ArgumentException("Invalid header byte", "buffer")
            ElseIf buffer(1) <> buffer.Length Then
                Throw New ArgumentException("Invalid length", "buffer")
            ElseIf Not ChecksumHelper.ValidateChecksum(buffer) Then
                Throw New ArgumentException("Invalid checksum", "buffer")
            End If

            ' Length is set before the copy because its setter allocates _data with Length - 6
            ' bytes. The copy then takes the bytes from index 5 up to, but not including, the
            ' trailing checksum; for an 8-byte buffer that is indices 5 and 6.
            Me.Length = buffer(1)
            Me.Rack = buffer(2)
            Me.Channel = buffer(3)
            Me.Command = buffer(4)

            Array.Copy(buffer, 5, Me._data, 0, Me._data.Length)
        End Sub
#End Region

#Region "Public Properties"
        Public Property Length() As Byte
            Get
                Return Me._length
            End Get
            Set(ByVal value As Byte)
                ' Unchanged values return early, which also leaves the existing data array
                ' untouched.
                If value = Me._length Then
                    Return
                End If

                Const minLength As Integer = 6

                If value < minLength Then
                    Throw New ArgumentOutOfRangeException("value", "A packet must have at least 6 bytes of data.")
                End If

                ' A resize keeps the leading data bytes. Going from length 10 to 8 shrinks the
                ' data from 4 bytes to 2 and keeps the first two, while growing the frame appends
                ' zero bytes.
                Me._length = value

                If Me._data Is Nothing Then
                    Me._data = New Byte(Me._length - minLength - 1) {}
                Else
                    Dim oldData As Byte() = Me._data

                    Me._data = New Byte(Me._length - minLength - 1) {}
                    Array.Copy(oldData, Me._data, Math.Min(Me._data.Length, oldData.Length))
                End If
            End Set
        End Property

        Public Property Rack() As Byte
            Get
                Return Me._rack
            End Get
            Set(ByVal value As Byte)
                If value = Me._rack Then
                    Return
                End If

                Me._rack = value
            End Set
        End Property

        Public Property Channel() As Byte
            Get
                Return Me._channel
            End Get
            Set(ByVal value As Byte)
                If value = Me._channel Then
                    Return
                End If

                Me._channel = value
            End Set
        End Property

        Public Property Command() As Byte
            Get
                Return Me._command
            End Get
            Set(ByVal value As Byte)
                If value = Me._command Then
                    Return
                End If

                Me._command = value
            End Set
        End Property

        ''' <summary>
        ''' The getter hands out the internal array, so writing to its elements changes the packet.
        ''' SetNextByte in DeviceProgrammer fills responses this way.
        ''' </summary>
        Public Property Data() As Byte()
            Get
                Return Me._data
            End Get
            Set(ByVal value As Byte())
                If value Is Nothing Then
                    Throw New ArgumentNullException("value", "Cannot have a null data array")
                End If

                ' The array is stored as given, and Length becomes its size plus 6.
                Me._data = value
                Me._length = CByte(Me._data.Length + 6)
            End Set
        End Property

        Public ReadOnly Property Checksum() As Byte
            Get
                ' Adds up every frame byte except the checksum in an Integer, then lets
                ' ChecksumHelper.MakeChecksum reduce the sum to one byte.
                Dim sum As Integer = CInt(Header) + Me._length + Me._rack + Me._channel + Me._command

                If Me._data IsNot Nothing Then
                    For i As Integer = 0 To Me._data.Length - 1
                        sum += Me._data(i)
                    Next
                End If

                Return ChecksumHelper.MakeChecksum(sum)
            End Get
        End Property
#End Region

#Region "Public Methods"
        Public Function GetBytes() As Byte()
            Dim data As Byte() = New Byte(Me._length - 1) {}

            data(0) = Header
            data(1) = Me._length
            data(2) = Me._rack
            data(3) = Me._channel
            data(4) = Me._command

            ' The data goes after the five leading bytes. The last byte is left zero and the whole
            ' array is passed to ChecksumHelper.FillChecksum.
            Array.Copy(Me._data, 0, data, 5, Me._data.Length)

            ChecksumHelper.FillChecksum(data)

            Return data
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim other As Packet = TryCast(obj, Packet)

            ' Length and checksum are not compared directly: the data length check covers Length,
            ' and the checksum follows from the other fields.
            If other Is Nothing OrElse _
              Me.Command <> other.Command OrElse _
              Me.Rack <> other.Rack OrElse _
              Me.Channel <> other.Channel OrElse _
              Me._data.Length <> other._data.Length Then
                Return False
            End If

            For i As Integer = 0 To Me._data.Length - 1
                If Me._data(i) <> other._data(i) Then
                    Return False
                End If
            Next

            Return True
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Built from the fields Equals compares; the checksum stands for the data.
            Return (CInt(Me._rack) << 24) Or (CInt(Me._channel) << 16) Or (CInt(Me._command) << 8) Or Me.Checksum
        End Function
#End Region

#Region "Private Data Members"
        Private _length, _rack, _channel, _command As Byte
        Private _data As Byte()
#End Region

    End Class
End Namespace
