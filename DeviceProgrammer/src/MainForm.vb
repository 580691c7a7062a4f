Imports System.IO
Imports DeviceProgrammer.Core
Imports DeviceProgrammer.Core.Definitions
Imports DeviceProgrammer.Core.DeviceIO

''' <summary>
''' The main window: lists the products found in Products/ beside the program, shows the
''' settings of the current product and runs the device jobs on the serial port.
''' </summary>
Public Class MainForm
    Private ReadOnly manager As ProductManager = ProductManager.Instance

    ''' <summary>
    ''' The handler is attached before the product list is filled, because setting SelectedIndex at
    ''' the end of this method selects a product, and the controls are laid out only through
    ''' CurrentProductChanged.
    ''' </summary>
    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim dir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Products")
        AddHandler manager.CurrentProductChanged, AddressOf Manager_CurrentProductChanged
        Try
            ' A FileFormatException here also skips LoadProductIds, but any products loaded before
            ' the bad file are still listed below.
            manager.LoadFromDirectory(dir)
            manager.LoadProductIds(Path.Combine(dir, "Products.pil"))
        Catch ex As FileFormatException
            MessageBox.Show(Me, ex.Message, Text)
        End Try
        ' LoadedProducts gives one ProductDef per version range, so a product with two ranges
        ' shows up as two entries.
        cboProduct.Items.AddRange(manager.LoadedProducts())
        ' Selecting index 0 raises cboProduct_SelectedIndexChanged, which selects that product. If
        ' the Products directory is missing, the list stays empty and no product is selected.
        If cboProduct.Items.Count > 0 Then cboProduct.SelectedIndex = 0
    End Sub

    Private Sub MainForm_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        RemoveHandler manager.CurrentProductChanged, AddressOf Manager_CurrentProductChanged
    End Sub

#Region "Product"
    ''' <summary>
    ''' SelectProduct stores the minimum version of the matched range as the product's Version, so a
    ''' definition is current when both the base name and that minimum match.
    ''' </summary>
    Private Function IsCurrent(ByVal def As ProductDef) As Boolean
        Dim current As Product = manager.CurrentProduct
        Return current IsNot Nothing AndAlso current.BaseName = def.Name AndAlso current.Version = def.MinVersion
    End Function

    Private Sub cboProduct_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboProduct.SelectedIndexChanged
        Dim def As ProductDef = DirectCast(cboProduct.SelectedItem, ProductDef)
        ' The IsCurrent check ends the loop in which Manager_CurrentProductChanged sets
        ' SelectedItem, this handler runs again, and the same product would be selected and
        ' rebuilt.
        If def IsNot Nothing AndAlso Not IsCurrent(def) Then manager.SelectProduct(def.Name, def.MinVersion)
    End Sub

    ''' <summary>
    ''' Shows the labels and controls of the new product and selects it in the product list.
    ''' </summary>
    Private Sub Manager_CurrentProductChanged(ByVal sender As Object, ByVal e As EventArgs)
        ShowControls(pnlPrimary, manager.PrimaryLabels, manager.PrimaryInputControls)
        ShowControls(pnlSecondary, manager.SecondaryLabels, manager.SecondaryInputControls)
        grpSecondary.Text = manager.SecondaryName
        ' The secondary arrays are Nothing when the product has no multi-set command. ShowControls
        ' then leaves pnlSecondary empty, and the group is hidden.
        grpSecondary.Visible = pnlSecondary.Controls.Count > 0
        lblParamSet.Text = manager.ParameterSetName
        cboParamSet.Items.Clear()
        cboParamSet.Items.AddRange(manager.SetNames)
        cboParamSet.SelectedIndex = manager.CurrentProduct.CurrentParameterSet
        ' This keeps the list in step when the product was chosen somewhere else, for example by a
        ' device inquiry.
        For Each def As ProductDef In cboProduct.Items
            If IsCurrent(def) Then cboProduct.SelectedItem = def
        Next
        ShowValues()
    End Sub

    ''' <summary>
    ''' Lays out each label with its input control on a line of its own.
    ''' </summary>
    Private Sub ShowControls(ByVal panel As Panel, ByVal labels() As Label, ByVal inputs() As Control)
        panel.Controls.Clear()
        ' Nothing arrives for the secondary group of a product without a multi-set command.
        If inputs Is Nothing Then Return
        ' Labels and inputs are matched by position, so labels must hold at least as many entries
        ' as inputs. Rows stack downward: with inputs 20 pixels high, the tops are 3, 29 and 55.
        ' Each label sits 3 pixels lower so it lines up with the input's text.
        Dim top As Integer = 3
        For i As Integer = 0 To inputs.Length - 1
            labels(i).Location = New Point(3, top + 3)
            inputs(i).Location = New Point(110, top)
            panel.Controls.Add(labels(i))
            panel.Controls.Add(inputs(i))
            top += inputs(i).Height + 6
            Dim box As ValidatorTextBox = TryCast(inputs(i), ValidatorTextBox)
            ' Validation errors then show through this form's errorProvider.
            If box IsNot Nothing Then box.ErrorProvider = errorProvider
        Next
    End Sub

    Private Function InputControls() As Control()
        ' The order is primary controls, then secondary. This needs a selected product, because
        ' PrimaryInputControls is Nothing before the first selection.
        Dim all As New List(Of Control)(manager.PrimaryInputControls)
        If manager.SecondaryInputControls IsNot Nothing Then all.AddRange(manager.SecondaryInputControls)
        Return all.ToArray()
    End Function

    Private Sub ShowValues()
        manager.CurrentProduct.UpdateControls(InputControls(), manager.CurrentProduct.CurrentParameterSet)
    End Sub

    ''' <summary>
    ''' Moves the values shown into the commands of the current parameter set.
    ''' </summary>
    Private Function StoreValues() As Boolean
        Try
            manager.CurrentProduct.UpdateCommands(InputControls(), manager.CurrentProduct.CurrentParameterSet)
            Return True
        Catch ex As Exception
            ' An exception thrown inside a property setter reached through reflection comes
            ' wrapped, so the inner message is the useful one when there is one.
            MessageBox.Show(Me, If(ex.InnerException, ex).Message, Text)
            Return False
        End Try
    End Function

    Private Sub cboParamSet_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cboParamSet.SelectedIndexChanged
        Dim current As Product = manager.CurrentProduct
        If cboParamSet.SelectedIndex < 0 OrElse cboParamSet.SelectedIndex = current.CurrentParameterSet Then Return
        ' The values shown belong to the set being left, so they are stored before the switch. If
        ' storing fails, the switch is undone.
        If StoreValues() Then
            current.CurrentParameterSet = cboParamSet.SelectedIndex
            ShowValues()
        Else
            cboParamSet.SelectedIndex = current.CurrentParameterSet
        End If
    End Sub
