Imports System.Runtime.Serialization

''' <summary>
''' Signals a file whose contents cannot be used, optionally naming the file. Constructors that
''' take no message use the localized DefaultFileFormateErrorMessage resource.
''' </summary>
<Serializable()> _
Public Class FileFormatException
    Inherits Exception

#Region "Public Constructors"
    ''' <summary>
    ''' FileName stays Nothing with this constructor.
    ''' </summary>
    Public Sub New()
        MyBase.New(My.Resources.DefaultFileFormateErrorMessage)
    End Sub

    Public Sub New(ByVal fileName As String)
        MyBase.New(My.Resources.DefaultFileFormateErrorMessage)
        Me._fileName = fileName
    End Sub

    Public Sub New(ByVal fileName As String, ByVal message As String)
        MyBase.New(message)
        Me._fileName = fileName
    End Sub

    ''' <summary>
    ''' Keeps the default localized message while recording the file name and the underlying
    ''' cause.
    ''' </summary>
    Public Sub New(ByVal fileName As String, ByVal innerException As Exception)
        MyBase.New(My.Resources.DefaultFileFormateErrorMessage, innerException)
        Me._fileName = fileName
    End Sub

    Public Sub New(ByVal fileName As String, ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
        Me._fileName = fileName
    End Sub

    ''' <summary>
    ''' Used by runtime serialization to rebuild the exception and its file name.
    ''' </summary>
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.New(info, context)
        Me._fileName = info.GetString("FileName")
    End Sub

    Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        MyBase.GetObjectData(info, context)
        info.AddValue("FileName", Me._fileName)
    End Sub

#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Nothing when the exception was created without a file name.
    ''' </summary>
    Public ReadOnly Property FileName() As String
        Get
            Return Me._fileName
        End Get
    End Property
#End Region

#Region "Private Data Members"
    Private _fileName As String
#End Region
End Class
