Imports System.Globalization
Imports System.Text.RegularExpressions

''' <summary>
''' Culture settings shared by the library. Files and numbers use the invariant culture; typing
''' follows the user's culture.
''' </summary>
Friend NotInheritable Class CultureManager
    Private Sub New()

    End Sub

    Public Shared ReadOnly DefaultCulture As CultureInfo = CultureInfo.InvariantCulture
    Public Shared ReadOnly NumberFormatter As NumberFormatInfo = NumberFormatInfo.InvariantInfo
    ''' <summary>
    ''' One "id = name" line: group 1 holds the id and group 2 the name.
    ''' </summary>
    Public Shared ReadOnly EqualsExpr As New Regex("^\s*([^=]+?)\s*=\s*(.+?)\s*$")

    ''' <summary>
    ''' The decimal separator of the current culture.
    ''' </summary>
    Public Shared ReadOnly Property CurrentDecimal() As Char
        Get
            Return CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator(0)
        End Get
    End Property
End Class
