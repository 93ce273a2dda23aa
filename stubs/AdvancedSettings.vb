' Stand-in for the payroll program's VELROLIXAdvancedSettings library, which is not to be had
' here: the advanced settings that the importer reads.
Imports System.Security.Cryptography
Imports System.Text

Namespace VELROLIXAdvancedSettings

    Public Class AdvSettings

        ''' <summary>The date format of CSV files; cPRImport.GenDateString applies it.</summary>
        Public Property DateFormat As String = "dd/mm/yyyy"

        ''' <summary>S encrypted for storage with the user's data protection key, as Base64.</summary>
        Public Function StringEnc(ByVal S As String) As String
            Dim Data As Byte() = ProtectedData.Protect(Encoding.UTF8.GetBytes(S), Nothing, DataProtectionScope.CurrentUser)
            Return Convert.ToBase64String(Data)
        End Function

    End Class

End Namespace
