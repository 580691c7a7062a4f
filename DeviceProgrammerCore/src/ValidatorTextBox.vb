Imports System.ComponentModel
Imports System.Windows.Forms
Imports DeviceProgrammer.Core.Definitions

''' <summary>
''' Extends TextBox to filter keystrokes and check the finished text according to the ParamType
''' setting, reporting failures through an optional ErrorProvider. Changing ParamType or
''' DisplayScale calls UpdateValidationHandlers, which picks a key filter, a whole-text validator
''' and a message and stores them in the delegate fields. OnKeyPress and OnValidating then call
''' those delegates. During validation the type check runs first, then the current product's
''' ValidateControl, and the outcome is written to ErrorText, whose setter pushes it to the
''' provider. ReleaseOnError lets focus leave even when the text is rejected.
''' </summary>
Public Class ValidatorTextBox
    Inherits System.Windows.Forms.TextBox

    Private Delegate Sub KeyPressRoutine(ByVal e As KeyPressEventArgs)
    ''' <summary>
    ''' Per-keystroke filter chosen by UpdateValidationHandlers; it sets Handled to True to drop a
    ''' character, and when Nothing every key is accepted.
    ''' </summary>
    Private keyPressHandler As KeyPressRoutine

    Private Delegate Sub CancelCheckRoutine(ByVal e As CancelEventArgs)
    ''' <summary>
    ''' Whole-text check run on Validating and after a type change; it sets Cancel to reject the
    ''' text. When Nothing, only the product check can reject.
    ''' </summary>
    Private validateHandler As CancelCheckRoutine
    ''' <summary>
    ''' Message copied into ErrorText whenever the type check cancels; ValidateNumString can replace
    ''' it with a conversion message.
    ''' </summary>
    Private errorMessage As String

    Public Sub New()
        ' Sets the handlers of the default ParamType, which the setter never sees change.
        UpdateValidationHandlers()
    End Sub

    Private _paramType As ParamType
    ''' <summary>
    ''' Setting a different value rebuilds the handlers and re-checks any existing text before
    ''' ParamTypeChanged is raised.
    ''' </summary>
    Public Property ParamType() As ParamType
        Get
            Return _paramType
        End Get
        Set(ByVal value As ParamType)
            If value = _paramType Then Exit Property
            _paramType = value
            OnParamTypeChanged()
        End Set
    End Property

    Protected Overridable Sub OnParamTypeChanged()
        UpdateValidationHandlers()
        RaiseEvent ParamTypeChanged(Me, New EventArgs())
    End Sub
    Public Event ParamTypeChanged As EventHandler

    Private _displayScale As Integer
    ''' <summary>
    ''' Only consulted for ParamType.Byte: a negative scale selects the decimal routines that allow
    ''' one separator, while zero or more selects the digit routines.
    ''' </summary>
    Public Property DisplayScale() As Integer
        Get
            Return _displayScale
        End Get
        Set(ByVal value As Integer)
            If value = _displayScale Then Exit Property
            _displayScale = value
            OnDisplayScaleChanged()
        End Set
    End Property

    Protected Overridable Sub OnDisplayScaleChanged()
        UpdateValidationHandlers()
        RaiseEvent DisplayScaleChanged(Me, New EventArgs())
    End Sub
    Public Event DisplayScaleChanged As EventHandler

    Private _min As Integer
    Public Property Minimum() As Integer
        Get
            Return _min
        End Get
        Set(ByVal value As Integer)
            If value = _min Then Exit Property
            _min = value
        End Set
    End Property

    Private _max As Integer
    Public Property Maximum() As Integer
        Get
            Return _max
        End Get
        Set(ByVal value As Integer)
            If value = _max Then Exit Property
            _max = value
        End Set
    End Property

    ''' <summary>
    ''' Maps the parameter type to its key filter, validator and message; Bool, ParamSet and Other
    ''' have no Case, so for them the previous handlers and message stay in place.
    ''' </summary>
    Private Sub UpdateValidationHandlers()
        Select Case _paramType
            Case ParamType.AlphaChar
                keyPressHandler = New KeyPressRoutine(AddressOf CheckAlphaChar)
                validateHandler = New CancelCheckRoutine(AddressOf ValidateAlphaCharString)
                errorMessage = "This value can only contain letters."
            Case ParamType.AlphaNumChar
                keyPressHandler = New KeyPressRoutine(AddressOf CheckAlphaNumChar)
                validateHandler = New CancelCheckRoutine(AddressOf ValidateAlphaNumString)
                errorMessage = "This value can only contain letters and digits."
            Case ParamType.Byte
                ' Example: with DisplayScale -1 a Byte box accepts "2.5", while with DisplayScale
                ' 0 it uses the same digit routines as NumChar.
                If DisplayScale < 0 Then
                    keyPressHandler = New KeyPressRoutine(AddressOf CheckNumDecChar)
                    validateHandler = New CancelCheckRoutine(AddressOf ValidateNumDecString)
                    errorMessage = "This value must be a non-negative number."
                Else
                    keyPressHandler = New KeyPressRoutine(AddressOf CheckNumChar)
                    validateHandler = New CancelCheckRoutine(AddressOf ValidateNumString)
                    errorMessage = "This value must be a non-negative integer."
                End If
            Case ParamType.HexByte
                keyPressHandler = New KeyPressRoutine(AddressOf CheckHexChar)
                validateHandler = New CancelCheckRoutine(AddressOf ValidateHexString)
                errorMessage = "This value can only contain hex digits."
            Case ParamType.NumChar
                keyPressHandler = New KeyPressRoutine(AddressOf CheckNumChar)
                validateHandler = New CancelCheckRoutine(AddressOf ValidateNumString)
                errorMessage = "This value can only contain digits."
            Case ParamType.HexChar
                keyPressHandler = New KeyPressRoutine(AddressOf CheckHexChar)
                validateHandler = New CancelCheckRoutine(AddressOf ValidateHexString)
                errorMessage = "This value can only contain hex digits."
            Case ParamType.Char
                ' Char accepts any input, so all three are cleared and the type check can never
                ' cancel.
                keyPressHandler = Nothing
                validateHandler = Nothing
                errorMessage = String.Empty
        End Select

        'validate the text when the type changes
        If TextLength > 0 Then
            ' A throwaway CancelEventArgs lets the validator run outside a Validating event; its
            ' Cancel flag only sets or clears ErrorText and never blocks focus. Empty text is
            ' skipped, so the validators' empty-to-"0" step is not reached here.
            Dim tempArgs As CancelEventArgs = New CancelEventArgs()
            If validateHandler IsNot Nothing Then validateHandler(tempArgs)
            If tempArgs.Cancel Then
                'cancel requested: set error text
                ErrorText = errorMessage
            Else
                'no cancel requested: clear error text if set
                If Not String.IsNullOrEmpty(ErrorText) Then ErrorText = String.Empty
            End If
        End If
    End Sub

    Private _errorText As String
    Public Property ErrorText() As String
        Get
            Return _errorText
        End Get
        Set(ByVal value As String)
            ' VB string equality treats Nothing and an empty string as equal, so clearing an error
            ' that was never set raises no event.
            If value = _errorText Then Exit Property
            _errorText = value
            OnErrorTextChanged()
        End Set
    End Property

    Protected Overridable Sub OnErrorTextChanged()
        UpdateErrorProviderText()
        RaiseEvent ErrorTextChanged(Me, New EventArgs())
    End Sub
    Public Event ErrorTextChanged As EventHandler

    Private _eProv As ErrorProvider
    Public Property ErrorProvider() As ErrorProvider
        Get
            Return _eProv
        End Get
        Set(ByVal value As ErrorProvider)
            ' Clears this box's mark on the old provider first so it stops showing the error after
            ' the swap; the new provider then receives the current ErrorText.
            If _eProv IsNot Nothing Then _eProv.SetError(Me, String.Empty)
            _eProv = value
            OnErrorProviderChanged()
        End Set
    End Property

    Protected Overridable Sub OnErrorProviderChanged()
        UpdateErrorProviderText()
        RaiseEvent ErrorProviderChanged(Me, New EventArgs())
    End Sub
    Public Event ErrorProviderChanged As EventHandler

    Private _releaseOnError As Boolean
    ''' <summary>
    ''' When True, a rejected value still gets its ErrorText, but Cancel is reset at the end of
    ''' OnValidating so focus can leave the box.
    ''' </summary>
    Public Property ReleaseOnError() As Boolean
        Get
            Return _releaseOnError
        End Get
        Set(ByVal value As Boolean)
            If value = _releaseOnError Then Exit Property
            _releaseOnError = value
        End Set
    End Property

    Private Sub UpdateErrorProviderText()
        If ErrorProvider IsNot Nothing Then
            ErrorProvider.SetError(Me, ErrorText)
        End If
    End Sub

    Protected Overrides Sub OnKeyPress(ByVal e As System.Windows.Forms.KeyPressEventArgs)
        If keyPressHandler IsNot Nothing Then keyPressHandler(e)
        ' Backspace is re-allowed after the filter, because every filter here rejects control
        ' characters and the user must still be able to delete.
        If e.KeyChar = ControlChars.Back Then e.Handled = False
        MyBase.OnKeyPress(e)
    End Sub

    ''' <summary>
    ''' Order matters: the type check sets ErrorText, a failing product check then overwrites it,
    ''' the base call raises Validating so subscribers can still cancel, and only after that can
    ''' ReleaseOnError clear Cancel.
    ''' </summary>
    Protected Overrides Sub OnValidating(ByVal e As System.ComponentModel.CancelEventArgs)
        If validateHandler IsNot Nothing Then validateHandler(e)
        If e.Cancel Then
            'cancel requested: set error text
            ErrorText = errorMessage
        Else
            'no cancel requested: clear error text if set
            If Not String.IsNullOrEmpty(ErrorText) Then ErrorText = String.Empty
        End If

        Dim msg As String = Nothing
        ' The product check runs even when the type check has already failed, and its message
        ' replaces the type message.
        If Not ProductManager.Instance.CurrentProduct.ValidateControl(Me, msg) Then
            e.Cancel = True
            ErrorText = msg
        End If
        MyBase.OnValidating(e)
        If ReleaseOnError Then
            e.Cancel = False
        End If
    End Sub

    Private Shared Sub CheckAlphaChar(ByVal e As KeyPressEventArgs)
        e.Handled = Not Char.IsLetter(e.KeyChar)
    End Sub

    ''' <summary>
    ''' Any non-letter cancels; empty text passes because the loop never runs.
    ''' </summary>
    Private Sub ValidateAlphaCharString(ByVal e As CancelEventArgs)
        Dim vstr As String = Me.Text
        For index As Integer = 0 To vstr.Length - 1
            If Not Char.IsLetter(vstr(index)) Then
                e.Cancel = True
                Exit For
            End If
        Next
    End Sub

    Private Shared Sub CheckAlphaNumChar(ByVal e As KeyPressEventArgs)
        e.Handled = Not Char.IsLetterOrDigit(e.KeyChar)
    End Sub

    Private Sub ValidateAlphaNumString(ByVal e As CancelEventArgs)
        Dim vstr As String = Me.Text
        For index As Integer = 0 To vstr.Length - 1
            If Not Char.IsLetterOrDigit(vstr(index)) Then
                e.Cancel = True
                Exit For
            End If
        Next
    End Sub

    Private Shared Sub CheckNumChar(ByVal e As KeyPressEventArgs)
        ' NumChar and Byte share this filter, which accepts digits and the decimal separator any
        ' number of times; repeated separators are caught later by the parse in ValidateNumString.
        e.Handled = Not Char.IsDigit(e.KeyChar) AndAlso e.KeyChar <> CultureManager.CurrentDecimal
    End Sub

    Private Sub ValidateNumString(ByVal e As CancelEventArgs)
        ' Empty text is replaced with "0" before checking, so an empty box validates as zero and
        ' its displayed text changes.
        If String.IsNullOrEmpty(Me.Text) Then Me.Text = "0"
        Dim vstr As String = Me.Text
        For index As Integer = 0 To vstr.Length - 1
            If Not Char.IsDigit(vstr(index)) AndAlso vstr(index) <> CultureManager.CurrentDecimal Then
                e.Cancel = True
                Exit For
            End If
        Next

        'check if the value pieced together is a valid float
        Dim fval As Single
        ' With "." as separator, the character loop accepts "1.2.3", but TryParse under the
        ' current culture rejects it and swaps in the conversion message.
        If Not Single.TryParse(Text, fval) Then
            e.Cancel = True
            errorMessage = "Input cannot be converted to a number."
        End If
    End Sub

    Private Sub CheckNumDecChar(ByVal e As KeyPressEventArgs)
        ' Example with "." as separator: in "1.5", typing 7 is allowed and typing . is dropped
        ' because the text already holds one.
        e.Handled = Not Char.IsDigit(e.KeyChar) AndAlso (e.KeyChar <> CultureManager.CurrentDecimal OrElse Me.Text.Contains(CultureManager.CurrentDecimal))
    End Sub

    Private Sub ValidateNumDecString(ByVal e As CancelEventArgs)
        If String.IsNullOrEmpty(Me.Text) Then Me.Text = "0"
        Dim pointRead As Boolean
        Dim vstr As String = Me.Text
        For index As Integer = 0 To vstr.Length - 1
            If Not Char.IsDigit(vstr(index)) Then
                If vstr(index) = CultureManager.CurrentDecimal Then
                    ' pointRead records the first separator, so "3.14" passes while "3.1.4"
                    ' cancels on the second point.
                    If pointRead Then
                        e.Cancel = True
                        Exit For
                    End If
                    pointRead = True
                Else
                    e.Cancel = True
                    Exit For
                End If
            End If
        Next
    End Sub

    Private Shared Function IsHexChar(ByVal value As Char) As Boolean
        ' Digits are tested with Char.IsDigit, which accepts any Unicode decimal digit, while
        ' letters are limited to A-F in either case.
        Return Char.IsDigit(value) OrElse ("A"c <= value AndAlso value <= "F"c) OrElse ("a"c <= value AndAlso value <= "f"c)
    End Function

    Private Shared Sub CheckHexChar(ByVal e As KeyPressEventArgs)
        e.Handled = Not IsHexChar(e.KeyChar)
    End Sub

    Private Sub ValidateHexString(ByVal e As CancelEventArgs)
        ' As in the numeric validators, empty text becomes "0"; any character outside the hex set
        ' cancels.
        If String.IsNullOrEmpty(Me.Text) Then Me.Text = "0"
        Dim vstr As String = Me.Text
        For index As Integer = 0 To vstr.Length - 1
            If Not IsHexChar(vstr(index)) Then
                e.Cancel = True
                Exit For
            End If
        Next
    End Sub
End Class
