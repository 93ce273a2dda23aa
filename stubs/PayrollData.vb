' Stand-in for the payroll program's VELROLIXPayrollData library, which is not to be had here:
' the conversions that the importer calls, and the payroll store, kept as one XML file.
Imports System.IO
Imports System.Xml.Serialization
Imports VELROLIXDataClasses

Namespace VELROLIXPayrollData

    Public Module GlobalProcs

        ''' <summary>An amount with two decimals and no thousands separator; "" and text that is
        ''' not a number come back unchanged.</summary>
        Public Function FormatC2(ByVal S As String) As String
            Dim D As Decimal
            If Decimal.TryParse(S, D) Then Return D.ToString("0.00")
            Return S
        End Function

        ''' <summary>True for the true forms that validYesNo accepts, in any case.</summary>
        Public Function SToB(ByVal S As String) As Boolean
            Select Case UCase(S)
                Case "TRUE", "T", "YES", "Y", "1"
                    Return True
            End Select
            Return False
        End Function

        ''' <summary>A date as the store holds it.</summary>
        Public Function toDBDt(ByVal S As String) As String
            Return FormatXD(CDate(S))
        End Function

        Public Function FormatXD(ByVal D As Date) As String
            Return D.ToString("yyyy-MM-dd")
        End Function

    End Module

    Public Class DataConnection

        Private ReadOnly StoreFile As String
        Private Shared ReadOnly Serializer As New XmlSerializer(GetType(Payroll()))

        ''' <summary>The payrolls as read from the store file when the connection was opened.</summary>
        Public Class ConnectionObj
            Friend ReadOnly Payrolls As New List(Of Payroll)
        End Class

        ''' <summary>A missing file is an empty store; it is created when first saved.</summary>
        Public Sub New(ByVal fStoreFile As String)
            StoreFile = fStoreFile
        End Sub

        Public Function Opencon() As ConnectionObj
            Dim con As New ConnectionObj
            If File.Exists(StoreFile) Then
                Using S As Stream = File.OpenRead(StoreFile)
                    con.Payrolls.AddRange(CType(Serializer.Deserialize(S), Payroll()))
                End Using
            End If
            Return con
        End Function

        ''' <summary>"HMRCOfficeNo/HMRCOfficeRef" of each stored payroll to its ID as text.</summary>
        Public Function PopulatePRList(ByVal con As ConnectionObj) As Dictionary(Of String, String)
            If con Is Nothing Then con = Opencon()
            Dim L As New Dictionary(Of String, String)
            For Each PR As Payroll In con.Payrolls
                L(PR.HMRCOfficeNo & "/" & PR.HMRCOfficeRef) = CStr(PR.ID)
            Next
            Return L
        End Function

        ''' <summary>The stored payroll, or a new one with ID 0 when ID is 0.</summary>
        Public Function GetPayroll(ByVal ID As Long, ByVal con As ConnectionObj) As Payroll
            If ID = 0 Then Return New Payroll
            Return con.Payrolls.Find(Function(P) P.ID = ID)
        End Function

        ''' <summary>A payroll with no ID gets the next one and is added; else it replaces the stored
        ''' payroll of its ID. The store file is written and the ID returned.</summary>
        Public Function SavePayroll(ByVal PR As Payroll, ByVal con As ConnectionObj) As Long
            If PR.ID <= 0 Then PR.ID = 1 + con.Payrolls.Select(Function(P) P.ID).DefaultIfEmpty(0).Max()
            Dim i As Integer = con.Payrolls.FindIndex(Function(P) P.ID = PR.ID)
            If i < 0 Then
                con.Payrolls.Add(PR)
            Else
                con.Payrolls(i) = PR
            End If
            Using S As Stream = File.Create(StoreFile)
                Serializer.Serialize(S, con.Payrolls.ToArray())
            End Using
            Return PR.ID
        End Function

    End Class

End Namespace
