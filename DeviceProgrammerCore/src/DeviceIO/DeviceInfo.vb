Namespace DeviceIO
    ''' <summary>
    ''' Value type describing a detected device: a four-character device id, a product id and a
    ''' firmware major and minor version. GetDeviceInfo fills it one field at a time, and Equals and
    ''' GetHashCode both use all four fields, so equal values hash alike.
    ''' </summary>
    Public Structure DeviceInfo

#Region "Public Constructors"
        ''' <summary>
        ''' Nothing is treated as an empty id. The id is then left-padded with spaces to
        ''' DeviceId_Length and cut to that length, so "AB" becomes "  AB" and "ABCDEF" becomes
        ''' "ABCD".
        ''' </summary>
        Public Sub New(ByVal deviceId As String, ByVal productId As Byte)
            If deviceId Is Nothing Then
                deviceId = String.Empty
            End If

            _deviceId = deviceId.PadLeft(DeviceId_Length, " "c).Substring(0, DeviceId_Length)
            _productId = productId
        End Sub
#End Region

#Region "Public Properties"
        Public Property DeviceId() As String
            Get
                Return _deviceId
            End Get
            Set(ByVal value As String)
                ' Unlike the constructor, this setter stores the string as given, with no padding
                ' or truncation, after mapping Nothing to an empty string.
                If value Is Nothing Then
                    value = String.Empty
                End If

                If value = _deviceId Then
                    Return
                End If

                _deviceId = value
            End Set
        End Property

        Public Property ProductId() As Byte
            Get
                Return _productId
            End Get
            Set(ByVal value As Byte)
                If value = _productId Then
                    Return
                End If

                _productId = value
            End Set
        End Property

        Public Property MajorVersion() As Byte
            Get
                Return _major
            End Get
            Set(ByVal value As Byte)
                If value = _major Then
                    Return
                End If

                _major = value
            End Set
        End Property

        Public Property MinorVersion() As Byte
            Get
                Return _minor
            End Get
            Set(ByVal value As Byte)
                If value = _minor Then
                    Return
                End If

                _minor = value
            End Set
        End Property
#End Region

#Region "Public Methods"
        Public Overloads Overrides Function GetHashCode() As Integer
            ' Bytes across the 32 bits
            ' byte 0: device ID byte 1
            ' byte 1: major version ^ device ID byte 2
            ' byte 2: minor version ^ device ID byte 3
            ' byte 3: product ID ^ device ID byte 4

            Dim u As IntUnion
            ' An id that is Nothing or short, as the property may leave it, is padded the way the
            ' constructor pads it; Equals takes Nothing and the empty id as the same.
            Dim id As String = If(DeviceId, String.Empty).PadLeft(DeviceId_Length, " "c)

            ' Each of the first four id characters supplies one byte, and three of them are XOR'd
            ' with a version or product byte. For id "AB12", major 1, minor 0 and product 3 the
            ' bytes are 65, 66 Xor 1 = 67, 49 Xor 0 = 49 and 50 Xor 3 = 49.
            u.HighByte = Convert.ToByte(id(0))
            u.HighMidByte = CByte(MajorVersion Xor Convert.ToByte(id(1)))
            u.LowMidByte = CByte(MinorVersion Xor Convert.ToByte(id(2)))
            u.LowByte = CByte(ProductId Xor Convert.ToByte(id(3)))

            Return u.IntValue
        End Function

        ''' <summary>
        ''' Returns False for Nothing or any other type; otherwise all four fields must match.
        ''' </summary>
        Public Overloads Overrides Function Equals(ByVal obj As Object) As Boolean
            If Not (TypeOf obj Is DeviceInfo) Then
                Return False
            End If

            Dim other As DeviceInfo = DirectCast(obj, DeviceInfo)

            If Me.DeviceId <> other.DeviceId OrElse Me.ProductId <> other.ProductId OrElse Me.MajorVersion <> other.MajorVersion OrElse Me.MinorVersion <> other.MinorVersion Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Both operators go through Equals, so they compare the same four fields.
        ''' </summary>
        Public Shared Operator =(ByVal left As DeviceInfo, ByVal right As DeviceInfo) As Boolean
            Return left.Equals(right)
        End Operator

        Public Shared Operator <>(ByVal left As DeviceInfo, ByVal right As DeviceInfo) As Boolean
            Return Not left = right
        End Operator
#End Region

#Region "Private Constants"
        Private Const DeviceId_Length As Integer = 4
#End Region

#Region "Private Data Members"
        Private _deviceId As String
        Private _productId As Byte
        Private _major As Byte
        Private _minor As Byte
#End Region

    End Structure
End Namespace
