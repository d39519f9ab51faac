' Exports to an Excel worksheet every hyperlink attached to value-chain functions, process
' diagrams, and the tasks, subprocesses, gateways and data objects drawn in those diagrams, one
' row per hyperlink. The entry points are visitUniverse for the whole value chain, optionally
' filtered, and visitProcess for one process. Each starts a hidden Excel instance under en-US
' culture and writes data rows from row 2 through the visitor methods, which share _worksheet and
' _currentRowNumber. It then returns to row 1 for the header, deletes any existing file and passes
' the file name to quit_Excel. _maxHierarchyDepth fixes the column layout, so it must be set
' before any row or header is built. Progress is announced through initiateProgressBar, then
' advanced by diagramParsed ticks, and CancelButtonTest is polled throughout.
Imports BPMN
Imports BPMN.BPMNDiagram
Imports UniverseCollector.Universe
Imports bpmn.additionalInfo

''' <summary>
''' Visitor over the Universe model that only writes rows; Dispose releases the two COM fields,
''' while the entry points quit Excel themselves.
''' </summary>
Public Class visitAndCreateExcelXLSFilesHyperlinks
    Inherits UniverseCollector.visitUniverse
    Implements IDisposable

    ''' <summary>
    ''' Target path; an existing file at this path is deleted before Excel is quit with it, and it
    ''' is not used on the cancel path.
    ''' </summary>
    Dim _filename As String

    Dim _worksheet As Microsoft.Office.Interop.Excel.Worksheet
    Dim _workbook As Microsoft.Office.Interop.Excel.Workbook
    ''' <summary>
    ''' Next 1-based worksheet row to write; every row writer advances it by one after storing a
    ''' row.
    ''' </summary>
    Dim _currentRowNumber As Integer = 1
    ''' <summary>
    ''' Empty means no filter; visitValueChain compares it exactly against "Operations",
    ''' "Infrastructure" and "Collaborative", so any other non-empty value exports no function rows.
    ''' </summary>
    Dim _selectedProcessType As String
    ''' <summary>
    ''' Empty means every function; otherwise visitFunctions keeps only the function whose name
    ''' matches exactly, and the progress maximum is taken from that function alone.
    ''' </summary>
    Dim _selectedFunctionName As String

    ''' <summary>
    ''' Number of code/name column pairs before the hyperlink column, minus one. Header width and
    ''' row arrays both come to depth*2+5, so they line up: depth 2 gives 9 columns with the
    ''' hyperlink at array index 6 (column G), and depth 4 gives 13.
    ''' </summary>
    Dim _maxHierarchyDepth As Integer = 2

    ''' <summary>
    ''' Tick event; how often it fires depends on isUniverse, as explained inside
    ''' visitProcessWithSubProcess.
    ''' </summary>
    Public Event diagramParsed()
    ''' <summary>
    ''' Raised once per export, before any row is written, with the maximum that the diagramParsed
    ''' ticks are expected to reach.
    ''' </summary>
    Public Event initiateProgressBar(ByVal maxValue As Integer)

    ''' <summary>
    ''' Chooses the progress-tick scheme; each entry point sets it before traversal starts.
    ''' </summary>
    Dim isUniverse As Boolean = True

    Public Sub Dispose() Implements IDisposable.Dispose
        'Release COM Objects
        generalExcelFunctions.NAR(_worksheet)
        generalExcelFunctions.NAR(_workbook)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Stores the target path and the two filters; passing empty strings for both exports the whole
    ''' value chain.
    ''' </summary>
    Public Sub New(ByVal filename As String, ByVal processType As String, ByVal functionName As String)
        MyBase.New()
        _filename = filename
        _selectedProcessType = processType
        _selectedFunctionName = functionName
    End Sub

    Public Overrides Sub visitUniverse(ByVal universe As UniverseCollector.Universe)
        isUniverse = True
        ' Depth comes from the whole universe, so every row and the header share one column layout
        ' even when a filter narrows the export.
        _maxHierarchyDepth = universe.getMaxHierarchyDepth()

        ' The current culture is saved so both exits, cancel and normal, can restore it; Excel
        ' interop calls then run under a fixed en-US culture.
        Dim threadCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")

        Dim theExcel As New Microsoft.Office.Interop.Excel.Application
        With theExcel.Application
            ' Excel stays hidden, silent and without screen or event updates while the rows are
            ' written.
            .IgnoreRemoteRequests = True
        End With
        theExcel.Visible = False
        theExcel.DisplayAlerts = False
        theExcel.UserControl = False 'disables file lock on file to allow deletion while the program is calculating during a delete...
        theExcel.ScreenUpdating = False
        theExcel.EnableEvents = False
        Dim theWorkbooks As Microsoft.Office.Interop.Excel.Workbooks = theExcel.Workbooks

        ' xlWBATWorksheet creates a workbook with a single worksheet, which becomes the active
        ' sheet used for all output.
        _workbook = theWorkbooks.Add(Microsoft.Office.Interop.Excel.XlWBATemplate.xlWBATWorksheet)

        If Not _workbook Is Nothing Then
            _worksheet = _workbook.ActiveSheet
        End If

        ' If no worksheet was obtained, no rows are written, but the file deletion and quit_Excel
        ' still run below.
        If Not _worksheet Is Nothing Then

            ' Data rows start at row 2; row 1 stays free for the header, which is written after
            ' traversal.
            _currentRowNumber = 2

            Dim maxValue As Integer
            ' Both filters empty counts every diagram. A function name takes precedence over a
            ' process type when both are set, because of the ElseIf order. The 1.07 factor leaves
            ' headroom: 100 diagrams give a maximum of 107.
            If _selectedProcessType = "" And _selectedFunctionName = "" Then
                maxValue = (universe.getAllDiagramsInUniverse.Count * 1.07)
            ElseIf _selectedFunctionName <> "" Then
                maxValue = (universe.valueChain.getFunctionFromName(_selectedFunctionName).getAllDiagramsInFunction.Count * 1.07)
            ElseIf _selectedProcessType <> "" Then
                maxValue = (universe.valueChain.getFunctionsFromFunctionType(_selectedProcessType).getAllDiagramsInFunctions.Count * 1.07)
            End If
            RaiseEvent initiateProgressBar(maxValue)

            visitValueChain(universe.valueChain)
            ' On cancel, Excel is quit without the file name, the culture is restored and the
            ' header and page setup are skipped.
            If CancelButtonTest = True Then
                generalExcelFunctions.quit_Excel(theExcel, theWorkbooks, _workbook, _worksheet)
                System.Threading.Thread.CurrentThread.CurrentCulture = threadCulture
                Exit Sub
            End If

            ' Back to row 1 for the header; createHeader leaves the counter at 2, which nothing
            ' reads afterwards.
            _currentRowNumber = 1
            'create a header
            createHeader()

            _worksheet.Name = "Hyperlinks"
            generalExcelFunctions.changePageSetup(_worksheet)
            Dim theRows As Microsoft.Office.Interop.Excel.Range = _worksheet.Rows
            ' Row heights are fitted after createHeader has turned on wrapping for every cell.
            theRows.AutoFit()
            generalExcelFunctions.NAR(theRows)

        End If

        ' A delete failure, such as a locked file, is swallowed, and quit_Excel still receives the
        ' file name.
        If System.IO.File.Exists(_filename) Then
            Try
                System.IO.File.Delete(_filename)
            Catch ex As Exception
            End Try
        End If

        generalExcelFunctions.quit_Excel(_filename, theExcel, theWorkbooks, _workbook, _worksheet)

        System.Threading.Thread.CurrentThread.CurrentCulture = threadCulture
    End Sub

    ''' <summary>
    ''' Single-process export: the same layout and steps as visitUniverse, but without value-chain
    ''' filtering, and with one progress tick per drawn object and per child subprocess.
    ''' </summary>
    Public Sub visitProcess(ByVal process As UniverseCollector.processWithSubProcessClass)
        isUniverse = False

        With process.diagram
            ' The diagram's depth plus 2 reserves the function and process column pairs that
            ' precede the diagram's own levels.
            _maxHierarchyDepth = 2 + .getMaxHierarchyDepth(0, Nothing)
        End With

        Dim threadCulture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")

        Dim theExcel As New Microsoft.Office.Interop.Excel.Application
        With theExcel.Application
            .IgnoreRemoteRequests = True
        End With
        theExcel.Visible = False
        theExcel.DisplayAlerts = False
        theExcel.UserControl = False 'disables file lock on file to allow deletion while the program is calculating during a delete...
        theExcel.ScreenUpdating = False
        theExcel.EnableEvents = False
        Dim theWorkbooks As Microsoft.Office.Interop.Excel.Workbooks = theExcel.Workbooks

        _workbook = theWorkbooks.Add(Microsoft.Office.Interop.Excel.XlWBATemplate.xlWBATWorksheet)

        If Not _workbook Is Nothing Then
            _worksheet = _workbook.ActiveSheet
        End If

        If Not _worksheet Is Nothing Then

            _currentRowNumber = 2

            ' The maximum equals the diagram's objects plus its child subprocesses, matching the
            ' ticks raised in visitProcessWithSubProcess while isUniverse is False.
            RaiseEvent initiateProgressBar(process.diagram.getAllTasksSubProcessGatewaysAndDataobjectInDiagram.Count + process.subProcesses.count)

            ' The process is visited directly, so the process-type and function-name filters play
            ' no part here.
            visitProcessWithSubProcess(process)
            ' The cancel path mirrors visitUniverse: Excel is quit without the file name and no
            ' header is written.
            If CancelButtonTest = True Then
                generalExcelFunctions.quit_Excel(theExcel, theWorkbooks, _workbook, _worksheet)
                System.Threading.Thread.CurrentThread.CurrentCulture = threadCulture
                Exit Sub
            End If

            _currentRowNumber = 1
            'create a header
            createHeader()

            _worksheet.Name = "Hyperlinks"
            generalExcelFunctions.changePageSetup(_worksheet)
            Dim theRows As Microsoft.Office.Interop.Excel.Range = _worksheet.Rows
            theRows.AutoFit()
            generalExcelFunctions.NAR(theRows)

        End If

        ' An existing file is removed the same way as in visitUniverse, with failures ignored.
        If System.IO.File.Exists(_filename) Then
            Try
                System.IO.File.Delete(_filename)
            Catch ex As Exception
            End Try
        End If

        generalExcelFunctions.quit_Excel(_filename, theExcel, theWorkbooks, _workbook, _worksheet)

        System.Threading.Thread.CurrentThread.CurrentCulture = threadCulture
    End Sub

    ''' <summary>
    ''' Sets font, wrapping and alignment for the whole sheet, writes the header into the current
    ''' row in bold, sizes each column from its header text, then moves the row counter past the
    ''' header.
    ''' </summary>
    Private Sub createHeader()
        'Set the cell formatting
        Dim theRange As Microsoft.Office.Interop.Excel.Range = _worksheet.Cells
        Dim theFont As Microsoft.Office.Interop.Excel.Font
        theRange.WrapText = True
        theRange.HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignGeneral
        theRange.VerticalAlignment = Microsoft.Office.Interop.Excel.XlVAlign.xlVAlignTop
        theFont = theRange.Font
        With theFont
            .Size = 8
            .Name = "Arial"
        End With
        generalExcelFunctions.NAR(theFont)
        generalExcelFunctions.NAR(theRange)

        'Create the Header Array-----------------------------------------------------------------------------------------
        Dim theHeaderArray As New ArrayList
        theHeaderArray.Add("Process Group Abbreviation")
        theHeaderArray.Add("Process Group Name")
        theHeaderArray.Add("Process IP Code")
        theHeaderArray.Add("Process Name")
        ' One pair per level from 3 up to the depth; at depth 2 the loop does not run, leaving 4
        ' leading, 2 trailing pair and 3 data columns, 9 in all.
        For k As Integer = 3 To _maxHierarchyDepth
            theHeaderArray.Add("Task/Subprocess IP Code")
            theHeaderArray.Add("Task/Subprocess/Gateway Name")
        Next k

        'add columns for data
        theHeaderArray.Add("Task/Subprocess IP Code")
        theHeaderArray.Add("Task/Subprocess/Gateway Name")

        theHeaderArray.Add("Hyperlink")
        theHeaderArray.Add("Description")
        theHeaderArray.Add("IP ID")

        Dim theHeaderItems() As Object = theHeaderArray.ToArray
        '-----------------------------------------------------------------------------------------

        'store the header as bold
        Dim theRows As Microsoft.Office.Interop.Excel.Range = _worksheet.Rows()
        theRange = theRows.Item(_currentRowNumber)
        ' The header row is resized to the header count and filled with one array assignment, not
        ' cell by cell.
        Dim theNewRange As Microsoft.Office.Interop.Excel.Range = theRange.Resize(1, theHeaderArray.Count())
        theNewRange.Value = theHeaderItems
        theFont = theNewRange.Font
        With theFont
            .Bold = True
        End With
        generalExcelFunctions.NAR(theFont)
        generalExcelFunctions.NAR(theNewRange)
        generalExcelFunctions.NAR(theRange)
        generalExcelFunctions.NAR(theRows)

        'Set column widths and wrap text
        Dim theColumnsRange As Microsoft.Office.Interop.Excel.Range
        For eachcolumn As Integer = 0 To (theHeaderArray.Count() - 1)
            Dim currentCell As String = CStr(theHeaderArray.Item(eachcolumn)).ToLower()
            Dim i As Integer = eachcolumn + 1

            theColumnsRange = _worksheet.Columns
            theRange = theColumnsRange.Item(i)

            ' Widths are chosen by lowercase substring, and order matters. "Task/Subprocess IP
            ' Code" and "Process Group Abbreviation" get 10, titles containing "name" get 24.29,
            ' and "Description" gets 35. "IP ID" matches none of the earlier tests, so it gets 4.2
            ' without wrapping, and "Hyperlink" falls through to 20.71.
            If currentCell.IndexOf("ip code") >= 0 Or currentCell.IndexOf("abbrev") >= 0 Then
                theRange.ColumnWidth = 10
            ElseIf currentCell.IndexOf("name") >= 0 Then
                theRange.ColumnWidth = 24.29
            ElseIf currentCell.IndexOf("description") >= 0 Then
                theRange.ColumnWidth = 35
            ElseIf currentCell.IndexOf("ip id") >= 0 Then
                theRange.ColumnWidth = 4.2
                theRange.WrapText = False
            Else
                theRange.ColumnWidth = 20.71
            End If

            generalExcelFunctions.NAR(theRange)
            generalExcelFunctions.NAR(theColumnsRange)
        Next eachcolumn

        ' After the header the counter points at row 2.
        _currentRowNumber = _currentRowNumber + 1
    End Sub

    ''' <summary>
    ''' The three function groups are visited in a fixed order: operational, infrastructure,
    ''' collaborative. Each is skipped when empty, excluded by the process-type filter, or after a
    ''' cancel.
    ''' </summary>
    Public Overrides Sub visitValueChain(ByVal valueChain As UniverseCollector.valueChainClass)
        If CancelButtonTest = False And valueChain.operationalFunctions.count() > 0 And (_selectedProcessType = "" Or _selectedProcessType = "Operations") Then
            visitFunctions(valueChain.operationalFunctions)
        End If
        If CancelButtonTest = False And valueChain.infrastructureFunctions.count() > 0 And (_selectedProcessType = "" Or _selectedProcessType = "Infrastructure") Then
            visitFunctions(valueChain.infrastructureFunctions)
        End If
        If CancelButtonTest = False And valueChain.collaborativeFunctions.count() > 0 And (_selectedProcessType = "" Or _selectedProcessType = "Collaborative") Then
            visitFunctions(valueChain.collaborativeFunctions)
        End If
    End Sub

    ''' <summary>
    ''' Functions are visited in collection order, filtered by exact name, and the loop stops right
    ''' after the function during which cancel was seen.
    ''' </summary>
    Public Overrides Sub visitFunctions(ByVal functions As UniverseCollector.functionsClass)
        For i As Integer = 0 To (functions.count() - 1)
            Dim aFunction As UniverseCollector.functionClass = functions.item(i)

            If aFunction.name = _selectedFunctionName Or _selectedFunctionName = "" Then
                visitFunction(aFunction)
            End If

            If CancelButtonTest = True Then
                Exit Sub
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Every process of a function is exported, with no filter; cancel is checked after each one.
    ''' </summary>
    Public Overrides Sub visitProcesses(ByVal processes As UniverseCollector.processesClass)
        For i As Integer = 0 To (processes.count() - 1)
            Dim aProcess As UniverseCollector.processWithSubProcessClass = processes.item(i)
            visitProcessWithSubProcess(aProcess)
            If CancelButtonTest = True Then
                Exit Sub
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Writes one row per non-null hyperlink of the function, holding its abbreviation and name
    ''' plus the hyperlink and description. A function with no hyperlinks still gets one row
    ''' carrying only abbreviation and name. Its processes follow.
    ''' </summary>
    Public Overrides Sub visitFunction(ByVal functionItem As UniverseCollector.functionClass)
        Dim theOutput As Object()
        Dim hyperlinks As hyperlinkCollectionClass
        Dim hyperlinkItem As hyperlinkItemClass
        Dim hyperlinkstr As String

        Dim theFunctionItems() As Object = {functionItem.abbreviation, functionItem.name}

        ' Same width as the header: for depth 2 the array has 9 slots, with the hyperlink at index
        ' 6, the description at 7 and the IP ID, unused for functions, at 8.
        Dim sizeOfRowArray As Integer = _maxHierarchyDepth * 2 + 2 + 3 'each process has a IP code and name; 3 additional columns for the hyperlink, description and IP ID

        hyperlinks = functionItem.hyperlinks
        hyperlinkstr = Nothing

        ' A non-empty collection whose items are all Nothing produces no row for this function.
        If hyperlinks.count() > 0 Then
            For i = 0 To hyperlinks.count() - 1
                hyperlinkItem = hyperlinks.retrieve(i)
                If Not hyperlinkItem Is Nothing Then
                    'create the row array
                    Dim numberElements As Integer = theFunctionItems.Length
                    theOutput = New [Object](sizeOfRowArray - 1) {}
                    For j = 0 To theFunctionItems.Length - 1
                        theOutput(j) = theFunctionItems(j)
                    Next
                    hyperlinkstr = Nothing
                    If Not hyperlinkItem.hyperlink Is Nothing Then
                        hyperlinkstr = hyperlinkItem.hyperlink
                    End If
                    ' Trailing columns sit at fixed offsets from the depth, so hierarchy cells
                    ' left unfilled stay empty in between.
                    theOutput.SetValue(hyperlinkstr, (_maxHierarchyDepth * 2 + 2))
                    theOutput.SetValue(hyperlinkItem.description, (_maxHierarchyDepth * 2 + 2 + 1))

                    'store the results
                    Dim theRows As Microsoft.Office.Interop.Excel.Range = _worksheet.Rows()
                    Dim tmpRange As Microsoft.Office.Interop.Excel.Range = theRows.Item(_currentRowNumber)
                    ' The whole row is handed over as one array together with the row range at the
                    ' current row number.
                    storeArrayIntoRange(tmpRange, theOutput)
                    generalExcelFunctions.NAR(theRows)
                    generalExcelFunctions.NAR(tmpRange)
                    theOutput = Nothing

                    _currentRowNumber = _currentRowNumber + 1
                End If
            Next
        Else
            'create the row array
            Dim numberElements As Integer = theFunctionItems.Length
            theOutput = New [Object](sizeOfRowArray - 1) {}
            For j = 0 To theFunctionItems.Length - 1
                theOutput(j) = theFunctionItems(j)
            Next

            'store the results
            Dim theRows As Microsoft.Office.Interop.Excel.Range = _worksheet.Rows()
            Dim tmpRange As Microsoft.Office.Interop.Excel.Range = theRows.Item(_currentRowNumber)
            storeArrayIntoRange(tmpRange, theOutput)
            generalExcelFunctions.NAR(theRows)
            generalExcelFunctions.NAR(tmpRange)
            theOutput = Nothing

            _currentRowNumber = _currentRowNumber + 1
        End If
        theFunctionItems = Nothing

        ' The function's own rows come before the rows of its processes.
        visitProcesses(functionItem.processes)
    End Sub

    ''' <summary>
    ''' Writes the diagram's own hyperlink rows, then rows for each task, subprocess, gateway and
    ''' data object in the diagram. It then raises progress ticks and hands each child subprocess to
    ''' visitProcessWithoutSubProcess.
    ''' </summary>
    Public Overrides Sub visitProcessWithSubProcess(ByVal process As UniverseCollector.processWithSubProcessClass)
        Dim theDiagram As BPMNDiagram = process.diagram
        Dim theParentFunction As UniverseCollector.functionClass = process.parentFunction
        Dim theOutput As Object()
        Dim hyperlinks As hyperlinkCollectionClass
        Dim hyperlinkItem As hyperlinkItemClass
        Dim hyperlinkstr As String

        ' Four prefix cells fill indices 0 to 3 of every row for this diagram, so object hierarchy
        ' cells start at index 4.
        Dim theProcessItems() As Object = {theParentFunction.abbreviation, theParentFunction.name, theDiagram.IPCode, theDiagram.name}

        Dim theBPMNObjects As BPMN.Collections.BPMNGraphicalObjects = theDiagram.getAllTasksSubProcessGatewaysAndDataobjectInDiagram

        Dim sizeOfRowArray As Integer = _maxHierarchyDepth * 2 + 2 + 3 'each process has a IP code and name; 3 additional columns for the hyperlink, description and IP ID

        hyperlinkstr = Nothing
        hyperlinks = theDiagram.hyperlinks

        ' The diagram itself, like a function, gets one row per non-null hyperlink, or a single
        ' prefix-only row when it has none.
        If hyperlinks.count() > 0 Then
            For i As Integer = 0 To (hyperlinks.count() - 1)
                hyperlinkItem = hyperlinks.retrieve(i)
                If Not hyperlinkItem Is Nothing Then
                    'create the row array
                    Dim numberElements As Integer = theProcessItems.Length
                    theOutput = New [Object](sizeOfRowArray - 1) {}
                    For j = 0 To theProcessItems.Length - 1
                        theOutput(j) = theProcessItems(j)
                    Next
                    hyperlinkstr = Nothing
                    If Not hyperlinkItem.hyperlink Is Nothing Then
                        hyperlinkstr = hyperlinkItem.hyperlink
                    End If
                    theOutput.SetValue(hyperlinkstr, (_maxHierarchyDepth * 2 + 2))
                    theOutput.SetValue(hyperlinkItem.description, (_maxHierarchyDepth * 2 + 2 + 1))

                    'store the results
                    Dim theRows As Microsoft.Office.Interop.Excel.Range = _worksheet.Rows()
                    Dim tmpRange As Microsoft.Office.Interop.Excel.Range = theRows.Item(_currentRowNumber)
                    storeArrayIntoRange(tmpRange, theOutput)
                    generalExcelFunctions.NAR(theRows)
                    generalExcelFunctions.NAR(tmpRange)
                    theOutput = Nothing

                    _currentRowNumber = _currentRowNumber + 1
                End If
            Next
        Else
            'create the row array
            Dim numberElements As Integer = theProcessItems.Length
            theOutput = New [Object](sizeOfRowArray - 1) {}
            For j = 0 To theProcessItems.Length - 1
                theOutput(j) = theProcessItems(j)
            Next

            'store the results
            Dim theRows As Microsoft.Office.Interop.Excel.Range = _worksheet.Rows()
            Dim tmpRange As Microsoft.Office.Interop.Excel.Range = theRows.Item(_currentRowNumber)
            storeArrayIntoRange(tmpRange, theOutput)
            generalExcelFunctions.NAR(theRows)
            generalExcelFunctions.NAR(tmpRange)
            theOutput = Nothing

            _currentRowNumber = _currentRowNumber + 1
        End If

        '----------------------------
        'Cycle through all the BPMN objects, such as tasks and subProcesses
        theBPMNObjects.sort()

        Dim theTask As BPMN.BPMNTask
        Dim theSubProcess As BPMN.BPMNSubProcess
        Dim theGateway As BPMN.BPMNGateway
        Dim theDataobject As BPMN.BPMNDataobject


        For Each theBPMNObject As BPMN.BPMNGraphicalObject In theBPMNObjects
            Dim theIPCode As String
            Dim theID As String

            ' Tasks and subprocesses show their own IP code and an empty ID. Gateways and data
            ' objects show the literal "Gateway" or "Dataobject" in the code cell and their id in
            ' the IP ID column.
            If theBPMNObject.isTask Then
                theTask = DirectCast(theBPMNObject, BPMN.BPMNTask)
                hyperlinks = theTask.hyperlinks
                theIPCode = theTask.IPCode
                theID = ""
            ElseIf theBPMNObject.isSubProcess Then
                theSubProcess = DirectCast(theBPMNObject, BPMN.BPMNSubProcess)
                hyperlinks = theSubProcess.hyperlinks
                theIPCode = theSubProcess.IPCode
                theID = ""
            ElseIf theBPMNObject.isGateway() Then
                theGateway = DirectCast(theBPMNObject, BPMN.BPMNGateway)
                hyperlinks = theGateway.hyperlinks
                theIPCode = "Gateway"
                theID = theBPMNObject.id
            ElseIf theBPMNObject.isDataobject() Then
                theDataobject = DirectCast(theBPMNObject, BPMN.BPMNDataobject)
                hyperlinks = theDataobject.hyperlinks
                theIPCode = "Dataobject"
                theID = theBPMNObject.id
            End If

            If hyperlinks.count() > 0 Then
                For i As Integer = 0 To (hyperlinks.count() - 1)
                    hyperlinkItem = hyperlinks.retrieve(i)
                    If Not hyperlinkItem Is Nothing Then
                        'create the row array
                        Dim numberElements As Integer = theProcessItems.Length
                        theOutput = New [Object](sizeOfRowArray - 1) {}
                        For j = 0 To theProcessItems.Length - 1
                            theOutput(j) = theProcessItems(j)
                        Next

                        'add the hierarchy info
                        If theBPMNObject.isContainedInSubProcess Is Nothing Then
                            theOutput.SetValue(theIPCode, numberElements)
                            numberElements = numberElements + 1
                            theOutput.SetValue(theBPMNObject.name, numberElements)
                            numberElements = numberElements + 1
                        Else
                            Dim theParentSubproc As BPMN.BPMNSubProcess = theBPMNObject.isContainedInSubProcess

                            'Put the subproc elements below and count up to build the hierarchy
                            Dim theHierarchyCollection As New ArrayList
                            Do While Not theParentSubproc Is Nothing
                                theHierarchyCollection.Add(theParentSubproc)
                                theParentSubproc = theParentSubproc.isContainedInSubProcess
                            Loop
                            theHierarchyCollection.Reverse()

                            For Each item As BPMN.BPMNSubProcess In theHierarchyCollection
                                theOutput.SetValue(item.IPCode, numberElements)
                                numberElements = numberElements + 1
                                theOutput.SetValue(item.name, numberElements)
                                numberElements = numberElements + 1
                            Next

                            theOutput.SetValue(theIPCode, numberElements)
                            numberElements = numberElements + 1
                            theOutput.SetValue(theBPMNObject.name, numberElements)
                            numberElements = numberElements + 1
                        End If

                        hyperlinkstr = Nothing
                        If Not hyperlinkItem.hyperlink Is Nothing Then
                            hyperlinkstr = hyperlinkItem.hyperlink
                        End If
                        theOutput.SetValue(hyperlinkstr, (_maxHierarchyDepth * 2 + 2))
                        theOutput.SetValue(hyperlinkItem.description, (_maxHierarchyDepth * 2 + 2 + 1))
                        ' The ID is written on every row of a gateway or data object, one row per
                        ' hyperlink.
                        theOutput.SetValue(theID, (_maxHierarchyDepth * 2 + 2 + 2))

                        'store the results
                        Dim theRows As Microsoft.Office.Interop.Excel.Range = _worksheet.Rows()
                        Dim tmpRange As Microsoft.Office.Interop.Excel.Range = theRows.Item(_currentRowNumber)
                        storeArrayIntoRange(tmpRange, theOutput)
                        generalExcelFunctions.NAR(theRows)
                        generalExcelFunctions.NAR(tmpRange)
                        theOutput = Nothing

                        _currentRowNumber = _currentRowNumber + 1
                    End If
                Next
            Else
                'create the row array
                Dim numberElements As Integer = theProcessItems.Length
                theOutput = New [Object](sizeOfRowArray - 1) {}
                For j = 0 To theProcessItems.Length - 1
                    theOutput(j) = theProcessItems(j)
                Next

                'insert the hierarchy cells
                If theBPMNObject.isContainedInSubProcess Is Nothing Then
                    theOutput.SetValue(theIPCode, numberElements)
                    numberElements = numberElements + 1
                    theOutput.SetValue(theBPMNObject.name, numberElements)
                    numberElements = numberElements + 1
                Else
                    Dim theParentSubproc As BPMN.BPMNSubProcess = theBPMNObject.isContainedInSubProcess

                    'Put the subproc elements below and count up to build the hierarchy
                    Dim theHierarchyCollection As New ArrayList
                    Do While Not theParentSubproc Is Nothing
                        theHierarchyCollection.Add(theParentSubproc)
                        theParentSubproc = theParentSubproc.isContainedInSubProcess
                    Loop
                    theHierarchyCollection.Reverse()

                    For Each item As BPMN.BPMNSubProcess In theHierarchyCollection
                        theOutput.SetValue(item.IPCode, numberElements)
                        numberElements = numberElements + 1
                        theOutput.SetValue(item.name, numberElements)
                        numberElements = numberElements + 1
                    Next

                    theOutput.SetValue(theIPCode, numberElements)
                    numberElements = numberElements + 1
                    theOutput.SetValue(theBPMNObject.name, numberElements)
                    numberElements = numberElements + 1
                End If
                theOutput.SetValue(theID, (_maxHierarchyDepth * 2 + 2 + 2))

                'store the results
                Dim theRows As Microsoft.Office.Interop.Excel.Range = _worksheet.Rows()
                Dim tmpRange As Microsoft.Office.Interop.Excel.Range = theRows.Item(_currentRowNumber)
                storeArrayIntoRange(tmpRange, theOutput)
                generalExcelFunctions.NAR(theRows)
                generalExcelFunctions.NAR(tmpRange)
                theOutput = Nothing

                _currentRowNumber = _currentRowNumber + 1
            End If

            ' In single-process mode the progress maximum is the number of tasks, subprocesses,
            ' gateways and data objects plus the child subprocesses, so one tick is raised per
            ' drawn object and one per child subprocess below. In universe mode the tick is
            ' raised once per diagram below.
            If isUniverse = False Then
                If CancelButtonTest = True Then
                    Exit Sub
                End If
                RaiseEvent diagramParsed()
            End If
        Next

        ' In universe mode the single tick for this diagram is raised only after all its object
        ' rows are written, and not at all if cancel was seen.
        If isUniverse = True Then
            If CancelButtonTest = True Then
                Exit Sub
            End If
            RaiseEvent diagramParsed()
        End If

        ' Each child subprocess raises a tick before being passed on, which matches the count
        ' added to the single-process maximum; in universe mode these extra ticks also fall within
        ' the 7% headroom only as far as it reaches.
        For j As Integer = 0 To (process.subProcesses.count() - 1)
            If CancelButtonTest = True Then
                Exit Sub
            End If
            RaiseEvent diagramParsed()
            visitProcessWithoutSubProcess(process.subProcesses.item(j))
        Next j
    End Sub

    ''' <summary>
    ''' Empty body: this visitor writes nothing for a subprocess collection.
    ''' </summary>
    Public Overrides Sub visitSubProcesses(ByVal subProcesses As UniverseCollector.subProcessesClass)
    End Sub

    ''' <summary>
    ''' Empty body, so a child subprocess adds no rows; in visitProcessWithSubProcess it only
    ''' advances progress.
    ''' </summary>
    Public Overrides Sub visitProcessWithoutSubProcess(ByVal Process As UniverseCollector.processWithoutSubProcessClass)
    End Sub

End Class
