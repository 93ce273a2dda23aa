' Tracks the payroll documents a user has open, keyed "K1", "K2" and so on, each backed by an
' Excel workbook, an XML path or a CSV path. Documents enter through NewDoc, the OpenDoc
' overloads, OpenXMLDoc or OpenCSVDoc. Validate then lets the user pick one through SelectFile,
' choose a worksheet and run a cPRImport over it, marking it Validated or Errored. ImportData acts
' only on a Validated document and drops it from the collection once the import succeeds. One
' Excel instance in EApp is created lazily by GetExcelObj and reused by every Excel-backed open.
Option Explicit On

Imports System.IO
Imports Microsoft.Office.Interop

Public Class RefsCol

    ''' <summary>
    ''' Shared Excel instance for all Excel-backed documents; KillWorkBook may quit it, and
    ''' GetExcelObj replaces it when it no longer responds.
    ''' </summary>
    Private WithEvents EApp As Excel.Application
    Private WithEvents WB As Excel.Workbook

    ''' <summary>
    ''' Entries are keyed by Ref.Key; AddRef also keeps one entry per file path, but OpenXMLDoc and
    ''' OpenCSVDoc add without that path check.
    ''' </summary>
    Private Refs As New Dictionary(Of String, Ref)
    Private SaveFlag As Boolean

    ''' <summary>
    ''' Keys come from this counter through GetNextKey; lowering it could reuse a key still in Refs
    ''' and make Refs.Add throw.
    ''' </summary>
    Public NextKey As Long = 1
    Public AppSettingsPath As String
    Public UserSettingsFile As String
    Public AdvSettings As VELROLIXAdvancedSettings.AdvSettings
    Public PayrollsFolder As String

    Public DataCon As Global.VELROLIXPayrollData.DataConnection
    Public xmlPath As String
    Public AppRef As String = ""

    Public Sub New(ByVal fAppSettingsPath As String, ByVal fUserSettingsFile As String, ByVal fAdvSettings As VELROLIXAdvancedSettings.AdvSettings,
                   ByVal fPayrollsFolder As String, ByVal fDataCon As Global.VELROLIXPayrollData.DataConnection,
                   ByVal fxmlPath As String, ByVal fAppRef As String)
        AppSettingsPath = fAppSettingsPath
        UserSettingsFile = fUserSettingsFile
        AdvSettings = fAdvSettings
        PayrollsFolder = fPayrollsFolder
        DataCon = fDataCon
        xmlPath = fxmlPath
        AppRef = fAppRef
    End Sub

    ''' <summary>
    ''' Before adding, removes any existing entry whose File matches R's File ignoring case, so
    ''' reopening a path leaves one entry under the new key. Example: K1 holds "C:\P\a.xls" and K3
    ''' arrives with "c:\p\A.XLS"; K1 is removed and K3 added. The removal happens after the loop
    ''' exits, so the dictionary is not changed while it is being enumerated.
    ''' </summary>
    Private Sub AddRef(ByVal K As String, ByVal R As Ref)

        Dim oldKey As String = ""
        Dim rc As New RefComp
        For Each R2 As Ref In Refs.Values
            If rc.Compare(R, R2) = 0 Then
                oldKey = R2.Key
                Exit For
            End If
        Next

        If oldKey <> "" Then Refs.Remove(oldKey)
        Refs.Add(K, R)

    End Sub

    ''' <summary>
    ''' Opening the file for writing and closing it at once is the probe; an IOException, such as a
    ''' sharing lock held by Excel, is read as "open". Other exception types are not caught here and
    ''' reach the caller's handler.
    ''' </summary>
    Private Function IsFileOpen(ByVal filePath As String) As Boolean
        Dim result As Boolean = False
        Try
            File.OpenWrite(filePath).Close()
        Catch ex As IOException
            result = True
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Starts Excel hidden, adds and discards a blank workbook, then quits and clears EApp so the
    ''' next GetExcelObj builds a new instance. If Quit throws, the error is swallowed and EApp
    ''' keeps its old reference.
    ''' </summary>
    Public Sub InitAndCloseExcel()
        GetExcelObj(False)
        If EApp IsNot Nothing Then
            EApp.Workbooks.Add().Close(False)
            Try
                EApp.Quit()
                EApp = Nothing
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Setting Visible on an existing instance doubles as a liveness probe: if the user has closed
    ''' that Excel, the COM call throws, the reference is dropped and a new visible instance is
    ''' made. With Vis False and an existing instance, no probe is made. The recursive call reaches
    ''' the creation branch, so it does not recurse again.
    ''' </summary>
    Public Sub GetExcelObj(Optional ByVal Vis As Boolean = True)
        If EApp Is Nothing Then
            EApp = New Excel.Application
            If Vis Then EApp.Visible = True
        Else
            Try
                If Vis Then EApp.Visible = True
            Catch ex As Exception
                EApp = Nothing
                GetExcelObj(True)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns the current value and then advances it: with NextKey = 1 it returns "K1" and leaves
    ''' 2. A key is used up even if the later open fails.
    ''' </summary>
    Protected Function GetNextKey() As String
        GetNextKey = "K" & NextKey
        NextKey += 1
    End Function

    ''' <summary>
    ''' Uses the template folder from the user settings file, or PayrollsFolder when that comes back
    ''' empty.
    ''' </summary>
    Private Function GetNewFilename(ByVal Typ As String) As String
        Dim Fl As String = Misc.TemplateFldr(UserSettingsFile)
        If Fl = "" Then
            Fl = PayrollsFolder
        End If
        Return NextSSFileNameInSpecFldr(Typ, Fl)

    End Function

    ''' <summary>
    ''' Adds the backslash only when AppSettingsPath lacks one. An empty name from GetNewFilename
    ''' skips opening the template.
    ''' </summary>
    Public Sub NewDoc()
        Dim FName As String = GetNewFilename("PAYROLL")
        If FName <> "" Then
            Dim TF As String = AppSettingsPath
            If Not TF.EndsWith("\") Then TF &= "\"
            TF &= "Excel Templates\payrolls Import.xls"
            OpenDoc(TF, FName)
        End If
    End Sub

    ''' <summary>
    ''' Opens template F and saves it at once as DF, so the Ref tracks the new file and not the
    ''' template. Events are off around SaveAs because WrkBook is already assigned, and its
    ''' BeforeSave handler cancels every save and does a plain Save or dialog instead, which would
    ''' stop the SaveAs to DF.
    ''' </summary>
    Public Sub OpenDoc(ByVal F As String, ByVal DF As String)
        Try
            GetExcelObj(True)
            Dim K As String = GetNextKey()
            Dim NewRef As New Ref(K)
            NewRef.WrkBook = EApp.Workbooks.Open(F)
            NewRef.WrkBook.Application.EnableEvents = False
            NewRef.WrkBook.SaveAs(DF)
            NewRef.WrkBook.Application.EnableEvents = True

            ' Read after SaveAs, so File holds the path Excel actually wrote.
            Dim newName As String = NewRef.WrkBook.FullName
            With NewRef.WrkBook
                ' Leaves the user on cell A2 of the first sheet.
                .Sheets(1).Select()
                .Sheets(1).Range("A2").Select()
            End With
            NewRef.IsXML = False
            NewRef.IsCSV = False
            NewRef.File = newName
            AddRef(K, NewRef)
        Catch ex As Exception
            ' A failed SaveAs must not leave Excel's events off.
            If EApp IsNot Nothing Then EApp.EnableEvents = True
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "   Issue Opening Document")
        End Try
    End Sub

    ''' <summary>
    ''' Refuses a file that is locked and returns Nothing on any failure after showing the message;
    ''' otherwise the returned Ref replaces any earlier entry for the same path through AddRef.
    ''' </summary>
    Public Function OpenDoc(ByVal F As String) As Ref
        Try
            If IsFileOpen(F) Then
                MsgBox("The spreadsheet is already open", MsgBoxStyle.Exclamation, "   Issue Opening Document")
                Return Nothing
            Else
                GetExcelObj(True)
                Dim K As String = GetNextKey()
                Dim NewRef As New Ref(K)

                NewRef.WrkBook = EApp.Workbooks.Open(F)

                Dim newName As String = NewRef.WrkBook.FullName
                With NewRef.WrkBook
                    .Sheets(1).Select()
                    .Sheets(1).Range("A2").Select()
                End With

                NewRef.File = newName
                NewRef.IsXML = False
                NewRef.IsCSV = False
                AddRef(K, NewRef)
                Return NewRef
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, "   Issue Opening Document")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' No Excel instance is involved and no path check is made, so the same XML file can be added
    ''' twice under different keys; Status starts as DocStatus.Ref.
    ''' </summary>
    Public Function OpenXMLDoc(ByVal F As String) As Ref
        Dim K As String = GetNextKey()
        Dim NewRef As New Ref(K)
        NewRef.IsXML = True
        NewRef.IsCSV = False
        NewRef.File = F

        Refs.Add(K, NewRef)
        Return NewRef
    End Function

    ''' <summary>
    ''' Shows the CSV format dialog modally; the key is taken and the Ref added only when the user
    ''' confirms, otherwise Nothing is returned. The date format comes from the advanced settings,
    ''' not from the dialog.
    ''' </summary>
    Public Function OpenCSVDoc(ByVal F As String) As Ref
        Dim CSVFmt As New VELROLIXGen.CSVProps
        With CSVFmt
            .USF = UserSettingsFile
            .ShowDialog()
        End With

        If CSVFmt.IsOK Then
            Dim K As String = GetNextKey()
            Dim NewRef As New Ref(K)

            NewRef.IsXML = False
            NewRef.IsCSV = True
            NewRef.CSV_Delimeter = CSVFmt.Delimeter
            NewRef.CSV_IncHdrs = CSVFmt.IncHdrs
            NewRef.CSV_DateForm = AdvSettings.DateFormat
            NewRef.CSV_DataEnc = CSVFmt.EncInQuotes
            NewRef.File = F
            Refs.Add(K, NewRef)
            Return NewRef
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Skips documents already marked Submitted. A cancelled worksheet choice leaves the status
    ''' unchanged.
    ''' </summary>
    Public Sub Validate(ByVal PB As ProgressBar, ByVal Lbl As Label)
        Dim thisRef As Ref = SelectFile(False)
        Dim wasOpen As Boolean = False
        If thisRef IsNot Nothing Then
            Select Case thisRef.Status
                Case Ref.DocStatus.Submitted
                    MsgBox("The selected document has already been submitted", MsgBoxStyle.Information, "Validate Data")
                    Exit Sub
                Case Else
                    Try
                        Lbl.Text = ""
                        Lbl.Refresh()
                        ' A workbook still open in Excel is saved first, with events off so
                        ' BeforeSave does not step in, so the importer, which is given the file
                        ' path, reads the current edits. If the save fails the error is swallowed,
                        ' wasOpen stays False and the workbook is not closed afterwards.
                        Try
                            If thisRef.WrkBook IsNot Nothing Then
                                thisRef.WrkBook.Application.EnableEvents = False
                                thisRef.WrkBook.Save()
                                thisRef.WrkBook.Application.EnableEvents = True
                                wasOpen = True
                            End If
                        Catch ex As Exception
                        End Try
                        If thisRef.SelectWorkSheet() Then
                            ' A new importer is built on each validation and kept on the Ref,
                            ' because ImportData later calls the same instance.
                            thisRef.PRImporter = New cPRImport(AdvSettings, DataCon, xmlPath, AppRef, "")
                            thisRef.PRImporter.Sheet = thisRef.SelectedWorkSheet
                            thisRef.PRImporter.PB = PB
                            thisRef.PRImporter.Lbl = Lbl
                            If thisRef.IsCSV Then
                                thisRef.PRImporter.CSV_Delimeter = thisRef.CSV_Delimeter
                                thisRef.PRImporter.CSV_IncHdrs = thisRef.CSV_IncHdrs
                                thisRef.PRImporter.CSV_DateForm = AdvSettings.DateFormat
                                thisRef.PRImporter.CSV_DataEnc = thisRef.CSV_DataEnc
                            End If
                            ' On success the workbook is closed only if it was saved above; on
                            ' failure the status becomes Errored and the workbook stays open for
                            ' correction.
                            If thisRef.PRImporter.ProcessSheet(thisRef.File, thisRef.IsCSV) Then
                                thisRef.Status = Ref.DocStatus.Validated
                                thisRef.KillWorkBook(wasOpen)
                                MsgBox("The selected document has been validated successfully", MsgBoxStyle.Information, "Validate Data")
                            Else
                                thisRef.Status = Ref.DocStatus.Errored
                            End If
                        End If
                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Validate Data")
                    End Try
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Counts the eligible documents; with none it shows a message, with one it returns it without
    ''' a dialog, and with more it lists them for choice. Nothing comes back on cancel or an empty
    ''' key. R doubles as the loop variable and is reset before each use as the result.
    ''' </summary>
    Private Function SelectFile(ByVal ShowSubmitted As Boolean) As Ref
        Dim R As Ref = Nothing
        Dim Cnt As Integer = Refs.Count
        If Not ShowSubmitted Then
            Cnt = 0
            For Each R In Refs.Values
                If R.Status <> Ref.DocStatus.Submitted Then Cnt += 1
            Next
        End If
        R = Nothing
        Select Case Cnt
            Case 0 : MsgBox("No files have been selected", MsgBoxStyle.Information, "Select File")
            Case 1 : R = GetRef(ShowSubmitted)
            Case Is > 1
                Dim S As New SelectFile
                For Each R In Refs.Values
                    If ShowSubmitted OrElse R.Status <> Ref.DocStatus.Submitted Then S.Add(R.Key, R.File, R.Status)
                Next
                R = Nothing
                If S.ShowDialog = DialogResult.OK AndAlso S.Key <> "" Then
                    R = Refs.Item(S.Key)
                End If
        End Select

        Return R
    End Function

    ''' <summary>
    ''' Returns the first eligible Ref in dictionary enumeration order, or Nothing if there is none.
    ''' </summary>
    Private Function GetRef(ByVal IncSub As Boolean) As Ref
        Dim R As Ref = Nothing
        Dim R2 As Ref = Nothing
        For Each R In Refs.Values
            If IncSub OrElse R.Status <> Ref.DocStatus.Submitted Then
                R2 = R
                Exit For
            End If
        Next
        Return R2
    End Function

    Public ReadOnly Property Count As Long
        Get
            Return Refs.Count
        End Get
    End Property

    ''' <summary>
    ''' Only a Validated document is imported, through the importer Validate left on it. On success
    ''' the Ref is removed from Refs rather than having its status changed.
    ''' </summary>
    Public Function ImportData(ByVal ASP As Long) As Boolean
        Dim thisRef As Ref = SelectFile(False)
        If thisRef Is Nothing Then Return False
        Select Case thisRef.Status
            Case Ref.DocStatus.Submitted
                MsgBox("The selected document has already been submitted", MsgBoxStyle.Information, "Submit Data")
            Case Ref.DocStatus.Validated
                Dim r As Boolean = thisRef.PRImporter.ImportData()
                If r Then Refs.Remove(thisRef.Key)
                Return r
            Case Else
                MsgBox("The selected document has not yet been validated", MsgBoxStyle.Information, "Submit Data")
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Same naming scheme as NextSSFileNameInSpecFldr, but PayrollsFolder is joined with no
    ''' separator, so it must end in a backslash for the path to be right. FN is returned ByRef as
    ''' the bare file name.
    ''' </summary>
    Private Function NextDSSFileName(Optional ByRef FN As String = "") As String
        FN = "Payroll" & "-" & Format(Today(), "yyyyMMdd")
        Dim F As String = PayrollsFolder

        If Dir(F & FN & ".xls") = "" Then
            FN = FN & ".xls"
            Return F & FN
        End If
        Dim Match As String = ""
        Dim Suffix As String
        Dim i As Integer
        Dim Highest As Integer = 0
        Match = Dir(F & FN & "-*.xls")
        Do While Match <> ""
            i = InStrRev(Match, "-")
            Suffix = Mid(Match, i + 1)
            Suffix = Left(Suffix, Len(Suffix) - 4)
            If Val(Suffix) > Highest Then Highest = Val(Suffix)
            Match = Dir()
        Loop
        FN = FN & "-" & Format(Highest + 1, "000") & ".xls"
        Return F & FN

    End Function

    ''' <summary>
    ''' Returns Folder\Typ-yyyyMMdd.xls if free; otherwise scans Typ-yyyyMMdd-*.xls and uses one
    ''' above the highest numeric suffix, padded to three digits. Example: the base name exists
    ''' along with -002.xls and -007.xls, so the result ends -008.xls; if only the base name exists,
    ''' it ends -001.xls. The suffix is the text after the last "-" minus its four-character ".xls";
    ''' Val yields 0 for non-numeric text. Past 999 the suffix grows to four digits. Dir() keeps
    ''' global state, so no other Dir call may run inside the loop.
    ''' </summary>
    Public Function NextSSFileNameInSpecFldr(ByVal Typ As String, ByVal Fld As String) As String
        Dim Match As String = ""
        Dim Suffix As String
        Dim i As Integer
        Dim Highest As Integer = 0
        Dim FN As String = Typ & "-" & Format(Today(), "yyyyMMdd")
        Dim Folder As String = Fld
        If Not Folder.EndsWith("\") Then
            Folder += "\"
        End If
        If Dir(Folder & FN & ".xls") = "" Then
            FN = FN & ".xls"
            Return Folder & FN
        End If

        Highest = 0
        Match = Dir(Folder & FN & "-*.xls")
        Do While Match <> ""
            i = InStrRev(Match, "-")
            Suffix = Mid(Match, i + 1)
            Suffix = Left(Suffix, Len(Suffix) - 4)
            If Val(Suffix) > Highest Then Highest = Val(Suffix)
            Match = Dir()
        Loop
        FN = FN & "-" & Format(Highest + 1, "000") & ".xls"
        Return Folder & FN

    End Function

    ''' <summary>
    ''' One tracked document: its path, its kind (Excel, XML or CSV), its status, a live workbook
    ''' while one is open, and the importer set by validation.
    ''' </summary>
    Public Class Ref
        ''' <summary>
        ''' Ref is the starting state, Errored and Validated are set by Validate, and
        ''' SelectFile(False) hides Submitted documents.
        ''' </summary>
        Public Enum DocStatus
            Ref = 0
            Errored = -1
            Validated = 1
            Submitted = 2
        End Enum

        Public SaveXML As Boolean
        Private m_File As String
        Private m_Status As DocStatus
        Private m_RecFile() As String
        Private m_ErrFile() As String
        Private m_SubFile() As String
        Private m_SubIDS() As Long
        Private m_OwnerIDS() As Long
        Private m_Key As String
        Public LstExceptions As List(Of ListViewItem)
        ''' <summary>
        ''' One-based Excel sheet index, -1 until chosen.
        ''' </summary>
        Public SelectedWorkSheet As Integer = -1
        Public HSInclude As Integer = -1
        Public PRImporter As cPRImport
        Private m_IsXML As Boolean
        Private m_IsCSV As Boolean

        'Csv File Arrtributes
        Public CSV_Delimeter As String
        Public CSV_IncHdrs As Boolean
        Public CSV_DateForm As String
        Public CSV_DataEnc As Boolean
        Public Property IsXML() As Boolean
            Get
                Return m_IsXML
            End Get
            Set(ByVal value As Boolean)
                m_IsXML = value
            End Set
        End Property

        Public Property IsCSV() As Boolean
            Get
                Return m_IsCSV
            End Get
            Set(ByVal value As Boolean)
                m_IsCSV = value
            End Set
        End Property

        ''' <summary>
        ''' Declared WithEvents so the handlers below follow closes and saves made in Excel.
        ''' </summary>
        Public WithEvents WrkBook As Excel.Workbook

        ''' <summary>
        ''' Dropping the reference when the user closes the workbook makes Validate and KillWorkBook
        ''' treat the document as no longer open.
        ''' </summary>
        Private Sub WrkBook_BeforeClose(ByRef Cancel As Boolean) Handles WrkBook.BeforeClose
            WrkBook = Nothing
        End Sub

        ''' <summary>
        ''' Excel's own save is cancelled and redone here with events off, so this handler is not
        ''' re-entered. Saved is forced False first, so afterwards it is True only if this save
        ''' actually wrote; a cancelled Save As dialog leaves File unchanged, while a completed one
        ''' moves File to the new path.
        ''' </summary>
        Private Sub WrkBook_BeforeSave(ByVal SaveAsUI As Boolean, ByRef Cancel As Boolean) Handles WrkBook.BeforeSave
            Cancel = True
            WrkBook.Application.EnableEvents = False
            WrkBook.Saved = False
            If SaveAsUI Then
                WrkBook.Application.Dialogs(Excel.XlBuiltInDialog.xlDialogSaveAs).Show()
            Else
                WrkBook.Save()
            End If
            WrkBook.Application.EnableEvents = True
            If WrkBook.Saved Then
                m_File = WrkBook.FullName
            End If
        End Sub

        ''' <summary>
        ''' Acts only for an Excel-backed document with a live workbook when CanKill is True; it
        ''' closes without saving and quits Excel once no workbooks remain. If that Excel is the
        ''' shared EApp, GetExcelObj's Visible probe later detects it and creates a new one.
        ''' </summary>
        Public Sub KillWorkBook(ByVal CanKill As Boolean)
            If CanKill AndAlso Not IsXML AndAlso Not Me.IsCSV AndAlso WrkBook IsNot Nothing Then

                Dim App As Excel.Application = WrkBook.Application
                WrkBook.Close(False)
                WrkBook = Nothing
                If App.Workbooks.Count = 0 Then
                    App.Quit()
                End If
                App = Nothing
            End If

        End Sub

        ''' <summary>
        ''' CSV documents need no sheet and pass straight through. The live workbook is probed with
        ''' Worksheets.Count; if it is missing or dead, the file is opened in a separate hidden
        ''' Excel that is closed again before returning. A workbook with one sheet selects sheet 1
        ''' without asking.
        ''' </summary>
        Public Function SelectWorkSheet() As Boolean
            If IsCSV Then Return True
            Dim Result As Boolean = False
            Dim App As Excel.Application = Nothing
            Dim Wb As Excel.Workbook = Nothing
            Dim NeedsClosing As Boolean = False
            Try
                If WrkBook IsNot Nothing Then
                    Try
                        Dim Nu As Long = WrkBook.Worksheets.Count
                        NeedsClosing = False
                    Catch ex As Exception
                        NeedsClosing = True
                    End Try
                Else
                    NeedsClosing = True
                End If
                If NeedsClosing Then
                    App = New Excel.Application
                    App.Visible = False
                    Wb = App.Workbooks.Open(File)
                Else
                    Wb = WrkBook
                End If
                If Wb.Worksheets.Count = 1 Then
                    SelectedWorkSheet = 1
                    Result = True
                Else
                    Dim S As New SelectWorkSheet
                    ' The array has one slot per sheet; slot j holds sheet j+1 because Excel
                    ' counts sheets from 1. The list is then sorted by ListBoxItem's own ordering.
                    Dim ld(Wb.Worksheets.Count - 1) As ListBoxItem
                    For j As Integer = 0 To Wb.Worksheets.Count - 1
                        Dim WS As Excel.Worksheet = Wb.Worksheets(j + 1)
                        ld(j) = New ListBoxItem(WS.Name, j + 1)
                    Next
                    Array.Sort(ld)
                    S.ListBox1.Items.Clear()
                    S.ListBox1.Items.AddRange(ld)
                    If S.ShowDialog() = DialogResult.OK Then
                        SelectedWorkSheet = S.SheetIndex
                    End If
                    Result = S.SheetIndex > 0
                End If

                If NeedsClosing Then
                    Wb.Close(False)
                    App.Quit()
                End If
            Catch ex As Exception
                ' On error only the hidden instance opened here is closed; the user's own workbook
                ' is left alone.
                If NeedsClosing Then
                    If Wb IsNot Nothing Then Wb.Close(False)
                    If App IsNot Nothing Then App.Quit()
                End If
                MsgBox(ex.Message)
            End Try
            Return Result
        End Function

        Public Property File() As String
            Get
                Return m_File
            End Get
            Set(ByVal value As String)
                m_File = value

            End Set
        End Property

        Public Property Status() As DocStatus
            Get
                Return m_Status
            End Get
            Set(ByVal value As DocStatus)
                m_Status = value
            End Set
        End Property

        Public Property RecFile() As String()
            Get
                Return m_RecFile
            End Get
            Set(ByVal value As String())
                m_RecFile = value
            End Set
        End Property

        Public Property ErrFile() As String()
            Get
                Return m_ErrFile
            End Get
            Set(ByVal value As String())
                m_ErrFile = value
            End Set
        End Property

        Public Property SubFile() As String()
            Get
                Return m_SubFile
            End Get
            Set(ByVal value As String())
                m_SubFile = value
            End Set
        End Property

        Public Property subIDS() As Long()
            Get
                Return m_SubIDS
            End Get
            Set(ByVal value As Long())
                m_SubIDS = value
            End Set
        End Property

        Public Property OwnerIDS() As Long()
            Get
                Return m_OwnerIDS
            End Get
            Set(ByVal value As Long())
                m_OwnerIDS = value
            End Set
        End Property

        Public ReadOnly Property Key() As String
            Get
                Return m_Key
            End Get
        End Property

        ''' <summary>
        ''' The key is fixed for the Ref's lifetime; the status starts at DocStatus.Ref.
        ''' </summary>
        Public Sub New(ByVal Ky As String)
            m_Key = Ky
            m_File = ""
            m_Status = DocStatus.Ref
            m_RecFile = Nothing
        End Sub
    End Class

    ''' <summary>
    ''' Orders Refs by file path, ignoring case; AddRef treats a result of 0 as the same document.
    ''' </summary>
    Public Class RefComp : Implements IComparer(Of Ref)
        Public Function Compare(ByVal x As Ref, ByVal y As Ref) As Integer Implements System.Collections.Generic.IComparer(Of Ref).Compare
            Return String.Compare(x.File, y.File, True)
        End Function
    End Class

End Class
