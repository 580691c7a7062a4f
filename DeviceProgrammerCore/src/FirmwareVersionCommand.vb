''' <summary>
''' Read-only command that queries the device's firmware revision as two data bytes, major then
''' minor. GetDeviceInfo sends it before the inquiry command and copies both bytes into
''' DeviceInfo.
''' </summary>
Public Class FirmwareVersionCommand
    Inherits Command

    Public Sub New()
        MyBase.new(2)
    End Sub

#Region "Command Read/Write Overrides"

    Public Overrides ReadOnly Property HasRead() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' HasWrite is False and the write codes are zero, so the workers skip this command on
    ''' writes. Reading uses request &amp;H38 and expects response &amp;H39.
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
            Return &H38
        End Get
    End Property

    Public Overrides ReadOnly Property ReadResponse() As Byte
        Get
            Return &H39
        End Get
    End Property

    ''' <summary>
    ''' This command has no parameter sets, so the call does nothing.
    ''' </summary>
    Public Overrides Sub SetParameterSet(ByVal paramSet As Byte)
        ' No-op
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

    Public Property MajorRevision() As Byte
        Get
            ' With FIELD_OFFSET at 0, the major revision is data byte 0 and the minor revision
            ' is byte 1.
            Return Me.GetByte(FIELD_OFFSET)
        End Get
        Set(ByVal value As Byte)
            Me.SetByte(value, FIELD_OFFSET)
        End Set
    End Property

    Public Property MinorRevision() As Byte
        Get
            Return Me.GetByte(FIELD_OFFSET + 1)
        End Get
        Set(ByVal value As Byte)
            Me.SetByte(value, FIELD_OFFSET + 1)
        End Set
    End Property

#End Region

#Region "Private Constants"

    ''' <summary>
    ''' Changing this offset moves both revision fields together, because MinorRevision is
    ''' always read one byte after it.
    ''' </summary>
    Private Const FIELD_OFFSET As Integer = 0

#End Region

End Class
