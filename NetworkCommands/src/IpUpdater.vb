' Copies an IPv4 address between an IPAddressTextBox and a command property through reflection:
' UpdateCommand parses the box into the property, and UpdateControl shows the property as text.
Imports DeviceProgrammer.Core.Updaters
Imports NetworkCommands.fenranor_cs.Forms
Imports System.Reflection
Imports System.Net
Imports DeviceProgrammer.Core
Imports System.Windows.Forms

Public Class IpUpdater
    Inherits PropertyUpdater(Of IPAddressTextBox)
    Public Sub New(ByVal prop As PropertyInfo)
        MyBase.New(prop)
    End Sub

    Public Overrides Sub UpdateCommand(ByVal cmd As Command, ByVal ctl As System.Windows.Forms.Control)
        MyBase.CheckCommandType(cmd)
        Dim tb As IPAddressTextBox = MyBase.CheckControlType(ctl)

        ' Parse throws a FormatException on an invalid address, which leaves the property
        ' unchanged.
        Dim ip As IPAddress = IPAddress.Parse(tb.GetPureIPAddress())

        updatedProperty.SetValue(cmd, ip, Nothing)
    End Sub

    Public Overrides Sub UpdateControl(ByVal cmd As Command, ByVal ctl As System.Windows.Forms.Control)
        MyBase.CheckCommandType(cmd)
        Dim tb As IPAddressTextBox = MyBase.CheckControlType(ctl)

        tb.Text = updatedProperty.GetValue(cmd, Nothing).ToString()
    End Sub
End Class
