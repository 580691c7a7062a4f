Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

''' <summary>
''' Union type allowing for easy bitwise manipulation of a 4-byte integer.
''' Created to aid in serialization of Short and Integer types.
''' </summary>
<StructLayout(LayoutKind.Explicit)> _
Friend Structure IntUnion

    ''' <summary>
    ''' The lowest byte of the 4-byte integer representation.
    ''' </summary>
    <FieldOffset(0)> _
    Public LowByte As Byte

    ''' <summary>
    ''' The second lowest byte of the 4-byte integer representation.
    ''' </summary>
    <FieldOffset(1)> _
    Public LowMidByte As Byte

    ''' <summary>
    ''' The second highest byte of the 4-byte integer representation.
    ''' </summary>
    <FieldOffset(2)> _
    Public HighMidByte As Byte

    ''' <summary>
    ''' The highest byte of the 4-byte integer representation.
    ''' </summary>
    <FieldOffset(3)> _
    Public HighByte As Byte

    ''' <summary>
    ''' The lower two bytes of the 4-byte integer representation.
    ''' </summary>
    <FieldOffset(0)> _
    Public LowShort As UInt16

    ''' <summary>
    ''' The upper two bytes of the 4-byte integer representation.
    ''' </summary>
    <FieldOffset(2)> _
    Public HighShort As UInt16

    ''' <summary>
    ''' The unsigned 4-byte integer value.
    ''' </summary>
    <FieldOffset(0)> _
    Public Value As UInt32

    ''' <summary>
    ''' The signed 4-byte integer value.
    ''' </summary>
    <FieldOffset(0)> _
    Public IntValue As Int32

End Structure

Namespace Definitions
''' <summary>
''' Enumerates the low-level types a command may have.
''' </summary>
''' <remarks>
''' <para>Each parameter will have the type of one of the following values. Each type may be marked
''' via an attribute for identification, validation, and processing.
''' </para>
''' </remarks>
Friend Enum CommandType
    ''' <summary>
    ''' Specifies this command is a press/toggle and can neither be read nor written.
    ''' </summary>
    CommandOnly = 0
    ''' <summary>
    ''' Specifies this command can be read from, but not written to.
    ''' </summary>
    [ReadOnly] = 1
    ''' <summary>
    ''' Specifies this command can be written to, but not read from.
    ''' </summary>
    [WriteOnly] = 2
    ''' <summary>
    ''' Specifies this command can be read from and written to.
    ''' </summary>
    ReadWrite = 3
End Enum

''' <summary>
''' Enumeration describing the mapping between bytes in a serial stream and an 
''' integer command parameter.
''' </summary>
Friend Enum ByteOrder
    ''' <summary>
    ''' The most significant byte is stored earliest in a serial stream (big endian).
    ''' </summary>
    MostSignificant = 1
    ''' <summary>
    ''' The least significant byte is stored earliest in a serial stream (little endian).
    ''' </summary>
    LeastSignificant = 0

    ''' <summary>
    ''' Shorthand for <see cref="ByteOrder.LeastSignificant"/>.
    ''' </summary>
    LS = 0
    ''' <summary>
    ''' Shorthand for <see cref="ByteOrder.MostSignificant"/>.
    ''' </summary>
    MS = 1
End Enum

''' <summary>
''' Enumerates the high-level parameter types.
''' </summary>
''' <remarks>
''' Each of these types may have corresponding UI objects and validation mechanisms.
''' </remarks>
Public Enum ParamType
    ''' <summary>
    ''' Specifies this parameter is a byte.  It will be represented as a text box.
    ''' </summary>
    [Byte]
    ''' <summary>
    ''' Specifies this parameter is a byte.  It will be represented as a hex text box.
    ''' </summary>
    HexByte
    ''' <summary>
    ''' Specifies the parameter is a character.  It will be represented as a text box.
    ''' </summary>
    [Char]
    ''' <summary>
    ''' Specifies the parameter is a character.  It will be represented as a text box 
    ''' whose input is restricted to letters.
    ''' </summary>
    AlphaChar
    ''' <summary>
    ''' Specifies the parameter is a character.  It will be represented as a text box 
    ''' whose input is restricted to letters and digits.
    ''' </summary>
    AlphaNumChar
    ''' <summary>
    ''' Specifies the parameter is a character.  It will be represented as a text box 
    ''' whose input is restricted to digits.
    ''' </summary>
    NumChar
    ''' <summary>
    ''' Specifies the parameter is a character.  It will be represented as a text box 
    ''' whose input is restricted to hex digits.
    ''' </summary>
    HexChar
    ''' <summary>
    ''' Specifies the parameter is a boolean.  It will be represented as a checkbox.
    ''' </summary>
    [Bool]
    ''' <summary>
    ''' Specifies the parameter is a boolean.  It will be represented as a checkbox.
    ''' </summary>
    [Boolean] = [Bool]
    ''' <summary>
    ''' Specifies the parameter is a set of choices.  It will be represented as a drop-down list.
    ''' </summary>
    ParamSet
    ''' <summary>
    ''' Specifies the parameter is something else that any other handler will need to process.
    ''' </summary>
    Other

End Enum
End Namespace
