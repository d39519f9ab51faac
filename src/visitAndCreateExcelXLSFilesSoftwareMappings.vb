' Writes the software support recorded on BPMN tasks, subprocesses and gateways into a hidden
' Excel worksheet named "Software", then passes the target filename to quit_Excel. visitUniverse
' covers the whole value chain and visitProcess covers one process. Each starts Excel and hands
' control to the visitor overrides, which end in visitProcessWithSubProcess writing data rows from
' row 2 down. Afterwards createHeader fills row 1 using the same _maxHierarchyDepth, so the depth
' must be set before the walk begins. Progress goes out through initiateProgressBar once and
' diagramParsed repeatedly, and CancelButtonTest is checked between items to end the run early.
Imports UniverseCollector
Imports BPMN

''' <summary>
''' A visitor over the universe model that turns each element's software support into spreadsheet
''' rows, and releases its Excel sheet and book on Dispose.
''' </summary>
Public Class visitAndCreateExcelXLSFilesSoftwareMappings
    Inherits visitUniverse
    Implements IDisposable
    ''' <summary>
    ''' Path passed to quit_Excel at the end of a run. Any existing file at this path is deleted
    ''' first.
    ''' </summary>
    Private _filename As String
    Private _worksheet As Microsoft.Office.Interop.Excel.Worksheet
    Private _workbook As Microsoft.Office.Interop.Excel.Workbook

    ''' <summary>
    ''' Next worksheet row to write. It starts at 2 so row 1 stays free, is reset to 1 for
    ''' createHeader, and each stored row adds one.
    ''' </summary>
    Private _currentRowNumber As Integer = 1
    ''' <summary>
    ''' Empty means all three value chain groups. Otherwise it names the only group visited
    ''' ("Operations", "Infrastructure" or "Collaborative").
    ''' </summary>
    Private _selectedProcessType As String
    ''' <summary>
    ''' Empty means every function. Otherwise only the function with exactly this name is visited.
    ''' </summary>
    Private _selectedFunctionName As String
    ''' <summary>
    ''' Sets how many hierarchy levels get their own IP code and name column pair. The row width is
    ''' this value times 2, plus 2, plus 9, and createHeader builds the same count. Each entry point
    ''' overwrites the default of 2.
    ''' </summary>
    Private _maxHierarchyDepth As Integer = 2

    ''' <summary>
    ''' Raised once per diagram in universe mode, but once per exported element in single-process
    ''' mode. In both cases it matches the unit used for the progress bar maximum.
    ''' </summary>
    Public Event diagramParsed()
    Public Event initiateProgressBar(ByVal maxValue As Integer)
    ''' <summary>
    ''' Chooses the unit diagramParsed counts in: True for visitUniverse, False for visitProcess.
    ''' </summary>
    Private isUniverse As Boolean = True

#Region " IDisposable Support "
    ''' <summary>
    ''' Passes the worksheet and workbook held from the last run to NAR and suppresses finalization.
    ''' The Excel application object is not held in a field and is not touched here.
    ''' </summary>
    Sub Dispose() Implements IDisposable.Dispose
        generalExcelFunctions.NAR(_worksheet)
        generalExcelFunctions.NAR(_workbook)
        GC.SuppressFinalize(Me)
    End Sub

#End Region


    Sub New(ByVal filename As String, ByVal processType As String, ByVal functionName As String)
        _filename = filename
        _selectedProcessType = processType
        _selectedFunctionName = functionName
    End Sub

    ''' <summary>
    ''' Exports every diagram reachable from the value chain, filtered by the selected process type
    ''' and function name. The thread culture is switched to en-US around all Excel calls and
    ''' restored on both the cancel path and the normal exit.
    ''' </summary>
    Overrides Sub visitUniverse(ByVal universe As Universe)
        isUniverse = True
        ' Comes from the universe itself, so every row in the sheet has the same width whichever
        ' function a diagram belongs to.
        _maxHierarchyDepth = universe.getMaxHierarchyDepth()

        Dim oExcel As Microsoft.Office.Interop.Excel.Application
        Dim oBooks As Microsoft.Office.Interop.Excel.Workbooks
        Dim currentCulture As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")
        oExcel = New Microsoft.Office.Interop.Excel.ApplicationClass

        ' Runs Excel hidden, with no alerts, screen updates or events, so automation does not stop
        ' on dialogs or spend time redrawing.
        With oExcel.Application
            .IgnoreRemoteRequests = True
            .Visible = False                                    'Make Excel invisible
            .DisplayAlerts = False
            .UserControl = False
            .ScreenUpdating = False
            .EnableEvents = False
        End With

        oBooks = oExcel.Workbooks

        ' xlWBATWorksheet creates a workbook with a single worksheet, which becomes the active
        ' sheet used below.
        _workbook = oBooks.Add(Microsoft.Office.Interop.Excel.XlWBATemplate.xlWBATWorksheet)
        If Not _workbook Is Nothing Then
            _worksheet = DirectCast(_workbook.ActiveSheet(), Microsoft.Office.Interop.Excel.Worksheet)
        End If

        If Not _worksheet Is Nothing Then
            ' Data goes in first, starting at row 2. The header is written into row 1 only after
            ' the walk, once the data is complete.
            _currentRowNumber = 2

            ' Adds 7% to the diagram count as headroom for the progress maximum. For example, 100
            ' diagrams give CInt(107.0) = 107. The branch chooses the scope: everything, one named
            ' function, or all functions of one process type. The function name takes precedence
            ' when both filters are set.
            Dim numberOfDiagrams As Integer
            If _selectedProcessType = "" And _selectedFunctionName = "" Then
                numberOfDiagrams = CInt(universe.getAllDiagramsInUniverse.Count() * 1.07)
            ElseIf _selectedFunctionName <> "" Then
                numberOfDiagrams = CInt(universe.valueChain.getFunctionFromName(_selectedFunctionName).getAllDiagramsInFunction().Count * 1.07)
            ElseIf _selectedProcessType <> "" Then
                numberOfDiagrams = CInt(universe.valueChain.getFunctionsFromFunctionType(_selectedProcessType).getAllDiagramsInFunctions().Count * 1.07)
            End If
            RaiseEvent initiateProgressBar(numberOfDiagrams)
            visitValueChain(universe.valueChain)
            ' On cancel, this returns before the header, page setup and file deletion. quit_Excel
            ' is called without a filename, and the caller's culture is put back.
            If CancelButtonTest Then
                quit_Excel(oExcel, oBooks, _workbook, _worksheet)
                System.Threading.Thread.CurrentThread.CurrentCulture = currentCulture
                Exit Sub
            End If
   
            ' Goes back to row 1 so createHeader writes above the data rows. Then the sheet is
            ' named, page setup is applied and row heights are fitted to the wrapped text.
            _currentRowNumber = 1
            createHeader()
            _worksheet.Name = "Software"
            changePageSetup(_worksheet)
            Dim myRows As Microsoft.Office.Interop.Excel.Range = _worksheet.Rows
            myRows.AutoFit()
            NAR(myRows)
        End If

        ' Clears the target path before quit_Excel gets the filename. A failed delete is swallowed
        ' and the run continues.
        If System.IO.File.Exists(_filename) Then
            Try
                System.IO.File.Delete(_filename)
            Catch ex As Exception

            End Try
        End If

        quit_Excel(_filename, _
            oExcel, _
            oBooks, _
            _workbook, _
            _worksheet)
        System.Threading.Thread.CurrentThread.CurrentCulture = currentCulture
    End Sub


    ''' <summary>
    ''' Single-process version of visitUniverse. It exports just this process's diagram, and the
    ''' progress bar counts its elements instead of diagrams.
    ''' </summary>
    Public Sub visitProcess(ByVal process As processWithSubProcessClass)
        Dim diagram As BPMNDiagram = process.diagram
        isUniverse = False
        ' The diagram's own depth plus 2. For example, a diagram whose getMaxHierarchyDepth
        ' returns 1 gives 3, which adds one extra IP code and name pair to every row.
        _maxHierarchyDepth = 2 + diagram.getMaxHierarchyDepth(0, Nothing)
        Dim oExcel As Microsoft.Office.Interop.Excel.Application
        Dim oBooks As Microsoft.Office.Interop.Excel.Workbooks
        Dim currentCulture As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")
        oExcel = New Microsoft.Office.Interop.Excel.ApplicationClass

        With oExcel.Application
            .IgnoreRemoteRequests = True
            .Visible = False                                    'Make Excel invisible
            .DisplayAlerts = False
            .UserControl = False
            .ScreenUpdating = False
            .EnableEvents = False
        End With

        oBooks = oExcel.Workbooks

        _workbook = oBooks.Add(Microsoft.Office.Interop.Excel.XlWBATemplate.xlWBATWorksheet)
        If Not _workbook Is Nothing Then
            _worksheet = DirectCast(_workbook.ActiveSheet(), Microsoft.Office.Interop.Excel.Worksheet)
        End If

        If Not _worksheet Is Nothing Then
            _currentRowNumber = 2

            ' The maximum is the element count of this diagram, because in this mode diagramParsed
            ' fires once per element.
            RaiseEvent initiateProgressBar(process.diagram.getAllTasksSubProcessAndGatewaysInDiagram.Count)
            visitProcessWithSubProcess(process)
            If CancelButtonTest Then
                quit_Excel(oExcel, oBooks, _workbook, _worksheet)
                System.Threading.Thread.CurrentThread.CurrentCulture = currentCulture
                Exit Sub
            End If

            _currentRowNumber = 1
            createHeader()
            _worksheet.Name = "Software"
            changePageSetup(_worksheet)
            Dim myRows As Microsoft.Office.Interop.Excel.Range = _worksheet.Rows
            myRows.AutoFit()
            NAR(myRows)
        End If

        If System.IO.File.Exists(_filename) Then
            Try
                System.IO.File.Delete(_filename)
            Catch ex As Exception

            End Try
        End If

        quit_Excel(_filename, _
            oExcel, _
            oBooks, _
            _workbook, _
            _worksheet)
        System.Threading.Thread.CurrentThread.CurrentCulture = currentCulture
    End Sub

    ''' <summary>
    ''' Formats every cell (wrapped text, top alignment, 8 pt Arial) and writes the bold header row
    ''' at _currentRowNumber. It then sizes each column from keywords in its header text.
    ''' </summary>
    Private Sub createHeader()
        Dim cellRange As Microsoft.Office.Interop.Excel.Range = _worksheet.Cells

        cellRange.WrapText = True
        cellRange.HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignGeneral
        cellRange.VerticalAlignment = Microsoft.Office.Interop.Excel.XlVAlign.xlVAlignTop
        Dim cellRangeFont As Microsoft.Office.Interop.Excel.Font = cellRange.Font
        cellRangeFont.Size = 8
        cellRangeFont.Name = "Arial"
        NAR(cellRangeFont)
        NAR(cellRange)


        Dim headerArraylist As New ArrayList
        headerArraylist.Add("Process Group Abbreviation")
        headerArraylist.Add("Process Group Name")
        headerArraylist.Add("Process IP Code")
        headerArraylist.Add("Process Name")
        ' Adds _maxHierarchyDepth − 2 extra pairs of hierarchy columns. Together with the four
        ' leading columns, the fixed pair and the nine software columns, this gives 2·depth + 11
        ' headers, which is the width used for data rows. For example, depth 3 gives 17 columns.
        For hierarchyIndex As Integer = 3 To _maxHierarchyDepth
            headerArraylist.Add("Task/Subprocess IP Code")
            headerArraylist.Add("Task/Subprocess/Gateway Name")
        Next
        headerArraylist.Add("Task/Subprocess IP Code")
        headerArraylist.Add("Task/Subprocess/Gateway Name")
        headerArraylist.Add("Software Package")
        headerArraylist.Add("Solution")
        headerArraylist.Add("Application")
        headerArraylist.Add("Hyperlink")
        headerArraylist.Add("Command Line")
        headerArraylist.Add("System Components")
        headerArraylist.Add("Customization Level")
        headerArraylist.Add("Description")
        headerArraylist.Add("IP ID")
        ' The header is written as one array into a range resized to the header count, which needs
        ' a single call instead of one per cell.
        Dim header() As Object = headerArraylist.ToArray()

        Dim cellRows As Microsoft.Office.Interop.Excel.Range = _worksheet.Rows
        cellRange = cellRows.Item(_currentRowNumber, System.Reflection.Missing.Value)
        Dim cellResize As Microsoft.Office.Interop.Excel.Range = cellRange.Resize(1, headerArraylist.Count)
        cellResize.Value(System.Reflection.Missing.Value) = header
        cellRangeFont = cellResize.Font
        cellRangeFont.Bold = True
        NAR(cellRangeFont)
        NAR(cellResize)
        NAR(cellRange)
        NAR(cellRows)
        For i As Integer = 0 To headerArraylist.Count - 1
            Dim headerName As String = CStr(headerArraylist(i)).ToLower
            Dim columnNumber As Integer = i + 1
            Dim cellColumns As Microsoft.Office.Interop.Excel.Range = _worksheet.Columns
            cellRange = cellColumns.Item(columnNumber, System.Reflection.Missing.Value)
            ' The checks run in order and the first match wins. "Process IP Code" and
            ' "Task/Subprocess IP Code" get 10 because of "ip code". The name columns get 24.29,
            ' Description gets 35, and IP ID gets 4.2 without wrapping. Software Package,
            ' Solution, Hyperlink and the other columns fall through to 20.71.
            If headerName.IndexOf("ip code") >= 0 Or headerName.IndexOf("abbrev") >= 0 Then
                cellRange.ColumnWidth = 10
            ElseIf headerName.IndexOf("name") >= 0 Then
                cellRange.ColumnWidth = 24.29
            ElseIf headerName.IndexOf("description") >= 0 Then
                cellRange.ColumnWidth = 35
            ElseIf headerName.IndexOf("ip id") >= 0 Then
                cellRange.ColumnWidth = 4.2
                cellRange.WrapText = False
            Else
                cellRange.ColumnWidth = 20.71
            End If
            NAR(cellRange)
            NAR(cellColumns)
        Next
        ' Leaves the row counter one past the header. No more rows are written afterwards.
        _currentRowNumber += 1
    End Sub

    ''' <summary>
    ''' Visits the operational, infrastructure and collaborative groups in that order. A group is
    ''' skipped if a cancel was already seen, if it has no functions, or if the selected process
    ''' type names a different group.
    ''' </summary>
    Overrides Sub visitValueChain(ByVal valueChain As valueChainClass)
        If Not (CancelButtonTest) And (valueChain.operationalFunctions.count > 0) And ((_selectedProcessType = "") Or (_selectedProcessType = "Operations")) Then
            visitFunctions(valueChain.operationalFunctions)
        End If
        If Not (CancelButtonTest) And (valueChain.infrastructureFunctions.count > 0) And ((_selectedProcessType = "") Or (_selectedProcessType = "Infrastructure")) Then
            visitFunctions(valueChain.infrastructureFunctions)
        End If
        If Not (CancelButtonTest) And (valueChain.collaborativeFunctions.count > 0) And ((_selectedProcessType = "") Or (_selectedProcessType = "Collaborative")) Then
            visitFunctions(valueChain.collaborativeFunctions)
        End If
    End Sub

    ''' <summary>
    ''' Checks CancelButtonTest after each function, whether or not that function matched the name
    ''' filter, so a cancel stops the remaining functions.
    ''' </summary>
    Overrides Sub visitFunctions(ByVal functions As functionsClass)
        For i As Integer = 0 To functions.count - 1
            Dim functionItem As functionClass = functions.item(i)
            If functionItem.name = _selectedFunctionName Or _selectedFunctionName = "" Then
                visitFunction(functionItem)
            End If
            If CancelButtonTest Then
                Exit Sub
            End If
        Next
    End Sub

    ''' <summary>
    ''' Stops after the current process once a cancel is seen, so no further processes add rows.
    ''' </summary>
    Overrides Sub visitProcesses(ByVal processes As processesClass)
        For i As Integer = 0 To processes.count - 1
            Dim processItem As processWithSubProcessClass = processes.item(i)
            visitProcessWithSubProcess(processItem)
            If CancelButtonTest Then
                Exit Sub
            End If
        Next
    End Sub

    Overrides Sub visitFunction(ByVal functionItem As functionClass)
        visitProcesses(functionItem.processes)
    End Sub

    ''' <summary>
    ''' Writes one or more rows for each task, subprocess and gateway in the process diagram. Row
    ''' cells are filled in this order: function abbreviation and name, diagram IP code and name,
    ''' then the IP code and name of each enclosing subprocess (outermost first), then the element's
    ''' own IP code and name, then the software details in fixed columns from index 2·depth + 2.
    ''' </summary>
    Overrides Sub visitProcessWithSubProcess(ByVal process As processWithSubProcessClass)
        Dim diagram As BPMNDiagram = process.diagram
        Dim func As functionClass = process.parentFunction
        Dim tempArrayList As ArrayList
        Dim location As Integer
        Dim range As Microsoft.Office.Interop.Excel.Range
        Dim tempGrObject As BPMNGraphicalObject
        Dim tempSubProcess As BPMNSubProcess
        Dim tempTask As BPMNTask
        Dim tempGateway As BPMNGateway

        ' The four leading cells shared by every row of this diagram. They are copied into each
        ' new row array.
        Dim preTaskArray(0 To 3) As Object
        preTaskArray(0) = func.abbreviation
        preTaskArray(1) = func.name
        preTaskArray(2) = diagram.IPCode
        preTaskArray(3) = diagram.name
        Dim preTaskObject() As Object = preTaskArray

        Dim objArray As bpmn.Collections.BPMNGraphicalObjects = diagram.getAllTasksSubProcessAndGatewaysInDiagram
        ' Must equal the header count from createHeader. For example, depth 2 gives 4 + 2 + 9 = 15
        ' cells, with Software Package at index 6 and IP ID at index 14.
        Dim numberOfColumns As Integer = (_maxHierarchyDepth * 2 + 2) + 9
        ' Sorts the element list before any rows are written, so rows come out in the collection's
        ' sort order.
        objArray.sort()
        For Each grObj As BPMNGraphicalObject In objArray
            Dim softwareSupport As bpmn.additionalInfo.softwareSupportCollectionClass
            Dim ipCode As String
            Dim id As String

            ' Tasks and subprocesses export their own IP code with an empty ID. Gateways export
            ' the literal "Gateway" as the code and their id in the IP ID column.
            If grObj.isTask Then
                tempTask = DirectCast(grObj, BPMNTask)
                softwareSupport = tempTask.softwareSupport
                ipCode = tempTask.IPCode
                id = ""
            ElseIf grObj.isSubProcess Then
                tempSubProcess = DirectCast(grObj, BPMNSubProcess)
                softwareSupport = tempSubProcess.softwareSupport
                ipCode = tempSubProcess.IPCode
                id = ""
            ElseIf grObj.isGateway Then
                tempGateway = DirectCast(grObj, BPMNGateway)
                softwareSupport = tempGateway.softwareSupport
                ipCode = "Gateway"
                id = tempGateway.id
            End If
            ' Each software support item gets its own rows. An element with no items still gets
            ' one row with only its hierarchy cells and ID.
            If softwareSupport.count > 0 Then
                For j As Integer = 0 To softwareSupport.count - 1
                    Dim softwareSupportItem As bpmn.additionalInfo.softwareSupportItemClass = softwareSupport.retrieve(j)
                    location = preTaskObject.Length
                    ' A fresh array for each software item. Cells that are never set stay Nothing,
                    ' which keeps hierarchy columns the element does not reach empty.
                    Dim taskObject(0 To (numberOfColumns - 1)) As Object

                    For k As Integer = 0 To preTaskObject.Length - 1
                        taskObject(k) = preTaskObject(k)
                    Next k

                    ' A top-level element puts its code and name straight after the four leading
                    ' cells, at indexes 4 and 5.
                    If grObj.isContainedInSubProcess Is Nothing Then
                        taskObject.SetValue(ipCode, location)
                        location += 1
                        taskObject.SetValue(grObj.name, location)
                        location += 1
                    Else
                        ' Follows isContainedInSubProcess up to the top, then reverses the list so
                        ' the outermost subprocess comes first. For example, a task inside B
                        ' inside A fills cells 4–5 with A, 6–7 with B and 8–9 with the task.
                        tempSubProcess = grObj.isContainedInSubProcess
                        tempArrayList = New ArrayList
                        Do Until tempSubProcess Is Nothing
                            tempArrayList.Add(tempSubProcess)
                            tempSubProcess = tempSubProcess.isContainedInSubProcess
                        Loop
                        tempArrayList.Reverse()
                        For Each tempSubProcess In tempArrayList
                            taskObject.SetValue(tempSubProcess.IPCode, location)
                            location += 1
                            taskObject.SetValue(tempSubProcess.name, location)
                            location += 1
                        Next
                        taskObject.SetValue(ipCode, location)
                        location += 1
                        taskObject.SetValue(grObj.name, location)
                        location += 1
                    End If

                    ' Software cells are placed at fixed offsets from 2·depth + 2, whatever the
                    ' nesting depth. Offset 1 (Solution) and offset 2 (Application) are filled per
                    ' row below.
                    taskObject.SetValue(softwareSupportItem.softwareProgramName, _maxHierarchyDepth * 2 + 2 + 0)
                    taskObject.SetValue(softwareSupportItem.fullHyperlink, (_maxHierarchyDepth * 2 + 2) + 3)
                    taskObject.SetValue(softwareSupportItem.commandLine, (_maxHierarchyDepth * 2 + 2) + 4)
                    taskObject.SetValue(softwareSupportItem.systemComponents, (_maxHierarchyDepth * 2 + 2) + 5)
                    taskObject.SetValue(softwareSupportItem.customizationLevel, (_maxHierarchyDepth * 2 + 2) + 6)
                    taskObject.SetValue(softwareSupportItem.description, (_maxHierarchyDepth * 2 + 2) + 7) 'Description
                    taskObject.SetValue(id, (_maxHierarchyDepth * 2 + 2) + 8) 'ID

                    ' A software item with no solutions gives one row with the Solution and
                    ' Application cells empty.
                    If softwareSupportItem.solutions.count = 0 Then
                        Dim sheetRows As Microsoft.Office.Interop.Excel.Range = _worksheet.Rows
                        range = sheetRows.Item(_currentRowNumber, System.Reflection.Missing.Value)
                        storeArrayIntoRange(range, taskObject)
                        NAR(range)
                        NAR(sheetRows)
                        _currentRowNumber += 1
                    Else
                        ' Gives one row for each solution without applications and one row for
                        ' each application of a solution that has some. For example, two solutions
                        ' with 0 and 3 applications give 1 + 3 = 4 rows. The Solution and
                        ' Application cells are cleared after use so the next row does not carry
                        ' stale values.
                        For k As Integer = 0 To softwareSupportItem.solutions.count - 1
                            Dim solution As bpmn.additionalInfo.solutionItemClass = softwareSupportItem.solutions.retrieve(k)
                            If solution.applicationList.Count = 0 Then
                                taskObject.SetValue(solution.solution, (_maxHierarchyDepth * 2 + 2) + 1)
                                Dim sheetRows As Microsoft.Office.Interop.Excel.Range = _worksheet.Rows
                                range = sheetRows.Item(_currentRowNumber, System.Reflection.Missing.Value)
                                storeArrayIntoRange(range, taskObject)
                                NAR(range)
                                NAR(sheetRows)
                                _currentRowNumber += 1
                                taskObject.SetValue("", (_maxHierarchyDepth * 2 + 2) + 1)
                            Else
                                taskObject.SetValue(solution.solution, (_maxHierarchyDepth * 2 + 2) + 1)
                                Dim applicationNames As ArrayList = solution.getAllApplicationNames
                                For Each applicationName As String In applicationNames
                                    taskObject.SetValue(applicationName, (_maxHierarchyDepth * 2 + 2) + 2)
                                    Dim sheetRows As Microsoft.Office.Interop.Excel.Range = _worksheet.Rows
                                    range = sheetRows.Item(_currentRowNumber, System.Reflection.Missing.Value)
                                    storeArrayIntoRange(range, taskObject)
                                    NAR(range)
                                    NAR(sheetRows)
                                    _currentRowNumber += 1
                                    taskObject.SetValue("", (_maxHierarchyDepth * 2 + 2) + 2)
                                Next
                                taskObject.SetValue("", (_maxHierarchyDepth * 2 + 2) + 1)
                            End If
                        Next
                    End If
                    taskObject = Nothing
                Next
            Else
                ' Row for an element with no software support. It builds the same leading and
                ' hierarchy cells but sets only the IP ID software column.
                location = preTaskObject.Length
                Dim taskObject(0 To (numberOfColumns - 1)) As Object

                For k As Integer = 0 To preTaskObject.Length - 1
                    taskObject(k) = preTaskObject(k)
                Next k

                If grObj.isContainedInSubProcess Is Nothing Then
                    taskObject.SetValue(ipCode, location)
                    location += 1
                    taskObject.SetValue(grObj.name, location)
                    location += 1
                Else
                    tempSubProcess = grObj.isContainedInSubProcess
                    tempArrayList = New ArrayList
                    Do Until tempSubProcess Is Nothing
                        tempArrayList.Add(tempSubProcess)
                        tempSubProcess = tempSubProcess.isContainedInSubProcess
                    Loop
                    tempArrayList.Reverse()
                    For Each tempSubProcess In tempArrayList
                        taskObject.SetValue(tempSubProcess.IPCode, location)
                        location += 1
                        taskObject.SetValue(tempSubProcess.name, location)
                        location += 1
                    Next
                    taskObject.SetValue(ipCode, location)
                    location += 1
                    taskObject.SetValue(grObj.name, location)
                    location += 1
                End If
                taskObject.SetValue(id, (_maxHierarchyDepth * 2 + 2) + 8)

                Dim sheetRows As Microsoft.Office.Interop.Excel.Range = _worksheet.Rows
                range = sheetRows.Item(_currentRowNumber, System.Reflection.Missing.Value)
                storeArrayIntoRange(range, taskObject)
                NAR(range)
                NAR(sheetRows)
                taskObject = Nothing
                _currentRowNumber += 1
            End If
            ' In single-process mode, a cancel is checked and progress is reported after every
            ' element.
            If Not isUniverse Then
                If CancelButtonTest Then
                    Exit Sub
                Else
                    RaiseEvent diagramParsed()
                End If
            End If
        Next grObj
        ' In universe mode, the cancel check and the progress tick happen once per diagram, after
        ' all its elements.
        If isUniverse Then
            If CancelButtonTest Then
                Exit Sub
            Else
                RaiseEvent diagramParsed()
            End If
        End If
        ' Each child subprocess goes through visitProcessWithoutSubProcess. The loop stops as soon
        ' as a cancel is seen.
        For i As Integer = 0 To process.subProcesses.count - 1
            If CancelButtonTest Then
                Exit Sub
            Else
                visitProcessWithoutSubProcess(process.subProcesses.item(i))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Empty override, so visiting a subprocesses collection writes nothing.
    ''' </summary>
    Overrides Sub visitSubProcesses(ByVal subProcesses As subProcessesClass)
    End Sub

    ''' <summary>
    ''' Empty override, so the child subprocesses reached from visitProcessWithSubProcess add no
    ''' rows of their own.
    ''' </summary>
    Overrides Sub visitProcessWithoutSubProcess(ByVal Process As processWithoutSubProcessClass)
    End Sub


End Class
