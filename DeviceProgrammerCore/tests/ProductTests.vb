Imports System.ComponentModel
Imports DeviceProgrammer.Core.Definitions

''' <summary>
''' Tests how a Product moves values between the manager's input controls and its commands for each
''' parameter set, how it validates typed values, and how it saves and loads them, alone or with
''' other products in one file. EnterValues fills the SB-200 form with one fixed set of values. Cmd
''' returns a command as Object so that its generated properties can be reached through late
''' binding. DataOf copies the bytes so they can be compared before and after a save.
''' </summary>
Public Class ProductTests
    Private ReadOnly pm As ProductManager = Manager()

    ''' <summary>
    ''' Fills the SB-200 controls with one set of values and moves them into the given set.
    ''' </summary>
    Private Sub EnterValues(ByVal product As Product, ByVal paramSet As Integer)
        Dim primary() As Control = pm.PrimaryInputControls
        primary(0).Text = "2.5"
        DirectCast(primary(1), ComboBox).SelectedItem = "High"
        DirectCast(primary(2), CheckedListBox).SetItemChecked(0, True)
        DirectCast(primary(2), CheckedListBox).SetItemChecked(2, True)
        DirectCast(primary(3), CheckBox).Checked = True
        primary(4).Text = "Left1"
        product.UpdateCommands(primary, paramSet)
        ' These values fill the five box-settings fields in order: Address, Owner, Code, Key and
        ' Note.
        Dim values() As String = {"1f", "Smith", "42", "BEEF", "Hi there"}
        For i As Integer = 0 To values.Length - 1
            pm.SecondaryInputControls(i).Text = values(i)
        Next
        product.UpdateCommands(pm.SecondaryInputControls, paramSet)
    End Sub

    ''' <summary>
    ''' The command at the given place of the product, late bound so that its generated properties
    ''' can be read and set.
    ''' </summary>
    Private Shared Function Cmd(ByVal product As Product, ByVal index As Integer) As Object
        Return product.ElementAt(index)
    End Function

    <Fact>
    Public Sub Values_MoveBetweenControlsAndTheCommandsOfEachParameterSet()
        Dim product As Product = SelectProduct("SB-200", 1, 0)
        EnterValues(product, 1)
        Dim commands() As Command = product.ToArray()

        ' These are the bytes for set B: 1 is the set index, 25 is a gain of 2.5 in tenths, 2 is
        ' High as the third mode item, 5 is options 0 and 2 as bits 101, and 1 is Enabled.
        Assert.Equal(New Byte() {1, 25, 2, 5, 1}, commands(1).Data.Take(5))
        Assert.Equal("Left1", Cmd(product, 1).Label)
        Assert.Equal("0042", Cmd(product, 2).Code)
        ' Set A's data still starts with its own set index, 0.
        Assert.Equal(0, commands(0).Data(0))

        Dim primary() As Control = pm.PrimaryInputControls
        product.UpdateControls(primary, 0)
        ' Set A was never written, so it shows its starting values; a gain of 0.5 is the lowest
        ' allowed.
        Assert.Equal({"0.5", "Off", "False", ""}, {primary(0).Text, primary(1).Text, DirectCast(primary(3), CheckBox).Checked.ToString(), primary(4).Text})
        product.UpdateControls(primary, 1)
        Assert.Equal({"2.5", "High", "True", "Left1"}, {primary(0).Text, primary(1).Text, DirectCast(primary(3), CheckBox).Checked.ToString(), primary(4).Text})
        Assert.Equal({0, 2}, DirectCast(primary(2), CheckedListBox).CheckedIndices.Cast(Of Integer)())
        For Each ctl As Control In pm.SecondaryInputControls
            ctl.Text = ""
        Next
        ' These are updated without a set index. The address 1f comes back as 1F, and the code 42
        ' comes back padded to its four-character MaxLength as 0042.
        product.UpdateControls(pm.SecondaryInputControls)
        Assert.Equal({"1F", "Smith", "0042", "BEEF", "Hi there"}, pm.SecondaryInputControls.Select(Function(c) c.Text))
    End Sub

    <Fact>
    Public Sub ByteValues_WithScaleOne_ShowTenTimesTheStoredValue()
        ' With scale 1 the control shows ten times the stored byte: a typed 300 is stored as 30,
        ' and 30 shows as 300.
        LoadLevelProduct("Scaled", "data = { name: Level, type: Byte, max: 100, scale: 1; }")
        Dim product As Product = SelectProduct("Scaled", 1, 0)
        Dim level As Control = pm.PrimaryInputControls(0)

        level.Text = "300"
        product.UpdateCommands(pm.PrimaryInputControls)
        Assert.Equal(30, Cmd(product, 0).Level)
        level.Text = ""
        product.UpdateControls(pm.PrimaryInputControls)
        Assert.Equal("300", level.Text)
    End Sub

    <Fact>
    Public Sub ValidateControl_RejectsValuesOutOfRangeOrOfTheWrongKind()
        Dim product As Product = SelectProduct("SB-200", 1, 0)
        Dim gain As Control = pm.PrimaryInputControls(0)
        Dim owner As Control = pm.SecondaryInputControls(1)
        Dim message As String = Nothing

        gain.Text = "25"
        ' Gain must lie between 0.5 and 20, so 25 fails and the message gives the range.
        Assert.False(product.ValidateControl(gain, message))
        Assert.Equal("The value must be between 0.5 and 20.", message)
        owner.Text = "Smith1"
        Assert.False(product.ValidateControl(owner, message))
        Assert.StartsWith("The string must contain only letters.", message)

        ' ValidateControl also stores a valid value in the command of CurrentParameterSet. Here
        ' 1.5 becomes 15 in set B, while set A keeps 5, its 0.5 default.
        product.CurrentParameterSet = 1
        gain.Text = "1.5"
        Assert.True(product.ValidateControl(gain, message))
        Assert.Equal(15, Cmd(product, 1).Gain)
        Assert.Equal(5, Cmd(product, 0).Gain)
    End Sub

    ''' <summary>
    ''' Exposes the protected key and validation handlers of ValidatorTextBox, so single keys and
    ''' whole texts can be tried without a form.
    ''' </summary>
    Private Class Box
        Inherits ValidatorTextBox

        Public Function Keeps(ByVal key As Char) As Boolean
            Dim e As New KeyPressEventArgs(key)
            OnKeyPress(e)
            Return Not e.Handled
        End Function

        Public Function Accepts(ByVal value As String) As Boolean
            Text = value
            Dim e As New CancelEventArgs()
            OnValidating(e)
            Return Not e.Cancel
        End Function
    End Class

    <Fact>
    Public Sub ValidatorTextBox_FiltersKeysAndChecksTheTextByParamType()
        SelectProduct("SB-100", 0, 0)
        Dim number As New Box()
        ' With no ParamType set, the box takes digits and backspace and drops letters.
        Assert.Equal({True, False, True}, {number.Keeps("7"c), number.Keeps("a"c), number.Keeps(ChrW(8))})

        ' With a DisplayScale of -1, the text 1 still takes a point, but the text 1.5 refuses a
        ' second one.
        Dim scaled As New Box() With {.DisplayScale = -1, .Text = "1"}
        Assert.True(scaled.Keeps("."c))
        scaled.Text = "1.5"
        Assert.False(scaled.Keeps("."c))

        Dim hex As New Box() With {.ParamType = ParamType.HexByte, .ErrorProvider = New ErrorProvider()}
        Assert.Equal({True, False}, {hex.Keeps("f"c), hex.Keeps("g"c)})
        ' Text with a non-hex digit is refused, and the error provider shows why. An empty text is
        ' accepted, replaced by 0, and clears that error.
        Assert.False(hex.Accepts("1g"))
        Assert.Equal("This value can only contain hex digits.", hex.ErrorProvider.GetError(hex))
        Assert.True(hex.Accepts(""))
        Assert.Equal("0", hex.Text)
        Assert.Equal("", hex.ErrorProvider.GetError(hex))
    End Sub

    <Fact>
    Public Sub SaveAndLoad_BringBackTheValuesOfEveryParameterSet()
        Dim fileName As String = Path.GetTempFileName()
        Dim product As Product = SelectProduct("SB-200", 1, 0)
        EnterValues(product, 1)
        Dim saved()() As Byte = DataOf(product)
        product.Save(fileName)
        ' The saved file starts with the product name and its version in angle brackets.
        Assert.Equal("<SB-200 v1.0>", File.ReadLines(fileName).First())

        ' Set B's gain is changed after saving, so the load has something to undo.
        pm.PrimaryInputControls(0).Text = "3"
        product.UpdateCommands(pm.PrimaryInputControls, 1)
        product.Load(fileName)

        Assert.Equal(saved, DataOf(product))
    End Sub

    <Fact>
    Public Sub Load_OfAnotherProductsFile_SelectsThatProductAndLoadsIntoIt()
        Dim fileName As String = Path.GetTempFileName()
        Dim sb100 As Product = SelectProduct("SB-100", 0, 0)
        Cmd(sb100, 0).Volume = 42
        sb100.Save(fileName)
        Dim sb200 As Product = SelectProduct("SB-200", 1, 0)

        ' Load follows the file's own product: it selects SB-100 and loads into it, which is why
        ' the result is checked on CurrentProduct rather than on sb200.
        sb200.Load(fileName)

        Assert.Equal("SB-100", pm.CurrentProduct.BaseName)
        Assert.Equal(42, Cmd(pm.CurrentProduct, 0).Volume)
    End Sub

    <Fact>
    Public Sub SaveMultiple_AndLoadMultiple_RoundTripTwoProducts()
        Dim fileName As String = Path.GetTempFileName()
        Dim sb100 As Product = SelectProduct("SB-100", 0, 0)
        Cmd(sb100, 0).Volume = 42
        Dim sb200 As Product = SelectProduct("SB-200", 1, 0)
        EnterValues(sb200, 0)
        ' The expected bytes are copied before saving, SB-100 first, which is the order in which
        ' they are written and read.
        Dim saved()() As Byte = DataOf(sb100).Concat(DataOf(sb200)).ToArray()
        Using writer As New StreamWriter(fileName)
            sb100.SaveMultiple(writer)
            sb200.SaveMultiple(writer)
            Product.SaveEndOfProducts(writer)
        End Using

        Dim fresh100 As Product = SelectProduct("SB-100", 0, 0)
        Dim fresh200 As Product = SelectProduct("SB-200", 1, 0)
        Using reader As New StreamReader(fileName)
            ' This reads up to the first product section; each LoadMultiple call then takes the
            ' next product in the order written.
            Product.ReadToNextProduct(reader)
            fresh100.LoadMultiple(reader)
            fresh200.LoadMultiple(reader)
        End Using

        Assert.Equal(saved, DataOf(fresh100).Concat(DataOf(fresh200)).ToArray())
    End Sub

    <Fact>
    Public Sub Load_OfACorruptFile_KeepsThePreviousValues()
        Dim fileName As String = Path.GetTempFileName()
        Dim product As Product = SelectProduct("SB-100", 0, 0)
        Cmd(product, 0).Volume = 42
        ' The file names the product and a set but then breaks partway through, so Load must
        ' throw.
        File.WriteAllLines(fileName, {"<SB-100 v0.0>", "{Param Set 0}", "[Command 0] 0701", "Volume = 9"})

        Assert.Throws(Of FileFormatException)(Sub() product.Load(fileName))

        ' The failed load leaves the earlier data in place, with Volume still at 42.
        Assert.Equal(New Byte() {42, 0}, product.First().Data)
    End Sub
End Class
