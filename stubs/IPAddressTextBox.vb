' Stand-in for the outside IP address text box that was compiled into NetworkCommands. It is a
' plain TextBox with only the members the network command and its updater call.
Imports System.Windows.Forms

Namespace fenranor_cs.Forms
    Public Class IPAddressTextBox
        Inherits TextBox

        Public Enum IPNotation
            IPv4Decimal
        End Enum

        Public Property Notation As IPNotation

        ''' <summary>
        ''' Returns the typed address in plain dotted form: " 192.168.001.010" gives "192.168.1.10".
        ''' </summary>
        Public Function GetPureIPAddress() As String
            Dim parts() As String = Text.Split("."c)
            For i As Integer = 0 To parts.Length - 1
                parts(i) = parts(i).Trim()
                If parts(i).Length > 1 Then parts(i) = parts(i).TrimStart("0"c).PadLeft(1, "0"c)
            Next
            Return String.Join(".", parts)
        End Function
    End Class
End Namespace
