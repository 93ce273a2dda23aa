Imports System.IO

''' <summary>RefsCol as the program joins it, on workbooks through the Excel stand-in.</summary>
Public Class ExcelTests

    ''' <summary>
    ''' Calling NewDoc twice on one day shows how names are picked when one is taken: the first
    ''' document gets PAYROLL- plus today's date as yyyyMMdd, and the second gets the same name with
    ''' -001 added. Because two documents are open, Validate shows the file choice window. The
    ''' answer only reads its list and closes it, so nothing is validated.
    ''' </summary>
    <Fact>
    Public Sub NewDocSavesTheTemplateUnderTheNextDatedName()
        ' The folder's path goes into user.xml in the shared folder, which is the settings path
        ' that NewRefsCol gives RefsCol, so NewDoc writes there.
        Dim Fldr As String = Directory.CreateDirectory(Folder & "new").FullName
        File.WriteAllText(Folder & "user.xml", "<Settings><TemplateFldr>" & Fldr & "</TemplateFldr></Settings>")
        Dim Refs As RefsCol = NewRefsCol(NewStore())
        Refs.NewDoc()
        Refs.NewDoc()
        Dim Listed As New List(Of String)
        Validate(Refs, Sub(F)
                           Listed.AddRange(Modal.Ctl(Of ListView)(F, "lvFiles").Items.Cast(Of ListViewItem).Select(Function(I) I.Text))
                           F.Close()
                       End Sub)
        Dim Name As String = Path.Combine(Fldr, "PAYROLL-" & Today.ToString("yyyyMMdd"))
        Assert.Equal({Name & ".xls", Name & "-001.xls"}, Listed)
        ' The second name's file exists on disk, so NewDoc saved the template and did not only
        ' list the name.
        Assert.True(File.Exists(Name & "-001.xls"))

        ' With no folder in the user settings, new documents go to PayrollsFolder.
        File.Delete(Folder & "user.xml")
        NewRefsCol(NewStore()).NewDoc()
        ' Folder ends with a separator, so plain concatenation gives a path inside it.
        Assert.True(File.Exists(Folder & "PAYROLL-" & Today.ToString("yyyyMMdd") & ".xls"))
    End Sub

    <Fact>
    Public Sub SpreadsheetValidatesAndImports()
        ' Only one document is open, so Validate validates it directly and shows one message box,
        ' answered OK.
        Dim Store As VELROLIXPayrollData.DataConnection = NewStore()
        Dim Refs As RefsCol = NewRefsCol(Store)
        Dim R As RefsCol.Ref = Refs.OpenDoc(Data("payrolls.xls"))
        Assert.Equal({"Validate Data: The selected document has been validated successfully"}, Validate(Refs, Modal.Press("OK")))
        Assert.Equal(RefsCol.Ref.DocStatus.Validated, R.Status)
        ' The validated rows already hold the ceased date in the store's yyyy-MM-dd form; Gamma
        ' has none.
        Assert.Equal({"123/AB456/Alpha/2020-05-31", "125/EF012/Gamma/"}, R.PRImporter.Rows.Select(Function(P) P.HMRCOfficeNo & "/" & P.HMRCOfficeRef & "/" & P.PayrollName & "/" & P.DataSchemeCeased))
        Dim Done As Boolean
        ' The Yes answer confirms the import and OK closes the completion message.
        Modal.Run(Sub() Done = Refs.ImportData(0), Modal.Press("Yes"), Modal.Press("OK"))
        Assert.True(Done)
        ' PopulatePRList(Nothing) opens a new connection, so these keys are read back from the
        ' store file that the import wrote.
        Assert.Equal({"123/AB456", "125/EF012"}, Store.PopulatePRList(Nothing).Keys)
    End Sub

    <Fact>
    Public Sub XlsxAndXmlSpreadsheetsValidate()
        ' Each document gets its own RefsCol, so each Validate sees one document and opens no file
        ' choice window.
        Dim X As RefsCol = NewRefsCol(NewStore())
        Dim Y As RefsCol = NewRefsCol(NewStore())
        Dim Docs() As RefsCol.Ref = {X.OpenDoc(Data("payrolls.xlsx")), Y.OpenXMLDoc(Data("payrolls.xml"))}
        Validate(X, Modal.Press("OK"))
        Validate(Y, Modal.Press("OK"))
        For Each R As RefsCol.Ref In Docs
            Assert.Equal(RefsCol.Ref.DocStatus.Validated, R.Status)
            Assert.Equal("2020-05-31", R.PRImporter.Rows(0).DataSchemeCeased)
        Next
    End Sub

    <Fact>
    Public Sub WorkbookEventsKeepTheEntryInStep()
        ' Setting File to a wrong path shows that the workbook's save event writes its FullName
        ' back into the entry, and its close event clears WrkBook.
        Dim R As RefsCol.Ref = NewRefsCol(NewStore()).OpenDoc(Data("payrolls.xls"))
        R.File = "elsewhere"
        R.WrkBook.Save()
        Assert.Equal(R.WrkBook.FullName, R.File)
        R.WrkBook.Close()
        Assert.Null(R.WrkBook)
    End Sub

End Class
