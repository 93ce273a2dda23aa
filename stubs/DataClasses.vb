' Stand-in for the payroll program's VELROLIXDataClasses library, which is not to be had here:
' the payroll record that cPRImport.ImportData fills, and the IIf that it calls.
Namespace VELROLIXDataClasses

    Public Class Payroll
        Public ID As Long
        Public payrollName As String = ""
        Public HMRCOfficeName As String = ""
        Public HMRCOfficeNo As String = ""
        Public HMRCOfficeRef As String = ""
        Public TaxRef As String = ""
        Public SelfAssUnTaxRef As String = ""
        Public CorpTaxRef As String = ""
        Public senderType As String = ""
        Public SenderID As String = ""
        Public SenderPassword As String = ""
        Public ContactTtl As String = ""
        Public ContactFore1 As String = ""
        Public ContactFore2 As String = ""
        Public ContactSur As String = ""
        Public contactTelNo As String = ""
        Public empName As String = ""
        Public empAddress1 As String = ""
        Public empAddress2 As String = ""
        Public empAddress3 As String = ""
        Public empAddress4 As String = ""
        Public empPostcode As String = ""
        Public Ceased As String = ""
        Public DateCeased As String = ""
        Public EAClaimed As String = ""
        Public CurrTaxYrEndDate As String = ""
        Public ALNotReq As String = ""
        Public ALConCompLevyAll As String = ""
        Public SmallEmpStatRecRate As String = ""
        Public DoNotSubmit As Boolean
    End Class

    Public Module GlobalProcs

        Public Function IIf(ByVal B As Boolean, ByVal S1 As Integer, ByVal S2 As Integer) As Integer
            If B Then Return S1
            Return S2
        End Function

    End Module

End Namespace
