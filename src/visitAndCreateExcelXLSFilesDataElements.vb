' Exports the data elements attached to BPMN tasks, subprocesses and gateways into one Excel
' worksheet, either for a whole universe (optionally narrowed to one function group type or one
' function name) or for a single process. visitUniverse and visitProcess each start a hidden Excel
' instance and write data rows from row 2 while walking value chain, functions, processes and
' diagram objects. They then write the header into row 1, format the sheet and hand it to
' quit_Excel with the filename. The worksheet, workbook, current row and hierarchy depth are
' shared instance state, and the depth must be set before any row is written because it fixes the
' column layout. Progress goes out through initiateProgressBar once and diagramParsed repeatedly,
' and CancelButtonTest is polled between steps to stop early.
Imports BPMN
Imports bpmn.Extensions
Imports UniverseCollector
Imports Excel_Interface.generalExcelFunctions

''' <summary>
''' Overrides the visitUniverse traversal hooks; visitProcess is an extra entry point, not an
''' override, that starts the same export from a single process.
''' </summary>
Public Class visitAndCreateExcelXLSFilesDataElements
    Inherits visitUniverse
    Implements IDisposable

    ''' <summary>
    ''' Target path; any existing file there is deleted before quit_Excel receives it.
    ''' </summary>
    Private _filename As String
    ''' <summary>
    ''' Set by visitUniverse or visitProcess and used by every row write; Dispose passes both to
    ''' NAR.
    ''' </summary>
    Private _worksheet As Microsoft.Office.Interop.Excel.Worksheet
    Private _workbook As Microsoft.Office.Interop.Excel.Workbook

    ''' <summary>
    ''' Data rows start at 2 so row 1 stays free for the header, which is written after the walk;
    ''' each written row advances this by one.
    ''' </summary>
    Private _currentRowNumber As Integer = 1 'The Row we're currently working on
    ''' <summary>
    ''' An empty string means no filter; otherwise only the value-chain group whose name equals it
    ''' ("Operations", "Infrastructure" or "Collaborative") is visited.
    ''' </summary>
    Private _selectedProcessType As String
    ''' <summary>
    ''' An empty string means every function; otherwise only functions whose name equals it exactly
    ''' are visited.
    ''' </summary>
    Private _selectedFunctionName As String
    ''' <summary>
    ''' Fixes the column layout: the sheet has 2 * depth + 5 columns, of which depth - 1 pairs hold
    ''' the task/subprocess hierarchy. Example: depth 2 gives 9 columns and one hierarchy pair.
    ''' </summary>
    Private _maxHierarchyDepth As Integer = 2

    ''' <summary>
    ''' Raised once per process in universe mode and once per diagram object in process mode, plus
    ''' once per subprocess entry in both.
    ''' </summary>
    Public Event diagramParsed()
    ''' <summary>
    ''' Raised once per export, before any row is written, with the maximum the progress bar should
    ''' reach.
    ''' </summary>
    Public Event initiateProgressBar(ByVal maxValue As Integer)
    ''' <summary>
    ''' Selects how often visitProcessWithSubProcess raises diagramParsed; each entry point sets it.
    ''' </summary>
    Private isUniverse As Boolean = True

    'Release the object if it is called directly 
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only the worksheet and workbook fields are passed to NAR here; the Excel application and
        ' Workbooks objects are locals of the entry points and go to quit_Excel there.
        NAR(_worksheet)
        NAR(_workbook)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Stores the target path and filters only; no Excel object exists until visitUniverse or
    ''' visitProcess runs. Pass empty strings for no filtering.
    ''' </summary>
    Public Sub New(ByVal filename As String, ByVal processType As String, ByVal functionName As String)
        _filename = filename
        _selectedProcessType = processType
        _selectedFunctionName = functionName
    End Sub

    Public Overrides Sub visitUniverse(ByVal universe As Universe)
        isUniverse = True
        ' The universe depth sets the column count of the header and of every row, so it is read
        ' before anything is written.
        _maxHierarchyDepth = universe.getMaxHierarchyDepth()
        ' Excel interop calls can fail when the thread culture differs from Excel's, so en-US
        ' is set for the export and the saved culture is restored at the end and on cancel.
        Dim saveCulture As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")

        Dim _excel As Microsoft.Office.Interop.Excel.Application = New Microsoft.Office.Interop.Excel.Application
        ' The instance is hidden and silenced (no remote requests, alerts, user control, redraws
        ' or events) so the automation is not interrupted by prompts or by the user.
        _excel.Application.IgnoreRemoteRequests = True
        _excel.Visible = False
        _excel.DisplayAlerts = False
        _excel.UserControl = False
        _excel.ScreenUpdating = False
        _excel.EnableEvents = False

        Dim _workbooks As Microsoft.Office.Interop.Excel.Workbooks = _excel.Workbooks
        ' xlWBATWorksheet creates a workbook with a single worksheet, which becomes the active
        ' sheet used below.
        _workbook = _workbooks.Add(Microsoft.Office.Interop.Excel.XlWBATemplate.xlWBATWorksheet)

        If Not _workbook Is Nothing Then
            _worksheet = _workbook.ActiveSheet
        End If

        ' If no worksheet was obtained, nothing is written, but Excel is still shut down through
        ' quit_Excel below.
        If Not _worksheet Is Nothing Then
            _currentRowNumber = 2
            Dim progressBarsMaxValue As Integer
            ' The maximum is the diagram count of the chosen scope times 1.07, rounded by CInt;
            ' e.g. 100 diagrams give 107. When a function name is given, it decides the scope even
            ' if a process type is also set.
            If _selectedProcessType = "" And _selectedFunctionName = "" Then
                progressBarsMaxValue = CInt(universe.getAllDiagramsInUniverse.Count * 1.07)
            ElseIf _selectedFunctionName <> "" Then
                progressBarsMaxValue = CInt(universe.valueChain.getFunctionFromName(_selectedFunctionName).getAllDiagramsInFunction.Count * 1.07)
            ElseIf _selectedProcessType <> "" Then
                progressBarsMaxValue = CInt(universe.valueChain.getFunctionsFromFunctionType(_selectedProcessType).getAllDiagramsInFunctions.Count * 1.07)
            End If
            RaiseEvent initiateProgressBar(progressBarsMaxValue)
            'visit the universe's value chain
            Me.visitValueChain(universe.valueChain)
            ' On cancel the sheet gets no header, name or footer, and the quit_Excel overload
            ' without a filename is used.
            If CancelButtonTest Then
                quit_Excel(_excel, _workbooks, _workbook, _worksheet)
                System.Threading.Thread.CurrentThread.CurrentCulture = saveCulture
                Exit Sub
            End If

            'Reset the current row number and write the header
            _currentRowNumber = 1
            ' The header goes into row 1, which the data rows left empty by starting at 2.
            createHeader()
            _worksheet.Name = "Data Elements"

            'Apply filename to the footer of the page.
            changePageSetup(_worksheet)

            ' Row heights are autofitted after createHeader has turned on wrapping, so wrapped
            ' text gets its full height.
            Dim selectedRange As Microsoft.Office.Interop.Excel.Range = _worksheet.Rows
            selectedRange.AutoFit()
            NAR(selectedRange)
        End If

        If System.IO.File.Exists(_filename) Then
            'To prevent error in quit_Excel
            Try
                System.IO.File.Delete(_filename)
            Catch ex As Exception
            End Try
        End If
        ' The overload taking the filename is reached both after a normal walk and when no
        ' worksheet was obtained.
        quit_Excel(_filename, _excel, _workbooks, _workbook, _worksheet)
        System.Threading.Thread.CurrentThread.CurrentCulture = saveCulture
    End Sub

    ''' <summary>
    ''' Exports a single process. The Excel setup, cancel handling and finishing match
    ''' visitUniverse, but the depth comes from the process diagram and progress is counted per
    ''' diagram object.
    ''' </summary>
    Public Sub visitProcess(ByVal process As processWithSubProcessClass)
        isUniverse = False
        ' Example: a diagram depth of 1 gives 3, so 11 columns with two hierarchy pairs.
        _maxHierarchyDepth = 2 + process.diagram.getMaxHierarchyDepth(0, Nothing)
        Dim saveCulture As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")

        Dim _excel As Microsoft.Office.Interop.Excel.Application = New Microsoft.Office.Interop.Excel.Application
        _excel.Application.IgnoreRemoteRequests = True
        _excel.Visible = False
        _excel.DisplayAlerts = False
        _excel.UserControl = False
        _excel.ScreenUpdating = False
        _excel.EnableEvents = False

        Dim _workbooks As Microsoft.Office.Interop.Excel.Workbooks = _excel.Workbooks
        _workbook = _workbooks.Add(Microsoft.Office.Interop.Excel.XlWBATemplate.xlWBATWorksheet)

        If Not _workbook Is Nothing Then
            _worksheet = _workbook.ActiveSheet
        End If

        If Not _worksheet Is Nothing Then
            _currentRowNumber = 2
            ' In process mode diagramParsed fires once per task, subprocess or gateway and once
            ' per subprocess after them, so the maximum is the sum of both counts.
            RaiseEvent initiateProgressBar(process.diagram.getAllTasksSubProcessAndGatewaysInDiagram.Count() + process.subProcesses.count)
            ' Goes straight to the process visitor, so the function and process-type filters are
            ' not consulted.
            Me.visitProcessWithSubProcess(process)

            If CancelButtonTest Then
                quit_Excel(_excel, _workbooks, _workbook, _worksheet)
                System.Threading.Thread.CurrentThread.CurrentCulture = saveCulture
                Exit Sub
            End If

            'Reset the current row number and write the header
            _currentRowNumber = 1
            createHeader()
            _worksheet.Name = "Data Elements"

            'Apply filename to the footer of the page.
            changePageSetup(_worksheet)

            Dim selectedRange As Microsoft.Office.Interop.Excel.Range = _worksheet.Rows
            selectedRange.AutoFit()
            NAR(selectedRange)
        End If

        If System.IO.File.Exists(_filename) Then
            'To prevent error in quit_Excel
            Try
                System.IO.File.Delete(_filename)
            Catch ex As Exception
            End Try
        End If
        quit_Excel(_filename, _excel, _workbooks, _workbook, _worksheet)
        System.Threading.Thread.CurrentThread.CurrentCulture = saveCulture
    End Sub

    ''' <summary>
    ''' Formats every cell (wrap, top alignment, Arial 8), writes the labels into row
    ''' _currentRowNumber in one Range assignment and sets each column width from its label. The
    ''' labels must stay in step with rowArray in visitProcessWithSubProcess: 4 common columns,
    ''' depth - 1 hierarchy pairs, then data element, CRUD and IP ID.
    ''' </summary>
    Private Sub createHeader()
        Dim selectedRange As Microsoft.Office.Interop.Excel.Range = _worksheet.Cells
        selectedRange.WrapText = True
        selectedRange.HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignGeneral
        selectedRange.VerticalAlignment = Microsoft.Office.Interop.Excel.XlVAlign.xlVAlignTop

        Dim selectedFont As Microsoft.Office.Interop.Excel.Font = selectedRange.Font
        selectedFont.Size = 8
        selectedFont.Name = "Arial"
        NAR(selectedFont)
        NAR(selectedRange)

        Dim headerArrayList As New ArrayList
        headerArrayList.Add("Process Group Abbreviation")
        headerArrayList.Add("Process Group Name")
        headerArrayList.Add("Process IP Code")
        headerArrayList.Add("Process Name")
        ' Adds depth - 2 pairs; with the pair after the loop there are depth - 1 hierarchy pairs.
        ' At depth 2 the loop body does not run.
        For i = 3 To _maxHierarchyDepth
            headerArrayList.Add("Task/Subprocess IP Code")
            headerArrayList.Add("Task/Subprocess/Gateway Name")
        Next
        headerArrayList.Add("Task/Subprocess IP Code")
        headerArrayList.Add("Task/Subprocess/Gateway Name")
        headerArrayList.Add("Data Element")
        headerArrayList.Add("CRUD Property")
        headerArrayList.Add("IP ID")

        Dim headerArray As Object() = headerArrayList.ToArray()
        Dim selectedRows As Microsoft.Office.Interop.Excel.Range = _worksheet.Rows
        selectedRange = selectedRows(_currentRowNumber)
        Dim resizedRange As Microsoft.Office.Interop.Excel.Range = selectedRange.Resize(1, headerArrayList.Count) 'One row, the amount of columns
        ' Assigning a one-dimensional array to a one-row range fills it left to right.
        resizedRange.Value = headerArray
        selectedFont = resizedRange.Font
        selectedFont.Bold = True
        NAR(selectedFont)
        NAR(resizedRange)
        NAR(selectedRange)
        NAR(selectedRows)

        'Set the column-widths of each of the header-items
        Dim iCount As Integer = 0
        Dim colNum As Integer
        Dim strTitle As String
        Dim selectedColumns As Microsoft.Office.Interop.Excel.Range

        'Loop throu the columns of each item and set the desired width
        For iCount = 0 To headerArrayList.Count - 1
            strTitle = CStr(headerArrayList.Item(iCount)).ToLower
            colNum = iCount + 1 'do not Return 0
            selectedColumns = _worksheet.Columns
            selectedRange = selectedColumns.Item(colNum)
            If strTitle.IndexOf("ip code") >= 0 Or strTitle.IndexOf("abbrev") >= 0 Then
                selectedRange.ColumnWidth = 10
            ElseIf strTitle.IndexOf("name") >= 0 Then
                selectedRange.ColumnWidth = 24.29
            ElseIf strTitle.IndexOf("description") >= 0 Then
                selectedRange.ColumnWidth = 35
            ElseIf strTitle.IndexOf("ip id") >= 0 Then
                selectedRange.ColumnWidth = 4.2
                selectedRange.WrapText = False
            Else
                selectedRange.ColumnWidth = 20.71
            End If
            NAR(selectedRange)
            NAR(selectedColumns)
        Next

        'Set the currentRowNumber:
        _currentRowNumber = _currentRowNumber + 1
    End Sub

    ''' <summary>
    ''' The groups are visited in the fixed order operational, infrastructure, collaborative, so
    ''' their rows appear in that order. A group is skipped when empty, when cancelled, or when a
    ''' process type is selected that is not its name. And does not short-circuit, so every
    ''' condition is evaluated.
    ''' </summary>
    Public Overrides Sub visitValueChain(ByVal valueChain As valueChainClass)
        If Not CancelButtonTest And valueChain.operationalFunctions.count > 0 And (_selectedProcessType = "" Or _selectedProcessType = "Operations") Then visitFunctions(valueChain.operationalFunctions)
        If Not CancelButtonTest And valueChain.infrastructureFunctions.count > 0 And (_selectedProcessType = "" Or _selectedProcessType = "Infrastructure") Then visitFunctions(valueChain.infrastructureFunctions)
        If Not CancelButtonTest And valueChain.collaborativeFunctions.count > 0 And (_selectedProcessType = "" Or _selectedProcessType = "Collaborative") Then visitFunctions(valueChain.collaborativeFunctions)
    End Sub

    ''' <summary>
    ''' A function is visited when its name equals the selected name or no name is selected. Cancel
    ''' is checked after each function, visited or not.
    ''' </summary>
    Public Overrides Sub visitFunctions(ByVal functions As functionsClass)
        Dim function_ As functionClass
        For i As Integer = 0 To functions.count() - 1
            function_ = functions.item(i)
            If function_.name = _selectedFunctionName Or _selectedFunctionName = "" Then
                visitFunction(function_)
            End If
            'This will be fired if the cancel-button on the progressbarform is pressed		
            If CancelButtonTest Then Exit Sub
        Next
    End Sub

    ''' <summary>
    ''' Visits every process of the function in index order, stopping after the current one when
    ''' cancelled.
    ''' </summary>
    Public Overrides Sub visitProcesses(ByVal processes As UniverseCollector.processesClass)
        For i As Integer = 0 To processes.count() - 1
            Dim process_ As processWithSubProcessClass = processes.item(i)
            visitProcessWithSubProcess(process_)
            If CancelButtonTest Then Exit Sub
        Next
    End Sub

    Public Overrides Sub visitFunction(ByVal functionItem As functionClass)
        visitProcesses(functionItem.processes)
    End Sub

    ''' <summary>
    ''' Writes the rows for one process diagram. Each task, subprocess or gateway yields one row per
    ''' data element with at least one CRUD flag, or, when it has no data elements, a single row
    ''' without data name and CRUD. An object whose data elements all lack flags yields no row.
    ''' Every row starts with the function abbreviation and name, then the diagram IP code and name.
    ''' </summary>
    Public Overrides Sub visitProcessWithSubProcess(ByVal process As processWithSubProcessClass)
        Dim diagram As BPMNDiagram = process.diagram
        Dim parentFunction As functionClass = process.parentFunction
        Dim currentDataElements As bpmn.additionalInfo.dataElementsClass
        Dim ipCode As String
        Dim ipID As String
        Dim commonInfo(3) As Object
        commonInfo(0) = parentFunction.abbreviation
        commonInfo(1) = parentFunction.name
        commonInfo(2) = diagram.IPCode
        commonInfo(3) = diagram.name
        Dim commonInfoArray As Object() = commonInfo
        Dim gateway As bpmn.BPMNGateway
        Dim task As bpmn.BPMNTask
        Dim BPMNObject As bpmn.BPMNGraphicalObject
        Dim SubProcess As BPMNSubProcess
        Dim selectedRows As Microsoft.Office.Interop.Excel.Range
        Dim selectedRow As Microsoft.Office.Interop.Excel.Range

        Dim BPMNObjects As bpmn.Collections.BPMNGraphicalObjects = diagram.getAllTasksSubProcessAndGatewaysInDiagram()
        ' Same column count as the header: e.g. depth 2 gives 2*2+2+3 = 9.
        Dim dynamicArrayLength As Integer = (_maxHierarchyDepth * 2) + 2 + 3
        ' Sorting fixes the row order within a diagram; the ordering comes from
        ' BPMNGraphicalObjects.sort.
        BPMNObjects.sort()
        With BPMNObjects.GetEnumerator
            While .moveNext
                BPMNObject = .Current
                If BPMNObject.isTask Then
                    task = BPMNObject
                    currentDataElements = task.dataElements
                    ipCode = task.IPCode
                    ipID = ""
                ElseIf BPMNObject.isSubProcess Then
                    SubProcess = BPMNObject
                    currentDataElements = SubProcess.dataElements
                    ipCode = SubProcess.IPCode
                    ipID = ""
                ElseIf BPMNObject.isGateway Then
                    gateway = BPMNObject
                    currentDataElements = gateway.dataElements
                    ipCode = "Gateway"
                    ipID = BPMNObject.id
                End If

                'Per DataElement in the currentDataElements 1 row
                If currentDataElements.count > 0 Then
                    With currentDataElements
                        For i As Integer = 0 To .count - 1

                            Dim dataElement As bpmn.additionalInfo.dataItemClass = .retrieve(i)
                            ' Elements with no CRUD flag set produce no row.
                            If (dataElement.create Or dataElement.read Or dataElement.update Or dataElement.delete) Then
                                Dim currentBPMNSubProcessList As ArrayList
                                ' columnIndex starts at the first hierarchy column, directly after
                                ' the four common values.
                                Dim columnIndex As Integer = commonInfoArray.Length
                                Dim rowArray(dynamicArrayLength - 1) As Object

                                'Add common information in current row
                                For j As Integer = 0 To commonInfoArray.Length - 1
                                    rowArray(j) = commonInfoArray(j)
                                Next

                                'Add Task/Gateway/SubProcess unique information in current row

                                If BPMNObject.isContainedInSubProcess Is Nothing Then
                                    rowArray.SetValue(ipCode, columnIndex)
                                    columnIndex = columnIndex + 1
                                    rowArray.SetValue(BPMNObject.name, columnIndex)
                                    columnIndex = columnIndex + 1
                                Else
                                    Dim currentSubProcess As BPMNSubProcess = BPMNObject.isContainedInSubProcess
                                    currentBPMNSubProcessList = New ArrayList

                                    ' Walks up the containing subprocesses to the top, then
                                    ' reverses the list so the outermost comes first. Example: a
                                    ' task in subprocess B inside A gives A, B, then the task,
                                    ' filling columns 4 through 9; this fits only when depth - 1
                                    ' is at least the number of levels plus one.
                                    Do Until currentSubProcess Is Nothing
                                        currentBPMNSubProcessList.Add(currentSubProcess)
                                        currentSubProcess = currentSubProcess.isContainedInSubProcess
                                    Loop

                                    currentBPMNSubProcessList.Reverse()

                                    For Each listedSubProcess As BPMNSubProcess In currentBPMNSubProcessList
                                        rowArray.SetValue(listedSubProcess.IPCode, columnIndex)
                                        columnIndex = columnIndex + 1
                                        rowArray.SetValue(listedSubProcess.name, columnIndex)
                                        columnIndex = columnIndex + 1
                                    Next

                                    'Modeler I decided after thinking over that it's best that the Task/subprocess which actually has a datatype, gets
                                    'listed in the last column of the task/subprocess/gateway hierarchy.
                                    rowArray.SetValue(ipCode, columnIndex)
                                    columnIndex = columnIndex + 1
                                    rowArray.SetValue(BPMNObject.name, columnIndex)
                                    columnIndex = columnIndex + 1
                                End If

                                ' The last three columns use fixed indices, not columnIndex, so
                                ' they line up whatever the nesting. With depth 3 they land at
                                ' 8, 9 and 10. Hierarchy cells a shallow row does not reach
                                ' stay empty.
                                rowArray.SetValue(dataElement.dataName, _maxHierarchyDepth * 2 + 2)
                                rowArray.SetValue(createCRUDString(dataElement), _maxHierarchyDepth * 2 + 2 + 1)
                                rowArray.SetValue(ipID, _maxHierarchyDepth * 2 + 2 + 2)

                                selectedRows = _worksheet.Rows
                                selectedRow = selectedRows(_currentRowNumber)
                                ' storeArrayIntoRange receives the whole row array; afterwards
                                ' both Range objects are passed to NAR and the row counter moves
                                ' on.
                                storeArrayIntoRange(selectedRow, rowArray)
                                NAR(selectedRows)
                                NAR(selectedRow)
                                rowArray = Nothing
                                _currentRowNumber += 1
                            End If
                        Next
                    End With
                Else
                    ' No data elements: the same hierarchy layout is written, but the data name
                    ' and CRUD columns stay empty and only IP ID is set.
                    Dim currentBPMNSubProcessList As ArrayList
                    Dim columnIndex As Integer = commonInfoArray.Length
                    Dim rowArray(dynamicArrayLength - 1) As Object

                    'Add common information in current row
                    For j As Integer = 0 To commonInfoArray.Length - 1
                        rowArray(j) = commonInfoArray(j)
                    Next

                    'Add Task/Gateway/SubProcess unique information in current row

                    If BPMNObject.isContainedInSubProcess Is Nothing Then
                        rowArray.SetValue(ipCode, columnIndex)
                        columnIndex = columnIndex + 1
                        rowArray.SetValue(BPMNObject.name, columnIndex)
                        columnIndex = columnIndex + 1
                    Else
                        Dim currentSubProcess As BPMNSubProcess = BPMNObject.isContainedInSubProcess
                        currentBPMNSubProcessList = New ArrayList

                        Do Until currentSubProcess Is Nothing
                            currentBPMNSubProcessList.Add(currentSubProcess)
                            currentSubProcess = currentSubProcess.isContainedInSubProcess
                        Loop

                        currentBPMNSubProcessList.Reverse()

                        For Each listedSubProcess As BPMNSubProcess In currentBPMNSubProcessList
                            rowArray.SetValue(listedSubProcess.IPCode, columnIndex)
                            columnIndex = columnIndex + 1
                            rowArray.SetValue(listedSubProcess.name, columnIndex)
                            columnIndex = columnIndex + 1
                        Next

                        'Modeler I decided after thinking over that it's best that the Task/subprocess which actually has a datatype, gets
                        'listed in the last column of the task/subprocess/gateway hierarchy.
                        rowArray.SetValue(ipCode, columnIndex)
                        columnIndex = columnIndex + 1
                        rowArray.SetValue(BPMNObject.name, columnIndex)
                        columnIndex = columnIndex + 1
                    End If

                    rowArray.SetValue(ipID, _maxHierarchyDepth * 2 + 2 + 2)

                    selectedRows = _worksheet.Rows
                    selectedRow = selectedRows(_currentRowNumber)
                    storeArrayIntoRange(selectedRow, rowArray)
                    NAR(selectedRows)
                    NAR(selectedRow)
                    rowArray = Nothing
                    _currentRowNumber += 1
                End If
                ' Process mode reports after each object, matching the object count that
                ' visitProcess passes to initiateProgressBar.
                If Not isUniverse Then
                    If CancelButtonTest Then Exit Sub
                    RaiseEvent diagramParsed()
                End If
            End While
        End With
        ' Universe mode reports once per process diagram, after all its objects.
        If isUniverse Then
            If CancelButtonTest Then Exit Sub
            RaiseEvent diagramParsed()
        End If
        ' One diagramParsed per subprocess entry, raised before visitProcessWithoutSubProcess in
        ' both modes; cancel is checked first.
        For i As Integer = 0 To process.subProcesses.count - 1
            If CancelButtonTest Then Exit Sub
            RaiseEvent diagramParsed()
            visitProcessWithoutSubProcess(process.subProcesses.item(i))
        Next
    End Sub

    Public Overrides Sub visitSubProcesses(ByVal subProcesses As Global.UniverseCollector.subProcessesClass)

    End Sub

    Public Overrides Sub visitProcessWithoutSubProcess(ByVal Process As processWithoutSubProcessClass)

    End Sub

    ''' <summary>
    ''' Joins the set flags in the fixed order Create, Read, Update, Delete with single spaces; e.g.
    ''' create and update set give "Create Update". retVal starts as Nothing, which VB treats as an
    ''' empty string in &amp;= and &lt;&gt;, so no leading space appears.
    ''' </summary>
    Private Function createCRUDString(ByVal dataElement As bpmn.additionalInfo.dataItemClass) As String
        Dim retVal As String
        If dataElement.create Then retVal &= "Create"
        If dataElement.read Then
            If retVal <> "" Then retVal &= " "
            retVal &= "Read"
        End If
        If dataElement.update Then
            If retVal <> "" Then retVal &= " "
            retVal &= "Update"
        End If
        If dataElement.delete Then
            If retVal <> "" Then retVal &= " "
            retVal &= "Delete"
        End If
        Return retVal
    End Function

End Class
