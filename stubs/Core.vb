' Stand-in for Office's Microsoft.Office.Core library, which is not to be had here: the encoding
' that cPRImport gives a workbook's web options.
Namespace Microsoft.Office.Core

    Public Enum MsoEncoding
        msoEncodingUTF8 = 65001
    End Enum

End Namespace
