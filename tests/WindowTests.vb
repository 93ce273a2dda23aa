''' <summary>The windows that the jobs open, answered as a user would answer them.</summary>
Public Class WindowTests

    ''' <summary>
    ''' This answer presses OK on the single success message that Validate shows once a document
    ''' passes.
    ''' </summary>
    Private Shared ReadOnly Validated As Action(Of Form) = Modal.Press("OK")

    Private Shared Function Items(ByVal F As Form, ByVal Name As String) As String()
        ' The texts of a row's columns are joined with spaces, so an exception row reads as its
        ' label followed by its message.
        Return Modal.Ctl(Of ListView)(F, Name).Items.Cast(Of ListViewItem).Select(Function(I) String.Join(" ", I.SubItems.Cast(Of ListViewItem.ListViewSubItem).Select(Function(S) S.Text))).ToArray()
    End Function

    <Fact>
    Public Sub CsvFormatReachesTheEntryAndTheImporter()
        Dim Refs As RefsCol = NewRefsCol(NewStore())
        ' Every comma becomes a semicolon, so the file reads correctly only if the chosen
        ' delimiter reaches the importer.
        Dim F As String = WriteFile("semicolon.csv", PayrollsCsv.Replace(",", ";"))
        Dim R As RefsCol.Ref = Nothing
        Modal.Run(Sub() R = Refs.OpenCSVDoc(F), Sub(W)
                                                    Modal.Ctl(Of RadioButton)(W, "rbSemicolon").Checked = True
                                                    Modal.Press("btnOK")(W)
                                                End Sub)
        ' The format chosen in the window is kept on the entry; the headers box was left at its
        ' default, True.
        Assert.Equal({";", "True"}, {R.CSV_Delimeter, R.CSV_IncHdrs.ToString()})
        Validate(Refs, Validated)
        Assert.Equal(RefsCol.Ref.DocStatus.Validated, R.Status)
        Assert.Equal(2, R.PRImporter.RC)

        ' Cancelling the format window makes OpenCSVDoc return Nothing and add no entry, so the
        ' count stays at the first document's 1.
        Modal.Run(Sub() R = Refs.OpenCSVDoc(F), Modal.Press("btnCancel"))
        Assert.Null(R)
        Assert.Equal(1, Refs.Count)
    End Sub

    ''' <summary>A CSV document opened with the format's defaults: comma, headers, quotes.</summary>
    Private Shared Function OpenCsv(ByVal Refs As RefsCol, ByVal Csv As String) As RefsCol.Ref
        Dim R As RefsCol.Ref = Nothing
        Modal.Run(Sub() R = Refs.OpenCSVDoc(WriteFile("doc.csv", Csv)), Modal.Press("btnOK"))
        Return R
    End Function

    <Fact>
    Public Sub UnmatchedColumnIsMatchedToAFieldInTheWindow()
        ' The header Payroll matches no field name, so validation opens the pairing window.
        Const Csv As String = "HMRCOfficeNo,HMRCOfficeRef,Payroll,TaxRef,SenderID,SenderPassword" & vbLf & "123,AB456,Alpha,123PA00012345,S1,P1" & vbLf
        Dim Refs As RefsCol = NewRefsCol(NewStore())
        Dim R As RefsCol.Ref = OpenCsv(Refs, Csv)
        Dim Offered As String() = Nothing
        Validate(Refs, Sub(F)
                           Dim Fields As ListView = Modal.Ctl(Of ListView)(F, "lvPairings")
                           Dim Columns As ListBox = Modal.Ctl(Of ListBox)(F, "lstH")
                           ' Only the unmatched column is offered in lstH.
                           Offered = Columns.Items.Cast(Of Object).Select(Function(I) I.ToString()).ToArray()
                           Fields.Items(0).Selected = True
                           Columns.SelectedIndex = 0
                           ' Match pairs the selected field with the selected column, and OK lets
                           ' validation go on to its success message.
                           Modal.Press("btnMatch")(F)
                           Modal.Press("btnOK")(F)
                       End Sub, Validated)
        Assert.Equal({"Payroll"}, Offered)
        Assert.Equal(RefsCol.Ref.DocStatus.Validated, R.Status)
        Assert.Equal("Alpha", R.PRImporter.Rows(0).PayrollName)

        Dim Refs2 As RefsCol = NewRefsCol(NewStore())
        Dim R2 As RefsCol.Ref = OpenCsv(Refs2, Csv)
        ' Cancelling the pairing window leaves the entry Errored.
        Validate(Refs2, Modal.Press("btnCancel"))
        Assert.Equal(RefsCol.Ref.DocStatus.Errored, R2.Status)
    End Sub

    <Fact>
    Public Sub BadRowsAreListedAndTheEntryErrored()
        Dim Refs As RefsCol = NewRefsCol(NewStore())
        ' The first row has a two-digit office number and the second a blank sender ID. The two
        ' rows share a PAYE reference, which draws no exception.
        Dim R As RefsCol.Ref = OpenCsv(Refs, "HMRCOfficeNo,HMRCOfficeRef,PayrollName,TaxRef,SenderID,SenderPassword" & vbLf &
                                       "12,AB456,Alpha,123PA00012345,S1,P1" & vbLf & "123,CD789,Beta,123PA00012345,,P2" & vbLf)
        Dim Listed As String() = Nothing
        Dim Seen As List(Of String) = Validate(Refs, Sub(F)
                                                         Listed = Items(F, "lvExcs")
                                                         Modal.Press("btnClose")(F)
                                                     End Sub)
        ' Only the exceptions window appears; no success message follows.
        Assert.Equal({"Import Payroll Details Exceptions"}, Seen)
        Assert.Equal({"2:12/AB456 Invalid HMRC Office Number.", "3:123/CD789 Missing Sender ID."}, Listed)
        Assert.Equal(RefsCol.Ref.DocStatus.Errored, R.Status)
    End Sub

    <Fact>
    Public Sub ChosenDocumentOfSeveralIsValidated()
        Dim Refs As RefsCol = NewRefsCol(NewStore())
        Dim Docs() As RefsCol.Ref = {Refs.OpenXMLDoc(Data("payrolls.xml")), Refs.OpenXMLDoc(Data("payrolls.xml"))}
        ' With two documents open, Validate first offers a choice. Cancelling it leaves both
        ' documents in Ref status.
        Validate(Refs, Modal.Press("btnCancel"))
        Assert.All(Docs, Sub(D) Assert.Equal(RefsCol.Ref.DocStatus.Ref, D.Status))

        Dim Offered As String() = Nothing
        Validate(Refs, Sub(F)
                           Offered = Items(F, "lvFiles")
                           ' Only the selected second document is validated; the first keeps its
                           ' status.
                           Modal.Ctl(Of ListView)(F, "lvFiles").Items(1).Selected = True
                           Modal.Press("btnOK")(F)
                       End Sub, Validated)
        Assert.Equal(2, Offered.Length)
        Assert.Equal(RefsCol.Ref.DocStatus.Ref, Docs(0).Status)
        Assert.Equal(RefsCol.Ref.DocStatus.Validated, Docs(1).Status)
    End Sub

    <Fact>
    Public Sub ChosenSheetOfAWorkbookIsRead()
        Dim Refs As RefsCol = NewRefsCol(NewStore())
        Dim R As RefsCol.Ref = Refs.OpenDoc(Data("sheets.xlsx"))
        Dim Offered As String() = Nothing
        Validate(Refs, Sub(F)
                           Dim Sheets As ListBox = Modal.Ctl(Of ListBox)(F, "ListBox1")
                           Offered = Sheets.Items.Cast(Of Object).Select(Function(I) I.ToString()).ToArray()
                           ' The workbook's sheets are offered by name. Choosing the second one,
                           ' Zeta, makes its first row, Omega, the one read.
                           Sheets.SelectedIndex = 1
                           Modal.Press("btnOK")(F)
                       End Sub, Validated)
        Assert.Equal({"Alpha", "Zeta"}, Offered)
        Assert.Equal("Omega", R.PRImporter.Rows(0).PayrollName)
    End Sub

End Class
