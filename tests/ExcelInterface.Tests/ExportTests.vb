Imports System.IO
Imports Excel_Interface
Imports NPOI.SS.UserModel
Imports UniverseCollector
Imports Xunit

''' <summary>
''' The ten export jobs, each started the way a caller starts it on the test universe, with
''' the saved workbook read back. CancelButtonTest is one flag for all exporters, so the tests stay
''' in this one class and run one at a time.
''' </summary>
Public Class ExportTests

    ''' <summary>
    ''' Header of the element columns that several exporters share: group, process, then two nesting
    ''' levels of task or subprocess, each level as an IP code and a name pair.
    ''' </summary>
    Private Shared ReadOnly ElementColumns() As String = {"Process Group Abbreviation", "Process Group Name", "Process IP Code", "Process Name",
                                                          "Task/Subprocess IP Code", "Task/Subprocess/Gateway Name", "Task/Subprocess IP Code", "Task/Subprocess/Gateway Name"}
    ''' <summary>
    ''' One expected data row under ElementColumns: the "Receive order" task at the first nesting
    ''' level, with both second-level cells empty, so it fills exactly the eight shared columns.
    ''' </summary>
    Private Shared ReadOnly ReceiveOrder() As String = {"SAL", "Sales", "SAL-01", "Order to cash", "1", "Receive order", "", ""}

    ''' <summary>
    ''' Builds an expected row as a shared prefix followed by the exporter's own columns, e.g.
    ''' Cat(ReceiveOrder, "Customer", "Create Read") gives ten cells.
    ''' </summary>
    Private Shared Function Cat(ByVal first() As String, ByVal ParamArray rest() As String) As String()
        Return first.Concat(rest).ToArray
    End Function

    ''' <summary>
    ''' The saved workbook itself, for sheet names and formatting.
    ''' </summary>
    Private Shared Function Book(ByVal file As String) As IWorkbook
        ' FileMode.Open throws when the export wrote no file, so a missing workbook fails the
        ' calling test here. WorkbookFactory.Create accepts both the .xls and the .xlsx outputs.
        Using stream As New FileStream(file, FileMode.Open, FileAccess.Read)
            Return WorkbookFactory.Create(stream)
        End Using
    End Function

    ''' <summary>
    ''' The first process of the first operational group; the assertions below treat it as SAL-01
    ''' "Order to cash" in the Sales group.
    ''' </summary>
    Private Shared Function SalesProcess(ByVal u As Universe) As processWithSubProcessClass
        Return u.valueChain.operationalFunctions.item(0).processes.item(0)
    End Function

    <Fact>
    Public Sub ScopeSheetShadesGroupRowsAndMarksEachScope()
        ' The three scopes hit three different columns: the group's "Scope1" matches the scope
        ' passed to the exporter and is marked under Phase 1, the process's "Scope0" lands under
        ' "Not in scope", and the infrastructure group's empty scope lands under "Undefined".
        Dim u As Universe = TestUniverse.Build()
        u.valueChain.operationalFunctions.item(0).scope = "Scope1"
        SalesProcess(u).scope = "Scope0"
        u.valueChain.infrastructureFunctions.item(0).scope = ""
        Dim file As String = TestUniverse.NewFile("Scope.xlsx")

        Call New visitAndCreateExcelXLSFileOfTheScope(file, "Scope1", "", "").visitUniverse(u)

        Dim sheet As ISheet = Book(file).GetSheetAt(0)
        Assert.Equal("Scoping", sheet.SheetName)
        Dim rows As List(Of String()) = TestUniverse.ReadSheet(file)
        Assert.Equal({"Process Type", "IP Code", "Process Name", "Phase 1", "Phase 2", "Phase 3", "Not in scope", "Undefined"}, rows(0))
        ' The group row ends at its X in Phase 1 (index 3), so no cells follow it in the expected
        ' array.
        Assert.Equal({"Operations", "SAL", "Sales", "X"}, rows(1))
        Assert.Equal({"Operations", "SAL-01", "Order to cash", "", "", "", "X"}, rows(2))
        Assert.Equal({"Infrastructure", "IT", "IT", "", "", "", "", "X"}, rows(3))
        Assert.Equal({"Infrastructure", "IT-01", "Install", "", "", "", "", "X"}, rows(4))
        ' Group rows are shaded and process rows are not. All three fill components are equal, so
        ' the expected colour does not depend on the byte order of Excel's BBGGRR colour value.
        Assert.Equal(New Byte() {211, 211, 211}, sheet.GetRow(1).GetCell(0).CellStyle.FillForegroundColorColor.RGB)
        Assert.Equal(FillPattern.NoFill, sheet.GetRow(2).GetCell(0).CellStyle.FillPattern)
    End Sub

    <Fact>
    Public Sub CollaborationSheetHasARowPerCollaboration()
        Dim file As String = TestUniverse.NewFile("Collaboration.xls")

        ' The .xls name makes the save produce the HSSF format, so this test also covers the older
        ' file type.
        Call New visitAndCreateExcelXLSFilesCollaboration(file, "", "").visitUniverse(TestUniverse.Build())

        Assert.Equal("Collaboration", Book(file).GetSheetName(0))
        Dim rows As List(Of String()) = TestUniverse.ReadSheet(file)
        Assert.Equal(Cat(ElementColumns, "Collaboration", "Hyperlink", "Description", "IP ID"), rows(0))
        Assert.Equal(Cat(ReceiveOrder, "Team site", "http://team/sales", "Sales team"), rows(1))
        ' Six rows in all: the header plus five collaboration rows.
        Assert.Equal(6, rows.Count)
    End Sub

    <Fact>
    Public Sub DataElementSheetHasCrudWordsAndGatewayIds()
        Dim u As Universe = TestUniverse.Build()
        Dim file As String = TestUniverse.NewFile("DataElements.xlsx")

        Call New visitAndCreateExcelXLSFilesDataElements(file, "", "").visitUniverse(u)

        Assert.Equal("Data Elements", Book(file).GetSheetName(0))
        Dim rows As List(Of String()) = TestUniverse.ReadSheet(file)
        Assert.Equal(Cat(ElementColumns, "Data Element", "CRUD Property", "IP ID"), rows(0))
        Assert.Equal(Cat(ReceiveOrder, "Customer", "Create Read"), rows(1))
        ' Gateway rows carry the gateway's id in the IP ID column. The id is read from the diagram
        ' because its value is not fixed in the test.
        Assert.Equal({"SAL", "Sales", "SAL-01", "Order to cash", "Gateway", "Paid?", "", "", "", "", SalesProcess(u).diagram.getAllGatewaysInDiagram(0).id}, rows(4))
    End Sub

    <Fact>
    Public Sub HyperlinkSheetHasGroupProcessAndElementRows()
        Dim u As Universe = TestUniverse.Build()
        Dim it As functionClass = u.valueChain.infrastructureFunctions.item(0)
        ' Two links on the IT group, the second without a URL, check that a missing hyperlink
        ' leaves its cell blank while the description is still written (rows 8 and 9).
        it.hyperlinks.add(New BPMN.additionalInfo.hyperlinkItemClass With {.hyperlink = "http://it", .description = "IT home"})
        it.hyperlinks.add(New BPMN.additionalInfo.hyperlinkItemClass With {.description = "IT notes"})
        Dim paid As BPMN.BPMNGateway = SalesProcess(u).diagram.getAllGatewaysInDiagram(0)
        ' This gateway link has only a description, so row 7 has an empty Hyperlink cell before
        ' "Check".
        paid.hyperlinks.add(New BPMN.additionalInfo.hyperlinkItemClass With {.description = "Check"})
        Dim file As String = TestUniverse.NewFile("Hyperlinks.xlsx")

        Call New visitAndCreateExcelXLSFilesHyperlinks(file, "", "").visitUniverse(u)

        Assert.Equal("Hyperlinks", Book(file).GetSheetName(0))
        Dim rows As List(Of String()) = TestUniverse.ReadSheet(file)
        Assert.Equal(Cat(ElementColumns, "Hyperlink", "Description", "IP ID"), rows(0))
        ' Group and process rows appear even without their own hyperlinks, and their expected
        ' arrays stop after the name cells.
        Assert.Equal({"SAL", "Sales"}, rows(1))
        Assert.Equal({"SAL", "Sales", "SAL-01", "Order to cash"}, rows(2))
        Assert.Equal(Cat(ReceiveOrder, "http://doc/order", "Order form"), rows(3))
        Assert.Equal({"SAL", "Sales", "SAL-01", "Order to cash", "Dataobject", "Invoice", "", "", "", "", SalesProcess(u).diagram.getAllDataobjectsInDiagram(0).id}, rows(6))
        Assert.Equal({"SAL", "Sales", "SAL-01", "Order to cash", "Gateway", "Paid?", "", "", "", "Check", paid.id}, rows(7))
        Assert.Equal({"IT", "IT", "", "", "", "", "", "", "http://it", "IT home"}, rows(8))
        Assert.Equal({"IT", "IT", "", "", "", "", "", "", "", "IT notes"}, rows(9))
    End Sub

    <Fact>
    Public Sub ProcessLinkSheetHasOneRowPerLinkEvent()
        Dim file As String = TestUniverse.NewFile("ProcessLinks.xlsx")

        Call New visitAndCreateExcelXLSFilesProcessLinks(file, "", "").visitUniverse(TestUniverse.Build())

        Assert.Equal("Process Links", Book(file).GetSheetName(0))
        Dim rows As List(Of String()) = TestUniverse.ReadSheet(file)
        ' The last column reports whether the linked process links back. SAL-01's "Out" link to
        ' IT-01 is answered by IT-01's "From sales", so it reads Yes, while the subprocess link
        ' "Ask IT" reads No.
        Assert.Equal({"Process IP Code", "Process Name", "Subprocess IP Code", "Subprocess Name", "Input/Output", "Link IP Code", "Link Name", "Description", "Link Reciprocated"}, rows(0))
        Assert.Equal({"SAL-01", "Order to cash", "", "", "Out", "IT-01", "To install", "", "Yes"}, rows(1))
        Assert.Equal({"SAL-01", "Order to cash", "2", "Ship", "", "IT-01", "Ask IT", "", "No"}, rows(2))
        Assert.Equal({"IT-01", "Install", "", "", "", "SAL-01", "From sales", "", "Yes"}, rows(3))
        ' Three link events in the test universe give three data rows under the header.
        Assert.Equal(4, rows.Count)
    End Sub

    <Fact>
    Public Sub RoleSheetHasBoldHeaderRaciWordsAndSwimlane()
        Dim file As String = TestUniverse.NewFile("Roles.xlsx")

        Call New visitAndCreateExcelXLSFilesRoles(file, "", "").visitUniverse(TestUniverse.Build())

        Dim workbook As IWorkbook = Book(file)
        Dim sheet As ISheet = workbook.GetSheetAt(0)
        Assert.Equal("Roles", sheet.SheetName)
        Dim rows As List(Of String()) = TestUniverse.ReadSheet(file)
        Assert.Equal(Cat(ElementColumns, "Functional Group", "Role", "RACI Property", "Swimlane", "IP ID"), rows(0))
        Assert.Equal(Cat(ReceiveOrder, "Sales", "Clerk", "Responsible Information", "Sales"), rows(1))
        Assert.Equal({"SAL", "Sales", "SAL-01", "Order to cash", "2", "Ship", "2-1", "Pack"}, rows(3))
        Assert.True(sheet.GetRow(0).GetCell(0).CellStyle.GetFont(workbook).IsBold)
        Assert.False(sheet.GetRow(1).GetCell(0).CellStyle.GetFont(workbook).IsBold)
        Assert.Equal(CInt(24.29 * 256), sheet.GetColumnWidth(1))
        Assert.True(sheet.PrintSetup.Landscape)
    End Sub

    <Fact>
    Public Sub SoftwareSheetHasARowPerApplication()
        Dim file As String = TestUniverse.NewFile("Software.xlsx")

        Call New visitAndCreateExcelXLSFilesSoftwareMappings(file, "", "").visitUniverse(TestUniverse.Build())

        Assert.Equal("Software", Book(file).GetSheetName(0))
        Dim rows As List(Of String()) = TestUniverse.ReadSheet(file)
        Assert.Equal(Cat(ElementColumns, "Software Package", "Solution", "Application", "Hyperlink", "Command Line", "System Components", "Customization Level", "Description", "IP ID"), rows(0))
        Assert.Equal(Cat(ReceiveOrder, "ERP", "Orders", "Entry", "http://erp:8080/orders", "erp.exe", "", "", "Order entry"), rows(1))
    End Sub

    <Fact>
    Public Sub UserDefinedFieldWorkbookHasSixSheetsWithFieldColumns()
        Dim file As String = TestUniverse.NewFile("UserDefinedFields.xlsx")

        Call New visitAndCreateExcelXLSFilesUserDefinedFields(file, "", "").visitUniverse(TestUniverse.Build())

        Dim workbook As IWorkbook = Book(file)
        Assert.Equal({"Process Groups", "Processes", "Tasks and Subprocesses", "Gateways", "Events", "Data Objects"},
                     Enumerable.Range(0, workbook.NumberOfSheets).Select(Function(i) workbook.GetSheetName(i)))
        Assert.Equal(0, workbook.ActiveSheetIndex)
        Assert.Equal({"Process Group Abbreviation", "Process Group Name", "Process IP Code", "Process Name", "Owner", "IP ID"}, TestUniverse.ReadSheet(file, "Processes")(0))
        Dim rows As List(Of String()) = TestUniverse.ReadSheet(file, "Tasks and Subprocesses")
        Assert.Equal({"Process Group Abbreviation", "Process Group Name", "Process IP Code", "Process Name", "Task/Subprocess IP Code", "Task/Subprocess Name",
                      "Task/Subprocess IP Code", "Task/Subprocess Name", "Cost", "IP ID"}, rows(0))
        Assert.Equal(Cat(ReceiveOrder, "12"), rows(1))
    End Sub

    <Fact>
    Public Sub DecompositionSheetHasGroupProcessAndNestedRows()
        Dim file As String = TestUniverse.NewFile("ProcessDecomposition.xls")

        Call New visitAndCreateExcelXLSProcessDecomposition(file, "", "").visitUniverse(TestUniverse.Build())

        Assert.Equal("Process Decomposition - All Lev", Book(file).GetSheetName(0))
        Dim rows As List(Of String()) = TestUniverse.ReadSheet(file)
        Assert.Equal({"Process Type", "Process Group Abbreviation", "Process Group Name", "Process Group Description", "Process IP Code", "Process Name", "Process Description",
                      "Task/Subprocess IP Code", "Task/Subprocess/Gateway Name", "Task/Subprocess/Gateway Description",
                      "Task/Subprocess IP Code", "Task/Subprocess/Gateway Name", "Task/Subprocess/Gateway Description", "IP ID"}, rows(0))
        Assert.Equal({"Operations", "SAL", "Sales", "Sales group"}, rows(1))
        Assert.Equal({"Operations", "SAL", "Sales", "", "SAL-01", "Order to cash", "Order to cash process", "2", "Ship", "Ship step", "2-1", "Pack"}, rows(5))
    End Sub

    <Fact>
    Public Sub DecompositionOverviewHasGroupAndProcessRows()
        Dim file As String = TestUniverse.NewFile("Overview.xlsx")

        Call New visitAndCreateExcelXLSProcessDecompositionOverview(file, "", "").visitUniverse(TestUniverse.Build())

        Assert.Equal("Process Decomposition Overview", Book(file).GetSheetName(0))
        Dim rows As List(Of String()) = TestUniverse.ReadSheet(file)
        Assert.Equal({"Process Type", "Process Group Abbreviation", "Process Group Name", "Process Group Description", "Process IP Code", "Process Name", "Process Description"}, rows(0))
        Assert.Equal({"Operations", "SAL", "Sales", "", "SAL-01", "Order to cash", "Order to cash process"}, rows(2))
        Assert.Equal({"Infrastructure", "IT", "IT", "IT group"}, rows(3))
        Assert.Equal(5, rows.Count)
    End Sub

    <Fact>
    Public Sub ShortLinkCodeLosesNoRowOfTheDiagram()
        Dim u As Universe = TestUniverse.Build()
        ' Adds a link event with the one-character code "1" to the IT process. The two Sales rows
        ' must stay unchanged, and the row count grows from 4 to 5.
        TestUniverse.Place(u.valueChain.infrastructureFunctions.item(0).processes.item(0).diagram,
                           New BPMN.BPMNIntermediateEvent With {.name = "Back", .IPCode = "1", .trigger = "Link", .middlePoint = New System.Drawing.Point(300, 100)})
        Dim file As String = TestUniverse.NewFile("ProcessLinks.xlsx")

        Call New visitAndCreateExcelXLSFilesProcessLinks(file, "", "").visitUniverse(u)

        Dim rows As List(Of String()) = TestUniverse.ReadSheet(file)
        Assert.Equal({"SAL-01", "Order to cash", "", "", "Out", "IT-01", "To install", "", "Yes"}, rows(1))
        Assert.Equal({"SAL-01", "Order to cash", "2", "Ship", "", "IT-01", "Ask IT", "", "No"}, rows(2))
        Assert.Equal(5, rows.Count)
    End Sub

    ''' <summary>
    ''' Each case lists the first-column codes of the data rows, separated by spaces. The type
    ''' filter "Infrastructure" keeps only IT-01, and the group filter "Sales" keeps SAL-01's two
    ''' link rows.
    ''' </summary>
    <Theory>
    <InlineData("Infrastructure", "", "IT-01")>
    <InlineData("", "Sales", "SAL-01 SAL-01")>
    Public Sub FiltersSelectTheGroupsExported(ByVal processType As String, ByVal functionName As String, ByVal processCodes As String)
        Dim file As String = TestUniverse.NewFile("ProcessLinks.xlsx")

        Call New visitAndCreateExcelXLSFilesProcessLinks(file, processType, functionName).visitUniverse(TestUniverse.Build())

        ' Skip(1) drops the header, so only the data rows' process codes are compared, in order.
        Assert.Equal(processCodes.Split(" "c), TestUniverse.ReadSheet(file).Skip(1).Select(Function(r) r(0)))
    End Sub

    <Fact>
    Public Sub SingleProcessExportIgnoresFiltersAndKeepsTheLayout()
        Dim file As String = TestUniverse.NewFile("ProcessLinks.xlsx")

        ' The filters name the IT group, yet visitProcess exports the Sales process anyway. With
        ' only this process exported, the Out link reads No here, where the whole-universe export
        ' reads Yes.
        Call New visitAndCreateExcelXLSFilesProcessLinks(file, "Infrastructure", "IT").visitProcess(SalesProcess(TestUniverse.Build()))

        Dim rows As List(Of String()) = TestUniverse.ReadSheet(file)
        Assert.Equal(9, rows(0).Length)
        Assert.Equal({"SAL-01", "Order to cash", "", "", "Out", "IT-01", "To install", "", "No"}, rows(1))
        Assert.Equal({"SAL-01", "Order to cash", "2", "Ship", "", "IT-01", "Ask IT", "", "No"}, rows(2))
        ' The header keeps all nine columns, and the two Sales rows follow it.
        Assert.Equal(3, rows.Count)
    End Sub

    <Fact>
    Public Sub CancelStopsTheExportWithoutWritingTheFile()
        Dim file As String = TestUniverse.NewFile("Roles.xlsx")
        Dim exporter As New visitAndCreateExcelXLSFilesRoles(file, "", "")
        Dim maxValue, parsed As Integer
        ' Records the maximum the exporter announces for its progress bar; the universe gives 2.
        AddHandler exporter.initiateProgressBar, Sub(value) maxValue = value
        ' Setting the shared cancel flag on the first parsed diagram means exactly one diagram is
        ' parsed before the export stops.
        AddHandler exporter.diagramParsed, Sub()
                                               parsed += 1
                                               generalExcelFunctions.CancelButtonTest = True
                                           End Sub
        Try
            exporter.visitUniverse(TestUniverse.Build())
        Finally
            generalExcelFunctions.CancelButtonTest = False
        End Try

        Assert.Equal(2, maxValue)
        Assert.Equal(1, parsed)
        ' A cancelled export must leave no file on disk.
        Assert.False(System.IO.File.Exists(file))
    End Sub

    ''' <summary>
    ''' With cancel already pressed, each job takes its cancel path at once.
    ''' </summary>
    <Theory>
    <InlineData("Roles")>
    <InlineData("Roles process")>
    <InlineData("Software")>
    <InlineData("Software process")>
    <InlineData("UserDefinedFields")>
    <InlineData("UserDefinedFields process")>
    <InlineData("Overview")>
    <InlineData("Overview process")>
    Public Sub CancelPutsBackTheCallersCulture(ByVal job As String)
        Dim u As Universe = TestUniverse.Build()
        Dim file As String = TestUniverse.NewFile("Cancelled.xlsx")
        ' The caller's culture is saved here and put back in the Finally block at 992, because the
        ' test changes the thread culture for everything that runs after it.
        Dim callers As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' A culture other than the test runner's makes it visible whether the exporter leaves
        ' behind a different culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        ' Set before the job starts, so each job meets the cancel on its first check.
        generalExcelFunctions.CancelButtonTest = True
        Try
            Select Case job
                Case "Roles" : Call New visitAndCreateExcelXLSFilesRoles(file, "", "").visitUniverse(u)
                Case "Roles process" : Call New visitAndCreateExcelXLSFilesRoles(file, "", "").visitProcess(SalesProcess(u))
                Case "Software" : Call New visitAndCreateExcelXLSFilesSoftwareMappings(file, "", "").visitUniverse(u)
                Case "Software process" : Call New visitAndCreateExcelXLSFilesSoftwareMappings(file, "", "").visitProcess(SalesProcess(u))
                Case "UserDefinedFields" : Call New visitAndCreateExcelXLSFilesUserDefinedFields(file, "", "").visitUniverse(u)
                ' The single-process form of this exporter also takes the universe's list of
                ' user-defined fields.
                Case "UserDefinedFields process" : Call New visitAndCreateExcelXLSFilesUserDefinedFields(file, "", "").visitProcess(SalesProcess(u), u.availableUserDefinedFields)
                Case "Overview" : Call New visitAndCreateExcelXLSProcessDecompositionOverview(file, "", "").visitUniverse(u)
                Case "Overview process" : Call New visitAndCreateExcelXLSProcessDecompositionOverview(file, "", "").visitProcess(SalesProcess(u))
            End Select
            ' After the cancel path, the thread must be back in the culture the caller set before
            ' the call.
            Assert.Equal("de-DE", Threading.Thread.CurrentThread.CurrentCulture.Name)
        Finally
            generalExcelFunctions.CancelButtonTest = False
            Threading.Thread.CurrentThread.CurrentCulture = callers
        End Try
    End Sub
End Class
