' Stand-in for Excel (Microsoft.Office.Interop.Excel), which is not to be had here: there is no
' Excel and no COM. A plain stand-in with only the members that src/ and _IImport call, and no
' window of its own. It reads real workbook files (.xls and .xlsx through ExcelDataReader, XML
' Spreadsheet 2003 through System.Xml), gives each cell's text, and writes a sheet as Unicode
' text. It cannot edit a cell, so a workbook is saved as it was opened.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports ExcelDataReader

Namespace Microsoft.Office.Interop.Excel

    Public Enum XlFileFormat
        xlUnicodeText = 42
    End Enum

    Public Enum XlBuiltInDialog
        xlDialogSaveAs = 5
    End Enum

    Public Class Application
        Public Property Visible As Boolean
        Public Property EnableEvents As Boolean = True
        Public ReadOnly Property Workbooks As Workbooks
        Friend ActiveWorkbook As Workbook

        Public Sub New()
            Workbooks = New Workbooks(Me)
        End Sub

        ''' <summary>Closes the workbooks, unsaved.</summary>
        Public Sub Quit()
            For Each Wb As Workbook In Workbooks.Books.ToArray()
                Wb.Close(False)
            Next
        End Sub

        Public ReadOnly Property Dialogs(ByVal Dialog As XlBuiltInDialog) As Dialog
            Get
                Return New Dialog(Me)
            End Get
        End Property
    End Class

    ''' <summary>The Save As dialog, for the active workbook.</summary>
    Public Class Dialog
        Private ReadOnly App As Application

        Friend Sub New(ByVal A As Application)
            App = A
        End Sub

        ''' <summary>On OK the workbook is saved under the chosen name and True returned.</summary>
        Public Function Show() As Boolean
            Using D As New SaveFileDialog
                D.FileName = App.ActiveWorkbook.FullName
                If D.ShowDialog() <> DialogResult.OK Then Return False
                App.ActiveWorkbook.SaveAs(D.FileName)
            End Using
            Return True
        End Function
    End Class

    Public Class Workbooks
        Private ReadOnly App As Application
        Friend ReadOnly Books As New List(Of Workbook)
        Private Added As Integer

        Friend Sub New(ByVal A As Application)
            App = A
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Books.Count
            End Get
        End Property

        ''' <summary>A new blank workbook with one empty sheet.</summary>
        Public Function Add() As Workbook
            Added += 1
            Return Adopt(New Workbook(App, "Book" & Added, Nothing, {New Worksheet("Sheet1")}))
        End Function

        Public Function Open(ByVal Filename As String, Optional ByVal UpdateLinks As Object = Nothing, Optional ByVal [ReadOnly] As Object = Nothing) As Workbook
            Dim Name As String = Path.GetFullPath(Filename)
            Try
                Dim Content As Byte() = File.ReadAllBytes(Name)
                Using S As New MemoryStream(Content)
                    Dim Sheets As List(Of Worksheet) = If(Path.GetExtension(Name).ToLower() = ".xml", ReadXmlSpreadsheet(S), ReadWorkbook(S))
                    Return Adopt(New Workbook(App, Name, Content, Sheets))
                End Using
            Catch ex As Exception
                Throw New IOException("'" & Filename & "' could not be opened: " & ex.Message, ex)
            End Try
        End Function

        Private Function Adopt(ByVal Wb As Workbook) As Workbook
            Books.Add(Wb)
            App.ActiveWorkbook = Wb
            Return Wb
        End Function

        ''' <summary>An .xls or .xlsx workbook; date cells come back as dates.</summary>
        Private Shared Function ReadWorkbook(ByVal S As Stream) As List(Of Worksheet)
            Dim Sheets As New List(Of Worksheet)
            Using R As IExcelDataReader = ExcelReaderFactory.CreateReader(S)
                Do
                    Dim WS As New Worksheet(R.Name)
                    Dim Row As Integer = 0
                    While R.Read()
                        Row += 1
                        For Col As Integer = 1 To R.FieldCount
                            WS.SetValue(Row, Col, R.GetValue(Col - 1))
                        Next
                    End While
                    Sheets.Add(WS)
                Loop While R.NextResult()
            End Using
            Return Sheets
        End Function

        ''' <summary>An XML Spreadsheet 2003 file: ss:Worksheet, ss:Table, ss:Row, ss:Cell and
        ''' ss:Data, with ss:Index honoured.</summary>
        Private Shared Function ReadXmlSpreadsheet(ByVal S As Stream) As List(Of Worksheet)
            Const SS As String = "urn:schemas-microsoft-com:office:spreadsheet"
            Dim Doc As New XmlDocument
            Doc.Load(S)
            Dim NS As New XmlNamespaceManager(Doc.NameTable)
            NS.AddNamespace("ss", SS)
            Dim Sheets As New List(Of Worksheet)
            For Each Sheet As XmlElement In Doc.SelectNodes("/ss:Workbook/ss:Worksheet", NS)
                Dim WS As New Worksheet(Sheet.GetAttribute("Name", SS))
                Dim Row As Integer = 0
                For Each RowNode As XmlElement In Sheet.SelectNodes("ss:Table/ss:Row", NS)
                    Row = If(RowNode.HasAttribute("Index", SS), CInt(RowNode.GetAttribute("Index", SS)), Row + 1)
                    Dim Col As Integer = 0
                    For Each Cell As XmlElement In RowNode.SelectNodes("ss:Cell", NS)
                        Col = If(Cell.HasAttribute("Index", SS), CInt(Cell.GetAttribute("Index", SS)), Col + 1)
                        Dim Data As XmlElement = Cell.SelectSingleNode("ss:Data", NS)
                        If Data Is Nothing Then Continue For
                        Dim V As Object = Data.InnerText
                        Select Case Data.GetAttribute("Type", SS)
                            Case "Number" : V = Double.Parse(Data.InnerText, CultureInfo.InvariantCulture)
                            Case "DateTime" : V = Date.Parse(Data.InnerText, CultureInfo.InvariantCulture)
                            Case "Boolean" : V = (Data.InnerText.Trim() = "1")
                        End Select
                        WS.SetValue(Row, Col, V)
                    Next
                Next
                Sheets.Add(WS)
            Next
            Return Sheets
        End Function
    End Class

    Public Class Workbook
        Public ReadOnly Property Application As Application
        Private m_FullName As String
        Public Property Saved As Boolean = True
        Public ReadOnly Property Worksheets As Sheets
        Public ReadOnly Property WebOptions As New WebOptions
        Friend ActiveSheet As Worksheet
        ''' <summary>The file as opened; Nothing for a new workbook.</summary>
        Private ReadOnly Content As Byte()

        ''' <summary>Raised by Save and SaveAs while the application's events are on; a handler's
        ''' Cancel stops the save.</summary>
        Public Event BeforeSave(ByVal SaveAsUI As Boolean, ByRef Cancel As Boolean)
        ''' <summary>Raised by Close while the application's events are on; a handler's Cancel stops
        ''' the close.</summary>
        Public Event BeforeClose(ByRef Cancel As Boolean)

        Friend Sub New(ByVal App As Application, ByVal Name As String, ByVal fContent As Byte(), ByVal Sheets As IList(Of Worksheet))
            Application = App
            m_FullName = Name
            Content = fContent
            Worksheets = New Sheets(Sheets)
            For Each WS As Worksheet In Sheets
                WS.Book = Me
            Next
        End Sub

        Public ReadOnly Property FullName As String
            Get
                Return m_FullName
            End Get
        End Property

        Public ReadOnly Property Sheets As Sheets
            Get
                Return Worksheets
            End Get
        End Property

        ''' <summary>A new workbook, which has no file yet, asks for one through the Save As
        ''' dialog's event.</summary>
        Public Sub Save()
            If Cancelled(Content Is Nothing) Then Return
            If Content Is Nothing Then Throw New InvalidOperationException("The workbook has no file yet: save it with SaveAs.")
            File.WriteAllBytes(FullName, Content)
            Saved = True
        End Sub

        ''' <summary>As Unicode text (xlUnicodeText) the active sheet is written, else the workbook as
        ''' it was opened.</summary>
        Public Sub SaveAs(ByVal Filename As String, Optional ByVal FileFormat As Object = Nothing)
            If Cancelled(False) Then Return
            Dim Name As String = Path.GetFullPath(Filename)
            If FileFormat IsNot Nothing AndAlso CInt(FileFormat) = XlFileFormat.xlUnicodeText Then
                WriteUnicodeText(Name)
            ElseIf Content Is Nothing Then
                Throw New NotSupportedException("The stand-in cannot write a new workbook as a spreadsheet.")
            Else
                File.WriteAllBytes(Name, Content)
            End If
            m_FullName = Name
            Saved = True
        End Sub

        Private Function Cancelled(ByVal SaveAsUI As Boolean) As Boolean
            Dim Cancel As Boolean = False
            If Application.EnableEvents Then RaiseEvent BeforeSave(SaveAsUI, Cancel)
            Return Cancel
        End Function

        ''' <summary>UTF-16 with a byte-order mark, tab-separated, from A1 to the used range's end;
        ''' a field holding a tab, a quote or a line break is quoted, its quotes doubled.</summary>
        Private Sub WriteUnicodeText(ByVal Name As String)
            Dim WS As Worksheet = If(ActiveSheet, Worksheets(1))
            Dim Used As Range = WS.UsedRange
            Using W As New StreamWriter(Name, False, Encoding.Unicode)
                For Row As Integer = 1 To Used.Rows.Count
                    Dim Fields(Used.Columns.Count - 1) As String
                    For Col As Integer = 1 To Used.Columns.Count
                        Dim T As String = WS.Cells(Row, Col).Text
                        If T.IndexOfAny({ControlChars.Tab, """"c, ControlChars.Cr, ControlChars.Lf}) >= 0 Then
                            T = """" & T.Replace("""", """""") & """"
                        End If
                        Fields(Col - 1) = T
                    Next
                    W.Write(String.Join(ControlChars.Tab, Fields) & ControlChars.CrLf)
                Next
            End Using
        End Sub

        ''' <summary>The stand-in cannot change a cell, so there is nothing for SaveChanges to
        ''' save.</summary>
        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
            Dim Cancel As Boolean = False
            If Application.EnableEvents Then RaiseEvent BeforeClose(Cancel)
            If Cancel Then Return
            Application.Workbooks.Books.Remove(Me)
            If Application.ActiveWorkbook Is Me Then Application.ActiveWorkbook = Application.Workbooks.Books.LastOrDefault()
        End Sub
    End Class

    Public Class WebOptions
        Public Property Encoding As Microsoft.Office.Core.MsoEncoding
    End Class

    ''' <summary>A workbook's sheets, numbered from 1; an index out of range throws, as in Excel.</summary>
    Public Class Sheets
        Private ReadOnly List As IList(Of Worksheet)

        Friend Sub New(ByVal L As IList(Of Worksheet))
            List = L
        End Sub

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Worksheet
            Get
                If Index < 1 OrElse Index > List.Count Then Throw New IndexOutOfRangeException("Invalid index: sheet " & Index & " of " & List.Count & ".")
                Return List(Index - 1)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property
    End Class

    Public Class Worksheet
        Public ReadOnly Property Name As String
        Friend Book As Workbook
        Private ReadOnly Values As New Dictionary(Of String, Object)
        ''' <summary>The number formats given to columns.</summary>
        Friend ReadOnly Formats As New Dictionary(Of Integer, String)
        Private LastRow As Integer = 1
        Private LastCol As Integer = 1

        Friend Sub New(ByVal fName As String)
            Name = fName
        End Sub

        Friend Sub SetValue(ByVal Row As Integer, ByVal Col As Integer, ByVal V As Object)
            If V Is Nothing OrElse TypeOf V Is DBNull OrElse V.ToString() = "" Then Return
            Values(Row & "," & Col) = V
            LastRow = Math.Max(LastRow, Row)
            LastCol = Math.Max(LastCol, Col)
        End Sub

        ''' <summary>Text as it is; a number in general form; TRUE or FALSE; a date in its column's
        ''' number format, else dd/mm/yyyy.</summary>
        Friend Function CellText(ByVal Row As Integer, ByVal Col As Integer) As String
            Dim V As Object = Nothing
            If Not Values.TryGetValue(Row & "," & Col, V) Then Return ""
            If TypeOf V Is Date Then
                Dim F As String = Nothing
                If Not Formats.TryGetValue(Col, F) Then F = "dd/mm/yyyy"
                Return CDate(V).ToString(F.Replace("m", "M"))
            ElseIf TypeOf V Is Boolean Then
                Return If(CBool(V), "TRUE", "FALSE")
            ElseIf TypeOf V Is Double Then
                Return CDbl(V).ToString("0.##########")
            End If
            Return V.ToString()
        End Function

        Public Sub [Select]()
            Activate()
        End Sub

        Public Sub Activate()
            Book.ActiveSheet = Me
            Book.Application.ActiveWorkbook = Book
        End Sub

        ''' <summary>A cell by its A1 address.</summary>
        Public ReadOnly Property Range(ByVal Cell As String) As Range
            Get
                Dim M As Match = Regex.Match(Cell.ToUpper(), "^([A-Z]+)([0-9]+)$")
                If Not M.Success Then Throw New ArgumentException("Not a cell address: " & Cell)
                Dim Col As Integer = 0
                For Each Ch As Char In M.Groups(1).Value
                    Col = Col * 26 + AscW(Ch) - AscW("A"c) + 1
                Next
                Dim Row As Integer = CInt(M.Groups(2).Value)
                Return New Range(Me, Row, Col, Row, Col)
            End Get
        End Property

        Public ReadOnly Property Cells(ByVal Row As Integer, ByVal Col As Integer) As Range
            Get
                Return New Range(Me, Row, Col, Row, Col)
            End Get
        End Property

        Public ReadOnly Property Columns(ByVal Col As Integer) As Range
            Get
                Return New Range(Me, 1, Col, 1048576, Col)
            End Get
        End Property

        ''' <summary>From A1 to the last row and column holding a value.</summary>
        Public ReadOnly Property UsedRange As Range
            Get
                Return New Range(Me, 1, 1, LastRow, LastCol)
            End Get
        End Property
    End Class

    ''' <summary>A block of cells. Its Rows and Columns are the same block counted by rows or by
    ''' columns.</summary>
    Public Class Range
        Private ReadOnly Sheet As Worksheet
        Private ReadOnly Row1, Col1, Row2, Col2 As Integer
        Private ReadOnly CountBy As String

        Friend Sub New(ByVal WS As Worksheet, ByVal R1 As Integer, ByVal C1 As Integer, ByVal R2 As Integer, ByVal C2 As Integer, Optional ByVal By As String = "Cells")
            Sheet = WS
            Row1 = R1 : Col1 = C1 : Row2 = R2 : Col2 = C2
            CountBy = By
        End Sub

        ''' <summary>The first cell's text.</summary>
        Public ReadOnly Property Text As String
            Get
                Return Sheet.CellText(Row1, Col1)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Sheet, Row1, Col1, Row2, Col2, "Rows")
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Sheet, Row1, Col1, Row2, Col2, "Columns")
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Select Case CountBy
                    Case "Rows" : Return Row2 - Row1 + 1
                    Case "Columns" : Return Col2 - Col1 + 1
                End Select
                Return (Row2 - Row1 + 1) * (Col2 - Col1 + 1)
            End Get
        End Property

        ''' <summary>Gives the block's columns a number format.</summary>
        Public WriteOnly Property NumberFormat As String
            Set(ByVal value As String)
                For C As Integer = Col1 To Col2
                    Sheet.Formats(C) = value
                Next
            End Set
        End Property

        Public Sub [Select]()
            Sheet.Activate()
        End Sub
    End Class

End Namespace
