' Turns one command definition into a runtime class derived from Command by emitting IL with
' Reflection.Emit into a module the caller supplies. CreateCommand drives the build: it opens the
' class constructor, walks the parameters in order while tracking each one's byte offset, and
' hands each parameter to a type-specific pair of get and set emitters that call non-public
' helpers on Command. A Byte parameter with listed values first gets its own enum type, which then
' becomes that property's type. The constructor's IL generator stays open in a field so the byte
' setter emitter can append initialization code, and it is closed only after every parameter is
' done.
Imports System.Reflection
Imports System.Reflection.Emit

Namespace Definitions
    ''' <summary>
    ''' Build command classes from command definitions.
    ''' </summary>
    Friend Class CommandBuilder

#Region "Member Variables"
        ' Constants
        Private Shared ReadOnly commandBaseType As Type = GetType(Command)

        ' Member variables
        Private _product As String
        ''' <summary>
        ''' Parameterless FlagsAttribute constructor, reused for every enum whose parameter is
        ''' marked as flags.
        ''' </summary>
        Private Shared flagsCon As ConstructorInfo = GetType(FlagsAttribute).GetConstructor(Type.EmptyTypes)
        Private _module As ModuleBuilder
        Private _type As TypeBuilder
        ''' <summary>
        ''' Generator of the emitted constructor, held open between CreateCommand and
        ''' MakeByteSetMethod so minimum values can be written at construction; its closing Ret is
        ''' emitted last.
        ''' </summary>
        Private _typeConGen As ILGenerator
        Private _command As Definitions.CommandDef
        ''' <summary>
        ''' Guards CreateCommand against a second run, since a TypeBuilder can be completed only
        ''' once.
        ''' </summary>
        Private typeCreated As Boolean
        ''' <summary>
        ''' Set when a ParamSet parameter has already produced SetParameterSet, so CreateCommand
        ''' does not add the empty default as well.
        ''' </summary>
        Private paramSetFound As Boolean
#End Region

        ''' <summary>
        ''' Create the command builder.
        ''' </summary>
        ''' <param name="cd">The command definition to build.</param>
        ''' <param name="productName">The name of the product the command is for.</param>
        ''' <param name="mb">The module to store the command in.</param>
        Public Sub New(ByVal cd As CommandDef, ByVal productName As String, ByVal mb As ModuleBuilder)
            ' All three arguments are checked before anything is defined, so a bad argument leaves
            ' the module untouched.
            If cd Is Nothing Then _
                Throw New ArgumentNullException("cd")
            If String.IsNullOrEmpty(productName) Then _
                Throw New ArgumentNullException("productName")
            If mb Is Nothing Then _
                Throw New ArgumentNullException("mb")

            _module = mb
            ' The full name is "Commands." plus product plus command name, e.g. product X1 and
            ' command Reset give Commands.X1.Reset; defining the same pair twice in one module
            ' would clash.
            _type = mb.DefineType("Commands." + productName + "." + cd.Name, TypeAttributes.Public, GetType(Command))
            _command = cd
            _product = productName
        End Sub

