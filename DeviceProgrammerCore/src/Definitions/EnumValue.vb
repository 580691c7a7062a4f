Namespace Definitions
    ''' <summary>
    ''' Pairs a display name with the byte it stands for, as one entry of a parameter's values or
    ''' flags list.
    ''' </summary>
    Friend Class EnumValue
        Private _name As String
        Private _value As Byte

        Public Sub New(ByVal name As String, ByVal value As Byte)
            _name = name
            _value = value
        End Sub

        Public Property Name() As String
            Get
                Return _name
            End Get
            Set(ByVal value As String)
                If value = _name Then Return
                _name = value
            End Set
        End Property
        Public Property Value() As Byte
            Get
                Return _value
            End Get
            Set(ByVal value As Byte)
                If value = _value Then Return
                _value = value
            End Set
        End Property
        ''' <summary>
        ''' Returns the names in array order. Nothing in gives Nothing out, and an empty array gives
        ''' an empty array, since l(-1) declares a zero-length array.
        ''' </summary>
        Public Shared Function GetNames(ByVal values() As EnumValue) As String()
            If values Is Nothing Then Return Nothing
            Dim l(values.Length - 1) As String
            For i As Integer = 0 To values.Length - 1
                l(i) = values(i).Name
            Next
            Return l
        End Function
    End Class
End Namespace
