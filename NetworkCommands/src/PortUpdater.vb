' Copies a port number between a text box and a command property through reflection: UpdateCommand
' parses the text as an Integer into the property, and UpdateControl writes the property back as
' text.
Imports DeviceProgrammer.Core.Updaters
Imports System.Reflection
Imports DeviceProgrammer.Core
Imports System.Windows.Forms

Public Class PortUpdater
    Inherits PropertyUpdater(Of TextBox)

    Private Const ZeroAscii As Byte = 48

    Public Sub New(ByVal prop As PropertyInfo)
        MyBase.New(prop)
    End Sub

    Public Overrides Sub UpdateCommand(ByVal cmd As Command, ByVal ctl As System.Windows.Forms.Control)
        MyBase.CheckCommandType(cmd)
        Dim txtBox As TextBox = MyBase.CheckControlType(ctl)
        ' Integer.Parse throws on empty or non-numeric text, so the property is set only for a
        ' whole number.
        Dim port As Integer = Integer.Parse(txtBox.Text)
        updatedProperty.SetValue(cmd, port, Nothing)
    End Sub

    Public Overrides Sub UpdateControl(ByVal cmd As Command, ByVal ctl As System.Windows.Forms.Control)
        MyBase.CheckCommandType(cmd)
        Dim txtBox As TextBox = MyBase.CheckControlType(ctl)

        txtBox.Text = updatedProperty.GetValue(cmd, Nothing).ToString()
    End Sub
End Class