#Region "Create Code"
        ''' <summary>
        ''' Create the command class.
        ''' </summary>
        ''' <returns>The command class.</returns>
        Public Function CreateCommand() As Type
            ' typeCreated is set just before CreateType at the end, so any later call throws here
            ' whether or not the first creation succeeded.
            If typeCreated Then _
                Throw New InvalidOperationException("The command has already been created.")


            ' The constructor takes no arguments; its two access flags combine bitwise as 2 Or 4 =
            ' 6, the value of MethodAttributes.Public.
            Dim conMeth As ConstructorBuilder = _type.DefineConstructor(MethodAttributes.FamANDAssem Or _
                                                MethodAttributes.Family Or MethodAttributes.SpecialName Or _
                                                MethodAttributes.RTSpecialName, CallingConventions.Standard, Type.EmptyTypes)
            Dim gen As ILGenerator = conMeth.GetILGenerator
            ' The body starts by passing the command's total Length to Command's non-public
            ' Integer constructor; Ret is withheld because later steps append to this body.
            gen.Emit(OpCodes.Ldarg_0)
            gen.Emit(OpCodes.Ldc_I4, _command.Length)
            gen.Emit(OpCodes.Call, commandBaseType.GetConstructor(BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, _
                CallingConventions.Any, New Type() {GetType(Integer)}, Nothing))
            _typeConGen = gen

            ' Enum names share one prefix per command, e.g. product X1 and command Mode give
            ' Enums.X1.Mode_ followed by the parameter name.
            Dim enumPrefix As String = String.Format("Enums.{0}.{1}_", _product, _command.Name)

            ' Running byte offset, starting at zero; each parameter sits right after the previous
            ' one, so lengths 1, 2 and 4 give offsets 0, 1 and 3.
            Dim index As Integer
            For Each p As ParamDef In _command
                ' Only Byte parameters with a non-empty value list get an enum; its underlying
                ' type is Byte, so at the IL level it still matches the Byte used by GetByte and
                ' SetByte.
                If p.Type = ParamType.Byte AndAlso p.Values IsNot Nothing AndAlso p.Values.Length > 0 Then
                    ' The enum is stored back on the ParamDef, so CreateParameterProperty defines
                    ' the property, getter and setter with it.
                    p.PropertyType = CreateEnum(enumPrefix, p)
                End If
                CreateParameterProperty(p, index)
                index += p.Length
            Next

            ' Each of these four properties returns a fixed byte taken from the definition and
            ' baked into the IL.
            CreateCommandByteProperty("ReadRequest", _command.ReadRequest)
            CreateCommandByteProperty("ReadResponse", _command.ReadResponse)
            CreateCommandByteProperty("WriteRequest", _command.WriteRequest)
            CreateCommandByteProperty("WriteResponse", _command.WriteResponse)

            Dim HasReadProp As PropertyBuilder = _type.DefineProperty("HasRead", PropertyAttributes.None, GetType(Boolean), Nothing)
            Dim getMeth As MethodBuilder = _type.DefineMethod("get_" + HasReadProp.Name, MethodAttributes.FamANDAssem Or _
                                                MethodAttributes.Family Or MethodAttributes.Virtual, HasReadProp.PropertyType, Nothing)
            gen = getMeth.GetILGenerator()
            ' The masked enum value converts to Boolean, so any set bit of ReadOnly in the command
            ' type makes HasRead return True; HasWrite below does the same with WriteOnly.
            If _command.Type And CommandType.ReadOnly Then
                gen.Emit(OpCodes.Ldc_I4_1)
            Else
                gen.Emit(OpCodes.Ldc_I4_0)
            End If
            gen.Emit(OpCodes.Ret)
            HasReadProp.SetGetMethod(getMeth)

            Dim HasWriteProp As PropertyBuilder = _type.DefineProperty("HasWrite", PropertyAttributes.None, GetType(Boolean), Nothing)
            getMeth = _type.DefineMethod("get_" + HasWriteProp.Name, MethodAttributes.FamANDAssem Or _
                                                MethodAttributes.Family Or MethodAttributes.Virtual, HasWriteProp.PropertyType, Nothing)
            gen = getMeth.GetILGenerator()
            If _command.Type And CommandType.WriteOnly Then
                gen.Emit(OpCodes.Ldc_I4_1)
            Else
                gen.Emit(OpCodes.Ldc_I4_0)
            End If
            gen.Emit(OpCodes.Ret)
            HasWriteProp.SetGetMethod(getMeth)

            ' The total is summed over Parameters now and emitted as a constant, e.g. lengths 2
            ' and 4 make the getter return 6.
            index = 0
            For Each p As ParamDef In _command.Parameters
                index += p.Length
            Next
            Dim SizeProp As PropertyBuilder = _type.DefineProperty("ParameterLength", PropertyAttributes.None, GetType(Integer), Nothing)
            getMeth = _type.DefineMethod("get_" + SizeProp.Name, MethodAttributes.FamANDAssem Or _
                                                MethodAttributes.Family Or MethodAttributes.Virtual, SizeProp.PropertyType, Nothing)
            gen = getMeth.GetILGenerator()
            gen.Emit(OpCodes.Ldc_I4, index)
            gen.Emit(OpCodes.Ret)
            SizeProp.SetGetMethod(getMeth)

            ' A command without a ParamSet parameter still gets a SetParameterSet(Byte) whose body
            ' only returns, so every generated class carries the method.
            If Not paramSetFound Then
                Dim setMeth As MethodBuilder = _type.DefineMethod("SetParameterSet", MethodAttributes.FamANDAssem Or _
                                                MethodAttributes.Family Or MethodAttributes.Virtual, Nothing, New Type() {GetType(Byte)})
                gen = setMeth.GetILGenerator()
                gen.Emit(OpCodes.Ret)
            End If

            ' Closes the constructor only now, after every setter emitter has had the chance to
            ' append its minimum-value write.
            _typeConGen.Emit(OpCodes.Ret)
            typeCreated = True
            ' CreateType completes the class; no further members can be added through this builder
            ' afterwards.
            Return _type.CreateType()
        End Function

        ''' <summary>
        ''' Create the enum for a parameter.
        ''' </summary>
        ''' <param name="prefix">The prefix before the name of the enum.</param>
        ''' <param name="param">The parameter to create the enum for.</param>
        ''' <returns>The enum type.</returns>
        Private Function CreateEnum(ByVal prefix As String, ByVal param As ParamDef) As Type
            ' Defined in the same module as the command type and completed at once with
            ' CreateType, so the finished enum can serve as a property type while the command type
            ' is still being built.
            Dim eb As EnumBuilder = _module.DefineEnum(prefix + param.Name, TypeAttributes.Public, GetType(Byte))
            For Each ev As EnumValue In param.Values
                eb.DefineLiteral(ev.Name, ev.Value)
            Next
            ' FlagsAttribute is attached only when the definition asks for it, which makes
            ' ToString show combined values as a list of names.
            If param.IsFlags Then _
                eb.SetCustomAttribute(New CustomAttributeBuilder(flagsCon, New Object() {}))
            Return eb.CreateType
        End Function

        ''' <summary>
        ''' Create a property which gets special bytes which refer to the command.
        ''' </summary>
        ''' <param name="name">The name of the property.</param>
        ''' <param name="command">The command byte.</param>
        ''' <returns>The property.</returns>
        Private Function CreateCommandByteProperty(ByVal name As String, ByVal command As Byte) As PropertyBuilder

            ' The getter is Virtual without NewSlot, so it takes the slot of a matching virtual
            ' getter in Command if one exists.
            Dim prop As PropertyBuilder = _type.DefineProperty(name, PropertyAttributes.None, GetType(Byte), Nothing)
            Dim getMeth As MethodBuilder
            getMeth = _type.DefineMethod("get_" + prop.Name, MethodAttributes.FamANDAssem Or _
                                             MethodAttributes.Family Or MethodAttributes.Virtual, prop.PropertyType, Nothing)
            prop.SetGetMethod(getMeth)

            '  Make return statements 
            Dim gen As ILGenerator = getMeth.GetILGenerator
            ' Ldc_I4_S carries a one-byte operand, so the command byte is embedded directly in the
            ' getter's IL.
            gen.Emit(OpCodes.Ldc_I4_S, command)
            gen.Emit(OpCodes.Ret)

            prop.SetGetMethod(getMeth)
            Return prop
        End Function

        ''' <summary>
        ''' Create the property and its methods for a parameter.
        ''' </summary>
        ''' <param name="param">The parameter definition.</param>
        Private Function CreateParameterProperty(ByVal param As ParamDef, ByVal index As Integer) As PropertyBuilder

            ' Property, getter return and setter argument all use param.PropertyType, which
            ' CreateCommand may have replaced with an enum.
            Dim prop As PropertyBuilder = _type.DefineProperty(param.Name, PropertyAttributes.None, param.PropertyType, Nothing)
            Dim getMeth As MethodBuilder
            ' The getter is public and non-virtual, while the setter uses the combined access
            ' flags; both are attached to the property before their bodies are emitted.
            getMeth = _type.DefineMethod("get_" + param.Name, MethodAttributes.Public, param.PropertyType, Nothing)
            Dim setMeth As MethodBuilder = _type.DefineMethod("set_" + param.Name, MethodAttributes.FamANDAssem Or MethodAttributes.Family, Nothing, New Type() {param.PropertyType})
            prop.SetGetMethod(getMeth)
            prop.SetSetMethod(setMeth)

            '  Make get and set statements 
            Select Case param.Type
                ' Each family pairs a getter emitter with a setter emitter that read and write the
                ' same offset in the command's buffer.
                Case ParamType.Char, ParamType.AlphaChar, ParamType.AlphaNumChar, ParamType.NumChar, ParamType.HexChar
                    MakeCharGetMethod(param, getMeth.GetILGenerator, index)
                    MakeCharSetMethod(param, setMeth.GetILGenerator, index)
                Case ParamType.Byte, ParamType.HexByte
                    MakeByteGetMethod(param, getMeth.GetILGenerator, index)
                    MakeByteSetMethod(param, setMeth.GetILGenerator, index)
                Case ParamType.Bool
                    MakeBoolGetMethod(param, getMeth.GetILGenerator, index)
                    MakeBoolSetMethod(param, setMeth.GetILGenerator, index)
                ' ParamSet is stored like a byte value and also gets SetParameterSet(Byte), which
                ' forwards to this property's setter.
                Case ParamType.ParamSet
                    MakeByteGetMethod(param, getMeth.GetILGenerator, index)
                    MakeByteSetMethod(param, setMeth.GetILGenerator, index)

                    Dim setParamSet As MethodBuilder = _type.DefineMethod("SetParameterSet", MethodAttributes.FamANDAssem Or _
                                                MethodAttributes.Family Or MethodAttributes.Virtual, Nothing, New Type() {GetType(Byte)})
                    MakeParamSetMethod(param, setParamSet.GetILGenerator, setMeth)
                Case Else
                    ' Any other parameter type aborts the build with ArgumentException.
                    Throw New ArgumentException(String.Format("The {0} parameter type is not supported.", param.Type.ToString))
            End Select

            Return prop
        End Function

        ''' <summary>
        ''' Make a set statement method which acts on parameter sets.
        ''' </summary>
        ''' <param name="param">The parameter definition.</param>
        ''' <param name="gen">The IL generator.</param>
        ''' <param name="meth">The setting method.</param>
        Private Sub MakeParamSetMethod(ByVal param As ParamDef, ByVal gen As ILGenerator, ByVal meth As MethodInfo)
            ' The emitted body loads this and the Byte argument and calls the property setter, so
            ' the setter's range check and change notification also apply through SetParameterSet.
            gen.Emit(OpCodes.Ldarg_0)
            gen.Emit(OpCodes.Ldarg_1)
            gen.EmitCall(OpCodes.Call, meth, Nothing)
            gen.Emit(OpCodes.Ret)
            ' Tells CreateCommand that SetParameterSet now exists.
            paramSetFound = True
        End Sub
