' Replacement for Excel's interop assembly, written from this project's callers: only what they
' call, in the forms they call it. Workbooks, sheets and cells live in memory; files are loaded
' and saved through NPOI (.xls as HSSF, any other extension as XSSF).
Imports System.IO
Imports System.Reflection
Imports NPOI.HSSF.UserModel
Imports NPOI.SS.UserModel
Imports NPOI.SS.Util
Imports NPOI.XSSF.UserModel
Imports Layer = System.Collections.Generic.Dictionary(Of String, System.Collections.Generic.KeyValuePair(Of Long, Object))

Namespace Microsoft.Office.Interop.Excel

    Friend Module Grid
        ''' <summary>
        ''' Key of a cell; row 0 stands for a whole column, column 0 for a whole row, and (0, 0)
        ''' for the whole sheet.
        ''' </summary>
        Friend Function Key(r As Integer, c As Integer) As Long
            Return CLng(r) * 32768 + c
        End Function
    End Module

    Public Enum XlWBATemplate
        xlWBATWorksheet = -4167
    End Enum

    Public Enum XlHAlign
        xlHAlignGeneral = 1
        xlHAlignLeft = -4131
    End Enum

    Public Enum XlVAlign
        xlVAlignTop = -4160
    End Enum

    Public Enum XlPageOrientation
        xlLandscape = 2
    End Enum

    ''' <summary>
    ''' The program instance. Its display flags are only kept; it owns the open workbooks.
    ''' </summary>
    Public Class Application
        Public Property Visible As Boolean
        Public Property DisplayAlerts As Boolean
        Public Property UserControl As Boolean
        Public Property ScreenUpdating As Boolean
        Public Property EnableEvents As Boolean
        Public Property IgnoreRemoteRequests As Boolean
        Public ReadOnly Property Workbooks As Workbooks

        Public Sub New()
            Workbooks = New Workbooks(Me)
        End Sub

        Public ReadOnly Property Application As Application
            Get
                Return Me
            End Get
        End Property

        ''' <summary>
        ''' The workbook added last and not closed yet, or Nothing.
        ''' </summary>
        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Dim open As List(Of Workbook) = Workbooks.open
                Return If(open.Count = 0, Nothing, open(open.Count - 1))
            End Get
        End Property

        ''' <summary>
        ''' Closes every workbook without saving. The objects stay readable.
        ''' </summary>
        Public Sub Quit()
            Workbooks.open.Clear()
        End Sub
    End Class

    Public Class ApplicationClass
        Inherits Application
    End Class

    Public Class Workbooks
        Friend ReadOnly app As Application
        Friend ReadOnly open As New List(Of Workbook)
        Private made As Integer

        Friend Sub New(owner As Application)
            app = owner
        End Sub

        ''' <summary>
        ''' A file path gives a new, unsaved copy of that .xls or .xlsx file (the file is only
        ''' read); anything else gives a new workbook with one sheet, "Sheet1".
        ''' </summary>
        Public Function Add(Optional Template As Object = Nothing) As Workbook
            made += 1
            Dim path As String = TryCast(Template, String)
            Dim book As New Workbook(app, If(path Is Nothing, "Book", System.IO.Path.GetFileNameWithoutExtension(path)) & made)
            If path Is Nothing Then book.Sheets.Add() Else book.Load(path)
            open.Add(book)
            Return book
        End Function
    End Class

    ''' <summary>
    ''' Sheets in tab order plus the active one. Grid size is Excel's: 1,048,576 x 16,384, or
    ''' 65,536 x 256 when loaded from an .xls file.
    ''' </summary>
    Public Class Workbook
        Friend ReadOnly app As Application
        Friend ReadOnly list As New List(Of Worksheet)
        Friend active As Integer
        Friend sheetsMade As Integer
        Friend maxRows As Integer = 1048576
        Friend maxCols As Integer = 16384
        Public ReadOnly Property FullName As String
        Public ReadOnly Property Sheets As Sheets
        ' Only set while SaveCopyAs builds the NPOI workbook.
        Private xw As IWorkbook
        Private styles As Dictionary(Of String, ICellStyle)
        Private nextColor As Short

        Friend Sub New(owner As Application, name As String)
            app = owner
            FullName = name
            Sheets = New Sheets(Me)
        End Sub

        Public ReadOnly Property ActiveSheet As Object
            Get
                Return list(active)
            End Get
        End Property

        ''' <summary>
        ''' Nothing is written; the workbook's objects stay readable.
        ''' </summary>
        Public Sub Close(Optional SaveChanges As Object = Nothing)
            app.Workbooks.open.Remove(Me)
        End Sub

        ''' <summary>
        ''' Writes the workbook to Filename: .xls as HSSF, any other extension as XSSF. Values,
        ''' sheet names and order, the active sheet, fonts, wrapping, alignment, fills, column
        ''' widths and page setup are written.
        ''' </summary>
        Public Sub SaveCopyAs(Filename As Object)
            Dim file As String = CStr(Filename)
            Dim x As IWorkbook
            If Path.GetExtension(file).Equals(".xls", StringComparison.OrdinalIgnoreCase) Then x = New HSSFWorkbook() Else x = New XSSFWorkbook()
            xw = x
            styles = New Dictionary(Of String, ICellStyle)
            nextColor = &H3F
            For Each ws As Worksheet In list
                ws.WriteTo(x.CreateSheet(ws.Name))
            Next
            For i As Integer = 0 To list.Count - 1
                x.GetSheetAt(i).IsSelected = (i = active)
            Next
            x.SetActiveSheet(active)
            xw = Nothing
            styles = Nothing
            Using stream As New FileStream(file, FileMode.Create, FileAccess.Write)
                x.Write(stream, False)
            End Using
        End Sub

        ''' <summary>
        ''' One NPOI style per distinct format.
        ''' </summary>
        Friend Function StyleOf(f As Dictionary(Of String, Object)) As ICellStyle
            Dim id As String = String.Join("|", f.OrderBy(Function(p) p.Key).Select(Function(p) p.Key & "=" & CStr(p.Value)))
            Dim s As ICellStyle = Nothing
            If styles.TryGetValue(id, s) Then Return s
            s = xw.CreateCellStyle()
            styles(id) = s
            Dim v As Object = Nothing
            If f.ContainsKey("bold") OrElse f.ContainsKey("fontname") OrElse f.ContainsKey("fontsize") Then
                Dim normal As IFont = xw.GetFontAt(0), font As IFont = xw.CreateFont()
                font.IsBold = f.TryGetValue("bold", v) AndAlso CBool(v)
                font.FontName = If(f.TryGetValue("fontname", v), CStr(v), normal.FontName)
                font.FontHeightInPoints = If(f.TryGetValue("fontsize", v), CDbl(v), normal.FontHeightInPoints)
                s.SetFont(font)
            End If
            If f.TryGetValue("wrap", v) Then s.WrapText = CBool(v)
            If f.TryGetValue("halign", v) Then s.Alignment = If(CInt(v) = XlHAlign.xlHAlignLeft, HorizontalAlignment.Left, HorizontalAlignment.General)
            If f.TryGetValue("valign", v) Then s.VerticalAlignment = If(CInt(v) = XlVAlign.xlVAlignTop, VerticalAlignment.Top, VerticalAlignment.Bottom)
            If f.TryGetValue("fill", v) Then
                ' Excel colours are &HBBGGRR, so the little-endian bytes are red, green, blue.
                Dim rgb() As Byte = BitConverter.GetBytes(CInt(v))
                s.FillPattern = FillPattern.SolidForeground
                If TypeOf xw Is HSSFWorkbook Then
                    Dim palette As HSSFPalette = DirectCast(xw, HSSFWorkbook).GetCustomPalette()
                    Dim colour As NPOI.HSSF.Util.HSSFColor = palette.FindColor(rgb(0), rgb(1), rgb(2))
                    If colour Is Nothing Then
                        palette.SetColorAtIndex(nextColor, rgb(0), rgb(1), rgb(2))
                        colour = palette.GetColor(nextColor)
                        nextColor -= 1S
                    End If
                    s.FillForegroundColor = colour.Indexed
                Else
                    DirectCast(s, XSSFCellStyle).SetFillForegroundColor(New XSSFColor(New Byte() {rgb(0), rgb(1), rgb(2)}))
                End If
            End If
            Return s
        End Function

        ''' <summary>
        ''' Reads the sheets, their cell values and the active sheet. Formatting is not loaded.
        ''' </summary>
        Friend Sub Load(file As String)
            Dim x As IWorkbook
            Using stream As New FileStream(file, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                x = WorkbookFactory.Create(stream)
            End Using
            If TypeOf x Is HSSFWorkbook Then maxRows = 65536 : maxCols = 256
            For i As Integer = 0 To x.NumberOfSheets - 1
                Dim sh As ISheet = x.GetSheetAt(i), ws As New Worksheet(Me, sh.SheetName)
                list.Add(ws)
                For r As Integer = sh.FirstRowNum To sh.LastRowNum
                    Dim row As IRow = sh.GetRow(r)
                    If row Is Nothing Then Continue For
                    For Each c As ICell In row.Cells
                        Dim v As Object = Read(c, c.CellType)
                        If v IsNot Nothing Then ws.values(Key(r + 1, c.ColumnIndex + 1)) = v
                    Next
                Next
            Next
            active = x.ActiveSheetIndex
            sheetsMade = list.Count
        End Sub

        ''' <summary>
        ''' What Range.Value gives: String, Double, Date, Boolean, a formula's cached result, or
        ''' Nothing for blank, empty text and errors.
        ''' </summary>
        Private Shared Function Read(c As ICell, type As CellType) As Object
            Select Case type
                Case CellType.String
                    Return If(c.StringCellValue = "", Nothing, c.StringCellValue)
                Case CellType.Numeric
                    If DateUtil.IsCellDateFormatted(c) Then Return Date.FromOADate(c.NumericCellValue)
                    Return c.NumericCellValue
                Case CellType.Boolean
                    Return c.BooleanCellValue
                Case CellType.Formula
                    Return Read(c, c.CachedFormulaResultType)
            End Select
            Return Nothing
        End Function
    End Class

    ''' <summary>
    ''' The workbook's sheets in tab order, 1-based.
    ''' </summary>
    Public Class Sheets
        Private ReadOnly book As Workbook

        Friend Sub New(owner As Workbook)
            book = owner
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return book.list.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                Return book.list(CInt(Index) - 1)
            End Get
        End Property

        ''' <summary>
        ''' Inserts one new sheet after After, else before the active sheet. It is named SheetN,
        ''' becomes active and is returned.
        ''' </summary>
        Public Function Add(Optional Before As Object = Nothing, Optional After As Object = Nothing, Optional Count As Object = Nothing, Optional [Type] As Object = Nothing) As Object
            Dim at As Integer = book.active
            If TypeOf After Is Worksheet Then at = book.list.IndexOf(DirectCast(After, Worksheet)) + 1
            book.sheetsMade += 1
            book.list.Insert(at, New Worksheet(book, "Sheet" & book.sheetsMade))
            book.active = at
            Return book.list(at)
        End Function
    End Class

    ''' <summary>
    ''' One sheet. Values are keyed by row and column; formats are kept per layer (whole sheet,
    ''' column, row, cell) with a stamp, so the latest write of a property wins for a cell.
    ''' </summary>
    Public Class Worksheet
        Friend ReadOnly book As Workbook
        Friend ReadOnly values As New Dictionary(Of Long, Object)
        Friend ReadOnly formats As New Dictionary(Of Long, Layer)
        Friend ReadOnly widths As New Dictionary(Of Integer, Double)
        Public Property Name As String
        Public ReadOnly Property PageSetup As New PageSetup

        Friend Sub New(owner As Workbook, name As String)
            book = owner
            Me.Name = name
        End Sub

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, 1, 1, book.maxRows, book.maxCols)
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Me, 1, 1, book.maxRows, book.maxCols, Range.RowsView)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Me, 1, 1, book.maxRows, book.maxCols, Range.ColumnsView)
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return book.app
            End Get
        End Property

        Public Sub Activate()
            book.active = book.list.IndexOf(Me)
        End Sub

        ''' <summary>
        ''' The effective format of cell (r, c): per property, the latest write among the sheet,
        ''' column c, row r and the cell itself.
        ''' </summary>
        Friend Function FormatAt(r As Integer, c As Integer) As Dictionary(Of String, Object)
            Dim best As New Layer
            For Each k As Long In {Key(0, 0), Key(0, c), Key(r, 0), Key(r, c)}
                Dim l As Layer = Nothing
                If Not formats.TryGetValue(k, l) Then Continue For
                For Each p In l
                    Dim b As KeyValuePair(Of Long, Object) = Nothing
                    If Not best.TryGetValue(p.Key, b) OrElse b.Key < p.Value.Key Then best(p.Key) = p.Value
                Next
            Next
            Return best.ToDictionary(Function(p) p.Key, Function(p) p.Value.Value)
        End Function

        ''' <summary>
        ''' Stores what Excel keeps for a value: Nothing and "" clear the cell, a leading
        ''' apostrophe marks text and is dropped, other text stays text (at most 32,767
        ''' characters), numbers become Double; Boolean is kept.
        ''' </summary>
        Friend Sub SetValue(r As Integer, c As Integer, v As Object)
            Select Case Convert.GetTypeCode(v)
                Case TypeCode.Empty, TypeCode.DBNull
                    v = Nothing
                Case TypeCode.Boolean
                Case TypeCode.String, TypeCode.Char, TypeCode.Object
                    Dim s As String = v.ToString()
                    If s.StartsWith("'") Then s = s.Substring(1)
                    If s.Length > 32767 Then s = s.Substring(0, 32767)
                    v = If(s = "", Nothing, s)
                Case Else
                    v = Convert.ToDouble(v)
            End Select
            If v Is Nothing Then values.Remove(Key(r, c)) Else values(Key(r, c)) = v
        End Sub

        Friend Sub WriteTo(sh As ISheet)
            ' Whole-sheet and column formats become column default styles over the used columns.
            Dim lastCol As Integer = If(widths.Count = 0, 0, widths.Keys.Max())
            For Each k As Long In values.Keys.Concat(formats.Keys)
                lastCol = Math.Max(lastCol, CInt(k Mod 32768))
            Next
            For c As Integer = 1 To lastCol
                Dim f As Dictionary(Of String, Object) = FormatAt(0, c)
                If f.Count > 0 Then sh.SetDefaultColumnStyle(c - 1, book.StyleOf(f))
            Next
            For Each w In widths
                sh.SetColumnWidth(w.Key - 1, CInt(w.Value * 256))
            Next
            For Each k As Long In values.Keys.Union(formats.Keys).Where(Function(x) x >= 32768).OrderBy(Function(x) x)
                Dim r As Integer = CInt(k \ 32768), c As Integer = CInt(k Mod 32768)
                Dim row As IRow = If(sh.GetRow(r - 1), sh.CreateRow(r - 1))
                If c = 0 Then row.RowStyle = book.StyleOf(FormatAt(r, 0)) : Continue For
                Dim cell As ICell = row.CreateCell(c - 1), v As Object = Nothing
                values.TryGetValue(k, v)
                If TypeOf v Is String Then
                    cell.SetCellValue(CStr(v))
                ElseIf TypeOf v Is Double Then
                    cell.SetCellValue(CDbl(v))
                ElseIf TypeOf v Is Boolean Then
                    cell.SetCellValue(CBool(v))
                End If
                Dim cf As Dictionary(Of String, Object) = FormatAt(r, c)
                If cf.Count > 0 Then cell.CellStyle = book.StyleOf(cf)
            Next
            PageSetup.WriteTo(sh)
        End Sub
    End Class

    ''' <summary>
    ''' A rectangle of a sheet seen as cells, rows or columns; the view decides what Item with
    ''' one index and Count mean. Item indexes are relative to the top-left cell.
    ''' </summary>
    Public Class Range
        Friend Const CellsView As Integer = 0, RowsView As Integer = 1, ColumnsView As Integer = 2
        Private Shared stamps As Long
        Private ReadOnly ws As Worksheet
        Private ReadOnly r1, c1, h, w, view As Integer

        Friend Sub New(sheet As Worksheet, row As Integer, col As Integer, height As Integer, width As Integer, Optional kind As Integer = CellsView)
            If row < 1 OrElse col < 1 OrElse height < 1 OrElse width < 1 OrElse row + height - 1 > sheet.book.maxRows OrElse col + width - 1 > sheet.book.maxCols Then
                Throw New ArgumentOutOfRangeException("row, col", "The range lies outside the sheet.")
            End If
            ws = sheet : r1 = row : c1 = col : h = height : w = width : view = kind
        End Sub

        ''' <summary>
        ''' Two indices give one cell. One index (ColumnIndex omitted, Nothing or Missing) gives
        ''' the nth row of a rows view, else the nth column, in a columns view. Setting it sets
        ''' that Value.
        ''' </summary>
        Default Public Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Object
            Get
                Dim n As Integer = CInt(RowIndex) - 1
                If ColumnIndex IsNot Nothing AndAlso Not TypeOf ColumnIndex Is Missing Then Return New Range(ws, r1 + n, c1 + CInt(ColumnIndex) - 1, 1, 1)
                If view = RowsView Then Return New Range(ws, r1 + n, c1, 1, w, RowsView)
                Return New Range(ws, r1, c1 + n, h, 1, ColumnsView)
            End Get
            Set(value As Object)
                DirectCast(Item(RowIndex, ColumnIndex), Range).Value = value
            End Set
        End Property

        ''' <summary>
        ''' The value of the top-left cell (Nothing when empty). Setting a 1-D array writes it as a
        ''' row into every row of the range; a single value goes into every cell.
        ''' </summary>
        Public Property Value(Optional RangeValueDataType As Object = Nothing) As Object
            Get
                Dim v As Object = Nothing
                ws.values.TryGetValue(Key(r1, c1), v)
                Return v
            End Get
            Set(v As Object)
                Dim a As Array = If(TypeOf v Is String, Nothing, TryCast(v, Array))
                Dim width As Integer = If(a Is Nothing, w, Math.Min(w, a.Length))
                For i As Integer = 0 To h - 1
                    For j As Integer = 0 To width - 1
                        ws.SetValue(r1 + i, c1 + j, If(a Is Nothing, v, a.GetValue(a.GetLowerBound(0) + j)))
                    Next
                Next
            End Set
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(ws, r1, c1, h, w, RowsView)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(ws, r1, c1, h, w, ColumnsView)
            End Get
        End Property

        Public ReadOnly Property EntireRow As Range
            Get
                Return New Range(ws, r1, 1, h, ws.book.maxCols, RowsView)
            End Get
        End Property

        Public ReadOnly Property Worksheet As Worksheet
            Get
                Return ws
            End Get
        End Property

        ''' <summary>
        ''' Rows of a rows view, columns of a columns view, cells otherwise (that overflows for a
        ''' whole sheet, as in Excel).
        ''' </summary>
        Public ReadOnly Property Count As Integer
            Get
                If view = RowsView Then Return h
                If view = ColumnsView Then Return w
                Return CInt(CLng(h) * w)
            End Get
        End Property

        Public Function Resize(Optional RowSize As Object = Nothing, Optional ColumnSize As Object = Nothing) As Range
            Return New Range(ws, r1, c1, If(RowSize Is Nothing OrElse TypeOf RowSize Is Missing, h, CInt(RowSize)), If(ColumnSize Is Nothing OrElse TypeOf ColumnSize Is Missing, w, CInt(ColumnSize)))
        End Function

        ''' <summary>
        ''' NPOI cannot measure row heights, so the heights are left to the program that opens
        ''' the file.
        ''' </summary>
        Public Function AutoFit() As Object
            Return True
        End Function

        Public ReadOnly Property Font As Font
            Get
                Return New Font(Me)
            End Get
        End Property

        Public ReadOnly Property Interior As Interior
            Get
                Return New Interior(Me)
            End Get
        End Property

        Public Property WrapText As Object
            Get
                Return GetFmt("wrap", False)
            End Get
            Set(value As Object)
                SetFmt("wrap", CBool(value))
            End Set
        End Property

        Public Property HorizontalAlignment As Object
            Get
                Return GetFmt("halign", XlHAlign.xlHAlignGeneral)
            End Get
            Set(value As Object)
                SetFmt("halign", CInt(value))
            End Set
        End Property

        Public Property VerticalAlignment As Object
            Get
                Return GetFmt("valign", Nothing)
            End Get
            Set(value As Object)
                SetFmt("valign", CInt(value))
            End Set
        End Property

        ''' <summary>
        ''' Width in characters of every column of the range; 8.43 when never set.
        ''' </summary>
        Public Property ColumnWidth As Object
            Get
                Dim width As Double
                Return If(ws.widths.TryGetValue(c1, width), width, 8.43)
            End Get
            Set(value As Object)
                For c As Integer = c1 To c1 + w - 1
                    ws.widths(c) = CDbl(value)
                Next
            End Set
        End Property

        Friend Function GetFmt(name As String, unset As Object) As Object
            Dim v As Object = Nothing
            Return If(ws.FormatAt(r1, c1).TryGetValue(name, v), v, unset)
        End Function

        ''' <summary>
        ''' Records a format property on the layer that matches the range: the whole sheet, whole
        ''' columns, whole rows, or each cell.
        ''' </summary>
        Friend Sub SetFmt(name As String, v As Object)
            stamps += 1
            Dim stamp As New KeyValuePair(Of Long, Object)(stamps, v)
            Dim allRows As Boolean = (h = ws.book.maxRows), allCols As Boolean = (w = ws.book.maxCols)
            For r As Integer = If(allRows, 0, r1) To If(allRows, 0, r1 + h - 1)
                For c As Integer = If(allCols, 0, c1) To If(allCols, 0, c1 + w - 1)
                    Dim l As Layer = Nothing
                    If Not ws.formats.TryGetValue(Key(r, c), l) Then
                        l = New Layer
                        ws.formats(Key(r, c)) = l
                    End If
                    l(name) = stamp
                Next
            Next
        End Sub
    End Class

    ''' <summary>
    ''' The font of a range; setting a property formats the whole range.
    ''' </summary>
    Public Class Font
        Private ReadOnly rng As Range

        Friend Sub New(owner As Range)
            rng = owner
        End Sub

        Public Property Bold As Object
            Get
                Return rng.GetFmt("bold", False)
            End Get
            Set(value As Object)
                rng.SetFmt("bold", CBool(value))
            End Set
        End Property

        Public Property Size As Object
            Get
                Return rng.GetFmt("fontsize", 11.0)
            End Get
            Set(value As Object)
                rng.SetFmt("fontsize", CDbl(value))
            End Set
        End Property

        Public Property Name As Object
            Get
                Return rng.GetFmt("fontname", "Calibri")
            End Get
            Set(value As Object)
                rng.SetFmt("fontname", CStr(value))
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The fill of a range. Color is Excel's &amp;HBBGGRR value, as RGB() gives it.
    ''' </summary>
    Public Class Interior
        Private ReadOnly rng As Range

        Friend Sub New(owner As Range)
            rng = owner
        End Sub

        Public Property Color As Object
            Get
                Return rng.GetFmt("fill", &HFFFFFF)
            End Get
            Set(value As Object)
                rng.SetFmt("fill", CInt(value))
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Print settings with Excel's defaults; margins are in points. Zoom = False means fit to
    ''' FitToPagesWide x FitToPagesTall pages.
    ''' </summary>
    Public Class PageSetup
        Public Property Orientation As XlPageOrientation
        Public Property FitToPagesWide As Object = 1
        Public Property FitToPagesTall As Object = 1
        Public Property Zoom As Object = 100
        Public Property TopMargin As Double = 54
        Public Property BottomMargin As Double = 54
        Public Property LeftMargin As Double = 50.4
        Public Property RightMargin As Double = 50.4
        Public Property HeaderMargin As Double = 21.6
        Public Property FooterMargin As Double = 21.6
        Public Property CenterHeader As String
        Public Property LeftFooter As String
        Public Property CenterFooter As String
        Public Property RightFooter As String
        Public Property PrintTitleRows As String
        Public Property PrintGridlines As Boolean

        Friend Sub WriteTo(sh As ISheet)
            sh.PrintSetup.Landscape = (Orientation = XlPageOrientation.xlLandscape)
            If TypeOf Zoom Is Boolean AndAlso Not CBool(Zoom) Then
                sh.FitToPage = True
                sh.PrintSetup.FitWidth = CShort(FitToPagesWide)
                sh.PrintSetup.FitHeight = CShort(FitToPagesTall)
            Else
                sh.FitToPage = False
                sh.PrintSetup.Scale = CShort(Zoom)
            End If
            sh.SetMargin(MarginType.TopMargin, TopMargin / 72)
            sh.SetMargin(MarginType.BottomMargin, BottomMargin / 72)
            sh.SetMargin(MarginType.LeftMargin, LeftMargin / 72)
            sh.SetMargin(MarginType.RightMargin, RightMargin / 72)
            sh.SetMargin(MarginType.HeaderMargin, HeaderMargin / 72)
            sh.SetMargin(MarginType.FooterMargin, FooterMargin / 72)
            If CenterHeader <> "" Then sh.Header.Center = CenterHeader
            If LeftFooter <> "" Then sh.Footer.Left = LeftFooter
            If CenterFooter <> "" Then sh.Footer.Center = CenterFooter
            If RightFooter <> "" Then sh.Footer.Right = RightFooter
            If PrintTitleRows <> "" Then
                Dim rows() As String = PrintTitleRows.Replace("$", "").Split(":"c)
                sh.RepeatingRows = New CellRangeAddress(CInt(rows(0)) - 1, CInt(rows(rows.Length - 1)) - 1, -1, -1)
            End If
            sh.IsPrintGridlines = PrintGridlines
        End Sub
    End Class
End Namespace
