' Exports user defined field values from process models into a new, hidden Excel workbook through
' COM interop. The workbook has one worksheet each for process groups, processes, tasks and
' subprocesses, gateways, events and data objects. visitUniverse walks the value chain's functions
' and their processes, optionally filtered by process type or function name, while visitProcess
' covers a single process with its own field definitions. For each sheet the createWorksheetFor*
' methods write the data rows first, from row 2, and then a header goes into row 1; the header's
' column order must match the array positions those methods fill. The fields _worksheet,
' _currentRowNumber, _maxHierarchyDepth and _availableUDFs carry state between these calls, and
' the cancel flag is polled between steps so every exit path restores the thread culture.
Imports System.Globalization
Imports System.Reflection
Imports Microsoft.Office.Interop.Excel
Imports bpmn

''' <summary>
''' Keeps the workbook and the sheet currently being filled as fields, so the private writers can
''' reach them without parameters; Dispose hands both references to NAR.
''' </summary>
Public Class visitAndCreateExcelXLSFilesUserDefinedFields
    Implements IDisposable

    ''' <summary>
    ''' Target path for the export; an existing file at this path is deleted before quit_Excel
    ''' receives it.
    ''' </summary>
    Private _filename As String
    Private _worksheet As Worksheet
    Private _workbook As Workbook
    ''' <summary>
    ''' One-based Excel row that the next write goes to; each writer increments it after its row,
    ''' and every sheet resets it before and after its data.
    ''' </summary>
    Private _currentRowNumber As Integer = 1
    Private _selectedProcessType As String
    Private _selectedFunctionName As String
    ''' <summary>
    ''' Number of hierarchy levels the element sheets reserve code/name column pairs for. Levels 1
    ''' and 2 are the process group and process columns, so the default of 2 adds no subprocess
    ''' pairs.
    ''' </summary>
    Private _maxHierarchyDepth As Integer = 2
    ''' <summary>
    ''' Column definitions per sheet kind; UDF columns appear in this collection's order, and each
    ''' element's values are placed by matching ids against it.
    ''' </summary>
    Private _availableUDFs As udf.availableUserDefinedFields

    ''' <summary>
    ''' Raised once at the end of each createWorksheetFor* call, so a listener advances one step per
    ''' call toward the maximum announced by initiateProgressBar.
    ''' </summary>
    Public Event diagramParsed()
    Public Event initiateProgressBar(ByVal maxValue As Integer)

    Private isUniverse As Boolean = True

    ''' <summary>
    ''' Passes the worksheet and workbook references to NAR; the Excel application itself is only
    ''' local to the visit methods and is handled by quit_Excel there.
    ''' </summary>
    Sub Dispose() Implements IDisposable.Dispose
        generalExcelFunctions.NAR(_worksheet)
        generalExcelFunctions.NAR(_workbook)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Constructor for the class
    ''' </summary>
    Sub New(ByVal filename As String, ByVal processType As String, ByVal functionName As String)
        _filename = filename
        _selectedProcessType = processType
        _selectedFunctionName = functionName
    End Sub

    ''' <summary>
    ''' Writes the user defined fields of all process groups, processes and elements in the universe
    ''' into one workbook with a worksheet per element kind
    ''' </summary>
    Public Sub visitUniverse(ByVal universe As UniverseCollector.Universe)
        isUniverse = True
        _availableUDFs = universe.availableUserDefinedFields
        ' Taken from the whole universe so that every element sheet shares one column layout,
        ' whichever process a row comes from.
        _maxHierarchyDepth = universe.getMaxHierarchyDepth()
        Dim currentThreadCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' The thread runs under en-US during the export, so culture-dependent formatting does not
        ' follow the user's settings. The previous culture is kept for restoring, at the end and
        ' on cancel.
        Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture("en-US")

        ' A private Excel instance is created per export; every exit path below passes it to
        ' quit_Excel.
        Dim excelApp As New Microsoft.Office.Interop.Excel.Application
        ' Keeps dynamic data exchange requests from other applications away from this hidden
        ' instance while it is being filled.
        excelApp.Application.IgnoreRemoteRequests = True

        ' Add a new workbook.
        excelApp.Visible = False
        ' With alerts, screen updating and events off, the hidden instance shows no dialogs and
        ' runs no workbook event code while the sheets are built.
        excelApp.DisplayAlerts = False
        excelApp.UserControl = False
        excelApp.ScreenUpdating = False
        excelApp.EnableEvents = False
        Dim excelWorkbooks As Workbooks = excelApp.Workbooks

        ' Sheet order in this list becomes tab order. The same strings are matched in the Select
        ' Case below and in visitFunctionsForCertainWorksheet, so a rename must be made in all
        ' three places.
        Dim WorksheetList As New ArrayList
        WorksheetList.Add("Process Groups")
        WorksheetList.Add("Processes")
        WorksheetList.Add("Tasks and Subprocesses")
        WorksheetList.Add("Gateways")
        WorksheetList.Add("Events")
        WorksheetList.Add("Data Objects")

        ' The single-worksheet template yields a workbook with exactly one sheet, which the first
        ' loop pass uses instead of adding one.
        _workbook = excelWorkbooks.Add(XlWBATemplate.xlWBATWorksheet)

        Dim firstSheetUsed As Boolean = False
        Dim numberOfRuns As Integer
        ' Progress maximum: five sheets that each tick once per diagram, plus one process group
        ' tick per function, scaled by 1.07. Example: 10 diagrams and 4 functions give (50 + 4) *
        ' 1.07 = 57.78, which CInt rounds to 58. When both filters are set, the function-name
        ' branch wins.
        If _selectedProcessType = "" And _selectedFunctionName = "" Then
            numberOfRuns = CInt((5 * universe.getAllDiagramsInUniverse().Count + universe.valueChain.allFunctions.count) * 1.07)
        ElseIf _selectedFunctionName <> "" Then
            numberOfRuns = CInt((5 * universe.getAllDiagramsInUniverse().Count + 1) * 1.07)
        ElseIf _selectedProcessType <> "" Then
            numberOfRuns = CInt((5 * universe.getAllDiagramsInUniverse().Count + universe.valueChain.getFunctionsFromFunctionType(_selectedProcessType).count) * 1.07)
        End If

        ' Listeners size their progress bar here, before any diagramParsed is raised.
        RaiseEvent initiateProgressBar(numberOfRuns)

        ' Checked once before any sheet is touched; the culture must be restored on this path as
        ' on every other exit.
        If generalExcelFunctions.CancelButtonTest Then
            generalExcelFunctions.quit_Excel(_filename, excelApp, excelWorkbooks, _workbook, _worksheet)
            Threading.Thread.CurrentThread.CurrentCulture = currentThreadCulture
            Exit Sub
        End If

        For Each currentWorksheetName As String In WorksheetList
            _currentRowNumber = 1
            ' From the second pass on, a sheet is added after the current last one; Excel makes a
            ' newly added sheet active, so the ActiveSheet read below returns it.
            If firstSheetUsed Then
                Dim sheets As Sheets = _workbook.Sheets
                Dim currentCount As Integer = sheets.Count
                Dim lastSheet As Worksheet = CType(sheets.Item(currentCount), Worksheet)

                Dim newSheet As Worksheet = CType(sheets.Add(Type.Missing, lastSheet, Missing.Value, Missing.Value), Microsoft.Office.Interop.Excel.Worksheet)

                ' The temporary COM references used to add the sheet are released at once, leaving
                ' only _worksheet pointing at the new sheet.
                generalExcelFunctions.NAR(newSheet)
                generalExcelFunctions.NAR(lastSheet)
                generalExcelFunctions.NAR(sheets)
            End If

            firstSheetUsed = True

            ' Every writer called below works on _worksheet, so it must be set before the Select
            ' Case runs.
            _worksheet = CType(_workbook.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet)

            Select Case currentWorksheetName
                Case "Process Groups"
                    ' Data rows are written first starting at row 2; the header follows into row
                    ' 1, and its whole-sheet font and wrap settings then also cover these rows.
                    _currentRowNumber = 2
                    visitValueChainForCertainWorksheet(universe.valueChain, currentWorksheetName)
                    If generalExcelFunctions.CancelButtonTest Then
                        generalExcelFunctions.quit_Excel(_filename, excelApp, excelWorkbooks, _workbook, _worksheet)
                        Threading.Thread.CurrentThread.CurrentCulture = currentThreadCulture
                        Exit Sub
                    End If
                    ' Resetting to 1 puts the header above the data just written; the header
                    ' methods increment the counter afterwards, but the next pass resets it
                    ' anyway.
                    _currentRowNumber = 1
                    ' Empty first and second texts give the process group layout: abbreviation,
                    ' name, UDFs, IP ID, the same columns createWorksheetForProcessGroup fills.
                    createHeaderForHierarchyLevels("", "", _availableUDFs.udfProcessGroup)
                Case "Processes"
                    _currentRowNumber = 2
                    visitValueChainForCertainWorksheet(universe.valueChain, currentWorksheetName)
                    If generalExcelFunctions.CancelButtonTest Then
                        generalExcelFunctions.quit_Excel(_filename, excelApp, excelWorkbooks, _workbook, _worksheet)
                        Threading.Thread.CurrentThread.CurrentCulture = currentThreadCulture
                        Exit Sub
                    End If
                    _currentRowNumber = 1
                    createHeaderForHierarchyLevels("Process IP Code", "Process Name", _availableUDFs.udfProcess)
                Case "Tasks and Subprocesses"
                    _currentRowNumber = 2
                    visitValueChainForCertainWorksheet(universe.valueChain, currentWorksheetName)
                    If generalExcelFunctions.CancelButtonTest Then
                        generalExcelFunctions.quit_Excel(_filename, excelApp, excelWorkbooks, _workbook, _worksheet)
                        Threading.Thread.CurrentThread.CurrentCulture = currentThreadCulture
                        Exit Sub
                    End If
                    _currentRowNumber = 1
                    ' The element header's hierarchy pairs depend on _maxHierarchyDepth, which was
                    ' set before the loop and matches the maxColumns used by
                    ' createWorksheetForElement.
                    createHeaderForElement("Task/Subprocess IP Code", "Task/Subprocess Name", _availableUDFs.udfTask)
                Case "Gateways"
                    _currentRowNumber = 2
                    visitValueChainForCertainWorksheet(universe.valueChain, currentWorksheetName)
                    If generalExcelFunctions.CancelButtonTest Then
                        generalExcelFunctions.quit_Excel(_filename, excelApp, excelWorkbooks, _workbook, _worksheet)
                        Threading.Thread.CurrentThread.CurrentCulture = currentThreadCulture
                        Exit Sub
                    End If
                    _currentRowNumber = 1
                    ' Gateways, events and data objects share the task/subprocess column labels;
                    ' for these kinds the rows put a fixed word such as "Gateway" in the code
                    ' column and the element id in IP ID.
                    createHeaderForElement("Task/Subprocess IP Code", "Task/Subprocess Name", _availableUDFs.udfGateway)
                Case "Events"
                    _currentRowNumber = 2
                    visitValueChainForCertainWorksheet(universe.valueChain, currentWorksheetName)
                    If generalExcelFunctions.CancelButtonTest Then
                        generalExcelFunctions.quit_Excel(_filename, excelApp, excelWorkbooks, _workbook, _worksheet)
                        Threading.Thread.CurrentThread.CurrentCulture = currentThreadCulture
                        Exit Sub
                    End If
                    _currentRowNumber = 1
                    createHeaderForElement("Task/Subprocess IP Code", "Task/Subprocess Name", _availableUDFs.udfEvent)
                Case "Data Objects"
                    _currentRowNumber = 2
                    visitValueChainForCertainWorksheet(universe.valueChain, currentWorksheetName)
                    If generalExcelFunctions.CancelButtonTest Then
                        generalExcelFunctions.quit_Excel(_filename, excelApp, excelWorkbooks, _workbook, _worksheet)
                        Threading.Thread.CurrentThread.CurrentCulture = currentThreadCulture
                        Exit Sub
                    End If
                    _currentRowNumber = 1
                    createHeaderForElement("Task/Subprocess IP Code", "Task/Subprocess Name", _availableUDFs.udfDataObject)
            End Select

            ' Renamed only after filling, so a cancel leaves the default sheet name.
            _worksheet.Name = currentWorksheetName
            generalExcelFunctions.changePageSetup(_worksheet)

            ' Row heights are fitted after the header has set wrapping on all cells, so wrapped
            ' text shows in full.
            Dim xlRows As Range = _worksheet.Rows
            xlRows.AutoFit()
            generalExcelFunctions.NAR(xlRows)
            ' The sheet reference is released at the end of each pass; the next pass reassigns
            ' _worksheet from ActiveSheet.
            generalExcelFunctions.NAR(_worksheet)
        Next

        ' The first sheet is activated so the saved workbook opens on the process groups tab
        ' rather than the last one added.
        Dim workbookSheets As Sheets = _workbook.Sheets
        Dim firstSheet As Worksheet = CType(workbookSheets.Item(1), Worksheet)
        firstSheet.Activate()
        generalExcelFunctions.NAR(firstSheet)
        generalExcelFunctions.NAR(workbookSheets)

        ' A failure to delete the old file is swallowed and the export still goes on to
        ' quit_Excel.
        If System.IO.File.Exists(_filename) Then
            Try
                System.IO.File.Delete(_filename)
            Catch ex As Exception

            End Try
        End If
        generalExcelFunctions.quit_Excel(_filename, excelApp, excelWorkbooks, _workbook, _worksheet)
        ' Restores the culture captured before the switch to en-US, matching the cancel paths.
        Threading.Thread.CurrentThread.CurrentCulture = currentThreadCulture
    End Sub
    ''' <summary>
    ''' Writes the user defined fields of a single process and its elements
    ''' into one workbook with a worksheet per element kind
    ''' </summary>
    Public Sub visitProcess(ByVal process As UniverseCollector.processWithSubProcessClass, ByVal singleProcessAvailableUDF As udf.availableUserDefinedFields)
        ' Field definitions come from the caller instead of a universe, so the columns reflect
        ' this one process.
        _availableUDFs = singleProcessAvailableUDF

        Dim diagram As BPMN.BPMNDiagram = process.diagram
        ' The header treats levels 1 and 2 as the process group and process columns, so the value
        ' returned for the diagram is shifted by two onto that scale.
        _maxHierarchyDepth = diagram.getMaxHierarchyDepth(0, Nothing) + 2

        Dim currentThreadCulture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture("en-US")

        Dim excelApp As New Microsoft.Office.Interop.Excel.Application
        excelApp.Application.IgnoreRemoteRequests = True

        ' Add a new workbook.
        excelApp.Visible = False
        excelApp.DisplayAlerts = False
        excelApp.UserControl = False
        excelApp.ScreenUpdating = False
        excelApp.EnableEvents = False
        Dim excelWorkbooks As Workbooks = excelApp.Workbooks

        Dim WorksheetList As New ArrayList
        WorksheetList.Add("Processes")
        WorksheetList.Add("Tasks and Subprocesses")
        WorksheetList.Add("Gateways")
        WorksheetList.Add("Events")
        WorksheetList.Add("Data Objects")

        _workbook = excelWorkbooks.Add(XlWBATemplate.xlWBATWorksheet)

        Dim firstSheetUsed As Boolean = False
        ' Each of the five sheets writes this one process exactly once, so five diagramParsed
        ' events fill the bar.
        Dim numberOfRuns As Integer = 5

        RaiseEvent initiateProgressBar(numberOfRuns)

        If generalExcelFunctions.CancelButtonTest Then
            generalExcelFunctions.quit_Excel(_filename, excelApp, excelWorkbooks, _workbook, _worksheet)
            Threading.Thread.CurrentThread.CurrentCulture = currentThreadCulture
            Exit Sub
        End If

        ' Same sheet-creation pattern as visitUniverse, without a process groups sheet.
        For Each currentWorksheetName As String In WorksheetList
            _currentRowNumber = 1
            If firstSheetUsed Then
                Dim sheets As Sheets = _workbook.Sheets
                Dim currentCount As Integer = sheets.Count
                Dim lastSheet As Worksheet = CType(sheets.Item(currentCount), Worksheet)

                Dim newSheet As Worksheet = CType(sheets.Add(Type.Missing, lastSheet, Missing.Value, Missing.Value), Microsoft.Office.Interop.Excel.Worksheet)

                generalExcelFunctions.NAR(newSheet)
                generalExcelFunctions.NAR(lastSheet)
                generalExcelFunctions.NAR(sheets)
            End If

            firstSheetUsed = True

            _worksheet = CType(_workbook.ActiveSheet, Microsoft.Office.Interop.Excel.Worksheet)

            Select Case currentWorksheetName
                Case "Processes"
                    _currentRowNumber = 2
                    ' Only one process row is written, taken from the process passed in, not from
                    ' a value chain walk.
                    createWorksheetForProcess(process, _availableUDFs.udfProcess)
                    If generalExcelFunctions.CancelButtonTest Then
                        generalExcelFunctions.quit_Excel(_filename, excelApp, excelWorkbooks, _workbook, _worksheet)
                        Threading.Thread.CurrentThread.CurrentCulture = currentThreadCulture
                        Exit Sub
                    End If
                    _currentRowNumber = 1
                    createHeaderForHierarchyLevels("Process IP Code", "Process Name", _availableUDFs.udfProcess)
                Case "Tasks and Subprocesses"
                    _currentRowNumber = 2
                    ' The type name string is the filter key inside createWorksheetForElement; for
                    ' tasks it also admits subprocesses there.
                    createWorksheetForElement(process, _availableUDFs.udfTask, GetType(BPMN.BPMNTask).Name)
                    If generalExcelFunctions.CancelButtonTest Then
                        generalExcelFunctions.quit_Excel(_filename, excelApp, excelWorkbooks, _workbook, _worksheet)
                        Threading.Thread.CurrentThread.CurrentCulture = currentThreadCulture
                        Exit Sub
                    End If
                    _currentRowNumber = 1
                    createHeaderForElement("Task/Subprocess IP Code", "Task/Subprocess Name", _availableUDFs.udfTask)
                Case "Gateways"
                    _currentRowNumber = 2
                    createWorksheetForElement(process, _availableUDFs.udfGateway, GetType(BPMN.BPMNGateway).Name)
                    If generalExcelFunctions.CancelButtonTest Then
                        generalExcelFunctions.quit_Excel(_filename, excelApp, excelWorkbooks, _workbook, _worksheet)
                        Threading.Thread.CurrentThread.CurrentCulture = currentThreadCulture
                        Exit Sub
                    End If
                    _currentRowNumber = 1
                    createHeaderForElement("Task/Subprocess IP Code", "Task/Subprocess Name", _availableUDFs.udfGateway)
                Case "Events"
                    _currentRowNumber = 2
                    createWorksheetForElement(process, _availableUDFs.udfEvent, GetType(BPMN.BPMNEvent).Name)
                    If generalExcelFunctions.CancelButtonTest Then
                        generalExcelFunctions.quit_Excel(_filename, excelApp, excelWorkbooks, _workbook, _worksheet)
                        Threading.Thread.CurrentThread.CurrentCulture = currentThreadCulture
                        Exit Sub
                    End If
                    _currentRowNumber = 1
                    createHeaderForElement("Task/Subprocess IP Code", "Task/Subprocess Name", _availableUDFs.udfEvent)
                Case "Data Objects"
                    _currentRowNumber = 2
                    createWorksheetForElement(process, _availableUDFs.udfDataObject, GetType(BPMN.BPMNDataobject).Name)
                    If generalExcelFunctions.CancelButtonTest Then
                        generalExcelFunctions.quit_Excel(_filename, excelApp, excelWorkbooks, _workbook, _worksheet)
                        Threading.Thread.CurrentThread.CurrentCulture = currentThreadCulture
                        Exit Sub
                    End If
                    _currentRowNumber = 1
                    createHeaderForElement("Task/Subprocess IP Code", "Task/Subprocess Name", _availableUDFs.udfDataObject)
            End Select

            _worksheet.Name = currentWorksheetName
            generalExcelFunctions.changePageSetup(_worksheet)

            Dim xlRows As Range = _worksheet.Rows
            xlRows.AutoFit()
            generalExcelFunctions.NAR(xlRows)
            generalExcelFunctions.NAR(_worksheet)

            ' Unlike visitUniverse, cancel is polled once more after each finished sheet.
            If generalExcelFunctions.CancelButtonTest Then
                generalExcelFunctions.quit_Excel(_filename, excelApp, excelWorkbooks, _workbook, _worksheet)
                Threading.Thread.CurrentThread.CurrentCulture = currentThreadCulture
                Exit Sub
            End If
        Next

        Dim workbookSheets As Sheets = _workbook.Sheets
        Dim firstSheet As Worksheet = CType(workbookSheets.Item(1), Worksheet)
        firstSheet.Activate()
        generalExcelFunctions.NAR(firstSheet)
        generalExcelFunctions.NAR(workbookSheets)

        If System.IO.File.Exists(_filename) Then
            Try
                System.IO.File.Delete(_filename)
            Catch ex As Exception

            End Try
        End If

        generalExcelFunctions.quit_Excel(_filename, excelApp, excelWorkbooks, _workbook, _worksheet)
        Threading.Thread.CurrentThread.CurrentCulture = currentThreadCulture
    End Sub
    ''' <summary>
    ''' Creates the user defined fields header for the element like events, gateways, tasks, data objects
    ''' </summary>
    Private Sub createHeaderForElement(ByVal firstText As String, ByVal secondText As String, ByVal availableUDFs As udf.userDefinedFieldCollection)
        ' Formatting is applied to every cell of the sheet, and because this runs after the data
        ' rows, it styles them too.
        Dim currentCells As Range = _worksheet.Cells
        currentCells.WrapText = True
        currentCells.HorizontalAlignment = XlHAlign.xlHAlignGeneral
        currentCells.VerticalAlignment = XlVAlign.xlVAlignTop

        Dim newFont As Font = currentCells.Font
        newFont.Size = 8
        newFont.Name = "Arial"
        generalExcelFunctions.NAR(newFont)
        generalExcelFunctions.NAR(currentCells)

        ' Column order must mirror createWorksheetForElement. For a depth of 3 and two UDFs: group
        ' abbreviation, group name, process code, process name, one subprocess pair, element code,
        ' element name, two UDFs, IP ID, which is 11 columns.
        Dim contents As New ArrayList

        contents.Add("Process Group Abbreviation")
        contents.Add("Process Group Name")
        contents.Add("Process IP Code")
        contents.Add("Process Name")

        ' One code/name pair per level from 3 up to the depth; with the default depth of 2 the
        ' loop does not run.
        For counter As Integer = 3 To _maxHierarchyDepth
            contents.Add("Task/Subprocess IP Code")
            contents.Add("Task/Subprocess Name")
        Next

        ' Skipped when empty, so a caller could drop the element's own pair; every caller of this
        ' method passes both texts.
        If firstText <> "" Then contents.Add(firstText)
        If secondText <> "" Then contents.Add(secondText)

        ' The header label for each UDF column is its propertyName, in the collection's index
        ' order, which is the order rows use.
        For udfCounter As Integer = 0 To availableUDFs.count - 1
            contents.Add(availableUDFs.retrieveFromIndex(udfCounter).propertyName)
        Next

        ' The IP ID header is last, matching the final array slot where the writers store the
        ' element id.
        contents.Add("IP ID")

        Dim contentsArray As Object() = contents.ToArray

        Dim xlRows As Range = _worksheet.Rows
        Dim xlCell As Range = xlRows.Item(_currentRowNumber)
        ' The row's first cell is widened to the header's length and filled in one assignment from
        ' the object array.
        Dim xlCells As Range = xlCell.Resize(1, contents.Count)
        xlCells.Value = contentsArray
        newFont = xlCells.Font
        newFont.Bold = True
        generalExcelFunctions.NAR(newFont)
        generalExcelFunctions.NAR(xlCells)
        generalExcelFunctions.NAR(xlCell)
        generalExcelFunctions.NAR(xlRows)

        Dim xlColumns As Range
        Dim xlColumn As Range
        Dim index As Integer
        ' Widths are chosen from the lowercased label text by substring, so UDF names are matched
        ' too: a UDF called "Owner Name" contains "name" and gets 24.29.
        For currentColumnNo As Integer = 0 To contents.Count - 1
            Dim columnContent As String = CStr(contents(currentColumnNo)).ToLower
            index = currentColumnNo + 1
            xlColumns = _worksheet.Columns
            xlColumn = xlColumns.Item(index)

            ' Tested first, so "Process IP Code" gets 10 even though later tests could also match
            ' other labels; "Process Group Abbreviation" matches "abbrev".
            If columnContent.IndexOf("ip code") >= 0 Or columnContent.IndexOf("abbrev") >= 0 Then
                xlColumn.ColumnWidth = 10
            Else
                If columnContent.IndexOf("name") >= 0 Then
                    xlColumn.ColumnWidth = 24.29
                Else
                    If columnContent.IndexOf("description") >= 0 Then
                        xlColumn.ColumnWidth = 35
                    Else
                        ' IP ID is the only column with wrapping turned off, overriding the
                        ' whole-sheet setting applied above.
                        If columnContent.IndexOf("ip id") >= 0 Then
                            xlColumn.ColumnWidth = 4.2
                            xlColumn.WrapText = False
                        Else
                            xlColumn.ColumnWidth = 20.71
                        End If

                    End If
                End If
            End If

            generalExcelFunctions.NAR(xlColumn)
            generalExcelFunctions.NAR(xlColumns)
        Next

        ' Leaves the counter on the row after the header.
        _currentRowNumber += 1
    End Sub
    ''' <summary>
    ''' Creates the user defined fields header for the hierarchy levels such as process groups and processes
    ''' </summary>
    Private Sub createHeaderForHierarchyLevels(ByVal firstColumnName As String, ByVal secondColumnName As String, ByVal availableUDFs As udf.userDefinedFieldCollection)
        ' Same whole-sheet formatting as the element header, applied after the data rows are
        ' already in place.
        Dim currentCells As Range = _worksheet.Cells
        currentCells.WrapText = True
        currentCells.HorizontalAlignment = XlHAlign.xlHAlignGeneral
        currentCells.VerticalAlignment = XlVAlign.xlVAlignTop

        Dim newFont As Font = currentCells.Font
        newFont.Size = 8
        newFont.Name = "Arial"
        generalExcelFunctions.NAR(newFont)
        generalExcelFunctions.NAR(currentCells)

        ' The group columns always come first, so every hierarchy sheet can be matched by
        ' abbreviation and name.
        Dim contents As New ArrayList

        contents.Add("Process Group Abbreviation")
        contents.Add("Process Group Name")

        ' The process group sheet passes empty strings, giving 2 + n + 1 columns; the process
        ' sheet passes both, giving 4 + n + 1, as the two row writers expect.
        If firstColumnName <> "" Then contents.Add(firstColumnName)
        If secondColumnName <> "" Then contents.Add(secondColumnName)

        For udfCounter As Integer = 0 To availableUDFs.count - 1
            contents.Add(availableUDFs.retrieveFromIndex(udfCounter).propertyName)
        Next

        contents.Add("IP ID")

        Dim contentsArray As Object() = contents.ToArray

        Dim xlRows As Range = _worksheet.Rows
        Dim xlCell As Range = xlRows.Item(_currentRowNumber)
        Dim xlCells As Range = xlCell.Resize(1, contents.Count)
        xlCells.Value = contentsArray
        newFont = xlCells.Font
        newFont.Bold = True
        generalExcelFunctions.NAR(newFont)
        generalExcelFunctions.NAR(xlCells)
        generalExcelFunctions.NAR(xlCell)
        generalExcelFunctions.NAR(xlRows)

        Dim xlColumns As Range
        Dim xlColumn As Range
        Dim index As Integer
        ' There is no IP ID case in this method, so that column falls to the 20.71 default and
        ' keeps wrapping.
        For currentColumnNo As Integer = 0 To contents.Count - 1
            Dim columnContent As String = CStr(contents(currentColumnNo)).ToLower
            index = currentColumnNo + 1
            xlColumns = _worksheet.Columns
            xlColumn = xlColumns.Item(index)
            If columnContent.IndexOf("ip code") >= 0 Or columnContent.IndexOf("abbrev") >= 0 Then
                xlColumn.ColumnWidth = 10
            Else
                If columnContent.IndexOf("name") >= 0 Then
                    xlColumn.ColumnWidth = 24.29
                Else
                    If columnContent.IndexOf("description") >= 0 Then
                        xlColumn.ColumnWidth = 35
                    Else
                        xlColumn.ColumnWidth = 20.71
                    End If
                End If
            End If
            generalExcelFunctions.NAR(xlColumn)
            generalExcelFunctions.NAR(xlColumns)
        Next

        ' Leaves the counter on the row after the header.
        _currentRowNumber += 1
    End Sub

