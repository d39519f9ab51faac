Imports System.IO
Imports BPMN
Imports BPMN.additionalInfo
Imports UniverseCollector
Imports Xunit

''' <summary>
''' The import jobs, each started as a caller starts it on a workbook laid out as its export
''' writes it, with rows edited as a user would.
''' </summary>
Public Class ImportTests

    ''' <summary>
    ''' Header shared by the roles, data element, collaboration and software sheets: four group and
    ''' process columns, then two task levels that repeat the same column names, so the importers
    ''' must read those columns by position rather than by name.
    ''' </summary>
    Private Shared ReadOnly PathHeader As String() = {"Process Group Abbreviation", "Process Group Name", "Process IP Code", "Process Name",
        "Task/Subprocess IP Code", "Task/Subprocess/Gateway Name", "Task/Subprocess IP Code", "Task/Subprocess/Gateway Name"}
    ''' <summary>
    ''' Path to the top-level task "1" of SAL-01, with both second-level cells empty so that the row
    ''' ends at the first level.
    ''' </summary>
    Private Shared ReadOnly Receive As String() = {"SAL", "Sales", "SAL-01", "Order to cash", "1", "Receive order", "", ""}
    ''' <summary>
    ''' Path to the nested task "2-1" "Pack" inside "Ship" "2", so that rows using it reach an
    ''' activity one level down.
    ''' </summary>
    Private Shared ReadOnly Pack As String() = {"SAL", "Sales", "SAL-01", "Order to cash", "2", "Ship", "2-1", "Pack"}

    ''' <summary>
    ''' Appends the job's own columns to a path row, giving the layout Row(path, details...) that
    ''' each test sheet below uses.
    ''' </summary>
    Private Shared Function Row(path As String(), ParamArray details As String()) As String()
        Return path.Concat(details).ToArray
    End Function

    ''' <summary>
    ''' Looks up an activity by exact IP code in the universe's first diagram, which the
    ''' decomposition test shows is the SAL-01 diagram, because its description is "Orders to
    ''' payment".
    ''' </summary>
    Private Shared Function Activity(u As Universe, ipCode As String) As BPMNActivityObject
        Return u.getAllDiagramsInUniverse()(0).getAllTasksAndSubprocessesInDiagram().getFromIPCode(ipCode)
    End Function

    <Fact>
    Public Sub ScopeImportSetsScopeOfGroupsAndProcesses()
        ' Upper- and lower-case marks both count. The untyped Sales row marks Phase 3, but the
        ' assertion expects Scope1 from the Operations row, and IT's only mark is under "Not in
        ' scope".
        Dim file As String = TestUniverse.WriteSheet("Scope.xlsx", "Scoping",
            {"Process Type", "IP Code", "Process Name", "Phase 1", "Phase 2", "Phase 3", "Not in scope", "Undefined"},
            {"", "SAL", "Sales", "", "", "x"},
            {"Operations", "SAL", "Sales", "X"},
            {"Operations", "SAL-01", "Order to cash", "", "x"},
            {"Infrastructure", "IT", "IT", "", "", "", "X"})
        Dim u As Universe = TestUniverse.Build()

        ' Unlike the other importers, this one takes the file and universe in its constructor, and
        ' parseFile needs no arguments.
        Call New Excel_Interface.visitAndParseExcelXLSFilesWithScope(file, u).parseFile()

        Assert.Equal("Scope1", u.valueChain.getFunctionFromName("Sales").scope)
        Assert.Equal("Scope2", u.valueChain.getFunctionFromName("Sales").processes.item(0).scope)
        ' IT-01 has no row in the sheet, yet the test still expects its scope to be "Scope9" after
        ' the import.
        Assert.Equal("Scope0", u.valueChain.getFunctionFromName("IT").scope)
        Assert.Equal("Scope9", u.valueChain.getFunctionFromName("IT").processes.item(0).scope)
    End Sub

    <Fact>
    Public Sub ProcessDecompositionImportAddsGroupsProcessesTasksAndGatewaysAndCountsThem()
        ' The task columns repeat with a description after each name. A row leaves the second
        ' level empty to stop at the first, and the IP code cell may hold "Gateway" instead of a
        ' code.
        Dim header As String() = {"Process Type", "Process Group Abbreviation", "Process Group Name", "Process Group Description", "Process IP Code", "Process Name", "Process Description",
            "Task/Subprocess IP Code", "Task/Subprocess/Gateway Name", "Task/Subprocess/Gateway Description", "Task/Subprocess IP Code", "Task/Subprocess/Gateway Name", "Task/Subprocess/Gateway Description", "IP ID"}
        ' Data rows sit on sheet rows 2 to 7. Invoice "3" appears once alone and once with child
        ' "3-1", so the second row must turn the task into a subprocess. The HR row on sheet row 7
        ' uses the type "operation", which matches no function type.
        Dim file As String = TestUniverse.WriteSheet("Decomposition.xlsx", "Process Decomposition - All Lev", header,
            {"Operations", "SAL", "Sales", "Selling", "SAL-01", "Order to cash", "Orders to payment", "1", "Receive order", "Take the order"},
            {"Operations", "SAL", "Sales", "Selling", "SAL-01", "Order to cash", "Orders to payment", "3", "Invoice", "Send the invoice"},
            {"Operations", "SAL", "Sales", "Selling", "SAL-01", "Order to cash", "Orders to payment", "3", "Invoice", "Send the invoice", "3-1", "Print", "Print it"},
            {"Operations", "SAL", "Sales", "Selling", "SAL-01", "Order to cash", "Orders to payment", "Gateway", "Sent?", ""},
            {"Operations", "FIN", "Finance", "Finance group", "FIN-01", "Close books", "Month end", "1", "Reconcile", ""},
            {"operation", "HR", "Staff", "", "HR-01", "Hire", "", "1", "Interview", ""})
        Dim u As Universe = TestUniverse.Build()
        ' The importer is kept in a variable because its statistics report is read after parsing.
        Dim importer As New Excel_Interface.ImportProcessDecompositionExcelFile()

        ' ParseFile takes the path and the universe to change; the report lists the rows that
        ' failed rather than throwing on them.
        importer.ParseFile(file, u)

        Assert.Equal("Take the order", Activity(u, "1").description)
        Assert.Equal("Orders to payment", u.getAllDiagramsInUniverse()(0).description)
        Assert.Equal("Selling", u.valueChain.getFunctionFromName("Sales").description)
        ' The later Invoice row gives task "3" the child "Print", so the activity found by code
        ' "3" must now be a BPMNSubProcess that holds exactly one graphical object.
        Dim invoice As BPMNActivityObject = Activity(u, "3")
        Assert.IsType(Of BPMNSubProcess)(invoice)
        Assert.Equal("Send the invoice", invoice.description)
        Assert.Equal("Print", CType(invoice, BPMNSubProcess).graphicalObjects.Cast(Of BPMNGraphicalObject).Single.name)
        ' A gateway row is found by its name, because it carries no IP code.
        Dim sent As BPMNGateway = u.getAllDiagramsInUniverse()(0).getAllGatewaysInDiagram().getFromName("Sent?")
        ' A newly added gateway must not be placed on top of an existing shape, so its middle
        ' point must differ from Invoice's.
        Assert.NotEqual(invoice.middlePoint, sent.middlePoint)
        Dim finance As functionClass = u.valueChain.operationalFunctions.getFunctionFromAbbreviation("FIN")
        Assert.Equal("Close books", finance.getProcessFromExactIPCode("FIN-01").name)
        Dim reconcile As BPMNActivityObject = finance.processes.item(0).diagram.getAllTasksAndSubprocessesInDiagram().getFromIPCode("1")
        Assert.Equal("Reconcile", reconcile.name)
        ' The FIN group and its process are new to the universe, so the importer creates their
        ' diagram and must place Reconcile away from the origin.
        Assert.NotEqual(New Drawing.Point(0, 0), reconcile.middlePoint)

        Dim report As String = importer.GenerateStatisticsReport().ToString()
        ' Five of the six data rows count as processed. The failing HR row is left out, and the
        ' two processes are SAL-01 and FIN-01.
        Assert.Matches("Number Of Rows Processed\r?\n.*\r?\nNumber Of Occurrences: 5", report)
        Assert.Matches("Processes Processed\r?\n.*\r?\nNumber Of Occurrences: 2", report)
        Assert.Matches("Gateways Processed\r?\n.*\r?\nNumber Of Occurrences: 1", report)
        ' Errors are keyed by sheet row, header included, so the sixth data row is reported as row
        ' 7.
        Assert.Matches("ERROR AT ROW 7\*\* - .*Failed to create a new cached instance object for ProcessGroup", report)
    End Sub

    <Fact>
    Public Sub RolesImportUpdatesRaciFlagsAndAddsRoles()
        ' The Swimlane and IP ID columns are in the header, but every row leaves them empty.
        Dim header As String() = PathHeader.Concat({"Functional Group", "Role", "RACI Property", "Swimlane", "IP ID"}).ToArray
        ' The RACI cell can hold several words at once, as "Responsible Accountable" shows, and
        ' the Clerk at task "1" appears on two rows.
        Dim file As String = TestUniverse.WriteSheet("Roles.xlsx", "Roles", header,
            Row(Receive, "Sales", "Clerk", "Responsible"),
            Row(Receive, "Sales", "Clerk", "Responsible Accountable"),
            Row(Pack, "Sales", "Clerk", "Accountable"),
            Row(Receive, "Sales", "Manager", "Consulting"),
            Row(Pack, "Warehouse", "Packer", "Responsible"),
            Row({"SAL", "Sales", "SAL-01", "Order to cash", "2", "Ship", "", ""}, "Transport", "Driver", "Responsible"))
        Dim u As Universe = TestUniverse.Build()
        Dim importer As New Excel_Interface.ImportRolesExcelFiles()

        importer.ParseFile(file, u)

        ' Flags are kept per activity, functional group and role. Here they are read under group
        ' "Sales" with an empty second key.
        Dim sales As functionalGroupItemClass = Activity(u, "1").roles.getFunctionalGroupItem("Sales", "")
        Dim clerk As functionalGroupItemClass.roleItemClass = sales.retrieveRoleFromName("Clerk")
        Assert.True(clerk.responsible And clerk.accountable)
        Assert.False(clerk.information)
        Assert.True(sales.retrieveRoleFromName("Manager").consulting)
        Assert.True(Activity(u, "2-1").roles.getFunctionalGroupItem("Warehouse", "").retrieveRoleFromName("Packer").responsible)
        ' The Clerk's flags at "2-1" come only from the Pack row, and they stay apart from the
        ' Clerk's flags at "1".
        Dim packClerk As functionalGroupItemClass.roleItemClass = Activity(u, "2-1").roles.getFunctionalGroupItem("Sales", "").retrieveRoleFromName("Clerk")
        Assert.True(packClerk.accountable And Not packClerk.responsible)
        ' A path whose second level is empty ends at "Ship", so the Driver is added to subprocess
        ' "2" itself.
        Assert.True(Activity(u, "2").roles.getFunctionalGroupItem("Transport", "").retrieveRoleFromName("Driver").responsible)
        ' All six rows count, including the repeated Clerk row that only updates the existing
        ' role.
        Assert.Matches("Number Of Rows Processed\r?\n.*\r?\nNumber Of Occurrences: 6", importer.GenerateStatisticsReport().ToString())
    End Sub

    <Fact>
    Public Sub DataElementsImportUpdatesCrudFlagsAndAddsElements()
        ' The CRUD cell, like the RACI cell, can name several flags in one row.
        Dim header As String() = PathHeader.Concat({"Data Element", "CRUD Property", "IP ID"}).ToArray
        Dim file As String = TestUniverse.WriteSheet("DataElements.xlsx", "Data Elements", header,
            Row(Receive, "Customer", "Read"),
            Row(Receive, "Customer", "Read Update"),
            Row(Receive, "Order", "Create"))
        Dim u As Universe = TestUniverse.Build()
        Dim importer As New Excel_Interface.ImportDataElementsExcelFiles()

        importer.ParseFile(file, u)

        ' After "Read" and then "Read Update" on the same element, the test expects read and
        ' update to be set and create to stay unset.
        Dim customer As dataItemClass = Activity(u, "1").dataElements.getDataElementFromName("Customer")
        Assert.False(customer.create)
        Assert.True(customer.read And customer.update)
        Assert.True(Activity(u, "1").dataElements.getDataElementFromName("Order").create)
        ' A new element is registered in the diagram's own allDataElements as well as on the
        ' activity.
        Assert.NotNull(u.getAllDiagramsInUniverse()(0).allDataElements.getDataElementFromName("Order"))
        Assert.Matches("Number Of Rows Processed\r?\n.*\r?\nNumber Of Occurrences: 3", importer.GenerateStatisticsReport().ToString())
    End Sub

    <Fact>
    Public Sub CollaborationImportAddsCollaborationWithItsHyperlink()
        ' The Hyperlink cell is matched by its position after Collaboration, and Description
        ' follows it.
        Dim header As String() = PathHeader.Concat({"Collaboration", "Hyperlink", "Description", "IP ID"}).ToArray
        Dim file As String = TestUniverse.WriteSheet("Collaboration.xlsx", "Collaboration", header,
            Row(Pack, "Chat", "http://chat:81/pack", "Packing chat"))
        Dim u As Universe = TestUniverse.Build()

        Call New Excel_Interface.ImportCollaborationExcelFile().ParseFile(file, u)

        Dim chat As collaborationItemClass = Activity(u, "2-1").collaboration.getCollaboration("Chat")
        Assert.Equal("Packing chat", chat.description)
        ' The stored link must equal the cell text exactly, port and path included.
        Assert.Equal("http://chat:81/pack", chat.fullHyperlink)
    End Sub

    <Fact>
    Public Sub SoftwareImportAddsPackageWithSolutionAndApplication()
        ' Solution and Application form a hierarchy below the package, and the remaining columns
        ' describe the package.
        Dim header As String() = PathHeader.Concat({"Software Package", "Solution", "Application", "Hyperlink", "Command Line", "System Components", "Customization Level", "Description", "IP ID"}).ToArray
        Dim file As String = TestUniverse.WriteSheet("Software.xlsx", "Software", header,
            Row(Pack, "WMS", "Stock", "Picking", "http://wms/pick", "wms.exe", "Scanner", "Low", "Warehouse system"),
            Row(Receive, "ERP", "", "Orders"))
        Dim u As Universe = TestUniverse.Build()
        Dim importer As New Excel_Interface.ImportSoftwareExcelFile()

        importer.ParseFile(file, u)

        Dim wms As softwareSupportItemClass = Activity(u, "2-1").softwareSupport.getSoftwareItem("WMS")
        Assert.Equal("wms.exe", wms.commandLine)
        Assert.Equal("Warehouse system", wms.description)
        Assert.True(wms.solutions.getSolution("Stock", "").applicationExist("Picking"))
        ' The ERP row names an application with an empty solution. That row is reported with this
        ' message instead of aborting the import.
        Assert.Contains("Application may not be specified without a Solution being specified.", importer.GenerateStatisticsReport().ToString())
    End Sub

    <Fact>
    Public Sub UserDefinedFieldsImportSetsFieldValues()
        ' This sheet names its columns "Task/Subprocess Name" without "Gateway", and the extra
        ' "Cost" column holds the field values.
        Dim header As String() = {"Process Group Abbreviation", "Process Group Name", "Process IP Code", "Process Name",
            "Task/Subprocess IP Code", "Task/Subprocess Name", "Task/Subprocess IP Code", "Task/Subprocess Name", "Cost", "IP ID"}
        Dim file As String = TestUniverse.WriteSheet("UserDefinedFields.xlsx", "Tasks and Subprocesses", header,
            {"SAL", "Sales", "SAL-01", "Order to cash", "1", "Receive order", "", "", "15"},
            {"IT", "IT", "IT-01", "Install", "1", "Install", "", "", "7"},
            {"SAL", "Sales", "SAL-01", "Order to cash", "2", "Ship", "2-1", "Pack", "3"})
        Dim u As Universe = TestUniverse.Build()

        Call New Excel_Interface.ImportUserDefinedFieldsExcelFile().ParseFile(file, u)

        ' The Cost values are read back from the user-defined field with id "U1", as a string.
        Assert.Equal("15", Activity(u, "1").userDefinedFields.retrieveFromId("U1").propertyValue)
        Assert.Equal("3", Activity(u, "2-1").userDefinedFields.retrieveFromId("U1").propertyValue)
        ' The IT row resolves through its own group and process, so its value lands in IT-01's
        ' diagram and not in the first diagram.
        Dim install As BPMNActivityObject = u.valueChain.getFunctionFromName("IT").processes.item(0).diagram.getAllTasksAndSubprocessesInDiagram().getFromIPCode("1")
        Assert.Equal("7", install.userDefinedFields.retrieveFromId("U1").propertyValue)
    End Sub

    <Fact>
    Public Sub ImportErrorPathsAreRecordedInTheReport()
        Dim header As String() = PathHeader.Concat({"Functional Group", "Role", "RACI Property"}).ToArray
        ' One row names an unknown process code, and the other a known code with a misspelled
        ' process name, so each takes a different error path.
        Dim unknownProcess As String = TestUniverse.WriteSheet("Roles.xlsx", "Roles", header,
            {"SAL", "Sales", "SAL-99", "Nowhere", "1", "Receive order", "", "", "Sales", "Clerk", "Accountable"},
            {"SAL", "Sales", "SAL-01", "Order to kash", "1", "Receive order", "", "", "Sales", "Clerk", "Responsible"})
        Dim importer As New Excel_Interface.ImportRolesExcelFiles()
        ' The same importer object is used for both files. The first file's sheet name is not
        ' "Roles", so the whole file is rejected and the name is quoted in the report.
        Dim wrongSheet As String = TestUniverse.WriteSheet("Roles.xlsx", "Rollen", header, Row(Receive, "Sales", "Clerk", "Accountable"))
        importer.ParseFile(wrongSheet, TestUniverse.Build())
        Assert.Contains("Worksheet name ""Rollen"" is invalid", importer.GenerateStatisticsReport().ToString())

        ' Each parse gets a fresh universe, so the second one does not see any changes from the
        ' first.
        importer.ParseFile(unknownProcess, TestUniverse.Build())
        Dim report As String = importer.GenerateStatisticsReport().ToString()
        Assert.Matches("NonExistentProcessErrorStatistics\r?\n.*\r?\n-+\r?\nMessage: SAL-99 Nowhere was not found", report)
        ' Errors give their position as [row, column] with the header counted as row 1, so the
        ' unknown code in "Process IP Code" on the first data row is at [2,3].
        Assert.Contains("Sheet [Row,Column]: [2,3]", report)
        Assert.Matches("ProcessObjectNameMismatchProcessErrorStatistics\r?\n.*\r?\n-+\r?\nMessage: SAL-01 has a different name", report)
    End Sub

    <Fact>
    Public Sub ImportRefusesAMissingFileBeforeOpeningIt()
        Dim importer As New Excel_Interface.ImportRolesExcelFiles()
        ' Empty, Nothing and nonexistent paths must all raise ArgumentException before any
        ' workbook is opened.
        Assert.Throws(Of ArgumentException)(Sub() importer.ParseFile("", TestUniverse.Build()))
        Assert.Throws(Of ArgumentException)(Sub() importer.ParseFile(Nothing, TestUniverse.Build()))
        Assert.Throws(Of ArgumentException)(Sub() importer.ParseFile(TestUniverse.NewFile("Missing.xlsx"), TestUniverse.Build()))
    End Sub

    <Fact>
    Public Sub ImportOfAFileThatIsNoWorkbookKeepsItsErrorAndRestoresTheCulture()
        Dim file As String = TestUniverse.NewFile("Roles.xlsx")
        IO.File.WriteAllText(file, "not a workbook")
        ' The test switches to a different culture to check that the importer leaves the thread's
        ' culture as it found it, even when the file cannot be read as a workbook.
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("nl-NL")
        Try
            ' Whatever the failure is, it must surface as the importer's own exception rather than
            ' a NullReferenceException.
            Dim thrown As Exception = Record.Exception(Sub() Call New Excel_Interface.ImportRolesExcelFiles().ParseFile(file, TestUniverse.Build()))
            Assert.IsNotType(Of NullReferenceException)(thrown)
            Assert.Equal("nl-NL", Threading.Thread.CurrentThread.CurrentCulture.Name)
        Finally
            ' The original culture is put back even if an assertion fails, so later tests on this
            ' thread run under it.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

End Class
