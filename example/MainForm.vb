' The host's part and no more: creates RefsCol as the payroll program would, and offers its jobs
' from a window.
Imports System.Drawing
Imports System.IO

Public Class MainForm
    Inherits Form

    Private ReadOnly Refs As RefsCol
    Private ReadOnly PB As New ProgressBar With {.Location = New Point(10, 50), .Size = New Size(380, 20)}
    Private ReadOnly Lbl As New Label With {.Location = New Point(10, 80), .Size = New Size(380, 20)}

    ''' <summary>The templates, dropdownopts.xml, the user settings, the store and the Payrolls
    ''' folder are all beside the program.</summary>
    Public Sub New(ByVal AppRef As String)
        Dim Here As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim Payrolls As String = Directory.CreateDirectory(Here & "Payrolls").FullName & Path.DirectorySeparatorChar
        Dim Store As New VELROLIXPayrollData.DataConnection(Here & "payroll-store.xml")
        Refs = New RefsCol(Here, Here & "user-settings.xml", New VELROLIXAdvancedSettings.AdvSettings, Payrolls, Store, Here, AppRef)
        Refs.InitAndCloseExcel()

        Text = "DorvoNo - import payrolls (" & AppRef & ")"
        ClientSize = New Size(400, 110)
        AddButton("New", 10, Sub() Refs.NewDoc())
        AddButton("Open", 105, AddressOf OpenDocument)
        AddButton("Validate", 200, Sub() Refs.Validate(PB, Lbl))
        AddButton("Import", 295, Sub() Refs.ImportData(0))
        Controls.AddRange({PB, Lbl})
    End Sub

    Private Sub AddButton(ByVal Caption As String, ByVal X As Integer, ByVal Job As Action)
        Dim B As New Button With {.Text = Caption, .Location = New Point(X, 10), .Width = 90}
        AddHandler B.Click, Sub() Job()
        Controls.Add(B)
    End Sub

    Private Sub OpenDocument()
        Using D As New OpenFileDialog With {.Filter = "Payroll documents (*.xls;*.xlsx;*.csv;*.xml)|*.xls;*.xlsx;*.csv;*.xml"}
            If D.ShowDialog(Me) <> DialogResult.OK Then Return
            Select Case Path.GetExtension(D.FileName).ToLower()
                Case ".csv" : Refs.OpenCSVDoc(D.FileName)
                Case ".xml" : Refs.OpenXMLDoc(D.FileName)
                Case Else : Refs.OpenDoc(D.FileName)
            End Select
        End Using
    End Sub

End Class

Module Program

    ''' <summary>The first argument is the app reference (PRBASIC1 when none is given).</summary>
    <STAThread>
    Sub Main(ByVal Args As String())
        Application.EnableVisualStyles()
        Application.Run(New MainForm(If(Args.Length > 0, Args(0), "PRBASIC1")))
    End Sub

End Module
