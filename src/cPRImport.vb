' Reads payroll records from an Excel worksheet or a delimited text file, checks them, and saves
' them as new or updated payrolls. ProcessSheet runs the first part. LoadFormats builds the target
' columns, one of three header loaders links source columns to those targets, and a pairing dialog
' opens if any source header is left unmatched. GetData then reads the kept rows and Validation
' checks them. An Excel sheet is first saved as a tab-delimited Unicode text file, so both sources
' are read by the same TextFieldParser path. Rows is replaced only when validation finds no
' exceptions. ImportData runs afterwards: it matches each row to an existing payroll by office
' number and reference, asks for confirmation, and saves every row. DCols, SCols, Keys, HSCol and
' RC carry state between these steps, so ProcessSheet must succeed before ImportData is called.
Imports System.Xml
Imports System.Text
Imports System.IO
Imports Microsoft.Office.Interop
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports VELROLIXAdvancedSettings
Imports VELROLIXDataClasses
Imports VELROLIXGen
Imports VELROLIXPayrollData
Imports VELROLIXBase
Imports System.Text.RegularExpressions

''' <summary>
''' One instance holds one import from start to finish: ProcessSheet fills Rows and RC, and
''' ImportData reads them, so both calls must be made on the same object.
''' </summary>
Public Class cPRImport
    Inherits _IImport
#Region " structs"
    ''' <summary>
    ''' One imported row, held as text as read, except MatchToID, which GetMatches sets, and
    ''' SrcRow, the row's index among all data rows read, skipped rows included.
    ''' </summary>
    Public Structure prRows
        Dim PayrollName As String
        Dim HMRCOfficeName As String
        Dim HMRCOfficeNo As String
        Dim HMRCOfficeRef As String
        Dim TaxRef As String
        Dim SelfAssUnTaxRef As String
        Dim CorpTaxRef As String
        Dim senderType As String
        Dim SenderID As String
        Dim SenderPassword As String
        Dim ContactTtl As String
        Dim ContactFore1 As String
        Dim ContactFore2 As String
        Dim ContactSur As String
        Dim contactTelNo As String
        Dim empName As String
        Dim empAddress1 As String
        Dim empAddress2 As String
        Dim empAddress3 As String
        Dim empAddress4 As String
        Dim empPostcode As String
        Dim MatchToID As Long
        Dim SchemeCeased As String
        ''' <summary>
        ''' For CSV input this holds the value as rebuilt by GenDateString into year-month-day
        ''' order; for Excel input it holds the cell text as it was saved.
        ''' </summary>
        Dim DataSchemeCeased As String
        Dim AppLevyRepReq As String
        Dim AppLevyConCompAll As String
        Dim SmllEmpRecRate As String
        ''' <summary>
        ''' Validation adds 1 or 2 to this value to get the row number shown in exception messages.
        ''' </summary>
        Dim SrcRow As Integer
    End Structure
#End Region
#Region " variables"
    Public AdvSettings As AdvSettings
    Public DataCon As DataConnection
    Public xmlPath As String
    Public AppRef As String
    Public Sheet As Integer         'Sheet to import data from
    ''' <summary>
    ''' Zero-based index into each record's field array for the include column; -1 means there is
    ''' none, and any non-blank row is then kept. The header loaders set it when a header,
    ''' upper-cased with its spaces removed, equals UCheckIncludeCol.
    ''' </summary>
    Public HSCol As Integer = -1    'Column with check data in
    ''' <summary>
    ''' Replaced only when ProcessSheet finds no exceptions; GetMatches writes MatchToID into these
    ''' elements before ImportData saves them.
    ''' </summary>
    Public Rows() As prRows = Nothing
    ''' <summary>
    ''' Set by GetData through ProcessSheet, and used as the loop bound in Validation, GetMatches
    ''' and ImportData.
    ''' </summary>
    Public RC As Long               '# of rows
    Public CSV_Delimeter As String
    Public CSV_IncHdrs As Boolean
    ''' <summary>
    ''' GenDateString looks for the positions of yyyy, mm and dd in this format to find the digits
    ''' in each CSV date value.
    ''' </summary>
    Public CSV_DateForm As String
    Public CSV_DataEnc As Boolean = True

    '##########################
    'Import columns
    Dim DC As Integer
    ''' <summary>
    ''' One entry per non-blank source header other than the include column. ColId is the 1-based
    ''' source column, and FID is the matched DCols index or -1.
    ''' </summary>
    Dim SCols() As SpreadsheetCols
    Dim SC As Integer
    ''' <summary>
    ''' Filled by AddFrmt and AddDFrmt. The GetCellData family looks it up with the upper-cased
    ''' target name to get the DCols index.
    ''' </summary>
    Dim Keys As Collection

#End Region
#Region " constructor"
    ''' <summary>
    ''' Only stores its arguments; AppRef later decides, through IsPayroll, whether the apprentice
    ''' levy and small employer columns take part.
    ''' </summary>
    Public Sub New(fAdvSettings As AdvSettings, fDataCon As DataConnection, fxmlPath As String, fAppRef As String, o As String)
        AdvSettings = fAdvSettings
        DataCon = fDataCon
        xmlPath = fxmlPath
        AppRef = fAppRef
    End Sub
    Private ReadOnly Property IsPayroll As Boolean
        Get
            ' UCase makes the comparison case-insensitive, so "prbasic1" also counts.
            Return UCase(AppRef) = "PRBASIC1"
        End Get
    End Property
    ''' <summary>
    ''' True only for PRBASIC1P, compared case-insensitively; IsPayroll is false in that case, so
    ''' the three payroll-only columns are left out.
    ''' </summary>
    Private ReadOnly Property IsPayrollforPen As Boolean
        Get
            Return UCase(AppRef) = "PRBASIC1P"
        End Get
    End Property
#End Region
#Region " process"
    'Execute class functions
