' Builds an Excel worksheet that lists a process decomposition by walking the universe model. It
' writes one row per function, one per process, and one per task, sub-process or gateway, and each
' row repeats the columns of its ancestors. visitUniverse and visitProcess are the two entry
' points. Each starts a hidden Excel instance, sets _currentRowNumber to row 2 and walks the model
' through the visit methods, which append rows and advance that shared counter; it then writes the
' header into row 1 and passes everything to generalExcelFunctions.quit_Excel. _maxHierarchyDepth
' is set by the entry point before any row is written, and it fixes the column count used by both
' createHeader and addRowsForTasksAndGateways.
Imports Microsoft.Office.Interop
Imports UniverseCollector


Public Class visitAndCreateExcelXLSProcessDecomposition
      Inherits visitUniverse
      Implements IDisposable

      ' Dispose (NAR) objects used
      Public Sub Dispose() Implements System.IDisposable.Dispose
           ' Only the worksheet and workbook fields are released here. The Excel application and
           ' Workbooks objects are local to the entry points and are passed to quit_Excel there.
           generalExcelFunctions.NAR(_worksheet)
           generalExcelFunctions.NAR(_workbook)
           System.GC.SuppressFinalize(Me)
      End Sub

      ' Definition of class variables which will be used
      Private _filename As String
      Private _worksheet As Excel.Worksheet
      Private _workbook As Excel.Workbook
      ''' <summary>
      ''' Next sheet row to write, 1-based. Each row-writing method writes at this row and then
      ''' increments it, so the visit order is the row order.
      ''' </summary>
      Private _currentRowNumber As Integer = 1
      ''' <summary>
      ''' An empty string in either filter means no filtering at that level. Non-empty values are
      ''' compared by exact string match in visitValueChain and visitFunctions.
      ''' </summary>
      Private _selectedProcessType As String
      Private _selectedFunctionName As String
      ''' <summary>
      ''' Nesting depth the columns must hold. For any depth of 2 or more, the header has 3 × depth
      ''' + 5 columns: 11 for depth 2, 14 for depth 3, 17 for depth 4.
      ''' </summary>
      Private _maxHierarchyDepth As Integer = 2

      ' Creation of constructor
      Public Sub New(ByVal filename As String, ByVal processType As String, ByVal functionName As String)

           ' Fill in the variables
           _filename = filename
           _selectedProcessType = processType
           _selectedFunctionName = functionName
      End Sub

      ''' <summary>
      ''' True while a whole universe is exported and False while a single process is. It selects
      ''' whether diagramParsed fires once per process or once per written element row, to match the
      ''' progress maximum each entry point announces.
      ''' </summary>
      Dim isUniverse As Boolean = True

      Public Overrides Sub visitUniverse(ByVal universe As Universe)
           isUniverse = True
           ' Read before anything is written, because createHeader and addRowsForTasksAndGateways
           ' both size their rows from it.
           _maxHierarchyDepth = universe.getMaxHierarchyDepth
           'merk op dat hier de universeClass wordt meegegeven
           'tijdelijk punt in het midden vervangen door komma!
           Dim ci As System.Globalization.CultureInfo = _
               System.Threading.Thread.CurrentThread.CurrentCulture
           ' The caller's culture is saved in ci and restored on both exits below, the cancel path
           ' and the normal end.
           System.Threading.Thread.CurrentThread.CurrentCulture = _
                System.Globalization.CultureInfo.CreateSpecificCulture("en-US")
           Dim excelApplication As New Excel.Application
           With excelApplication.Application
                ' The instance stays hidden and silent, with events and screen redraws off, while
                ' it is filled.
                .IgnoreRemoteRequests = True
           End With
           excelApplication.Visible = False
           excelApplication.DisplayAlerts = False
           excelApplication.UserControl = False
           excelApplication.ScreenUpdating = False
           excelApplication.EnableEvents = False

           'create workbooks and workbook
           Dim workbooks As Excel.Workbooks = excelApplication.Workbooks
           ' A workbook from the single-worksheet template. Its active sheet becomes the target
           ' for every row.
           _workbook = workbooks.Add(Excel.XlWBATemplate.xlWBATWorksheet)

           If Not _workbook Is Nothing Then
                _worksheet = CType(_workbook.ActiveSheet, Excel.Worksheet)
           End If

           If Not _worksheet Is Nothing Then

                ' Row 1 is left empty for createHeader, which runs only after all data rows exist.
                _currentRowNumber = 2

                Dim nrOfStepsForProgressBar As Integer
                If _selectedProcessType = "" And _selectedFunctionName = "" Then
                     ' The step count is the number of diagrams in the chosen scope times 1.07,
                     ' rounded when assigned to the Integer; 100 diagrams give 107. Because of the
                     ' branch order, a function name takes precedence over a process type when
                     ' both are given.
                     nrOfStepsForProgressBar = universe.getAllDiagramsInUniverse.Count * 1.07
                ElseIf _selectedFunctionName <> "" Then
                     nrOfStepsForProgressBar = universe.valueChain.getFunctionFromName(_selectedFunctionName).getAllDiagramsInFunction.Count * 1.07
                ElseIf _selectedProcessType <> "" Then
                     nrOfStepsForProgressBar = universe.valueChain.getFunctionsFromFunctionType(_selectedProcessType).getAllDiagramsInFunctions.Count * 1.07
                End If
                RaiseEvent initiateProgressBar(nrOfStepsForProgressBar)

                ' Vist all the valueChains
                visitValueChain(universe.valueChain)
                ' Checked after the walk returns, since the visit methods only leave their own
                ' loops on cancel. On this path no header, page setup or file deletion happens.
                If generalExcelFunctions.CancelButtonTest Then
                     ' if cancel button is pressed, stop making the excel sheet
                     generalExcelFunctions.quit_Excel(_filename, excelApplication, workbooks, _workbook, _worksheet)
                     System.Threading.Thread.CurrentThread.CurrentCulture = ci
                     Exit Sub
                End If
                ' Create the top header and change page set-up
                ' Rename worksheet, change pagesetup and auto-fit the rows
                _currentRowNumber = 1
                ' Writes into row 1, because the counter was just reset to 1.
                createHeader()
                ' The name is 31 characters, the longest Excel accepts for a sheet name.
                _worksheet.Name = "Process Decomposition - All Lev"
                generalExcelFunctions.changePageSetup(_worksheet)
                Dim rows As Excel.Range = _worksheet.Rows
                ' Runs after the header and column widths exist, so wrapped text in every row,
                ' including the header, sets the row heights.
                rows.AutoFit()
                ' Release the object
                generalExcelFunctions.NAR(rows)
           End If

           'save and close workbook
           If System.IO.File.Exists(_filename) Then
                Try
                     ' If the existing file cannot be deleted, the exception is swallowed and
                     ' quit_Excel is called regardless.
                     System.IO.File.Delete(_filename)
                Catch ex As Exception
                End Try
           End If
           generalExcelFunctions.quit_Excel(_filename, excelApplication, workbooks, _workbook, _worksheet)
           System.Threading.Thread.CurrentThread.CurrentCulture = ci
      End Sub

      Public Sub visitProcess(ByVal process As processWithSubProcessClass)
           ' Single-process mode: diagramParsed fires per element row rather than per process.
           isUniverse = False
           Dim diagram As BPMN.BPMNDiagram = process.diagram
           ' The added 2 covers the function and process levels, which fill the first seven
           ' columns. createHeader adds three columns per level from 3 up to this value, so a
           ' diagram value of 1 gives depth 3 and 3 × 3 + 5 = 14 columns.
           _maxHierarchyDepth = 2 + diagram.getMaxHierarchyDepth(0)
           'tijdelijk punt in het midden vervangen door komma!
           Dim ci As System.Globalization.CultureInfo = _
               System.Threading.Thread.CurrentThread.CurrentCulture
           System.Threading.Thread.CurrentThread.CurrentCulture = _
                System.Globalization.CultureInfo.CreateSpecificCulture("en-US")
           Dim excelApplication As New Excel.Application
           With excelApplication.Application
                .IgnoreRemoteRequests = True
           End With
           excelApplication.Visible = False
           excelApplication.DisplayAlerts = False
           excelApplication.UserControl = False
           excelApplication.ScreenUpdating = False
           excelApplication.EnableEvents = False

           'create workbooks and workbook
           Dim workbooks As Excel.Workbooks = excelApplication.Workbooks
           _workbook = workbooks.Add(Excel.XlWBATemplate.xlWBATWorksheet)

           If Not _workbook Is Nothing Then
                _worksheet = CType(_workbook.ActiveSheet, Excel.Worksheet)
           End If

           If Not _worksheet Is Nothing Then
                _currentRowNumber = 2

                ' The maximum equals the number of rows addRowsForTasksAndGateways will write for
                ' this diagram, one diagramParsed per row.
                RaiseEvent initiateProgressBar(process.diagram.getAllTasksSubProcessAndGatewaysInDiagram.Count)

                ' Visit the process
                visitProcessWithSubProcess(process)
                If generalExcelFunctions.CancelButtonTest Then
                     ' if cancel button is pressed, stop making the excel sheet
                     generalExcelFunctions.quit_Excel(_filename, excelApplication, workbooks, _workbook, _worksheet)
                     System.Threading.Thread.CurrentThread.CurrentCulture = ci
                     Exit Sub
                End If
                ' Create the top header and change page set-up
                ' Rename worksheet, change pagesetup and auto-fit the rows
                _currentRowNumber = 1
                createHeader()
                _worksheet.Name = "Process Decomposition - All Lev"
                generalExcelFunctions.changePageSetup(_worksheet)
                Dim rows As Excel.Range = _worksheet.Rows
                rows.AutoFit()
                ' Release the object
                generalExcelFunctions.NAR(rows)
           End If

           'save and close workbook
           If System.IO.File.Exists(_filename) Then
                Try
                     System.IO.File.Delete(_filename)
                Catch ex As Exception
                End Try
           End If
           generalExcelFunctions.quit_Excel(_filename, excelApplication, workbooks, _workbook, _worksheet)
           System.Threading.Thread.CurrentThread.CurrentCulture = ci
      End Sub

      ''' <summary>
      ''' Formats the whole sheet, writes the header texts into row _currentRowNumber and sizes each
      ''' column from its header text. The layout is seven fixed process columns, three per level
      ''' from 3 to _maxHierarchyDepth, three for the element itself and a final IP ID column. This
      ''' is the same layout addRowsForTasksAndGateways fills.
      ''' </summary>
      Private Sub createHeader()
           ' create a good page setup
           Dim entireRange As Excel.Range = _worksheet.Cells
           entireRange.WrapText = True
           entireRange.HorizontalAlignment = Excel.XlHAlign.xlHAlignGeneral
           entireRange.VerticalAlignment = Excel.XlVAlign.xlVAlignTop
           Dim fontItem As Excel.Font = entireRange.Font
           fontItem.Size = 8
           fontItem.Name = "Arial"
           generalExcelFunctions.NAR(fontItem)
           generalExcelFunctions.NAR(entireRange)

           ' create a array which will store the needed header text
           Dim headerList As New ArrayList
           headerList.Add("Process Type")
           headerList.Add("Process Group Abbreviation")
           headerList.Add("Process Group Name")
           headerList.Add("Process Group Description")
           headerList.Add("Process IP Code")
           headerList.Add("Process Name")
           headerList.Add("Process Description")
           ' Runs zero times when the depth is 2 or less; for depth 4 it adds six columns.
           For i = 3 To _maxHierarchyDepth
                headerList.Add("Task/Subprocess IP Code")
                headerList.Add("Task/Subprocess/Gateway Name")
                headerList.Add("Task/Subprocess/Gateway Description")
           Next
           headerList.Add("Task/Subprocess IP Code")
           headerList.Add("Task/Subprocess/Gateway Name")
           headerList.Add("Task/Subprocess/Gateway Description")
           ' Last column, where addRowsForTasksAndGateways puts a gateway's id.
           headerList.Add("IP ID")
           Dim headerArray() As Object = headerList.ToArray

           Dim columnNumber As Integer
           Dim headerRange, names, entireCol As Excel.Range
           ' define a range for the cells that need the header
           entireCol = _worksheet.Rows
           entireRange = entireCol.Item(_currentRowNumber)
           ' Resized from the row's first cell to exactly as many cells as there are headers, so
           ' the one-dimensional array fills them left to right.
           headerRange = entireRange.Resize(1, headerList.Count)

           ' place the array with the header text in the range
           headerRange.Value = headerArray

           ' make the header bold
           fontItem = headerRange.Font
           fontItem.Bold = True

           ' release the objects
           generalExcelFunctions.NAR(fontItem)
           generalExcelFunctions.NAR(headerRange)
           generalExcelFunctions.NAR(entireRange)
           generalExcelFunctions.NAR(entireCol)
           ' change the columnwidth of different columns such that
           ' the data will fit better in the sheet
           For j = 0 To headerList.Count - 1
                ' get name that will be placed in the header and make
                ' the text lowercase
                Dim strName As String
                strName = CStr(headerList(j)).ToLower
                ' Get column which needs to be adjusted, columns start
                ' at 1 while j starts at 0
                columnNumber = j + 1
                entireCol = _worksheet.Columns

                ' select the needed column depending on name
                entireRange = entireCol.Item(columnNumber)

                ' change columnwidth
                If strName.IndexOf("ip code") >= 0 Or strName.IndexOf("abbrev") >= 0 Or strName.IndexOf("process type") >= 0 Then
                     entireRange.ColumnWidth = 10

                ElseIf strName.IndexOf("name") >= 0 Then
                     entireRange.ColumnWidth = 24.29

                ElseIf strName.IndexOf("description") >= 0 Then
                     entireRange.ColumnWidth = 35

                ElseIf strName.IndexOf("ip id") >= 0 Then
                     entireRange.ColumnWidth = 4.2
                     ' The id column stays narrow and unwrapped, so long ids spill sideways rather
                     ' than raising the row height.
                     entireRange.WrapText = False
                Else
                     entireRange.ColumnWidth = 20.71
                End If

                ' release the object
                generalExcelFunctions.NAR(entireRange)
                generalExcelFunctions.NAR(entireCol)
           Next
           _currentRowNumber = _currentRowNumber + 1
      End Sub

      Public Overrides Sub visitValueChain(ByVal valueChain As valueChainClass)
           ' Function groups are visited in the fixed order operational, infrastructure,
           ' collaborative, and the sheet follows that order. A group is skipped if it is empty,
           ' excluded by _selectedProcessType, or a cancel was requested.
           If (Not generalExcelFunctions.CancelButtonTest) And (valueChain.operationalFunctions.count > 0) And (_selectedProcessType = "" Or _selectedProcessType = "Operations") Then
                visitFunctions(valueChain.operationalFunctions)
           End If
           If (Not generalExcelFunctions.CancelButtonTest) And (valueChain.infrastructureFunctions.count > 0) And (_selectedProcessType = "" Or _selectedProcessType = "Infrastructure") Then
                visitFunctions(valueChain.infrastructureFunctions)
           End If
           If (Not generalExcelFunctions.CancelButtonTest) And (valueChain.collaborativeFunctions.count > 0) And (_selectedProcessType = "" Or _selectedProcessType = "Collaborative") Then
                visitFunctions(valueChain.collaborativeFunctions)
           End If
      End Sub

      Public Overrides Sub visitFunctions(ByVal functions As functionsClass)
           For i = 0 To functions.count - 1
                Dim functionItem As functionClass = functions.item(i)
                ' An empty _selectedFunctionName passes every function; otherwise only exact name
                ' matches are exported.
                If functionItem.name = _selectedFunctionName Or _selectedFunctionName = "" Then
                     visitFunction(functionItem)
                End If

                If generalExcelFunctions.CancelButtonTest Then
                     Exit Sub
                End If
           Next
      End Sub

      Public Overrides Sub visitProcesses(ByVal processes As processesClass)
           For i = 0 To processes.count - 1
                Dim Process As processWithSubProcessClass = processes.item(i)
                visitProcessWithSubProcess(Process)

                If generalExcelFunctions.CancelButtonTest Then
                     Exit Sub
                End If
           Next
      End Sub

      Public Overrides Sub visitFunction(ByVal functionItem As functionClass)
           ' create array which will contain the first part of the excelrow
           ' add this part
           Dim mainObject() As Object = {functionItem.FunctionType, functionItem.abbreviation, functionItem.name, functionItem.description}

           Dim sheetRows As Excel.Range = _worksheet.Rows
           Dim entireRange As Excel.Range = sheetRows.Item(_currentRowNumber)

           ' place the row in the worksheet
           generalExcelFunctions.storeArrayIntoRange(entireRange, mainObject)
           ' release the objects
           generalExcelFunctions.NAR(entireRange)
           generalExcelFunctions.NAR(sheetRows)
           ' Release the variable mainObject
           mainObject = Nothing

           _currentRowNumber = _currentRowNumber + 1

           ' The function's processes follow directly below its row.
           visitProcesses(functionItem.processes)
      End Sub

      Public Overrides Sub visitProcessWithSubProcess(ByVal process As processWithSubProcessClass)
           ' find the process containing the subprocess
           Dim diagram As BPMN.BPMNDiagram
           diagram = process.diagram

           ' find the function containing the process with the subprocess
           Dim functionItem As functionClass = process.parentFunction

           ' create the mainObject containing the first part of the rows
           Dim mainObject() As Object = {functionItem.FunctionType, functionItem.abbreviation, functionItem.name, "", diagram.IPCode, diagram.name, diagram.description}
           Dim entireRange As Excel.Range
           Dim sheetRows As Excel.Range = _worksheet.Rows
           entireRange = sheetRows.Item(_currentRowNumber)

           ' place the row in the worksheet
           generalExcelFunctions.storeArrayIntoRange(entireRange, mainObject)
           ' release the objects
           generalExcelFunctions.NAR(entireRange)
           generalExcelFunctions.NAR(sheetRows)

           _currentRowNumber = _currentRowNumber + 1

           ' Sort the needed GO's
           Dim GOs As bpmn.Collections.BPMNGraphicalObjects = process.diagram.getAllTasksSubProcessAndGatewaysInDiagram
           ' Sorting fixes the order in which the elements' rows appear.
           GOs.sort()
           ' Add the new rows concerning the tasks, ... in the process. 
           ' Some columns can have more cells filled if the sub-process can contain other sub-processes 
           ' the hierarchy can only be so deep if it has to fit in the excel sheet
           addRowsForTasksAndGateways(mainObject, GOs)

           ' Visit all subprocesses                            
           If isUniverse Then
                ' In universe mode, progress advances once per process, after its element rows are
                ' written.
                If generalExcelFunctions.CancelButtonTest Then
                     Exit Sub
                End If
                RaiseEvent diagramParsed()
           End If
           For i As Integer = 0 To process.subProcesses.count - 1
                If generalExcelFunctions.CancelButtonTest Then
                     Exit Sub
                End If
                visitProcessWithoutSubProcess(process.subProcesses.item(i))
           Next

      End Sub

      Public Event diagramParsed()
Public Event initiateProgressBar(ByVal maxValue As Integer)

''' <summary>
''' Writes one row per element of GOs. Each row starts with the columns of mainObject, then three
''' columns per enclosing sub-process, outermost first, then the element's own IP code, name and
''' description. Every row array has 3 × _maxHierarchyDepth + 5 cells, matching createHeader, and
''' its last cell holds the gateway id or an empty string.
''' </summary>
Private Sub addRowsForTasksAndGateways(ByVal mainObject() As Object, ByVal GOs As bpmn.Collections.BPMNGraphicalObjects)
      Dim rowData() As Object
      Dim columnIndex As Integer
      Dim sheetRows As Excel.Range
      Dim entireRange As Excel.Range
      Dim GO As BPMN.BPMNGraphicalObject
      Dim task As BPMN.BPMNTask
      Dim subProcess As BPMN.BPMNSubProcess
      Dim ipCode As String
      Dim innerSubProcesses As ArrayList
      Dim gatewayId As String
      Dim maxNrOfColumns As Integer = (_maxHierarchyDepth * 3) + 5

      If GOs.Count > 0 Then
           GOs.sort()
      End If

    For Each GO In GOs
           If GO.isTask Then
                task = GO
                ipCode = task.IPCode
                gatewayId = ""
           ElseIf GO.isGateway Then
                Dim gateway As BPMN.BPMNGateway
                gateway = GO
                ' Gateways have no IP code, so the word Gateway marks them and their id goes into
                ' the IP ID column.
                ipCode = "Gateway"
                gatewayId = GO.id
           ElseIf GO.isSubProcess Then
                subProcess = GO
                ipCode = subProcess.IPCode
                gatewayId = ""
           End If
           ' Get the length of the mainObject
           columnIndex = mainObject.Length
           ' A fresh array per row, so no value from an earlier, deeper row remains in its
           ' columns.
           ReDim rowData(maxNrOfColumns - 1)
        For i As Integer = 0 To mainObject.Length - 1
            rowData(i) = mainObject(i)
        Next
           rowData.SetValue(gatewayId, rowData.Length - 1)
           ' Top-level elements go straight after the process columns, into columns 8-10.
           If GO.isContainedInSubProcess Is Nothing Then
                rowData.SetValue(ipCode, columnIndex)
                columnIndex = columnIndex + 1

                rowData.SetValue(GO.name, columnIndex)
                columnIndex = columnIndex + 1

                rowData.SetValue(GO.description, columnIndex)
                columnIndex = columnIndex + 1
           Else
                ' Walks outward through the containing sub-processes and reverses the list so the
                ' outermost comes first. For a task inside B inside A, with the seven-column
                ' prefix, A fills columns 8-10, B fills 11-13 and the task fills 14-16.
                subProcess = GO.isContainedInSubProcess
                innerSubProcesses = New ArrayList
                While Not subProcess Is Nothing
                     innerSubProcesses.Add(subProcess)
                     subProcess = subProcess.isContainedInSubProcess
                End While
                innerSubProcesses.Reverse()
                For Each innerSubProcess As BPMN.BPMNSubProcess In innerSubProcesses

                     rowData.SetValue(innerSubProcess.IPCode, columnIndex)
                     columnIndex = columnIndex + 1

                     rowData.SetValue(innerSubProcess.name, columnIndex)
                     columnIndex = columnIndex + 1

                     rowData.SetValue(innerSubProcess.description, columnIndex)
                     columnIndex = columnIndex + 1
                Next
                rowData.SetValue(ipCode, columnIndex)
                columnIndex = columnIndex + 1

                rowData.SetValue(GO.name, columnIndex)
                columnIndex = columnIndex + 1

                rowData.SetValue(GO.description, columnIndex)
                columnIndex = columnIndex + 1
           End If

           sheetRows = _worksheet.Rows
           entireRange = sheetRows.Item(_currentRowNumber)
           generalExcelFunctions.storeArrayIntoRange(entireRange, rowData)
           ' release the objects
           generalExcelFunctions.NAR(entireRange)
           generalExcelFunctions.NAR(sheetRows)
           ' Release the variable rowData
           rowData = Nothing

            _currentRowNumber = _currentRowNumber + 1
           ' In single-process mode, each written row is one progress step, matching the maximum
           ' set in visitProcess. A cancel stops the remaining rows.
           If Not isUniverse Then
                If generalExcelFunctions.CancelButtonTest Then
                     Exit Sub
                End If
                RaiseEvent diagramParsed()
           End If
      Next
 End Sub

      Public Overrides Sub visitSubProcesses(ByVal subProcesses As subProcessesClass)

      End Sub
      Public Overrides Sub visitProcessWithoutSubProcess(ByVal Process As processWithoutSubProcessClass)

      End Sub

      ''' <summary>
      ''' Joins the set flags in the fixed order Create, Read, Update, Delete, separated by single
      ''' spaces; create plus update gives "Create Update". The string starts as Nothing, which VB
      ''' compares equal to "" and concatenates as empty, so with no flag set the function returns
      ''' Nothing.
      ''' </summary>
      Private Function createCRUDString(ByVal dataElement As bpmn.additionalInfo.dataItemClass) As String
           Dim returnString As String

           If dataElement.create Then
                returnString = returnString + "Create"
           End If
           If dataElement.read Then
                If Not returnString = "" Then
                     returnString = returnString + " "
                End If
                returnString = returnString + "Read"
           End If
           If dataElement.update Then
                If Not returnString = "" Then
                     returnString = returnString + " "
                End If
                returnString = returnString + "Update"
           End If
           If dataElement.delete Then
                If Not returnString = "" Then
                     returnString = returnString + " "
                End If
                returnString = returnString + "Delete"
           End If

           Return returnString
      End Function
 End Class
