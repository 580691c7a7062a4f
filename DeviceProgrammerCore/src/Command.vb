Imports System.ComponentModel
Imports System.Text
Imports DeviceProgrammer.Core.DeviceIO

''' <summary>
''' Base of every device command. The command keeps its bytes in one array: the parameter bytes
''' first, then the data fields. Read and write requests and their responses are Packet frames:
''' a read request carries the parameter bytes, a read response the whole array, a write request
''' the whole array and a write response echoes the parameter bytes. Commands with a code
''' exchange their own series of packets instead.
''' </summary>
Public MustInherit Class Command
    Implements ICloneable, INotifyPropertyChanged

    Private _data As Byte()

    Protected Sub New(ByVal length As Integer)
        _data = New Byte(length - 1) {}
    End Sub

#Region "Command Definition"
    Public MustOverride ReadOnly Property HasRead() As Boolean
    Public MustOverride ReadOnly Property HasWrite() As Boolean
    Public MustOverride ReadOnly Property ReadRequest() As Byte
    Public MustOverride ReadOnly Property ReadResponse() As Byte
    Public MustOverride ReadOnly Property WriteRequest() As Byte
    Public MustOverride ReadOnly Property WriteResponse() As Byte
    ''' <summary>
    ''' How many leading bytes of Data are parameters.
    ''' </summary>
    Protected MustOverride ReadOnly Property ParameterLength() As Integer
    Public MustOverride Sub SetParameterSet(ByVal paramSet As Byte)
#End Region

#Region "Code-Driven Exchange"
    Public Overridable ReadOnly Property HasCode() As Boolean
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns the next packet to send, or Nothing when the exchange is finished.
    ''' </summary>
    Public Overridable Function GetNextBytesByCode(ByVal read As Boolean) As Byte()
        Return Nothing
    End Function

    Public Overridable Sub ResetByteGetter()
    End Sub

    Public Overridable Function CheckResponse(ByVal read As Boolean, ByVal response() As Byte) As Boolean
        Return False
    End Function

    Public Overridable Sub ProcessReadResponse(ByVal response() As Byte)
    End Sub
#End Region

#Region "Data"
    ''' <summary>
    ''' The getter hands out the command's own array. The setter takes an array of the same length
    ''' and reports every property as changed.
    ''' </summary>
    Public Property Data() As Byte()
        Get
            Return _data
        End Get
        Set(ByVal value As Byte())
            If value Is Nothing Then Throw New ArgumentNullException("value")
            If value.Length <> _data.Length Then
                Throw New ArgumentException(String.Format(CultureManager.NumberFormatter, "The data must hold {0} bytes.", _data.Length), "value")
            End If
            _data = value
            OnPropertyChanged(String.Empty)
        End Set
    End Property

    ''' <summary>
    ''' The copy has its own byte array.
    ''' </summary>
    Public Function Clone() As Object Implements ICloneable.Clone
        Dim copy As Command = DirectCast(MemberwiseClone(), Command)
        copy._data = DirectCast(_data.Clone(), Byte())
        Return copy
    End Function

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
#End Region

#Region "Frames"
    Public Function GetReadRequestBytes() As Byte()
        Return MakeFrame(ReadRequest, GetBytes(0, ParameterLength))
    End Function

    Public Function IsValidReadResponse(ByVal response() As Byte) As Boolean
        Return IsValidFrame(response, ReadResponse, _data.Length)
    End Function

    Public Function GetWriteRequestBytes() As Byte()
        Return MakeFrame(WriteRequest, _data)
    End Function

    Public Function IsValidWriteResponse(ByVal response() As Byte) As Boolean
        Return IsValidFrame(response, WriteResponse, ParameterLength)
    End Function

    Private Shared Function MakeFrame(ByVal code As Byte, ByVal data() As Byte) As Byte()
        Dim pkt As New Packet()
        pkt.Command = code
        pkt.Data = data
        Return pkt.GetBytes()
    End Function

    ''' <summary>
    ''' A frame is valid when it parses as a Packet with the given command byte and data length and
    ''' starts with this command's parameter bytes.
    ''' </summary>
    Private Function IsValidFrame(ByVal response() As Byte, ByVal code As Byte, ByVal length As Integer) As Boolean
        Dim pkt As Packet
        Try
            pkt = New Packet(response)
        Catch ex As ArgumentException
            Return False
        End Try
        If pkt.Command <> code OrElse pkt.Data.Length <> length Then Return False
        For i As Integer = 0 To ParameterLength - 1
            If pkt.Data(i) <> _data(i) Then Return False
        Next
        Return True
    End Function
#End Region

