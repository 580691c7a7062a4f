Imports System.Windows.Forms
Imports System.Reflection

''' <summary>
''' Defines how command parameters connect to generated controls: an ICommandDescriptor builds a
''' parameter's controls and returns an IPropertyUpdater for a given control and property. That
''' updater works on a Command together with its control and can check the control's input.
''' </summary>
Public Interface IPropertyUpdater
    Sub UpdateControl(ByVal cmd As Command, ByVal ctl As Control)
    Sub UpdateCommand(ByVal cmd As Command, ByVal ctl As Control)
    ''' <summary>
    ''' This signature takes only the control and returns a Boolean, so a failure carries no message
    ''' back to the caller.
    ''' </summary>
    Function ValidateControl(ByVal ctl As Control) As Boolean
End Interface

''' <summary>
''' Interface specifying how a command parameter can be described to automatically build
''' its UI.
''' </summary>
Public Interface ICommandDescriptor

    ''' <summary>
    ''' Builds the UI elements for a command parameter.
    ''' </summary>
    ''' <returns>
    ''' An array of controls that make up the display for the underlying parameter.
    ''' </returns>
    ''' <remarks>
    ''' Any implementation of this method should handle all necessary background tasks of
    ''' setup.  The actual controls should be attached to an updated control via the 
    ''' <see cref="IPropertyUpdater.UpdateControl"/> method.
    ''' </remarks>
    Function CreateControls() As Control()

    ''' <summary>
    '''  Returns the updater for the given control. 
    ''' </summary>
    ''' <param name="ctl">
    '''  The control to be updated.
    ''' </param>
    ''' <param name="prop">
    '''  The property the control pertains to. 
    ''' </param>
    ''' <returns>
    '''  The requested property updater.
    ''' </returns>
    Function GetUpdater(ByVal ctl As Control, ByVal prop As PropertyInfo) As IPropertyUpdater

End Interface
