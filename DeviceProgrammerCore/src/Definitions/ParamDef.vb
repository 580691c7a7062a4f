Option Strict On

Namespace Definitions
    ''' <summary>
    ''' Describes one typed field of a command. PropertyType is kept in step with Type and Length
    ''' whenever either of them changes.
    ''' </summary>
    Friend NotInheritable Class ParamDef
        Private _name As String
        ''' <summary>
        ''' These three defaults agree with each other: a one-byte Byte field maps to the Byte type,
        ''' so a new instance needs no recalculation.
        ''' </summary>
        Private _type As ParamType = ParamType.Byte
        Private _length As Integer = 1
        Private _propType As Type = GetType(Byte)
        Private _min As Integer
        ''' <summary>
        ''' Maximum starts at -1 while Minimum starts at 0, and the parser only changes them when a
        ''' file gives min or max.
        ''' </summary>
        Private _max As Integer = -1
        Private _scale As Integer
        Private _order As ByteOrder = ByteOrder.MostSignificant
        Private _units As String = String.Empty
        Private _values() As EnumValue
        Private _flags As Boolean
        Private _visible As Boolean = True

        Public Property Name() As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                If value = _name Then Return
                _name = value
            End Set
        End Property
        Public Property Type() As ParamType
            Get
                Return _type
            End Get
            Set(ByVal value As ParamType)
                If value = _type Then Return
                _type = value
                ' Each setter recomputes PropertyType. The parser can therefore set type and
                ' length in any order and still get a consistent result.
                UpdatePropertyType()
            End Set
        End Property
        Public Property Length() As Integer
            Get
                Return _length
            End Get
            Set(ByVal value As Integer)
                If value = _length Then Return
                _length = value
                UpdatePropertyType()
            End Set
        End Property
        Public Property PropertyType() As Type
            Get
                Return _propType
            End Get
            Set(ByVal value As Type)
                ' A value set here is not checked. A later change to Type or Length overwrites it
                ' when the new type is one that UpdatePropertyType handles.
                _propType = value
            End Set
        End Property
        ''' <summary>
        ''' Character types map to Char for length 1 and to String otherwise, including length 0.
        ''' Byte and HexByte map by width: length 2 gives UInt16, and a length such as 3 gives
        ''' Byte(). Any other type, such as ParamSet, leaves the current PropertyType as it is.
        ''' </summary>
        Private Sub UpdatePropertyType()
            Select Case _type
                Case ParamType.Char, ParamType.AlphaChar, ParamType.AlphaNumChar, ParamType.NumChar, ParamType.HexChar
                    If _length = 1 Then
                        _propType = GetType(Char)
                    Else
                        _propType = GetType(String)
                    End If
                Case ParamType.Bool
                    _propType = GetType(Boolean)
                Case ParamType.Byte, ParamType.HexByte
                    Select Case Me.Length
                        Case 1
                            _propType = GetType(Byte)
                        Case 2
                            _propType = GetType(UInt16)
                        Case 4
                            _propType = GetType(UInt32)
                        Case 8
                            _propType = GetType(UInt64)
                        Case Else
                            _propType = GetType(Byte())
                    End Select
            End Select
        End Sub
        Public Property Minimum() As Integer
            Get
                Return _min
            End Get
            Set(ByVal value As Integer)
                If value = _min Then Return
                _min = value
            End Set
        End Property
        Public Property Maximum() As Integer
            Get
                Return _max
            End Get
            Set(ByVal value As Integer)
                If value = _max Then Return
                _max = value
            End Set
        End Property
        Public Property Scale() As Integer
            Get
                Return _scale
            End Get
            Set(ByVal value As Integer)
                If value = _scale Then Return
                _scale = value
            End Set
        End Property
        Public Property Order() As ByteOrder
            Get
                Return _order
            End Get
            Set(ByVal value As ByteOrder)
                If value = _order Then Return
                _order = value
            End Set
        End Property
        Public Property Units() As String
            Get
                Return _units
            End Get
            Set(ByVal value As String)
                If value = _units Then Return
                _units = value
            End Set
        End Property
        ''' <summary>
        ''' Holds the entries for both a values list and a flags list. IsFlags tells the two uses
        ''' apart.
        ''' </summary>
        Public Property Values() As EnumValue()
            Get
                Return _values
            End Get
            Set(ByVal value As EnumValue())
                _values = value
            End Set
        End Property
        Public Property IsFlags() As Boolean
            Get
                Return _flags
            End Get
            Set(ByVal value As Boolean)
                If value = _flags Then Return
                _flags = value
            End Set
        End Property
        ''' <summary>
        ''' Fields are visible unless a definition sets visible to false.
        ''' </summary>
        Public Property Visible() As Boolean
            Get
                Return _visible
            End Get
            Set(ByVal value As Boolean)
                If value = _visible Then Return
                _visible = value
            End Set
        End Property
    End Class
End Namespace
