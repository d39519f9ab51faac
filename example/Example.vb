Imports System.Drawing
Imports System.IO
Imports BPMN
Imports BPMN.additionalInfo
Imports UniverseCollector

''' <summary>
''' The caller's part: builds a small universe, exports its roles and its process decomposition
''' into the folder named on the command line, imports the roles workbook back into a fresh copy
''' of the universe and prints the import statistics report.
''' </summary>
Module Example

    Sub Main(ByVal args() As String)
        If args.Length = 0 Then
            Console.WriteLine("Usage: mono Example.exe <output folder>")
            Return
        End If
        Dim folder As String = Directory.CreateDirectory(args(0)).FullName
        Dim rolesFile As String = Path.Combine(folder, "Roles.xlsx")
        Call New Excel_Interface.visitAndCreateExcelXLSFilesRoles(rolesFile, "", "").visitUniverse(buildUniverse())
        Call New Excel_Interface.visitAndCreateExcelXLSProcessDecomposition(Path.Combine(folder, "ProcessDecomposition.xlsx"), "", "").visitUniverse(buildUniverse())

        Dim importer As New Excel_Interface.ImportRolesExcelFiles()
        importer.ParseFile(rolesFile, buildUniverse())
        Console.WriteLine(importer.GenerateStatisticsReport())
    End Sub

    ''' <summary>
    ''' Group SAL (Operations) with process SAL-01 "Order to cash" in one lane: task 1 "Take order",
    ''' gateway "In stock?", task 2 "Ship" made a subprocess holding task 2-1 "Pack", and task 3
    ''' "Invoice". The Sales group's clerk is responsible for the work, its manager accountable.
    ''' </summary>
    Private Function buildUniverse() As Universe
        Dim u As New Universe
        Dim sales As New functionClass With {.name = "Sales", .abbreviation = "SAL", .FunctionType = "Operations", .parentFunctionList = u.valueChain.operationalFunctions}
        u.valueChain.operationalFunctions.add(sales)
        Dim d As New BPMNDiagram With {.name = "Order to cash", .IPCode = "SAL-01"}
        Dim pool As New BPMNPool With {.name = d.name, .process = New BPMNProcess}
        pool.laneCollection.Add(New BPMNLane With {.name = "Sales", .middlePoint = New Point(400, 100), .size = New Size(800, 200)})
        d.poolCollection.add(pool)
        sales.processes.add(New processWithSubProcessClass With {.diagram = d, .parentFunction = sales})
        d.allRoles.add(salesRoles(False, False))

        place(d, New BPMNTask With {.IPCode = "1", .name = "Take order"}, 100).roles.add(salesRoles(True, False))
        place(d, New BPMNGateway With {.name = "In stock?"}, 200).roles.add(salesRoles(False, True))
        Dim ship As BPMNSubProcess = place(d, New BPMNTask With {.IPCode = "2", .name = "Ship"}, 300).convertToSubnet()
        ship.roles.add(salesRoles(False, True))
        place(d, New BPMNTask With {.IPCode = "2-1", .name = "Pack"}, 100, ship).roles.add(salesRoles(True, False))
        place(d, New BPMNTask With {.IPCode = "3", .name = "Invoice"}, 400).roles.add(salesRoles(True, True))
        Return u
    End Function

    ''' <summary>
    ''' The Sales group with a clerk and a manager and the given flags: responsible for the clerk,
    ''' accountable for the manager.
    ''' </summary>
    Private Function salesRoles(ByVal clerkResponsible As Boolean, ByVal managerAccountable As Boolean) As functionalGroupItemClass
        Dim group As New functionalGroupItemClass(String.Empty) With {.functionalGroup = "Sales"}
        group.addNewRole("Clerk", String.Empty, clerkResponsible)
        group.addNewRole("Manager", String.Empty, False, managerAccountable)
        Return group
    End Function

    ''' <summary>
    ''' Puts the shape in the diagram at x, in the process or inside the given subprocess.
    ''' </summary>
    Private Function place(Of T As BPMNFlowObject)(ByVal d As BPMNDiagram, ByVal shape As T, ByVal x As Integer, Optional ByVal inside As BPMNSubProcess = Nothing) As T
        Dim pool As BPMNPool = d.poolCollection.first
        shape.BPMNDiagram = d
        shape.middlePoint = New Point(x, 100)
        shape.size = If(TypeOf shape Is BPMNGateway, BPMNSettings.defaultGateWaySize, BPMNSettings.defaultTaskSize)
        shape.isContainedInPool = pool
        shape.isContainedInLaneOfPool = pool.laneCollection.first
        If inside Is Nothing Then
            shape.isContainedInProcess = pool.process
            pool.process.graphicalObjects.Add(shape)
        Else
            shape.isContainedInSubProcess = inside
            inside.graphicalObjects.Add(shape)
        End If
        Return shape
    End Function

End Module
