Imports System.Collections.Generic
Imports System.Text
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports System.Windows.Forms

''' <summary>
''' A programmable device attached to a <see cref="Programmer"/>. <see cref="Product"/> contains
''' a number of <see cref="Command"/> objects. Each product must always have at least one command.
''' </summary>
Public Class Product
	Implements IEnumerable, IEnumerable(Of Command)

#Region " Constants "

	''' <summary>
	''' The file extension used to identify product save files.
	''' </summary>
	Public Const FileExtension As String = "pcf"

#End Region

#Region " Constructors & Overloads "

	''' <summary>
	''' Create a new product.
	''' </summary>
	''' <param name="commands">An array containing the commands supported by the product.</param>
	''' <param name="numberOfSets">The number of command sets supported by the product.</param>
	''' <param name="secondaryCommands">An array, or a null reference, containing commands which
	''' once executed do not affect <see cref="IPropertyUpdater"/> objects. These types are used 
	''' only by <c>MultiCommandConverter</c> objects.</param>
	''' <param name="updaters">An array containing pairings of <see cref="Command"/> to it's <see
	''' cref="IPropertyUpdater"/>.</param>
	Friend Sub New(ByVal commands As Type(), _
	 ByVal numberOfSets As Integer, ByVal secondaryCommands() As Type, _
	 ByVal updaters As ControlUpdaterInfo())
		If commands Is Nothing OrElse commands.Length = 0 Then
			Throw New ArgumentException("A product must have at least one command.", "commands")
		End If
		If numberOfSets <= 0 Then
			Throw New ArgumentOutOfRangeException("numberOfSets", "Must have a positive number of parameter sets.")
		End If
		If updaters Is Nothing OrElse updaters.Length = 0 Then
			Throw New ArgumentException("A product must have at least one control to update.", "updaters")
		End If

		Dim tmpPrimaryUpdaters As New List(Of IPropertyUpdater)()

		' Create the commands
		paramSets = New Command(numberOfSets - 1)() {}
		Dim [set] As Integer
		For [set] = 0 To paramSets.Length - 1
			' CreateCommand is passed to ConvertAll as a converter and cannot take the set
			' number as an argument, so it reads this field. It must be set before each set's
			' commands are created.
			Me.paramSet = [set]
			Dim coms As Command() = Array.ConvertAll(Of Type, Command)(commands, _
			 New Converter(Of Type, Command)(AddressOf CreateCommand))
			paramSets([set]) = coms
		Next [set]

		' Secondary commands are always tagged with parameter set 0. This assignment also
		' leaves CurrentParameterSet at 0 once construction finishes.
		Me.paramSet = 0
		' An empty array rather than Nothing lets the counts, SaveOne and the enumerator use
		' Length without null checks.
		If secondaryCommands Is Nothing Then
			Me.secondaryCommands = New Command() {}
		Else
			Me.secondaryCommands = Array.ConvertAll(Of Type, Command)(secondaryCommands, _
			   New Converter(Of Type, Command)(AddressOf CreateCommand))
		End If

		' Link each control to the correct Command and PropertyUpdater
		Dim info As ControlUpdaterInfo
		Dim commandIndex As Integer
		For index As Integer = 0 To updaters.Length - 1
			info = updaters(index)

			If info Is Nothing Then
				Throw New ArgumentNullException("updaters", "One of the elements in the updaters array is a null reference.")
			ElseIf info.Control Is Nothing Then
				' An entry without a control is skipped entirely. Its updater gets no command
				' index and no place in primaryUpdaters, so AssociateWithUpdaters expects
				' fewer controls.
				Continue For
			End If
			If info.Updater Is Nothing Then
				Throw New ArgumentNullException("updaters", "One of the elements in the updaters array contains a null reference.")
			End If

			' Dictionary.Add throws ArgumentException if the same control appears twice.
			Me.updaters.Add(info.Control, info.Updater)

			commandIndex = Array.IndexOf(Of Type)(commands, info.CommandType)
			If commandIndex >= 0 Then
				' Reusing one updater instance for two entries makes this Add throw. An
				' updater whose CommandType is in neither list stays linked to its control but
				' has no command, so GetCommand throws for it.
				Me.commandIndices.Add(info.Updater, commandIndex)
				tmpPrimaryUpdaters.Add(info.Updater)
			ElseIf secondaryCommands IsNot Nothing Then
				commandIndex = Array.IndexOf(Of Type)(secondaryCommands, info.CommandType)
				If commandIndex >= 0 Then
					' Secondary indices are stored negated and shifted by one so that they
					' never collide with primary index 0. For example, secondary index 0 is
					' stored as -1 and index 2 as -3. GetCommand reverses this with
					' Math.Abs(ci) - 1.
					Me.commandIndices.Add(info.Updater, -1 * commandIndex - 1)
				End If
			End If
		Next index

		' Order follows the updaters array, primary commands only. AssociateWithUpdaters pairs
		' controls with this array by position.
		Me.primaryUpdaters = tmpPrimaryUpdaters.ToArray()
	End Sub

	Private Function CreateCommand(ByVal commandType As Type) As Command
		' The type needs a public parameterless constructor and must derive from Command.
		' Otherwise Activator or CType throws and construction fails.
		Dim newCommand As Command = CType(Activator.CreateInstance(commandType), Command)
		newCommand.SetParameterSet(CType(paramSet, Byte))
		Return newCommand
	End Function

#End Region

#Region " Properties "

	''' <summary>
	''' Gets the number of <see cref="Command"/>s in the product. This number <b>includes</b> all
	''' parameter sets as well as secondary commands.
	''' </summary>
	Public ReadOnly Property TotalCommandCount() As Integer
		Get
			Dim commandCount As Integer = 0
			Dim [set] As Integer
			For [set] = 0 To paramSets.Length - 1
				commandCount += paramSets([set]).Length
			Next [set]

			commandCount += secondaryCommands.Length

			Return commandCount
		End Get
	End Property

	''' <summary>
	''' Gets the number of <see cref="Command"/>s in the product that can be read from an 
	''' attached device. This number <b>includes</b> all parameter sets as well as secondary
	''' commands.
	''' </summary>
	Public ReadOnly Property TotalReadCommandCount() As Integer
		Get
			Dim commands As Command()
			Dim [set], cmd As Integer
			Dim readCount As Integer
			For [set] = 0 To paramSets.Length - 1
				commands = paramSets([set])
				For cmd = 0 To commands.Length - 1
					If commands(cmd).HasRead Then
						readCount += 1
					End If
				Next cmd
			Next [set]

			For [set] = 0 To secondaryCommands.Length - 1
				If secondaryCommands([set]).HasRead Then
					readCount += 1
				End If
			Next [set]

			Return readCount
		End Get
	End Property

	''' <summary>
	''' Gets the number of <see cref="Command"/>s in the product that can be written to an 
	''' attached device. This number <b>includes</b> all parameter sets as well as secondary
	''' commands.
	''' </summary>
	Public ReadOnly Property TotalWriteCommandCount() As Integer
		Get
			Dim commands As Command()
			Dim [set], cmd As Integer
			Dim writeCount As Integer
			For [set] = 0 To paramSets.Length - 1
				commands = paramSets([set])
				For cmd = 0 To commands.Length - 1
					If commands(cmd).HasWrite Then
						writeCount += 1
					End If
				Next cmd
			Next [set]

			For [set] = 0 To secondaryCommands.Length - 1
				If secondaryCommands([set]).HasWrite Then
					writeCount += 1
				End If
			Next [set]

			Return writeCount
		End Get
	End Property

	''' <summary>
	''' Gets the number of parameter sets used for the current product.
	''' </summary>
	Public ReadOnly Property NumberOfParameterSets() As Integer
		Get
			Return paramSets.Length
		End Get
	End Property

	''' <summary>
	''' Gets or set the parameter set in which <see cref="ValidateControl"/> applies its property
	''' updaters based on the property values of the controls.
	''' </summary>
	''' <remarks>
	'''		You may reset this property to zero (0) to return the argument to the default setting.
	''' </remarks>
	Public Property CurrentParameterSet() As Integer
		Get
			Return paramSet
		End Get
		Set(ByVal value As Integer)
			' Not range-checked here. UpdateCommands and UpdateControls take their own set
			' number and check it. ValidateControl uses this value and reports an out-of-range
			' set as a failed validation.
			paramSet = value
		End Set
	End Property
	Private paramSet As Integer

	''' <summary>
	''' Gets or sets one of the names of the product. This is typically the name of the product
	''' without any identifiers to denote a variant in product family (e.g. the base name of
	''' "PCS-2532-C" is "PCS-2532".
	''' </summary>
	Public Property BaseName() As String
		Get
			Return _baseName
		End Get
		Set(ByVal value As String)
			_baseName = value
		End Set
	End Property
	Private _baseName As String

	''' <summary>
	''' Gets or sets one of the names of the product. This is typically the official product name
	''' (e.g. the name of the device as it appears in the manufacturer's documentation - not 
	''' necessarily the common name of the device).
	''' </summary>
	Public Property Name() As String
		Get
			Return _name
		End Get
		Set(ByVal value As String)
			If value = Me._name Then Return

			_name = value
		End Set
	End Property
	Private _name As String

	''' <summary>
	''' Gets or sets the version of the software with which the product is compatible.
	''' </summary>
	''' <remarks>
	'''		<para>
	'''		The <see cref="System.Version.Major"/> number of the version typically indicates 
	'''		a change in the commands or types of <see cref="Command"/>s for the product.
	'''		The <see cref="System.Version.Minor"/> number of the version typically indicates
	'''		a change in more user-friendly aspects of the product.
	'''		</para> 
	'''		<para>
	'''		See <see cref="DeviceProgrammer"/> for the version associated with the library as
	'''		a whole.</para></remarks>
	Public Property Version() As System.Version
		Get
			Return _version
		End Get
		Set(ByVal value As System.Version)
			_version = value
		End Set
	End Property
	Private _version As System.Version

	''' <summary>
	''' Gets or sets a set of instructions on using the product.
	''' </summary>
	Public Property Instructions() As String
		Get
			Return _instructions
		End Get
		Set(ByVal value As String)
			If value = _instructions Then Return
			_instructions = value
		End Set
	End Property
	Private _instructions As String

#End Region

#Region " Private Variable "

	' The commands by parameter set. DO NOT alter the contents of the outer array once it has
	' been initialized.
	Private paramSets As Command()()

	' The secondary or "cycled" commands. DO NOT alter the contents of this array once it has
	' been initialized.
	Private secondaryCommands As Command()

	' Holds the primary Command for each UpdateControl to update. DO NOT alter the contents of this 
	' array once it has been initialized.
	Private primaryUpdaters As IPropertyUpdater()

	' Holds the associations between command updaters and the controls to which they update.
	Private updaters As New Dictionary(Of Control, IPropertyUpdater)()

	' For each updater this variable shows the index
	' of the command to which it updates.
	Private commandIndices As New Dictionary(Of IPropertyUpdater, Integer)()

#End Region

	Private Function GetCommand(ByVal updater As IPropertyUpdater, _
	 ByVal paramSet As Integer) As Command
		If Not commandIndices.ContainsKey(updater) Then
			Throw New ArgumentException(InvalidControlMessage, "ctl")
		End If
		Dim ci As Integer = commandIndices(updater)
		If ci >= 0 Then
			Return paramSets(paramSet)(commandIndices(updater))
		Else
			' Secondary commands are shared by every parameter set, so the paramSet argument
			' is ignored on this branch.
			Return secondaryCommands(Math.Abs(ci) - 1)
		End If
	End Function

	''' <summary>
	''' Links each control with the associated <see cref="PropertyUpdaters.IPropertyUpdater"/>.
	''' </summary>
	''' <param name="controls">An array of <see cref="Control"/> objects.</param>
	''' <returns><c>true</c> if association was successful; <c>false</c> otherwise.</returns>
	''' <remarks>
	'''		<para>
	'''		The <see cref="Control"/> objects in <see cref="controls"/> must match the order,
	'''		property name, type, number, and type of data used for the primary "send" method
	'''		constructed in <see cref="IPropertyUpdater"/> or <see cref="PropertyUpdater{T}"/>.
	'''		</para></remarks>
	Public Function AssociateWithUpdaters(ByVal controls() As Control) As Boolean
		If controls Is Nothing Then Return False

		' A length mismatch returns False before any pairing is added.
		If controls.Length <> primaryUpdaters.Length Then
			Return False
		End If

		For ctrl As Integer = 0 To controls.Length - 1
			' A control that is already linked, for example one passed to the constructor,
			' makes Add throw. The pairs added before it remain.
			updaters.Add(controls(ctrl), primaryUpdaters(ctrl))
		Next ctrl

		Return True
	End Function

	''' <summary>
	''' Updates the properties of the commands using the property values of the specified control
	''' based on the associations between the <paramref name="controls"/> object and the 
	''' <see cref="PropertyUpdaters.IPropertyUpdater"/> objects supplied in the <see cref="Product"/> 
	''' constructor. Uses the first parameter set.
	''' </summary>
	''' <param name="controls">The <see cref="Control"/>s to use to update the underlying properties
	''' of the <see cref="Command"/>s.</param>
	''' <remarks>The <see cref="Control"/>s must have been associated with <see 
	''' cref="PropertyUpdaters.IPropertyUpdater"/>s for each <see cref="Command"/> before use
	''' in this manner. For more information, see the constructor</remarks>
	Public Sub UpdateCommands(ByVal controls() As Control)
		Call UpdateCommands(controls, 0)
	End Sub

	''' <summary>
	''' Updates the properties of the commands using the property values of the specified control
	''' based on the associations between the <see cref="controls"/> object and the 
	''' <see cref="PropertyUpdaters.IPropertyUpdater"/> objects supplied in the <see cref="Product"/> 
	''' constructor.
	''' </summary>
	''' <param name="controls">The <see cref="Control"/>s to use to update the underlying properties
	''' of the <see cref="Command"/>s.</param>
	''' <param name="paramSet">The number of parameter set to use to update the parameters.</param>
	''' <remarks>The <see cref="Control"/>s must have been associated with <see 
	''' cref="PropertyUpdaters.IPropertyUpdater"/>s for each <see cref="Command"/> before use
	''' in this manner. For more information, see the constructor</remarks>
	Public Sub UpdateCommands(ByVal controls() As Control, ByVal paramSet As Integer)
		If controls Is Nothing Then Return
		If controls.Length = 0 Then Return
		If paramSet < 0 OrElse paramSet >= paramSets.Length Then
			Throw New ArgumentOutOfRangeException("paramSet", InRangeParameterSetMessage)
		End If

		' The range is checked once up front. An unlinked control throws partway through, and
		' the controls before it stay updated.
		For c As Integer = 0 To controls.Length - 1
			UpdateCommand(controls(c), paramSet)
		Next
	End Sub

	''' <summary>
	''' Updates the controls based on the property values of the underlying commands based on the
	''' <see cref="PropertyUpdaters.IPropertyUpdater"/> links supplied in the <see cref="Product"/>
	''' constructor. Uses the first parameter set.
	''' </summary>
	''' <param name="controls">The <see cref="Control"/>s to update.</param>
	''' <remarks>Usually this method's only effected control is itself as it is rare for properties on 
	''' user interface controls to change automatically. Also, some controls are only able to specify
	''' a command and when no property updater is supplied for the control.</remarks>
	Public Sub UpdateControls(ByVal controls() As Control)
		Call UpdateControls(controls, 0)
	End Sub

	''' <summary>
	''' Updates the controls based on the property values of the underlying commands based on the
	''' <see cref="PropertyUpdaters.IPropertyUpdater"/> links supplied in the <see cref="Product"/>
	''' constructor.
	''' </summary>
	''' <param name="controls">The <see cref="Control"/>s to update.</param>
	''' <param name="paramSet">The number of the parameter set used to update the controls.</param>
	''' <remarks>Usually this method's only effected control is itself as it is rare for properties on 
	''' user interface controls to change automatically. Also, some controls are only able to specify
	''' a command and when no property updater is supplied for the control.</remarks>
	Public Sub UpdateControls(ByVal controls() As Control, ByVal paramSet As Integer)
		If controls Is Nothing Then Return
		If controls.Length = 0 Then Return
		If paramSet < 0 OrElse paramSet >= paramSets.Length Then
			Throw New ArgumentOutOfRangeException("paramSet", InRangeParameterSetMessage)
		End If

		For c As Integer = 0 To controls.Length - 1
			UpdateControl(controls(c), paramSet)
		Next
	End Sub

	''' <summary>
	''' Updates the <see cref="Command"/> to which the <see cref="Control"/> is associated using 
	''' the <see cref="IPropertyUpdater"/> to which it was associated in the <see cref="Product"/>
	''' constructor.
	''' </summary>
	''' <param name="ctl">The <see cref="Control"/> used to update the parameters.</param>
	''' <param name="paramSet">The number of the parameter set to update.</param>
	''' <remarks>If the control does not exist in the <see cref="Product"/>'s list of controls a
	''' <see cref="ArgumentException"/> exception will be generated.</remarks>
	Private Sub UpdateCommand(ByVal ctl As Control, ByVal paramSet As Integer)
		If Not updaters.ContainsKey(ctl) Then
			Throw New ArgumentException(InvalidControlMessage, "ctl")
		End If

		Dim updater As IPropertyUpdater = updaters.Item(ctl)
		updater.UpdateCommand(GetCommand(updater, paramSet), ctl)
	End Sub

	''' <summary>
	''' Updates the <see cref="Control"/>s specified in the <see cref="controls"/> based on the
	''' parameterization of the underlying <see cref="Command"/>s based on the <see 
	''' cref="PropertyUpdaters.IPropertyUpdater"/>s to which they are linked.
	''' </summary>
	''' <param name="ctl">The <see cref="Control"/> to update.</param>
	''' <param name="paramSet">The number of the parameter set to update.</param>
	''' <remarks>If the control does not exist in the <see cref="Product"/>'s list of controls a
	''' <see cref="ArgumentException"/> exception will be generated.</remarks>
	Private Sub UpdateControl(ByVal ctl As Control, ByVal paramSet As Integer)
		If Not updaters.ContainsKey(ctl) Then
			Throw New ArgumentException(InvalidControlMessage, "ctl")
		End If

		Dim updater As IPropertyUpdater = updaters.Item(ctl)
		updater.UpdateControl(GetCommand(updater, paramSet), ctl)
	End Sub
	Private Const InvalidControlMessage As String = "The selected control is not valid."
	Private Const InRangeParameterSetMessage As String = "The parameter set must be positive and less than the number of parameter sets."

	''' <summary>
	''' Validates the property values of the specific control.
	''' </summary>
	''' <param name="ctl">The control whose property value needs to be validated.</param>
	''' <param name="message">[Output] Receives the reason for the invalid property value.</param>
	''' <returns><c>true</c> if the value is valid; <c>false</c> otherwise.</returns>
	Public Function ValidateControl(ByVal ctl As Control, ByRef message As String) As Boolean
		Try
			If Not updaters.ContainsKey(ctl) Then
				Return True
			End If

			Dim updater As IPropertyUpdater = updaters.Item(ctl)
			' This validates by writing the control's value into the command of
			' CurrentParameterSet, so a valid value is applied as a side effect. A control
			' with no updater counts as valid. An out-of-range CurrentParameterSet, or an
			' updater with no command index, ends up in the catch below and returns False.
			updater.UpdateCommand(GetCommand(updater, paramSet), ctl)
			Return True
			' The invocation target will only have an inner exception in this case.
		Catch ex As System.Reflection.TargetInvocationException
			If ex.InnerException IsNot Nothing Then
				message = ex.InnerException.Message
			Else
				message = ex.Message
			End If
			Return False
		Catch ex As Exception
			message = ex.Message
			Return False
		End Try
	End Function

	''' <summary>
	''' Saves the settings of the <see cref="Product"/> to the specified <paramref name="fileName"/>.
	''' </summary>
	''' <param name="fileName">The path used to save the product settings.</param>
	''' <remarks>If the directory structure to the given <paramref name="fileName"/> does not exist
	''' already, it will automatically be created.</remarks>
	Public Sub Save(ByVal fileName As String)
		If Path.GetDirectoryName(fileName) <> String.Empty AndAlso Not Directory.Exists(Path.GetDirectoryName(fileName)) Then
			Directory.CreateDirectory(Path.GetDirectoryName(fileName))
		End If

		' StreamWriter(path) replaces any existing file.
		Using writer As New StreamWriter(fileName)
			SaveOne(writer)
		End Using

	End Sub

	''' <summary>
	''' Saves a product's settings to a save file which contains multiple products' data.
	''' </summary>
	''' <param name="writer">The <see cref="StreamWriter"/>.</param>
	''' <remarks>A call to <see cref="SaveEndOfProducts"/> <b>must</b> be made when the operation
	''' is complete as well.</remarks>
	''' <seealso cref="SaveEndOfProducts"/>
	Public Sub SaveMultiple(ByVal writer As StreamWriter)
		If writer Is Nothing Then Throw New ArgumentNullException("writer")
		SaveOne(writer)
	End Sub

	''' <summary>
	''' Saves a special identifier in a save file containing multiple product settings that indicates
	''' there are no more products in the file.
	''' </summary>
	''' <param name="writer">The <see cref="StreamWriter"/> used to save the data.</param>
	''' <remarks>This method is required to be called at the <b>end</b> of the save operation
	''' using <see cref="SaveMultiple"/>.</remarks>
	''' <seealso cref="SaveMultiple"/>
	Public Shared Sub SaveEndOfProducts(ByVal writer As StreamWriter)
		If writer Is Nothing Then Throw New ArgumentNullException("writer")
		' This marker also matches the product header pattern. LoadOne stops at it, and
		' ReadToNextProduct treats it as a header.
		writer.WriteLine("<End Of Products>")
	End Sub

	''' <summary>
	''' Saves the <see cref="Product"/>'s data to the given <see cref="StreamWriter"/>.
	''' </summary>
	''' <param name="writer">The <see cref="StreamWriter"/> where the data will be written.</param>
	Private Sub SaveOne(ByVal writer As StreamWriter)
		' Writes the header Load expects, for example "<PCS-2532 v2.1>". Only Major and Minor
		' are stored, and Version must be set before saving. Each set then follows as "{Param
		' Set n}" with one "[Command i] HEX" line per command and a blank line after the set.
		' "{Secondary Commands}" is written only when there are secondary commands.
		writer.WriteLine("<{0} v{1}.{2}>", BaseName, Version.Major, Version.Minor)

		For [set] As Integer = 0 To paramSets.Length - 1
			writer.WriteLine("{Param Set " + [set].ToString(CultureManager.NumberFormatter) + "}")
			For com As Integer = 0 To paramSets([set]).Length - 1
				writer.Write("[Command {0}] ", com.ToString(CultureManager.NumberFormatter))
				writer.WriteLine(ArrayToHexString(paramSets([set])(com).Data))
			Next com
			writer.WriteLine()
		Next [set]

		If secondaryCommands IsNot Nothing AndAlso secondaryCommands.Length > 0 Then
			writer.WriteLine("{Secondary Commands}")
			For com As Integer = 0 To secondaryCommands.Length - 1
				writer.Write("[Command {0}] ", com.ToString(CultureManager.NumberFormatter))
				writer.WriteLine(ArrayToHexString(secondaryCommands(com).Data))
			Next com
		End If
	End Sub

	''' <summary>
	''' Loads the <see cref="Product"/>'s data from teh given <see cref="fileName"/>.
	''' </summary>
	''' <param name="fileName">The save file with the <see cref="Product"/>'s data.</param>
	''' <remarks>If <paramref name="fileName"/> contains data for a <see cref="Product"/> with a
	''' different name from the current <see cref="Product"/>'s name, a <see cref="Product"/> with
	''' the correct name will be created as the <see cref="ProductManager.CurrentProduct"/>, and 
	''' the correct data will be loaded into that <see cref="Product"/>.</remarks>
	''' <exception cref="FileFormatException">Thrown if an error is encountered while loading the 
	''' <see cref="Product"/> data.</exception>
	Public Sub Load(ByVal fileName As String)
		If Not File.Exists(fileName) Then
			Throw New FileNotFoundException(fileName)
		End If

		Dim firstLine As String = String.Empty
		Dim reader As StreamReader = Nothing
		Dim nameMatch As Match
		Dim productName As String
		Dim versionMatch As Match
		Dim productVersion As System.Version
		Dim loadIntoNewProduct As Boolean

		Try
			reader = New StreamReader(fileName)
			' Get the name of the product
			firstLine = ReadToNextContent(reader)
			nameMatch = productNameExpr.Match(firstLine)
			If Not nameMatch.Success Then
				Throw New FileFormatException(fileName, My.Resources.InvalidSaveFileMessage)
			End If

			productName = nameMatch.Groups(1).Value
			' A header without a " vN.N" suffix gives version 0.0.
			productVersion = New System.Version(0, 0)

			' Check for version info
			versionMatch = versionNumberExpr.Match(productName)

			If versionMatch.Success Then
				' Version info - remove it from the name and create the version
				productName = versionMatch.Groups(1).Value
				productVersion = New System.Version( _
				  Integer.Parse(versionMatch.Groups(2).Value), _
				  Integer.Parse(versionMatch.Groups(3).Value))
			End If


			' Names are compared case-insensitively, and the file's version is not compared
			' when the names match. A different name switches ProductManager to that product,
			' and nothing is loaded into this instance.
			If productName.ToLowerInvariant <> BaseName.ToLowerInvariant Then
				' Create the new product and load using it.
				ProductManager.Instance.SelectProduct(productName, productVersion)
				loadIntoNewProduct = True
			Else
				' Same product name - load the data here
				LoadOne(reader, fileName)
			End If

		Finally
			If reader IsNot Nothing Then
				reader.Close()
			End If
		End Try

		' The load runs after the Finally so this reader is already closed. The new current
		' product reopens the file from the start and re-reads the header itself.
		If loadIntoNewProduct Then
			ProductManager.Instance.CurrentProduct.Load(fileName)
		End If

	End Sub

	''' <summary>
	''' Loads data into the <see cref="Product"/> from a save file that contains multiple
	''' devices' data.
	''' </summary>
	''' <param name="reader">The <see cref="StreamReader"/> used to read the save file.</param>
	''' <remarks>This method <b>does not</b> check the product name of the save. See 
	''' <see cref="Load"/> for a version of this method that checks for the correct product during
	''' the load operation.</remarks>
	''' <exception cref="FileFormatException">Thrown if an error is encountered when reading the 
	''' data.</exception>
	''' <seealso cref="Load"/>
	Public Sub LoadMultiple(ByVal reader As StreamReader)
		If reader Is Nothing Then Throw New ArgumentNullException("reader")
		' An empty file name is passed because the reader's source is unknown. It appears only
		' in FileFormatException messages.
		LoadOne(reader, String.Empty)
	End Sub

	''' <summary>
	''' Reads to the next identifier for a product in a file containing one or more saved 
	''' products.
	''' </summary>
	''' <param name="reader">The <see cref="StreamReader"/> used to read the data.</param>
	''' <remarks>Calling <see cref="ReadToNextProduct"/> indicates the calling method is done
	''' reading the current product from a multiple product save file. </remarks>
	Public Shared Sub ReadToNextProduct(ByVal reader As StreamReader)
		If reader Is Nothing Then Throw New ArgumentNullException("reader")
		Dim line As String
		' Consumes the matching header line, or reads to the end if there is none.
		Do Until reader.EndOfStream
			line = ReadToNextContent(reader)
			If productNameExpr.IsMatch(line) Then Exit Do
		Loop
	End Sub

	''' <summary>
	''' Loads the <see cref="Product"/>'s data from the given <see cref="StreamReader"/>.
	''' </summary>
	''' <param name="reader">The <see cref="StreamReader"/> containing the <see cref="Product"/>'s
	''' data.</param>
	''' <param name="fileName">The file name of the save file.</param>
	Private Sub LoadOne(ByVal reader As StreamReader, ByVal fileName As String)
		Dim cmd As Integer
		' Create new data sets and save the original data so that if there is a failure to load, 
		' the original data will be restored
		Dim setsBackup As Command()() = New Command(paramSets.Length - 1)() {}
		Dim secondaryBackup As Command() = Nothing
		For [set] As Integer = 0 To paramSets.Length - 1
			setsBackup([set]) = New Command(paramSets([set]).Length - 1) {}
			For setCmd As Integer = 0 To paramSets([set]).Length - 1
				setsBackup([set])(setCmd) = CType(paramSets([set])(setCmd).Clone(), Command)
			Next setCmd
		Next [set]

		If secondaryCommands IsNot Nothing AndAlso secondaryCommands.Length > 0 Then
			secondaryBackup = New Command(secondaryCommands.Length - 1) {}
			For seccmd As Integer = 0 To secondaryCommands.Length - 1
				secondaryBackup(seccmd) = CType(secondaryCommands(seccmd).Clone(), Command)
			Next seccmd
		End If

		Dim currentSet As Integer = 0
		Dim line As String

		Do Until reader.EndOfStream
			'Read to the next valid line
			line = ReadToNextContent(reader)

			If String.IsNullOrEmpty(line) Then Continue Do

			Try
				' Check if a parameter set
				If paramSetExpr.IsMatch(line) Then
					Dim setMatch As Match = paramSetExpr.Match(line)
					currentSet = Integer.Parse(setMatch.Groups(1).Value, CultureManager.NumberFormatter)
					' Else - check if a command name float at which we need to start reading
				ElseIf commandNameExpr.IsMatch(line) Then
					Dim nextCommand As Match = commandNameExpr.Match(line)
					' SaveOne writes an empty hex string for a command with no data, giving a
					' line such as "[Command 3] ". That line is skipped, and the command keeps
					' its current data.
					If String.IsNullOrEmpty(nextCommand.Groups(2).Value) Then
						Continue Do
					End If
					cmd = Integer.Parse(nextCommand.Groups(1).Value, CultureManager.NumberFormatter)
					' currentSet is -1 after "{Secondary Commands}" and otherwise the last
					' "{Param Set n}" number. It starts at 0, so command lines before any set
					' header load into set 0. Set and command numbers are not range-checked
					' here. An out-of-range index throws, and the catch restores the backup
					' and reports a format error.
					If currentSet >= 0 Then
						paramSets(currentSet)(cmd).Data = ArrayFromHexString(nextCommand.Groups(2).Value)
					Else
						secondaryCommands(cmd).Data = ArrayFromHexString(nextCommand.Groups(2).Value)
					End If
				ElseIf line.ToLower(CultureManager.DefaultCulture) = "{secondary commands}" Then
					' Secondary commands have paramSets value of -1
					currentSet = -1
				ElseIf productNameExpr.IsMatch(line) Then
					' The next product's header, or the "<End Of Products>" marker, ends this
					' product. That line has already been consumed from the reader.
					Exit Do
				Else
					Throw New FileFormatException(fileName, My.Resources.InvalidSaveFileMessage)
				End If
			Catch ex As Exception
				' Restore the original data
				paramSets = setsBackup
				If secondaryCommands IsNot Nothing AndAlso secondaryCommands.Length > 0 Then
					secondaryCommands = secondaryBackup
				End If

				' A bare Throw rethrows the FileFormatException with its original stack trace.
				' Any other exception is wrapped so callers see a single exception type.
				If TypeOf ex Is FileFormatException Then Throw
				Throw New FileFormatException(fileName, ex)
			End Try
		Loop

	End Sub

	''' <summary>
	''' Converts the given array to a hex string.
	''' </summary>
	''' <param name="data">The array to convert.</param>
	''' <returns>A <see cref="String"/> of hex numbers obtained from the <see cref="Byte"/> data
	''' in <paramref name="data"/> in the format "00112233..."</returns>
	Private Shared Function ArrayToHexString(ByVal data As Byte()) As String
		Dim sb As New StringBuilder()
		For index As Integer = 0 To data.Length - 1
			' "X" omits leading zeros, so 10 becomes "A" and is padded to "0A". For example,
			' bytes {10, 255} give "0AFF".
			sb.Append(data(index).ToString("X", CultureManager.NumberFormatter).PadLeft(2, "0"c))
		Next
		Return sb.ToString().Trim()
	End Function

	''' <summary>
	''' Converts a hex string to an array.
	''' </summary>
	''' <param name="input">A hex string.</param>
	''' <returns>An array of <see cref="Byte"/> objects.</returns>
	Private Shared Function ArrayFromHexString(ByVal input As String) As Byte()
		Dim ind As Integer
		Dim list As New List(Of Byte)()

		input = input.Trim()

		' Reads two hex digits per byte, for example "0AFF" becomes {10, 255}. The digits must
		' be contiguous and even in number. An inner space or an odd count makes Substring or
		' Byte.Parse throw, and LoadOne turns that into a FileFormatException.
		For ind = 0 To input.Length - 1 Step 2
			list.Add(Byte.Parse(input.Substring(ind, 2), NumberStyles.AllowHexSpecifier, CultureManager.NumberFormatter))
		Next

		Return list.ToArray()
	End Function

	''' <summary>
	''' Skips lines that are empty or only whitespace. It returns the line untrimmed, or
	''' String.Empty if only blank lines remain. Because it is untrimmed, surrounding spaces
	''' make the exact "{secondary commands}" comparison in LoadOne fail.
	''' </summary>
	Private Shared Function ReadToNextContent(ByVal reader As StreamReader) As String
		Dim current As String = String.Empty

		Do While String.IsNullOrEmpty(current.Trim()) AndAlso Not reader.EndOfStream
			current = reader.ReadLine()
		Loop

		Return current
	End Function

	Public Function GetEnumerator() As IEnumerator(Of Command) Implements IEnumerable(Of Command).GetEnumerator
		Return New ProductCommandEnumerator(Me)
	End Function

	Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
		Return Me.GetEnumerator()
	End Function

	''' <summary>
	''' An <see cref="IEnumerator"/> for <see cref="Command"/> objects in the <see cref="Product"/>.
	''' </summary>
	Private Class ProductCommandEnumerator
		Implements IEnumerator, IEnumerator(Of Command)

