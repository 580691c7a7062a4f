' The product manager is one instance for the whole run, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Every test shares the ProductManager singleton, so products loaded and selections made in one
''' test carry into the next.
''' </summary>
Public Class FormTests
    <Fact>
    Public Sub InstructionsForm_ShowsTheProductsInstructions_AndRefusesAProductWithout()
        ProductManager.Instance.LoadFromDirectory(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Products"))
        ProductManager.Instance.SelectProduct("SB-100", New Version(1, 0))
        Using form As New InstructionsForm(ProductManager.Instance.CurrentProduct)
            Assert.Equal("Instructions for SB-100", form.Text)
            Assert.StartsWith("Connect the SB-100 to the serial port", form.Controls(0).Text)
        End Using

        ' This is a minimal product file with one readable byte command and no instructions.
        Dim fileName As String = Path.Combine(Path.GetTempPath(), "Plain.pcl")
        File.WriteAllText(fileName, "[Level]" & vbLf & "type = ReadWrite" & vbLf & "read = 0x30" & vbLf & "data = { name: Volume, type: Byte; }" & vbLf)
        ' LoadProduct adds "Plain", or replaces it if it is already loaded.
        ProductManager.Instance.LoadProduct(fileName)
        ProductManager.Instance.SelectProduct("Plain", New Version(1, 0))
        Dim refused As ArgumentException = Assert.Throws(Of ArgumentException)(Function() New InstructionsForm(ProductManager.Instance.CurrentProduct))
        Assert.StartsWith("There are no instructions for this product.", refused.Message)
    End Sub

    <Fact>
    Public Sub MainForm_ListsTheShippedProducts_AndShowsTheSelectedProductsControls()
        ' Show runs MainForm_Load, which loads the shipped products and selects the first list
        ' entry.
        Using main As New MainForm()
            main.Show()
            Dim products As ComboBox = DirectCast(main.Controls.Find("cboProduct", True).Single(), ComboBox)

            ' Setting SelectedItem selects the product through the form's handler. The product's
            ' Name is the version name shown in the list.
            products.SelectedItem = products.Items.Cast(Of Object)().Single(Function(p) p.ToString() = "SB-200 from v2.0")

            Assert.Equal("SB-200 from v2.0", ProductManager.Instance.CurrentProduct.Name)
            Assert.All(ProductManager.Instance.PrimaryInputControls.Concat(ProductManager.Instance.SecondaryInputControls), Sub(c) Assert.Same(main, c.FindForm()))
            ' The count is of version entries, not of products.
            Assert.Equal(3, products.Items.Count)
        End Using
    End Sub
End Class
