' Builds an Excel worksheet named "Process Links" with one row for each intermediate event whose
' trigger is "Link". The events come either from every selected process of a universe
' (visitUniverse) or from a single process (visitProcess). Both entry points start a hidden Excel
' instance under the en-US culture and let the visitor walk write data rows from row 2 down,
' through the shared _currentRowNumber. Only then do they go back to row 1 for the header, whose
' width depends on _maxHierarchyDepth. Each row holds the process code and name, one code/name
' pair per enclosing subprocess, the direction, the link's code, name and description, and a
' Yes/No telling whether the link target holds an event pointing back. The isUniverse flag chooses
' how depth and progress are handled and which reciprocity search runs, with _universe or _diagram
' supplying the lookups for that search.
Imports Microsoft.Office.Interop
Imports UniverseCollector
Imports BPMN

''' <summary>
''' Uses the visitUniverse walk but overrides the value chain, function and process steps so that
''' the walk ends in the row writers further down. The two events at the end let a caller drive a
''' progress bar: initiateProgressBar is raised once with the expected count, and diagramParsed once
''' per finished step.
''' </summary>
Public Class visitAndCreateExcelXLSFilesProcessLinks

    Inherits visitUniverse

    Implements IDisposable

    ''' <summary>
    ''' Releases only this object's COM references to the sheet and workbook through NAR. It does
    ''' not close the Excel instance; only the entry points do that, through quit_Excel. It reads
    ''' only _worksheet and _workbook, so it has nothing to release before an entry point has run.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        generalExcelFunctions.NAR(_worksheet)
        generalExcelFunctions.NAR(_workbook)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Target path of the saved workbook. Any file already at this path is deleted just before the
    ''' workbook and this name are handed to quit_Excel.
    ''' </summary>
    Private _filename As String
    ''' <summary>
    ''' _worksheet and _workbook are set by whichever entry point runs, and they are read by
    ''' createHeader and by every row writer. Both stay Nothing if Workbooks.Add returns nothing,
    ''' and then no rows or header are written at all.
    ''' </summary>
    Private _worksheet As Excel.Worksheet
    Private _workbook As Excel.Workbook
    ''' <summary>
    ''' Next worksheet row to fill. Entry points set it to 2 before the walk so data lands under the
    ''' header, then to 1 for createHeader, which leaves it one past the header. Each written row
    ''' adds one, including a row written from a Catch block.
    ''' </summary>
    Private _currentRowNumber As Integer = 1
    ''' <summary>
    ''' Empty means all three function groups. Otherwise visitValueChain compares it with the
    ''' literals "Operations", "Infrastructure" and "Collaborative", so any other value selects no
    ''' group and no rows are written.
    ''' </summary>
    Private _selectedProcessType As String
    ''' <summary>
    ''' Empty means every function. Otherwise only a function whose name equals it exactly is
    ''' visited, and visitUniverse sizes the progress bar from that function's diagrams alone.
    ''' </summary>
    Private _selectedFunctionName As String
    ''' <summary>
    ''' createHeader adds one subprocess code/name pair for each level from 3 up to this value, and
    ''' the row writers derive their array length and link column positions from it. The initial 2
    ''' gives no subprocess columns: seven header columns in all.
    ''' </summary>
    Private _maxHierarchyDepth As Integer = 2

    ''' <summary>
    ''' Stores the output path and the two filters. Nothing is read, opened or counted until one of
    ''' the entry points runs.
    ''' </summary>
    Public Sub New(ByVal filename As String, ByVal processType As String, ByVal functionName As String)

        _filename = filename
        _selectedProcessType = processType
        _selectedFunctionName = functionName

    End Sub

    ''' <summary>
    ''' _universe is set only by visitUniverse and read only by the universe-mode reciprocity
    ''' searches. _diagram is replaced for each process diagram in visitProcessWithSubProcess and
    ''' feeds the process-mode searches.
    ''' </summary>
    Private _universe As Universe
    Private _diagram As BPMNDiagram
    ''' <summary>
    ''' Shadows hides any inherited member of this name, so the code in this class reads its own
    ''' flag. True means universe mode. The flag decides where diagramParsed is raised, whether the
    ''' depth is taken per diagram, and which reciprocity search fills the last column.
    ''' </summary>
    Private Shadows isUniverse As Boolean = True
    ''' <summary>
    ''' Universe-mode entry point. It reads the universe-wide depth before any row is built, so
    ''' every row and the header share one column layout. It then opens Excel, walks the value
    ''' chain, and writes the file unless a cancel was seen.
    ''' </summary>
    Public Overrides Sub visitUniverse(ByVal universe As Universe)
        Me.isUniverse = True

        _maxHierarchyDepth = universe.getMaxHierarchyDepth
        _universe = universe

        Dim xlapp As Excel.Application

        ' The caller's culture is saved so it can be put back on both the cancel exit and the
        ' normal exit. All Excel calls in between run under en-US.
        Dim originalCultureInfo_ As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")


        ' A new Excel instance is started for each run. IgnoreRemoteRequests and the settings
        ' below keep it hidden and stop it from answering other programs' requests, showing
        ' prompts, redrawing, or running workbook events while rows are written.
        xlapp = New Excel.Application
        xlapp.Application.IgnoreRemoteRequests = True

        xlapp.Visible = False
        xlapp.DisplayAlerts = False
        xlapp.UserControl = False
        xlapp.ScreenUpdating = False
        xlapp.EnableEvents = False

        Dim workbooks As Excel.Workbooks
        workbooks = xlapp.Workbooks
        ' XlWBATWorksheet creates a workbook holding a single worksheet, and that sheet is the
        ' active sheet read next.
        _workbook = workbooks.Add(Excel.XlWBATemplate.xlWBATWorksheet)

        If Not _workbook Is Nothing Then
            _worksheet = _workbook.ActiveSheet
        End If

        If Not _worksheet Is Nothing Then

            _currentRowNumber = 2

            Dim amountOfRowsForProgress As Integer
            ' The progress maximum is the number of diagrams in the selection times 1.07, rounded
            ' to Integer on assignment: 100 diagrams give 107 and 10 give 11. The function name
            ' takes precedence over the process type, so if both are set only that function's
            ' diagrams are counted. In universe mode diagramParsed is raised once per process
            ' diagram.
            If _selectedProcessType = "" And _selectedFunctionName = "" Then
                amountOfRowsForProgress = universe.getAllDiagramsInUniverse.Count * 1.07
            ElseIf _selectedFunctionName <> "" Then
                amountOfRowsForProgress = universe.valueChain.getFunctionFromName(_selectedFunctionName).getAllDiagramsInFunction.Count * 1.07
            ElseIf _selectedProcessType <> "" Then
                amountOfRowsForProgress = universe.valueChain.getFunctionsFromFunctionType(_selectedProcessType).getAllDiagramsInFunctions.Count * 1.07
            End If
            RaiseEvent initiateProgressBar(amountOfRowsForProgress)

            ' The walk fills rows from row 2 downward. Only a cancel seen during the walk is
            ' checked here.
            Me.visitValueChain(universe.valueChain)
            If generalExcelFunctions.CancelButtonTest = True Then
                generalExcelFunctions.quit_Excel(xlapp, workbooks, _workbook, _worksheet)
                ' A cancel returns here, so the file delete at the end never runs. quit_Excel
                ' gets no file name on this path, and the caller's culture is put back.
                System.Threading.Thread.CurrentThread.CurrentCulture = originalCultureInfo_
                Exit Sub
            End If

            ' The header is written last, in row 1, after all data rows exist. createHeader reads
            ' _maxHierarchyDepth at that moment to decide how many subprocess pairs to show.
            _currentRowNumber = 1
            createHeader()

            ' Renames the single sheet only on the completed path; the cancel path above never
            ' reaches this line.
            _worksheet.Name = "Process Links"

            generalExcelFunctions.changePageSetup(_worksheet)

            ' AutoFit on all rows lets the wrapped text set in createHeader grow row heights. The
            ' Range is released straight away, like every other COM object in this class.
            Dim rows As Excel.Range = _worksheet.Rows
            rows.AutoFit()
            generalExcelFunctions.NAR(rows)

        End If

        ' Any earlier file at the path is removed before quit_Excel receives the name. This step
        ' also runs when _worksheet was Nothing and nothing was written.
        If System.IO.File.Exists(_filename) = True Then
            Try
                System.IO.File.Delete(_filename)
            Catch ex As Exception
                'eat the exception since the library was likly made, just not saved, but also ignored
            End Try
        End If

        ' Only on this path does quit_Excel receive _filename; the cancel path uses the overload
        ' without it.
        generalExcelFunctions.quit_Excel(_filename, xlapp, workbooks, _workbook, _worksheet)

        System.Threading.Thread.CurrentThread.CurrentCulture = originalCultureInfo_

    End Sub

    ''' <summary>
    ''' Process-mode entry point. It uses the same Excel setup, header step and file handling as
    ''' visitUniverse, but walks one process, ignores both filters and does not set _universe. The
    ''' row writers therefore take their reciprocity answer from _diagram.
    ''' </summary>
    Public Sub visitProcess(ByVal process As processWithSubProcessClass)

        Me.isUniverse = False

        Dim xlapp As Excel.Application

        Dim originalCultureInfo_ As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")


        xlapp = New Excel.Application
        xlapp.Application.IgnoreRemoteRequests = True

        xlapp.Visible = False
        xlapp.DisplayAlerts = False
        xlapp.UserControl = False
        xlapp.ScreenUpdating = False
        xlapp.EnableEvents = False

        Dim workbooks As Excel.Workbooks
        workbooks = xlapp.Workbooks
        _workbook = workbooks.Add(Excel.XlWBATemplate.xlWBATWorksheet)

        If Not _workbook Is Nothing Then
            _worksheet = _workbook.ActiveSheet
        End If

        If Not _worksheet Is Nothing Then

            _currentRowNumber = 2

            ' Here the progress maximum is the diagram's intermediate event count, while
            ' diagramParsed is raised once per written Link row. The bar reaches its maximum only
            ' when every intermediate event is a Link: 5 events of which 3 are links give 3 steps
            ' out of 5.
            RaiseEvent initiateProgressBar(process.diagram.getAllIntermediateEventsInDiagram.Count)

            ' Goes straight to the single process, skipping the value chain and the function and
            ' process type filters.
            Me.visitProcessWithSubProcess(process)
            If generalExcelFunctions.CancelButtonTest = True Then
                generalExcelFunctions.quit_Excel(xlapp, workbooks, _workbook, _worksheet)
                ' Same as the universe path: on cancel quit_Excel gets no file name and the
                ' caller's culture is put back.
                System.Threading.Thread.CurrentThread.CurrentCulture = originalCultureInfo_
                Exit Sub
            End If

            ' As in visitUniverse, the header follows the walk. Here the order matters, because
            ' visitProcessWithSubProcess has just set _maxHierarchyDepth from this diagram and the
            ' header must match the rows written with it.
            _currentRowNumber = 1
            createHeader()

            _worksheet.Name = "Process Links"

            generalExcelFunctions.changePageSetup(_worksheet)

            Dim rows As Excel.Range = _worksheet.Rows
            rows.AutoFit()
            generalExcelFunctions.NAR(rows)

        End If

        ' Same removal of an existing file as in visitUniverse; a failed delete is ignored and the
        ' save step still runs.
        If System.IO.File.Exists(_filename) = True Then
            Try
                System.IO.File.Delete(_filename)
            Catch ex As Exception
                'eat the exception since the library was likly made, just not saved, but also ignored
            End Try
        End If

        generalExcelFunctions.quit_Excel(_filename, xlapp, workbooks, _workbook, _worksheet)

        System.Threading.Thread.CurrentThread.CurrentCulture = originalCultureInfo_

    End Sub

    ''' <summary>
    ''' Formats the whole sheet as wrapped, top-left aligned Arial 8, then writes the bold header at
    ''' _currentRowNumber. Its column count, 2 * _maxHierarchyDepth + 3, matches the indexes the row
    ''' writers fill. Depth 2 gives 7 columns, from Process IP Code to Link Reciprocated. Depth 4
    ''' puts two Subprocess IP Code/Name pairs between Process Name and Input/Output, giving 11
    ''' columns.
    ''' </summary>
    Private Sub createHeader()

        Dim cells As Excel.Range = _worksheet.Cells
        cells.WrapText = True

        cells.HorizontalAlignment = Excel.XlHAlign.xlHAlignLeft
        cells.VerticalAlignment = Excel.XlVAlign.xlVAlignTop

        Dim font As Excel.Font = cells.Font
        font.Size = 8
        font.Name = "Arial"
        generalExcelFunctions.NAR(font)
        generalExcelFunctions.NAR(cells)

        ' Each level from 3 to _maxHierarchyDepth adds one code/name pair. For a depth below 3 the
        ' loop adds none.
        Dim headersCreated As New ArrayList
        headersCreated.Add("Process IP Code")
        headersCreated.Add("Process Name")
        For hierarchyDepth As Integer = 3 To _maxHierarchyDepth
            headersCreated.Add("Subprocess IP Code")
            headersCreated.Add("Subprocess Name")
        Next

        ' These five headers follow the pairs in the same order in which the row writers fill
        ' indexes intEventNeededLastPosition - 5 to intEventNeededLastPosition - 1.
        headersCreated.Add("Input/Output")

        headersCreated.Add("Link IP Code")

        headersCreated.Add("Link Name")
        headersCreated.Add("Description") 'add the description
        headersCreated.Add("Link Reciprocated")

        ' The list becomes one array, written in a single assignment to a one-row range as wide as
        ' the list, starting at column A of the current row.
        Dim headerArr As Object() = headersCreated.ToArray

        Dim rows As Excel.Range = _worksheet.Rows()
        cells = rows(_currentRowNumber)
        Dim range As Excel.Range = cells.Resize(1, headersCreated.Count)
        range.Value = headerArr
        font = range.Font
        font.Bold = True
        generalExcelFunctions.NAR(font)
        generalExcelFunctions.NAR(range)

        generalExcelFunctions.NAR(cells)
        generalExcelFunctions.NAR(rows)

        Dim columnNumber As Integer
        Dim header As String
        ' Widths are chosen by matching the lower-cased header text in this order. Any header with
        ' "ip code" is 10 wide, then any with "name" is 24.29, "description" is 35, and the rest,
        ' Input/Output and Link Reciprocated, are 20.71. Renaming a header can therefore change
        ' its width.
        For count As Integer = 0 To headersCreated.Count - 1
            header = CType(headersCreated(count), String).ToLower
            columnNumber = count + 1
            Dim columns As Excel.Range = _worksheet.Columns
            cells = columns(columnNumber)
            If header.IndexOf("ip code") >= 0 Or header.IndexOf("abbrev") >= 0 Then
                cells.ColumnWidth = 10
            ElseIf header.IndexOf("name") >= 0 Then
                cells.ColumnWidth = 24.29
            ElseIf header.IndexOf("description") >= 0 Then
                cells.ColumnWidth = 35
            Else
                cells.ColumnWidth = 20.71
            End If
            generalExcelFunctions.NAR(cells)
            generalExcelFunctions.NAR(columns)
        Next
        ' Leaves the row counter on the line below the header.
        _currentRowNumber += 1

    End Sub

    ''' <summary>
    ''' Visits the three function groups in a fixed order: operational, infrastructure,
    ''' collaborative. Each group needs no pending cancel, at least one function, and a process type
    ''' that is empty or equal to that group's literal. With the VB And operator every part is
    ''' evaluated, so count() is still read after a cancel.
    ''' </summary>
    Public Overrides Sub visitValueChain(ByVal valueChain As valueChainClass)

        If generalExcelFunctions.CancelButtonTest = False And valueChain.operationalFunctions.count() > 0 And (_selectedProcessType = "" Or _selectedProcessType = "Operations") Then
            visitFunctions(valueChain.operationalFunctions)
        End If

        If generalExcelFunctions.CancelButtonTest = False And valueChain.infrastructureFunctions.count() > 0 And (_selectedProcessType = "" Or _selectedProcessType = "Infrastructure") Then
            visitFunctions(valueChain.infrastructureFunctions)
        End If

        If generalExcelFunctions.CancelButtonTest = False And valueChain.collaborativeFunctions.count() > 0 And (_selectedProcessType = "" Or _selectedProcessType = "Collaborative") Then
            visitFunctions(valueChain.collaborativeFunctions)
        End If

    End Sub

    ''' <summary>
    ''' Visits every function whose name equals the selected one, or every function when none is
    ''' selected. A cancel is checked after each function, matched or not, and stops the loop.
    ''' </summary>
    Public Overrides Sub visitFunctions(ByVal functions As functionsClass)

        Dim functionItem As functionClass

        For loopIndex As Integer = 0 To functions.count - 1

            functionItem = functions.item(loopIndex)

            If functionItem.name = _selectedFunctionName Or _selectedFunctionName = "" Then
                visitFunction(functionItem)
            End If

            If generalExcelFunctions.CancelButtonTest = True Then Exit For

        Next

    End Sub

    ''' <summary>
    ''' Each process goes to visitProcessWithSubProcess in index order. The loop stops after the
    ''' process during which a cancel was seen.
    ''' </summary>
    Public Overrides Sub visitProcesses(ByVal processes As processesClass)

        Dim Process As processWithSubProcessClass

        For loopIndex As Integer = 0 To processes.count - 1

            Process = processes.Item(loopIndex)

            visitProcessWithSubProcess(Process)

            If generalExcelFunctions.CancelButtonTest = True Then Exit For

        Next

    End Sub

    ''' <summary>
    ''' Only the function's processes are visited; the function itself adds no row.
    ''' </summary>
    Public Overrides Sub visitFunction(ByVal functionItem As functionClass)

        visitProcesses(functionItem.processes())

    End Sub

    ''' <summary>
    ''' Writes the rows for one process diagram. The diagram's code and name become the first two
    ''' cells of every row, and addRowsForSubProcess does the rest. In universe mode, one
    ''' diagramParsed follows unless a cancel was seen.
    ''' </summary>
    Public Overrides Sub visitProcessWithSubProcess(ByVal Process As processWithSubProcessClass)

        Dim bpmndiag As BPMNDiagram

        bpmndiag = Process.diagram

        ' mainObj fixes indexes 0 and 1 of every row for this diagram, including the rows later
        ' written for its subprocesses.
        Dim mainObj(1) As Object

        mainObj(0) = bpmndiag.IPCode
        mainObj(1) = bpmndiag.name

        Dim intermediateEvents As bpmn.Collections.BPMNIntermediateEvents
        intermediateEvents = bpmndiag.getAllIntermediateEventsInDiagram

        Dim numberOfColumns As Integer = 6

        Dim linkContainsError As Boolean = False

        ' In process mode the depth comes from the diagram being visited, counted like the
        ' universe's (2 + nesting). In universe mode it keeps the universe-wide value from
        ' visitUniverse, so all rows share one layout.
        If isUniverse = False Then _maxHierarchyDepth = 2 + bpmndiag.getMaxHierarchyDepth

        ' _diagram must be set before addRowsForSubProcess runs, because its process-mode search
        ' reads it.
        _diagram = Process.diagram

        ' Rows are written in the order of the intermediate events taken from this sorted
        ' collection and sorted again on their own.
        Dim graphicalObjects As bpmn.Collections.BPMNGraphicalObjects = bpmndiag.getAllGraphicalObjectsInDiagram
        graphicalObjects.sort()
        addRowsForSubProcess(mainObj, graphicalObjects)

        ' In universe mode progress moves once per process diagram, after all of its rows
        ' including the subprocess rows. In process mode the row writers raise the steps per row
        ' instead.
        If Me.isUniverse = True Then
            If generalExcelFunctions.CancelButtonTest = True Then Exit Sub
            RaiseEvent diagramParsed()
        End If

        For loopIndex As Integer = 0 To Process.subProcesses.count - 1
            If generalExcelFunctions.CancelButtonTest = True Then Exit Sub
            visitProcessWithoutSubProcess(Process.subProcesses.item(loopIndex))
        Next


    End Sub

    ''' <summary>
    ''' Writes one row for each Link event of the diagram that lies outside every subprocess, then
    ''' hands the diagram's subprocesses to visitSubProcessesColl for their rows. A row is
    ''' mainObject followed by the link cells at fixed offsets from intEventNeededLastPosition. The
    ''' last cell is filled by a reciprocity search whose form depends on isUniverse.
    ''' </summary>
    Private Sub addRowsForSubProcess(ByVal mainObject() As Object, ByVal GOs As bpmn.Collections.BPMNGraphicalObjects)

        ' The row array has max * 3 + 5 entries, more than the 2 * max + 3 header columns. At
        ' depth 2 it has 11 entries, of which indexes 0 to 6 are used and the rest stay Nothing.
        Dim NumberOfColumns As Integer = _maxHierarchyDepth * 3 + 5

        Dim row() As Object

        Dim intermediateEvents As bpmn.Collections.BPMNIntermediateEvents

        If GOs.Count > 0 Then
            GOs.sort()
        End If

        ' Only the intermediate events are taken from the graphical objects, and that list is
        ' sorted again on its own.
        intermediateEvents = GOs.getAllIntermediateEvents

        intermediateEvents.sort()

        Try

            Dim intEvent As BPMNIntermediateEvent

            Dim beginningIntEventPosition As Integer
            Dim intEventNeededLastPosition As Integer

            Dim linkFrom As String
            Dim linkTo As String

            For Each BPMNObject As BPMNGraphicalObject In intermediateEvents

                If BPMNObject.isIntermediateEvent Then

                    If BPMNObject.isSubProcess Then

                    ElseIf BPMNObject.isIntermediateEvent Then


                        intEvent = BPMNObject
                        linkTo = intEvent.IPCode
                        linkFrom = ""
                    End If

                    ' Only events whose trigger is exactly "Link" become rows. Any other
                    ' intermediate event produces no row and no progress tick. The diagram's
                    ' list holds all levels; an event inside a subprocess gets its row from
                    ' VisitSubProcItem.
                    If intEvent.trigger = "Link" And BPMNObject.isContainedInSubProcess Is Nothing Then

                        ' beginningIntEventPosition is 2 here, the first index after the process
                        ' cells. Only VisitSubProcItem moves it on, when it writes subprocess
                        ' pairs.
                        beginningIntEventPosition = mainObject.Length
                        ' ReDim gives a fresh array of Nothing for each row, so no cell from the
                        ' previous event carries over.
                        ReDim row(NumberOfColumns - 1)

                        For count As Integer = 0 To mainObject.Length - 1
                            row(count) = mainObject(count)
                        Next


                        If BPMNObject.isContainedInSubProcess Is Nothing Then

                            If BPMNObject.isIntermediateEvent Then

                                ' At depth 2 this is 7, so Input/Output goes to index 2, the code
                                ' to 3, the name to 4, the description to 5 and the Yes/No to 6.
                                ' Each extra level moves all five two places right, matching the
                                ' subprocess pairs in the header.
                                intEventNeededLastPosition = (_maxHierarchyDepth - 1) * 2 + 5
                                Dim inOrOut As String = ""
                                ' Direction text: "In" when the event has sequence flows in its
                                ' post-set, "Out" when it has them in its pre-set, "In Out" for
                                ' both, and an empty cell for neither.
                                If intEvent.postSetConnectedBySequenceFlows.Count > 0 Then
                                    inOrOut = "In"
                                End If

                                If intEvent.preSetConnectedBySequenceFlows.Count > 0 Then
                                    If inOrOut <> "" Then
                                        inOrOut = inOrOut & " "
                                    End If
                                    inOrOut = inOrOut & "Out"
                                End If


                                row.SetValue(inOrOut, intEventNeededLastPosition - 5)

                                row.SetValue(intEvent.IPCode, intEventNeededLastPosition - 4)
                                row.SetValue(intEvent.name, intEventNeededLastPosition - 3)
                                row.SetValue(intEvent.description, intEventNeededLastPosition - 2)

                                Dim found As Boolean = False

                                ' eventContainerIPCode is where this event itself sits: the code of
                                ' its enclosing subprocess, or the diagram code when it lies
                                ' directly in a process. The search below looks in the linked
                                ' target for an event whose code, or its activity prefix,
                                ' equals this value, meaning a link pointing back.
                                Dim eventContainerIPCode As String
                                If intEvent.isContainedInProcess Is Nothing Then
                                    eventContainerIPCode = intEvent.isContainedInSubProcess.IPCode
                                Else
                                    eventContainerIPCode = intEvent.BPMNDiagram.IPCode
                                End If

                                ' Universe mode: the link's own code is looked up across the whole
                                ' universe. When the universe does not know the code, no search
                                ' runs and the answer stays No.
                                If isUniverse Then
                                    If _universe.IPCodeExists(intEvent.IPCode) Then
                                        ' First case: the code names a whole process. Each
                                        ' intermediate event of that process's diagram may be the
                                        ' link back. An event in a subprocess coded like the
                                        ' diagram is compared whole. An event outside subprocesses
                                        ' is compared through its activity prefix when the diagram
                                        ' has a task with that code, and whole otherwise.
                                        Dim process As processWithoutSubProcessClass = _universe.getProcessFromExactIPCode(intEvent.IPCode)
                                        If Not process Is Nothing Then
                                            Dim intEvents As bpmn.Collections.BPMNIntermediateEvents
                                            intEvents = process.diagram.getAllIntermediateEventsInDiagram
                                            For Each intEventInner As BPMNIntermediateEvent In intEvents
                                                Dim subProc As BPMNSubProcess = intEventInner.isContainedInSubProcess
                                                If Not subProc Is Nothing Then
                                                    If subProc.IPCode = process.diagram.IPCode Then
                                                        If intEventInner.IPCode = eventContainerIPCode Then
                                                            found = True
                                                        End If
                                                    End If
                                                Else
                                                    Dim task As BPMNTask = process.diagram.getTaskFromIPCode(intEventInner.IPCode)
                                                    If Not task Is Nothing Then
                                                        Dim activityIPCode As String
                                                        ' The activity prefix drops the last four characters
                                                        ' of the code, so a 10-character code "abcdefghij"
                                                        ' gives "abcdef". A code shorter than four
                                                        ' characters gives an empty prefix.
                                                        activityIPCode = intEventInner.IPCode.Substring(0, Math.Max(0, intEventInner.IPCode.Length - 4))
                                                        If activityIPCode = eventContainerIPCode Then
                                                            found = True
                                                        End If
                                                    Else

                                                        If intEventInner.IPCode = eventContainerIPCode Then
                                                            found = True
                                                        End If

                                                    End If
                                                End If
                                            Next
                                        Else
                                            ' Second case, used only when the link itself sits
                                            ' directly in a process. The code is resolved to a
                                            ' process or subprocess, and each event of its diagram
                                            ' with a non-empty code is checked. When that diagram
                                            ' reports a current subprocess, only events tied to it
                                            ' can match.
                                            If Not intEvent.isContainedInProcess Is Nothing Then
                                                Dim procOrSubProc As processWithoutSubProcessClass = _universe.getProcessOrSubprocessFromIPCode(intEvent.IPCode)
                                                Dim intEvents As bpmn.Collections.BPMNIntermediateEvents
                                                intEvents = procOrSubProc.diagram.getAllIntermediateEventsInDiagram
                                                For Each intEventInner As BPMNIntermediateEvent In intEvents
                                                    Dim subProc As BPMNSubProcess = intEventInner.isContainedInSubProcess
                                                    If intEventInner.IPCode <> "" Then
                                                        If Not subProc Is Nothing Then
                                                            ' Current subprocess set: an event inside that
                                                            ' subprocess is checked against the process rebuilt
                                                            ' from its code. A task with that code in the
                                                            ' rebuilt process means a prefix comparison; no
                                                            ' task, or no process, means a whole-code
                                                            ' comparison.
                                                            If Not procOrSubProc.diagram.currentSubProcess Is Nothing Then
                                                                If subProc.IPCode = procOrSubProc.diagram.currentSubProcess.IPCode Then
                                                                    Dim proc As processWithoutSubProcessClass
                                                                    ' The owning process code is rebuilt from the first
                                                                    ' two "-"-separated parts of the event code, so
                                                                    ' "x-y-z" gives "x-y". A code with no "-" has no
                                                                    ' owning process and is compared whole below.
                                                                    proc = If(intEventInner.IPCode.Contains("-"), _universe.getProcessFromExactIPCode(intEventInner.IPCode.Split("-")(0) & "-" & intEventInner.IPCode.Split("-")(1)), Nothing)
                                                                    If Not proc Is Nothing Then
                                                                        Dim task As BPMNTask = proc.diagram.getTaskFromIPCode(intEventInner.IPCode)
                                                                        If Not task Is Nothing Then

                                                                            Dim activityIPCode As String
                                                                            activityIPCode = intEventInner.IPCode.Substring(0, Math.Max(0, intEventInner.IPCode.Length - 4))
                                                                            If activityIPCode = eventContainerIPCode Then
                                                                                found = True
                                                                            End If

                                                                        Else
                                                                            If intEventInner.IPCode = eventContainerIPCode Then
                                                                                found = True
                                                                            End If
                                                                        End If
                                                                    Else
                                                                        If intEventInner.IPCode = eventContainerIPCode Then
                                                                            found = True
                                                                        End If
                                                                    End If
                                                                End If
                                                            Else
                                                                ' No current subprocess: an event inside some
                                                                ' subprocess matches only through its activity
                                                                ' prefix. This needs a code longer than five
                                                                ' characters and the same diagram as the resolved
                                                                ' one. A code of five characters or fewer is not
                                                                ' compared here.
                                                                If intEventInner.IPCode.Length > 5 Then
                                                                    Dim activityIPCode As String
                                                                    activityIPCode = intEventInner.IPCode.Substring(0, intEventInner.IPCode.Length - 4)
                                                                    If intEventInner.BPMNDiagram.IPCode = procOrSubProc.diagram.IPCode Then
                                                                        If activityIPCode = eventContainerIPCode Then
                                                                            found = True
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        Else

                                                            ' An event outside every subprocess while a current
                                                            ' subprocess is set must belong to a diagram coded
                                                            ' like that subprocess, and it is compared whole.
                                                            If Not procOrSubProc.diagram.currentSubProcess Is Nothing Then

                                                                If intEventInner.BPMNDiagram.IPCode = procOrSubProc.diagram.currentSubProcess.IPCode Then
                                                                    If intEventInner.IPCode = eventContainerIPCode Then
                                                                        found = True
                                                                    End If
                                                                End If

                                                            Else
                                                                ' No current subprocess: the owning process is
                                                                ' rebuilt from the event code. A task with that code
                                                                ' in it leads to a prefix comparison, limited to
                                                                ' codes longer than four characters and to events of
                                                                ' the same diagram; any other outcome leads to a
                                                                ' whole-code comparison.
                                                                Dim proc As processWithoutSubProcessClass
                                                                proc = If(intEventInner.IPCode.Contains("-"), _universe.getProcessFromExactIPCode(intEventInner.IPCode.Split("-")(0) & "-" & intEventInner.IPCode.Split("-")(1)), Nothing)
                                                                If Not proc Is Nothing Then
                                                                    Dim task As BPMNTask = proc.diagram.getTaskFromIPCode(intEventInner.IPCode)
                                                                    If Not task Is Nothing Then
                                                                        If intEventInner.IPCode.Length > 4 Then
                                                                            Dim activityIPCode As String
                                                                            activityIPCode = intEventInner.IPCode.Substring(0, intEventInner.IPCode.Length - 4)
                                                                            If intEventInner.BPMNDiagram.IPCode = procOrSubProc.diagram.IPCode Then
                                                                                If activityIPCode = eventContainerIPCode Then
                                                                                    found = True
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    Else
                                                                        If intEventInner.IPCode = eventContainerIPCode Then
                                                                            found = True
                                                                        End If
                                                                    End If
                                                                Else
                                                                    If intEventInner.IPCode = eventContainerIPCode Then
                                                                        found = True
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                Next
                                            End If
                                        End If
                                    End If
                                Else
                                    ' Process mode: the search stays inside _diagram. If the
                                    ' link's code names one of its subprocesses, that subprocess's
                                    ' events are searched. Events contained in it use the
                                    ' task/prefix rule. Events outside every subprocess must
                                    ' belong to a diagram coded like the subprocess and are
                                    ' compared whole.
                                    Dim subProc As BPMNSubProcess
                                    subProc = _diagram.getSubProcessesFromIPCode(intEvent.IPCode)
                                    If Not subProc Is Nothing Then
                                        Dim intEvents As bpmn.Collections.BPMNIntermediateEvents
                                        intEvents = subProc.BPMNDiagram.getAllIntermediateEventsInDiagram
                                        For Each intEventInner As BPMNIntermediateEvent In intEvents
                                            Dim subProcInner As BPMNSubProcess = intEventInner.isContainedInSubProcess
                                            If Not subProcInner Is Nothing Then
                                                If subProcInner.IPCode = subProc.IPCode Then
                                                    Dim task As BPMNTask
                                                    task = subProcInner.BPMNDiagram.getTaskFromIPCode(intEventInner.IPCode)
                                                    If Not task Is Nothing Then
                                                        Dim activityIPCode As String
                                                        activityIPCode = intEventInner.IPCode.Substring(0, Math.Max(0, intEventInner.IPCode.Length - 4))
                                                        If activityIPCode = eventContainerIPCode Then
                                                            found = True
                                                        End If
                                                    Else
                                                        If intEventInner.IPCode = eventContainerIPCode Then
                                                            found = True
                                                        End If
                                                    End If
                                                End If
                                            Else
                                                If intEventInner.BPMNDiagram.IPCode = subProc.IPCode Then
                                                    If intEventInner.IPCode = eventContainerIPCode Then
                                                        found = True
                                                    End If
                                                End If
                                            End If
                                        Next
                                    Else
                                        ' A link whose code equals the visited diagram's own code
                                        ' counts as reciprocated without any search.
                                        If _diagram.IPCode = intEvent.IPCode Then
                                            found = True
                                        Else
                                            ' Otherwise the code is tried as a task of _diagram,
                                            ' and a code that is not a task leaves the answer No.
                                            ' For a task inside a subprocess, that subprocess's
                                            ' events are compared by prefix when longer than five
                                            ' characters and whole otherwise.
                                            Dim task As BPMNTask = _diagram.getTaskFromIPCode(intEvent.IPCode)
                                            If Not task Is Nothing Then
                                                Dim subProcInner As BPMNSubProcess = task.isContainedInSubProcess
                                                If Not subProcInner Is Nothing Then
                                                    Dim intEvents As bpmn.Collections.BPMNIntermediateEvents = subProcInner.BPMNDiagram.getAllIntermediateEventsInDiagram
                                                    For Each intEventInner As BPMNIntermediateEvent In intEvents
                                                        Dim sProcessInner As BPMNSubProcess = intEventInner.isContainedInSubProcess
                                                        If Not sProcessInner Is Nothing Then
                                                            If sProcessInner.IPCode = subProcInner.IPCode Then
                                                                If intEventInner.IPCode.Length > 5 Then
                                                                    Dim activityIPCode As String
                                                                    activityIPCode = intEventInner.IPCode.Substring(0, intEventInner.IPCode.Length - 4)
                                                                    If activityIPCode = eventContainerIPCode Then
                                                                        found = True
                                                                    End If
                                                                Else
                                                                    If intEventInner.IPCode = eventContainerIPCode Then
                                                                        found = True
                                                                    End If
                                                                End If
                                                            End If
                                                        Else
                                                            If intEventInner.BPMNDiagram.IPCode = subProcInner.IPCode Then
                                                                If intEventInner.IPCode.Length > 5 Then
                                                                    Dim activityIPCode As String
                                                                    activityIPCode = intEventInner.IPCode.Substring(0, intEventInner.IPCode.Length - 4)
                                                                    If activityIPCode = eventContainerIPCode Then
                                                                        found = True
                                                                    End If
                                                                Else
                                                                    If intEventInner.IPCode = eventContainerIPCode Then
                                                                        found = True
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    Next
                                                Else
                                                    ' For a task lying directly in the diagram, the
                                                    ' link's own prefix is compared with the diagram
                                                    ' code. A diagram coded "P1" and a link coded
                                                    ' "P1abcd" give the prefix "P1" and so Yes; a link
                                                    ' code of five characters or fewer stays No.
                                                    If intEvent.IPCode.Length > 5 Then
                                                        Dim activityIPCode As String
                                                        activityIPCode = intEvent.IPCode.Substring(0, intEvent.IPCode.Length - 4)
                                                        If activityIPCode = _diagram.IPCode Then
                                                            found = True
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If

                                ' The Yes/No goes to the last used column: index 6 at depth 2,
                                ' index 10 at depth 4.
                                If Not found Then
                                    row.SetValue("No", intEventNeededLastPosition - 1)
                                Else
                                    row.SetValue("Yes", intEventNeededLastPosition - 1)
                                End If
                            Else


                            End If

                        Else


                        End If

                        ' The finished row is written from the first cell of worksheet row
                        ' _currentRowNumber onward. The variable is then cleared so the next event
                        ' starts from a new array.
                        Dim rows As Excel.Range = _worksheet.Rows()
                        Dim cells As Excel.Range = rows.Item(_currentRowNumber)
                        generalExcelFunctions.storeArrayIntoRange(cells, row)
                        generalExcelFunctions.NAR(cells)
                        generalExcelFunctions.NAR(rows)
                        row = Nothing

                        _currentRowNumber += 1

                        ' In process mode each written Link row is one progress step. A cancel
                        ' seen here ends the method at once, so the subprocess pass below is
                        ' skipped too.
                        If Me.isUniverse = False Then
                            If generalExcelFunctions.CancelButtonTest = True Then Exit Sub
                            RaiseEvent diagramParsed()
                        End If

                    End If

                End If

            Next

            ' Runs after all top-level rows, so a diagram's subprocess rows always follow its own
            ' rows. Because it sits inside the Try, an exception in the loop above also skips it.
            visitSubProcessesColl(GOs.getAllSubProcesses, mainObject)

        Catch ex As Exception

            ' On any exception the row being built is still written at the current row and the
            ' counter advances. The loop does not resume, so the diagram's later events and its
            ' subprocess pass produce no rows.
            Dim rows As Excel.Range = _worksheet.Rows()
            Dim cells As Excel.Range = rows.Item(_currentRowNumber)
            generalExcelFunctions.storeArrayIntoRange(cells, row)
            generalExcelFunctions.NAR(cells)
            generalExcelFunctions.NAR(rows)
            row = Nothing

            _currentRowNumber += 1

        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Passes each subprocess of the collection, in index order, to VisitSubProcItem with the same
    ''' process cells. Every nested row therefore starts with the owning process's code and name.
    ''' </summary>
    Public Sub visitSubProcessesColl(ByVal subProcColl As bpmn.Collections.BPMNSubProcesses, ByVal mainObject As Object())

        For loopIndex As Integer = 0 To subProcColl.Count - 1
            Dim subProcess As BPMNSubProcess
            subProcess = subProcColl.item(loopIndex)
            VisitSubProcItem(subProcess, mainObject)

        Next

    End Sub

    ''' <summary>
    ''' Writes rows for the Link events among one subprocess's graphical objects, using the same
    ''' cell layout and the same kind of reciprocity search as addRowsForSubProcess. Any Link event
    ''' in the list qualifies, and an event inside subprocesses first gets one code/name pair per
    ''' enclosing subprocess, outermost first. mainObject is typed Object, so its Length and
    ''' indexing are resolved at run time and must act like the two-cell array from
    ''' visitProcessWithSubProcess.
    ''' </summary>
    Public Sub VisitSubProcItem(ByVal subProcess As BPMNSubProcess, ByVal mainObject As Object)

        Dim NumberOfColumns As Integer = _maxHierarchyDepth * 3 + 5

        Dim row() As Object

        ' Only the objects held by this subprocess are read. The method does not call itself for
        ' deeper subprocesses.
        Dim GOs As bpmn.Collections.BPMNGraphicalObjects = subProcess.graphicalObjects

        Dim intermediateEvents As bpmn.Collections.BPMNIntermediateEvents

        If GOs.Count > 0 Then
            GOs.sort()
        End If

        intermediateEvents = GOs.getAllIntermediateEvents

        intermediateEvents.sort()

        Try

            Dim intEvent As BPMNIntermediateEvent
            Dim containingSubProc As BPMNSubProcess

            Dim beginningIntEventPosition As Integer
            Dim intEventNeededLastPosition As Integer

            Dim linkFrom As String
            Dim linkTo As String

            For Each BPMNObject As BPMNGraphicalObject In intermediateEvents

                If BPMNObject.isIntermediateEvent Then

                    If BPMNObject.isSubProcess Then

                    ElseIf BPMNObject.isIntermediateEvent Then


                        intEvent = BPMNObject
                        linkTo = intEvent.IPCode
                        linkFrom = ""
                    End If

                    ' Unlike the top-level writer, this check does not test containment. The
                    ' containment test comes next and chooses between the plain layout and the
                    ' subprocess-pair layout.
                    If intEvent.trigger = "Link" Then

                        beginningIntEventPosition = mainObject.Length
                        ReDim row(NumberOfColumns - 1)

                        For count As Integer = 0 To mainObject.Length - 1
                            row(count) = mainObject(count)
                        Next

                        ' An event with no containing subprocess gets exactly the cells of a
                        ' top-level row.
                        If BPMNObject.isContainedInSubProcess Is Nothing Then

                            If BPMNObject.isIntermediateEvent Then

                                intEventNeededLastPosition = (_maxHierarchyDepth - 1) * 2 + 5
                                Dim inOrOut As String = ""
                                If intEvent.postSetConnectedBySequenceFlows.Count > 0 Then
                                    inOrOut = "In"
                                End If

                                If intEvent.preSetConnectedBySequenceFlows.Count > 0 Then
                                    If inOrOut <> "" Then
                                        inOrOut = inOrOut & " "
                                    End If
                                    inOrOut = inOrOut & "Out"
                                End If

                                row.SetValue(inOrOut, intEventNeededLastPosition - 5)

                                row.SetValue(intEvent.IPCode, intEventNeededLastPosition - 4)
                                row.SetValue(intEvent.name, intEventNeededLastPosition - 3)
                                row.SetValue(intEvent.description, intEventNeededLastPosition - 2)

                                Dim found As Boolean = False

                                ' The same container rule as the top-level writer: the enclosing
                                ' subprocess's code, or the diagram code when the event lies in a
                                ' process.
                                Dim eventContainerIPCode As String
                                If intEvent.isContainedInProcess Is Nothing Then
                                    eventContainerIPCode = intEvent.isContainedInSubProcess.IPCode
                                Else
                                    eventContainerIPCode = intEvent.BPMNDiagram.IPCode
                                End If
                                If isUniverse Then
                                    If _universe.IPCodeExists(intEvent.IPCode) Then
                                        Dim process As processWithoutSubProcessClass = _universe.getProcessFromExactIPCode(intEvent.IPCode)
                                        If Not process Is Nothing Then
                                            Dim intEvents As bpmn.Collections.BPMNIntermediateEvents
                                            intEvents = process.diagram.getAllIntermediateEventsInDiagram
                                            For Each intEventInner As BPMNIntermediateEvent In intEvents
                                                Dim subProc As BPMNSubProcess = intEventInner.isContainedInSubProcess
                                                If Not subProc Is Nothing Then
                                                    If subProc.IPCode = process.diagram.IPCode Then
                                                        If intEventInner.IPCode = eventContainerIPCode Then
                                                            found = True
                                                        End If
                                                    End If
                                                Else
                                                    Dim task As BPMNTask = process.diagram.getTaskFromIPCode(intEventInner.IPCode)
                                                    If Not task Is Nothing Then
                                                        Dim activityIPCode As String
                                                        activityIPCode = intEventInner.IPCode.Substring(0, Math.Max(0, intEventInner.IPCode.Length - 4))
                                                        If activityIPCode = eventContainerIPCode Then
                                                            found = True
                                                        End If
                                                    Else

                                                        If intEventInner.IPCode = eventContainerIPCode Then
                                                            found = True
                                                        End If

                                                    End If
                                                End If
                                            Next
                                        Else
                                            ' Unlike the top-level writer, this fallback runs
                                            ' whatever the link's own container is. It calls
                                            ' getProcessOrSubprocessFromIPCode for any known code
                                            ' that is not an exact process.
                                            Dim procOrSubProc As processWithoutSubProcessClass = _universe.getProcessOrSubprocessFromIPCode(intEvent.IPCode)
                                            Dim intEvents As bpmn.Collections.BPMNIntermediateEvents
                                            intEvents = procOrSubProc.diagram.getAllIntermediateEventsInDiagram
                                            For Each intEventInner As BPMNIntermediateEvent In intEvents
                                                Dim subProc As BPMNSubProcess = intEventInner.isContainedInSubProcess
                                                If intEventInner.IPCode <> "" Then
                                                    If Not subProc Is Nothing Then
                                                        If Not procOrSubProc.diagram.currentSubProcess Is Nothing Then
                                                            If subProc.IPCode = procOrSubProc.diagram.currentSubProcess.IPCode Then
                                                                Dim proc As processWithoutSubProcessClass
                                                                proc = If(intEventInner.IPCode.Contains("-"), _universe.getProcessFromExactIPCode(intEventInner.IPCode.Split("-")(0) & "-" & intEventInner.IPCode.Split("-")(1)), Nothing)
                                                                If Not proc Is Nothing Then
                                                                    Dim task As BPMNTask = proc.diagram.getTaskFromIPCode(intEventInner.IPCode)
                                                                    If Not task Is Nothing Then

                                                                        Dim activityIPCode As String
                                                                        activityIPCode = intEventInner.IPCode.Substring(0, Math.Max(0, intEventInner.IPCode.Length - 4))
                                                                        If activityIPCode = eventContainerIPCode Then
                                                                            found = True
                                                                        End If

                                                                    Else
                                                                        If intEventInner.IPCode = eventContainerIPCode Then
                                                                            found = True
                                                                        End If
                                                                    End If
                                                                Else
                                                                    If intEventInner.IPCode = eventContainerIPCode Then
                                                                        found = True
                                                                    End If
                                                                End If
                                                            End If
                                                        Else
                                                            ' No current subprocess: prefix comparison only for
                                                            ' codes longer than five characters and only for
                                                            ' events of the resolved diagram, as in the
                                                            ' top-level search.
                                                            If intEventInner.IPCode.Length > 5 Then
                                                                Dim activityIPCode As String
                                                                activityIPCode = intEventInner.IPCode.Substring(0, intEventInner.IPCode.Length - 4)
                                                                If intEventInner.BPMNDiagram.IPCode = procOrSubProc.diagram.IPCode Then
                                                                    If activityIPCode = eventContainerIPCode Then
                                                                        found = True
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    Else

                                                        If Not procOrSubProc.diagram.currentSubProcess Is Nothing Then

                                                            If intEventInner.BPMNDiagram.IPCode = procOrSubProc.diagram.currentSubProcess.IPCode Then
                                                                If intEventInner.IPCode = eventContainerIPCode Then
                                                                    found = True
                                                                End If
                                                            End If

                                                        Else
                                                            Dim proc As processWithoutSubProcessClass
                                                            proc = If(intEventInner.IPCode.Contains("-"), _universe.getProcessFromExactIPCode(intEventInner.IPCode.Split("-")(0) & "-" & intEventInner.IPCode.Split("-")(1)), Nothing)
                                                            If Not proc Is Nothing Then
                                                                Dim task As BPMNTask = proc.diagram.getTaskFromIPCode(intEventInner.IPCode)
                                                                If Not task Is Nothing Then
                                                                    If intEventInner.IPCode.Length > 4 Then
                                                                        Dim activityIPCode As String
                                                                        activityIPCode = intEventInner.IPCode.Substring(0, intEventInner.IPCode.Length - 4)
                                                                        If intEventInner.BPMNDiagram.IPCode = procOrSubProc.diagram.IPCode Then
                                                                            If activityIPCode = eventContainerIPCode Then
                                                                                found = True
                                                                            End If
                                                                        End If
                                                                    End If
                                                                Else
                                                                    If intEventInner.IPCode = eventContainerIPCode Then
                                                                        found = True
                                                                    End If
                                                                End If
                                                            Else
                                                                If intEventInner.IPCode = eventContainerIPCode Then
                                                                    found = True
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        End If
                                    End If
                                Else
                                    ' Process mode follows the same order as the top-level search:
                                    ' a subprocess of _diagram first, then the diagram's own code,
                                    ' then a task lookup.
                                    Dim subProc As BPMNSubProcess
                                    subProc = _diagram.getSubProcessesFromIPCode(intEvent.IPCode)
                                    If Not subProc Is Nothing Then
                                        Dim intEvents As bpmn.Collections.BPMNIntermediateEvents
                                        intEvents = subProc.BPMNDiagram.getAllIntermediateEventsInDiagram
                                        For Each intEventInner As BPMNIntermediateEvent In intEvents
                                            Dim subProcInner As BPMNSubProcess = intEventInner.isContainedInSubProcess
                                            If Not subProcInner Is Nothing Then
                                                If subProcInner.IPCode = subProc.IPCode Then
                                                    Dim task As BPMNTask
                                                    task = subProcInner.BPMNDiagram.getTaskFromIPCode(intEventInner.IPCode)
                                                    If Not task Is Nothing Then
                                                        Dim activityIPCode As String
                                                        activityIPCode = intEventInner.IPCode.Substring(0, Math.Max(0, intEventInner.IPCode.Length - 4))
                                                        If activityIPCode = eventContainerIPCode Then
                                                            found = True
                                                        End If
                                                    Else
                                                        If intEventInner.IPCode = eventContainerIPCode Then
                                                            found = True
                                                        End If
                                                    End If
                                                End If
                                            Else
                                                If intEventInner.BPMNDiagram.IPCode = subProc.IPCode Then
                                                    If intEventInner.IPCode = eventContainerIPCode Then
                                                        found = True
                                                    End If
                                                End If
                                            End If
                                        Next
                                    Else
                                        If _diagram.IPCode = intEvent.IPCode Then
                                            found = True
                                        Else
                                            Dim task As BPMNTask = _diagram.getTaskFromIPCode(intEvent.IPCode)
                                            If Not task Is Nothing Then
                                                Dim subProcInner As BPMNSubProcess = task.isContainedInSubProcess
                                                If Not subProcInner Is Nothing Then
                                                    Dim intEvents As bpmn.Collections.BPMNIntermediateEvents = subProcInner.BPMNDiagram.getAllIntermediateEventsInDiagram
                                                    For Each intEventInner As BPMNIntermediateEvent In intEvents
                                                        Dim sProcessInner As BPMNSubProcess = intEventInner.isContainedInSubProcess
                                                        If Not sProcessInner Is Nothing Then
                                                            If sProcessInner.IPCode = subProcInner.IPCode Then
                                                                If intEventInner.IPCode.Length > 5 Then
                                                                    Dim activityIPCode As String
                                                                    activityIPCode = intEventInner.IPCode.Substring(0, intEventInner.IPCode.Length - 4)
                                                                    If activityIPCode = eventContainerIPCode Then
                                                                        found = True
                                                                    End If
                                                                Else
                                                                    If intEventInner.IPCode = eventContainerIPCode Then
                                                                        found = True
                                                                    End If
                                                                End If
                                                            End If
                                                        Else
                                                            If intEventInner.BPMNDiagram.IPCode = subProcInner.IPCode Then
                                                                If intEventInner.IPCode.Length > 5 Then
                                                                    Dim activityIPCode As String
                                                                    activityIPCode = intEventInner.IPCode.Substring(0, intEventInner.IPCode.Length - 4)
                                                                    If activityIPCode = eventContainerIPCode Then
                                                                        found = True
                                                                    End If
                                                                Else
                                                                    If intEventInner.IPCode = eventContainerIPCode Then
                                                                        found = True
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    Next
                                                Else
                                                    If intEvent.IPCode.Length > 5 Then
                                                        Dim activityIPCode As String
                                                        activityIPCode = intEvent.IPCode.Substring(0, intEvent.IPCode.Length - 4)
                                                        If activityIPCode = _diagram.IPCode Then
                                                            found = True
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If

                                If Not found Then
                                    row.SetValue("No", intEventNeededLastPosition - 1)
                                Else
                                    row.SetValue("Yes", intEventNeededLastPosition - 1)
                                End If
                            Else


                            End If

                        Else


                            ' The chain of enclosing subprocesses is collected innermost first by
                            ' following isContainedInSubProcess, then reversed. For an event in B,
                            ' which lies inside A, the list becomes A, B, so A fills indexes 2 and
                            ' 3 and B fills 4 and 5.
                            containingSubProc = BPMNObject.isContainedInSubProcess
                            Dim subProcesses As New ArrayList
                            While Not containingSubProc Is Nothing
                                subProcesses.Add(containingSubProc)
                                containingSubProc = containingSubProc.isContainedInSubProcess
                            End While
                            subProcesses.Reverse()

                            ' The link columns and the whole reciprocity search are repeated
                            ' on every pass, and none of that reads enclosingSubProc. Each pass
                            ' therefore writes the same link values, and only the subprocess
                            ' pair moves two columns on.
                            For Each enclosingSubProc As BPMNSubProcess In subProcesses

                                If BPMNObject.isIntermediateEvent Then

                                    ' The pairs fit in front of the Input/Output column only while
                                    ' the nesting is at most _maxHierarchyDepth - 2. At depth 4,
                                    ' two levels end at index 5 and Input/Output lands at 6; with
                                    ' deeper nesting, the link cells written after a pair
                                    ' overwrite it.
                                    row.SetValue(enclosingSubProc.IPCode, beginningIntEventPosition)
                                    beginningIntEventPosition += 1
                                    row.SetValue(enclosingSubProc.name, beginningIntEventPosition)
                                    beginningIntEventPosition += 1
                                    intEventNeededLastPosition = (_maxHierarchyDepth - 1) * 2 + 5
                                    Dim inOrOut As String = ""
                                    If intEvent.postSetConnectedBySequenceFlows.Count > 0 Then
                                        inOrOut = "In"
                                    End If

                                    If intEvent.preSetConnectedBySequenceFlows.Count > 0 Then
                                        If inOrOut <> "" Then
                                            inOrOut = inOrOut & " "
                                        End If
                                        inOrOut = inOrOut & "Out"
                                    End If


                                    row.SetValue(inOrOut, intEventNeededLastPosition - 5)

                                    row.SetValue(intEvent.IPCode, intEventNeededLastPosition - 4)
                                    row.SetValue(intEvent.name, intEventNeededLastPosition - 3)
                                    row.SetValue(intEvent.description, intEventNeededLastPosition - 2)

                                    Dim found As Boolean = False

                                    ' For a link lying in a process, this branch takes the
                                    ' container code from that process's id() rather than from the
                                    ' diagram code used in the plain branch and in
                                    ' addRowsForSubProcess.
                                    Dim eventContainerIPCode As String
                                    If intEvent.isContainedInProcess Is Nothing Then
                                        eventContainerIPCode = intEvent.isContainedInSubProcess.IPCode
                                    Else
                                        eventContainerIPCode = intEvent.isContainedInProcess.id()
                                    End If

                                    If isUniverse Then
                                        If _universe.IPCodeExists(intEvent.IPCode) Then
                                            Dim process As processWithoutSubProcessClass = _universe.getProcessFromExactIPCode(intEvent.IPCode)
                                            If Not process Is Nothing Then
                                                Dim intEvents As bpmn.Collections.BPMNIntermediateEvents
                                                intEvents = process.diagram.getAllIntermediateEventsInDiagram
                                                For Each intEventInner As BPMNIntermediateEvent In intEvents
                                                    Dim subProc As BPMNSubProcess = intEventInner.isContainedInSubProcess
                                                    If Not subProc Is Nothing Then
                                                        If subProc.IPCode = process.diagram.IPCode Then
                                                            If intEventInner.IPCode = eventContainerIPCode Then
                                                                found = True
                                                            End If
                                                        End If
                                                    Else
                                                        Dim task As BPMNTask = process.diagram.getTaskFromIPCode(intEventInner.IPCode)
                                                        If Not task Is Nothing Then
                                                            Dim activityIPCode As String
                                                            activityIPCode = intEventInner.IPCode.Substring(0, Math.Max(0, intEventInner.IPCode.Length - 4))
                                                            If activityIPCode = eventContainerIPCode Then
                                                                found = True
                                                            End If
                                                        Else
                                                            If intEventInner.IPCode = eventContainerIPCode Then
                                                                found = True
                                                            End If
                                                        End If
                                                    End If
                                                Next
                                            Else
                                                ' As in the plain branch above, this fallback has no
                                                ' test on the link's own container before resolving
                                                ' the code.
                                                Dim procOrSubProc As processWithoutSubProcessClass = _universe.getProcessOrSubprocessFromIPCode(intEvent.IPCode)
                                                Dim intEvents As bpmn.Collections.BPMNIntermediateEvents
                                                intEvents = procOrSubProc.diagram.getAllIntermediateEventsInDiagram
                                                For Each intEventInner As BPMNIntermediateEvent In intEvents
                                                    Dim subProc As BPMNSubProcess = intEventInner.isContainedInSubProcess
                                                    If intEventInner.IPCode <> "" Then
                                                        If Not subProc Is Nothing Then
                                                            If Not procOrSubProc.diagram.currentSubProcess Is Nothing Then
                                                                If subProc.IPCode = procOrSubProc.diagram.currentSubProcess.IPCode Then
                                                                    Dim proc As processWithoutSubProcessClass
                                                                    proc = If(intEventInner.IPCode.Contains("-"), _universe.getProcessFromExactIPCode(intEventInner.IPCode.Split("-")(0) & "-" & intEventInner.IPCode.Split("-")(1)), Nothing)
                                                                    If Not proc Is Nothing Then
                                                                        Dim task As BPMNTask = proc.diagram.getTaskFromIPCode(intEventInner.IPCode)
                                                                        If Not task Is Nothing Then

                                                                            Dim activityIPCode As String
                                                                            activityIPCode = intEventInner.IPCode.Substring(0, Math.Max(0, intEventInner.IPCode.Length - 4))
                                                                            If activityIPCode = eventContainerIPCode Then
                                                                                found = True
                                                                            End If

                                                                        Else
                                                                            If intEventInner.IPCode = eventContainerIPCode Then
                                                                                found = True
                                                                            End If
                                                                        End If
                                                                    Else
                                                                        If intEventInner.IPCode = eventContainerIPCode Then
                                                                            found = True
                                                                        End If
                                                                    End If
                                                                End If
                                                            Else
                                                                ' Here the prefix comparison needs a code longer
                                                                ' than four characters, not five, so a
                                                                ' five-character code such as "abcde" is compared
                                                                ' through its one-character prefix "a".
                                                                If intEventInner.IPCode.Length > 4 Then
                                                                    Dim activityIPCode As String
                                                                    activityIPCode = intEventInner.IPCode.Substring(0, intEventInner.IPCode.Length - 4)
                                                                    If intEventInner.BPMNDiagram.IPCode = procOrSubProc.diagram.IPCode Then
                                                                        If activityIPCode = eventContainerIPCode Then
                                                                            found = True
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        Else

                                                            If Not procOrSubProc.diagram.currentSubProcess Is Nothing Then

                                                                If intEventInner.BPMNDiagram.IPCode = procOrSubProc.diagram.currentSubProcess.IPCode Then
                                                                    If intEventInner.IPCode = eventContainerIPCode Then
                                                                        found = True
                                                                    End If
                                                                End If

                                                            Else
                                                                Dim proc As processWithoutSubProcessClass
                                                                proc = If(intEventInner.IPCode.Contains("-"), _universe.getProcessFromExactIPCode(intEventInner.IPCode.Split("-")(0) & "-" & intEventInner.IPCode.Split("-")(1)), Nothing)
                                                                If Not proc Is Nothing Then
                                                                    Dim task As BPMNTask = proc.diagram.getTaskFromIPCode(intEventInner.IPCode)
                                                                    If Not task Is Nothing Then
                                                                        If intEventInner.IPCode.Length > 4 Then
                                                                            Dim activityIPCode As String
                                                                            activityIPCode = intEventInner.IPCode.Substring(0, intEventInner.IPCode.Length - 4)
                                                                            If intEventInner.BPMNDiagram.IPCode = procOrSubProc.diagram.IPCode Then
                                                                                If activityIPCode = eventContainerIPCode Then
                                                                                    found = True
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    Else
                                                                        If intEventInner.IPCode = eventContainerIPCode Then
                                                                            found = True
                                                                        End If
                                                                    End If
                                                                Else
                                                                    If intEventInner.IPCode = eventContainerIPCode Then
                                                                        found = True
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                Next
                                            End If
                                        End If
                                    Else
                                        Dim subProc As BPMNSubProcess
                                        subProc = _diagram.getSubProcessesFromIPCode(intEvent.IPCode)
                                        If Not subProc Is Nothing Then
                                            Dim intEvents As bpmn.Collections.BPMNIntermediateEvents
                                            intEvents = subProc.BPMNDiagram.getAllIntermediateEventsInDiagram
                                            For Each intEventInner As BPMNIntermediateEvent In intEvents
                                                Dim subProcInner As BPMNSubProcess = intEventInner.isContainedInSubProcess
                                                If Not subProcInner Is Nothing Then
                                                    If subProcInner.IPCode = subProc.IPCode Then
                                                        Dim task As BPMNTask
                                                        task = subProcInner.BPMNDiagram.getTaskFromIPCode(intEventInner.IPCode)
                                                        If Not task Is Nothing Then
                                                            Dim activityIPCode As String
                                                            activityIPCode = intEventInner.IPCode.Substring(0, Math.Max(0, intEventInner.IPCode.Length - 4))
                                                            If activityIPCode = eventContainerIPCode Then
                                                                found = True
                                                            End If
                                                        Else
                                                            If intEventInner.IPCode = eventContainerIPCode Then
                                                                found = True
                                                            End If
                                                        End If
                                                    End If
                                                Else
                                                    If intEventInner.BPMNDiagram.IPCode = subProc.IPCode Then
                                                        If intEventInner.IPCode = eventContainerIPCode Then
                                                            found = True
                                                        End If
                                                    End If
                                                End If
                                            Next
                                        Else
                                            ' The same self-reference shortcut: a link coded like
                                            ' the visited diagram counts as reciprocated.
                                            If intEvent.IPCode = _diagram.IPCode Then
                                                found = True
                                            Else
                                                Dim task As BPMNTask = _diagram.getTaskFromIPCode(intEvent.IPCode)
                                                If Not task Is Nothing Then
                                                    Dim subProcInner As BPMNSubProcess = task.isContainedInSubProcess
                                                    If Not subProcInner Is Nothing Then
                                                        Dim intEvents As bpmn.Collections.BPMNIntermediateEvents = subProcInner.BPMNDiagram.getAllIntermediateEventsInDiagram
                                                        For Each intEventInner As BPMNIntermediateEvent In intEvents
                                                            Dim sProcessInner As BPMNSubProcess = intEventInner.isContainedInSubProcess
                                                            If Not sProcessInner Is Nothing Then
                                                                If sProcessInner.IPCode = subProcInner.IPCode Then
                                                                    ' In this search, events of four characters or fewer
                                                                    ' are skipped, whereas the top-level search compares
                                                                    ' short codes whole.
                                                                    If intEventInner.IPCode.Length > 4 Then
                                                                        Dim activityIPCode As String
                                                                        activityIPCode = intEventInner.IPCode.Substring(0, intEventInner.IPCode.Length - 4)
                                                                        If activityIPCode = eventContainerIPCode Then
                                                                            found = True
                                                                        End If
                                                                    End If
                                                                End If
                                                            Else
                                                                If intEventInner.BPMNDiagram.IPCode = subProcInner.IPCode Then
                                                                    If intEventInner.IPCode.Length > 4 Then
                                                                        Dim activityIPCode As String
                                                                        activityIPCode = intEventInner.IPCode.Substring(0, intEventInner.IPCode.Length - 4)
                                                                        If activityIPCode = eventContainerIPCode Then
                                                                            found = True
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        Next
                                                    Else
                                                        ' The limit here is more than four characters, so a
                                                        ' five-character link code is also tested against
                                                        ' the diagram code.
                                                        If intEvent.IPCode.Length > 4 Then
                                                            Dim activityIPCode As String
                                                            activityIPCode = intEvent.IPCode.Substring(0, intEvent.IPCode.Length - 4)
                                                            If activityIPCode = _diagram.IPCode Then
                                                                found = True
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If

                                    If Not found Then
                                        row.SetValue("No", intEventNeededLastPosition - 1)
                                    Else
                                        row.SetValue("Yes", intEventNeededLastPosition - 1)
                                    End If

                                Else

                                End If

                            Next

                        End If

                        ' Writes the row, whether plain or with subprocess pairs, at the current
                        ' row, then clears it so the next event starts from a new array.
                        Dim rows As Excel.Range = _worksheet.Rows()
                        Dim cells As Excel.Range = rows.Item(_currentRowNumber)
                        generalExcelFunctions.storeArrayIntoRange(cells, row)
                        generalExcelFunctions.NAR(cells)
                        generalExcelFunctions.NAR(rows)
                        row = Nothing

                        _currentRowNumber += 1

                        ' In process mode each written subprocess row is also one progress step,
                        ' and a cancel seen here ends this subprocess's rows.
                        If Me.isUniverse = False Then
                            If generalExcelFunctions.CancelButtonTest = True Then Exit Sub
                            RaiseEvent diagramParsed()
                        End If

                    End If

                End If

            Next

        Catch ex As Exception

            ' As in addRowsForSubProcess, an exception writes the partly built row and ends this
            ' subprocess's loop. visitSubProcessesColl still goes on to the next subprocess.
            Dim rows As Excel.Range = _worksheet.Rows()
            Dim cells As Excel.Range = rows.Item(_currentRowNumber)
            generalExcelFunctions.storeArrayIntoRange(cells, row)
            generalExcelFunctions.NAR(cells)
            generalExcelFunctions.NAR(rows)
            row = Nothing

            _currentRowNumber += 1

        Finally

        End Try

    End Sub

    Public Overrides Sub visitSubProcesses(ByVal subProcesses As subProcessesClass)

    End Sub

    Public Overrides Sub visitProcessWithoutSubProcess(ByVal Process As processWithoutSubProcessClass)

    End Sub

    ''' <summary>
    ''' Raised once per finished step: per process diagram in universe mode, per written Link row in
    ''' process mode.
    ''' </summary>
    Public Event diagramParsed()

    ''' <summary>
    ''' Raised once per run, before the walk, with the expected number of steps. The count is
    ''' diagrams times 1.07 in universe mode and intermediate events in process mode.
    ''' </summary>
    Public Event initiateProgressBar(ByVal maxValue As Integer)

End Class
