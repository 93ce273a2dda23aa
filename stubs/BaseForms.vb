' Stand-in for the windows of the payroll program's VELROLIXBase library, which is not to be had
' here: the matching of file columns to import fields, and the list of a file's bad rows.
Imports System.Drawing
Imports Microsoft.VisualBasic.Compatibility.VB6

Namespace VELROLIXBase

    ''' <summary>
    ''' Pairs import fields with the file's columns. An item of lvPairings has the field's index as
    ''' its Tag and the matched column's index in the importer's columns (or -1) as SubItems(1).Tag;
    ''' lstH lists the columns not yet matched, each with its index as item data.
    ''' </summary>
    Public Class frmColHdrs
        Inherits Form

        Public Ref As _IImport
        Public IsOK As Boolean

        Public lvPairings As New ListView With {.Name = "lvPairings", .View = View.Details, .FullRowSelect = True, .HideSelection = False, .MultiSelect = False, .Location = New Point(10, 10), .Size = New Size(340, 330)}
        Public lstH As New ListBox With {.Name = "lstH", .Location = New Point(450, 10), .Size = New Size(200, 330)}
        Friend WithEvents btnMatch As New Button With {.Name = "btnMatch", .Text = "< Match", .Location = New Point(360, 130), .Width = 80}
        Friend WithEvents btnClear As New Button With {.Name = "btnClear", .Text = "Clear >", .Location = New Point(360, 165), .Width = 80}
        Friend WithEvents btnOK As New Button With {.Name = "btnOK", .Text = "OK", .Location = New Point(490, 350)}
        Friend WithEvents btnCancel As New Button With {.Name = "btnCancel", .Text = "Cancel", .Location = New Point(575, 350)}

        Public Sub New()
            Text = "   Match Columns"
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(660, 385)
            lvPairings.Columns.Add("Field", 170)
            lvPairings.Columns.Add("Column", 165)
            Controls.AddRange({lvPairings, lstH, btnMatch, btnClear, btnOK, btnCancel})
            CancelButton = btnCancel
        End Sub

        ''' <summary>Pairs the selected field with the selected column; a column the field held
        ''' before goes back to lstH.</summary>
        Private Sub btnMatch_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnMatch.Click
            If lvPairings.SelectedItems.Count = 0 OrElse lstH.SelectedIndex < 0 Then Exit Sub
            Dim Col As Integer = lstH.SelectedIndex
            Dim Pair As ListViewItem.ListViewSubItem = lvPairings.SelectedItems(0).SubItems(1)
            Dim Name As String = lstH.Items(Col).ToString()
            Dim Index As Integer = GetItemData(lstH, Col)
            lstH.Items.RemoveAt(Col)
            Release(Pair)
            Pair.Text = Name
            Pair.Tag = CStr(Index)
        End Sub

        Private Sub btnClear_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnClear.Click
            If lvPairings.SelectedItems.Count > 0 Then Release(lvPairings.SelectedItems(0).SubItems(1))
        End Sub

        ''' <summary>Sends the pair's column back to lstH and blanks the pair.</summary>
        Private Sub Release(ByVal Pair As ListViewItem.ListViewSubItem)
            If Pair.Text <> "" Then
                lstH.Items.Add(Pair.Text)
                SetItemData(lstH, lstH.Items.Count - 1, CInt(Val(Pair.Tag)))
            End If
            Pair.Text = ""
            Pair.Tag = "-1"
        End Sub

        Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
            Ref.GetResData(lvPairings)
            IsOK = True
            Close()
        End Sub

        Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
            IsOK = False
            Close()
        End Sub

    End Class

    ''' <summary>Lists the rows that failed validation; the caller fills lvExcs and sets Text.</summary>
    Public Class frmExc
        Inherits Form

        Public lvExcs As New ListView With {.Name = "lvExcs", .View = View.Details, .FullRowSelect = True, .Location = New Point(10, 10), .Size = New Size(560, 300)}
        Friend WithEvents btnClose As New Button With {.Name = "btnClose", .Text = "Close", .Location = New Point(495, 320)}

        Public Sub New()
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(580, 355)
            lvExcs.Columns.Add("Row", 100)
            lvExcs.Columns.Add("Error", 455)
            Controls.AddRange({lvExcs, btnClose})
            CancelButton = btnClose
        End Sub

        Private Sub btnClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnClose.Click
            Close()
        End Sub

    End Class

End Namespace
