''' <summary>
''' Answers the modal windows that the code under test opens, so that no test blocks: a WinForms
''' Timer ticks inside each modal loop and hands every new window to the next answer in turn; a
''' window left with no answer is closed. Each window's caption, and a message box's message, is
''' kept in order.
''' </summary>
Public Class Modal
    Private ReadOnly Seen As New List(Of String)
    Private ReadOnly Answers As Queue(Of Action(Of Form))
    Private ReadOnly Handled As New HashSet(Of Form)
    Private WithEvents Ticker As New Timer With {.Interval = 50}

    Private Sub New(ByVal fAnswers As Action(Of Form)())
        Answers = New Queue(Of Action(Of Form))(fAnswers)
    End Sub

    Public Shared Function Run(ByVal Work As Action, ByVal ParamArray Answers() As Action(Of Form)) As List(Of String)
        Dim M As New Modal(Answers)
        M.Ticker.Start()
        Try
            Work()
        Finally
            M.Ticker.Dispose()
        End Try
        Return M.Seen
    End Function

    Private Sub Ticker_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Ticker.Tick
        For Each F As Form In Application.OpenForms.Cast(Of Form).ToArray()
            If F.Visible AndAlso F.Modal AndAlso Handled.Add(F) Then
                ' Mono's message box keeps its message in the field msgbox_text.
                Dim Msg As Reflection.FieldInfo = F.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                Seen.Add(F.Text.Trim() & If(Msg Is Nothing, "", ": " & CStr(Msg.GetValue(F))))
                If Answers.Count > 0 Then Answers.Dequeue()(F) Else F.Close()
            End If
        Next
    End Sub

    ''' <summary>The control of that name on F.</summary>
    Public Shared Function Ctl(Of T As Control)(ByVal F As Form, ByVal Name As String) As T
        Return CType(F.Controls.Find(Name, True)(0), T)
    End Function

    ''' <summary>An answer that presses F's button of that name or caption.</summary>
    Public Shared Function Press(ByVal Name As String) As Action(Of Form)
        Return Sub(F) F.Controls.Find(Name, True).Concat(F.Controls.Cast(Of Control)) _
            .OfType(Of Button).First(Function(B) B.Name = Name OrElse B.Text.Replace("&", "") = Name).PerformClick()
    End Function
End Class
