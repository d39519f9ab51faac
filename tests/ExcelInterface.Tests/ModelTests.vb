Imports System.Drawing
Imports BPMN
Imports UniverseCollector
Imports Xunit

''' <summary>
''' The rules of the model that the jobs rest on, checked on the small test universe.
''' </summary>
Public Class ModelTests

    Private Shared Function salesDiagram(ByVal u As Universe) As BPMNDiagram
        Return u.getProcessFromExactIPCode("SAL-01").diagram
    End Function

    ''' <summary>
    ''' Depth counts nesting, not subprocesses: sibling subprocesses give 1, a subprocess inside
    ''' one gives 2; the universe adds the group and process levels.
    ''' </summary>
    <Fact>
    Public Sub HierarchyDepthCountsNestedSubprocesses()
        Dim u As Universe = TestUniverse.Build()
        Dim d As BPMNDiagram = salesDiagram(u)
        Assert.Equal(0, u.getProcessFromExactIPCode("IT-01").diagram.getMaxHierarchyDepth())
        d.getTaskFromIPCode("1").convertToSubnet()
        Assert.Equal(1, d.getMaxHierarchyDepth(0, Nothing))
        Assert.Equal(3, u.getMaxHierarchyDepth)

        Dim pack As BPMNSubProcess = d.getTaskFromIPCode("2-1").convertToSubnet()
        pack.graphicalObjects.Add(New BPMNTask With {.IPCode = "2-1-1", .name = "Label", .BPMNDiagram = d, .isContainedInSubProcess = pack})
        Assert.Equal(2, d.getMaxHierarchyDepth(0))
        Assert.Equal(4, u.getMaxHierarchyDepth)
    End Sub

    <Fact>
    Public Sub LookupByIPCodeIsExactNotPrefix()
        Dim u As Universe = TestUniverse.Build()
        Dim d As BPMNDiagram = salesDiagram(u)
        Assert.Equal("Pack", d.getTaskFromIPCode("2-1").name)
        Assert.Null(d.getTaskFromIPCode("2"))
        Assert.Null(d.getTaskFromIPCode("2-"))
        Dim activities As Collections.BPMNActivityObjects = d.getAllTasksAndSubprocessesInDiagram
        Assert.Equal("Ship", activities.getFromIPCode("2").name)
        Assert.Null(activities.getFromIPCode("2-"))
        Assert.Equal("Order to cash", u.getProcessFromExactIPCode("SAL-01").name)
        Assert.Null(u.getProcessFromExactIPCode("SAL"))
        Assert.Null(u.getProcessFromExactIPCode("SAL-0"))
        Assert.Null(u.getProcessFromExactIPCode("SAL-01-1"))
    End Sub

    <Theory>
    <InlineData("1")>
    <InlineData("2-1")>
    Public Sub ConvertToSubnetKeepsIdAndPositionAndIsFoundById(ByVal ipCode As String)
        Dim d As BPMNDiagram = salesDiagram(TestUniverse.Build())
        Dim task As BPMNTask = d.getTaskFromIPCode(ipCode)

        Dim subProcess As BPMNSubProcess = task.convertToSubnet()

        Assert.Equal(task.id, subProcess.id)
        Assert.Equal(task.middlePoint, subProcess.middlePoint)
        Assert.Same(subProcess, d.getGraphicalObject(task.id))
        Assert.Same(subProcess, d.getAllTasksAndSubprocessesInDiagram.getFromIPCode(ipCode))
        Assert.Null(d.getTaskFromIPCode(ipCode))
    End Sub

    ''' <summary>
    ''' The roles export names the first lane whose box holds the shape's middle point: of the
    ''' diagram's first pool for a top-level shape, of the subprocess's own pool for a nested one.
    ''' </summary>
    <Fact>
    Public Sub RolesExportPicksTheLaneHoldingTheMiddlePoint()
        Dim u As Universe = TestUniverse.Build()
        Dim d As BPMNDiagram = salesDiagram(u)
        Dim ship As BPMNSubProcess = d.getSubProcessesFromIPCode("2")
        ship.middlePoint = New Point(60, 300)
        ship.pool.laneCollection.Add(New BPMNLane With {.name = "Packing", .middlePoint = New Point(100, 50), .size = New Size(200, 100)})
        d.getAllGatewaysInDiagram.getFromName("Paid?").middlePoint = New Point(700, 100)
        Dim file As String = TestUniverse.NewFile("Roles.xlsx")

        Call New Excel_Interface.visitAndCreateExcelXLSFilesRoles(file, "", "").visitUniverse(u)

        Dim rows As List(Of String()) = TestUniverse.ReadSheet(file)
        Dim laneColumn As Integer = Array.IndexOf(rows(0), "Swimlane")
        ' A shape's first row is its own: the rows of a nested shape follow its subprocess's.
        Dim laneOf = Function(name As String) rows.First(Function(r) r.Contains(name)).ElementAtOrDefault(laneColumn)
        Assert.Equal("Sales", laneOf("Receive order"))
        Assert.Equal("Warehouse", laneOf("Ship"))
        Assert.Equal("Packing", laneOf("Pack"))
        Assert.Equal("", laneOf("Paid?"))
    End Sub

    <Fact>
    Public Sub FunctionTypePicksTheGroupsOfThatType()
        Dim chain As valueChainClass = TestUniverse.Build().valueChain
        Assert.Same(chain.operationalFunctions, chain.getFunctionsFromFunctionType("Operations"))
        Assert.Same(chain.infrastructureFunctions, chain.getFunctionsFromFunctionType("Infrastructure"))
        Assert.Same(chain.collaborativeFunctions, chain.getFunctionsFromFunctionType("Collaborative"))
        Assert.Equal("IT-01", chain.getFunctionsFromFunctionType("Infrastructure").getAllDiagramsInFunctions.Single.IPCode)
        Assert.Equal(0, chain.getFunctionsFromFunctionType("operations").count)
    End Sub

End Class
