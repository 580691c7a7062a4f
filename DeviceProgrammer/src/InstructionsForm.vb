Imports DeviceProgrammer.My.Resources

''' <summary>
''' Displays the programming instructions to the user.
''' </summary>
Partial Public Class InstructionsForm
    ''' <summary>
    ''' Private so callers must supply a product.
    ''' </summary>
    Private Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Creates a new instance of <see cref="InstructionsForm"/> and populates
    ''' the instructions view with the instructions from <paramref name="product"/>.
    ''' </summary>
    ''' <param name="product">Information about the product to program.</param>
    Public Sub New(ByVal product As Core.Product)
        ' Runs InitializeComponent first, so txtInstructions exists before the text is assigned
        ' below.
        Me.New()

        If product Is Nothing Then Throw New ArgumentNullException("product")
        ' Only null or empty is rejected; whitespace-only instructions pass and show blank after
        ' Trim.
        If String.IsNullOrEmpty(product.Instructions) Then
            Throw New ArgumentException( _
                NoInstructionsMessage, "product")
        End If

        Text = "Instructions for " & product.Name
        txtInstructions.Text = product.Instructions.Trim()

        ' Place the cursor at the beginning of the instructions
        txtInstructions.SelectionStart = 0
        txtInstructions.SelectionLength = 0
    End Sub
End Class