#Region "Field Access"
    Protected Function GetByte(ByVal index As Integer) As Byte
        Return _data(index)
    End Function

    Protected Sub SetByte(ByVal value As Byte, ByVal index As Integer)
        _data(index) = value
    End Sub

    Protected Function GetUShort(ByVal index As Integer, ByVal msFirst As Boolean) As UShort
        Dim u As IntUnion
        Dim b() As Byte = GetOrdered(index, 2, msFirst)
        u.LowByte = b(0)
        u.LowMidByte = b(1)
        Return u.LowShort
    End Function

    Protected Sub SetUShort(ByVal value As UShort, ByVal index As Integer, ByVal msFirst As Boolean)
        Dim u As IntUnion
        u.LowShort = value
        SetOrdered(New Byte() {u.LowByte, u.LowMidByte}, index, msFirst)
    End Sub

    Protected Function GetUInteger(ByVal index As Integer, ByVal msFirst As Boolean) As UInteger
        Dim u As IntUnion
        Dim b() As Byte = GetOrdered(index, 4, msFirst)
        u.LowByte = b(0)
        u.LowMidByte = b(1)
        u.HighMidByte = b(2)
        u.HighByte = b(3)
        Return u.Value
    End Function

    Protected Sub SetUInteger(ByVal value As UInteger, ByVal index As Integer, ByVal msFirst As Boolean)
        Dim u As IntUnion
        u.Value = value
        SetOrdered(New Byte() {u.LowByte, u.LowMidByte, u.HighMidByte, u.HighByte}, index, msFirst)
    End Sub

    ''' <summary>
    ''' Returns the bytes least significant first.
    ''' </summary>
    Private Function GetOrdered(ByVal index As Integer, ByVal length As Integer, ByVal msFirst As Boolean) As Byte()
        Dim b() As Byte = GetBytes(index, length)
        If msFirst Then Array.Reverse(b)
        Return b
    End Function

    ''' <summary>
    ''' Takes the bytes least significant first.
    ''' </summary>
    Private Sub SetOrdered(ByVal value() As Byte, ByVal index As Integer, ByVal msFirst As Boolean)
        If msFirst Then Array.Reverse(value)
        SetBytes(value, index)
    End Sub

    Protected Function GetBytes(ByVal index As Integer, ByVal length As Integer) As Byte()
        Dim b(length - 1) As Byte
        Array.Copy(_data, index, b, 0, length)
        Return b
    End Function

    Protected Sub SetBytes(ByVal value() As Byte, ByVal index As Integer)
        Array.Copy(value, 0, _data, index, value.Length)
    End Sub

    Protected Function GetChar(ByVal index As Integer) As Char
        Return Encoding.ASCII.GetChars(_data, index, 1)(0)
    End Function

    Protected Sub SetChar(ByVal value As Char, ByVal index As Integer)
        _data(index) = Encoding.ASCII.GetBytes(New Char() {value})(0)
    End Sub

    ''' <summary>
    ''' Reads length ASCII characters; trailing spaces and zero bytes are dropped.
    ''' </summary>
    Protected Function GetString(ByVal index As Integer, ByVal length As Integer, ByVal msFirst As Boolean) As String
        Dim b() As Byte = GetBytes(index, length)
        If Not msFirst Then Array.Reverse(b)
        Return Encoding.ASCII.GetString(b).TrimEnd(" "c, ChrW(0))
    End Function

    ''' <summary>
    ''' Writes the value as length ASCII characters, padded with pad at the end, or at the start
    ''' when alignLeft is False (numeric strings stored most significant first).
    ''' </summary>
    Protected Sub SetString(ByVal value As String, ByVal index As Integer, ByVal length As Integer, ByVal alignLeft As Boolean, ByVal pad As Char, ByVal msFirst As Boolean)
        If value Is Nothing Then value = String.Empty
        If value.Length > length Then
            Throw New ArgumentException(String.Format(CultureManager.NumberFormatter, "The value must be at most {0} characters.", length), "value")
        End If
        If alignLeft Then
            value = value.PadRight(length, pad)
        Else
            value = value.PadLeft(length, pad)
        End If
        Dim b() As Byte = Encoding.ASCII.GetBytes(value)
        If Not msFirst Then Array.Reverse(b)
        SetBytes(b, index)
    End Sub

    Protected Function GetBoolean(ByVal index As Integer) As Boolean
        Return _data(index) <> 0
    End Function

    Protected Sub SetBoolean(ByVal value As Boolean, ByVal index As Integer)
        _data(index) = If(value, CByte(1), CByte(0))
    End Sub
#End Region

#Region "Character Checks"
    Protected Shared Function CheckAlphaString(ByVal value As String) As Boolean
        Return value.All(AddressOf Char.IsLetter)
    End Function

    Protected Shared Function CheckAlphaNumString(ByVal value As String) As Boolean
        Return value.All(AddressOf Char.IsLetterOrDigit)
    End Function

    Protected Shared Function CheckNumString(ByVal value As String) As Boolean
        Return value.All(AddressOf Char.IsDigit)
    End Function

    Protected Shared Function CheckHexChar(ByVal value As Char) As Boolean
        Return Uri.IsHexDigit(value)
    End Function

    Protected Shared Function CheckHexString(ByVal value As String) As Boolean
        Return value.All(AddressOf Uri.IsHexDigit)
    End Function
#End Region

End Class
