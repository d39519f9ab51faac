' Exports the scope of a value chain to a hidden Excel worksheet by walking it as a visitor.
' visitUniverse starts Excel and sizes the progress bar. visitValueChain, visitFunctions and
' visitFunction then write one row per function and one per process, each with an X in the column
' that matches its scope. The header and the sheet-wide formatting are applied only after the
' walk, because createHeader runs last and reuses row 1. The constructor's filters decide which
' groups and functions are written, and CancelButtonTest is checked between rows so that a cancel
' ends the walk and skips the header and page setup.
Imports System.Globalization
Imports System.Threading
Imports System.IO
Imports UniverseCollector

Public Class visitAndCreateExcelXLSFileOfTheScope
    Inherits visitUniverse
    Implements IDisposable

    Private _filename As String
    Private _worksheet As Microsoft.Office.Interop.Excel.Worksheet
    Private _workbook As Microsoft.Office.Interop.Excel.Workbook
    ''' <summary>
    ''' The next sheet row to write. visitValueChain sets it to 2 so that data starts below the
    ''' header, each function or process row advances it by one, and visitUniverse sets it back to 1
    ''' before createHeader.
    ''' </summary>
    Private _currentRowNumber As Integer = 1
    ''' <summary>
    ''' These are the filters from the constructor. An empty process type means all three function
    ''' groups, and an empty function name means every function in them.
    ''' </summary>
    Private _selectedScope As String
    Private _selectedProcessType As String
    Private _selectedFunctionName As String

    ''' <summary>
    ''' diagramParsed is raised once per process row written, and initiateProgressBar is raised once
    ''' per run, before the walk starts.
    ''' </summary>
    Public Event diagramParsed()
    Public Event initiateProgressBar(ByVal maxValue As Integer)

    ''' <summary>
    ''' Passes the sheet and the workbook opened by visitUniverse to NAR, then suppresses
    ''' finalization because the cleanup has already run.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        NAR(_worksheet)
        NAR(_workbook)
        GC.SuppressFinalize(Me)

    End Sub

    Public Sub New(ByVal filename As String, ByVal selectedScope As String, ByVal processType As String, ByVal functionName As String)
        _filename = filename
        _selectedScope = selectedScope
        _selectedProcessType = processType
        _selectedFunctionName = functionName
    End Sub

    Public Overrides Sub visitUniverse(ByVal universe As Universe)
        Dim currentCulture As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' Excel interop calls run under en-US culture, and the caller's culture is put back at
        ' the end of the normal path and on cancel.
        Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture("en-US")


        Dim excelApp As New Microsoft.Office.Interop.Excel.ApplicationClass()
        ' Ignoring requests from other applications and disabling screen updates and workbook
        ' events keeps the hidden instance limited to the writes made here.
        excelApp.Application.IgnoreRemoteRequests = True
        excelApp.Visible = False
        excelApp.DisplayAlerts = False 'Don't display save-warnings and other nag-dialogs
        excelApp.UserControl = False

        excelApp.ScreenUpdating = False
        excelApp.EnableEvents = False

        Dim books As Microsoft.Office.Interop.Excel.Workbooks = excelApp.Workbooks
        _workbook = books.Add(Microsoft.Office.Interop.Excel.XlWBATemplate.xlWBATWorksheet)
        If _workbook IsNot Nothing Then
            _worksheet = _workbook.ActiveSheet
        End If
        If _worksheet IsNot Nothing Then
            _currentRowNumber = 5
            Dim progressBarMaxVal As Integer
            ' A selected function name takes precedence over a process type when sizing the bar.
            ' The product is stored in an Integer and rounded, so 100 diagrams give 107 and 50
            ' diagrams give 53.5, which rounds to 54.
            If _selectedProcessType = "" And _selectedFunctionName = "" Then
                progressBarMaxVal = universe.getAllDiagramsInUniverse.Count * 1.07
            ElseIf _selectedFunctionName <> "" Then
                progressBarMaxVal = universe.valueChain.getFunctionFromName(_selectedFunctionName).getAllDiagramsInFunction.Count * 1.07
            ElseIf _selectedProcessType <> "" Then
                progressBarMaxVal = universe.valueChain.getFunctionsFromFunctionType(_selectedProcessType).getAllDiagramsInFunctions.Count * 1.07
            End If
            RaiseEvent initiateProgressBar(progressBarMaxVal)
            visitValueChain(universe.valueChain)
            ' On cancel, the workbook goes to the quit_Excel overload without a file name, the
            ' header and page setup are skipped, and the caller's culture is restored before
            ' returning.
            If CancelButtonTest Then
                quit_Excel(excelApp, books, _workbook, _worksheet)
                Thread.CurrentThread.CurrentCulture = currentCulture
                Exit Sub
            End If

            ' The header is written after the data, so the counter goes back to the first row.
            _currentRowNumber = 1
            createHeader()

            _worksheet.Name = "Scoping"

            changePageSetup(_worksheet)
            Dim xlSheetRows As Microsoft.Office.Interop.Excel.Range = _worksheet.Rows
            xlSheetRows.AutoFit()

            NAR(xlSheetRows)
        End If

        ' Any existing file is removed before quit_Excel receives the name. A failed delete is
        ' swallowed, so the export still continues.
        If File.Exists(_filename) Then
            Try
                File.Delete(_filename)
            Catch ex As Exception

            End Try
        End If
        quit_Excel(_filename, excelApp, books, _workbook, _worksheet)

        Thread.CurrentThread.CurrentCulture = currentCulture
    End Sub


    Private Sub createHeader()
        Dim xlTopLevelRange As Microsoft.Office.Interop.Excel.Range
        Dim xlRange As Microsoft.Office.Interop.Excel.Range

        ' Because this runs after the data is written, the wrap, top alignment and 8-point Arial
        ' font reach every row already filled.
        xlRange = _worksheet.Cells
        xlRange.WrapText = True
        xlRange.HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignGeneral
        xlRange.VerticalAlignment = Microsoft.Office.Interop.Excel.XlVAlign.xlVAlignTop
        Dim xlFont As Microsoft.Office.Interop.Excel.Font = xlRange.Font
        xlFont.Size = 8
        xlFont.Name = "Arial"
        NAR(xlFont)
        NAR(xlRange)

        Dim headerCaptions As New ArrayList
        headerCaptions.Add("Process Type")
        headerCaptions.Add("IP Code")
        headerCaptions.Add("Process Name")
        headerCaptions.Add("Phase 1")
        headerCaptions.Add("Phase 2")
        headerCaptions.Add("Phase 3")
        headerCaptions.Add("Not in scope")
        headerCaptions.Add("Undefined")


        Dim headerCapt As Object() = headerCaptions.ToArray()
        Dim xlRows As Microsoft.Office.Interop.Excel.Range = _worksheet.Rows
        ' Row 1 is resized to eight cells and receives the whole caption array in a single
        ' assignment.
        xlRange = xlRows(_currentRowNumber, System.Reflection.Missing.Value)
        xlTopLevelRange = xlRange.Resize(1, headerCaptions.Count)
        xlTopLevelRange.Value = headerCapt
        xlFont = xlTopLevelRange.Font
        xlFont.Bold = True

        NAR(xlFont)
        NAR(xlTopLevelRange)
        NAR(xlRange)
        NAR(xlRows)

        ' Widths are chosen by substring of the lower-cased caption. "IP Code" gets 10, "Process
        ' Name" matches "name" and gets 24.29, and "Process Type" falls through to 10.14.
        For i = 0 To headerCaptions.Count - 1
            Dim lowerCaseHeader As String = CStr(headerCaptions(i)).ToLower
            Dim columnNumber As Integer = i + 1
            Dim xlColumns As Microsoft.Office.Interop.Excel.Range = _worksheet.Columns
            xlRange = xlColumns(columnNumber, System.Reflection.Missing.Value)
            If lowerCaseHeader.IndexOf("ip code") >= 0 Or lowerCaseHeader.IndexOf("abbrev") >= 0 Then
                xlRange.ColumnWidth = 10
            ElseIf lowerCaseHeader.IndexOf("name") >= 0 Then
                xlRange.ColumnWidth = 24.29
            ElseIf lowerCaseHeader.IndexOf("description") >= 0 Then
                xlRange.ColumnWidth = 10.14
            Else
                xlRange.ColumnWidth = 10.14
            End If

            NAR(xlRange)
            NAR(xlColumns)
        Next
    End Sub


    Public Overrides Sub visitValueChain(ByVal valueChain As valueChainClass)
        ' Groups are written in a fixed order (operational, infrastructure, collaborative), and
        ' each one is skipped when it is empty or excluded by the selected process type.
        _currentRowNumber = 2
        If Not CancelButtonTest And valueChain.operationalFunctions.count > 0 And (_selectedProcessType = "" Or _selectedProcessType = "Operations") Then visitFunctions(valueChain.operationalFunctions)
        If Not CancelButtonTest And valueChain.infrastructureFunctions.count > 0 And (_selectedProcessType = "" Or _selectedProcessType = "Infrastructure") Then visitFunctions(valueChain.infrastructureFunctions)
        If Not CancelButtonTest And valueChain.collaborativeFunctions.count > 0 And (_selectedProcessType = "" Or _selectedProcessType = "Collaborative") Then visitFunctions(valueChain.collaborativeFunctions)
    End Sub


    Public Overrides Sub visitFunctions(ByVal functions As functionsClass)
        For indexFunction = 0 To functions.count - 1
            Dim functionItem As functionClass = functions.item(indexFunction)
            ' The cancel check comes after each function, so a cancel raised inside visitFunction
            ' also stops the remaining functions of this group.
            If functionItem.name = _selectedFunctionName Or _selectedFunctionName = "" Then visitFunction(functionItem)
            If CancelButtonTest Then Exit Sub
        Next
    End Sub

    Public Overrides Sub visitProcesses(ByVal processes As processesClass)
        If CancelButtonTest Then
        Else
        End If

    End Sub

    Public Overrides Sub visitFunction(ByVal functionItem As functionClass)
        Dim xlFirstRowRange As Microsoft.Office.Interop.Excel.Range
        Dim xlCellRange As Microsoft.Office.Interop.Excel.Range
        Dim xlCells As Microsoft.Office.Interop.Excel.Range
        xlCells = _worksheet.Cells

        ' The function's own row holds the type, abbreviation, cleaned name and scope mark, and
        ' its processes follow on the rows below.
        xlCells.Item(_currentRowNumber, 1) = functionItem.FunctionType

        xlCellRange = xlCells.Item(_currentRowNumber, 1)
        xlCellRange.WrapText = True
        NAR(xlCellRange)

        xlCells.Item(_currentRowNumber, 2) = functionItem.abbreviation

        xlCellRange = xlCells.Item(_currentRowNumber, 2)
        ' The light grey fill covers the entire row, which sets function rows apart from their
        ' process rows.
        xlCellRange.EntireRow.Interior.Color = RGB(211, 211, 211)
        xlCellRange.WrapText = True
        NAR(xlCellRange)

        Dim tempFunctionName As String = functionItem.name
        ' All carriage returns are removed and line feeds are trimmed from both ends. For example,
        ' vbLf & vbLf & "Billing" & vbCr becomes "Billing".
        tempFunctionName = tempFunctionName.Replace(vbCr, "").TrimStart(vbLf).TrimStart(vbLf).TrimEnd(vbLf).TrimEnd(vbCr)

        ' A leading "=", "-" or "@" would make Excel read the cell as a formula, so an apostrophe
        ' is added to keep it as text.
        If Not tempFunctionName Is Nothing AndAlso (tempFunctionName.StartsWith("=") Or tempFunctionName.StartsWith("-") Or tempFunctionName.StartsWith("@")) Then
            tempFunctionName = "'" & tempFunctionName
        End If
        xlCells.Item(_currentRowNumber, 3) = tempFunctionName

        xlCellRange = xlCells.Item(_currentRowNumber, 3)
        xlCellRange.WrapText = True
        NAR(xlCellRange)

        Dim scopeColumn As Integer = getColumnNumber(functionItem.scope)
        xlCells.Item(_currentRowNumber, scopeColumn) = "X"
        xlCellRange = xlCells.Item(_currentRowNumber, scopeColumn)
        NAR(xlCellRange)

        _currentRowNumber = _currentRowNumber + 1

        ' Each process gets its own row, with the same function type in column 1 and its IP code
        ' in column 2.
        For indexProcesses = 0 To functionItem.processes.count - 1

            Dim processItem As processWithSubProcessClass = functionItem.processes.item(indexProcesses)
            xlCells.Item(_currentRowNumber, 1) = functionItem.FunctionType

            xlCellRange = xlCells.Item(_currentRowNumber, 1)
            xlCellRange.WrapText = True
            NAR(xlCellRange)

            xlCells.Item(_currentRowNumber, 2) = processItem.IPCode

            xlCellRange = xlCells.Item(_currentRowNumber, 2)
            xlCellRange.WrapText = True
            NAR(xlCellRange)

            Dim processName As String = processItem.name
            processName = processName.Replace(vbCr, "").TrimStart(vbLf).TrimStart(vbLf).TrimEnd(vbLf).TrimEnd(vbCr)
            If Not processName Is Nothing AndAlso (processName.StartsWith("=") Or processName.StartsWith("-") Or processName.StartsWith("@")) Then
                processName = "'" & processName
            End If
            xlCells.Item(_currentRowNumber, 3) = processName

            xlCellRange = xlCells.Item(_currentRowNumber, 3)
            xlCellRange.WrapText = True
            NAR(xlCellRange)

            scopeColumn = getColumnNumber(processItem.scope)
            xlCells.Item(_currentRowNumber, scopeColumn) = "X"
            xlCellRange = xlCells.Item(_currentRowNumber, scopeColumn)
            xlCellRange.WrapText = True
            NAR(xlCellRange)

            _currentRowNumber = _currentRowNumber + 1
            ' The event fires once per process row, and the cancel check follows so the walk can
            ' stop mid-function, after releasing xlCells.
            RaiseEvent diagramParsed()
            If CancelButtonTest Then
                NAR(xlCells)
                Exit Sub
            End If


        Next

        If CancelButtonTest Then
        Else
            NAR(xlCells)
        End If
    End Sub

    ''' <summary>
    ''' Columns follow the header order: 4 to 6 are Phase 1 to 3, 7 is "Not in scope" and 8 is
    ''' "Undefined", which also takes an empty or unknown scope.
    ''' </summary>
    Public Function getColumnNumber(ByVal scope As String)
        ' A scope maps to its header column, so "Scope2" gives 5 (Phase 2), while "" or any
        ' unlisted value gives 8.
        Select Case scope
            Case "Scope0"
                Return 7
            Case "Scope1"
                Return 4
            Case "Scope2"
                Return 5
            Case "Scope3"
                Return 6
            Case "Scope9"
                Return 8
            Case Else
                Return 8
        End Select
    End Function

    ''' <summary>
    ''' Processes are written inside visitFunction's own loop, so this override and the sub-process
    ''' overrides below write nothing to the sheet.
    ''' </summary>
    Public Overrides Sub visitProcessWithSubProcess(ByVal process As processWithSubProcessClass)
        If CancelButtonTest Then
        Else
        End If
    End Sub

    Public Overrides Sub visitSubProcesses(ByVal subProcesses As subProcessesClass)
    End Sub

    Public Overrides Sub visitProcessWithoutSubProcess(ByVal subProcess As processWithoutSubProcessClass)

    End Sub


End Class