#Region "Value Chain"
    ''' <summary>
    ''' Applies the User Defined Field code on the worksheet relevant to the given function objects
    ''' </summary>
    Private Sub visitValueChainForCertainWorksheet(ByVal valueChain As UniverseCollector.valueChainClass, ByVal worksheetName As String)
        ' The three function categories are visited in a fixed order, Operations, Infrastructure,
        ' Collaborative, and all append to the same sheet through the shared row counter. An empty
        ' process type selects all three, and the cancel flag is checked before each.
        If Not generalExcelFunctions.CancelButtonTest And valueChain.operationalFunctions.count > 0 And (_selectedProcessType = "" Or _selectedProcessType = "Operations") Then
            visitFunctionsForCertainWorksheet(valueChain.operationalFunctions, worksheetName)
        End If

        If Not generalExcelFunctions.CancelButtonTest And valueChain.infrastructureFunctions.count > 0 And (_selectedProcessType = "" Or _selectedProcessType = "Infrastructure") Then
            visitFunctionsForCertainWorksheet(valueChain.infrastructureFunctions, worksheetName)
        End If

        If Not generalExcelFunctions.CancelButtonTest And valueChain.collaborativeFunctions.count > 0 And (_selectedProcessType = "" Or _selectedProcessType = "Collaborative") Then
            visitFunctionsForCertainWorksheet(valueChain.collaborativeFunctions, worksheetName)
        End If
    End Sub
    ''' <summary>
    ''' Applies the User Defined Field code on the worksheet relevant to the function objects
    ''' </summary>
    Private Sub visitFunctionsForCertainWorksheet(ByVal functions As UniverseCollector.functionsClass, ByVal worksheetName As String)
        ' Dispatches by sheet name to the writer for that sheet; a name not listed here writes
        ' nothing.
        Dim currentFunction As UniverseCollector.functionClass

        Select Case worksheetName
            Case "Process Groups"
                For index As Integer = 0 To functions.count - 1
                    currentFunction = functions.item(index)
                    ' An empty function name means every function; otherwise only exact name
                    ' matches are written.
                    If currentFunction.name = _selectedFunctionName Or _selectedFunctionName = "" Then
                        createProcessGroupWorksheet(currentFunction)
                    End If
                    ' Cancel is polled after every function, including ones skipped by the name
                    ' filter.
                    If generalExcelFunctions.CancelButtonTest Then
                        Exit Sub
                    End If
                Next
            Case "Processes"
                For index As Integer = 0 To functions.count - 1
                    currentFunction = functions.item(index)
                    If currentFunction.name = _selectedFunctionName Or _selectedFunctionName = "" Then
                        createProcesses(currentFunction)
                    End If
                    If generalExcelFunctions.CancelButtonTest Then
                        Exit Sub
                    End If
                Next
            Case "Tasks and Subprocesses"
                For index As Integer = 0 To functions.count - 1
                    currentFunction = functions.item(index)
                    If currentFunction.name = _selectedFunctionName Or _selectedFunctionName = "" Then
                        createTasks(currentFunction)
                    End If
                    If generalExcelFunctions.CancelButtonTest Then
                        Exit Sub
                    End If
                Next
            Case "Gateways"
                For index As Integer = 0 To functions.count - 1
                    currentFunction = functions.item(index)
                    If currentFunction.name = _selectedFunctionName Or _selectedFunctionName = "" Then
                        createGateways(currentFunction)
                    End If
                    If generalExcelFunctions.CancelButtonTest Then
                        Exit Sub
                    End If
                Next
            Case "Events"
                For index As Integer = 0 To functions.count - 1
                    currentFunction = functions.item(index)
                    If currentFunction.name = _selectedFunctionName Or _selectedFunctionName = "" Then
                        createEvents(currentFunction)
                    End If
                    If generalExcelFunctions.CancelButtonTest Then
                        Exit Sub
                    End If
                Next
            Case "Data Objects"
                For index As Integer = 0 To functions.count - 1
                    currentFunction = functions.item(index)
                    If currentFunction.name = _selectedFunctionName Or _selectedFunctionName = "" Then
                        createDataObjects(currentFunction)
                    End If
                    If generalExcelFunctions.CancelButtonTest Then
                        Exit Sub
                    End If
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Each function produces a single row holding its own UDF values.
    ''' </summary>
    Private Sub createProcessGroupWorksheet(ByVal functionItem As UniverseCollector.functionClass)
        createWorksheetForProcessGroup(functionItem, _availableUDFs.udfProcessGroup)
    End Sub
    ''' <summary>
    ''' Creates the processes of each and every function
    ''' </summary>
    Private Sub createProcesses(ByVal functionItem As UniverseCollector.functionClass)
        ' One process row per process of the function, in the collection's index order.
        For index As Integer = 0 To functionItem.processes.count - 1
            Dim process As UniverseCollector.processWithSubProcessClass = functionItem.processes.item(index)

            createWorksheetForProcess(process, _availableUDFs.udfProcess)
            ' Cancel is polled per process here, while the task, gateway, event and data object
            ' loops below poll only once a whole function is done.
            If generalExcelFunctions.CancelButtonTest Then
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Creates the tasks of each and every function
    ''' </summary>
    Private Sub createTasks(ByVal functionItem As UniverseCollector.functionClass)
        ' Each process's diagram is scanned once per element sheet, so a diagram is visited five
        ' times across a full export.
        For index As Integer = 0 To functionItem.processes.count - 1
            Dim process As UniverseCollector.processWithSubProcessClass = functionItem.processes.item(index)

            createWorksheetForElement(process, _availableUDFs.udfTask, GetType(BPMN.BPMNTask).Name)
        Next
    End Sub
    ''' <summary>
    ''' Creates the gateways of each and every function
    ''' </summary>
    Private Sub createGateways(ByVal functionItem As UniverseCollector.functionClass)
        For index As Integer = 0 To functionItem.processes.count - 1
            Dim process As UniverseCollector.processWithSubProcessClass = functionItem.processes.item(index)

            createWorksheetForElement(process, _availableUDFs.udfGateway, GetType(BPMN.BPMNGateway).Name)
        Next
    End Sub
    ''' <summary>
    ''' Creates the events of each and every function
    ''' </summary>
    Private Sub createEvents(ByVal functionItem As UniverseCollector.functionClass)
        For index As Integer = 0 To functionItem.processes.count - 1
            Dim process As UniverseCollector.processWithSubProcessClass = functionItem.processes.item(index)

            createWorksheetForElement(process, _availableUDFs.udfEvent, GetType(BPMN.BPMNEvent).Name)
        Next
    End Sub
    ''' <summary>
    ''' Creates the data objects of each and every function
    ''' </summary>
    Private Sub createDataObjects(ByVal functionItem As UniverseCollector.functionClass)
        For index As Integer = 0 To functionItem.processes.count - 1
            Dim process As UniverseCollector.processWithSubProcessClass = functionItem.processes.item(index)

            createWorksheetForElement(process, _availableUDFs.udfDataObject, GetType(BPMN.BPMNDataobject).Name)
        Next
    End Sub
    ''' <summary>
    ''' Creates the worksheet for elements in a process such as events, gateways, tasks, data objects
    ''' </summary>
    Private Sub createWorksheetForElement(ByVal process As UniverseCollector.processWithSubProcessClass, ByVal availableUDFForThisElement As udf.userDefinedFieldCollection, ByVal elementType As String)
        ' Writes one row per matching graphical object of the process's diagram and raises
        ' diagramParsed once at the end, even when nothing matched.
        Dim diagram As BPMN.BPMNDiagram = process.diagram
        Dim parentFunction As UniverseCollector.functionClass = process.parentFunction

        ' Four identity values start every row: group abbreviation, group name, process code,
        ' process name.
        Dim fieldValues As Object() = New Object(3) {parentFunction.abbreviation, parentFunction.name, diagram.IPCode, diagram.name}
        Dim gros As bpmn.Collections.BPMNGraphicalObjects = diagram.getAllGraphicalObjectsInDiagram()
        ' Must equal the element header's column count. Example: depth 3 and 2 UDFs give 3*2 + 2 +
        ' 2 + 1 = 11, the same as the header's 4 + 2 + 2 + 2 + 1.
        Dim maxColumns As Integer = _maxHierarchyDepth * 2 + 2 + availableUDFForThisElement.count + 1
        ' Rows are written in whatever order the collection's sort produces.
        gros.sort()
        Dim singleElementDefinition As udf.userDefinedFieldCollection
        Dim elementIPCode As String
        Dim elementName As String
        Dim elementIPId As String
        Dim currentColumnNumber As Integer
        For Each gro As BPMN.BPMNGraphicalObject In gros
            ' A type name match admits gateways and data objects; the task sheet also takes
            ' subprocesses, and the event sheet takes start, intermediate and end events, whose
            ' concrete type names differ from BPMNEvent.
            If gro.GetType.Name = elementType Or (elementType = GetType(BPMN.BPMNTask).Name And gro.isSubProcess) Or (elementType = GetType(BPMN.BPMNEvent).Name And (gro.isStartEvent Or gro.isEndEvent Or gro.isIntermediateEvent)) Then
                ' Tasks and subprocesses show their own IP code and leave IP ID empty; gateways,
                ' events and data objects show a fixed kind word as their code and their graphical
                ' id as IP ID.
                Select Case gro.GetType.Name.ToLower
                    Case "bpmntask"
                        Dim specificTask As BPMN.BPMNTask = gro
                        singleElementDefinition = specificTask.userDefinedFields
                        elementIPCode = specificTask.IPCode
                        elementName = specificTask.name
                        elementIPId = ""
                    Case "bpmnsubprocess"
                        Dim specificSubprocess As BPMN.BPMNSubProcess = gro
                        singleElementDefinition = specificSubprocess.userDefinedFields
                        elementIPCode = specificSubprocess.IPCode
                        elementName = specificSubprocess.name
                        elementIPId = ""
                    Case "bpmngateway"
                        Dim specificGateway As BPMN.BPMNGateway = gro
                        singleElementDefinition = specificGateway.userDefinedFields
                        elementIPCode = "Gateway"
                        elementName = specificGateway.name
                        elementIPId = gro.id
                    Case "bpmnstartevent", "bpmnintermediateevent", "bpmnendevent"
                        Dim specificEvent As BPMN.BPMNEvent = gro
                        singleElementDefinition = specificEvent.userDefinedFields
                        elementIPCode = "Event"
                        elementName = specificEvent.name
                        elementIPId = gro.id
                    Case "bpmndataobject"
                        Dim specificDataObject As BPMN.BPMNDataobject = gro
                        singleElementDefinition = specificDataObject.userDefinedFields
                        elementIPCode = "Data Object"
                        elementName = specificDataObject.name
                        elementIPId = gro.id
                End Select

                ' Both branches build the same identity and hierarchy layout; only this one fills
                ' UDF columns.
                If Not singleElementDefinition Is Nothing AndAlso singleElementDefinition.count > 0 Then
                    currentColumnNumber = fieldValues.Length

                    ' Sized to the full column count, so unfilled positions reach the sheet as
                    ' empty cells and later columns stay aligned with the header.
                    Dim fieldValuesWithElementInfo(maxColumns - 1) As Object
                    For counter As Integer = 0 To fieldValues.Length - 1
                        fieldValuesWithElementInfo(counter) = fieldValues(counter)
                    Next
                    ' The id goes in the last slot, under the IP ID header.
                    fieldValuesWithElementInfo.SetValue(elementIPId, fieldValuesWithElementInfo.Length - 1)
                    ' A top-level element puts its code and name directly after the process
                    ' columns, in the first subprocess pair.
                    If gro.isContainedInSubProcess Is Nothing Then
                        fieldValuesWithElementInfo.SetValue(elementIPCode, currentColumnNumber)
                        currentColumnNumber += 1
                        fieldValuesWithElementInfo.SetValue(elementName, currentColumnNumber)
                        currentColumnNumber += 1
                    Else
                        ' Walks outward through the enclosing subprocesses until one has no
                        ' parent, collecting the chain innermost first.
                        Dim currentParentLevel As BPMN.BPMNSubProcess = gro.isContainedInSubProcess
                        Dim parentLevelList As New ArrayList
                        Do Until currentParentLevel Is Nothing
                            parentLevelList.Add(currentParentLevel)
                            currentParentLevel = currentParentLevel.isContainedInSubProcess
                        Loop

                        ' Reversed so the outermost subprocess fills the first pair. Example: a
                        ' task inside S2 inside S1 gives S1 code/name at positions 4-5, S2 at 6-7
                        ' and the task at 8-9. The chain length must stay within
                        ' _maxHierarchyDepth - 2 for the element pair to remain left of the UDF
                        ' columns.
                        parentLevelList.Reverse()
                        Dim specificSubprocess As BPMN.BPMNSubProcess
                        For Each specificSubprocess In parentLevelList
                            fieldValuesWithElementInfo.SetValue(specificSubprocess.IPCode, currentColumnNumber)
                            currentColumnNumber += 1
                            fieldValuesWithElementInfo.SetValue(specificSubprocess.name, currentColumnNumber)
                            currentColumnNumber += 1
                        Next

                        ' The element's own pair follows its ancestors; the name is read from the
                        ' graphical object here, not from elementName.
                        fieldValuesWithElementInfo.SetValue(elementIPCode, currentColumnNumber)
                        currentColumnNumber += 1
                        fieldValuesWithElementInfo.SetValue(gro.name, currentColumnNumber)
                        currentColumnNumber += 1
                    End If

                    ' UDF columns always start at position 2 * depth + 2, whatever depth this
                    ' element reached. With depth 3 that is index 8.
                    currentColumnNumber = _maxHierarchyDepth * 2 + 2
                    ' Values are placed by id against the available definitions. Example:
                    ' available [A, B, C] and element values [C, A] put A in the first UDF column,
                    ' leave B's empty and put C in the third.
                    For availableUDFCounter As Integer = 0 To availableUDFForThisElement.count - 1
                        Dim currentUDF As udf.userDefiniedField = availableUDFForThisElement.retrieveFromIndex(availableUDFCounter)
                        Dim fieldProcessed As Boolean = False
                        For udfCounter As Integer = 0 To singleElementDefinition.count - 1
                            Dim currentUDFInstance As udf.userDefiniedField = singleElementDefinition.retrieveFromIndex(udfCounter)
                            If currentUDF.id = currentUDFInstance.id Then
                                fieldValuesWithElementInfo.SetValue(currentUDFInstance.propertyValue, currentColumnNumber)
                                currentColumnNumber += 1
                                fieldProcessed = True
                                Exit For
                            End If
                        Next
                        ' A definition the element has no value for still consumes its column, so
                        ' later UDFs stay under their headers.
                        If Not fieldProcessed Then
                            currentColumnNumber += 1
                        End If
                    Next

                    ' The array is written starting at the first cell of the current row.
                    Dim xlRows As Range = _worksheet.Rows
                    Dim xlCell As Range = xlRows.Item(_currentRowNumber)
                    generalExcelFunctions.storeArrayIntoRange(xlCell, fieldValuesWithElementInfo)
                    generalExcelFunctions.NAR(xlCell)
                    generalExcelFunctions.NAR(xlRows)

                    fieldValuesWithElementInfo = Nothing
                    _currentRowNumber += 1
                Else
                    ' No UDF values: the same identity, hierarchy and IP ID layout is written, and
                    ' the UDF columns are left empty.
                    currentColumnNumber = fieldValues.Length

                    Dim fieldValuesWithElementInfo(maxColumns - 1) As Object
                    For counter As Integer = 0 To fieldValues.Length - 1
                        fieldValuesWithElementInfo(counter) = fieldValues(counter)
                    Next
                    fieldValuesWithElementInfo.SetValue(elementIPId, fieldValuesWithElementInfo.Length - 1)
                    If gro.isContainedInSubProcess Is Nothing Then
                        fieldValuesWithElementInfo.SetValue(elementIPCode, currentColumnNumber)
                        currentColumnNumber += 1
                        fieldValuesWithElementInfo.SetValue(elementName, currentColumnNumber)
                        currentColumnNumber += 1
                    Else
                        Dim currentParentLevel As BPMN.BPMNSubProcess = gro.isContainedInSubProcess
                        Dim parentLevelList As New ArrayList
                        Do Until currentParentLevel Is Nothing
                            parentLevelList.Add(currentParentLevel)
                            currentParentLevel = currentParentLevel.isContainedInSubProcess
                        Loop

                        parentLevelList.Reverse()
                        Dim specificSubprocess As BPMN.BPMNSubProcess
                        For Each specificSubprocess In parentLevelList
                            fieldValuesWithElementInfo.SetValue(specificSubprocess.IPCode, currentColumnNumber)
                            currentColumnNumber += 1
                            fieldValuesWithElementInfo.SetValue(specificSubprocess.name, currentColumnNumber)
                            currentColumnNumber += 1
                        Next

                        fieldValuesWithElementInfo.SetValue(elementIPCode, currentColumnNumber)
                        currentColumnNumber += 1
                        fieldValuesWithElementInfo.SetValue(gro.name, currentColumnNumber)
                        currentColumnNumber += 1
                    End If

                    Dim xlRows As Range = _worksheet.Rows
                    Dim xlCell As Range = xlRows.Item(_currentRowNumber)
                    generalExcelFunctions.storeArrayIntoRange(xlCell, fieldValuesWithElementInfo)
                    generalExcelFunctions.NAR(xlCell)
                    generalExcelFunctions.NAR(xlRows)

                    fieldValuesWithElementInfo = Nothing
                    _currentRowNumber += 1
                End If
            End If
        Next


        ' One tick per process per element sheet, which is the five-per-diagram term of the
        ' progress estimate.
        RaiseEvent diagramParsed()
    End Sub
    ''' <summary>
    ''' Creates the worksheet that contains the information about the processes in a BPMN Diagram
    ''' </summary>
    Private Sub createWorksheetForProcess(ByVal process As UniverseCollector.processWithSubProcessClass, ByVal availableUDFForThisElement As udf.userDefinedFieldCollection)
        ' Writes a single row for the process's diagram and its diagram-level UDF values.
        Dim diagram As BPMN.BPMNDiagram = process.diagram
        Dim parentFunction As UniverseCollector.functionClass = process.parentFunction

        Dim fieldValues As Object() = New Object(3) {parentFunction.abbreviation, parentFunction.name, diagram.IPCode, diagram.name}
        ' Matches the process header: 4 identity columns, n UDFs and IP ID. Example: 3 UDFs give 8
        ' columns; the IP ID slot is never filled here.
        Dim maxColumns As Integer = 4 + availableUDFForThisElement.count + 1
        Dim diagramDefinition As udf.userDefinedFieldCollection = diagram.userDefinedFields
        ' Missing or empty diagram UDFs fall to the short row below.
        If Not diagramDefinition Is Nothing AndAlso diagramDefinition.count > 0 Then
            Dim currentColumnNumber As Integer = fieldValues.Length
            Dim fieldValuesWithDiagramInfo() As Object = New Object(maxColumns - 1) {}
            For counter As Integer = 0 To fieldValues.Length - 1
                fieldValuesWithDiagramInfo(counter) = fieldValues(counter)
            Next

            ' UDF values start right after the four fixed values.
            currentColumnNumber = 4
            For availableUDFCounter As Integer = 0 To availableUDFForThisElement.count - 1
                Dim currentUDF As udf.userDefiniedField = availableUDFForThisElement.retrieveFromIndex(availableUDFCounter)
                Dim fieldProcessed As Boolean = False
                For udfCounter As Integer = 0 To diagramDefinition.count - 1
                    Dim currentUDFInstance As udf.userDefiniedField = diagramDefinition.retrieveFromIndex(udfCounter)
                    If currentUDF.id = currentUDFInstance.id Then
                        fieldValuesWithDiagramInfo.SetValue(currentUDFInstance.propertyValue, currentColumnNumber)
                        currentColumnNumber += 1
                        fieldProcessed = True
                        Exit For
                    End If
                Next
                ' Unmatched definitions still advance the column, keeping positions aligned with
                ' the header.
                If Not fieldProcessed Then
                    currentColumnNumber += 1
                End If
            Next

            Dim xlRows As Range = _worksheet.Rows
            Dim xlCell As Range = xlRows.Item(_currentRowNumber)
            generalExcelFunctions.storeArrayIntoRange(xlCell, fieldValuesWithDiagramInfo)
            generalExcelFunctions.NAR(xlCell)
            generalExcelFunctions.NAR(xlRows)

            fieldValuesWithDiagramInfo = Nothing
            _currentRowNumber += 1
        Else
            ' Only the four identity values are written; the UDF and IP ID columns stay empty.
            Dim fieldValuesWithDiagramInfo() As Object = New Object(fieldValues.Length - 1) {}
            For counter As Integer = 0 To fieldValues.Length - 1
                fieldValuesWithDiagramInfo(counter) = fieldValues(counter)
            Next
            Dim xlRows As Range = _worksheet.Rows
            Dim xlCell As Range = xlRows.Item(_currentRowNumber)
            generalExcelFunctions.storeArrayIntoRange(xlCell, fieldValuesWithDiagramInfo)
            generalExcelFunctions.NAR(xlCell)
            generalExcelFunctions.NAR(xlRows)

            fieldValuesWithDiagramInfo = Nothing
            _currentRowNumber += 1
        End If

        ' One tick per process on the processes sheet.
        RaiseEvent diagramParsed()
    End Sub

    ''' <summary>
    ''' Creates the process group worksheet for a function object
    ''' </summary>
    Private Sub createWorksheetForProcessGroup(ByVal functionItem As UniverseCollector.functionClass, ByVal availableUDFForThisElement As udf.userDefinedFieldCollection)
        ' The process group row starts with just the function's abbreviation and name, matching
        ' the two fixed header columns.
        Dim fieldValues As Object() = New Object(1) {functionItem.abbreviation, functionItem.name}
        ' Example: 2 UDFs give 2 + 2 + 1 = 5 columns, the last being the IP ID slot, which stays
        ' empty.
        Dim maxColumns As Integer = 2 + availableUDFForThisElement.count + 1
        Dim functionDefinition As udf.userDefinedFieldCollection = functionItem.userDefinedFields
        If Not functionDefinition Is Nothing AndAlso functionDefinition.count > 0 Then
            Dim currentColumnNumber As Integer = fieldValues.Length
            Dim fieldValuesWithDiagramInfo() As Object = New Object(maxColumns - 1) {}
            For counter As Integer = 0 To fieldValues.Length - 1
                fieldValuesWithDiagramInfo(counter) = fieldValues(counter)
            Next

            ' UDF values start right after the two identity values, in available-definition order.
            currentColumnNumber = 2
            For availableUDFCounter As Integer = 0 To availableUDFForThisElement.count - 1
                Dim currentUDF As udf.userDefiniedField = availableUDFForThisElement.retrieveFromIndex(availableUDFCounter)
                Dim fieldProcessed As Boolean = False
                For udfCounter As Integer = 0 To functionDefinition.count - 1
                    Dim currentUDFInstance As udf.userDefiniedField = functionDefinition.retrieveFromIndex(udfCounter)
                    If currentUDF.id = currentUDFInstance.id Then
                        fieldValuesWithDiagramInfo.SetValue(currentUDFInstance.propertyValue, currentColumnNumber)
                        currentColumnNumber += 1
                        fieldProcessed = True
                        Exit For
                    End If
                Next
                If Not fieldProcessed Then
                    currentColumnNumber += 1
                End If
            Next

            Dim xlRows As Range = _worksheet.Rows
            Dim xlCell As Range = xlRows.Item(_currentRowNumber)
            generalExcelFunctions.storeArrayIntoRange(xlCell, fieldValuesWithDiagramInfo)
            generalExcelFunctions.NAR(xlCell)
            generalExcelFunctions.NAR(xlRows)

            fieldValuesWithDiagramInfo = Nothing
            _currentRowNumber += 1
        Else
            ' Without UDF values only abbreviation and name are written.
            Dim fieldValuesWithDiagramInfo() As Object = New Object(fieldValues.Length - 1) {}
            For counter As Integer = 0 To fieldValues.Length - 1
                fieldValuesWithDiagramInfo(counter) = fieldValues(counter)
            Next
            Dim xlRows As Range = _worksheet.Rows
            Dim xlCell As Range = xlRows.Item(_currentRowNumber)
            generalExcelFunctions.storeArrayIntoRange(xlCell, fieldValuesWithDiagramInfo)
            generalExcelFunctions.NAR(xlCell)
            generalExcelFunctions.NAR(xlRows)

            fieldValuesWithDiagramInfo = Nothing
            _currentRowNumber += 1
        End If

        ' One tick per function, which is the function term of visitUniverse's progress estimate.
        RaiseEvent diagramParsed()
    End Sub
#End Region
End Class
