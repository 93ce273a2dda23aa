Imports System.IO
Imports VELROLIXDataClasses

''' <summary>cPRImport as RefsCol joins it: reading CSV files, the validation rules and the import.</summary>
Public Class ImportTests

    <Fact>
    Public Sub CsvWithHeadersKeepsIncludedRowsReadByHeader()
        ' Of the four data rows, the one marked N is excluded and the blank one is skipped, while
        ' Y and yes are kept, so RC is 2.
        Dim Imp As cPRImport = NewImporter("PRBASIC1", NewStore())
        Dim F As String = WriteFile("headers.csv", PayrollsCsv)
        ' Another program may hold the file open for reading, and the file is let go once read.
        Using Reader As New FileStream(F, FileMode.Open, FileAccess.Read, FileShare.Read)
            Assert.True(Imp.ProcessSheet(F, True))
        End Using
        ' Opening with FileShare.None fails if the importer still holds the file, so this line
        ' proves the file was let go.
        File.Open(F, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Close()
        Assert.Equal(2, Imp.RC)
        ' The lower-case reference ab456 comes back upper-case as AB456.
        Assert.Equal({"123/AB456/Alpha", "125/EF012/Gamma"}, Imp.Rows.Select(Function(R) R.HMRCOfficeNo & "/" & R.HMRCOfficeRef & "/" & R.PayrollName))
        ' A sender type in the wrong case, such as employer, is set to the listed form, Employer.
        Assert.Equal("Employer", Imp.Rows(0).senderType)
        Assert.Equal("2020-05-31", Imp.Rows(0).DataSchemeCeased)
    End Sub

    <Fact>
    Public Sub CsvWithoutHeadersReadsFieldsByPositionAndDatesByTheSettingsFormat()
        ' Without headers, each field is taken by its position. In this line the postcode is field
        ' 22, the ceased date field 24 and the connected company allowance field 26.
        Dim Imp As cPRImport = NewImporter("PRBASIC1", NewStore(), IncHdrs:=False)
        ' With this format, 05/31/2020 is read as 31 May and held as 2020-05-31.
        Imp.CSV_DateForm = "mm/dd/yyyy"
        Dim Line As String = "Alpha,Office,123,AB456,123PA00012345,,,E3000000A,Agent,S1,P1,Mr,John,,Smith,0123,Acme,1 High St,,,,AB1 2CD,Y,05/31/2020,Y,100,N"
        Dim F As String = WriteFile("noheaders.csv", Line & vbLf)
        Assert.True(Imp.ProcessSheet(F, True))
        File.Open(F, FileMode.Open, FileAccess.ReadWrite, FileShare.None).Close()
        Assert.Equal(1, Imp.RC)
        Assert.Equal("AB1 2CD", Imp.Rows(0).empPostcode)
        ' At this stage the allowance stays as written. The two decimals appear only in the stored
        ' payroll, as 15000.00 in the import test shows.
        Assert.Equal("100", Imp.Rows(0).AppLevyConCompAll)
        Assert.Equal("2020-05-31", Imp.Rows(0).DataSchemeCeased)
    End Sub

    ''' <summary>
    ''' Validate fills E and EC by reference. The dictionary imitates PopulatePRList, mapping the
    ''' key office number/office reference to an ID, so a row with that key counts as a stored
    ''' payroll. Each exception comes back as its row label, a space, then its message.
    ''' </summary>
    Private Shared Function Validate(ByVal AppRef As String, ByVal Rows() As cPRImport.prRows, ByVal Stored As String) As String()
        Dim Imp As cPRImport = NewImporter(AppRef, NewStore())
        Dim E() As VELROLIXBase.Exceptions = Nothing
        Dim EC As Integer
        ' A missing array is passed with a count of 0.
        Imp.Validation(Rows, If(Rows Is Nothing, 0, Rows.Length), E, EC, False, New Dictionary(Of String, String) From {{Stored, "1"}})
        Return E.Select(Function(X) X.R & " " & X.Msg).ToArray()
    End Function

    ''' <summary>
    ''' A row's label is SrcRow plus 2, then its office number and reference. Bad has SrcRow 0, so
    ''' its label is 2:12/A/B, and Stored has SrcRow 1, so its label is 3:321/XY1. Messages come out
    ''' row by row, in the order the rules are checked.
    ''' </summary>
    <Fact>
    Public Sub ValidationReportsEachBrokenRuleWithTheRowLabel()
        Dim Bad As New cPRImport.prRows With {.PayrollName = "", .HMRCOfficeNo = "12", .HMRCOfficeRef = "A/B", .TaxRef = "BAD",
            .SelfAssUnTaxRef = "2123456789", .CorpTaxRef = "12345", .senderType = "nobody", .SenderID = "", .SenderPassword = "",
            .ContactTtl = "Mr.", .ContactFore1 = "J0hn", .ContactFore2 = "J2", .ContactSur = "", .contactTelNo = "abc",
            .SchemeCeased = "maybe", .DataSchemeCeased = "31/31/2020", .AppLevyRepReq = "x", .AppLevyConCompAll = "123456789", .SmllEmpRecRate = "x"}
        ' A stored payroll may leave its name and accounts office reference blank.
        Dim Stored As New cPRImport.prRows With {.SrcRow = 1, .HMRCOfficeNo = "321", .HMRCOfficeRef = "XY1", .senderType = "acting in capacity",
            .SenderID = "S", .SenderPassword = "P", .ContactSur = "Sm!th"}
        Dim Rows() As cPRImport.prRows = {Bad, Stored}
        ' The Stored row is not reported for its blank payroll name or its blank PAYE reference,
        ' because its key 321/XY1 matches a stored payroll.
        Dim Common() As String = {"2:12/A/B Missing Payroll Name.", "2:12/A/B Invalid HMRC Office Number.", "2:12/A/B Invalid PAYE reference.",
            "2:12/A/B Invalid Employer Accounts Office Reference. This should either be in the format ""999PX99999999"" or ""999PX9999999X"".",
            "2:12/A/B Invalid Self Assessment Unique Tax Reference.",
            "2:12/A/B Invalid Corporation Tax Reference.  Should be in the format ""9999999999"".",
            "2:12/A/B Only the Self Assessment Unique Tax Reference or the Corporation Tax Reference can be entered.",
            "2:12/A/B Invalid Sender Type.", "2:12/A/B Missing Sender ID.", "2:12/A/B Missing Sender Password.", "2:12/A/B Invalid Title.",
            "2:12/A/B Invalid Forename 1.", "2:12/A/B Invalid Forename 2.", "2:12/A/B Surname is required if a forename is supplied",
            "2:12/A/B Invalid Telephone Number.", "2:12/A/B Invalid Scheme Ceased.", "2:12/A/B Invalid Date Scheme Ceased.",
            "2:12/A/B Date Scheme Ceased should be blank if Scheme Ceased = 'No'."}
        Dim Levy() As String = {"2:12/A/B Invalid Apprentice Levy Report Required.", "2:12/A/B Invalid Apprentice Levy Connected Company Allowance.",
            "2:12/A/B Invalid Small Employer Recovery Rate."}
        Dim Second() As String = {"3:321/XY1 Invalid Surname.", "3:321/XY1 A forename is required if the surname is supplied"}

        Assert.Equal(Common.Concat(Levy).Concat(Second), Validate("PRBASIC1", Rows, "321/XY1"))
        ' Validation changes the rows it is given: the sender type is rewritten in place to its
        ' listed form.
        Assert.Equal("Acting in Capacity", Rows(1).senderType)
        ' With PRBASIC1P the three apprentice levy and recovery rate rules are not checked, so
        ' only the Levy messages drop out.
        Assert.Equal(Common.Concat(Second), Validate("PRBASIC1P", Rows, "321/XY1"))
        ' With no rows, a single exception with label 0 is returned.
        Assert.Equal({"0 No Records To Be Imported"}, Validate("PRBASIC1", Nothing, ""))
    End Sub

    ''' <summary>Reads and validates the CSV text, then imports it, answering Yes and OK.</summary>
    Private Shared Function Import(ByVal Csv As String, ByVal AppRef As String, ByVal Store As VELROLIXPayrollData.DataConnection) As String
        Dim Imp As cPRImport = NewImporter(AppRef, Store)
        Assert.True(Imp.ProcessSheet(WriteFile("import.csv", Csv), True))
        Dim Done As Boolean
        Dim Seen As List(Of String) = Modal.Run(Sub() Done = Imp.ImportData(), Modal.Press("Yes"), Modal.Press("OK"))
        Assert.True(Done)
        Assert.Equal("Import Payrolls: Import Complete", Seen(1))
        ' The first window seen is the confirmation, whose counts the tests compare, and the
        ' second is the completion message.
        Return Seen(0)
    End Function

    Private Shared Function Stored(ByVal Store As VELROLIXPayrollData.DataConnection) As List(Of Payroll)
        Dim con As VELROLIXPayrollData.DataConnection.ConnectionObj = Store.Opencon()
        ' All payrolls are read through one connection and sorted by ID, so index 0 is the payroll
        ' saved first.
        Return Store.PopulatePRList(con).Values.Select(Function(ID) Store.GetPayroll(CLng(ID), con)).OrderBy(Function(P) P.ID).ToList()
    End Function

    <Fact>
    Public Sub ImportAddsNewPayrollsThenUpdatesMatchedOnes()
        Dim Store As VELROLIXPayrollData.DataConnection = NewStore()
        ' Nothing is stored yet, so both included rows are new and none is an update.
        Assert.Equal("Import Payrolls: 2 payrolls to import.  0 payrolls to update.  Do you wish to continue?", Import(PayrollsCsv, "PRBASIC1", Store))
        Dim P As Payroll = Stored(Store)(0)
        ' The expected tax year end is the next 5 April on or after today. For example, on 1 June
        ' 2024 the date 2024-04-05 has passed, so 2025-04-05 is expected.
        Dim TaxYrEnd As New Date(Today.Year, 4, 5)
        If TaxYrEnd < Today Then TaxYrEnd = TaxYrEnd.AddYears(1)
        ' The expected values follow from the CSV: Scheme Ceased Y gives yes, report required Y
        ' gives a blank ALNotReq, 15000 gives 15000.00, and a recovery rate of N gives a blank.
        Assert.Equal({"Alpha", "123", "AB456", "Employer", "Mr", "John", "Smith", "1 High St", "AB1 2CD", "yes", "2020-05-31", "No", TaxYrEnd.ToString("yyyy-MM-dd"), "", "15000.00", ""},
                     {P.payrollName, P.HMRCOfficeNo, P.HMRCOfficeRef, P.senderType, P.ContactTtl, P.ContactFore1, P.ContactSur, P.empAddress1, P.empPostcode, P.Ceased, P.DateCeased, P.EAClaimed, P.CurrTaxYrEndDate, P.ALNotReq, P.ALConCompLevyAll, P.SmallEmpStatRecRate})
        ' The sender ID and password are stored, but not as the plain text from the CSV.
        Assert.DoesNotContain(P.SenderID, {"", "S1"})
        Assert.DoesNotContain(P.SenderPassword, {"", "P1"})

        ' The tax year end is set on new payrolls only.
        P.CurrTaxYrEndDate = "2000-04-05"
        ' The changed payroll is saved through a new connection, so the store file holds
        ' 2000-04-05 before the next import reads it.
        Store.SavePayroll(P, Store.Opencon())
        ' Both rows match stored office number/reference keys, so the second import updates two
        ' payrolls and adds none.
        Assert.Equal("Import Payrolls: 0 payrolls to import.  2 payrolls to update.  Do you wish to continue?", Import(PayrollsCsv, "PRBASIC1", Store))
        Assert.Equal(2, Stored(Store).Count)
        Assert.Equal("2000-04-05", Stored(Store)(0).CurrTaxYrEndDate)

        ' Blank cells keep stored values; the contact and the address are written as groups.
        Dim Update As String = "HMRCOfficeNo,HMRCOfficeRef,PayrollName,TaxRef,SenderID,SenderPassword,ContactFore1,ContactSur,empPostcode" & vbLf &
            "123,AB456,,,S1,P1,Jane,Doe,ZZ1 1ZZ" & vbLf & "999,NEW1,Delta,123PA00012348,S4,P4,,," & vbLf
        ' The first row matches 123/AB456 and the second is new.
        Assert.Equal("Import Payrolls: 1 payrolls to import.  1 payrolls to update.  Do you wish to continue?", Import(Update, "PRBASIC1P", Store))
        Dim L As List(Of Payroll) = Stored(Store)
        ' The blank name and PAYE reference keep Alpha and the stored reference. Giving a forename
        ' and surname clears the stored title Mr, and giving a postcode clears the stored first
        ' address line.
        Assert.Equal({"Alpha", "", "Jane", "Doe", "", "ZZ1 1ZZ", "123PA00012345"}, {L(0).payrollName, L(0).ContactTtl, L(0).ContactFore1, L(0).ContactSur, L(0).empAddress1, L(0).empPostcode, L(0).TaxRef})
        ' Delta has the third ID. Under PRBASIC1P this new payroll is stored with a blank tax year
        ' end.
        Assert.Equal({"Delta", ""}, {L(2).payrollName, L(2).CurrTaxYrEndDate})
    End Sub

End Class