#Region " Constructors "

		Public Sub New(ByVal owner As Product)
			Me.owner = owner
			Call Reset()
		End Sub

#End Region

#Region " Variables "

		Private owner As Product
		Private paramSet As Integer
		Private commandIndex As Integer
		Private disposedValue As Boolean

#End Region

#Region " IEnumerator Implementation "

		''' <summary>
		''' Gets the <see cref="Command"/> in the <see cref="Product"/> for which the enumerator
		'''	is currently visiting.
		''' </summary>
		''' <returns>The <see cref="Command"/> corresponding to the <see cref="Product"/>'s current
		''' position.</returns>
		Public ReadOnly Property Current() As Command Implements System.Collections.Generic.IEnumerator(Of Command).Current
			Get
				If disposedValue Then
					Throw New ObjectDisposedException(DisposedMessage)
				End If

				' Check for out-of-bounds positions.
				If paramSet < 0 OrElse paramSet > owner.paramSets.Length Then
					Throw New InvalidOperationException()
				End If

				' Check for out-of-bounds command index.
				If paramSet = owner.paramSets.Length Then
					If commandIndex >= owner.secondaryCommands.Length Then
						Throw New InvalidOperationException()
					Else
						Return owner.secondaryCommands(commandIndex)
					End If
				Else
					Return owner.paramSets(paramSet)(commandIndex)
				End If

			End Get
		End Property

		''' <summary>
		''' Gets the <see cref="Command"/> in the <see cref="Product"/> for which the enumerator
		'''	is currently visiting.
		''' </summary>
		''' <returns>The <see cref="Command"/> corresponding to the <see cref="Product"/>'s current
		''' position.</returns>
		Private ReadOnly Property Current1() As Object Implements System.Collections.IEnumerator.Current
			Get
				Return Current
			End Get
		End Property

		''' <summary>
		''' Advances the enumerator to the next <see cref="Command"/> in the <see cref="Product"/>.
		''' </summary>
		Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
			If disposedValue Then
				Throw New ObjectDisposedException(DisposedMessage, CType(Nothing, Exception))
			End If

			' Set to the first command if not yet started
			If commandIndex = -1 AndAlso paramSet = -1 Then
				paramSet = 0
				commandIndex = 0
				Return True
			ElseIf paramSet > owner.paramSets.Length Then
				' No movement is possible unless reset.
				Return False
			End If

			' Increment commandindex
			commandIndex += 1
			' If Param Set = Number of Paramsets, then advancing paramset must
			' be based on the number of secondary commands 
			' (otherwise the tests below will cause the enumerator to end partway
			' through the secondary commands.)
			If paramSet = owner.paramSets.Length Then
				If commandIndex >= owner.secondaryCommands.Length Then
					paramSet += 1
					commandIndex = 0
					Return False
				Else
					Return True
				End If
			Else
				' If at the end of the paramset then advance to the next
				If commandIndex >= owner.paramSets(paramSet).Length Then
					' When the last set ends and there are no secondary commands, the check
					' below returns False with paramSet equal to the set count. The next call
					' then moves it past the count.
					paramSet += 1
					commandIndex = 0
				End If
			End If

			' Check for both the end of the paramset list and the end of the secondary
			' command list.
			If paramSet >= owner.paramSets.Length Then
				' This condition on the second part is not covered by the first condition
				' because this check follows command list advancement.
				If paramSet <> owner.paramSets.Length OrElse _
				   commandIndex >= owner.secondaryCommands.Length Then
					Return False
				End If
			End If

			Return True
		End Function

		''' <summary>
		''' Resets the enumerator.
		''' </summary>
		Public Sub Reset() Implements System.Collections.IEnumerator.Reset
			If disposedValue Then
				Throw New ObjectDisposedException(DisposedMessage, CType(Nothing, Exception))
			End If

			paramSet = -1
			commandIndex = -1
		End Sub

