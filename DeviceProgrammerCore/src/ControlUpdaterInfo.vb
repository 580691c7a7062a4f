Imports System.Windows.Forms

''' <summary>
''' Pairs an input control with the updater that moves its value and the command type the
''' updater works on.
''' </summary>
Friend NotInheritable Class ControlUpdaterInfo
    Private _control As Control
    Private _updater As IPropertyUpdater
    Private _commandType As Type

    Public Sub New(ByVal control As Control, ByVal updater As IPropertyUpdater, ByVal commandType As Type)
        _control = control
        _updater = updater
        _commandType = commandType
    End Sub

    Public ReadOnly Property Control() As Control
        Get
            Return _control
        End Get
    End Property

    Public ReadOnly Property Updater() As IPropertyUpdater
        Get
            Return _updater
        End Get
    End Property

    Public ReadOnly Property CommandType() As Type
        Get
            Return _commandType
        End Get
    End Property
End Class
