Imports System.Drawing

''' <summary>
''' Asks which sheet of a workbook to read. OK sets SheetIndex to the selected sheet's Index (0
''' when none is selected); Cancel leaves it 0.
''' </summary>
Public Class SelectWorkSheet
    Inherits Form

    ''' <summary>
    ''' 0 stands for no sheet, because each ListBoxItem's Index starts at 1. The caller reads this
    ''' after ShowDialog.
    ''' </summary>
    Public SheetIndex As Integer = 0
    ''' <summary>
    ''' This form never fills the list. Any item put in it must be a ListBoxItem, or the cast in
    ''' btnOK_Click throws.
    ''' </summary>
    Friend ListBox1 As New ListBox With {.Name = "ListBox1", .Location = New Point(10, 10), .Size = New Size(260, 200)}
    Friend WithEvents btnOK As New Button With {.Name = "btnOK", .Text = "OK", .Location = New Point(110, 220)}
    Friend WithEvents btnCancel As New Button With {.Name = "btnCancel", .Text = "Cancel", .Location = New Point(195, 220)}

    Public Sub New()
        Text = "   Select Worksheet"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(280, 255)
        Controls.AddRange({ListBox1, btnOK, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        ' With nothing selected, SheetIndex keeps its earlier value (0 on a new form) and the
        ' result is still OK.
        If ListBox1.SelectedItem IsNot Nothing Then SheetIndex = CType(ListBox1.SelectedItem, ListBoxItem).Index
        DialogResult = DialogResult.OK
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        ' The reset makes Cancel report no sheet even after an earlier OK on the same form.
        SheetIndex = 0
        DialogResult = DialogResult.Cancel
    End Sub

End Class
