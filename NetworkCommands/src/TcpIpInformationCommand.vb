' Exchanges a device's network settings one at a time, each with its own request and reply, in
' IpInformation order. Each setting has a five-byte slot in the command's byte store at offsets 0,
' 5, 10, 15, 20 and 25: addresses are four raw bytes and ports are five decimal digits. The
' currentProperty cursor is shared: ResetByteGetter rewinds it, GetNextBytesByCode frames the
' setting it names, and a checked write or a processed read advances it. CreateControls and
' GetUpdater supply the editors and updaters for the properties.
Imports DeviceProgrammer.Core
Imports DeviceProgrammer.Core.Updaters
Imports NetworkCommands.fenranor_cs.Forms
Imports System.Reflection
Imports System.Windows.Forms
Imports System.Net
Imports DeviceProgrammer.Core.DeviceIO

Public Class TcpIpInformationCommand
	Inherits Command
	Implements ICommandDescriptor

	''' <summary>
	''' Defaults to Unit_IP, the enum's zero value.
	''' </summary>
	Private currentProperty As IpInformation

	Public Sub New()
		' The six slots span offsets 0 to 29, which is 30 bytes.
		MyBase.New(30)
	End Sub

#Region "Command Properties"
	Public Overrides ReadOnly Property HasRead() As Boolean
		Get
			Return True
		End Get
	End Property

	Public Overrides ReadOnly Property HasWrite() As Boolean
		Get
			Return True
		End Get
	End Property

	Protected Overrides ReadOnly Property ParameterLength() As Integer
		Get
			Return 1
		End Get
	End Property

	Public Overrides ReadOnly Property ReadRequest() As Byte
		Get
			Return 84
		End Get
	End Property

	Public Overrides ReadOnly Property ReadResponse() As Byte
		Get
			Return 85
		End Get
	End Property

	Public Overrides Sub SetParameterSet(ByVal paramSet As Byte)
	End Sub

	Public Overrides ReadOnly Property WriteRequest() As Byte
		Get
			Return 86
		End Get
	End Property

	Public Overrides ReadOnly Property WriteResponse() As Byte
		Get
			Return 87
		End Get
	End Property
#End Region

#Region "Control Creation"
	Public Function CreateControls() As System.Windows.Forms.Control() Implements ICommandDescriptor.CreateControls
		' One control per setting in IpInformation order: four address boxes, then two port boxes.
		Dim result(5) As Control

		result(0) = Me.CreateIPBox()
		result(1) = Me.CreateIPBox()
		result(2) = Me.CreateIPBox()
		result(3) = Me.CreateIPBox()
		result(4) = Me.CreateTextBox()
		result(5) = Me.CreateTextBox()

		Return result
	End Function

	Private Function CreateIPBox() As Control
		Dim tb As New IPAddressTextBox
		tb.Notation = IPAddressTextBox.IPNotation.IPv4Decimal

		Return tb
	End Function

	Private Function CreateTextBox() As Control
		Dim tb As New DeviceProgrammer.Core.ValidatorTextBox
		' Five characters hold the five-digit port encoding.
		tb.MaxLength = 5
		tb.ParamType = DeviceProgrammer.Core.Definitions.ParamType.NumChar

		Return tb
	End Function

	''' <summary>
	''' Matches the two control kinds that CreateControls makes; any other control gets Nothing.
	''' </summary>
	Public Function GetUpdater(ByVal ctl As Control, ByVal prop As PropertyInfo) As IPropertyUpdater Implements ICommandDescriptor.GetUpdater
		If TypeOf ctl Is IPAddressTextBox Then
			Return New IpUpdater(prop)
		ElseIf TypeOf ctl Is DeviceProgrammer.Core.ValidatorTextBox Then
			Return New PortUpdater(prop)
		End If

		Return Nothing
	End Function
#End Region

