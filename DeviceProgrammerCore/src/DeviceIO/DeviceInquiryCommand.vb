Namespace DeviceIO
    ''' <summary>
    ''' Read-only command that asks the device for its identity. The reply carries a four-character
    ''' device id followed by a one-byte product id. GetDeviceInfo sends it after the firmware
    ''' version command.
    ''' </summary>
    Public Class DeviceInquiryCommand
        Inherits Command

        Public Sub New()
            MyBase.New(DeviceInquiryCommand.DATA_LENGTH)
        End Sub

#Region "Command Read/Write Overrides"

        Public Overrides ReadOnly Property HasRead() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' HasWrite is False and WriteRequest is zero, so the programmer's workers skip this
        ''' command whenever they write.
        ''' </summary>
        Public Overrides ReadOnly Property HasWrite() As Boolean
            Get
                Return False
            End Get
        End Property

        Protected Overrides ReadOnly Property ParameterLength() As Integer
            Get
                Return 0
            End Get
        End Property

        Public Overrides ReadOnly Property ReadRequest() As Byte
            Get
                Return &H88
            End Get
        End Property

        Public Overrides ReadOnly Property ReadResponse() As Byte
            Get
                Return &H89
            End Get
        End Property

        ''' <summary>
        ''' The command has no parameter sets, so the value is ignored.
        ''' </summary>
        Public Overrides Sub SetParameterSet(ByVal paramSet As Byte)
            ' no-op
        End Sub

        Public Overrides ReadOnly Property WriteRequest() As Byte
            Get
                Return 0
            End Get
        End Property

        Public Overrides ReadOnly Property WriteResponse() As Byte
            Get
                Return 0
            End Get
        End Property

#End Region

#Region "Public Properties"
        ''' <summary>
        ''' The id occupies bytes 0 to 3 of the command data. The setter pads and cuts the value to
        ''' exactly four characters, the same way the DeviceInfo constructor does.
        ''' </summary>
        Public Property DeviceId() As String
            Get
                Return Me.GetString(0, 4, True)
            End Get
            Set(ByVal value As String)
                If value Is Nothing Then
                    value = String.Empty
                End If

                value = value.PadLeft(4, " "c).Substring(0, 4)
                Me.SetString(value, 0, 4, True, " "c, True)
            End Set
        End Property

        Public Property ProductId() As Byte
            Get
                ' The product id is the byte right after the four id characters.
                Return Me.GetByte(4)
            End Get
            Set(ByVal value As Byte)
                Me.SetByte(value, 4)
            End Set
        End Property
#End Region

#Region "Private Constants"
        Private Const DATA_LENGTH As Byte = 5
#End Region

    End Class
End Namespace