#End Region

#Region " IDisposable Implementation "

		Public Sub Dispose() Implements IDisposable.Dispose
			disposedValue = True
			' Moves the position past every valid range, in addition to the disposed flag
			' checked by each member.
			paramSet = Int32.MaxValue
			commandIndex = Int32.MaxValue
		End Sub

#End Region

#Region " Constants "

		Private Const DisposedMessage As String = "Cannot access a disposed enumerator"

#End Region

	End Class

#Region " Static Variables "

	''' <summary>
	''' Interprets the <see cref="Product"/>'s name from the save file.
	''' </summary>
	Private Shared productNameExpr As New Regex( _
	  "<([^>]+)>", _
	  RegexOptions.Multiline Or RegexOptions.Singleline)

	''' <summary>
	''' Interprets the <see cref="Product"/>'s version from the save file.
	''' </summary>
	Private Shared versionNumberExpr As New Regex( _
	  "^(.+) v(\d+)\.(\d+)$")

	''' <summary>
	''' Identifies a parameter set in the save file.
	''' </summary>
	Private Shared paramSetExpr As New Regex( _
	  "\{Param Set (\d+)\}", _
	  RegexOptions.IgnoreCase Or RegexOptions.Multiline Or RegexOptions.Singleline)

	''' <summary>
	''' Identifies a command in the save file. 
	''' </summary>
	Private Shared commandNameExpr As New Regex( _
	  "\[Command (\d+)\] ([A-Fa-f\d\s]*)", _
	  RegexOptions.Multiline Or RegexOptions.Singleline)

#End Region

End Class