#Region "Commuinaction Functions"
	Public Overrides ReadOnly Property HasCode() As Boolean
		Get
			Return True
		End Get
	End Property

	Public Overrides Function GetNextBytesByCode(ByVal read As Boolean) As Byte()
		' Returning Nothing ends the sequence once every setting is done; the cursor advances only
		' in CheckResponse or ProcessReadResponse.
		If currentProperty > IpInformation.Remote_Port Then Return Nothing

		Dim pkt As New Packet()
		' A read sends only the setting index in a 7-byte frame; a write adds five value bytes,
		' making a 12-byte frame.
		If read = True Then
			pkt.Command = ReadRequest
			pkt.Length = 7
			pkt.Data = New Byte() {CByte(currentProperty)}
		Else
			pkt.Command = WriteRequest
			pkt.Length = 12

			' For example, Local_Port 8080 gives {4, 0, 8, 0, 8, 0}.
			Dim data(5) As Byte
			data(0) = CByte(currentProperty)

			Dim bytes() As Byte
			Select Case Me.currentProperty
				Case IpInformation.Unit_IP
					bytes = GetIpBytes(Me.LocalIP)
				Case IpInformation.Remote_IP
					bytes = GetIpBytes(Me.RemoteIP)
				Case IpInformation.Gateway
					bytes = GetIpBytes(Me.Gateway)
				Case IpInformation.Subnet_Mask
					bytes = GetIpBytes(Me.SubnetMask)
				Case IpInformation.Local_Port
					bytes = GetPortBytes(Me.LocalPort)
				Case IpInformation.Remote_Port
					bytes = GetPortBytes(Me.RemotePort)
				Case Else
					bytes = New Byte() {0, 0, 0, 0, 0}
			End Select

			Array.Copy(bytes, 0, data, 1, 5)
			pkt.Data = data
		End If

		Return pkt.GetBytes()
	End Function

	Public Overrides Sub ResetByteGetter()
		currentProperty = IpInformation.Unit_IP
	End Sub

	Public Overrides Function CheckResponse(ByVal read As Boolean, ByVal response() As Byte) As Boolean
		If response Is Nothing Then Throw New ArgumentNullException("response")

		' Reply sizes mirror the requests: a 12-byte reply carries read data, and a 7-byte reply
		' acknowledges a write.
		If read = True Then
			If response.Length <> 12 Then Return False
		Else
			If response.Length <> 7 Then Return False
		End If

		' Byte 5 must echo the requested setting's index.
		If response(5) <> CByte(currentProperty) Then Return False

		' Writes have no data to process, so the cursor advances here.
		If read = False Then
			currentProperty += 1
			Return True
		End If

		' Port digits at bytes 6 to 10 must each be 0 to 9; address bytes may take any value.
		If currentProperty = IpInformation.Local_Port OrElse currentProperty = IpInformation.Remote_Port Then
			For x As Integer = 6 To 10
				If response(x) > 9 Then Return False
			Next x
		End If

		' A read leaves the cursor for ProcessReadResponse to advance, so that call must follow a
		' passed check.
		Return True
	End Function

	Public Overrides Sub ProcessReadResponse(ByVal response() As Byte)
		If response Is Nothing Then Throw New ArgumentNullException("response")

		' Each value starts at byte 6, after the echoed index.
		Select Case currentProperty
			Case IpInformation.Unit_IP
				Me.LocalIP = IpFromBytes(response, 6)
			Case IpInformation.Remote_IP
				Me.RemoteIP = IpFromBytes(response, 6)
			Case IpInformation.Gateway
				Me.Gateway = IpFromBytes(response, 6)
			Case IpInformation.Subnet_Mask
				Me.SubnetMask = IpFromBytes(response, 6)
			Case IpInformation.Local_Port
				Me.LocalPort = PortFromBytes(response, 6)
			Case IpInformation.Remote_Port
				Me.RemotePort = PortFromBytes(response, 6)
		End Select

		currentProperty += 1
	End Sub

	Private Function GetIpBytes(ByVal ip As IPAddress) As Byte()
		Dim bytes(4) As Byte

		Dim ipBytes() As Byte = ip.GetAddressBytes()

		Array.Copy(ipBytes, bytes, 4)
		Return bytes
	End Function

	Private Function GetPortBytes(ByVal port As Integer) As Byte()
		Dim bytes(4) As Byte

		Dim val As Integer = port
		Dim remainder As Integer
		' Keeps the five lowest decimal digits, most significant first: 8080 gives {0, 8, 0, 8,
		' 0}, 123456 keeps only 23456, and a negative port makes CByte throw an OverflowException.
		For x As Integer = 0 To 4
			val = Math.DivRem(val, 10, remainder)
			bytes(4 - x) = CByte(remainder)
		Next x

		Return bytes
	End Function

	Private Function IpFromBytes(ByVal bytes() As Byte) As IPAddress
		Return New IPAddress(bytes)
	End Function

	Private Function IpFromBytes(ByVal buffer() As Byte, ByVal index As Integer) As IPAddress
		' Copies exactly four bytes, since IPAddress reads a 16-byte array as IPv6.
		Dim bytes(3) As Byte
		Array.Copy(buffer, index, bytes, 0, 4)

		Return New IPAddress(bytes)
	End Function

	Private Function PortFromBytes(ByVal bytes() As Byte) As Integer
		Dim result As Integer
		' {0, 8, 0, 8, 0} folds as 0, 8, 80, 808, 8080; an empty array gives 0.
		For x As Integer = 0 To bytes.Length - 1
			result = result * 10 + bytes(x)
		Next x

		Return result
	End Function

	Private Function PortFromBytes(ByVal buffer() As Byte, ByVal index As Integer) As Integer
		Dim bytes(4) As Byte
		Array.Copy(buffer, index, bytes, 0, 5)

		Return PortFromBytes(bytes)
	End Function
#End Region

#Region "Properties"
	''' <summary>
	''' Each address uses the first four bytes of its slot.
	''' </summary>
	Public Property LocalIP() As IPAddress
		Get
			Return IpFromBytes(GetBytes(0, 4))
		End Get
		Set(ByVal value As IPAddress)
			SetBytes(value.GetAddressBytes(), 0)
		End Set
	End Property

	Public Property RemoteIP() As IPAddress
		Get
			Return IpFromBytes(GetBytes(5, 4))
		End Get
		Set(ByVal value As IPAddress)
			SetBytes(value.GetAddressBytes(), 5)
		End Set
	End Property

	Public Property Gateway() As IPAddress
		Get
			Return IpFromBytes(GetBytes(10, 4))
		End Get
		Set(ByVal value As IPAddress)
			SetBytes(value.GetAddressBytes(), 10)
		End Set
	End Property

	Public Property SubnetMask() As IPAddress
		Get
			Return IpFromBytes(GetBytes(15, 4))
		End Get
		Set(ByVal value As IPAddress)
			SetBytes(value.GetAddressBytes(), 15)
		End Set
	End Property

	Public Property LocalPort() As Integer
		Get
			' For example, port 502 is stored at offsets 20 to 24 as {0, 0, 5, 0, 2}.
			Return PortFromBytes(GetBytes(20, 5))
		End Get
		Set(ByVal value As Integer)
			SetBytes(GetPortBytes(value), 20)
		End Set
	End Property

	Public Property RemotePort() As Integer
		Get
			Return PortFromBytes(GetBytes(25, 5))
		End Get
		Set(ByVal value As Integer)
			SetBytes(GetPortBytes(value), 25)
		End Set
	End Property
#End Region

End Class