#End Region

#Region "Device"
    Private Sub btnFind_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnFind.Click
        programmer.Port = txtPort.Text
        lblStatus.Text = "Looking for a device on " & txtPort.Text & "..."
        ' Refresh paints the status text now, before FindDevice is called.
        statusStrip.Refresh()
        Try
            ' The outcome is shown in programmer_InquiryCompleted.
            programmer.FindDevice()
        Catch ex As ArgumentException
            MessageBox.Show(Me, ex.Message, Text)
        End Try
    End Sub

    ''' <summary>
    ''' Says what was found and selects the product and version the unit reports.
    ''' </summary>
    Private Sub programmer_InquiryCompleted(ByVal sender As Object, ByVal e As InquiryCompletedEventArgs) Handles programmer.InquiryCompleted
        If e.Error IsNot Nothing Then
            lblStatus.Text = "No device found: " & e.Error.Message
            Return
        End If
        ' For example, major 2 and minor 1 give "2.1" in the status text.
        Dim version As New Version(e.DeviceInfo.MajorVersion, e.DeviceInfo.MinorVersion)
        ' GetNameFromId returns Nothing for an id that is not listed, and String.Format shows that
        ' as an empty name.
        lblStatus.Text = String.Format("Found device {0}: {1} v{2}", e.DeviceInfo.DeviceId.Trim(), manager.GetNameFromId(e.DeviceInfo.ProductId), version)
        If Not manager.IsLastProductSelected() Then
            Try
                ' This throws ArgumentException when the id is not listed or no loaded range holds
                ' the version.
                manager.SelectProduct(e.DeviceInfo.ProductId, version)
            Catch ex As ArgumentException
                MessageBox.Show(Me, ex.Message, Text)
            End Try
        End If
    End Sub

    Private Sub btnRead_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRead.Click
        Program(True)
    End Sub

    Private Sub btnWrite_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnWrite.Click
        ' Write sends the shown values, so they are stored first. A failed store cancels the
        ' write. Read needs no store.
        If StoreValues() Then Program(False)
    End Sub

    Private Sub Program(ByVal read As Boolean)
        Try
            ' The port is taken from the text box on every job, so edits apply without pressing
            ' Find.
            programmer.Port = txtPort.Text
            If read Then
                programmer.ReadDeviceSettings(manager.CurrentProduct)
            Else
                programmer.WriteDeviceSettings(manager.CurrentProduct)
            End If
        Catch ex As InvalidOperationException
            MessageBox.Show(Me, ex.Message, Text)
        End Try
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        programmer.CancelOperation()
    End Sub

    Private Sub programmer_ProgrammingProgressChanged(ByVal sender As Object, ByVal e As ProgrammingProgressChangedEventArgs) Handles programmer.ProgrammingProgressChanged
        lblStatus.Text = e.Message
        ' ProgressBar.Value throws when the percentage is outside the bar's Minimum to Maximum
        ' range.
        prgStatus.Value = e.ProgressPercentage
    End Sub

    Private Sub programmer_ProgrammingCompleted(ByVal sender As Object, ByVal e As ProgrammingCompletedEventArgs) Handles programmer.ProgrammingCompleted
        prgStatus.Value = 0
        ' Cancellation is checked before the error. Only a successful read refreshes the controls
        ' from the commands.
        If e.Cancelled Then
            lblStatus.Text = "Cancelled."
        ElseIf e.Error IsNot Nothing Then
            lblStatus.Text = "Failed: " & e.Error.Message
            MessageBox.Show(Me, e.Error.Message, Text)
        ElseIf e.WasRead Then
            ShowValues()
            lblStatus.Text = "Settings read."
        Else
            lblStatus.Text = "Settings written."
        End If
    End Sub
#End Region

#Region "Files"
    Private Sub btnOpen_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOpen.Click
        Using dlg As New OpenFileDialog()
            dlg.Filter = "Settings files (*.pcf)|*.pcf"
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                ' A file of another product selects that product before it loads.
                manager.CurrentProduct.Load(dlg.FileName)
            Catch ex As Exception
                MessageBox.Show(Me, ex.Message, Text)
            End Try
        End Using
        ' After a failed load this still redraws the controls from the commands. A cancelled
        ' dialog returns before reaching here.
        ShowValues()
    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSave.Click
        ' The file is written from the commands, so the values shown are stored first.
        If Not StoreValues() Then Return
        Using dlg As New SaveFileDialog()
            dlg.Filter = "Settings files (*.pcf)|*.pcf"
            dlg.DefaultExt = Product.FileExtension
            If dlg.ShowDialog(Me) = DialogResult.OK Then manager.CurrentProduct.Save(dlg.FileName)
        End Using
    End Sub

    Private Sub btnInstructions_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnInstructions.Click
        Try
            Using frm As New InstructionsForm(manager.CurrentProduct)
                frm.ShowDialog(Me)
            End Using
        Catch ex As ArgumentException
            ' The InstructionsForm constructor throws ArgumentException when the product has none,
            ' and a fixed resource message is shown in place of the exception's text.
            MessageBox.Show(Me, My.Resources.NoInstructionsMessage, Text)
        End Try
    End Sub
#End Region
End Class