#End Region

        ''' <summary>
        ''' Make a get statement method for byte types.
        ''' </summary>
        ''' <param name="param">The parameter definition.</param>
        ''' <param name="gen">The IL generator.</param>
        Private Shared Sub MakeByteGetMethod(ByVal param As ParamDef, ByVal gen As ILGenerator, ByVal index As Integer)
            ' Every branch pushes this and the offset first; lengths 1, 2 and 4 map to the byte,
            ' UShort and UInteger helpers, and any other length reads a byte array.
            gen.Emit(OpCodes.Ldarg_0)
            gen.Emit(OpCodes.Ldc_I4, index)
            Select Case param.Length
                Case 1
                    gen.EmitCall(OpCodes.Call, commandBaseType.GetMethod("GetByte", BindingFlags.Instance Or BindingFlags.NonPublic, _
                                                                     Nothing, New Type() {GetType(Integer)}, Nothing), Nothing)
                Case 2
                    ' True is pushed for most-significant-first order and passed to GetUShort as
                    ' its Boolean order argument.
                    If param.Order = ByteOrder.MostSignificant Then
                        gen.Emit(OpCodes.Ldc_I4_1)
                    Else
                        gen.Emit(OpCodes.Ldc_I4_0)
                    End If
                    gen.EmitCall(OpCodes.Call, commandBaseType.GetMethod("GetUShort", BindingFlags.Instance Or BindingFlags.NonPublic, _
                                                                     Nothing, New Type() {GetType(Integer), GetType(Boolean)}, Nothing), Nothing)
                Case 4
                    If param.Order = ByteOrder.MostSignificant Then
                        gen.Emit(OpCodes.Ldc_I4_1)
                    Else
                        gen.Emit(OpCodes.Ldc_I4_0)
                    End If
                    gen.EmitCall(OpCodes.Call, commandBaseType.GetMethod("GetUInteger", BindingFlags.Instance Or BindingFlags.NonPublic, _
                                                                     Nothing, New Type() {GetType(Integer), GetType(Boolean)}, Nothing), Nothing)
                Case Else
                    ' For other lengths the length becomes the second argument, e.g. a 3-byte
                    ' parameter at offset 5 calls GetBytes(5, 3).
                    gen.Emit(OpCodes.Ldc_I4, param.Length)
                    gen.EmitCall(OpCodes.Call, commandBaseType.GetMethod("GetBytes", BindingFlags.Instance Or BindingFlags.NonPublic, _
                                                                     Nothing, New Type() {GetType(Integer), GetType(Integer)}, Nothing), Nothing)
            End Select
            gen.Emit(OpCodes.Ret)
        End Sub

        ''' <summary>
        ''' Make a set statement method for byte types.
        ''' </summary>
        ''' <param name="param">The parameter definition.</param>
        ''' <param name="gen">The IL generator.</param>
        Private Sub MakeByteSetMethod(ByVal param As ParamDef, ByVal gen As ILGenerator, ByVal index As Integer)
            ' Add boundaries check.
            If param.Minimum > 0 OrElse param.Maximum > 0 Then
                ' A bound of zero counts as no bound; with Minimum 1 and Maximum 10, a value of 0
                ' branches to outOfRange, 11 fails the Ble and falls through to outOfRange, and 5
                ' jumps to inRange.
                Dim outOfRange As Label = gen.DefineLabel
                Dim inRange As Label = gen.DefineLabel
                If param.Minimum > 0 Then
                    gen.Emit(OpCodes.Ldarg_1)
                    gen.Emit(OpCodes.Ldc_I4, param.Minimum)
                    gen.Emit(OpCodes.Blt, outOfRange)
                End If
                If param.Maximum > 0 Then
                    gen.Emit(OpCodes.Ldarg_1)
                    gen.Emit(OpCodes.Ldc_I4, param.Maximum)
                    gen.Emit(OpCodes.Ble, inRange)
                Else
                    ' With only a minimum, any value that passed the lower check jumps straight to
                    ' inRange.
                    gen.Emit(OpCodes.Br, inRange)
                End If

                gen.MarkLabel(outOfRange)

                ' ArgumentOutOfRangeException(String, String) takes the parameter name first and
                ' the message second, so this literal fills the name slot.
                gen.Emit(OpCodes.Ldstr, String.Empty)
                ' The message is built at build time and stored as a literal; bounds are shown
                ' multiplied by 10 to the power Scale, e.g. Minimum 5 and Maximum 250 with Scale
                ' -1 read "between 0.5 and 25".
                Dim errorMessage As String
                If param.Maximum > 0 Then
                    If param.Minimum > 0 Then
                        ' between min and max
                        errorMessage = String.Format(CultureManager.NumberFormatter,
                                                     "The value must be between {0} and {1}.",
                                                     param.Minimum * Math.Pow(10, param.Scale),
                                                     param.Maximum * Math.Pow(10, param.Scale))
                    Else
                        ' at most max
                        errorMessage = String.Format(CultureManager.NumberFormatter,
                                                     "The value must be at most {0}.",
                                                     param.Maximum * Math.Pow(10, param.Scale))
                    End If
                Else
                    ' at least min
                    errorMessage = String.Format(CultureManager.NumberFormatter,
                                                 "The value must be at least {0}.",
                                                 param.Minimum * Math.Pow(10, param.Scale))
                End If
                gen.Emit(OpCodes.Ldstr, errorMessage)
                gen.Emit(OpCodes.Newobj, GetType(ArgumentOutOfRangeException).GetConstructor(New Type() {GetType(String), GetType(String)}))
                gen.Emit(OpCodes.Throw)

                gen.MarkLabel(inRange)
            End If

            ' Arguments follow the Set helpers' order: this, the new value, the offset and, for
            ' lengths 2 and 4, the byte-order flag.
            gen.Emit(OpCodes.Ldarg_0)
            gen.Emit(OpCodes.Ldarg_1)
            gen.Emit(OpCodes.Ldc_I4, index)
            ' Remembers which order opcode was pushed so the constructor write below passes the
            ' same flag; it stays Nothing for lengths that take none.
            Dim load As OpCode?
            Dim [set] As MethodInfo
            Select Case param.Length
                Case 1
                    [set] = commandBaseType.GetMethod("SetByte", BindingFlags.Instance Or BindingFlags.NonPublic, _
                                                Nothing, New Type() {GetType(Byte), GetType(Integer)}, Nothing)
                Case 2
                    If param.Order = ByteOrder.MostSignificant Then
                        load = OpCodes.Ldc_I4_1
                        gen.Emit(OpCodes.Ldc_I4_1)
                    Else
                        load = OpCodes.Ldc_I4_0
                        gen.Emit(OpCodes.Ldc_I4_0)
                    End If
                    [set] = commandBaseType.GetMethod("SetUShort", BindingFlags.Instance Or BindingFlags.NonPublic, _
                                                Nothing, New Type() {GetType(UInt16), GetType(Integer), GetType(Boolean)}, Nothing)
                Case 4
                    If param.Order = ByteOrder.MostSignificant Then
                        load = OpCodes.Ldc_I4_1
                        gen.Emit(OpCodes.Ldc_I4_1)
                    Else
                        load = OpCodes.Ldc_I4_0
                        gen.Emit(OpCodes.Ldc_I4_0)
                    End If
                    [set] = commandBaseType.GetMethod("SetUInteger", BindingFlags.Instance Or BindingFlags.NonPublic, _
                                                Nothing, New Type() {GetType(UInt32), GetType(Integer), GetType(Boolean)}, Nothing)
                Case Else
                    ' Lengths other than 1, 2 and 4 use SetBytes with a Byte array value.
                    [set] = commandBaseType.GetMethod("SetBytes", BindingFlags.Instance Or BindingFlags.NonPublic, _
                                                Nothing, New Type() {GetType(Byte()), GetType(Integer)}, Nothing)
            End Select
            gen.EmitCall(OpCodes.Call, [set], Nothing)
            ' After the write, OnPropertyChanged is called with the parameter's name.
            gen.Emit(OpCodes.Ldarg_0)
            gen.Emit(OpCodes.Ldstr, param.Name)
            gen.EmitCall(OpCodes.Call, commandBaseType.GetMethod("OnPropertyChanged", BindingFlags.Instance Or BindingFlags.NonPublic, _
                                                             Nothing, New Type() {GetType(String)}, Nothing), Nothing)
            gen.Emit(OpCodes.Ret)

            ' Replays the chosen setter call in the constructor with Minimum as the value, e.g.
            ' Minimum 3 at offset 2 with length 1 emits SetByte(3, 2); writing to _typeConGen is
            ' why this method is not Shared.
            If param.Minimum > 0 Then
                ' Establish the minimum value for readable values.
                _typeConGen.Emit(OpCodes.Ldarg_0)
                _typeConGen.Emit(OpCodes.Ldc_I4, param.Minimum)
                _typeConGen.Emit(OpCodes.Ldc_I4, index)
                If load IsNot Nothing Then _typeConGen.Emit(load.Value)
                _typeConGen.EmitCall(OpCodes.Call, [set], Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Make a get statement method for character types.
        ''' </summary>
        ''' <param name="param">The parameter definition.</param>
        ''' <param name="gen">The IL generator.</param>
        Private Shared Sub MakeCharGetMethod(ByVal param As ParamDef, ByVal gen As ILGenerator, ByVal index As Integer)
            ' A single character is read with GetChar; longer parameters are read as a string of
            ' param.Length characters with the byte-order flag.
            gen.Emit(OpCodes.Ldarg_0)
            gen.Emit(OpCodes.Ldc_I4, index)
            If param.Length = 1 Then
                gen.EmitCall(OpCodes.Call, commandBaseType.GetMethod("GetChar", BindingFlags.Instance Or BindingFlags.NonPublic, _
                                                                 Nothing, New Type() {GetType(Integer)}, Nothing), Nothing)
            Else
                gen.Emit(OpCodes.Ldc_I4, param.Length)
                If param.Order = ByteOrder.MostSignificant Then
                    gen.Emit(OpCodes.Ldc_I4_1)
                Else
                    gen.Emit(OpCodes.Ldc_I4_0)
                End If
                gen.EmitCall(OpCodes.Call, commandBaseType.GetMethod("GetString", BindingFlags.Instance Or BindingFlags.NonPublic, _
                                                                 Nothing, New Type() {GetType(Integer), GetType(Integer), GetType(Boolean)}, Nothing), Nothing)
            End If
            gen.Emit(OpCodes.Ret)
        End Sub

        ''' <summary>
        ''' Make a set statement method for character types.
        ''' </summary>
        ''' <param name="param">The parameter definition.</param>
        ''' <param name="gen">The IL generator.</param>
        Private Shared Sub MakeCharSetMethod(ByVal param As ParamDef, ByVal gen As ILGenerator, ByVal index As Integer)
            ' Add style check if needed.
            If param.Type <> ParamType.Char Then
                ' The value is pushed once and consumed by the check method, whose Boolean result
                ' decides whether to throw; plain Char parameters skip validation.
                gen.Emit(OpCodes.Ldarg_1)
                Dim checkMeth As MethodInfo
                Dim message As String
                Dim checkParams As Type()
                ' Length 1 binds the Char overload of the check and any longer length the String
                ' one, since single characters and strings are handled as Char and String.
                If param.Length = 1 Then
                    checkParams = New Type() {GetType(Char)}
                Else
                    checkParams = New Type() {GetType(String)}
                End If
                Select Case param.Type
                    Case ParamType.AlphaChar
                        If param.Length = 1 Then
                            message = "The character must be a letter."
                            checkMeth = GetType(Char).GetMethod("IsLetter", BindingFlags.Static Or BindingFlags.Public, Nothing, checkParams, Nothing)
                        Else
                            message = "The string must contain only letters."
                            checkMeth = commandBaseType.GetMethod("CheckAlphaString", BindingFlags.Static Or BindingFlags.NonPublic, _
                                                              Nothing, checkParams, Nothing)
                        End If
                    Case ParamType.AlphaNumChar
                        If param.Length = 1 Then
                            message = "The character must be a letter or digit."
                            checkMeth = GetType(Char).GetMethod("IsLetterOrDigit", BindingFlags.Static Or BindingFlags.Public, Nothing, checkParams, Nothing)
                        Else
                            message = "The string must contain only letters or digits."
                            checkMeth = commandBaseType.GetMethod("CheckAlphaNumString", BindingFlags.Static Or BindingFlags.NonPublic, _
                                                              Nothing, checkParams, Nothing)
                        End If
                    Case ParamType.NumChar
                        If param.Length = 1 Then
                            message = "The character must be a digit."
                            checkMeth = GetType(Char).GetMethod("IsDigit", BindingFlags.Static Or BindingFlags.Public, Nothing, checkParams, Nothing)
                        Else
                            message = "The string must contain only digits."
                            checkMeth = commandBaseType.GetMethod("CheckNumString", BindingFlags.Static Or BindingFlags.NonPublic, Nothing, checkParams, Nothing)
                        End If
                    Case ParamType.HexChar
                        If param.Length = 1 Then
                            message = "The character must be a hex digit."
                            checkMeth = commandBaseType.GetMethod("CheckHexChar", BindingFlags.Static Or BindingFlags.NonPublic, Nothing, checkParams, Nothing)
                        Else
                            message = "The string must contain only hex digits."
                            checkMeth = commandBaseType.GetMethod("CheckHexString", BindingFlags.Static Or BindingFlags.NonPublic, Nothing, checkParams, Nothing)
                        End If
                End Select
                ' checkMeth and message are set in each branch, because only the four checked
                ' character types reach this Select.
                gen.EmitCall(OpCodes.Call, checkMeth, Nothing)
                Dim okCheck As Label = gen.DefineLabel
                gen.Emit(OpCodes.Brtrue, okCheck)
                gen.Emit(OpCodes.Ldstr, message)
                gen.Emit(OpCodes.Ldstr, "value")
                ' ArgumentException(String, String) takes the message first and the parameter name
                ' second, the reverse of the ArgumentOutOfRangeException used by the byte setter.
                gen.Emit(OpCodes.Newobj, GetType(ArgumentException).GetConstructor(New Type() {GetType(String), GetType(String)}))
                gen.Emit(OpCodes.Throw)
                gen.MarkLabel(okCheck)
            End If

            gen.Emit(OpCodes.Ldarg_0)
            gen.Emit(OpCodes.Ldarg_1)
            gen.Emit(OpCodes.Ldc_I4, index)
            Dim [set] As MethodInfo
            If param.Length = 1 Then
                [set] = commandBaseType.GetMethod("SetChar", BindingFlags.Instance Or BindingFlags.NonPublic, _
                                            Nothing, New Type() {GetType(Char), GetType(Integer)}, Nothing)
            Else
                ' SetString receives the value, offset, length, a Boolean that is False only for
                ' most-significant-first numeric strings, a Char and the byte-order flag.
                gen.Emit(OpCodes.Ldc_I4, param.Length)
                If param.Type = ParamType.NumChar AndAlso param.Order = ByteOrder.MostSignificant Then
                    gen.Emit(OpCodes.Ldc_I4_0)
                Else
                    gen.Emit(OpCodes.Ldc_I4_1)
                End If
                If param.Type = ParamType.NumChar Then
                    ' 48 and 32 are the character codes of '0' and space, so the Char argument is
                    ' '0' for numeric strings and a space for all others.
                    gen.Emit(OpCodes.Ldc_I4, 48)
                Else
                    gen.Emit(OpCodes.Ldc_I4, 32)
                End If
                If param.Order = ByteOrder.MostSignificant Then
                    gen.Emit(OpCodes.Ldc_I4_1)
                Else
                    gen.Emit(OpCodes.Ldc_I4_0)
                End If
                [set] = commandBaseType.GetMethod("SetString", BindingFlags.Instance Or BindingFlags.NonPublic, _
                                            Nothing, New Type() {GetType(String), GetType(Integer), GetType(Integer), _
                                                       GetType(Boolean), GetType(Char), GetType(Boolean)}, Nothing)
            End If
            ' Unlike the byte setter, this emits no range check and no constructor initialization.
            gen.EmitCall(OpCodes.Call, [set], Nothing)
            gen.Emit(OpCodes.Ret)
        End Sub

        ''' <summary>
        ''' Make a get statement method for boolean types.
        ''' </summary>
        ''' <param name="param">The parameter definition.</param>
        ''' <param name="gen">The IL generator.</param>
        Private Shared Sub MakeBoolGetMethod(ByVal param As ParamDef, ByVal gen As ILGenerator, ByVal index As Integer)
            ' The value is read from its single offset via GetBoolean; the parameter's Length is
            ' not consulted.
            gen.Emit(OpCodes.Ldarg_0)
            gen.Emit(OpCodes.Ldc_I4, index)
            gen.EmitCall(OpCodes.Call, commandBaseType.GetMethod("GetBoolean", BindingFlags.Instance Or BindingFlags.NonPublic, _
                                                             Nothing, New Type() {GetType(Integer)}, Nothing), Nothing)
            gen.Emit(OpCodes.Ret)
        End Sub

        ''' <summary>
        ''' Make a set statement method for boolean types.
        ''' </summary>
        ''' <param name="param">The parameter definition.</param>
        ''' <param name="gen">The IL generator.</param>
        Private Shared Sub MakeBoolSetMethod(ByVal param As ParamDef, ByVal gen As ILGenerator, ByVal index As Integer)
            ' The value and offset are passed to SetBoolean without any validation.
            gen.Emit(OpCodes.Ldarg_0)
            gen.Emit(OpCodes.Ldarg_1)
            gen.Emit(OpCodes.Ldc_I4, index)
            gen.EmitCall(OpCodes.Call, commandBaseType.GetMethod("SetBoolean", BindingFlags.Instance Or BindingFlags.NonPublic, _
                                                             Nothing, New Type() {GetType(Boolean), GetType(Integer)}, Nothing), Nothing)
            gen.Emit(OpCodes.Ret)
        End Sub

    End Class
End Namespace
