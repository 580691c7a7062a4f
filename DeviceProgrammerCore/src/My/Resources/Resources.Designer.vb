Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("DeviceProgrammer.Core.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        '''<summary>
        '''  Looks up a localized string similar to The given file is not formatted correctly..
        '''</summary>
        Friend ReadOnly Property DefaultFileFormateErrorMessage() As String
            Get
                Return ResourceManager.GetString("DefaultFileFormateErrorMessage", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to Default Parameter Set.
        '''</summary>
        Friend ReadOnly Property DefaultParameterSetName() As String
            Get
                Return ResourceManager.GetString("DefaultParameterSetName", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to An error occurred. {0} is not a valid location for a product.config.xml file..
        '''</summary>
        Friend ReadOnly Property InvalidProductFileMessage() As String
            Get
                Return ResourceManager.GetString("InvalidProductFileMessage", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to An error occurred. {0} is not a valid location for saving.
        '''</summary>
        Friend ReadOnly Property InvalidSaveFileMessage() As String
            Get
                Return ResourceManager.GetString("InvalidSaveFileMessage", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to A product must be loaded first.
        '''</summary>
        Friend ReadOnly Property ProductNotLoadedMessage() As String
            Get
                Return ResourceManager.GetString("ProductNotLoadedMessage", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to A Firmware Version command must be defined in the product file..
        '''</summary>
        Friend ReadOnly Property ProductVersionNotProvidedMessage() As String
            Get
                Return ResourceManager.GetString("ProductVersionNotProvidedMessage", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to This Programmer object is a single use object. You must create a new Progammer object to perform another operation..
        '''</summary>
        Friend ReadOnly Property ProgrammerSingleUseMessage() As String
            Get
                Return ResourceManager.GetString("ProgrammerSingleUseMessage", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
