Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Files and objects that the tests share, joined as RefsCol joins them.</summary>
Public Module Fixture
    ''' <summary>Payrolls with an Include column: two kept, one excluded and a blank row.</summary>
    Public Const PayrollsCsv As String =
        "Include,HMRCOfficeNo,HMRCOfficeRef,PayrollName,TaxRef,senderType,SenderID,SenderPassword,ContactTtl,ContactFore1,ContactSur,contactTelNo,empAddress1,empPostcode,Scheme Ceased,Date Scheme Ceased,Apprentice Levy Report Required,Apprentice Levy Connected Company Allowance,Small Employer Recovery Rate" & vbLf &
        "Y,123,ab456,Alpha,123PA00012345,employer,S1,P1,Mr,John,Smith,01234 567890,1 High St,AB1 2CD,Y,31/05/2020,Y,15000,N" & vbLf &
        "N,124,CD789,Beta,123PA00012346,Agent,S2,P2,,,,,,,,,,," & vbLf &
        ",,,,,,,,,,,,,,,,,," & vbLf &
        "yes,125,EF012,Gamma,123PA00012347,Agent,S3,P3,,,,,,,N,,N,,Y" & vbLf

    Public ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "DorvoNo.Tests", Guid.NewGuid().ToString("N"))).FullName & Path.DirectorySeparatorChar
    Public ReadOnly OutputFolder As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar

    Public Function WriteFile(ByVal Name As String, ByVal Text As String) As String
        File.WriteAllText(Folder & Name, Text)
        Return Folder & Name
    End Function

    ''' <summary>A copy, in the shared folder, of a file from tests/data.</summary>
    Public Function Data(ByVal Name As String) As String
        File.Copy(Path.Combine(OutputFolder, "data", Name), Folder & Name, True)
        Return Folder & Name
    End Function

    ''' <summary>A payroll store on a new file.</summary>
    Public Function NewStore() As VELROLIXPayrollData.DataConnection
        Return New VELROLIXPayrollData.DataConnection(Folder & Guid.NewGuid().ToString("N") & ".xml")
    End Function

    ''' <summary>The importer as RefsCol.Validate builds it for a CSV document.</summary>
    Public Function NewImporter(ByVal AppRef As String, ByVal Store As VELROLIXPayrollData.DataConnection, Optional ByVal IncHdrs As Boolean = True) As cPRImport
        Dim Adv As New VELROLIXAdvancedSettings.AdvSettings
        Dim Imp As New cPRImport(Adv, Store, OutputFolder, AppRef, "")
        Imp.PB = New ProgressBar
        Imp.Lbl = New Label
        Imp.CSV_Delimeter = ","
        Imp.CSV_IncHdrs = IncHdrs
        Imp.CSV_DateForm = Adv.DateFormat
        Imp.CSV_DataEnc = True
        Return Imp
    End Function

    ''' <summary>A RefsCol as the payroll program creates it, on the given store.</summary>
    Public Function NewRefsCol(ByVal Store As VELROLIXPayrollData.DataConnection) As RefsCol
        Return New RefsCol(OutputFolder, Folder & "user.xml", New VELROLIXAdvancedSettings.AdvSettings, Folder, Store, OutputFolder, "PRBASIC1")
    End Function

    ''' <summary>RefsCol.Validate with the windows it opens answered in turn.</summary>
    Public Function Validate(ByVal Refs As RefsCol, ByVal ParamArray Answers() As Action(Of Form)) As List(Of String)
        Return Modal.Run(Sub() Refs.Validate(New ProgressBar, New Label), Answers)
    End Function
End Module
