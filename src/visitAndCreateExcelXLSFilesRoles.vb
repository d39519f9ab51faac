' Exports the roles attached to BPMN tasks, subprocesses and gateways into a hidden Excel workbook
' with a single sheet named "Roles". There are two entry points: visitUniverse walks the value
' chain, filtered by process type and function name, and visitProcess handles one process. Both
' fill data rows from row 2 through visitProcessWithSubProcess, then write the header into row 1
' and pass the file name to quit_Excel. Row position, the worksheet and the hierarchy depth are
' kept in fields shared by all visit methods, and _maxHierarchyDepth must be set before any row is
' built because it fixes the column layout.
Imports UniverseCollector
Imports BPMN
Imports Microsoft.Office.Interop.Excel
Imports Excel_Interface.generalExcelFunctions
Imports System.Globalization
Imports System.Threading.Thread

Public Class visitAndCreateExcelXLSFilesRoles
    Inherits visitUniverse
    Implements IDisposable

    ''' <summary>
    ''' Target path; any existing file at this path is deleted before quit_Excel receives it.
    ''' </summary>
    Private _filename As String
    Private _worksheet As Worksheet
    Private _workbook As Workbook
    ''' <summary>
    ''' Next worksheet row to write. Data starts at 2 so that row 1 stays free for the header
    ''' written afterwards.
    ''' </summary>
    Private _currentRowNumber As Integer = 1
    ''' <summary>
    ''' An empty string means no filter. Otherwise it is compared with "Operations",
    ''' "Infrastructure" or "Collaborative" in visitValueChain.
    ''' </summary>
    Private _selectedProcessType As String
    Private _selectedFunctionName As String
    ''' <summary>
    ''' Number of hierarchy levels. The sheet has 2 * depth + 7 columns, which createHeader and
    ''' visitProcessWithSubProcess must both agree on.
    ''' </summary>
    Private _maxHierarchyDepth As Integer = 2

    ''' <summary>
    ''' In universe mode this is raised once per visited process diagram. In single-process mode it
    ''' is raised once per exported diagram element, matching the progress-bar maximum each entry
    ''' point announces.
    ''' </summary>
    Public Event diagramParsed()
    Public Event initiateProgressBar(ByVal maxValue As Integer)
    ''' <summary>
    ''' Selects how often diagramParsed is raised. visitUniverse sets it to True and visitProcess
    ''' sets it to False.
    ''' </summary>
    Private isUniverse As Boolean = True

    ''' <summary>
    ''' Passes the worksheet and workbook held in fields to NAR. The application and workbooks
    ''' objects are locals of the visit methods and are handed to quit_Excel there instead.
    ''' </summary>
    Sub Dispose() Implements IDisposable.Dispose
        NAR(_worksheet)
        NAR(_workbook)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Only stores its arguments. Excel is started later by visitUniverse or visitProcess.
    ''' </summary>
    Public Sub New(ByVal filename As String, ByVal processType As String, ByVal functionName As String)
        _filename = filename
        _selectedProcessType = processType
        _selectedFunctionName = functionName
    End Sub
    ''' <summary>
    ''' Exports every matching diagram of the universe into one sheet. The steps run in this order:
    ''' start Excel, write data rows, write the header and format the sheet, delete the old file,
    ''' then call quit_Excel with the file name.
    ''' </summary>
    Public Overrides Sub visitUniverse(ByVal universe As Universe)
        isUniverse = True
        ' The depth is taken from the universe as it stands, with no offset. visitProcess adds 2
        ' to the diagram depth instead.
        _maxHierarchyDepth = universe.getMaxHierarchyDepth
        Dim _application As Microsoft.Office.Interop.Excel.Application
        ' The thread culture is switched to en-US for the Excel calls and restored at the end
        ' of the method and on cancel.
        Dim ci As CultureInfo = CurrentThread.CurrentCulture
        CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture("en-US")

        Dim _workbooks As Workbooks
        ' Excel runs hidden, with alerts, screen updating and events switched off, so the export
        ' needs no user interaction.
        _application = New Microsoft.Office.Interop.Excel.Application
        _application.Application.IgnoreRemoteRequests = True
        _application.Visible = False
        _application.DisplayAlerts = False
        _application.UserControl = False
        _application.ScreenUpdating = False
        _application.EnableEvents = False
        _workbooks = _application.Workbooks
        ' The xlWBATWorksheet template creates a workbook containing exactly one worksheet, which
        ' becomes the active sheet used below.
        _workbook = _workbooks.Add(XlWBATemplate.xlWBATWorksheet)

        If _workbook IsNot Nothing Then
            _worksheet = CType(_workbook.ActiveSheet, Worksheet)
        End If

        If _worksheet IsNot Nothing Then
            ' Data rows are written first, starting below the reserved header row.
            _currentRowNumber = 2
            Dim totalIterationSteps As Integer
            ' The progress maximum is the number of diagrams in scope times 1.07, converted to
            ' Integer. For example, 100 diagrams give 107. If a function name is set, it decides
            ' the count even when a process type is also set.
            If _selectedProcessType = "" And _selectedFunctionName = "" Then
                totalIterationSteps = (universe.getAllDiagramsInUniverse.Count * 1.07)
            ElseIf _selectedFunctionName <> "" Then
                totalIterationSteps = (universe.valueChain.getFunctionFromName(_selectedFunctionName).getAllDiagramsInFunction.Count * 1.07)
            ElseIf _selectedProcessType <> "" Then
                totalIterationSteps = (universe.valueChain. _
                                        getFunctionsFromFunctionType(_selectedProcessType).getAllDiagramsInFunctions.Count * 1.07)
            End If


            RaiseEvent initiateProgressBar(totalIterationSteps)
            visitValueChain(universe.valueChain)

            ' On cancel, the four-argument quit_Excel overload is called without the file name.
            ' The culture is restored, and no header, sheet name or page setup is written.
            If CancelButtonTest = True Then
                quit_Excel(_application, _workbooks, _workbook, _worksheet)
                CurrentThread.CurrentCulture = ci
                Exit Sub
            End If

            ' The header goes into row 1. createHeader also formats every cell of the sheet, so
            ' this must follow the data.
            _currentRowNumber = 1
            createHeader()
            _worksheet.Name = "Roles"
            changePageSetup(_worksheet)
            Dim r As Microsoft.Office.Interop.Excel.Range = _worksheet.Rows
            r.AutoFit()
            NAR(r)

        End If
        ' A failed delete is ignored, and the call to quit_Excel still runs.
        If System.IO.File.Exists(_filename) Then
            Try
                System.IO.File.Delete(_filename)
            Catch ex As Exception

            End Try
        End If
        quit_Excel(_filename, _application, _workbooks, _workbook, _worksheet)
        CurrentThread.CurrentCulture = ci
    End Sub
    ''' <summary>
    ''' Single-process variant of visitUniverse. It follows the same Excel lifecycle, but events and
    ''' the progress bar count diagram elements instead of diagrams.
    ''' </summary>
    Public Sub visitProcess(ByVal process As processWithSubProcessClass)
        'going through all hierarchies in selected diagram
        isUniverse = False
        Dim _application As Microsoft.Office.Interop.Excel.Application
        Dim diagram As BPMNDiagram = process.diagram
        ' For example, a diagram depth of 1 gives _maxHierarchyDepth = 3, so the sheet gets 13
        ' columns.
        _maxHierarchyDepth = 2 + diagram.getMaxHierarchyDepth(0, Nothing)

        Dim ci As CultureInfo = CurrentThread.CurrentCulture
        CurrentThread.CurrentCulture = CultureInfo.CreateSpecificCulture("en-US")
        Dim _workbooks As Workbooks
        _application = New Microsoft.Office.Interop.Excel.Application
        _application.Application.IgnoreRemoteRequests = True
        _application.Visible = False
        _application.DisplayAlerts = False
        _application.UserControl = False
        _application.ScreenUpdating = False
        _application.EnableEvents = False
        _workbooks = _application.Workbooks
        _workbook = _workbooks.Add(XlWBATemplate.xlWBATWorksheet)

        If _workbook IsNot Nothing Then
            _worksheet = CType(_workbook.ActiveSheet, Worksheet)
        End If

        If _worksheet IsNot Nothing Then
            _currentRowNumber = 2
            ' The maximum equals the number of elements, and diagramParsed fires once per element
            ' because isUniverse is False.
            RaiseEvent initiateProgressBar(process.diagram.getAllTasksSubProcessAndGatewaysInDiagram.Count)
            visitProcessWithSubProcess(process)

            ' Same cancel path as in visitUniverse: Excel is closed without the file name and
            ' without a header.
            If CancelButtonTest = True Then
                quit_Excel(_application, _workbooks, _workbook, _worksheet)
                CurrentThread.CurrentCulture = ci
                Exit Sub
            End If

            _currentRowNumber = 1
            createHeader()
            _worksheet.Name = "Roles"
            changePageSetup(_worksheet)
            Dim r As Microsoft.Office.Interop.Excel.Range = _worksheet.Rows
            r.AutoFit()
            NAR(r)

        End If
        If System.IO.File.Exists(_filename) Then
            Try
                System.IO.File.Delete(_filename)
            Catch ex As Exception

            End Try
        End If
        quit_Excel(_filename, _application, _workbooks, _workbook, _worksheet)
        CurrentThread.CurrentCulture = ci
    End Sub

    ''' <summary>
    ''' Sets whole-sheet formatting (wrapped text, top alignment, Arial 8), writes the header row at
    ''' _currentRowNumber and sets column widths based on the header text.
    ''' </summary>
    Private Sub createHeader()
        Dim cell As Microsoft.Office.Interop.Excel.Range = _worksheet.Cells
        Dim font As Microsoft.Office.Interop.Excel.Font
        cell.WrapText = True
        cell.HorizontalAlignment = XlHAlign.xlHAlignGeneral
        cell.VerticalAlignment = XlVAlign.xlVAlignTop
        font = cell.Font
        font.Size = 8
        font.Name = "Arial"
        NAR(font)
        NAR(cell)
        'defining header array
        Dim headerArray As New ArrayList

        headerArray.Add("Process Group Abbreviation")
        headerArray.Add("Process Group Name")
        headerArray.Add("Process IP Code")
        headerArray.Add("Process Name")

        ' The loop adds depth - 2 pairs, and one more pair follows. With the four leading and five
        ' trailing columns this gives 2 * depth + 7 columns. For example, depth 3 gives 4 + 2 + 2
        ' + 5 = 13, the same as columnSize.
        For colcount As Integer = 3 To _maxHierarchyDepth
            headerArray.Add("Task/Subprocess IP Code")
            headerArray.Add("Task/Subprocess/Gateway Name")
        Next

        headerArray.Add("Task/Subprocess IP Code")
        headerArray.Add("Task/Subprocess/Gateway Name")

        headerArray.Add("Functional Group")
        headerArray.Add("Role")
        headerArray.Add("RACI Property")
        headerArray.Add("Swimlane")
        headerArray.Add("IP ID")
        ' The header list is converted to an object array so it can be written in a single
        ' Range.Value assignment across a one-row range.
        Dim headerArr() As Object = headerArray.ToArray
        'put headerArray into first row
        Dim range As Microsoft.Office.Interop.Excel.Range
        Dim rows As Microsoft.Office.Interop.Excel.Range = _worksheet.Rows
        cell = CType(rows(_currentRowNumber), Microsoft.Office.Interop.Excel.Range)
        range = cell.Resize(1, headerArray.Count)
        range.Value = headerArr
        font = range.Font
        font.Bold = True
        NAR(font)
        NAR(range)
        NAR(cell)
        NAR(rows)

        ' Column widths are derived from lower-cased header text. Column n of the sheet
        ' corresponds to header entry n - 1.
        For columnCounter As Integer = 0 To headerArray.Count - 1
            Dim _columnName As String = CStr(headerArray(columnCounter)).ToLower
            Dim _columnNumber As Integer = columnCounter + 1
            Dim _column As Microsoft.Office.Interop.Excel.Range = _worksheet.Columns
            cell = CType(_column.Item(_columnNumber), Microsoft.Office.Interop.Excel.Range)
            ' The order of these tests matters. "Task/Subprocess IP Code" is caught by "ip code"
            ' first, and "Process Group Name" falls through to "name" and gets 24.29.
            If _columnName.IndexOf("ip code") >= 0 Or _columnName.IndexOf("abbrev") >= 0 Then
                cell.ColumnWidth = 10
            ElseIf _columnName.IndexOf("name") >= 0 Then
                cell.ColumnWidth = 24.29
            ElseIf _columnName.IndexOf("description") >= 0 Then
                cell.ColumnWidth = 35
            ElseIf _columnName.IndexOf("ip id") >= 0 Then
                cell.ColumnWidth = 4.2
                cell.WrapText = False
            Else
                cell.ColumnWidth = 20.71
            End If
            NAR(cell)
            NAR(_column)
        Next
        ' This leaves the row counter pointing below the header.
        _currentRowNumber += 1
    End Sub
    ''' <summary>
    ''' Visits the three function groups in a fixed order: operational, infrastructure,
    ''' collaborative. A group is skipped when it is empty, when cancel is set, or when the process
    ''' type filter names another group.
    ''' </summary>
    Public Overrides Sub visitValueChain(ByVal valueChain As valueChainClass)
        If CancelButtonTest() = False And valueChain.operationalFunctions.count > 0 _
                    And (_selectedProcessType = "" Or _selectedProcessType = "Operations") Then
            visitFunctions(valueChain.operationalFunctions)
        End If
        If CancelButtonTest() = False And valueChain.infrastructureFunctions.count > 0 _
                    And (_selectedProcessType = "" Or _selectedProcessType = "Infrastructure") Then
            visitFunctions(valueChain.infrastructureFunctions)
        End If
        If CancelButtonTest() = False And valueChain.collaborativeFunctions.count > 0 _
                    And (_selectedProcessType = "" Or _selectedProcessType = "Collaborative") Then
            visitFunctions(valueChain.collaborativeFunctions)
        End If
    End Sub
    ''' <summary>
    ''' Visits only the function whose name equals _selectedFunctionName, or every function when the
    ''' name is empty. The loop stops after the first cancel.
    ''' </summary>
    Public Overrides Sub visitFunctions(ByVal functions As functionsClass)
        For counter As Integer = 0 To functions.count - 1
            Dim _function As functionClass = functions.item(counter)
            If _function.name = _selectedFunctionName Or _selectedFunctionName = "" Then
                visitFunction(_function)
            End If
            If CancelButtonTest() = True Then Exit For
        Next
    End Sub
    Public Overrides Sub visitProcesses(ByVal processes As processesClass)
        For counter As Integer = 0 To processes.count - 1
            Dim _process As processWithSubProcessClass = processes.item(counter)
            visitProcessWithSubProcess(_process)
            If CancelButtonTest() = True Then Exit For
        Next
    End Sub
    Public Overrides Sub visitFunction(ByVal functionItem As functionClass)
        visitProcesses(functionItem.processes)
    End Sub

    ''' <summary>
    ''' Writes the rows for one process diagram. Each task, subprocess or gateway yields one row per
    ''' role that has a non-empty RACI string in each of its functional groups, or a single row when
    ''' nothing is written for that group. Elements without functional groups yield one row with
    ''' empty role columns.
    ''' </summary>
    Public Overrides Sub visitProcessWithSubProcess(ByVal process As processWithSubProcessClass)
        Dim diagram As BPMNDiagram = process.diagram
        Dim parentFunction As functionClass = process.parentFunction

        ' The first four columns of every row for this diagram: the function's abbreviation and
        ' name, then the diagram's IP code and name.
        Dim info() As Object = {parentFunction.abbreviation, _
                                parentFunction.name, _
                                diagram.IPCode, _
                                diagram.name _
                                }

        Dim bpmnGraphicalObjects As bpmn.Collections.BPMNGraphicalObjects = diagram.getAllTasksSubProcessAndGatewaysInDiagram
        'défining column size of future table in spreadsheet
        Dim columnSize As Integer = (_maxHierarchyDepth * 2) + 2 + 5

        ' Rows follow the collection's sort order, not the diagram's drawing order.
        bpmnGraphicalObjects.sort()
        For Each bgo As BPMNGraphicalObject In bpmnGraphicalObjects
            Dim _gateway As BPMNGateway
            Dim _task As BPMNTask
            Dim _subProcess As BPMNSubProcess
            Dim _diagram As BPMNDiagram = bgo.BPMNDiagram
            Dim roles As bpmn.additionalInfo.functionalGroupCollectionClass
            Dim myIPCode, gatewayID As String
            ' Gateways get the literal "Gateway" in the IP code column and their id in the last
            ' column. For tasks and subprocesses that last column stays "".
            If bgo.isTask Then
                _task = bgo
                roles = _task.roles
                myIPCode = _task.IPCode
                gatewayID = ""
            ElseIf bgo.isSubProcess Then
                _subProcess = bgo
                roles = _subProcess.roles
                myIPCode = _subProcess.IPCode
                gatewayID = ""
            ElseIf bgo.isGateway Then
                _gateway = bgo
                roles = _gateway.roles
                myIPCode = "Gateway"
                gatewayID = bgo.id
            End If
            ' The swimlane is computed once per element and repeated on each of its rows.
            Dim swimlaneName As String = retrieveSwimlaneName(bgo)

            If roles.count > 0 Then
                For roleCounter As Integer = 0 To roles.count - 1
                    Dim functionalGroup As bpmn.additionalInfo.functionalGroupItemClass = roles.retrieve(roleCounter)
                    ' Write cursor for the pair columns, starting at index 4 right after the info
                    ' columns.
                    Dim columnCounterCopy As Integer = info.Length
                    Dim columnArray(columnSize - 1) As Object
                    ' put info into cell array
                    For columnCounter As Integer = 0 To info.Length - 1
                        columnArray(columnCounter) = info(columnCounter)
                    Next

                    ' For a top-level element, its own pair goes into indices 4 and 5, and the
                    ' remaining pair columns up to 2d+1 stay empty.
                    If bgo.isContainedInSubProcess Is Nothing Then
                        columnArray.SetValue(myIPCode, columnCounterCopy)
                        columnCounterCopy += 1
                        columnArray.SetValue(bgo.name, columnCounterCopy)
                        columnCounterCopy += 1
                    Else
                        ' For a nested element, the chain of containing subprocesses comes first,
                        ' outermost first, followed by the element's own pair. For example, with d
                        ' = 3, task T inside top-level subprocess S gives S at indices 4 and 5 and
                        ' T at 6 and 7. The chain plus the element fills at most d - 1 pairs
                        ' before index 2d+2.
                        Dim currentSubProcess As BPMNSubProcess = bgo.isContainedInSubProcess
                        Dim subprocessList As New ArrayList
                        'run through all embedded subProcesses and create an array - List - such that the first element in the
                        'array holds the outermost process
                        Do While Not currentSubProcess Is Nothing
                            subprocessList.Add(currentSubProcess)
                            currentSubProcess = currentSubProcess.isContainedInSubProcess
                        Loop
                        'reversing list in order to have outermost process as the first item in list
                        subprocessList.Reverse()

                        'run through list containing subprocesses
                        For Each subproc As BPMNSubProcess In subprocessList
                            columnArray.SetValue(subproc.IPCode, columnCounterCopy)
                            columnCounterCopy += 1
                            columnArray.SetValue(subproc.name, columnCounterCopy)
                            columnCounterCopy += 1
                        Next
                        columnArray.SetValue(myIPCode, columnCounterCopy)
                        columnCounterCopy += 1
                        columnArray.SetValue(bgo.name, columnCounterCopy)
                        columnCounterCopy += 1
                    End If
                    ' The functional group column is filled only if the group's name is found in
                    ' the diagram's allRoles. If it is not found, the column is blank and no role
                    ' rows are written below.
                    Dim functionGroupItem As bpmn.additionalInfo.functionalGroupItemClass = _diagram.allRoles.getFunctionalGroupItem(functionalGroup.functionalGroup, "")
                    If Not functionGroupItem Is Nothing Then
                        columnArray.SetValue(functionalGroup.functionalGroup, _maxHierarchyDepth * 2 + 2 + 0)
                    Else
                        columnArray.SetValue("", _maxHierarchyDepth * 2 + 2 + 0)
                    End If
                    ' Swimlane and gateway id are counted from the array end, which places them at
                    ' indices 2d+5 and 2d+6.
                    columnArray.SetValue(swimlaneName, columnArray.Length - 2)
                    columnArray.SetValue(gatewayID, columnArray.Length - 1)
                    ' A group in which no role has any RACI flag set still produces one row, with
                    ' the role and RACI columns left empty.
                    If countRoles(functionalGroup) = 0 Then
                        Dim rows As Microsoft.Office.Interop.Excel.Range = _worksheet.Rows
                        Dim cell As Microsoft.Office.Interop.Excel.Range = CType(rows(_currentRowNumber), Microsoft.Office.Interop.Excel.Range)
                        storeArrayIntoRange(cell, columnArray)
                        NAR(cell)
                        NAR(rows)
                        _currentRowNumber += 1
                    Else
                        Dim hasRolesBeenWrittenIntoSpreadSheet As Boolean = False
                        ' Each role with a non-empty RACI string gets its own row. The rows share
                        ' all other columns and differ only at indices 2d+3 and 2d+4.
                        For roleIndex As Integer = 0 To functionalGroup.allRolesInList.Count - 1
                            Dim role As bpmn.additionalInfo.functionalGroupItemClass.roleItemClass = CType(functionalGroup.allRolesInList(roleIndex), bpmn.additionalInfo.functionalGroupItemClass.roleItemClass)
                            If Not functionGroupItem Is Nothing Then
                                Dim raciString As String = createRACIString(role)
                                If raciString <> "" Then
                                    columnArray.SetValue(role.roleName, _maxHierarchyDepth * 2 + 2 + 1)
                                    columnArray.SetValue(raciString, _maxHierarchyDepth * 2 + 2 + 2)

                                    'write into spreadsheet!!!!!
                                    Dim rows As Microsoft.Office.Interop.Excel.Range = _worksheet.Rows
                                    Dim cell As Microsoft.Office.Interop.Excel.Range = CType(rows(_currentRowNumber), Microsoft.Office.Interop.Excel.Range)
                                    storeArrayIntoRange(cell, columnArray)
                                    NAR(cell)
                                    NAR(rows)
                                    _currentRowNumber += 1
                                    hasRolesBeenWrittenIntoSpreadSheet = True
                                End If
                                ' The role and RACI cells are cleared after each role, so a
                                ' following role without flags cannot carry over the previous
                                ' values.
                                columnArray.SetValue("", _maxHierarchyDepth * 2 + 2 + 1)
                                columnArray.SetValue("", _maxHierarchyDepth * 2 + 2 + 2)
                            End If
                        Next
                        ' If no role row was written, for example because the group was not found
                        ' in allRoles, one row is written for the group so the element still
                        ' appears.
                        If hasRolesBeenWrittenIntoSpreadSheet = False Then
                            Dim rows As Microsoft.Office.Interop.Excel.Range = _worksheet.Rows
                            Dim cell As Microsoft.Office.Interop.Excel.Range = CType(rows(_currentRowNumber), Microsoft.Office.Interop.Excel.Range)
                            storeArrayIntoRange(cell, columnArray)
                            NAR(cell)
                            NAR(rows)
                            _currentRowNumber += 1
                        End If
                    End If

                    columnArray = Nothing
                Next
            Else
                ' Elements without any functional groups are written once, with the same pair
                ' layout but with the functional group, role and RACI columns empty.
                Dim columnCounterCopy As Integer = info.Length
                Dim columnArray(columnSize - 1) As Object
                ' put info into cell array
                For columnCounter As Integer = 0 To info.Length - 1
                    columnArray(columnCounter) = info(columnCounter)
                Next

                If bgo.isContainedInSubProcess Is Nothing Then
                    columnArray.SetValue(myIPCode, columnCounterCopy)
                    columnCounterCopy += 1
                    columnArray.SetValue(bgo.name, columnCounterCopy)
                    columnCounterCopy += 1
                Else
                    Dim currentSubProcess As BPMNSubProcess = bgo.isContainedInSubProcess
                    Dim subprocessList As New ArrayList
                    'run through all embedded subProcesses and create an array - List - such that the first element in the
                    'array holds the outermost process
                    Do While Not currentSubProcess Is Nothing
                        subprocessList.Add(currentSubProcess)
                        currentSubProcess = currentSubProcess.isContainedInSubProcess
                    Loop
                    'reversing list in order to have outermost process as the first item in list
                    subprocessList.Reverse()

                    'run through list containing subprocesses
                    For Each subproc As BPMNSubProcess In subprocessList
                        columnArray.SetValue(subproc.IPCode, columnCounterCopy)
                        columnCounterCopy += 1
                        columnArray.SetValue(subproc.name, columnCounterCopy)
                        columnCounterCopy += 1
                    Next
                    columnArray.SetValue(myIPCode, columnCounterCopy)
                    columnCounterCopy += 1
                    columnArray.SetValue(bgo.name, columnCounterCopy)
                    columnCounterCopy += 1
                End If
                columnArray.SetValue(swimlaneName, columnArray.Length - 2)
                columnArray.SetValue(gatewayID, columnArray.Length - 1)
                Dim rows As Microsoft.Office.Interop.Excel.Range = _worksheet.Rows
                Dim cell As Microsoft.Office.Interop.Excel.Range = CType(rows(_currentRowNumber), Microsoft.Office.Interop.Excel.Range)
                storeArrayIntoRange(cell, columnArray)
                NAR(cell)
                NAR(rows)
                columnArray = Nothing
                _currentRowNumber += 1
            End If
            ' Single-process mode reports progress after each element and stops the element loop
            ' on cancel.
            If isUniverse = False Then
                If CancelButtonTest() = True Then Exit Sub
                RaiseEvent diagramParsed()
            End If
        Next
        ' Universe mode reports one diagramParsed after all elements of the diagram.
        If isUniverse = True Then
            If CancelButtonTest() = True Then Exit Sub
            RaiseEvent diagramParsed()
        End If
        ' Each entry of subProcesses is passed to visitProcessWithoutSubProcess, stopping early on
        ' cancel.
        For counter As Integer = 0 To process.subProcesses.count - 1
            If CancelButtonTest() = True Then Exit Sub
            visitProcessWithoutSubProcess(process.subProcesses.item(counter))
        Next
    End Sub
    Public Overrides Sub visitSubProcesses(ByVal subProcesses As subProcessesClass)
    End Sub
    Public Overrides Sub visitProcessWithoutSubProcess(ByVal Process As processWithoutSubProcessClass)
    End Sub

    ''' <summary>
    ''' Returns the name of the first lane whose bounding rectangle contains the element's middle
    ''' point, or "" if there is none. Lanes come from the pool of the containing subprocess, or
    ''' otherwise from the first pool of the element's diagram.
    ''' </summary>
    Private Function retrieveSwimlaneName(ByVal go As BPMNGraphicalObject) As String
        Dim swimlaneName As String = ""
        Dim lanes As bpmn.Collections.BPMNLanes
        If Not go.isContainedInSubProcess Is Nothing Then
            Dim containingSubProcess As BPMNSubProcess = go.isContainedInSubProcess
            lanes = containingSubProcess.pool.laneCollection
        Else
            Dim diagram As BPMNDiagram = go.BPMNDiagram
            lanes = diagram.poolCollection.first.laneCollection
        End If
        If Not lanes Is Nothing Then
            Dim laneEnum As bpmn.Collections.IBPMNLaneEnumerator = lanes.GetEnumerator
            Dim currentLane As BPMNLane
            'checking which lane the current task is in
            Do While laneEnum.MoveNext
                currentLane = laneEnum.Current
                ' Each lane rectangle is built from its upper-left bounding-box point and its
                ' size. GraphicsPath.IsVisible then tests the middle point against it, and the
                ' Using block disposes the path on every iteration, including the early exit.
                Using laneGraphicsPath As New System.Drawing.Drawing2D.GraphicsPath
                    laneGraphicsPath.AddRectangle(New System.Drawing.Rectangle(currentLane.getLeftUpperPointBB.X, _
                                                                currentLane.getLeftUpperPointBB.Y, _
                                                                currentLane.size.Width, currentLane.size.Height))
                    If laneGraphicsPath.IsVisible(go.middlePoint.X, go.middlePoint.Y) Then
                        swimlaneName = currentLane.name
                        Exit Do
                    End If
                End Using
            Loop
        End If
        Return swimlaneName
    End Function
    ''' <summary>
    ''' Joins the set RACI flags with single spaces in the fixed order Responsible, Accountable,
    ''' Consulting, Information. For example, responsible plus consulting gives "Responsible
    ''' Consulting". With no flags set, the result is empty.
    ''' </summary>
    Private Function createRACIString(ByVal roleItem As bpmn.additionalInfo.functionalGroupItemClass.roleItemClass) As String
        Dim raciString As String
        If roleItem.responsible = True Then
            raciString += "Responsible"
        End If
        If roleItem.accountable = True Then
            If raciString <> "" Then raciString += " "
            raciString += "Accountable"
        End If
        If roleItem.consulting = True Then
            If raciString <> "" Then raciString += " "
            raciString += "Consulting"
        End If
        If roleItem.information = True Then
            If raciString <> "" Then raciString += " "
            raciString += "Information"
        End If
        Return raciString
    End Function

    ''' <summary>
    ''' Counts roles that have at least one of the four RACI flags set. A result of 0 makes
    ''' visitProcessWithSubProcess write a single row without role columns.
    ''' </summary>
    Private Function countRoles(ByVal funcGroup As bpmn.additionalInfo.functionalGroupItemClass) As Integer
        Dim _counter As Integer = 0
        For counter As Integer = 0 To funcGroup.allRolesInList.Count - 1
            Dim roleItem As bpmn.additionalInfo.functionalGroupItemClass.roleItemClass = funcGroup.allRolesInList.Item(counter)
            If roleItem.responsible = True Or roleItem.accountable = True Or roleItem.consulting = True _
                    Or roleItem.information = True Then
                _counter += 1
            End If
        Next
        Return _counter
    End Function

End Class
