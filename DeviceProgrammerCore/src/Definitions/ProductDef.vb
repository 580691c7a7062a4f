Namespace Definitions
    ''' <summary>
    ''' One product built from a definition file: a family name, the firmware version range it
    ''' covers and the commands that apply to it.
    ''' </summary>
    Public NotInheritable Class ProductDef

        Private _name As String
        Private _minVersion As Version
        Private _maxVersion As Version
        Private _commands() As CommandDef

        Friend Sub New(ByVal name As String, ByVal commands() As CommandDef, ByVal minVersion As Version, ByVal maxVersion As Version)
            If name Is Nothing Then Throw New ArgumentNullException("name")
            ' This can only fail on an empty string, because Nothing is rejected by the line
            ' above.
            If String.IsNullOrEmpty(name) Then Throw New ArgumentException("Cannot have an empty name.", "name")
            If commands Is Nothing Then Throw New ArgumentNullException("commands")
            If commands.Length = 0 Then Throw New ArgumentException("Cannot have zero commands.", "commands")
            If minVersion Is Nothing Then Throw New ArgumentNullException("minVersion")
            If maxVersion Is Nothing Then Throw New ArgumentNullException("maxVersion")
            ' Equal bounds are allowed and describe a single version, which VersionName shows as
            ' "v" plus that version.
            If minVersion > maxVersion Then Throw New ArgumentException("Min version cannot be greater than max version.")
            _name = name
            ' The caller's array is kept, not copied, so later changes to its elements show
            ' through Commands.
            _commands = commands
            _minVersion = minVersion
            _maxVersion = maxVersion
        End Sub
        Public ReadOnly Property Name() As String
            Get
                Return _name
            End Get
        End Property
        Public ReadOnly Property MinVersion() As Version
            Get
                Return _minVersion
            End Get
        End Property
        Public ReadOnly Property MaxVersion() As Version
            Get
                Return _maxVersion
            End Get
        End Property
        ''' <summary>
        ''' A minimum of 0.0 means no lower bound, and a maximum whose Major is Integer.MaxValue
        ''' means no upper bound; these are the values the parser uses for missing bounds. For
        ''' example, Widgets with 0.0 to 2.5 shows "Widgets up to v2.5", 1.2 with no upper bound
        ''' shows "Widgets from v1.2", and 1.0 to 2.0 shows "Widgets v1.0 to 2.0".
        ''' </summary>
        Public ReadOnly Property VersionName() As String
            Get
                Dim frmt As String
                If _minVersion.Major = 0 AndAlso _minVersion.Minor = 0 Then
                    If _maxVersion.Major = Integer.MaxValue Then
                        frmt = "{0}"
                    Else
                        frmt = "{0} up to v{2}"
                    End If
                ElseIf _maxVersion.Major = Integer.MaxValue Then
                    frmt = "{0} from v{1}"
                ElseIf _maxVersion = _minVersion Then
                    frmt = "{0} v{1}"
                Else
                    frmt = "{0} v{1} to {2}"
                End If
                Return String.Format(frmt, _name, _minVersion, _maxVersion)
            End Get
        End Property
        Friend ReadOnly Property Commands() As CommandDef()
            Get
                Return _commands
            End Get
        End Property
        Private _instructions As String
        Public Property Instructions() As String
            Get
                Return _instructions
            End Get
            Set(ByVal value As String)
                _instructions = value
            End Set
        End Property
        ''' <summary>
        ''' The parser always assigns this from the file's globalname tag. When the file has none,
        ''' it becomes Nothing rather than keeping this default.
        ''' </summary>
        Private _secondaryName As String = "Box Settings"
        Public Property SecondaryName() As String
            Get
                Return _secondaryName
            End Get
            Set(ByVal value As String)
                _secondaryName = value
            End Set
        End Property
        ''' <summary>
        ''' List controls that show the object get the versioned name.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return VersionName
        End Function
    End Class
End Namespace
