Imports System.ComponentModel

Namespace DeviceIO
    ''' <summary>
    ''' Progress report that ProgramWorker posts before each command is sent. Message is the text
    ''' from MakeProgressMessage, and CurrentCommand is the 1-based count of commands sent so far;
    ''' for command 3 of 12 the percentage is 25.
    ''' </summary>
    Public Class ProgrammingProgressChangedEventArgs
        Inherits ProgressChangedEventArgs

        Public Sub New(ByVal message As String, ByVal currentCommand As Integer, ByVal progressPercentage As Integer, ByVal userState As Object)
            MyBase.New(progressPercentage, userState)
            Me._message = message
            _currentCommand = currentCommand
        End Sub

        Public ReadOnly Property Message() As String
            Get
                Return Me._message
            End Get
        End Property

        Public ReadOnly Property CurrentCommand() As Integer
            Get
                Return Me._currentCommand
            End Get
        End Property

        Private _message As String
        Private _currentCommand As Integer
    End Class
End Namespace
