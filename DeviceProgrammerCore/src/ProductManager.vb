Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports DeviceProgrammer.Core.Definitions
Imports DeviceProgrammer.Core.Updaters

''' <summary>
''' Manages the collection of products that may be selected.
''' </summary>
''' <remarks>
''' The product manager is a singleton.
''' </remarks>
Public NotInheritable Class ProductManager
  ''' <summary>
  ''' Maintains the collection of loaded products.
  ''' </summary>
  Private products As New Dictionary(Of String, IEnumerable(Of ProductDef))(StringComparer.OrdinalIgnoreCase)
  ''' <summary>
  ''' Gets the file extension for products.
  ''' </summary>
  ''' <remarks>This extension should not contain a period.</remarks>
  Private Const ProductExtension As String = "pcl"
  ''' <summary>
  ''' Maintains the collectoin of product ids.
  ''' </summary>
  Private productIds As New Dictionary(Of Byte, String)
  ''' <summary>
  ''' Gets the file extension for the id list.
  ''' </summary>
  Private Const ProductIdExtension As String = "pil"
  ''' <summary>
  ''' The current singleton instance.
  ''' </summary>
  Private Shared _instance As New ProductManager
  Private _lastProductId As Byte
  Private _lastProductVersion As Version
  Private _current As Product


  ''' <summary>
  ''' Prevents instances of the manager from being created outside
  ''' of this class.
  ''' </summary>
  Private Sub New()
    'Use the current app domain to generate an assembly with a known name.
    Dim commandAssembly As Reflection.Emit.AssemblyBuilder
    Dim asmName As New Reflection.AssemblyName("DynamicCommands")
    asmName.Version = New Version(1, 0, 0, 0)
    ' Run access keeps the generated types in memory only.
    commandAssembly = AppDomain.CurrentDomain.DefineDynamicAssembly(asmName, Reflection.Emit.AssemblyBuilderAccess.Run)
    'Create a module to hold new types.
    mb = commandAssembly.DefineDynamicModule("Commands")
    'Store the assembly qualifier for the commandAssembly so we do not have
    'to generate it over and over again.
    aqName = ", " & commandAssembly.FullName
  End Sub

  ''' <summary>
  ''' The current singleton instance.
  ''' </summary>
  Public Shared ReadOnly Property Instance() As ProductManager
    Get
      Return _instance
    End Get
  End Property

  ''' <summary>
  ''' Loads every definition file file in the given directory.
  ''' </summary>
  ''' <param name="dirName">The directory to load definition
  '''   files from.</param>
  Public Sub LoadFromDirectory(ByVal dirName As String)
    If Not IO.Directory.Exists(dirName) Then
      Return
    End If

    ' With a three-letter extension, the standard pattern also matches longer extensions that
    ' start with "pcl".
    Dim files() As String = IO.Directory.GetFiles(dirName, "*." & ProductExtension)
    'Process each file.
    For ix As Integer = 0 To files.Length - 1
      ' A FileFormatException from one file stops loading of the remaining files.
      LoadProduct(files(ix))
    Next
  End Sub

  ''' <summary>
  ''' Loads a single product definition file and makes the
  ''' products available.
  ''' </summary>
  ''' <param name="fileName">The file name to load.</param>
  ''' <exception cref="FileFormatException">Thrown if the file
  ''' format is invalid or the file could not load.</exception>
  ''' <remarks>If the function completes without error the file
  ''' loaded and the products are available.</remarks>
  Public Function LoadProduct(ByVal fileName As String) As IEnumerable(Of ProductDef)
    If Not IO.File.Exists(fileName) Then
      ' A missing file is not an error: the collection is left unchanged and Nothing is
      ' returned.
      Return Nothing
    End If

    'Parse the file and get all the versions of the file.
    Dim versions = ProductFileParser.ParseFile(fileName)
    If versions Is Nothing Then
      Throw New FileFormatException(fileName, My.Resources.InvalidProductFileMessage)
    End If
    Dim baseName As ProductDef
    'Get the base name of the file.
    Using en As IEnumerator(Of ProductDef) = versions.GetEnumerator()
      If Not en.MoveNext() Then
        Throw New FileFormatException(fileName, My.Resources.InvalidProductFileMessage)
      End If
      baseName = en.Current
    End Using

    'Try to add the name to the collection.
    If products.ContainsKey(baseName.Name) Then
      'Already loaded, replace the definition.
      products(baseName.Name) = versions
    Else
      products.Add(baseName.Name, versions)
    End If

    'Return the versions of the product.
    Return versions
  End Function

  ''' <summary>
  ''' Determines if the given product name has been loaded.
  ''' </summary>
  ''' <param name="name">The name to search for.</param>
  ''' <returns>True if the product name has been loaded; false
  ''' otherwise.</returns>
  Public Function IsProductLoaded(ByVal name As String) As Boolean
    Return products.ContainsKey(name)
  End Function

  ''' <summary>
  ''' Provides a list of all products loaded.
  ''' </summary>
  Public Function LoadedProducts() As ProductDef()
    Dim total As New List(Of ProductDef)
    ' Versions of all products are flattened in the dictionary's order.
    For Each kvp In products.Values
      total.AddRange(kvp)
    Next

    Return total.ToArray()
  End Function

  Public Property LastProductId() As Byte
    Get
      Return _lastProductId
    End Get
    Set(ByVal value As Byte)
      _lastProductId = value
    End Set
  End Property

  Public Sub SetLastProductVersionToMin(ByVal actual As Version)
    ' GetMinimumVersion still throws ArgumentException when the id is listed but its product
    ' file was not loaded.
    If productIds.ContainsKey(_lastProductId) Then
      _lastProductVersion = GetMinimumVersion(_lastProductId, actual)
    Else
      _lastProductVersion = New Version(0, 0)
    End If
  End Sub

  Public Function IsLastProductSelected() As Boolean
    Return Me.IsProductTypeSelected(_lastProductId, _lastProductVersion)
  End Function

  ''' <summary>
  ''' Adds predefined product names and ids to the system.
  ''' </summary>
  ''' <param name="fileName">The file to read.</param>
  Public Sub LoadProductIds(ByVal fileName As String)
    If Not IO.File.Exists(fileName) Then
      Return
    End If

    Dim value As String
    Dim lines() As String = IO.File.ReadAllLines(fileName)
    For lineIx As Integer = 0 To lines.Length - 1
      Dim line As String = lines(lineIx)
      Dim lineMatch As Match = CultureManager.EqualsExpr.Match(line)
      If lineMatch.Success Then
        Dim proposedId As Byte
        Dim style As Globalization.NumberStyles

        'Get the ID.
        value = lineMatch.Groups(1).Value.Trim().ToLowerInvariant()
        ' The value was lowered, so both "0x" and "0X" select hex. For example "0x1F" gives 31.
        If value.StartsWith("0x") Then
          style = Globalization.NumberStyles.AllowHexSpecifier
          value = value.Substring(2)
        Else
          style = Globalization.NumberStyles.None
        End If

        'If this acts as an ID, add it.
        If Byte.TryParse(value, style, CultureManager.NumberFormatter, proposedId) Then
          ' Add throws ArgumentException when the same id appears twice, and this aborts the
          ' rest of the file.
          productIds.Add(proposedId, lineMatch.Groups(2).Value.Trim())
        End If
      End If
    Next
  End Sub

  ''' <summary>
  ''' Gets the minimum version.
  ''' </summary>
  ''' <param name="productId">The ID of the product to check.</param>
  ''' <param name="version">The actual version found on the product.</param>
  ''' <returns>The minimum version needed to support commands.</returns>
  ''' <exception cref="ArgumentException">Thrown if the product is unknown to the system.</exception>
  Private Function GetMinimumVersion(ByVal productId As Byte, ByVal version As Version) As Version
    'Find the product.
    Dim productName As String = productIds(productId)
    If Not Me.IsProductLoaded(productName) Then
      Throw New ArgumentException(My.Resources.ProductNotLoadedMessage)
    End If

    Dim versions = products(productName)
    'Find the current control it matches.
    Dim currentDef As ProductDef = Nothing
    ' The first range containing the version wins, so with overlapping ranges the order of
    ' versions decides. SelectProduct uses the same rule.
    For Each candidate As ProductDef In versions
      If candidate.MinVersion <= version AndAlso version <= candidate.MaxVersion Then
        currentDef = candidate
        Exit For
      End If
    Next
    'If a definition was created, use it.
    If currentDef Is Nothing Then
      ' An unmatched version is returned unchanged. It then equals the current product's version
      ' only by coincidence.
      Return version
    Else
      Return currentDef.MinVersion
    End If
  End Function

  Public Function IsProductTypeSelected(ByVal productId As Byte, ByVal version As Version) As Boolean
    If productId < 0 OrElse Not Me.productIds.ContainsKey(productId) Then
      Return False
    End If

    ' Id 0, when listed, stands for "no product", and it is selected only while CurrentProduct
    ' is Nothing.
    If productId = 0 Then
      Return CurrentProduct Is Nothing
    End If

    Return CurrentProduct IsNot Nothing _
     AndAlso CurrentProduct.BaseName.ToLowerInvariant() = productIds(productId).ToLowerInvariant() _
     AndAlso CurrentProduct.Version = GetMinimumVersion(productId, version)
  End Function

  Public Function IsIdKnown(ByVal productId As Byte) As Boolean
    Return Me.productIds.ContainsKey(productId)
  End Function

  Public Function GetNameFromId(ByVal id As Byte) As String
    If Me.productIds.ContainsKey(id) Then
      Return Me.productIds(id)
    Else
      Return Nothing
    End If
  End Function

  Public Property CurrentProduct() As Product
    Get
      Return _current
    End Get
    Private Set(ByVal value As Product)
      _current = value
      OnCurrentProductChanged()
    End Set
  End Property
  Private Sub OnCurrentProductChanged()
    RaiseEvent CurrentProductChanged(Me, New EventArgs())
  End Sub
  Public Event CurrentProductChanged As EventHandler

  Public ReadOnly Property PrimaryLabels() As System.Windows.Forms.Label()
    Get
      Return _pLabels
    End Get
  End Property
  Public ReadOnly Property PrimaryInputControls() As System.Windows.Forms.Control()
    Get
      Return _pInput
    End Get
  End Property
  Public ReadOnly Property SecondaryLabels() As System.Windows.Forms.Label()
    Get
      Return _sLabels
    End Get
  End Property
  Public ReadOnly Property SecondaryInputControls() As System.Windows.Forms.Control()
    Get
      Return _sInput
    End Get
  End Property
  Public ReadOnly Property SecondaryName() As String
    Get
      Return _sName
    End Get
  End Property
  Public ReadOnly Property ParameterSetName() As String
    Get
      Return _paramSetName
    End Get
  End Property
  Public ReadOnly Property SetNames() As String()
    Get
      Return _setNames
    End Get
  End Property

  Private _pLabels As Label()
  Private _pInput As Control()
  Private _sLabels As Label()
  Private _sInput As Control()
  Private _sName As String
  Private _paramSetName As String
  Private _setNames() As String

  ''' <summary>
  ''' Selects the product to use.
  ''' </summary>
  ''' <param name="productId">The ID of the product to select.</param>
  ''' <param name="version">The version to use.</param>
  ''' <exception cref="ArgumentException">Thrown if the product
  ''' ID or version is unknown.</exception>
  Public Sub SelectProduct(ByVal productId As Byte, ByVal version As Version)
    If Not Me.productIds.ContainsKey(productId) Then
      Throw New ArgumentException(My.Resources.ProductNotLoadedMessage)
    End If

    SelectProduct(productIds(productId), version)
  End Sub

  ''' <summary>
  ''' Selects the product to use by name.
  ''' </summary>
  ''' <param name="name">The name of the product to select.</param>
  ''' <param name="version">The version of the product to use.</param>
  ''' <exception cref="ArgumentNullException">Thrown if the name
  ''' is null.</exception>
  ''' <exception cref="ArgumentException">Thrown if the name
  ''' is empty or the name is unknown.</exception>
  Public Sub SelectProduct(ByVal name As String, ByVal version As Version)
    'Get the product.
    If Not Me.IsProductLoaded(name) Then
      Throw New ArgumentException(My.Resources.ProductNotLoadedMessage)
    End If

    Dim versions = products(name)
    Dim baseName As String
    Dim paramSetName As String
    Dim paramSets As Integer = 1
    Dim names() As String = Nothing
    'Find the current control it matches.
    Dim currentDef As ProductDef = Nothing
    For Each candidate As ProductDef In versions
      If candidate.MinVersion <= version AndAlso version <= candidate.MaxVersion Then
        currentDef = candidate
        Exit For
      End If
    Next
    'If a definition was created, use it.
    If currentDef Is Nothing Then
      ' Nothing has been assigned yet, so the previous product and its controls stay in place
      ' when this throws.
      Throw New ArgumentException(My.Resources.ProductVersionNotProvidedMessage)
    Else
      Dim firstLabels As New List(Of Label)
      Dim secondLabels As New List(Of Label)
      Dim firstControls As New List(Of Control)
      Dim secondControls As New List(Of Control)
      Dim firstTypes As New List(Of Type)
      Dim secondTypes As New List(Of Type)
      Dim updaterList As New List(Of ControlUpdaterInfo)
      baseName = name
      ' From here on, name is the version name, so each version gets its own
      ' "Commands.<version>." type namespace. baseName keeps the name used as the dictionary
      ' key.
      name = currentDef.VersionName

      'Create the command type.
      For Each cmd In currentDef.Commands
        'Get the type for the command.
        Dim typeName As String = "Commands." & name & "." & cmd.Name
        ' Types already built into the dynamic module are reused. The lookup first tries the
        ' assembly-qualified name, then the module itself. Only when both miss is a new type
        ' built below.
        Dim cmdType As Type = Type.GetType(typeName & aqName)
        If cmdType Is Nothing Then
          cmdType = mb.GetType(typeName)
        End If

        'Get the commands to provide custom code, if possible.
        Dim descriptor As ICommandDescriptor = Nothing
        If Not String.IsNullOrEmpty(cmd.Code) Then
          Try
            ' cmd.Code names a type that replaces the command type and must implement
            ' ICommandDescriptor. If the name does not resolve, CreateInstance throws. The
            ' descriptor then stays Nothing and cmdType keeps the type found above, or the builder
            ' below creates it.
            descriptor = DirectCast(Activator.CreateInstance(Type.GetType(cmd.Code)), ICommandDescriptor)
            cmdType = descriptor.GetType()
          Catch ex As Exception
            descriptor = Nothing
          End Try
        End If

        'If we cannot find the type yet, create it.
        Dim bdr As CommandBuilder
        If cmdType Is Nothing Then
          bdr = New CommandBuilder(cmd, name, mb)
          cmdType = bdr.CreateCommand()
        End If

        'Create an input control to manage the command.
        Dim ctl As Control()
        If descriptor Is Nothing Then
          ctl = ControlFactory.CreateInputControls(cmd)
        Else
          ctl = descriptor.CreateControls()
        End If

        ' Commands with more than one parameter set make up the primary group. If several do,
        ' paramSets and the set names come from the last one processed. The set names are the
        ' value names of that command's first parameter.
        If cmd.NumberOfParameterSets > 1 Then
          firstTypes.Add(cmdType)
          firstLabels.AddRange(ControlFactory.CreateLabels(cmd))
          firstControls.AddRange(ctl)
          paramSets = cmd.NumberOfParameterSets
          Dim firstParam As ParamDef = cmd.Parameters(0)
          paramSetName = firstParam.Name
          ReDim names(firstParam.Values.Length - 1)
          For valIx As Integer = 0 To names.Length - 1
            names(valIx) = firstParam.Values(valIx).Name
          Next
        Else
          secondLabels.AddRange(ControlFactory.CreateLabels(cmd))
          secondControls.AddRange(ctl)
          secondTypes.Add(cmdType)
        End If

        ' ctlIx pairs each updated data entry with the control at the same position in ctl. It
        ' advances only after an updater is added, so entries that are hidden or skipped do not
        ' consume a control.
        Dim ctlIx As Integer = 0
        For Each dataDef In cmd.Data
          If Not dataDef.Visible Then
            Continue For
          End If

          Dim prop As Reflection.PropertyInfo
          If descriptor Is Nothing Then
            prop = cmdType.GetProperty(dataDef.Name)
          Else
            ' Descriptor-supplied types expose properties whose names are the data names with
            ' spaces removed. Generated types use the data name unchanged.
            prop = cmdType.GetProperty(dataDef.Name.Replace(" ", ""))
          End If
          Dim updater As IPropertyUpdater
          Select Case dataDef.Type
            Case ParamType.NumChar, ParamType.AlphaChar, ParamType.AlphaNumChar, ParamType.Char, ParamType.HexChar
              updater = New StringUpdater(prop)
            Case ParamType.Bool
              updater = New BooleanUpdater(prop)
            Case ParamType.HexByte
              ' Two hex digits per byte.
              updater = New HexByteUpdater(prop, dataDef.Length * 2)
            Case ParamType.Byte
              If dataDef.Values Is Nothing OrElse dataDef.Values.Length = 0 Then
                updater = New ByteUpdater(prop, dataDef.Scale)
              ElseIf dataDef.IsFlags Then
                updater = New FlagsUpdater(prop)
              Else
                updater = New EnumUpdater(prop)
              End If
            Case Else
              If descriptor Is Nothing Then
                Continue For
              Else
                'Get this information from the descriptor.
                updater = descriptor.GetUpdater(ctl(ctlIx), prop)
              End If
          End Select

          updaterList.Add(New ControlUpdaterInfo(ctl(ctlIx), updater, cmdType))
          ctlIx += 1
        Next
      Next

      'Create the product.
      Dim prod As Product
      ' Without any multi-set command, every command is primary with a single set, and the
      ' secondary arrays are Nothing.
      If firstTypes.Count > 0 Then
        prod = New Product(firstTypes.ToArray(), paramSets, secondTypes.ToArray(), updaterList.ToArray())
        _pLabels = firstLabels.ToArray()
        _pInput = firstControls.ToArray()
        _sLabels = secondLabels.ToArray()
        _sInput = secondControls.ToArray()
      Else
        prod = New Product(secondTypes.ToArray(), 1, Nothing, updaterList.ToArray())
        _pLabels = secondLabels.ToArray()
        _pInput = secondControls.ToArray()
        _sLabels = Nothing
        _sInput = Nothing
      End If

      'Generate the description of the parameter set.
      If paramSetName Is Nothing Then
        paramSetName = My.Resources.DefaultParameterSetName & ":"
      End If
      If names Is Nothing Then
        ReDim names(paramSets - 1)
        For valIx As Integer = 0 To paramSets - 1
          ' Default set names are digits counted from "0", for example three sets give "0", "1",
          ' "2".
          names(valIx) = Convert.ToChar(CByte(AscW("0"c) + valIx))
        Next
      End If
      _paramSetName = paramSetName
      _setNames = names
      'Set the secondary name.
      _sName = currentDef.SecondaryName
      'Set the product name.
      prod.BaseName = baseName
      prod.Name = name
      ' The stored version is the range minimum, not the requested version.
      ' IsProductTypeSelected compares against GetMinimumVersion for this reason, so any version
      ' inside the same range counts as selected.
      prod.Version = currentDef.MinVersion
      prod.Instructions = currentDef.Instructions
      ' Assigning CurrentProduct raises CurrentProductChanged. All labels, controls and set
      ' names are stored above first, so handlers see the new ones.
      Me.CurrentProduct = prod
    End If
  End Sub

  'These are cached for use in generating the types.
  Private loadedCommands As New Dictionary(Of String, Type)
  Private mb As Reflection.Emit.ModuleBuilder
  Private aqName As String
End Class

Namespace Updaters
  Friend Class BooleanUpdater
    Inherits PropertyUpdater(Of CheckBox)

    Public Sub New(ByVal prop As Reflection.PropertyInfo)
      MyBase.New(prop)
    End Sub

    Public Overrides Sub UpdateCommand(ByVal cmd As Command, ByVal ctl As System.Windows.Forms.Control)
      CheckCommandType(cmd)
      Dim ctrl = CheckControlType(ctl)
      UpdatedProperty.SetValue(cmd, ctrl.Checked, Nothing)
    End Sub

    Public Overrides Sub UpdateControl(ByVal cmd As Command, ByVal ctl As System.Windows.Forms.Control)
      CheckCommandType(cmd)
      Dim ctrl = CheckControlType(ctl)
      ctrl.Checked = CBool(UpdatedProperty.GetValue(cmd, Nothing))
    End Sub
  End Class

  Friend Class ByteUpdater
    Inherits PropertyUpdater(Of TextBox)
    Private _scale As Integer

    Public Sub New(ByVal prop As Reflection.PropertyInfo, ByVal scale As Integer)
      MyBase.New(prop)
      _scale = scale
    End Sub

    Public ReadOnly Property Scale() As Integer
      Get
        Return _scale
      End Get
    End Property

    Public Overrides Sub UpdateCommand(ByVal cmd As Command, ByVal ctl As System.Windows.Forms.Control)
      CheckCommandType(cmd)
      Dim ctrl = CheckControlType(ctl)
      If _scale <> 0 Then
        ' Scale 0 stores the entry as it is. Any other scale divides the entry by 10^scale. For
        ' example, scale 2 turns "300" into 3, and UpdateControl shows 3 as "300".
        Me.UpdatedProperty.SetValue(cmd, Convert.ChangeType(Single.Parse(ctrl.Text) / Math.Pow(10.0, _scale), UpdatedProperty.PropertyType), Nothing)
      Else
        ' ULong.Parse rejects negative and empty text. ChangeType throws OverflowException when
        ' the value does not fit the property type.
        UpdatedProperty.SetValue(cmd, Convert.ChangeType(ULong.Parse(ctrl.Text), UpdatedProperty.PropertyType), Nothing)
      End If
    End Sub

    Public Overrides Sub UpdateControl(ByVal cmd As Command, ByVal ctl As System.Windows.Forms.Control)
      CheckCommandType(cmd)
      Dim ctrl = CheckControlType(ctl)
      If _scale <> 0 Then
        ctrl.Text = (CULng(UpdatedProperty.GetValue(cmd, Nothing)) * Math.Pow(10.0, _scale)).ToString()
      Else
        ctrl.Text = UpdatedProperty.GetValue(cmd, Nothing).ToString()
      End If
    End Sub

    Public Overrides Function ValidateControl(ByVal ctl As System.Windows.Forms.Control) As Boolean
      Try
        ' Validation writes into a throwaway instance of the declaring type, so the edited command
        ' is untouched. The type needs a public parameterless constructor, and any exception
        ' counts as invalid.
        Dim cmd = DirectCast(Activator.CreateInstance(UpdatedProperty.DeclaringType), Command)
        UpdateCommand(cmd, ctl)
        Return True
      Catch ex As Exception
        Return False
      End Try
    End Function
  End Class

  Friend Class EnumUpdater
    Inherits PropertyUpdater(Of ComboBox)

    Public Sub New(ByVal prop As Reflection.PropertyInfo)
      MyBase.New(prop)
    End Sub

    Public Overrides Sub UpdateCommand(ByVal cmd As Command, ByVal ctl As System.Windows.Forms.Control)
      CheckCommandType(cmd)
      Dim ctrl = CheckControlType(ctl)
      If ctrl.SelectedItem Is Nothing Then
        ' With nothing selected, the first value of the enum as ordered by GetValues is stored.
        UpdatedProperty.SetValue(cmd, [Enum].GetValues(UpdatedProperty.PropertyType).GetValue(0), Nothing)
      Else
        UpdatedProperty.SetValue(cmd, [Enum].Parse(UpdatedProperty.PropertyType, ctrl.SelectedItem.ToString()), Nothing)
      End If
    End Sub

    Public Overrides Sub UpdateControl(ByVal cmd As Command, ByVal ctl As System.Windows.Forms.Control)
      CheckCommandType(cmd)
      Dim ctrl = CheckControlType(ctl)
      Dim txt As String = UpdatedProperty.GetValue(cmd, Nothing).ToString()
      ' FindString matches by prefix, ignoring case, and returns the first hit. When nothing
      ' matches, the current selection stays.
      Dim ix As Integer = ctrl.FindString(txt)
      If ix >= 0 Then
        ctrl.SelectedIndex = ix
      End If
    End Sub
  End Class

  Friend Class FlagsUpdater
    Inherits PropertyUpdater(Of CheckedListBox)

    Public Sub New(ByVal prop As Reflection.PropertyInfo)
      MyBase.New(prop)
    End Sub

    Public Overrides Sub UpdateCommand(ByVal cmd As Command, ByVal ctl As System.Windows.Forms.Control)
      CheckCommandType(cmd)
      Dim ctrl = CheckControlType(ctl)
      Dim value As Byte
      For ix As Integer = 0 To ctrl.CheckedIndices.Count - 1
        ' Each item's text must be an enum member name. For example, checking 0x01 and 0x04 stores
        ' 0x05.
        value = value Or CByte([Enum].Parse(UpdatedProperty.PropertyType, ctrl.Items(ctrl.CheckedIndices(ix)).ToString()))
      Next
      UpdatedProperty.SetValue(cmd, value, Nothing)
    End Sub

    Public Overrides Sub UpdateControl(ByVal cmd As Command, ByVal ctl As System.Windows.Forms.Control)
      CheckCommandType(cmd)
      Dim ctrl = CheckControlType(ctl)
      Dim value As Byte = CByte(UpdatedProperty.GetValue(cmd, Nothing))
      For ix As Integer = 0 To ctrl.Items.Count - 1
        ' An item is checked when any of its bits are set, so an item whose value is 0 is never
        ' checked.
        ctrl.SetItemChecked(ix, (value And CByte([Enum].Parse(UpdatedProperty.PropertyType, ctrl.Items(ix).ToString()))) <> 0)
      Next
    End Sub
  End Class

  Friend Class HexByteUpdater
    Inherits PropertyUpdater(Of TextBox)
    Private ReadOnly _length As Integer

    Public Sub New(ByVal prop As Reflection.PropertyInfo, ByVal length As Integer)
      MyBase.New(prop)
      If length <= 0 Then
        Throw New ArgumentOutOfRangeException("length", "Length must be positive.")
      End If
      _length = length
    End Sub

    Public Overrides Sub UpdateCommand(ByVal cmd As Command, ByVal ctl As System.Windows.Forms.Control)
      CheckCommandType(cmd)
      Dim ctrl = CheckControlType(ctl)
      ' AllowHexSpecifier accepts bare hex digits only, without a "0x" prefix.
      UpdatedProperty.SetValue(cmd, Convert.ChangeType(ULong.Parse(ctrl.Text, Globalization.NumberStyles.AllowHexSpecifier), UpdatedProperty.PropertyType), Nothing)
    End Sub

    Public Overrides Sub UpdateControl(ByVal cmd As Command, ByVal ctl As System.Windows.Forms.Control)
      CheckCommandType(cmd)
      Dim ctrl = CheckControlType(ctl)
      ' Pads to the full digit count. For example, length 4 and value 26 show "001A".
      ctrl.Text = Hex(UpdatedProperty.GetValue(cmd, Nothing)).PadLeft(_length, "0"c)
    End Sub

    Public Overrides Function ValidateControl(ByVal ctl As System.Windows.Forms.Control) As Boolean
      Try
        Dim cmd = DirectCast(Activator.CreateInstance(UpdatedProperty.DeclaringType), Command)
        UpdateCommand(cmd, ctl)
        Return True
      Catch ex As Exception
        Return False
      End Try
    End Function
  End Class

  Public MustInherit Class PropertyUpdater(Of T As System.Windows.Forms.Control)
    Implements IPropertyUpdater

    Private Const NullPropMessage As String = "Cannot update a null property."
    Private Const WrongCommandTypeMessage As String = "The type of the command does not match the declaring type of the property being updated."
    Private Const WrongControlTypeMessage As String = "The control is not of the correct type."
    Private prop As Reflection.PropertyInfo

    Public MustOverride Sub UpdateCommand(ByVal cmd As Command, ByVal ctl As System.Windows.Forms.Control) Implements IPropertyUpdater.UpdateCommand
    Public MustOverride Sub UpdateControl(ByVal cmd As Command, ByVal ctl As System.Windows.Forms.Control) Implements IPropertyUpdater.UpdateControl

    Protected Sub New(ByVal prop As Reflection.PropertyInfo)
      If prop Is Nothing Then
        Throw New ArgumentNullException("prop", NullPropMessage)
      End If
      Me.prop = prop
    End Sub

    ''' <summary>
    ''' Updaters that do not override this treat every control value as valid.
    ''' </summary>
    Public Overridable Function ValidateControl(ByVal ctl As System.Windows.Forms.Control) As Boolean Implements IPropertyUpdater.ValidateControl
      Return True
    End Function

    Protected ReadOnly Property UpdatedProperty() As Reflection.PropertyInfo
      Get
        Return prop
      End Get
    End Property

    Protected Sub CheckCommandType(ByVal cmd As Command)
      ' Requires the exact declaring type, so a derived command type is rejected.
      If cmd.GetType() IsNot UpdatedProperty.DeclaringType Then
        Throw New ArgumentException(WrongCommandTypeMessage, "cmd")
      End If
    End Sub

    Protected Function CheckControlType(ByVal ctl As System.Windows.Forms.Control) As T
      Dim typed As T = TryCast(ctl, T)
      If typed Is Nothing Then
        Throw New ArgumentException(WrongControlTypeMessage, "ctl")
      End If
      Return typed
    End Function
  End Class

  Friend Class StringUpdater
    Inherits PropertyUpdater(Of TextBox)

    Public Sub New(ByVal prop As Reflection.PropertyInfo)
      MyBase.New(prop)
    End Sub

    Public Overrides Sub UpdateCommand(ByVal cmd As Command, ByVal ctl As System.Windows.Forms.Control)
      CheckCommandType(cmd)
      Dim ctrl = CheckControlType(ctl)
      If UpdatedProperty.PropertyType Is GetType(Char) Then
        ' A Char property takes the first character, and empty text throws.
        UpdatedProperty.SetValue(cmd, ctrl.Text(0), Nothing)
      Else
        UpdatedProperty.SetValue(cmd, ctrl.Text, Nothing)
      End If
    End Sub

    Public Overrides Sub UpdateControl(ByVal cmd As Command, ByVal ctl As System.Windows.Forms.Control)
      CheckCommandType(cmd)
      Dim ctrl = CheckControlType(ctl)
      ctrl.Text = UpdatedProperty.GetValue(cmd, Nothing).ToString()
    End Sub
  End Class
End Namespace
