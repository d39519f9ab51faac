Imports System.Drawing
Imports System.IO
Imports BPMN
Imports BPMN.additionalInfo
Imports UniverseCollector
Imports Xunit

' The library keeps one cancel flag and shares statistics between importers, so tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Builds the small universe the job tests run on, and reads the workbooks the jobs write.
''' Group SAL (Operations) holds process SAL-01: lanes Sales and Warehouse, task 1 "Receive order"
''' with all details, task 2 converted to the subprocess "Ship" with task 2-1 "Pack" inside, gateway
''' "Paid?", start and end events, link event "To install" (after task 1) and, inside "Ship", link
''' event "Ask IT", both to IT-01, and data object "Invoice". Group IT (Infrastructure) holds
''' process IT-01 with task 1 "Install" and link event "From sales" back to SAL-01.
''' </summary>
Friend Module TestUniverse

    ''' <summary>
    ''' The universe-wide user-defined fields are registered first, then the Sales group and its
    ''' process, then the IT group that the link events point to.
    ''' </summary>
    Friend Function Build() As Universe
        Dim u As New Universe
        u.availableUserDefinedFields.udfTask.addNewPropertyWithName("U1", "Cost")
        u.availableUserDefinedFields.udfProcess.addNewPropertyWithName("P1", "Owner")

        Dim sales As functionClass = AddGroup(u, u.valueChain.operationalFunctions, "Sales", "SAL", "Operations")
        Dim d As BPMNDiagram = AddProcess(sales, "SAL-01", "Order to cash")
        ' AddProcess already gave this pool one lane named after the group, so "Warehouse" becomes
        ' the second lane. Place always uses the first lane, so every placed object lands in
        ' "Sales".
        Dim pool As BPMNPool = d.poolCollection.first
        pool.laneCollection.Add(New BPMNLane With {.name = "Warehouse", .middlePoint = New Point(300, 300), .size = New Size(600, 200)})

        Dim receive As BPMNTask = AddTask(d, "1", "Receive order", New Point(60, 100))
        Dim fg As New functionalGroupItemClass(String.Empty) With {.functionalGroup = "Sales"}
        fg.addNewRole("Clerk", "", True, False, False, True)
        receive.roles.add(fg)
        ' The task keeps the original role item and the diagram's list gets a clone, so the two
        ' lists hold separate objects.
        d.allRoles.add(fg.Clone)
        Dim customer As New dataItemClass With {.dataName = "Customer", .create = True, .read = True}
        receive.dataElements.add(customer)
        ' The diagram-level entry is a separate item that shares the task item's id, carrying only
        ' the name.
        d.allDataElements.add(New dataItemClass With {.id = customer.id, .dataName = "Customer"})
        Dim sol As New solutionItemClass(String.Empty) With {.solution = "Orders", .softwareProgramName = "ERP"}
        sol.addNewApplication("Entry", "")
        d.allSolutions.add(sol)
        Dim sw As New softwareSupportItemClass With {.softwareProgramName = "ERP", .server = "http://erp", .port = 8080, .hyperlink = "orders", .commandLine = "erp.exe", .description = "Order entry"}
        sw.solutions.add(sol.clone())
        receive.softwareSupport.add(sw)
        receive.collaboration.add(New collaborationItemClass With {.collaborationName = "Team site", .description = "Sales team", .server = "http://team", .hyperlink = "sales"})
        receive.hyperlinks.add(New hyperlinkItemClass With {.hyperlink = "http://doc/order", .description = "Order form"})
        ' The task gets the same "U1"/"Cost" field that was registered on the universe, with the
        ' value "12".
        receive.userDefinedFields.addNewPropertyWithName("U1", "Cost")
        receive.userDefinedFields.retrieveFromId("U1").propertyValue = "12"

        ' Task 2 is placed as a plain task and then converted, so the subprocess takes the task's
        ' place in the process.
        Dim ship As BPMNSubProcess = AddTask(d, "2", "Ship", New Point(60, 400)).convertToSubnet()
        ' "Pack" does not go through Place. It takes its pool and lane from the subprocess and is
        ' added to the subprocess's own objects, not to the pool's process.
        Dim pack As New BPMNTask With {.IPCode = "2-1", .name = "Pack", .middlePoint = New Point(60, 40), .size = BPMNSettings.defaultTaskSize,
                                       .BPMNDiagram = d, .isContainedInSubProcess = ship, .isContainedInPool = ship.isContainedInPool, .isContainedInLaneOfPool = ship.isContainedInLaneOfPool}
        ship.graphicalObjects.Add(pack)
        ' This link event lives inside "Ship" and names IT-01 as its target, like "To install".
        ship.graphicalObjects.Add(New BPMNIntermediateEvent With {.name = "Ask IT", .IPCode = "IT-01", .trigger = "Link", .middlePoint = New Point(200, 40), .BPMNDiagram = d, .isContainedInSubProcess = ship})

        Dim paid As New BPMNGateway With {.name = "Paid?", .middlePoint = New Point(200, 100), .size = BPMNSettings.defaultGateWaySize}
        paid.setDataBasedXOR()
        Place(d, paid)
        Place(d, New BPMNStartEvent With {.name = "Order in", .middlePoint = New Point(20, 100)})
        Place(d, New BPMNEndEvent With {.name = "Done", .middlePoint = New Point(500, 100)})
        Dim toInstall As New BPMNIntermediateEvent With {.name = "To install", .IPCode = "IT-01", .trigger = "Link", .middlePoint = New Point(400, 100)}
        ' Putting task 1 in the preset sequence-flow list is what makes "To install" follow
        ' "Receive order".
        toInstall.preSetConnectedBySequenceFlows.Add(receive)
        Place(d, toInstall)
        Place(d, New BPMNDataobject With {.name = "Invoice", .middlePoint = New Point(300, 150)})

        Dim it As functionClass = AddGroup(u, u.valueChain.infrastructureFunctions, "IT", "IT", "Infrastructure")
        Dim install As BPMNDiagram = AddProcess(it, "IT-01", "Install")
        AddTask(install, "1", "Install", New Point(60, 100))
        ' The back link names SAL-01, so the two processes refer to each other.
        Place(install, New BPMNIntermediateEvent With {.name = "From sales", .IPCode = "SAL-01", .trigger = "Link", .middlePoint = New Point(200, 100)})
        Return u
    End Function

    ''' <summary>
    ''' Creates a group whose description is the name plus " group". It records the list it belongs
    ''' to and appends itself to that list.
    ''' </summary>
    Private Function AddGroup(u As Universe, list As functionsClass, name As String, abbreviation As String, type As String) As functionClass
        Dim f As New functionClass With {.name = name, .abbreviation = abbreviation, .FunctionType = type, .description = name & " group", .parentFunctionList = list}
        list.add(f)
        Return f
    End Function

    ''' <summary>
    ''' Each process gets a diagram, one pool with a fresh BPMNProcess, and one lane named after the
    ''' group. It is registered on the group through a processWithSubProcessClass entry.
    ''' </summary>
    Private Function AddProcess(f As functionClass, ipCode As String, name As String) As BPMNDiagram
        Dim d As New BPMNDiagram With {.name = name, .IPCode = ipCode, .description = name & " process"}
        Dim pool As New BPMNPool With {.name = name, .process = New BPMNProcess}
        pool.laneCollection.Add(New BPMNLane With {.name = f.name, .middlePoint = New Point(300, 100), .size = New Size(600, 200)})
        d.poolCollection.add(pool)
        f.processes.add(New processWithSubProcessClass With {.diagram = d, .parentFunction = f})
        Return d
    End Function

    ''' <summary>
    ''' Tasks get the default task size and a description of their name plus " step", then go
    ''' through Place.
    ''' </summary>
    Private Function AddTask(d As BPMNDiagram, ipCode As String, name As String, at As Point) As BPMNTask
        Dim t As New BPMNTask With {.IPCode = ipCode, .name = name, .description = name & " step", .middlePoint = at, .size = BPMNSettings.defaultTaskSize}
        Place(d, t)
        Return t
    End Function

    ''' <summary>
    ''' Needs a diagram with at least one pool holding a process and a lane. The object is tied to
    ''' the first pool, its process and its first lane, and is added to that process's objects.
    ''' </summary>
    Friend Sub Place(d As BPMNDiagram, o As BPMNGraphicalObject)
        Dim pool As BPMNPool = d.poolCollection.first
        o.BPMNDiagram = d
        o.isContainedInPool = pool
        o.isContainedInProcess = pool.process
        o.isContainedInLaneOfPool = pool.laneCollection.first
        pool.process.graphicalObjects.Add(o)
    End Sub

    ''' <summary>
    ''' A new file name in a fresh temporary folder.
    ''' </summary>
    Friend Function NewFile(name As String) As String
        ' The "N" format gives the Guid as 32 digits without hyphens. Each call gets its own
        ' folder, so tests never share or overwrite a file.
        Dim folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Return Path.Combine(folder, name)
    End Function

    ''' <summary>
    ''' The cells of a saved sheet as text, row by row, read back with NPOI; empty cells are "".
    ''' </summary>
    Friend Function ReadSheet(file As String, Optional sheetName As String = Nothing) As List(Of String())
        Dim rows As New List(Of String())
        Using stream As New FileStream(file, FileMode.Open, FileAccess.Read)
            Dim book As NPOI.SS.UserModel.IWorkbook = NPOI.SS.UserModel.WorkbookFactory.Create(stream)
            ' With no sheet name the active sheet is read, which is the only sheet in a workbook
            ' from WriteSheet.
            Dim sheet As NPOI.SS.UserModel.ISheet = If(sheetName Is Nothing, book.GetSheetAt(book.ActiveSheetIndex), book.GetSheet(sheetName))
            ' Using the invariant culture keeps number and date text the same on any machine's
            ' regional settings.
            Dim formatter As New NPOI.SS.UserModel.DataFormatter(Globalization.CultureInfo.InvariantCulture)
            ' LastRowNum is the zero-based index of the last row, so the loop includes it. A row
            ' missing from the sheet becomes an empty array, so row positions are kept.
            For r As Integer = 0 To sheet.LastRowNum
                Dim row As NPOI.SS.UserModel.IRow = sheet.GetRow(r)
                Dim cells As New List(Of String)
                If row IsNot Nothing Then
                    ' LastCellNum is one past the last cell index, hence the -1. Cells missing
                    ' within the row are formatted as "".
                    For c As Integer = 0 To row.LastCellNum - 1
                        cells.Add(formatter.FormatCellValue(row.GetCell(c)))
                    Next
                End If
                rows.Add(cells.ToArray)
            Next
        End Using
        Return rows
    End Function

    ''' <summary>
    ''' Writes rows of text into a new .xlsx workbook with one sheet, as a user's edited workbook.
    ''' </summary>
    Friend Function WriteSheet(name As String, sheetName As String, ParamArray rows As String()()) As String
        Dim file As String = NewFile(name)
        Dim book As New NPOI.XSSF.UserModel.XSSFWorkbook
        Dim sheet As NPOI.SS.UserModel.ISheet = book.CreateSheet(sheetName)
        For r As Integer = 0 To rows.Length - 1
            Dim row As NPOI.SS.UserModel.IRow = sheet.CreateRow(r)
            For c As Integer = 0 To rows(r).Length - 1
                ' Empty strings create no cell. So {"a","","b"} reads back as {"a","","b"}, but
                ' {"a",""} reads back as {"a"}, because the row ends at its last created cell.
                If rows(r)(c) <> "" Then row.CreateCell(c).SetCellValue(rows(r)(c))
            Next
        Next
        ' FileMode.Create makes the file in the fresh folder from NewFile. The path is returned so
        ' the job under test can open it.
        Using stream As New FileStream(file, FileMode.Create)
            book.Write(stream)
        End Using
        Return file
    End Function

End Module
