' Stand-in for the payroll program's VELROLIXGen library, which is not to be had here: the window
' that asks the format of a CSV file.
Imports System.Drawing

Namespace VELROLIXGen

    ''' <summary>
    ''' A fixed dialog: OK maps the checked radio button to Delimeter (comma unless another is
    ''' checked), copies both check boxes to IncHdrs and EncInQuotes, sets IsOK and closes; Cancel
    ''' or Escape clears IsOK and closes, leaving the earlier values.
    ''' </summary>
    Public Class CSVProps
        Inherits Form

        ''' <summary>The user settings file; the caller sets it.</summary>
        Public USF As String
        Public IsOK As Boolean
        Public Delimeter As String = ","
        Public IncHdrs As Boolean = True
        Public EncInQuotes As Boolean = True

        Friend rbComma As New RadioButton With {.Name = "rbComma", .Text = "Comma", .Checked = True, .Location = New Point(15, 20)}
        Friend rbSemicolon As New RadioButton With {.Name = "rbSemicolon", .Text = "Semicolon", .Location = New Point(140, 20)}
        Friend rbTab As New RadioButton With {.Name = "rbTab", .Text = "Tab", .Location = New Point(15, 45)}
        Friend rbPipe As New RadioButton With {.Name = "rbPipe", .Text = "Pipe", .Location = New Point(140, 45)}
        Friend chkIncHdrs As New CheckBox With {.Name = "chkIncHdrs", .Text = "First line holds column headers", .Checked = True, .Location = New Point(10, 95), .Width = 260}
        Friend chkEncInQuotes As New CheckBox With {.Name = "chkEncInQuotes", .Text = "Fields are enclosed in quotes", .Checked = True, .Location = New Point(10, 120), .Width = 260}
        Friend WithEvents btnOK As New Button With {.Name = "btnOK", .Text = "OK", .Location = New Point(110, 155)}
        Friend WithEvents btnCancel As New Button With {.Name = "btnCancel", .Text = "Cancel", .Location = New Point(195, 155)}

        Public Sub New()
            Text = "   CSV File Format"
            FormBorderStyle = FormBorderStyle.FixedDialog
            MaximizeBox = False
            MinimizeBox = False
            StartPosition = FormStartPosition.CenterParent
            ClientSize = New Size(285, 190)
            Dim grpDelimiter As New GroupBox With {.Text = "Delimiter", .Location = New Point(10, 10), .Size = New Size(265, 75)}
            grpDelimiter.Controls.AddRange({rbComma, rbSemicolon, rbTab, rbPipe})
            Controls.AddRange({grpDelimiter, chkIncHdrs, chkEncInQuotes, btnOK, btnCancel})
            AcceptButton = btnOK
            CancelButton = btnCancel
        End Sub

        Private Sub btnOK_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOK.Click
            If rbSemicolon.Checked Then
                Delimeter = ";"
            ElseIf rbTab.Checked Then
                Delimeter = vbTab
            ElseIf rbPipe.Checked Then
                Delimeter = "|"
            Else
                Delimeter = ","
            End If
            IncHdrs = chkIncHdrs.Checked
            EncInQuotes = chkEncInQuotes.Checked
            IsOK = True
            Close()
        End Sub

        Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
            IsOK = False
            Close()
        End Sub

    End Class

End Namespace
