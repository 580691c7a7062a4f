' The product manager is one instance for the whole run, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The product files shipped with the program, loaded once: the id list refuses to load twice.
''' </summary>
Public Module Shipped
    Public ReadOnly ProductsDir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Products")
    Private loaded As Boolean

    Public Function Manager() As ProductManager
        If Not loaded Then
            ProductManager.Instance.LoadFromDirectory(ProductsDir)
            ProductManager.Instance.LoadProductIds(Path.Combine(ProductsDir, "Products.pil"))
            loaded = True
        End If
        Return ProductManager.Instance
    End Function

    Public Function SelectProduct(ByVal name As String, ByVal major As Integer, ByVal minor As Integer) As Product
        Manager().SelectProduct(name, New Version(major, minor))
        Return ProductManager.Instance.CurrentProduct
    End Function
End Module
