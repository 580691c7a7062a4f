Imports System.Collections
Imports System.Collections.Generic

Namespace Definitions

    ''' <summary>
    ''' Holds one device command: its four request and response code bytes, plus two lists of
    ''' fields. Enumerating it yields every Parameters entry and then every Data entry, and Length
    ''' and the enumerator both rely on that order.
    ''' </summary>
    Friend NotInheritable Class CommandDef
        Implements IEnumerable, IEnumerable(Of ParamDef)

#Region "Properties/Fields"
        Private _name As String
        Private _type As CommandType
        Private _code As String
        ''' <summary>
        ''' The four code bytes are all Equals and GetHashCode look at. Name, type, code and field
        ''' lists play no part in equality.
        ''' </summary>
        Private _rReq As Byte
        Private _rRes As Byte
        Private _wReq As Byte
        Private _wRes As Byte
        Private _params() As ParamDef
        Private _data() As ParamDef

        ''' <summary>
        ''' Only the read request is given, so the other three codes are derived from it in
        ''' Initialize.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal readRequest As Byte)
            Initialize(name, readRequest, -1, -1, -1)
        End Sub
        ''' <summary>
        ''' A negative writeRequest means derive it. A non-negative one is used as given, and its
        ''' response becomes one above it.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal readRequest As Byte, ByVal writeRequest As Integer)
            Initialize(name, readRequest, -1, writeRequest, -1)
        End Sub
        Public Sub New(ByVal name As String, ByVal readRequest As Byte, ByVal readResponse As Integer, ByVal writeRequest As Integer, ByVal writeResponse As Integer)
            Initialize(name, readRequest, readResponse, writeRequest, writeResponse)
        End Sub
        ''' <summary>
        ''' A negative code means "derive a default". For example, rreq 0x10 with everything else -1
        ''' gives 0x11, 0x12 and 0x13. With wreq 0x40 given, it gives 0x11, 0x40 and 0x41. Results
        ''' above 255 make CByte throw OverflowException, so a read request of 254 or 255 needs the
        ''' derived codes given explicitly.
        ''' </summary>
        Private Sub Initialize(ByVal name As String, ByVal rreq As Byte, ByVal rres As Integer, ByVal wreq As Integer, ByVal wres As Integer)
            _name = name

            _rReq = rreq

            If rres < 0 Then
                _rRes = CByte(rreq + 1)
            Else
                _rRes = CByte(rres)
            End If
            If wreq < 0 Then
                _wReq = CByte(rreq + 2)
            Else
                _wReq = CByte(wreq)
            End If
            If wres < 0 Then
                ' This reads _wReq, so it must run after the write request has been set above.
                _wRes = CByte(_wReq + 1)
            Else
                _wRes = CByte(wres)
            End If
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
        Public Property Type() As CommandType
            Get
                Return _type
            End Get
            Set(ByVal value As CommandType)
                If value = _type Then Return
                _type = value
            End Set
        End Property
        Public Property Code() As String
            Get
                Return _code
            End Get
            Set(ByVal value As String)
                If value = _code Then Return
                _code = value
            End Set
        End Property
        Public Property ReadRequest() As Byte
            Get
                Return _rReq
            End Get
            Set(ByVal value As Byte)
                If value = _rReq Then Return
                _rReq = value
            End Set
        End Property
        Public Property ReadResponse() As Byte
            Get
                Return _rRes
            End Get
            Set(ByVal value As Byte)
                If value = _rRes Then Return
                _rRes = value
            End Set
        End Property
        Public Property WriteRequest() As Byte
            Get
                Return _wReq
            End Get
            Set(ByVal value As Byte)
                If value = _wReq Then Return
                _wReq = value
            End Set
        End Property
        Public Property WriteResponse() As Byte
            Get
                Return _wRes
            End Get
            Set(ByVal value As Byte)
                If value = _wRes Then Return
                _wRes = value
            End Set
        End Property

        ''' <summary>
        ''' The array is kept as given. The enumerator, Length and NumberOfParameterSets all index
        ''' it directly, so it must be set before any of them are used.
        ''' </summary>
        Public Property Parameters() As ParamDef()
            Get
                Return _params
            End Get
            Set(ByVal value As ParamDef())
                _params = value
            End Set
        End Property
        ''' <summary>
        ''' Data fields are enumerated after Parameters, and their indexes continue on from the
        ''' parameter count.
        ''' </summary>
        Public Property Data() As ParamDef()
            Get
                Return _data
            End Get
            Set(ByVal value As ParamDef())
                _data = value
            End Set
        End Property
        ''' <summary>
        ''' The count is the number of Values on the first ParamSet parameter, and any later
        ''' ParamSet is ignored. If there is none, the count is 1. For example, a ParamSet with
        ''' three values gives 3.
        ''' </summary>
        Public ReadOnly Property NumberOfParameterSets() As Integer
            Get
                For i As Integer = 0 To _params.Length - 1
                    If _params(i).Type = ParamType.ParamSet Then
                        Return _params(i).Values.Length
                    End If
                Next
                Return 1
            End Get
        End Property
        Public ReadOnly Property Length() As Integer
            Get
                Dim acc As Integer
                ' The loop walks Parameters and then Data through the enumerator. For example,
                ' fields of length 1, 2 and 4 give 7.
                For Each p As ParamDef In Me
                    acc += p.Length
                Next
                Return acc
            End Get
        End Property
