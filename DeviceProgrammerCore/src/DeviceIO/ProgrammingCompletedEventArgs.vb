Imports System.ComponentModel

Namespace DeviceIO
    ''' <summary>
    ''' Completion report for ReadDeviceSettings, WriteDeviceSettings, ReadCommand and WriteCommand.
    ''' WasRead tells a handler which direction finished. Error holds any exception the worker
    ''' caught, and Cancelled shows whether the operation was cancelled.
    ''' </summary>
    Public Class ProgrammingCompletedEventArgs
        Inherits AsyncCompletedEventArgs

        Public Sub New(ByVal [error] As Exception, ByVal cancelled As Boolean, ByVal userState As Object, ByVal wasRead As Boolean)
            MyBase.New([error], cancelled, userState)
            Me._wasRead = wasRead
        End Sub

        Public ReadOnly Property WasRead() As Boolean
            Get
                Return Me._wasRead
            End Get
        End Property

        Private _wasRead As Boolean

    End Class
End Namespace
