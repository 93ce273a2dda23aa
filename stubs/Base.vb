' Stand-in for the payroll program's VELROLIXBase library, which is not to be had here: the base
' of the importers, its progress bar, and the matching of file columns to import fields.
Imports System.IO
Imports Microsoft.Office.Interop

Namespace VELROLIXBase

    Public MustInherit Class _IImport

        Public PB As ProgressBar
        Public Lbl As Label
        Public DCols() As ColMatching.Frmts
        ''' <summary>The include column's header, upper case with spaces removed.</summary>
        Public ReadOnly UCheckIncludeCol As String = "INCLUDE"

        ''' <summary>A new temporary file path, not yet existing, for a sheet's text copy.</summary>
        Public ReadOnly Property CSVFileName As String
            Get
                Return Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".txt")
            End Get
        End Property

        ''' <summary>True: the bar at 0 with maximum 0; False: the bar back to 0.</summary>
        Public Sub InitPB(ByVal Start As Boolean)
            PB.Value = 0
            If Start Then PB.Maximum = 0
        End Sub

        Public Sub IncPBMax(ByVal N As Integer)
            PB.Maximum = Math.Max(0, PB.Maximum + N)
        End Sub

        Public Sub IncPB(Optional ByVal N As Integer = 1)
            PB.Value = Math.Min(PB.Maximum, PB.Value + N)
        End Sub

        ''' <summary>Gives the sheet's date columns a format whose text IsDate and toDBDt read.</summary>
        Public Sub FormatDateSSCol(ByVal ws As Excel.Worksheet, ByVal Cols As List(Of Integer))
            For Each C As Integer In Cols
                ws.Columns(C).NumberFormat = "yyyy-mm-dd"
            Next
        End Sub

        ''' <summary>Reads back the pairings of fields and columns made in frmColHdrs.</summary>
        Public MustOverride Sub GetResData(ByRef lv As ListView)

    End Class

    Public Module ColMatching

        ''' <summary>One import field: the header names it accepts, and the column matched to it
        ''' (SrcCol, an index into the importer's columns, -1 while unmatched).</summary>
        Public Structure Frmts
            Public Nm As String
            Public Names() As String
            Public SrcName As String
            Public SrcCol As Integer
            Public IsDate As Boolean
        End Structure

        Public Sub AddFrmt(ByRef DCols() As Frmts, ByRef DC As Integer, ByVal Keys As Collection, ByVal Nm As String, ByVal Names() As String)
            AddField(DCols, DC, Keys, Nm, Names, False)
        End Sub

        Public Sub AddDFrmt(ByRef DCols() As Frmts, ByRef DC As Integer, ByVal Keys As Collection, ByVal Nm As String, ByVal Names() As String)
            AddField(DCols, DC, Keys, Nm, Names, True)
        End Sub

        ''' <summary>Appends the field and keys its index under UCase(Nm).</summary>
        Private Sub AddField(ByRef DCols() As Frmts, ByRef DC As Integer, ByVal Keys As Collection, ByVal Nm As String, ByVal Names() As String, ByVal IsDate As Boolean)
            ReDim Preserve DCols(DC)
            DCols(DC) = New Frmts With {.Nm = Nm, .Names = Names, .SrcName = "", .SrcCol = -1, .IsDate = IsDate}
            Keys.Add(DC, UCase(Nm))
            DC += 1
        End Sub

        ''' <summary>The index of the field that accepts header N, case ignored, else -1.</summary>
        Public Function GetColID(ByVal DCols() As Frmts, ByVal N As String) As Integer
            For i As Integer = 0 To UBound(DCols)
                For Each Nm As String In DCols(i).Names
                    If String.Compare(Nm, N, True) = 0 Then Return i
                Next
            Next
            Return -1
        End Function

        ''' <summary>The sheet column numbers of the columns matched to date fields.</summary>
        Public Function GetDateCols(ByVal DCols() As Frmts, ByVal SCols() As SpreadsheetCols) As List(Of Integer)
            Dim L As New List(Of Integer)
            For Each D As Frmts In DCols
                If D.IsDate AndAlso D.SrcCol >= 0 Then L.Add(SCols(D.SrcCol).ColId)
            Next
            Return L
        End Function

    End Module

    ''' <summary>A column of the file: its header, its 1-based column and the field it matched
    ''' (FID, -1 when none).</summary>
    Public Class SpreadsheetCols
        Public Nm As String
        Public ColId As Integer
        Public FID As Integer
    End Class

    ''' <summary>A row's validation failure: the row label and the message.</summary>
    Public Class Exceptions
        Public R As String
        Public Msg As String
    End Class

End Namespace