#End Region

#Region "Operators"
        Public Shared Operator =(ByVal left As CommandDef, ByVal right As CommandDef) As Boolean
            ' Two Nothing operands are equal. A Nothing left operand with a non-Nothing right
            ' operand is unequal.
            If left Is Nothing Then Return right Is Nothing
            Return left.Equals(right)
        End Operator
        Public Shared Operator <>(ByVal left As CommandDef, ByVal right As CommandDef) As Boolean
            ' Defined as the negation of =, so both operators always agree.
            Return (left = right) = False
        End Operator
        Public Overloads Function Equals(ByVal obj As CommandDef) As Boolean
            If obj Is Nothing Then Return False
            ' Only the four code bytes are compared. Two commands with different names or fields
            ' but the same codes count as equal.
            If ReadRequest <> obj.ReadRequest OrElse _
               ReadResponse <> obj.ReadResponse OrElse _
               WriteRequest <> obj.WriteRequest OrElse _
               WriteResponse <> obj.WriteResponse Then Return False
            Return True
        End Function
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If obj Is Nothing Then Return False
            Dim other As CommandDef = TryCast(obj, CommandDef)
            If other IsNot Nothing Then Return Equals(other)
            Return False
        End Function
        Public Overrides Function GetHashCode() As Integer
            ' The same four bytes that Equals compares are combined here, so commands that are
            ' equal also get equal hash codes.
            Dim u As IntUnion
            u.HighByte = ReadRequest
            u.LowByte = ReadResponse
            u.HighMidByte = WriteRequest
            u.LowMidByte = WriteResponse
            Return u.IntValue.GetHashCode()
        End Function
#End Region

#Region "IEnumerable(Of ParamDef)"
        Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of ParamDef) Implements System.Collections.Generic.IEnumerable(Of ParamDef).GetEnumerator
            Return New CommandDefEnumerator(Me)
        End Function
        Private Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        ''' <summary>
        ''' Walks both arrays with one index: -1 means before the first field, then parameters in
        ''' order, then data.
        ''' </summary>
        Private Class CommandDefEnumerator
            Implements IEnumerator(Of ParamDef)

            Private command As CommandDef
            Private index As Integer
            Private disposedValue As Boolean
            Private Const DisposedMessage As String = "Cannot access a disposed enumerator"

            Public Sub New(ByVal cd As CommandDef)
                command = cd
                Reset()
            End Sub
            Public ReadOnly Property Current() As ParamDef Implements IEnumerator(Of ParamDef).Current
                Get
                    If disposedValue Then Throw New ObjectDisposedException(DisposedMessage, CType(Nothing, Exception))
                    If index < 0 Then Throw New InvalidOperationException()
                    ' Indexes past the parameters map into Data. For example, with 2 parameters,
                    ' index 3 returns Data(1).
                    If index >= command.Parameters.Length Then
                        Dim dex As Integer = index - command.Parameters.Length
                        If dex >= command.Data.Length Then Throw New InvalidOperationException()
                        Return command.Data(dex)
                    Else
                        Return command.Parameters(index)
                    End If
                End Get
            End Property
            Private ReadOnly Property Current1() As Object Implements IEnumerator.Current
                Get
                    Return Current
                End Get
            End Property
            Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                If disposedValue Then Throw New ObjectDisposedException(DisposedMessage, CType(Nothing, Exception))
                ' Once the index reaches the total count it stops moving, so repeated MoveNext
                ' calls keep returning False.
                If index >= (command.Parameters.Length + command.Data.Length) Then Return False
                index += 1
                Return index < (command.Parameters.Length + command.Data.Length)
            End Function
            Public Sub Reset() Implements IEnumerator.Reset
                If disposedValue Then Throw New ObjectDisposedException(DisposedMessage, CType(Nothing, Exception))
                index = -1
            End Sub

            Public Sub Dispose() Implements System.IDisposable.Dispose
                ' The index is pushed past any valid position, and the flag makes every later call
                ' throw ObjectDisposedException.
                index = Integer.MaxValue
                disposedValue = True
            End Sub

        End Class
#End Region

    End Class
End Namespace
