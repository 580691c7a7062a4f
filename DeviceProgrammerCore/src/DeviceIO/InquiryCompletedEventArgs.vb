Imports System.ComponentModel

Namespace DeviceIO
    ''' <summary>
    ''' Completion report raised by FindDevice. Handlers inspect DeviceInfo and may clear Accepted,
    ''' which FindDevice returns as its result.
    ''' </summary>
    Public Class InquiryCompletedEventArgs
        Inherits AsyncCompletedEventArgs

        Public Sub New(ByVal [error] As Exception, ByVal cancelled As Boolean, ByVal userState As Object, ByVal info As DeviceInfo)
            MyBase.New([error], cancelled, userState)
            Me._info = info
            ' Accepted starts True, so FindDevice returns True when no handler clears it, even if
            ' Error is set.
            Me._accepted = True
        End Sub

        ''' <summary>
        ''' DeviceInfo is a structure, so this returns a copy; changing the returned value's
        ''' properties does not alter what other handlers see.
        ''' </summary>
        Public ReadOnly Property DeviceInfo() As DeviceInfo
            Get
                Return Me._info
            End Get
        End Property

        Public Property Accepted() As Boolean
            Get
                Return Me._accepted
            End Get
            Set(ByVal value As Boolean)
                If value = Me._accepted Then
                    Return
                End If

                Me._accepted = value
            End Set
        End Property

#Region "Private Data Members"
        Private _info As DeviceInfo
        Private _accepted As Boolean
#End Region
    End Class
End Namespace
