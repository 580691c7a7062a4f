''' <summary>
''' Covers loading product files and the id list through the shared manager, and choosing a product
''' by name and version or by id. It also checks what the manager builds for the chosen product (its
''' commands, set names, labels and input controls) and the errors raised for unknown or broken
''' choices.
''' </summary>
Public Class ProductManagerTests
    <Fact>
    Public Sub LoadFromDirectory_ListsEveryVersionOfEachProductFile()
        ' One product file can give several entries, so SB-200 appears once for each of its
        ' version ranges.
        Dim names() As String = Manager().LoadedProducts().Select(Function(p) p.VersionName).ToArray()

        Assert.Contains("SB-200 v1.0 to 1.9", names)
        Assert.Contains("SB-200 from v2.0", names)
        Assert.Contains("SB-100", names)
    End Sub

    <Fact>
    Public Sub LoadProduct_RejectsAFileWithoutCommands()
        ' This file has no command sections. The load must throw and must leave no product named
        ' Broken registered.
        Dim fileName As String = Path.Combine(Path.GetTempPath(), "Broken.pcl")
        File.WriteAllText(fileName, "<instructions>none</instructions>")

        Assert.Throws(Of FileFormatException)(Function() Manager().LoadProduct(fileName))
        Assert.False(Manager().IsProductLoaded("Broken"))
    End Sub

    <Fact>
    Public Sub SelectProduct_ByNameAndVersion_BuildsTheCommandsAndControls()
        ' Version 1.5 falls inside the 1.0 to 1.9 range, and Version reports that range's start,
        ' 1.0.
        Dim product As Product = SelectProduct("SB-200", 1, 5)
        Dim pm As ProductManager = ProductManager.Instance

        Assert.Equal("SB-200", product.BaseName)
        Assert.Equal("SB-200 v1.0 to 1.9", product.Name)
        Assert.Equal(New Version(1, 0), product.Version)
        Assert.Equal(2, product.NumberOfParameterSets)
        ' Two parameter sets give two Channel commands, one per set, ahead of the single Unit
        ' command.
        Assert.Equal({"Channel", "Channel", "Unit"}, product.Select(Function(c) c.GetType().Name))
        Assert.Equal("Channel", pm.ParameterSetName)
        Assert.Equal({"Channel A", "Channel B"}, pm.SetNames)
        Assert.Equal("Box Settings", pm.SecondaryName)
        Assert.Equal({"Gain (dB)", "Mode", "Options", "Enabled", "Label"}, pm.PrimaryLabels.Select(Function(l) l.Text))
        Assert.Equal({GetType(ValidatorTextBox), GetType(ComboBox), GetType(CheckedListBox), GetType(CheckBox), GetType(ValidatorTextBox)},
                     pm.PrimaryInputControls.Select(Function(c) c.GetType()))
        Assert.Equal({"Off", "Low", "High"}, DirectCast(pm.PrimaryInputControls(1), ComboBox).Items.Cast(Of String)())
        Assert.Equal({"Address", "Owner", "Code", "Key", "Note"}, pm.SecondaryLabels.Select(Function(l) l.Text))
        Assert.Equal({2, 6, 4, 4, 10}, pm.SecondaryInputControls.Select(Function(c) DirectCast(c, TextBox).MaxLength))
    End Sub

    <Fact>
    Public Sub SelectProduct_ById_UsesTheIdListAndDefaultSetNames()
        ' Id 2 is resolved through Products.pil. SB-100 names no parameter sets, so the defaults
        ' apply, and it has no secondary group, which leaves SecondaryInputControls as Nothing.
        Manager().SelectProduct(CByte(2), New Version(3, 0))
        Dim pm As ProductManager = ProductManager.Instance

        Assert.Equal("SB-100", pm.CurrentProduct.Name)
        Assert.Equal("Default Parameter Set:", pm.ParameterSetName)
        Assert.Equal({"0"}, pm.SetNames)
        Assert.Equal({"Volume (%)", "Muted"}, pm.PrimaryLabels.Select(Function(l) l.Text))
        Assert.Null(pm.SecondaryInputControls)
    End Sub

    <Fact>
    Public Sub SelectProduct_Again_WithACodeTypeThatDoesNotResolve_ReusesTheBuiltCommand()
        LoadLevelProduct("Coded", "code = Missing.LevelCommand, Missing", "data = { name: Level, type: Byte; }")

        Dim built As Type = SelectProduct("Coded", 1, 0).First().GetType()

        Assert.Same(built, SelectProduct("Coded", 1, 0).First().GetType())
    End Sub

    <Fact>
    Public Sub SelectProduct_RejectsAnUnknownNameVersionOrId()
        Dim pm As ProductManager = Manager()

        Assert.Equal("A product must be loaded first", Assert.Throws(Of ArgumentException)(Sub() pm.SelectProduct("SB-999", New Version(1, 0))).Message)
        Assert.Equal("A product must be loaded first", Assert.Throws(Of ArgumentException)(Sub() pm.SelectProduct(CByte(9), New Version(1, 0))).Message)
        ' Version 0.9 lies before every SB-200 range, and the manager reports it with this
        ' message.
        Assert.Equal("A Firmware Version command must be defined in the product file.",
                     Assert.Throws(Of ArgumentException)(Sub() pm.SelectProduct("SB-200", New Version(0, 9))).Message)
    End Sub
End Class
