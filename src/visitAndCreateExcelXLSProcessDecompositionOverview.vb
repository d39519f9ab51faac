' Writes a process decomposition overview to a new Excel workbook: one row per function, followed
' by one row for each of its process diagrams, with a bold header in row 1. visitUniverse walks
' the whole value chain, optionally narrowed to one process type or one function name, while
' visitProcess writes only a single process with its parent function. Both entry points switch the
' thread culture to en-US and start a hidden Excel instance. They write data from row 2, and only
' afterwards go back to row 1 to write the header and format the sheet; then they delete any
' existing target file, pass the file name and Excel objects to quit_Excel, and restore the
' culture. _currentRowNumber is the shared write cursor that visitFunction and
' visitProcessWithSubProcess each advance by one, progress is reported through the
' initiateProgressBar and diagramParsed events, and generalExcelFunctions.CancelButtonTest is
' polled between items to stop early.
Imports System.IO
Imports UniverseCollector
Imports BPMN
Imports Microsoft.Office.Interop

Public Class visitAndCreateExcelXLSProcessDecompositionOverview
    Inherits visitUniverse
    Implements IDisposable

    ''' <summary>
    ''' Target path; an existing file at this path is deleted before the path is handed to
    ''' quit_Excel.
    ''' </summary>
    Private _filename As String
    ''' <summary>
    ''' Shared between the entry points and every visit method that writes a row; released again in
    ''' Dispose.
    ''' </summary>
    Private _worksheet As Microsoft.Office.Interop.Excel.Worksheet
    Private _workbook As Microsoft.Office.Interop.Excel.Workbook
    ''' <summary>
    ''' Next row to write; the entry points set it to 2 before the data and to 1 before the header,
    ''' and createHeader leaves it at 2.
    ''' </summary>
    Private _currentRowNumber As Integer = 1
    ''' <summary>
    ''' An empty value includes all groups; otherwise visitValueChain only visits the group whose
    ''' name equals "Operations", "Infrastructure" or "Collaborative".
    ''' </summary>
    Private _selectedProcessType As String
    ''' <summary>
    ''' An empty value includes every function; otherwise visitFunctions writes only the function
    ''' whose name equals this value.
    ''' </summary>
    Private _selectedFunctionName As String
    Private _maxHierarchyDepth As Integer = 2
    Private isUniverse As Boolean = True

    ''' <summary>
    ''' Releases the worksheet and workbook references through NAR; the Excel application itself is
    ''' passed to quit_Excel inside the entry points, not here.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Call generalExcelFunctions.NAR(_worksheet)
        Call generalExcelFunctions.NAR(_workbook)
        GC.SuppressFinalize(Me)
    End Sub


    ''' <summary>
    ''' Pass empty strings for processType and functionName to export everything; when functionName
    ''' is set it also takes precedence over processType in sizing the progress bar.
    ''' </summary>
    Public Sub New(ByVal filename As String, ByVal processType As String, ByVal functionName As String)
        MyBase.New()
        _filename = filename
        _selectedProcessType = processType
        _selectedFunctionName = functionName
    End Sub
    Public Overrides Sub visitUniverse(ByVal universe As UniverseCollector.Universe)
        isUniverse = True
        _maxHierarchyDepth = universe.getMaxHierarchyDepth
        'Deze functie exporteert alle value chain data individuele functies, processes en subprocessen naar een Excel file.

        'Wissel cultuur om title leesbaar te houden.      
        Dim currentCulture As System.Globalization.CultureInfo
        ' The caller's culture is saved here and put back on both the cancel exit and the normal
        ' end.
        currentCulture = System.Threading.Thread.CurrentThread.CurrentCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")

        'Stel Excel applicatie in.
        Dim myExcelApplication As Excel.Application = New Excel.ApplicationClass
        ' Excel runs hidden, with no alerts, screen updates or events, so the export needs no user
        ' interaction.
        myExcelApplication.Application.IgnoreRemoteRequests = True
        myExcelApplication.Visible = False
        myExcelApplication.DisplayAlerts = False
        myExcelApplication.UserControl = False
        myExcelApplication.ScreenUpdating = False
        myExcelApplication.EnableEvents = False

        'Voeg een workbook toe aan de workbooks collection.
        Dim oWorkbooks As Excel.Workbooks
        oWorkbooks = myExcelApplication.Workbooks
        ' The xlWBATWorksheet template creates a workbook with a single worksheet, which is then
        ' taken as the active sheet.
        _workbook = oWorkbooks.Add(template:=Excel.XlWBATemplate.xlWBATWorksheet)
        'Voeg worksheet toe aan de worksheets collectoin
        If Not _workbook Is Nothing Then
            _worksheet = _workbook.ActiveSheet
        End If

        Dim total As Integer
        Dim aRange As Excel.Range
        If Not _worksheet Is Nothing Then
            ' Data starts at row 2, leaving row 1 free for the header, which is written after the
            ' traversal.
            _currentRowNumber = 2
            If _selectedProcessType = "" And _selectedFunctionName = "" Then
                ' The diagram count is scaled by 1.07 to allow for extra items and rounded to
                ' Integer, e.g. 100 diagrams give a maximum of 107; the function-name branch is
                ' tested before the process-type branch.
                total = universe.getAllDiagramsInUniverse.Count * 1.07
            ElseIf _selectedFunctionName <> "" Then
                total = universe.valueChain.getFunctionFromName(_selectedFunctionName).getAllDiagramsInFunction.Count * 1.07
            ElseIf _selectedProcessType <> "" Then
                total = universe.valueChain.getFunctionsFromFunctionType(_selectedProcessType).getAllDiagramsInFunctions.Count * 1.07  '+1 for a potential subprocess
            End If
            RaiseEvent initiateProgressBar(total)

            ' Writes the function and process rows downward from row 2, honouring both filters.
            visitValueChain(universe.valueChain)

            ' On cancel, quit_Excel receives the file name, the caller's culture is put back and
            ' the method returns before the header and sheet formatting are done.
            If generalExcelFunctions.CancelButtonTest = True Then
                generalExcelFunctions.quit_Excel(_filename, myExcelApplication, oWorkbooks, _workbook, _worksheet)
                System.Threading.Thread.CurrentThread.CurrentCulture = currentCulture
                Exit Sub
            End If


            ' Moving back to row 1 makes createHeader write above the data rows already written.
            _currentRowNumber = 1
            'Maak de header voor de resultaten worksheet
            Call createHeader()
            'Geef de worksheet een naam.
            _worksheet.Name = "Process Decomposition Overview"


            Call generalExcelFunctions.changePageSetup(_worksheet)
            'Cellen aanpassen aan de tekst grootte
            aRange = _worksheet.Rows
            ' Autofit runs after createHeader has set wrapping and the font size, so row heights
            ' follow the final formatting.
            aRange.AutoFit()
            Call generalExcelFunctions.NAR(aRange)
        End If

        'Zorg ervoor dat files altijd worden overschreven.
        If File.Exists(_filename) Then
            Try
                File.Delete(_filename)
            Catch ex As Exception
                'do nothing in case of failure to delete file.
            End Try
        End If
        ' Reached even when no worksheet was obtained, in which case nothing was written to the
        ' workbook.
        generalExcelFunctions.quit_Excel(_filename, myExcelApplication, oWorkbooks, _workbook, _worksheet)
        'Cultuur terug laten wisselen. 
        System.Threading.Thread.CurrentThread.CurrentCulture = currentCulture
        Exit Sub
    End Sub
    ''' <summary>
    ''' Exports one process as a single data row under the header, carrying its parent function's
    ''' columns and the diagram's IP code, name and description.
    ''' </summary>
    Public Sub visitProcess(ByVal process As processWithSubProcessClass)
        isUniverse = False
        'Deze functie exporteert enkel de geselecteerde individuele process naar een Excel file.
        Dim localDiagram As BPMN.BPMNDiagram = process.diagram
        ' The depth is 2 plus the diagram's own hierarchy depth measured from level 0.
        _maxHierarchyDepth = 2 + localDiagram.getMaxHierarchyDepth(0, Nothing)


        'Wissel cultuur om title leesbaar te houden.      
        Dim currentCulture As System.Globalization.CultureInfo
        currentCulture = System.Threading.Thread.CurrentThread.CurrentCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")

        'Stel Excel applicatie in.
        Dim myExcelApplication As Excel.Application = New Excel.ApplicationClass
        myExcelApplication.Application.IgnoreRemoteRequests = True
        myExcelApplication.Visible = False
        myExcelApplication.DisplayAlerts = False
        myExcelApplication.UserControl = False
        myExcelApplication.ScreenUpdating = False
        myExcelApplication.EnableEvents = False

        'Voeg een workbook toe aan de workbooks collection.
        Dim oWorkbooks As Excel.Workbooks
        oWorkbooks = myExcelApplication.Workbooks
        _workbook = oWorkbooks.Add(template:=Excel.XlWBATemplate.xlWBATWorksheet)
        'Voeg worksheet toe aan de worksheets collectoin
        If Not _workbook Is Nothing Then
            _worksheet = _workbook.ActiveSheet
        End If
        Dim aRange As Excel.Range
        Dim rowsRange As Excel.Range

        If Not _worksheet Is Nothing Then
            _currentRowNumber = 2
            ' Exactly one row is written, so the progress maximum is 1.
            RaiseEvent initiateProgressBar(1)  'voor de diagraminfo van de parent function 

            Dim parentFunction As functionClass = process.parentFunction
            ' Same seven columns as the header; unlike visitProcessWithSubProcess, this row also
            ' fills the parent function's description.
            Dim resultsArray() As Object = {parentFunction.FunctionType, parentFunction.abbreviation, parentFunction.name, parentFunction.description, _
                                            localDiagram.IPCode, localDiagram.name, localDiagram.description}
            rowsRange = _worksheet.Rows
            ' Rows.Item with only a row index gives the whole row, so storeArrayIntoRange fills it
            ' starting at column A.
            aRange = rowsRange.Item(_currentRowNumber, System.Reflection.Missing.Value)
            Call generalExcelFunctions.storeArrayIntoRange(aRange, resultsArray)
            Call generalExcelFunctions.NAR(aRange)
            Call generalExcelFunctions.NAR(rowsRange)

            RaiseEvent diagramParsed()

            If generalExcelFunctions.CancelButtonTest = True Then
                ' This cancel path calls quit_Excel without the file name, unlike the cancel path
                ' in visitUniverse.
                generalExcelFunctions.quit_Excel(myExcelApplication, oWorkbooks, _workbook, _worksheet)
                System.Threading.Thread.CurrentThread.CurrentCulture = currentCulture
                Exit Sub
            End If
            _currentRowNumber = 1
            'Maak de header voor de resultaten worksheet
            Call createHeader()
            'Geef de worksheet een naam.
            _worksheet.Name = "Process Decomposition Overview"

            Call generalExcelFunctions.changePageSetup(_worksheet)
            'Cellen aanpassen aan de tekst grootte
            rowsRange = _worksheet.Rows
            rowsRange.AutoFit()
            Call generalExcelFunctions.NAR(rowsRange)
        End If

        'Zorg ervoor dat files altijd worden overschreven.
        If File.Exists(_filename) Then
            Try
                File.Delete(_filename)
            Catch ex As Exception
                'do nothing in case of failure to delete file.
            End Try
        End If
        generalExcelFunctions.quit_Excel(_filename, myExcelApplication, oWorkbooks, _workbook, _worksheet)
        'Cultuur terug laten wisselen. 
        System.Threading.Thread.CurrentThread.CurrentCulture = currentCulture
        Exit Sub
    End Sub

    ''' <summary>
    ''' Formats every cell (wrapped text, top alignment, Arial 8), writes the seven titles in bold
    ''' into row _currentRowNumber, sets column widths by title, then moves the cursor down one row.
    ''' </summary>
    Private Sub createHeader()
        'Format alle cellen
        Dim aRange As Excel.Range = _worksheet.Cells
        Dim aFont As Excel.Font
        aRange.WrapText = True
        aRange.HorizontalAlignment = Excel.XlHAlign.xlHAlignGeneral
        aRange.VerticalAlignment = Excel.XlVAlign.xlVAlignTop
        aFont = aRange.Font
        aFont.Size = 8
        aFont.Name = "Arial"
        Call generalExcelFunctions.NAR(aFont)
        Call generalExcelFunctions.NAR(aRange)
        'schrijf de header
        Dim headerArrayList As New ArrayList
        headerArrayList.Add("Process Type")
        headerArrayList.Add("Process Group Abbreviation")
        headerArrayList.Add("Process Group Name")
        headerArrayList.Add("Process Group Description")
        headerArrayList.Add("Process IP Code")
        headerArrayList.Add("Process Name")
        headerArrayList.Add("Process Description")
        Dim headerArray() As Object = headerArrayList.ToArray
        Dim headerRange As Excel.Range
        Dim rowsRange As Excel.Range = _worksheet.Rows
        aRange = rowsRange.Item(_currentRowNumber, System.Reflection.Missing.Value)
        ' Resizing to one row by seven columns makes the title array fill columns A to G.
        headerRange = aRange.Resize(1, headerArrayList.Count)
        headerRange.Value = headerArray
        aFont = headerRange.Font
        aFont.Bold = True
        Call generalExcelFunctions.NAR(aFont)
        Call generalExcelFunctions.NAR(headerRange)
        Call generalExcelFunctions.NAR(aRange)
        Call generalExcelFunctions.NAR(rowsRange)

        'pas de kolom breedte aan
        Dim columnString As String
        Dim columnNumber As Integer
        Dim columnsRange As Excel.Range
        For i = 0 To headerArrayList.Count - 1
            ' The width depends on the first substring found in the lowercase title, so the order
            ' of tests matters: "process ip code", "process group abbreviation" and "process type"
            ' get 10; "process group name" and "process name" get 24.29; both descriptions get 35;
            ' the "ip id" and default branches match none of these titles.
            columnString = CType(headerArrayList.Item(i), String).ToLower
            columnNumber = i + 1
            columnsRange = _worksheet.Columns
            aRange = columnsRange.Item(columnNumber, System.Reflection.Missing.Value)
            If columnString.IndexOf("ip code") >= 0 Or columnString.IndexOf("abbrev") >= 0 Or columnString.IndexOf("process type") >= 0 Then
                aRange.ColumnWidth = 10
            ElseIf columnString.IndexOf("name") >= 0 Then
                aRange.ColumnWidth = 24.29
            ElseIf columnString.IndexOf("description") >= 0 Then
                aRange.ColumnWidth = 35
            ElseIf columnString.IndexOf("ip id") >= 0 Then
                aRange.ColumnWidth = 4.2
                aRange.WrapText = False
            Else
                aRange.ColumnWidth = 20.71
            End If
            Call generalExcelFunctions.NAR(aRange)
            Call generalExcelFunctions.NAR(columnsRange)
        Next
        ' After the header the cursor points to row 2.
        _currentRowNumber = _currentRowNumber + 1
    End Sub

    ''' <summary>
    ''' Visits the groups in the order operations, infrastructure, collaborative; each is skipped
    ''' when cancelled, empty, or excluded by a non-empty process type filter.
    ''' </summary>
    Public Overrides Sub visitValueChain(ByVal valueChain As valueChainClass)
        If Not generalExcelFunctions.CancelButtonTest And valueChain.operationalFunctions.count > 0 And (_selectedProcessType = "" Or _selectedProcessType = "Operations") Then
            Call visitFunctions(valueChain.operationalFunctions)
        End If
        If Not generalExcelFunctions.CancelButtonTest And valueChain.infrastructureFunctions.count > 0 And (_selectedProcessType = "" Or _selectedProcessType = "Infrastructure") Then
            Call visitFunctions(valueChain.infrastructureFunctions)
        End If
        If Not generalExcelFunctions.CancelButtonTest And valueChain.collaborativeFunctions.count > 0 And (_selectedProcessType = "" Or _selectedProcessType = "Collaborative") Then
            Call visitFunctions(valueChain.collaborativeFunctions)
        End If
    End Sub
    ''' <summary>
    ''' Writes only functions whose name matches the filter, or all of them when it is empty;
    ''' cancellation is checked after each function.
    ''' </summary>
    Public Overrides Sub visitFunctions(ByVal functions As functionsClass)
        For j = 0 To functions.count - 1
            Dim aFunction As functionClass = functions.item(j)
            If aFunction.name = _selectedFunctionName Or _selectedFunctionName = "" Then
                Call visitFunction(aFunction)
            End If
            If generalExcelFunctions.CancelButtonTest Then
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Every process of the function is written in turn, stopping after the current one when
    ''' cancellation is requested.
    ''' </summary>
    Public Overrides Sub visitProcesses(ByVal processes As processesClass)
        'zorg ervoor dat een functiePlugin voor een individuele functie wordt aangeroepen, en niet van alle functies onder die collectie.
        For i = 0 To processes.count - 1
            Dim aProcess As processWithSubProcessClass = processes.item(i)
            Call visitProcessWithSubProcess(aProcess)
            If generalExcelFunctions.CancelButtonTest Then
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' The function row fills columns A to D and advances the cursor before its processes are
    ''' visited, so each function row sits directly above its process rows.
    ''' </summary>
    Public Overrides Sub visitFunction(ByVal functionItem As functionClass)
        'schrijf de informatie naar Excel. Voorlopig worden enkel de name, abbreviation, description weggeschreven van de functie. 
        Dim resultsArray() As Object = {functionItem.FunctionType, functionItem.abbreviation, functionItem.name, functionItem.description}
        Dim aRange As Excel.Range
        Dim rowsRange As Excel.Range
        rowsRange = _worksheet.Rows
        aRange = rowsRange.Item(_currentRowNumber, System.Reflection.Missing.Value)
        Call generalExcelFunctions.storeArrayIntoRange(aRange, resultsArray)
        Call generalExcelFunctions.NAR(aRange)
        Call generalExcelFunctions.NAR(rowsRange)
        resultsArray = Nothing
        _currentRowNumber = _currentRowNumber + 1
        Call visitProcesses(functionItem.processes)
    End Sub
    ''' <summary>
    ''' Column D is left empty, so a function's description appears only on its own row;
    ''' diagramParsed is raised once for each process row, driving the progress bar.
    ''' </summary>
    Public Overrides Sub visitProcessWithSubProcess(ByVal process As processWithSubProcessClass)
        Dim localDiagram As BPMN.BPMNDiagram = process.diagram
        Dim parentFunction As functionClass = process.parentFunction
        Dim resultsArray() As Object = {parentFunction.FunctionType, parentFunction.abbreviation, parentFunction.name, "", localDiagram.IPCode, localDiagram.name, localDiagram.description}
        Dim aRange As Excel.Range
        Dim rowsRange As Excel.Range
        rowsRange = _worksheet.Rows
        aRange = rowsRange.Item(_currentRowNumber, System.Reflection.Missing.Value)
        Call generalExcelFunctions.storeArrayIntoRange(aRange, resultsArray)
        Call generalExcelFunctions.NAR(aRange)
        Call generalExcelFunctions.NAR(rowsRange)
        _currentRowNumber = _currentRowNumber + 1
        RaiseEvent diagramParsed()
        If generalExcelFunctions.CancelButtonTest Then
        End If

    End Sub
    ''' <summary>
    ''' Subprocesses get no rows of their own in this overview.
    ''' </summary>
    Public Overrides Sub visitSubProcesses(ByVal subProcesses As subProcessesClass)
        'Do nothing, subprocess info is already written in diagram processing step.
    End Sub
    Public Overrides Sub visitProcessWithoutSubProcess(ByVal Process As processWithoutSubProcessClass)
        'do nothing
    End Sub

    ''' <summary>
    ''' Raised once per export with the expected row count, before any data rows are written.
    ''' </summary>
    Public Event initiateProgressBar(ByVal maxValue As Integer)
    ''' <summary>
    ''' Raised after each process row is written.
    ''' </summary>
    Public Event diagramParsed()


End Class