#Region " Import Columns"
    ''' <summary>
    ''' Rebuilds DCols and Keys from scratch each time, because DC and Keys are reset, so repeated
    ''' ProcessSheet calls do not build on earlier lists. It must run before any header loader,
    ''' since AddSSCol matches headers against DCols.
    ''' </summary>
    Private Sub LoadFormats()
        'Initialises list of imports columns
        DC = 0
        Keys = New Collection
        AddFrmt(DCols, DC, Keys, "PayrollName", {"PayrollName"})
        AddFrmt(DCols, DC, Keys, "HMRCOfficeName", {"HMRCOfficeName"})
        AddFrmt(DCols, DC, Keys, "HMRCOfficeNo", {"HMRCOfficeNo"})
        AddFrmt(DCols, DC, Keys, "HMRCOfficeRef", {"HMRCOfficeRef"})
        AddFrmt(DCols, DC, Keys, "TaxRef", {"TaxRef"})
        AddFrmt(DCols, DC, Keys, "SelfAssUnTaxRef", {"SelfAssUnTaxRef"})
        AddFrmt(DCols, DC, Keys, "CorpTaxRef", {"CorpTaxRef"})
        AddFrmt(DCols, DC, Keys, "ECON", {"ECON"})
        AddFrmt(DCols, DC, Keys, "senderType", {"senderType"})
        AddFrmt(DCols, DC, Keys, "SenderID", {"SenderID"})
        AddFrmt(DCols, DC, Keys, "SenderPassword", {"SenderPassword"})
        AddFrmt(DCols, DC, Keys, "ContactTtl", {"ContactTtl"})
        AddFrmt(DCols, DC, Keys, "ContactFore1", {"ContactFore1"})
        AddFrmt(DCols, DC, Keys, "ContactFore2", {"ContactFore2"})
        AddFrmt(DCols, DC, Keys, "ContactSur", {"ContactSur"})
        AddFrmt(DCols, DC, Keys, "contactTelNo", {"contactTelNo"})
        AddFrmt(DCols, DC, Keys, "empName", {"empName"})
        AddFrmt(DCols, DC, Keys, "empAddress1", {"empAddress1"})
        AddFrmt(DCols, DC, Keys, "empAddress2", {"empAddress2"})
        AddFrmt(DCols, DC, Keys, "empAddress3", {"empAddress3"})
        AddFrmt(DCols, DC, Keys, "empAddress4", {"empAddress4"})
        AddFrmt(DCols, DC, Keys, "empPostcode", {"empPostcode"})
        ' The target name SchemeCeased, which GetRow looks up through Keys, differs from the
        ' header text given in the array; the date column below follows the same pattern.
        AddFrmt(DCols, DC, Keys, "SchemeCeased", {"Scheme Ceased"})
        ' Added with AddDFrmt rather than AddFrmt; GetDateCols is later given DCols to find the
        ' date columns.
        AddDFrmt(DCols, DC, Keys, "DataSchemeCeased", {"Date Scheme Ceased"})
        ' These three targets exist only for PRBASIC1, and GetRow and Validate test IsPayroll the
        ' same way before touching them.
        If IsPayroll = True Then
            AddFrmt(DCols, DC, Keys, "AppLevyRepReq", {"Apprentice Levy Report Required"})
            AddFrmt(DCols, DC, Keys, "AppLevyConCompAll", {"Apprentice Levy Connected Company Allowance"})
            AddFrmt(DCols, DC, Keys, "SmllEmpRecRate", {"Small Employer Recovery Rate"})
        End If

    End Sub

    ''' <summary>
    ''' Opens the workbook in a new Excel instance and reads the row-1 headers across the used
    ''' range. It then saves the sheet to CSVFileName and returns that path in CF, with NR set to
    ''' the used row count including the header row.
    ''' </summary>
    Private Sub LoadSSColsHdr(ByRef F As String, ByRef CF As String, ByRef NR As Long)
        'Loads spreadsheet columns and Matches to database columns (col headers)
        Dim WorkObj As Excel.Application = Nothing
        Dim wb As Excel.Workbook = Nothing
        Dim ws As Excel.Worksheet = Nothing
        Dim xC As Long
        Try
            Dim LC As Integer = 1
            WorkObj = New Excel.Application
            ' The third argument opens the workbook read-only.
            wb = WorkObj.Workbooks.Open(F, , True)
            'Set WS to worksheet
            ws = wb.Worksheets(Sheet)

            ' Roughly two progress steps per row. GetData adds one step per kept row and
            ' Validation adds one more, while a skipped row gets two steps at once in GetData.
            IncPBMax(ws.UsedRange.Rows.Count * 2 - 1)
            'Loop thru the columns and extract each field
            SC = 0
            xC = ws.UsedRange.Columns.Count
            LC = 1

            Do While LC <= xC
                If ws.Cells(1, LC).text <> "" Then
                    Dim CN As String = ws.Cells(1, LC).text
                    ' Only the first matching header becomes the include column. It is stored
                    ' zero-based because the text fields read later are zero-based, and it is
                    ' never added to SCols, so it never appears for pairing.
                    If HSCol < 0 AndAlso Replace(UCase(CN), " ", "") = UCheckIncludeCol Then
                        HSCol = LC - 1
                    Else
                        AddSSCol(CN, LC)
                    End If
                End If
                LC += 1
            Loop
            NR = ws.UsedRange.Rows.Count
            ' ProcessSheet deletes this file with Kill once the Excel import has finished.
            CF = CSVFileName
            'Format the Date cols
            FormatDateSSCol(ws, GetDateCols(DCols, SCols))
            ' FormatDateSSCol works on the sheet just before the save, so any change it makes to
            ' the date columns is carried into the text file.
            ws.Activate()
            'Use Excel to set the encoding correctly
            wb.WebOptions.Encoding = Microsoft.Office.Core.MsoEncoding.msoEncodingUTF8
            ' Saved as tab-delimited Unicode text, which is why ProcessSheet uses vbTab and reads
            ' a header line for the non-CSV path.
            wb.SaveAs(CF, FileFormat:=Excel.XlFileFormat.xlUnicodeText)

            ws = Nothing
            ' Closed without saving, so the source workbook keeps its original content.
            wb.Close(False)
            wb = Nothing
            WorkObj.Quit()

        Catch ex As Exception
            ' Closes the workbook and quits Excel before rethrowing, so a failed read does not
            ' leave the instance running; the original exception is kept as InnerException.
            If Not ws Is Nothing Then
                ws = Nothing
            End If
            If Not wb Is Nothing Then
                wb.Close(False)
                wb = Nothing
            End If
            If Not WorkObj Is Nothing Then
                WorkObj.Quit()
                WorkObj = Nothing
            End If
            Throw New Exception(ex.Message, ex)

        End Try
    End Sub

    ''' <summary>
    ''' Reads the first record as headers. Each column is stored 1-based (LC + 1) to match the Excel
    ''' ColId convention, while HSCol stays zero-based. NR is then the number of records after the
    ''' header.
    ''' </summary>
    Private Sub LoadCSVColsHdr(ByRef F As String, ByRef CF As String, ByRef NR As Long, Del As String, Enc As Boolean)
        'Loads CSV columns and Matches to database columns (col headers)
        Try
            Dim tfp As New TextFieldParser(F)
            SC = 0
            ' Reset here, so an include column found in an earlier file does not carry over.
            HSCol = -1
            tfp.TextFieldType = FieldType.Delimited
            tfp.SetDelimiters(Del)
            tfp.HasFieldsEnclosedInQuotes = Enc
            Dim NCols() As String
            If Not tfp.EndOfData Then
                NCols = tfp.ReadFields
                For LC As Integer = 0 To UBound(NCols)
                    If NCols(LC) <> "" Then
                        Dim CN As String = NCols(LC)
                        If HSCol < 0 AndAlso Replace(UCase(CN), " ", "") = UCheckIncludeCol Then
                            HSCol = LC
                        Else
                            AddSSCol(CN, LC + 1)
                        End If
                    End If
                Next
            End If
            ' The CSV is read where it is, not copied, so ProcessSheet does not delete it.
            CF = F
            NR = 0
            ' Reads the whole file once only to count records for the progress maximum; GetData
            ' reads it again.
            Do While tfp.EndOfData = False
                NR += 1
                NCols = tfp.ReadFields()
            Loop
            tfp.Close()
            IncPBMax(NR * 2 - 1)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub
#End Region
    'Load column headers
    Private Function CSVHeaders() As String()
        ' Gives the column names used when a CSV has no header line. Item k maps to file column k
        ' + 1, so the file's columns must follow this order: for example, TaxRef is item 4, gets
        ' ColId 5, and is read from field index 4.
        If IsPayroll = True Then
            Return {"PayrollName", "HMRCOfficeName", "HMRCOfficeNo", "HMRCOfficeRef", "TaxRef", "SelfAssUnTaxRef", "CorpTaxRef", "ECON", "senderType", "SenderID", "SenderPassword", "ContactTtl", "ContactFore1", "ContactFore2", "ContactSur", "contactTelNo", "empName", "empAddress1", "empAddress2", "empAddress3", "empAddress4", "empPostcode", "Scheme Ceased", "Date Scheme Ceased", "Apprentice Levy Report Required", "Apprentice Levy Connected Company Allowance", "Small Employer Recovery Rate"}
        Else
            Return {"PayrollName", "HMRCOfficeName", "HMRCOfficeNo", "HMRCOfficeRef", "TaxRef", "SelfAssUnTaxRef", "CorpTaxRef", "ECON", "senderType", "SenderID", "SenderPassword", "ContactTtl", "ContactFore1", "ContactFore2", "ContactSur", "contactTelNo", "empName", "empAddress1", "empAddress2", "empAddress3", "empAddress4", "empPostcode", "Scheme Ceased", "Date Scheme Ceased"}
        End If
    End Function

    ''' <summary>
    ''' Same as LoadCSVColsHdr, but the headers come from CSVHeaders. Because of that, every record,
    ''' the first one included, counts in NR.
    ''' </summary>
    Private Sub LoadCSVExcColsHdr(ByRef F As String, ByRef CF As String, ByRef NR As Long, Del As String, Enc As Boolean)
        'Loads CSV columns and Matches to database columns (col headers)
        Try
            Dim tfp As New TextFieldParser(F)
            SC = 0
            HSCol = -1
            Dim TCols() As String = CSVHeaders()
            For LC As Integer = 0 To UBound(TCols)
                If TCols(LC) <> "" Then
                    Dim CN As String = TCols(LC)
                    If HSCol < 0 AndAlso Replace(UCase(CN), " ", "") = UCheckIncludeCol Then
                        HSCol = LC
                    Else
                        AddSSCol(CN, LC + 1)
                    End If
                End If
            Next


            ' The parser settings are applied after the fixed headers are registered; here they
            ' only affect the counting loop.
            tfp.TextFieldType = FieldType.Delimited
            tfp.SetDelimiters(Del)
            tfp.HasFieldsEnclosedInQuotes = Enc
            CF = F
            NR = 0
            Do While tfp.EndOfData = False
                NR += 1
                TCols = tfp.ReadFields()
            Loop
            tfp.Close()
            IncPBMax(NR * 2 - 1)
        Catch ex As Exception
            Throw New Exception(ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Grows SCols by one on each call and links it to DCols through GetColID, where -1 means no
    ''' target. For example, header TaxRef in column 5 gives SCols(k).ColId = 5, FID set to TaxRef's
    ''' DCols index, and that target's SrcCol set to k. If two headers match the same target, the
    ''' later one replaces SrcName and SrcCol.
    ''' </summary>
    Private Sub AddSSCol(ByRef N As String, ByRef Col As Integer)
        ReDim Preserve SCols(SC)
        SCols(SC) = New SpreadsheetCols
        SCols(SC).Nm = N
        SCols(SC).ColId = Col
        'Get matched column
        SCols(SC).FID = GetColID(DCols, N)
        ' SrcCol stores the SCols index, not the file column; GetCellData goes through
        ' SCols(SrcCol).ColId to reach the field.
        If SCols(SC).FID > -1 Then
            DCols(SCols(SC).FID).SrcName = N
            DCols(SCols(SC).FID).SrcCol = SC
        End If
        SC += 1
    End Sub
#End Region
#Region " execute"
    ''' <summary>
    ''' Returns True only when the file was read and validated with no exceptions, and only then is
    ''' Rows replaced. If the user cancels the pairing dialog, or exceptions are shown, the result
    ''' is False and Rows keeps its earlier content.
    ''' </summary>
    Public Overloads Function ProcessSheet(File As String, IsCSV As Boolean) As Boolean
        'Extracts payroll details from the sheet; returns true if successful
        Dim IsDone As Boolean = False
        Dim NewSShtNm As String
        Dim NR As Long
        Dim Rw() As prRows
        Dim Exc() As Exceptions
        Dim EC As Integer
        Dim IsOK As Boolean
        Dim CFrm As frmColHdrs
        Dim frmEx As frmExc
        Dim xR As Integer

        InitPB(True)
        'Initialise variables
        NewSShtNm = ""
        RC = 0
        Rw = Nothing
        Exc = Nothing
        CFrm = New frmColHdrs
        frmEx = New frmExc
        Application.DoEvents()
        ' Must come before the header loaders, because AddSSCol matches each header against the
        ' DCols list built here.
        LoadFormats()

        'Load spreadsheet  Or CSV column details
        If IsCSV = False Then
            ' For Excel, NewSShtNm receives the temporary text file path; for CSV, it receives the
            ' original file path.
            LoadSSColsHdr(File, NewSShtNm, NR)
        Else
            If CSV_IncHdrs = True Then
                LoadCSVColsHdr(File, NewSShtNm, NR, CSV_Delimeter, CSV_DataEnc)
            Else
                LoadCSVExcColsHdr(File, NewSShtNm, NR, CSV_Delimeter, CSV_DataEnc)
            End If
        End If
        IncPB()

        IsOK = True

        'Does col headers match...if not then display form to match
        If Not PerfectMatch() Then
            'Load ListBox for importable columns
            PopLists(CFrm) 'Columns from Target Imports columns
            ' Gives the form this importer. GetResData rebuilds the DCols links from the pairing
            ' list view that PopLists fills.
            CFrm.Ref = Me
            'display matching form
            CFrm.ShowDialog()
            ' When the dialog is cancelled, IsOK is False and no data is read.
            IsOK = CFrm.IsOK
        End If
        IncPB()

        ' The Excel text file always has the header line, so IH stays True and the delimiter stays
        ' a tab for that path.
        If IsOK = True Then
            'Extract data 
            Dim Delim As String = vbTab
            Dim IH As Boolean = True
            If IsCSV = True Then
                Delim = CSV_Delimeter
                IH = CSV_IncHdrs
            End If
            GetData(NewSShtNm, Rw, RC, Exc, EC, NR, Delim, IH, IsCSV)
            IncPB()

            'Validate extracted data
            Dim XMLList As Dictionary(Of String, String) = DataCon.PopulatePRList(Nothing)
            ' The existing-payroll dictionary is keyed by office number/reference, so Validate can
            ' tell new rows from updates. Passing Not IH makes Validation add 1 to SrcRow instead
            ' of 2 when there is no header line.
            Validation(Rw, RC, Exc, EC, Not IH, XMLList)

            'Display exceptions if any
            If EC > 0 Then
                ' Each exception shows its row number text and message; Rows is left unchanged in
                ' this branch.
                frmEx.Text = "   Import Payroll Details Exceptions"
                frmEx.lvExcs.Items.Clear()
                For xR = 0 To EC - 1
                    Dim I As ListViewItem = frmEx.lvExcs.Items.Add(Exc(xR).R) 'Add excel row #
                    I.Text = Exc(xR).R 'exp val
                    I.SubItems.Add(Exc(xR).Msg) 'Error Msg
                Next
                frmEx.ShowDialog()
            Else
                Rows = Rw
                IsDone = True
            End If
        End If
        ' GetCellData needs Keys, so rows cannot be extracted again after this point without
        ' calling LoadFormats.
        Keys = Nothing
        If IsCSV = False Then Kill(NewSShtNm)
        Return IsDone
    End Function

    ''' <summary>
    ''' The pairing list gets one item per DCols entry, with Tag holding the DCols index. Its
    ''' subitem holds the matched source name, with Tag holding the SCols index or -1. The header
    ''' list gets only the unmatched source headers, each with its SCols index as item data.
    ''' </summary>
    Private Sub PopLists(ByRef frm As frmColHdrs)
        'Populate both listboxes to calculate matches
        'populate framework list
        frm.lvPairings.Items.Clear()

        For X As Integer = 0 To DC - 1
            Dim I As ListViewItem = frm.lvPairings.Items.Add(DCols(X).Nm)
            I.Text = DCols(X).Nm
            I.Tag = CStr(X)
            If DCols(X).SrcCol >= 0 Then
                I.SubItems.Add(DCols(X).SrcName)
            Else
                I.SubItems.Add("")
            End If
            ' The Tag is set even when the subitem is blank, so an unpaired target carries -1.
            I.SubItems(1).Tag = CStr(DCols(X).SrcCol)
            I = Nothing
        Next
        'populate supplier file list
        frm.lstH.Items.Clear()
        For X As Integer = 0 To SC - 1
            If SCols(X).FID < 0 Then
                Dim XV = frm.lstH.Items.Count
                frm.lstH.Items.Insert(XV, SCols(X).Nm)
                SetItemData(frm.lstH, XV, X)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Reads every record after the optional header line. Rows that ValidRow rejects are dropped,
    ''' and each kept row is added to R with its position recorded. RC ends as the number of rows
    ''' kept, and EC is reset to 0 here, before Validation adds to it.
    ''' </summary>
    Private Sub GetData(ByRef N As String, ByRef R() As prRows, ByRef RC As Integer, ByRef E() As Exceptions, ByRef EC As Integer, NR As Long, Del As String, IncHdrs As Boolean, CSV As Boolean)
        'Read and process input file
        On Error GoTo Hell
        ' The encoding comes from the file's byte-order mark, checked in GetFileEncoding.
        Dim Enc As System.Text.Encoding = GetFileEncoding(N)

        Dim tfp As New TextFieldParser(N, Enc)
        Dim xR As prRows
        tfp.TextFieldType = FieldType.Delimited
        tfp.SetDelimiters(Del)
        ' Quote handling is applied only to CSV input; the Excel text file uses the parser's
        ' default.
        If CSV = True Then tfp.HasFieldsEnclosedInQuotes = CSV_DataEnc

        Dim NCols() As String
        ' Skips the header line so that only data records are counted and kept.
        If IncHdrs = True AndAlso Not tfp.EndOfData Then NCols = tfp.ReadFields 'Header

        RC = 0
        EC = 0
        ' Counts every data record read, skipped ones included. For example, if record 0 is blank
        ' and record 1 is kept, R(0).SrcRow is 1.
        Dim SrcRow As Integer = 0
        Lbl.Text = "Loading: Payroll Details"
        Lbl.Refresh()
        Do While tfp.EndOfData = False
            Lbl.Refresh()
            NCols = tfp.ReadFields()
            ' Blank rows, and rows whose include column does not read as true, are dropped here.
            If ValidRow(NCols) = True Then
                xR = GetRow(NCols, CSV)   'Get row
                xR.SrcRow = SrcRow
                Lbl.Refresh()
                Lbl.Text = "Loading: Payroll Details - " & (RC + 1)
                Lbl.Refresh()
                'Add result to array
                ReDim Preserve R(RC)
                R(RC) = xR
                RC += 1
                IncPB()
            Else
                ' A skipped row never reaches Validation, so both of its progress steps are added
                ' now.
                IncPB(2)
            End If
            SrcRow += 1
            Lbl.Refresh()
        Loop
        tfp.Close()
        tfp = Nothing
        Exit Sub

