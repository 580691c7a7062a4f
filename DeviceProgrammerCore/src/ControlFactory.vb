Imports System.Windows.Forms
Imports DeviceProgrammer.Core.Definitions

''' <summary>
''' Builds a label and an input control for each visible data field of a command, in field order.
''' Fields of type Other get only a label: their controls come from the command's descriptor.
''' </summary>
Friend NotInheritable Class ControlFactory
    ''' <summary>
    ''' The constructor is private because the class has only shared members.
    ''' </summary>
    Private Sub New()

    End Sub

    Public Shared Function CreateLabels(ByVal cmd As CommandDef) As Label()
        Dim labels As New List(Of Label)
        For Each dataDef As ParamDef In cmd.Data
            ' ParamSet fields get no label, but fields of type Other keep theirs, so a
            ' descriptor's controls still have captions.
            If Not dataDef.Visible OrElse dataDef.Type = ParamType.ParamSet Then Continue For

            Dim lbl As New Label()
            lbl.AutoSize = True
            lbl.Text = dataDef.Name
            ' For example, name "Volume" and units "dB" give "Volume (dB)".
            If Not String.IsNullOrEmpty(dataDef.Units) Then lbl.Text &= " (" & dataDef.Units & ")"
            labels.Add(lbl)
        Next
        Return labels.ToArray()
    End Function

    Public Shared Function CreateInputControls(ByVal cmd As CommandDef) As Control()
        Dim controls As New List(Of Control)
        For Each dataDef As ParamDef In cmd.Data
            ' Types with no Case below, such as ParamSet and Other, add no control, so this array
            ' can be shorter than the one from CreateLabels.
            If Not dataDef.Visible Then Continue For

            Select Case dataDef.Type
                Case ParamType.Byte
                    ' A byte without a value list is typed as a number, shown with the field's
                    ' display scale.
                    If dataDef.Values Is Nothing OrElse dataDef.Values.Length = 0 Then
                        Dim box As New ValidatorTextBox()
                        box.DisplayScale = dataDef.Scale
                        controls.Add(box)
                    ElseIf dataDef.IsFlags Then
                        Dim list As New CheckedListBox()
                        list.CheckOnClick = True
                        list.Items.AddRange(EnumValue.GetNames(dataDef.Values))
                        controls.Add(list)
                    Else
                        Dim combo As New ComboBox()
                        combo.DropDownStyle = ComboBoxStyle.DropDownList
                        combo.Items.AddRange(EnumValue.GetNames(dataDef.Values))
                        controls.Add(combo)
                    End If
                Case ParamType.HexByte
                    ' Two hex digits per byte.
                    controls.Add(CreateTextBox(dataDef.Type, dataDef.Length * 2))
                Case ParamType.Char, ParamType.AlphaChar, ParamType.AlphaNumChar, ParamType.NumChar, ParamType.HexChar
                    ' One character per byte of field length.
                    controls.Add(CreateTextBox(dataDef.Type, dataDef.Length))
                Case ParamType.Bool
                    controls.Add(New CheckBox())
            End Select
        Next
        Return controls.ToArray()
    End Function

    Private Shared Function CreateTextBox(ByVal type As ParamType, ByVal maxLength As Integer) As ValidatorTextBox
        Dim box As New ValidatorTextBox()
        box.ParamType = type
        ' MaxLength limits typing to the field's size.
        box.MaxLength = maxLength
        Return box
    End Function
End Class
