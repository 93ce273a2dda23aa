Imports System.Drawing

''' <summary>
''' Asks which open document to use. OK sets Key to the selected document's key ("" when none is
''' selected).
''' </summary>
Public Class SelectFile
    Inherits Form

    ''' <summary>
    ''' The caller reads Key after ShowDialog returns OK. Cancel leaves Key at its last value, and
    ''' an OK with nothing selected sets it to "".
    ''' </summary>
    Public Key As String = ""
    ''' <summary>
    ''' With MultiSelect off, SelectedItems holds at most one item, so btnOK_Click only needs to
    ''' look at index 0. HideSelection off keeps the chosen row highlighted while focus is on the
    ''' buttons.
    ''' </summary>
    Friend lvFiles As New ListView With {.Name = "lvFiles", .View = View.Details, .FullRowSelect = True, .HideSelection = False, .MultiSelect = False, .Location = New Point(10, 10), .Size = New Size(460, 200)}
    Friend WithEvents btnOK As New Button With {.Name = "btnOK", .Text = "OK", .Location = New Point(310, 220)}
    Friend WithEvents btnCancel As New Button With {.Name = "btnCancel", .Text = "Cancel", .Location = New Point(395, 220)}

    Public Sub New()
        Text = "   Select File"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(480, 255)
        lvFiles.Columns.Add("File", 350)
        lvFiles.Columns.Add("Status", 105)
        Controls.AddRange({lvFiles, btnOK, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
    End Sub

    ''' <summary>Lists one document with its file and status.</summary>
    Public Sub Add(ByVal fKey As String, ByVal File As String, ByVal Status As RefsCol.Ref.DocStatus)
        Dim I As ListViewItem = lvFiles.Items.Add(File)
        I.SubItems.Add(Status.ToString())
        ' The key travels in Tag, so two rows may show the same file text and still be told apart
        ' when btnOK_Click reads the key back.
        I.Tag = fKey
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
        Key = ""
        ' Setting DialogResult closes the modal form and makes ShowDialog return OK even when Key
        ' is "", so the caller has to check Key as well.
        If lvFiles.SelectedItems.Count > 0 Then Key = CStr(lvFiles.SelectedItems(0).Tag)
        DialogResult = DialogResult.OK
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
    End Sub

End Class