' Closes the parser so the file is released, then raises the same error again for the caller.
Hell:

        If Not tfp Is Nothing Then
            tfp.Close()
            tfp = Nothing
        End If
        Err.Raise(Err.Number, Err.Source, Err.Description, Err.HelpFile, Err.HelpContext)
    End Sub

#Region " Checks "
    Private Sub PopSTKCol(ByRef STK As Dictionary(Of String, String))
        'Reads valid options from drop downs into a dictionary.
        'Will be used to validate entries.  Key is uppercase value to look up.
        'datapair is entry as held in XML
        STK.Clear()
        Dim xmlDoc As New XmlDocument
        ' xmlPath is joined directly to the file name, so it must already end with a path
        ' separator.
        xmlDoc.Load(xmlPath & "dropdownopts.xml")
        Dim xmlnodes As XmlNodeList = xmlDoc.SelectNodes("//DropDownData/SenderType/opt")
        For XC As Integer = 0 To xmlnodes.Count - 1
            ' Keys are the trimmed, upper-cased option values, and each maps to the trimmed
            ' spelling stored in the XML. Dictionary.Add throws if two options differ only in case
            ' or surrounding spaces.
            STK.Add(UCase(Trim(xmlnodes.Item(XC).InnerText)), Trim(xmlnodes.Item(XC).InnerText))
        Next
    End Sub

    ''' <summary>
    ''' Checks each row in turn with Validate and collects messages in E, counted by EC. Validate's
    ''' Boolean result is not used here; ProcessSheet decides only from EC.
    ''' </summary>
    Public Sub Validation(R() As prRows, RC As Long, ByRef E() As Exceptions, ByRef EC As Integer, IsXML As Boolean, IDDict As Dictionary(Of String, String))
        'Validate data - length and data
        Dim SendlstT As New Dictionary(Of String, String)
        Dim xC As Long
        ' The sender type options are loaded once for the whole run, not once per row.
        PopSTKCol(SendlstT)

        Dim old As Cursor = Cursor.Current
        Cursor.Current = Cursors.WaitCursor
        For xC = 0 To RC - 1
            ' The reported row is the row's index among the data rows read, skipped rows included,
            ' plus 2 when the file has a header line, plus 1 without one. For example, the third
            ' data row (SrcRow = 2) shows as row 4 with headers.
            Validate(R(xC), R(xC).SrcRow + VELROLIXDataClasses.GlobalProcs.IIf(IsXML, 1, 2), E, EC, SendlstT, IDDict)
            Lbl.Text = "Validation: Import Payroll Details: Record - " & (xC + 1)
            Lbl.Refresh()
            IncPB()
            Lbl.Refresh()
        Next
        Cursor.Current = old


        ' An import with no rows and no errors still reports one exception, with row "0", so
        ' ProcessSheet returns False instead of importing nothing.
        If EC = 0 And RC = 0 Then
            AddExc(E, EC, "0", "No Records To Be Imported")
        End If
    End Sub
    'Extracts a row from the spreadsheet
    Private Function GetRow(Flds() As String, CSV As Boolean) As prRows
        ' Each field is looked up by its target name in Keys. Office number, references and
        ' postcode go through GetCellDataU, which upper-cases them for the pattern checks and the
        ' existing-payroll key. When IsPayroll is false, the three payroll-only fields stay
        ' Nothing, which VB string comparisons treat as "".
        Dim xrow As New prRows
        xrow.PayrollName = GetCellData(Flds, "PayrollName")
        xrow.HMRCOfficeName = GetCellData(Flds, "HMRCOfficeName")
        xrow.HMRCOfficeNo = GetCellDataU(Flds, "HMRCOfficeNo")
        xrow.HMRCOfficeRef = GetCellDataU(Flds, "HMRCOfficeRef")
        xrow.TaxRef = GetCellDataU(Flds, "TaxRef")
        xrow.SelfAssUnTaxRef = GetCellDataU(Flds, "SelfAssUnTaxRef")
        xrow.CorpTaxRef = GetCellDataU(Flds, "CorpTaxRef")
        xrow.senderType = GetCellData(Flds, "senderType")
        xrow.SenderID = GetCellData(Flds, "SenderID")
        xrow.SenderPassword = GetCellData(Flds, "SenderPassword")
        xrow.ContactTtl = GetCellData(Flds, "ContactTtl")
        xrow.ContactFore1 = GetCellData(Flds, "ContactFore1")
        xrow.ContactFore2 = GetCellData(Flds, "ContactFore2")
        xrow.ContactSur = GetCellData(Flds, "ContactSur")
        xrow.contactTelNo = GetCellData(Flds, "contactTelNo")
        xrow.empName = GetCellData(Flds, "empName")
        xrow.empAddress1 = GetCellData(Flds, "empAddress1")
        xrow.empAddress2 = GetCellData(Flds, "empAddress2")
        xrow.empAddress3 = GetCellData(Flds, "empAddress3")
        xrow.empAddress4 = GetCellData(Flds, "empAddress4")
        xrow.empPostcode = GetCellDataU(Flds, "empPostcode")
        xrow.SchemeCeased = GetCellData(Flds, "SchemeCeased")
        xrow.DataSchemeCeased = GetCellDataDt(Flds, "DataSchemeCeased", CSV)

        If IsPayroll = True Then
            xrow.AppLevyRepReq = GetCellData(Flds, "AppLevyRepReq")
            xrow.AppLevyConCompAll = GetCellData(Flds, "AppLevyConCompAll")
            xrow.SmllEmpRecRate = GetCellData(Flds, "SmllEmpRecRate")
        End If

        Return xrow
    End Function

    'Returns data from cell
    Private Function GetCellData(Flds() As String, N As String) As String
        ' Finds the DCols entry through Keys. A name that was never registered makes
        ' Collection.Item throw.
        Dim xV As String = ""
        ' Keys was filled with upper-cased names, so the lookup name is upper-cased to match.
        Dim xC As Long = CLng(Keys.Item(UCase(N)))
        Dim Col As ColMatching.Frmts = DCols(xC)
        ' An unpaired target (SrcCol -1) gives "". A record shorter than the paired column also
        ' gives "", because of the length check. For example, ColId 5 is read from Flds(4).
        If Col.SrcCol >= 0 Then
            Dim xS As Integer = SCols(Col.SrcCol).ColId - 1
            If xS < Flds.Length Then
                xV = Flds(xS)
            End If
        End If
        ' A value made only of whitespace becomes ""; any other value is returned untrimmed.
        If Trim(xV) = "" Then xV = ""
        Return xV
    End Function

    Private Function GetCellDataU(Flds() As String, N As String) As String
        Dim xV As String = ""
        Dim xC As Long = CLng(Keys.Item(UCase(N)))
        Dim Col As ColMatching.Frmts = DCols(xC)
        If Col.SrcCol >= 0 Then
            Dim xS As Integer = SCols(Col.SrcCol).ColId - 1
            If xS < Flds.Length Then
                xV = Flds(xS)
            End If
        End If
        If Trim(xV) = "" Then xV = ""
        ' Same lookup as GetCellData, with the result upper-cased, so a lower-case p in an
        ' accounts office reference still passes the pattern check.
        Return UCase(xV)
    End Function
    Private Function GetCellDataDt(Flds() As String, N As String, CSV As Boolean) As String
        Dim xV As String = ""
        Dim xC As Long = CLng(Keys.Item(UCase(N)))
        Dim Col As ColMatching.Frmts = DCols(xC)
        If Col.SrcCol >= 0 Then
            Dim xS As Integer = SCols(Col.SrcCol).ColId - 1
            If xS < Flds.Length Then
                xV = Flds(xS)
            End If
            ' Only CSV dates are rebuilt through GenDateString; Excel dates are taken as written
            ' to the text file. The rebuild runs on the raw value, before the whitespace check.
            If CSV = True Then xV = GenDateString(xV, CSV_DateForm)
        End If
        If Trim(xV) = "" Then xV = ""
        Return xV
    End Function
    'validate row
    Private Function Validate(ByRef R As prRows, ByRef Ri As Integer, ByRef E() As Exceptions, ByRef EC As Integer, STK As Dictionary(Of String, String), IDDict As Dictionary(Of String, String)) As Boolean
        ' A row counts as an update when its office number/reference key is already in IDDict.
        ' Updates may leave the payroll name and accounts office reference blank, because
        ' ImportData keeps stored values for blank fields. E1 stays True, so every message carries
        ' the office number and reference.
        Dim IsNew As Boolean = True
        Dim OK As Boolean = True
        Dim E1 As Boolean = True
        Dim ErMsg As String
        'Check if new
        Dim ID As String = R.HMRCOfficeNo & "/" & R.HMRCOfficeRef
        If IDDict.ContainsKey(ID) Then
            IsNew = False

        End If
        'mandatory fields
        If Trim(R.PayrollName) = "" Then
            ' A missing name is an error only for a new payroll.
            If IsNew = True Then
                AddExc(E, EC, GetID(E1, R, Ri), "Missing Payroll Name.")
                OK = False
            End If
        End If

        ' The office number must match a three-digit pattern, such as "123".
        If ValidString(R.HMRCOfficeNo, 3, 3, "[0-9][0-9][0-9]") = False Then
            AddExc(E, EC, GetID(E1, R, Ri), "Invalid HMRC Office Number.")
            OK = False
        End If
        ' A slash is what joins number and reference into the ID key, for example "123" and
        ' "AB456" give "123/AB456". A slash or backslash inside the reference is therefore
        ' rejected.
        If Trim(R.HMRCOfficeRef) = "" OrElse R.HMRCOfficeRef.Contains("/") OrElse R.HMRCOfficeRef.Contains("\") Then
            AddExc(E, EC, GetID(E1, R, Ri), "Invalid PAYE reference.")
            OK = False
        End If
        ' Required for new payrolls, and checked for updates only when given. The pattern is 3
        ' digits, P, a letter, 7 digits, then a digit or X, 13 characters in all, for example
        ' "123PA0001234X".
        If IsNew = True Or R.TaxRef <> "" Then
            'use length and match RegEx
            If ValidString(R.TaxRef, 13, 13, "[0-9]{3}P[A-Z][0-9]{7}[0-9X]") = False Then
                AddExc(E, EC, GetID(E1, R, Ri), "Invalid Employer Accounts Office Reference. This should either be in the format ""999PX99999999"" or ""999PX9999999X"".")
                OK = False
            End If
        End If
        ErMsg = ""
        ' ValidUTR supplies the message text through ErMsg, which is why ErMsg is cleared first.
        If Trim(R.SelfAssUnTaxRef) <> "" AndAlso ValidUTR(R.SelfAssUnTaxRef, "Self Assessment Unique Tax Reference", ErMsg) = False Then
            AddExc(E, EC, GetID(E1, R, Ri), ErMsg)
            OK = False
        End If
        If Trim(R.CorpTaxRef) <> "" AndAlso ValidUTR(Trim(R.CorpTaxRef), "Corporation Tax Reference", ErMsg) = False Then
            AddExc(E, EC, GetID(E1, R, Ri), ErMsg)
            OK = False
        End If
        ' Either tax reference may be given, but not both at once.
        If R.SelfAssUnTaxRef <> "" And R.CorpTaxRef <> "" Then
            AddExc(E, EC, GetID(E1, R, Ri), "Only the Self Assessment Unique Tax Reference or the Corporation Tax Reference can be entered.")
            OK = False
        End If
        '   check sender type
        If R.senderType <> "" Then
            ' A match ignores case and surrounding spaces.
            If STK.ContainsKey(UCase(Trim(R.senderType))) Then
                ' R is ByRef and Validation passes the array element, so the stored spelling from
                ' the XML is written back into the row that later becomes part of Rows.
                R.senderType = STK.Item(UCase(Trim(R.senderType)))
            Else
                AddExc(E, EC, GetID(E1, R, Ri), "Invalid Sender Type.")
                OK = False
            End If
        End If

        ' Sender ID and password are required for updates as well as new payrolls.
        If Trim(R.SenderID) = "" Then
            AddExc(E, EC, GetID(E1, R, Ri), "Missing Sender ID.")
            OK = False
        End If
        If Trim(R.SenderPassword) = "" Then
            AddExc(E, EC, GetID(E1, R, Ri), "Missing Sender Password.")
            OK = False
        End If
        'validate optional fields
        'title
        If Not ValidTitle(R.ContactTtl) Then
            AddExc(E, EC, GetID(E1, R, Ri), "Invalid Title.")
            OK = False
        End If
        If Not ValidFore1(R.ContactFore1) Then
            AddExc(E, EC, GetID(E1, R, Ri), "Invalid Forename 1.")
            OK = False
        End If
        If Not ValidFore2(R.ContactFore2) Then
            AddExc(E, EC, GetID(E1, R, Ri), "Invalid Forename 2.")
            OK = False
        End If
        If Not ValidSur(R.ContactSur) Then
            AddExc(E, EC, GetID(E1, R, Ri), "Invalid Surname.")
            OK = False
        End If
        ' The two checks here require a surname and at least one forename together, or neither.
        If R.ContactSur <> "" And R.ContactFore1 = "" And R.ContactFore2 = "" Then
            AddExc(E, EC, GetID(E1, R, Ri), "A forename is required if the surname is supplied")
            OK = False
        End If
        If R.ContactSur = "" And (R.ContactFore1 <> "" Or R.ContactFore2 <> "") Then
            AddExc(E, EC, GetID(E1, R, Ri), "Surname is required if a forename is supplied")
            OK = False
        End If
        If Not ValidTelno(R.contactTelNo) Then
            AddExc(E, EC, GetID(E1, R, Ri), "Invalid Telephone Number.")
            OK = False
        End If

        If Not validYesNo(R.SchemeCeased) Then
            AddExc(E, EC, GetID(E1, R, Ri), "Invalid Scheme Ceased.")
            OK = False
        End If

        ' For CSV input, GenDateString leaves placeholders such as "YYYY" where digits were
        ' missing, and IsDate rejects those values here.
        If (R.DataSchemeCeased <> "" AndAlso Not IsDate(R.DataSchemeCeased)) Then
            AddExc(E, EC, GetID(E1, R, Ri), "Invalid Date Scheme Ceased.")
            OK = False
        End If

        ' A ceased date is allowed only when Scheme Ceased is blank or reads as true through SToB.
        If R.SchemeCeased <> "" And SToB(R.SchemeCeased) = False And R.DataSchemeCeased <> "" Then
            AddExc(E, EC, GetID(E1, R, Ri), "Date Scheme Ceased should be blank if Scheme Ceased = 'No'.")
            OK = False
        End If

        ' The same IsPayroll test as in LoadFormats and GetRow, so these fields are checked only
        ' when they were read.
        If IsPayroll = True Then
            If Not validYesNo(R.AppLevyRepReq) Then
                AddExc(E, EC, GetID(E1, R, Ri), "Invalid Apprentice Levy Report Required.")
                OK = False
            End If

            If Not ValidAmtPence(R.AppLevyConCompAll, 8) Then
                AddExc(E, EC, GetID(E1, R, Ri), "Invalid Apprentice Levy Connected Company Allowance.")
                OK = False
            End If

            If Not validYesNo(R.SmllEmpRecRate) Then
                AddExc(E, EC, GetID(E1, R, Ri), "Invalid Small Employer Recovery Rate.")
                OK = False
            End If
        End If
        Return OK
    End Function
    'This routine returns a string containg the record # and payroll
    Public Function GetID(SF As Boolean, R As prRows, Ri As Integer) As String
        ' Builds "row:number/reference". The slash appears only when both parts are present, and
        ' the colon only when at least one is present. For example, row 4 with "123" and "AB456"
        ' gives "4:123/AB456", with only "AB456" gives "4:AB456", and with neither gives "4".
        Dim S As String = Ri
        If SF = True Then
            Dim M As String = ""
            If R.HMRCOfficeNo <> "" And R.HMRCOfficeRef <> "" Then
                M = "/"
            End If
            M = R.HMRCOfficeNo & M & R.HMRCOfficeRef
            If M <> "" Then M = ":" & M
            S &= M
        End If
        Return S
    End Function
#End Region
    Private Sub AddExc(ByRef E() As Exceptions, ByRef EC As Integer, ByRef R As String, ByRef M As String)
        ' Grows the array by one entry for each message.
        ReDim Preserve E(EC)
        E(EC) = New Exceptions
        E(EC).R = R
        E(EC).Msg = M
        EC += 1
    End Sub

    ''' <summary>
    ''' Clears every link between SCols and DCols, then rebuilds the DCols side from the pairing
    ''' list view. Each item's Tag gives the DCols index. The first subitem's Tag gives the SCols
    ''' index, used only when that subitem shows a name; otherwise -1 is stored.
    ''' </summary>
    Public Overrides Sub GetResData(ByRef lv As ListView)
        'Refreshes col-header references prior to calling importing
        Dim x As Integer

        ' FID is reset for every source column, and the loop below restores only DCols.SrcCol and
        ' SrcName.
        For x = 0 To SC - 1
            SCols(x).FID = -1
        Next
        For x = 0 To DC - 1
            DCols(x).SrcCol = -1
            DCols(x).SrcName = ""
        Next

        For x = 0 To lv.Items.Count - 1
            Dim xFld As Integer = CInt(Val(lv.Items(x).Tag))
            Dim xCol As Integer = -1
            If lv.Items(x).SubItems.Count > 0 Then
                If lv.Items(x).SubItems(1).Text <> "" Then
                    xCol = CInt(Val(lv.Items(x).SubItems(1).Tag))
                End If
            End If
            DCols(xFld).SrcName = lv.Items(x).SubItems(1).Text
            DCols(xFld).SrcCol = xCol
        Next

    End Sub

    ''' <summary>
    ''' Only source columns count: it returns True when each one was matched to a target, even if
    ''' some targets remain unpaired. With no source columns at all, it also returns True.
    ''' </summary>
    Private Function PerfectMatch() As Boolean
        'Checks if every field in the framework is allocated with a col
        Dim IsPerfect As Boolean = True

        For xC As Integer = 0 To SC - 1
            If SCols(xC).FID = -1 Then
                IsPerfect = False
                Exit For
            End If
        Next
        Return IsPerfect
    End Function

    Private Function ValidRow(Fld() As String) As Boolean
        'Access column "Include"
        Dim rtn As Boolean = False
        'checks includecol and blank row

        'Is it a blank row
        If Not Fld Is Nothing Then
            ' A row with at least one non-empty field is not blank.
            For x As Integer = 0 To UBound(Fld)
                If Fld(x) <> "" Then
                    rtn = True
                    Exit For
                End If
            Next
        End If
        If rtn = True AndAlso HSCol > -1 Then
            Dim C As String = ""
            ' A row too short to reach the include column is judged on "", which is passed to
            ' SToB.
            If HSCol <= UBound(Fld) Then
                C = Fld(HSCol)
            End If
            Return SToB(C)
        End If
        Return rtn
    End Function
#End Region
#Region " Import Data"
    ''' <summary>
    ''' Confirms the new and update counts with the user, then saves every row in Rows in order.
    ''' Returns False if the user declines or if any step throws; rows already passed to SavePayroll
    ''' before a failure are not revisited here.
    ''' </summary>
    Public Overloads Function ImportData() As Boolean
        Dim R As Boolean = False
        Dim NoMtch As Integer = 0
        Dim NoNon As Integer = 0
        Try
            Dim con As DataConnection.ConnectionObj = DataCon.Opencon
            'Get matches
            GetMatches(con, NoMtch, NoNon)
            'confirm with user
            Dim SB As New StringBuilder
            SB.AppendFormat("{0} payrolls to import.  {1} payrolls to update.  Do you wish to continue?", NoNon, NoMtch)
            If MsgBox(SB.ToString, vbQuestion + vbYesNo + vbDefaultButton2, "   Import Payrolls") = MsgBoxResult.Yes Then
                ' Sets the tax year end to 5 April of the current year, or of the next year if
                ' that date has passed. Run on 10 May, this gives the following 5 April. Run on 5
                ' April itself, the date is not earlier than today, so it stays.
                Dim dtTaxyrEnd As Date = Now()
                dtTaxyrEnd = New Date(dtTaxyrEnd.Year, 4, 5)
                If dtTaxyrEnd < Now.Date Then
                    dtTaxyrEnd = dtTaxyrEnd.AddYears(1)
                End If
                ' The progress bar is restarted with one step per row to save.
                PB.Maximum = 0
                IncPBMax(RC)
                For xR As Integer = 0 To RC - 1
                    'initialise the variables
                    Dim PR As Payroll = DataCon.GetPayroll(Rows(xR).MatchToID, con)

                    ' MatchToID is 0 for rows that GetMatches did not match. From here on, a value
                    ' is written only when the file gives one, so blank cells keep an existing
                    ' payroll's stored values.
                    If Trim(Rows(xR).PayrollName) <> "" Then PR.payrollName = Rows(xR).PayrollName
                    If Trim(Rows(xR).HMRCOfficeName) <> "" Then PR.HMRCOfficeName = Rows(xR).HMRCOfficeName
                    If Trim(Rows(xR).HMRCOfficeNo) <> "" Then PR.HMRCOfficeNo = Rows(xR).HMRCOfficeNo
                    If Trim(Rows(xR).HMRCOfficeRef) <> "" Then PR.HMRCOfficeRef = Rows(xR).HMRCOfficeRef
                    If Trim(Rows(xR).TaxRef) <> "" Then PR.TaxRef = Rows(xR).TaxRef
                    If Trim(Rows(xR).SelfAssUnTaxRef) <> "" Then PR.SelfAssUnTaxRef = Rows(xR).SelfAssUnTaxRef
                    If Trim(Rows(xR).CorpTaxRef) <> "" Then PR.CorpTaxRef = Rows(xR).CorpTaxRef
                    If Trim(Rows(xR).senderType) <> "" Then PR.senderType = Rows(xR).senderType
                    ' Sender ID and password are trimmed and passed through AdvSettings.StringEnc
                    ' before they are stored.
                    If Trim(Rows(xR).SenderID) <> "" Then PR.SenderID = AdvSettings.StringEnc(Trim(Rows(xR).SenderID))
                    If Trim(Rows(xR).SenderPassword) <> "" Then PR.SenderPassword = AdvSettings.StringEnc(Trim(Rows(xR).SenderPassword))
                    ' Contact name parts are written as a group whenever any part is given, so
                    ' blank parts in that row clear the stored ones.
                    If Trim(Rows(xR).ContactTtl) <> "" Or Trim(Rows(xR).ContactFore1) <> "" Or Trim(Rows(xR).ContactFore2) <> "" Or Trim(Rows(xR).ContactSur) <> "" Then
                        PR.ContactTtl = Rows(xR).ContactTtl
                        PR.ContactFore1 = Rows(xR).ContactFore1
                        PR.ContactFore2 = Rows(xR).ContactFore2
                        PR.ContactSur = Rows(xR).ContactSur
                    End If
                    If Trim(Rows(xR).contactTelNo) <> "" Then PR.contactTelNo = Rows(xR).contactTelNo
                    If Trim(Rows(xR).empName) <> "" Then PR.empName = Rows(xR).empName
                    ' Address lines and postcode are written as a group in the same way as the
                    ' contact name.
                    If Trim(Rows(xR).empAddress1) <> "" Or Trim(Rows(xR).empAddress2) <> "" Or Trim(Rows(xR).empAddress3) <> "" Or Trim(Rows(xR).empAddress4) <> "" Or Trim(Rows(xR).empPostcode) <> "" Then
                        PR.empAddress1 = Rows(xR).empAddress1
                        PR.empAddress2 = Rows(xR).empAddress2
                        PR.empAddress3 = Rows(xR).empAddress3
                        PR.empAddress4 = Rows(xR).empAddress4
                        PR.empPostcode = Rows(xR).empPostcode
                    End If
                    ' Ceased is stored as "yes" or "", and is left alone when the cell is blank.
                    If Rows(xR).SchemeCeased <> "" Then
                        If SToB(Rows(xR).SchemeCeased) = True Then
                            PR.Ceased = "yes"
                        Else
                            PR.Ceased = ""
                        End If
                    End If
                    ' When Scheme Ceased reads as false, any stored date is cleared; otherwise a
                    ' given date is converted with toDBDt.
                    If Rows(xR).SchemeCeased <> "" AndAlso SToB(Rows(xR).SchemeCeased) = False Then
                        PR.DateCeased = ""
                    ElseIf Rows(xR).DataSchemeCeased <> "" Then
                        PR.DateCeased = toDBDt(Rows(xR).DataSchemeCeased)
                    End If
                    ' A new payroll (ID 0 or below) that has no EAClaimed value gets "No".
                    If PR.ID <= 0 And PR.EAClaimed = "" Then
                        PR.EAClaimed = "No"
                    End If
                    If IsPayroll = True Then
                        ' Only rows that matched no existing payroll get the tax year end worked
                        ' out above.
                        If Rows(xR).MatchToID = 0 Then
                            PR.CurrTaxYrEndDate = FormatXD(dtTaxyrEnd)
                        End If
                        ' The stored flag is the reverse of the column: "report required" true
                        ' stores ALNotReq as "", and false stores "yes".
                        If Rows(xR).AppLevyRepReq <> "" Then
                            If SToB(Rows(xR).AppLevyRepReq) = True Then
                                PR.ALNotReq = ""
                            Else
                                PR.ALNotReq = "yes"
                            End If
                        End If
                        If Rows(xR).AppLevyConCompAll <> "" Then PR.ALConCompLevyAll = FormatC2(Rows(xR).AppLevyConCompAll)
                        If Rows(xR).SmllEmpRecRate <> "" Then
                            If SToB(Rows(xR).SmllEmpRecRate) = True Then
                                PR.SmallEmpStatRecRate = "yes"
                            Else
                                PR.SmallEmpStatRecRate = ""
                            End If
                        End If

                    End If
                    ' Every saved payroll, new or updated, has DoNotSubmit set to False.
                    PR.DoNotSubmit = False

                    DataCon.SavePayroll(PR, con)
                    Application.DoEvents()
                    IncPB()
                Next
                InitPB(False)
                R = True
                MsgBox("Import Complete", vbInformation, "   Import Payrolls")
            End If
        Catch ex As Exception
            ' Any failure, including one from SavePayroll, is shown to the user rather than
            ' thrown.
            MsgBox(ex.Message, vbExclamation, "   Error Occured Whilst Importing Payrolls")
            R = False
        End Try
        Return R
    End Function

    Private Sub GetMatches(con As DataConnection.ConnectionObj, ByRef NoM As Integer, ByRef NoN As Integer)
        NoM = 0
        NoN = 0
        ' The dictionary is read again at import time, so it reflects payrolls saved since
        ' validation.
        Dim xlst As Dictionary(Of String, String) = DataCon.PopulatePRList(con)
        For X As Integer = 0 To RC - 1
            ' Uses the same number/reference key format as Validate.
            Dim ID As String = Rows(X).HMRCOfficeNo & "/" & Rows(X).HMRCOfficeRef
            If xlst.ContainsKey(ID) = True Then
                ' A stored ID that cLngS cannot convert becomes 0, but the row is still counted as
                ' an update.
                Rows(X).MatchToID = cLngS(xlst(ID))
                NoM += 1
            Else
                Rows(X).MatchToID = 0
                NoN += 1
            End If
        Next
    End Sub

    Private Function cLngS(S As String) As Long
        Try
            ' Any conversion failure gives 0 instead of an exception.
            Return CLng(S)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    'Routines to reorganise dates (required for sql statements)
    Public Function GenDateString(S As String, F As String) As String
        ' Takes the digits at the positions where yyyy, mm and dd appear in F, found
        ' case-insensitively. InStr and Mid are both 1-based, so each position carries over
        ' directly, but this only works when the value has the same fixed width as the format. For
        ' example, F "dd/mm/yyyy" and S "05/04/2024" give "2024-04-05".
        Dim GDS As String
        If Trim(S) <> "" Then
            Dim yI As Integer = InStr(F, "yyyy", CompareMethod.Text)
            Dim yS As String = ""
            If yI > 0 Then
                yS = Mid(S, yI, 4)
            End If
            ' A part that is not all digits is replaced by a placeholder such as "YYYY", so that
            ' IsDate fails later in Validate.
            If Not yS Like "[0-9][0-9][0-9][0-9]" Then
                yS = "YYYY"
            End If
            Dim mI As Integer = InStr(F, "mm", CompareMethod.Text)
            Dim mS As String = ""
            If mI > 0 Then
                mS = Mid(S, mI, 2)
            End If
            If Not mS Like "[0-9][0-9]" Then
                mS = "MM"
            End If
            Dim dI As Integer = InStr(F, "dd", CompareMethod.Text)
            Dim dS As String = ""
            If dI > 0 Then
                dS = Mid(S, dI, 2)
            End If
            If Not dS Like "[0-9][0-9]" Then
                dS = "DD"
            End If
            GDS = yS & "-" & mS & "-" & dS
        Else
            ' A blank or whitespace-only value is returned unchanged.
            GDS = S
        End If

        Return GDS
    End Function

    Protected Function GetFileEncoding(ByVal srcFile As String) As System.Text.Encoding
        Dim rtn = System.Text.Encoding.Default

        ' The stream is opened only to read the first bytes and is closed straight away;
        ' TextFieldParser opens the file again afterwards.
        Dim stream As New IO.FileStream(srcFile, FileMode.Open, FileAccess.Read)
        ' VB sizes this array with an upper bound of 5, so it holds 6 bytes; only the first 5 are
        ' read.
        Dim file_bytes(5) As Byte
        stream.Read(file_bytes, 0, 5)
        stream.Close()

        ' The branches test known byte-order marks in turn, and the first match wins. A file whose
        ' first bytes match none of them keeps Encoding.Default.
        If file_bytes(0) = &HEF And file_bytes(1) = &HBB And file_bytes(2) = &HBF Then
            ' UTF-8.
            rtn = System.Text.Encoding.UTF8

        ElseIf file_bytes(0) = &HFE And file_bytes(1) = &HFF Then
            ' UTF-16, big-endian.
            rtn = System.Text.Encoding.BigEndianUnicode

        ElseIf file_bytes(0) = &H0 And file_bytes(1) = &H0 And _
            file_bytes(2) = &HFE And file_bytes(3) = &HFF Then
            ' UTF-32, big-endian.
            rtn = New System.Text.UTF32Encoding(True, True)

        ElseIf file_bytes(0) = &H2B And file_bytes(1) = &H2F And _
            file_bytes(2) = &H76 Then
            'UTF-7
            rtn = System.Text.Encoding.UTF7

        End If

        Return rtn
    End Function
#End Region
End Class
