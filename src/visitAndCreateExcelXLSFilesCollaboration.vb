' Exports the collaboration entries attached to BPMN tasks, sub-processes and gateways into one
' hidden Excel worksheet. Each collaboration item gets one row, and each object without any gets
' one bare row. A run starts at visitUniverse (the whole value chain, optionally filtered by
' process type or function name) or at visitProcess (one diagram). Both open Excel and walk the
' model through the visitor overrides down to visitProcessWithSubProcess, which fills data rows
' from row 2; they then write the header into row 1 and pass everything to quit_Excel.
' _maxHierarchyDepth must be set before any row or header is built because it fixes the column
' layout, and cancellation is polled through generalExcelFunctions.CancelButtonTest between steps.
Imports System.IO
Imports Microsoft.VisualBasic
Imports Microsoft.SqlServer.Server
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop
Imports bpmn
Imports tsort
Imports excel = Microsoft.Office.Interop.Excel
Imports graphVizWrapper
Imports System.Globalization
Imports System.Threading
Imports UniverseCollector
''' <summary>
''' The Excel application, collection, workbook, worksheet and file name are Shared, so they hold
''' the values of the most recently constructed or running instance rather than per-instance state.
''' </summary>
Public Class visitAndCreateExcelXLSFilesCollaboration
    Inherits visitUniverse
    Implements IDisposable
    ''' <summary>
    ''' Next 1-based Excel row to write; data starts at 2 and createHeader resets it to 1
    ''' afterwards.
    ''' </summary>
    Private _currentRowNumber As Integer = 1
    ''' <summary>
    ''' Value-chain group filter compared in visitValueChain against "Operations", "Infrastructure"
    ''' or "Collaborative"; an empty string lets every group through.
    ''' </summary>
    Private _selectedProcessType As String
    ''' <summary>
    ''' Function name filter used by visitFunctions; an empty string lets every function through.
    ''' </summary>
    Private _selectedFunctionName As String
    ''' <summary>
    ''' Hierarchy levels counted in the column layout; a row is 2 * depth + 6 cells wide and
    ''' createHeader emits matching columns, so it is overwritten at the start of each run before
    ''' anything is written.
    ''' </summary>
    Private _maxHierarchyDepth As Integer = 2
    Public Shared AppExcel As Excel.Application
    Public Shared workBookCollection As Excel.Workbooks
    Public Shared _filename As String
    Public Shared _worksheet As Excel.Worksheet
    Public Shared _workbook As Excel.Workbook
    ''' <summary>
    ''' Raised once per diagram in universe mode and once per task, sub-process or gateway in
    ''' process mode, matching the maximum sent through initiateProgressBar.
    ''' </summary>
    Public Event diagramParsed()
    Public Event initiateProgressBar(ByVal maxValue As Integer)
    ''' <summary>
    ''' Chooses the progress granularity in visitProcessWithSubProcess: True reports per diagram,
    ''' False per graphical object.
    ''' </summary>
    Private isUniverse As Boolean = True

    Private Sub _cleanupInstance()

        'releaseObject
        generalExcelFunctions.NAR(_worksheet)
        generalExcelFunctions.NAR(_workbook)
    End Sub

    ''' <summary>
    ''' Passes the Shared _worksheet and _workbook to _cleanupInstance, so disposing any instance
    ''' affects the objects the other instances see.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _cleanupInstance()
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Stores the path in the Shared _filename; empty processType and functionName mean no
    ''' filtering.
    ''' </summary>
    Sub New(ByVal filename As String, ByVal processType As String, ByVal functionName As String)
        MyBase.new()
        _filename = filename
        _selectedProcessType = processType
        _selectedFunctionName = functionName
    End Sub
    
    ''' <summary>
    ''' Exports the whole universe, or the part selected by the filters, and takes the column depth
    ''' from the universe itself.
    ''' </summary>
    Public Overrides Sub visitUniverse(ByVal universe As UniverseCollector.Universe)
        isUniverse = True
        _maxHierarchyDepth = universe.getMaxHierarchyDepth
        Dim currentCulture = Thread.CurrentThread.CurrentCulture
        ' Excel is driven under en-US. The thread culture is restored at the end of the method
        ' and on cancel.
        Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture("en-US")
        ' Excel runs invisible, without alerts, events or screen updates, so the export does not
        ' stop on dialogs or redraw each written cell.
        AppExcel = New Excel.Application()
        AppExcel.Application.IgnoreRemoteRequests = True
        AppExcel.Visible = False
        AppExcel.DisplayAlerts = False
        AppExcel.UserControl = False
        AppExcel.ScreenUpdating = False
        AppExcel.EnableEvents = False
        workBookCollection = AppExcel.Workbooks
        ' xlWBATWorksheet creates a workbook with a single worksheet, which becomes the active
        ' sheet used for all rows.
        _workbook = workBookCollection.Add(Excel.XlWBATemplate.xlWBATWorksheet)
        If Not (_workbook Is Nothing) Then _worksheet = _workbook.ActiveSheet
        If Not (_worksheet Is Nothing) Then 
            ' Row 1 is left empty so the header can be written after the data.
            _currentRowNumber = 2
            Dim numberOfSteps As Integer
            ' The filters pick the diagram count: both empty counts all diagrams, a function name
            ' wins over a process type. The Double product is rounded when stored in the Integer,
            ' e.g. 100 diagrams give 107 steps.
            If _selectedProcessType = "" And _selectedFunctionName = "" Then
                numberOfSteps = universe.getAllDiagramsInUniverse.Count * 1.07
            ElseIf _selectedFunctionName <> "" Then
                numberOfSteps = universe.valueChain.getFunctionFromName(_selectedFunctionName).getAllDiagramsInFunction.Count * 1.07
            ElseIf _selectedProcessType <> ""
                numberOfSteps = universe.valueChain.getFunctionsFromFunctionType(_selectedProcessType).getAllDiagramsInFunctions.Count * 1.07
            End If

            RaiseEvent initiateProgressBar(numberOfSteps)
            visitValueChain (universe.valueChain)
            ' On cancel Excel is closed through the overload without a file name and the culture
            ' is restored; no header is written.
            If (generalExcelFunctions.CancelButtonTest = True) Then
                generalExcelFunctions.quit_Excel(AppExcel, WorkBookCollection, _workbook, _worksheet)
                Thread.CurrentThread.CurrentCulture = currentCulture
                Exit Sub
            End If
            ' Header goes into row 1 now that data rows occupy row 2 onward; createHeader also
            ' formats every cell and sets column widths.
            _currentRowNumber = 1
            createHeader()
            _worksheet.Name = "Collaboration"
            generalExcelFunctions.changePageSetup(_worksheet)
            ' Row heights are fitted after header formatting turned on wrapping, so wrapped text
            ' is fully visible.
            Dim _excelAppRows = _worksheet.Rows
            _excelAppRows.AutoFit()
            generalExcelFunctions.NAR(_excelAppRows)
        End If
        ' Any existing output file is removed first; if the delete throws, the exception is
        ' swallowed and the export continues.
        If File.Exists(_filename) Then
            Try
                File.Delete(_filename)
            Catch ex As Exception

            End Try
        End If
        ' The overload taking _filename is the path used when the run completes without cancel.
        generalExcelFunctions.quit_Excel(_filename, AppExcel, WorkBookCollection, _workbook, _worksheet)
        Thread.CurrentThread.CurrentCulture = currentCulture
    End Sub

    ''' <summary>
    ''' Exports a single diagram with the same layout as visitUniverse, but in a separate local
    ''' Excel instance, and sets isUniverse False so progress is reported per object.
    ''' </summary>
    Public Sub visitProcess(ByVal process As processWithSubProcessClass)
        isUniverse = False
        Dim _diagram As BPMNDiagram = process.diagram
        ' Depth is the diagram's own hierarchy depth plus 2, e.g. a diagram depth of 1 gives 3, so
        ' rows are 12 cells wide.
        _maxHierarchyDepth = 2 + _diagram.getMaxHierarchyDepth(0, Nothing)
        Dim currentCulture As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' Same en-US switch as in visitUniverse; every exit below restores the saved culture.
        Thread.CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture("en-US")
        'Create and Set Excel Application
        Dim processAppExcel = New Excel.Application()
        processAppExcel.Application.IgnoreRemoteRequests = True
        processAppExcel.Visible = False
        processAppExcel.DisplayAlerts = False
        processAppExcel.UserControl = False
        processAppExcel.ScreenUpdating = False
        processAppExcel.EnableEvents = False
        Dim processWorkBookCollection As Excel.Workbooks = processAppExcel.Workbooks
        _workbook = processWorkBookCollection.Add(Excel.XlWBATemplate.xlWBATWorksheet)
        If Not (_workbook Is Nothing) Then _worksheet = _workbook.ActiveSheet
        If Not (_worksheet Is Nothing) Then
            _currentRowNumber = 2
            ' Progress maximum is the number of tasks, sub-processes and gateways, matching one
            ' diagramParsed per object in visitProcessWithSubProcess.
            RaiseEvent initiateProgressBar(process.diagram.getAllTasksSubProcessAndGatewaysInDiagram.Count)
            visitProcessWithSubProcess(process)
            ' Cancel closes Excel without a file name and without writing the header.
            If (generalExcelFunctions.CancelButtonTest = True) Then
                generalExcelFunctions.quit_Excel(processAppExcel, processWorkBookCollection, _workbook, _worksheet)
                Thread.CurrentThread.CurrentCulture = currentCulture
                Exit Sub
            End If
            _currentRowNumber = 1
            createHeader()
            _worksheet.Name = "Collaboration"
            generalExcelFunctions.changePageSetup(_worksheet)
            Dim _excelAppRows = _worksheet.Rows
            _excelAppRows.AutoFit()

            generalExcelFunctions.NAR(_excelAppRows)


        End If
        If File.Exists(_filename) Then
            Try
                File.Delete(_filename)
            Catch ex As Exception

            End Try
        End If
        ' Same completion path as visitUniverse, using the local Excel objects and the Shared
        ' workbook and worksheet.
        generalExcelFunctions.quit_Excel(_filename, processAppExcel, processWorkBookCollection, _workbook, _worksheet)

        Thread.CurrentThread.CurrentCulture = currentCulture
    End Sub

    ''' <summary>
    ''' Formats the whole sheet (wrap, top alignment, Arial 8), writes the bold header into row
    ''' _currentRowNumber and sizes each column from its header text. The header count must equal
    ''' rowArrayLength in visitProcessWithSubProcess so trailing columns line up.
    ''' </summary>
    Private Sub createHeader()
        Dim _excelAppRange As Excel.Range
        Dim _font As Excel.Font

        _excelAppRange = _worksheet.Cells
        With _excelAppRange
            .WrapText = True
            .HorizontalAlignment = excel.XlHAlign.xlHAlignGeneral
            .VerticalAlignment = excel.XlVAlign.xlVAlignTop

            _font = .Font
            With _font

                .Size = 8
                .Name = "Arial"
            End With
            generalExcelFunctions.NAR(_font)
        End With
        generalExcelFunctions.NAR(_excelAppRange)

        'first Define an arraylist in which each element is a cell value.
        Dim _headerArrayList As New ArrayList
        _headerArrayList.Add("Process Group Abbreviation")
        _headerArrayList.Add("Process Group Name")
        _headerArrayList.Add("Process IP Code")
        _headerArrayList.Add("Process Name")
        ' With depth 3 this adds one extra pair, giving 4 + 2 + 2 + 4 = 12 headers, the same as 2
        ' * 3 + 6; a depth below 3 adds none.
        For columnCounterOffset = 3 To _maxHierarchyDepth
            _headerArrayList.Add("Task/Subprocess IP Code")
            _headerArrayList.Add("Task/Subprocess/Gateway Name")
        Next
        _headerArrayList.Add("Task/Subprocess IP Code")
        _headerArrayList.Add("Task/Subprocess/Gateway Name")
        _headerArrayList.Add("Collaboration")
        _headerArrayList.Add("Hyperlink")
        _headerArrayList.Add("Description")
        _headerArrayList.Add("IP ID")

        Dim _excelAppRows = _worksheet.Rows
        _excelAppRange = _excelAppRows(_currentRowNumber)
        ' The whole header is written in one assignment by resizing the first cell of the row to
        ' the header count.
        Dim _cell = _excelAppRange.Resize(1, _headerArrayList.Count)
        _cell.Value = _headerArrayList.ToArray
        _font = _cell.Font
        With _font

            .Bold = True
        End With
        generalExcelFunctions.NAR(_font)
        generalExcelFunctions.NAR(_cell)
        generalExcelFunctions.NAR(_excelAppRange)
        generalExcelFunctions.NAR(_excelAppRows)
        ' Width is chosen by substring of the lowercased header, first match wins: "ip code" or
        ' "abbrev" give 10, "name" 24.29, "description" 35, "ip id" 4.2 without wrap, anything
        ' else such as Collaboration or Hyperlink 20.71.
        For counter = 0 To _headerArrayList.Count - 1
            Dim headerColumnName As String = CStr(_headerArrayList(counter)).ToLower
            Dim _excelColumn As Integer = counter + 1
            Dim _excelAppColumns = _worksheet.Columns
            _excelAppRange = _excelAppColumns.Item(_excelColumn)
            If (headerColumnName.IndexOf("ip code") >= 0) Or (headerColumnName.IndexOf("abbrev") >= 0) Then
                _excelAppRange.ColumnWidth = 10
            ElseIf (headerColumnName.IndexOf("name") >= 0) Then
                _excelAppRange.ColumnWidth = 24.29
            ElseIf (headerColumnName.IndexOf("description") >= 0) Then
                _excelAppRange.ColumnWidth = 35
            ElseIf (headerColumnName.IndexOf("ip id") >= 0) Then
                _excelAppRange.ColumnWidth = 4.2
                _excelAppRange.WrapText = False
            Else
                _excelAppRange.ColumnWidth = 20.71
            End If
            generalExcelFunctions.NAR(_excelAppRange)
            generalExcelFunctions.NAR(_excelAppColumns)
        Next
        ' Leaves the row counter below the header.
        _currentRowNumber += 1
    End Sub

    ''' <summary>
    ''' Visits the operational, infrastructure and collaborative groups in that order; each is
    ''' visited only if no cancel is pending, it has functions, and the type filter is empty or
    ''' names that group.
    ''' </summary>
    Public Overrides Sub visitValueChain(ByVal valueChain As valueChainClass)
        If Not generalExcelFunctions.CancelButtonTest And valueChain.operationalFunctions.count > 0 And (_selectedProcessType = "" Or _selectedProcessType = "Operations") Then visitFunctions(valueChain.operationalFunctions)
        If Not generalExcelFunctions.CancelButtonTest And valueChain.infrastructureFunctions.count > 0 And (_selectedProcessType = "" Or _selectedProcessType = "Infrastructure") Then visitFunctions(valueChain.infrastructureFunctions)
        If Not generalExcelFunctions.CancelButtonTest And valueChain.collaborativeFunctions.count > 0 And (_selectedProcessType = "" Or _selectedProcessType = "Collaborative") Then visitFunctions(valueChain.collaborativeFunctions)
    End Sub
    Public Overrides Sub visitFunctions(ByVal functions As functionsClass)
        ' A function is visited when the name filter is empty or equals its name; the loop stops
        ' right after a cancel.
        For count = 0 To functions.count - 1
            Dim _function As functionClass = functions.item(count)
            If _function.name = _selectedFunctionName Or _selectedFunctionName = "" Then visitFunction(_function)
            If generalExcelFunctions.CancelButtonTest = True Then Exit Sub

        Next
    End Sub

    Public Overrides Sub visitProcesses(ByVal processes As processesClass)
        ' Each process writes its rows in turn; a cancel ends the loop after the current process.
        For count = 0 To processes.count - 1
            Dim process As processWithSubProcessClass = processes.item(count)
            visitProcessWithSubProcess(process)
            If generalExcelFunctions.CancelButtonTest = True Then Exit Sub

        Next
    End Sub

    Public Overrides Sub visitFunction(ByVal functionItem As functionClass)

        visitProcesses(functionItem.processes)
    End Sub

    ''' <summary>
    ''' Writes rows for one diagram: the 4 process columns, the chain of enclosing sub-processes
    ''' outermost first, the object's own code and name, then the collaboration, hyperlink,
    ''' description and gateway id at fixed positions after the hierarchy columns.
    ''' </summary>
    Public Overrides Sub visitProcessWithSubProcess(ByVal process As processWithSubProcessClass)
        Dim collaborationCollection As bpmn.additionalInfo.collaborationCollectionClass
        Dim collaborationItem As bpmn.additionalInfo.collaborationItemClass

        Dim _diagram As BPMNDiagram = process.diagram
        Dim _parentFunction As functionClass = process.parentFunction
        ' Common prefix copied into every row of this diagram: function abbreviation, function
        ' name, diagram IP code and diagram name.
        Dim processItemToPrint() As Object = {_parentFunction.abbreviation, _
                                _parentFunction.name, _
                                _diagram.IPCode, _
                                _diagram.name}
        Dim activityNumber As String
        Dim gatewayID As String
        Dim _graphicalObjects As BPMNGraphicalObjects
        _graphicalObjects = _diagram.getAllTasksSubProcessAndGatewaysInDiagram

        Dim _rowRange As Excel.Range
        ' Depth 3 gives 12 cells: indices 0 to 3 for the process, 4 to 7 for hierarchy pairs, 8
        ' collaboration, 9 hyperlink, 10 description, 11 gateway id.
        Dim rowArrayLength As Integer = (_maxHierarchyDepth * 2) + 2 + 4 'Space for collaboration, links, description, IP ID
        ' Rows follow the order produced by sort on the collected objects.
        _graphicalObjects.sort()
        For Each graphicalObject As BPMNGraphicalObject In _graphicalObjects
            Dim _BPMNTask As BPMNTask
            Dim _BPMNSubProcess As BPMNSubProcess
            Dim _BPMNGateway As BPMNGateway
            ' Tasks and sub-processes report their IP code with an empty gateway id; gateways
            ' report the literal "Gateway" as code and their own id in the last column.
            If graphicalObject.isTask Then
                _BPMNTask = graphicalObject
                collaborationCollection = _BPMNTask.collaboration
                activityNumber = _BPMNTask.IPCode
                gatewayID = ""

            ElseIf graphicalObject.isSubProcess
                _BPMNSubProcess = graphicalObject
                collaborationCollection = _BPMNSubProcess.collaboration
                activityNumber = _BPMNSubProcess.IPCode
                gatewayID = ""
            ElseIf graphicalObject.isGateway
                _BPMNGateway = graphicalObject
                collaborationCollection = _BPMNGateway.collaboration
                activityNumber = "Gateway"
                gatewayID = graphicalObject.id
            End If
            ' One row per collaboration item; an object with none still gets a row, through the
            ' Else branch, with empty collaboration columns.
            If collaborationCollection.count > 0 Then
                For counter = 0 To collaborationCollection.count - 1
                    collaborationItem = collaborationCollection.retrieve(counter)
                    Dim tempArray As Object()
                    Dim columnIndex As Integer = processItemToPrint.Length
                    ReDim tempArray(rowArrayLength - 1)
                    For counterB = 0 To processItemToPrint.Length - 1
                        tempArray(counterB) = processItemToPrint(counterB)
                    Next
                    'increase arraylist
                    'save tasks parents
                    If graphicalObject.isContainedInSubProcess Is Nothing Then
                        tempArray.SetValue(activityNumber, columnIndex)
                        columnIndex += 1
                        tempArray.SetValue(graphicalObject.name, columnIndex)
                        columnIndex += 1
                    Else
                        ' Walks isContainedInSubProcess upward to collect every enclosing
                        ' sub-process, innermost first.
                        Dim potentialSurroundingSubProcess As BPMNSubProcess = graphicalObject.isContainedInSubProcess
                        Dim subsubProcesses As New ArrayList
                        While Not potentialSurroundingSubProcess Is Nothing
                            subsubProcesses.Add(potentialSurroundingSubProcess)
                            potentialSurroundingSubProcess = potentialSurroundingSubProcess.isContainedInSubProcess
                        End While
                        ' Reversed so the outermost sub-process takes the first pair after the
                        ' process columns, e.g. a task in B inside A writes A, then B, then the
                        ' task.
                        subsubProcesses.reverse()
                        For Each subSubProcess As BPMNSubProcess In subsubProcesses
                            tempArray.SetValue(subSubProcess.IPCode, columnIndex)
                            columnIndex += 1
                            tempArray.SetValue(subSubProcess.name, columnIndex)
                            columnIndex += 1
                        Next
                        tempArray.SetValue(activityNumber, columnIndex)
                        columnIndex += 1
                        tempArray.SetValue(graphicalObject.name, columnIndex)
                        columnIndex += 1
                    End If
                    ' Trailing columns sit at 2 * depth + 2 onward regardless of how many
                    ' hierarchy pairs were filled, so shallower objects leave blank cells between.
                    tempArray.SetValue(collaborationItem.collaborationName, (_maxHierarchyDepth * 2) + 2 + 0)
                    tempArray.SetValue(collaborationItem.fullHyperlink, (_maxHierarchyDepth * 2) + 2 + 1)
                    tempArray.SetValue(collaborationItem.description, (_maxHierarchyDepth * 2) + 2 + 2)
                    tempArray.SetValue(gatewayID, (_maxHierarchyDepth * 2) + 2 + 3)
                    Dim _excelAppRows = _worksheet.Rows
                    _rowRange = _excelAppRows(_currentRowNumber)
                    ' Each row is written as a single array; the counter then moves to the next
                    ' row.
                    generalExcelFunctions.storeArrayIntoRange(_rowRange, tempArray)
                    generalExcelFunctions.NAR(_rowRange)
                    generalExcelFunctions.NAR(_excelAppRows)
                    _currentRowNumber += 1
                    tempArray = Nothing
                Next
            Else
                ' Same layout as the collaboration rows, with only the gateway id filled in the
                ' trailing columns.
                Dim tempArray As Object()
                Dim columnIndex As Integer = processItemToPrint.Length
                ReDim tempArray(rowArrayLength - 1)
                For counterB = 0 To processItemToPrint.Length - 1
                    tempArray(counterB) = processItemToPrint(counterB)
                Next
                'increase arraylist
                'save tasks parents
                If graphicalObject.isContainedInSubProcess Is Nothing Then
                    tempArray.SetValue(activityNumber, columnIndex)
                    columnIndex += 1
                    tempArray.SetValue(graphicalObject.name, columnIndex)
                    columnIndex += 1
                Else
                    Dim potentialSurroundingSubProcess As BPMNSubProcess = graphicalObject.isContainedInSubProcess
                    Dim subsubProcesses As New ArrayList
                    While Not potentialSurroundingSubProcess Is Nothing
                        subsubProcesses.Add(potentialSurroundingSubProcess)
                        potentialSurroundingSubProcess = potentialSurroundingSubProcess.isContainedInSubProcess
                    End While
                    subsubProcesses.reverse()
                    For Each subSubProcess As BPMNSubProcess In subsubProcesses
                        tempArray.SetValue(subSubProcess.IPCode, columnIndex)
                        columnIndex += 1
                        tempArray.SetValue(subSubProcess.name, columnIndex)
                        columnIndex += 1
                    Next
                    tempArray.SetValue(activityNumber, columnIndex)
                    columnIndex += 1
                    tempArray.SetValue(graphicalObject.name, columnIndex)
                    columnIndex += 1
                End If
                tempArray.SetValue(gatewayID, (_maxHierarchyDepth * 2) + 2 + 3)
                Dim _excelAppRows = _worksheet.Rows
                _rowRange = _excelAppRows(_currentRowNumber)
                generalExcelFunctions.storeArrayIntoRange(_rowRange, tempArray)
                generalExcelFunctions.NAR(_rowRange)
                generalExcelFunctions.NAR(_excelAppRows)
                tempArray = Nothing
                _currentRowNumber += 1
            End If

            ' In process mode progress advances per object and a cancel stops the diagram mid-way.
            If isUniverse = False Then
                If generalExcelFunctions.CancelButtonTest = True Then Exit Sub
                RaiseEvent diagramParsed()
            End If
        Next
        ' In universe mode progress advances once per diagram, after all its rows.
        If isUniverse Then
            If generalExcelFunctions.CancelButtonTest = True Then Exit Sub
            RaiseEvent diagramParsed()
        End If
        ' Each sub-process entry is handed to visitProcessWithoutSubProcess, with a cancel check
        ' before each.
        For count = 0 To process.subProcesses.count - 1
            If generalExcelFunctions.CancelButtonTest = True Then Exit Sub
            visitProcessWithoutSubProcess(process.subProcesses.item(count))
        Next
    End Sub

    ''' <summary>
    ''' Empty override: nothing is written when a sub-process collection is visited.
    ''' </summary>
    Public Overrides Sub visitSubProcesses(ByVal subProcesses As subProcessesClass)

    End Sub

    ''' <summary>
    ''' Empty override, so calls from visitProcessWithSubProcess add no rows.
    ''' </summary>
    Public Overrides Sub visitProcessWithoutSubProcess(ByVal Process As processWithoutSubProcessClass)
    End Sub
End Class
