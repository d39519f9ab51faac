' Imports an Excel workbook into an in-memory Universe model. ParseFile opens the file in a hidden
' Excel instance, checks each worksheet name against SheetsToProcess and passes each accepted
' sheet to parseWorkSheet. parseWorkSheet walks the rows from row 2 and reads the process group,
' process and task/subprocess columns of each row. Cell text is written onto functionClass, BPMN
' diagram and graphical object properties by reflection, either directly or through the
' ValueOnObjectHelper classes that updateValue uses. Counts and errors go to a statistics tracker
' that is created on the first sheet and turned into text by GenerateStatisticsReport.
Option Explicit On

Imports System.Reflection
Imports UniverseCollector
Imports BPMN

Imports System.Text
Imports System.Collections.Specialized

Imports XL = Microsoft.Office.Interop.Excel
Imports Excel_Interface.Statistics.ImportExcelFile
Imports Excel_Interface.Statistics.Interfaces
Imports Excel_Interface.Statistics.ImportExcelFile.StatisticTracking
Imports Excel_Interface.Statistics.StatisticTracking
Imports Excel_Interface.Statistics.Reports.ReportWriters
Imports Excel_Interface.Exceptions

''' <summary>
''' Must be subclassed: derived classes supply the sheet names, report text, detail width and
''' per-task update. The protected constructor only prepares the shared reflection types. The
''' universe, the tracker and the de-duplication lists stay on the instance after ParseFile returns,
''' so a second ParseFile call on the same instance adds to the earlier counts instead of starting
''' fresh.
''' </summary>
Public MustInherit Class ImportExcelFileBase

#Region "Members"
    ''' <summary>
    ''' Assigned only after ParseFile has validated its arguments, so the Universe property returns
    ''' Nothing before the first import.
    ''' </summary>
    Private universe_ As Universe = Nothing
    Private sharedTypes_ As ImportExcelFileBase.SharedTypesToPopulateProperties
    ''' <summary>
    ''' Created lazily by ParseFile when it reaches the first sheet. Every increment and
    ''' addStatistic method dereferences this field, so calling them before a sheet has been read
    ''' fails. GenerateStatisticsReport resets its counters but never replaces it.
    ''' </summary>
    Private statisticsTracker_ As ImportExcelFileProcessingStatistics = Nothing

    ''' <summary>
    ''' These four collections remember which keys have already been counted, so each distinct
    ''' abbreviation, IP code or gateway id raises its counter only once. They are never cleared,
    ''' not even by ResetStatistics, so a key counted in an earlier import on this instance is not
    ''' counted again.
    ''' </summary>
    Private processGroupAbbreviationsProcessed_ As StringCollection = Nothing
    Private processIPCodesProcessed_ As StringCollection = Nothing
    Private taskIPCodesProcessed_ As StringCollection = Nothing
    Private gatewayIdsProcessed_ As StringCollection = Nothing
#End Region

    Protected Sub New()
        _setupSharedTypes()
    End Sub

#Region "Constants"

    ''' <summary>
    ''' Compared with the text of a task/subprocess IP code cell in getGraphicalObjectToUpdate. A
    ''' cell holding exactly this word makes the lookup search gateways by the name column instead
    ''' of activities by IP code.
    ''' </summary>
    Private Shared GATEWAYCELLVALUE As String = "Gateway"

    ''' <summary>
    ''' The task/subprocess value-set headings are always read from this row, whatever row is being
    ''' parsed. This is why the detail column index works out the same for every row of a sheet.
    ''' </summary>
    Private Shared COLUMNHEADINGROWINDEX As Integer = 1

    ''' <summary>
    ''' A worksheet is processed only when its name equals one of these entries.
    ''' _validWorksheetNames also needs at least one entry to build the list it puts into the error
    ''' message.
    ''' </summary>
    Protected MustOverride ReadOnly Property SheetsToProcess() As String()
    ''' <summary>
    ''' The width of the detail block that belongs to each task/subprocess value set.
    ''' _populateTaskSubtask moves the first detail index forward by this amount for each further
    ''' value set found on the same row.
    ''' </summary>
    Protected MustOverride ReadOnly Property numberOfDetailsCells() As Integer

    Protected MustOverride ReadOnly Property reportTitle() As String
    Protected MustOverride ReadOnly Property reportDescription() As String

    ''' <summary>
    ''' Called only when the graphical object for a value set was found, and after its name has
    ''' already been written. It receives the row and the column where this value set's details
    ''' begin.
    ''' </summary>
    Protected MustOverride Sub updateTaskSubProcess(ByVal graphicalObjectToUpdate As BPMNGraphicalObject, ByVal range As XL.Range, ByVal currentRowNumber As Integer, ByVal indexOfFirstDetailValueCell As Integer)
#End Region

#Region "Properties"
    Protected ReadOnly Property Universe() As Universe
        Get
            Return universe_
        End Get
    End Property

    Protected ReadOnly Property SharedTypes() As SharedTypesToPopulateProperties
        Get
            Return sharedTypes_
        End Get
    End Property

    Protected excelSpreadsheetColumnsInstance As ExcelSpreadsheetColumnsBase = Nothing 'This is here to be shared and used, and should only be accessed in the ReadOnly property ExcelSpreadsheetColumns.
    ''' <summary>
    ''' Derived classes can override this to return a subclass with other column positions. The base
    ''' version lazily builds the default layout, in which columns A to F hold group abbreviation,
    ''' group name, process IP code, process name, task IP code and task name.
    ''' </summary>
    Protected Overridable ReadOnly Property ExcelSpreadsheetColumns() As ExcelSpreadsheetColumnsBase
        Get
            If excelSpreadsheetColumnsInstance Is Nothing Then excelSpreadsheetColumnsInstance = New ImportExcelFileBase.ExcelSpreadsheetColumnsBase
            Return excelSpreadsheetColumnsInstance
        End Get
    End Property

    ''' <summary>
    ''' Set before the sheet name is validated, so error messages and the ApplicationException
    ''' thrown by ParseFile can name the sheet being read when the failure happened.
    ''' </summary>
    Protected currentSheetName As String = Nothing

    ''' <summary>
    ''' parseWorkSheet checks this flag when _parseProcessGroup returns True, which happens only
    ''' when the group abbreviation cell is empty. With the default of True, the first row with an
    ''' empty column A ends that sheet. This is what stops the row loop short of the sheet's last
    ''' row.
    ''' </summary>
    Protected Overridable ReadOnly Property exitImportOnInvalidProcessGroup() As Boolean
        Get
            Return True 'Derrived classes can override this behavior and avoid exiting the import on invalid process Group Records.
        End Get
    End Property

    ''' <summary>
    ''' Checked when the process IP code cell is empty. With the default of False, such a row is
    ''' still passed on to the task/subprocess column.
    ''' </summary>
    Protected Overridable ReadOnly Property exitImportProcessOnInvalidProcess() As Boolean
        Get
            Return Not True 'Derrived classes can override this behavior and avoid exiting the import on invalid process Records.
        End Get
    End Property

    ''' <summary>
    ''' Checked when the first task/subprocess IP code cell is empty. With the default of False,
    ''' parsing goes on with the next row, and that row is simply not counted for this column.
    ''' </summary>
    Protected Overridable ReadOnly Property exitImportProcessOnInvalidTaskSubProcess() As Boolean
        Get
            Return Not True 'Derrived classes can override this behavior and avoid exiting the import on invalid tasksubprocess Records.
        End Get
    End Property

    ''' <summary>
    ''' Gate for writing the group name (column B by default) onto the functionClass matched by the
    ''' abbreviation. When it is False, the group column is only tested for emptiness.
    ''' </summary>
    Protected Overridable ReadOnly Property processPopulateProcessGroupValues() As Boolean
        Get
            Return Not True 'base class does not process this kind of data in the spreadsheet, derrived classes can implement
        End Get
    End Property

    ''' <summary>
    ''' Gate for the process branch of _parseCellValue. When it is False, no process lookup, name
    ''' check, name write or row count happens for the process column.
    ''' </summary>
    Protected Overridable ReadOnly Property processPopulateProcessValues() As Boolean
        Get
            Return Not True 'base class does not process this kind of data in the spreadsheet, derrived classes can implement
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing until ParseFile has reached its first worksheet.
    ''' </summary>
    Protected ReadOnly Property statisticsTracker() As ImportExcelFileProcessingStatistics
        Get
            Return statisticsTracker_
        End Get

    End Property
#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Sequence: validate the arguments, store the universe, force en-US, start a hidden Excel
    ''' instance, then parse each accepted sheet in workbook order. The outer Finally runs even when
    ''' validation throws an ArgumentException. It quits Excel and releases the COM references it
    ''' obtained, and it restores the caller's culture, so the thread is left as it was found
    ''' whether the import succeeds or fails.
    ''' </summary>
    Public Sub ParseFile(ByVal fileName As String, ByVal universe As Universe)
        Dim originalThreadCulture As Globalization.CultureInfo = Nothing
        Dim xlApp As XL.Application = Nothing
        Dim workBook As XL.Workbook = Nothing
        Dim excelWorkBooks As XL.Workbooks = Nothing
        Dim xlSheet As XL.Worksheet = Nothing
        Dim sheets As XL.Sheets = Nothing

        Try
            ' _isFileNameAndUniverseValid either returns True or throws, so a bad argument leaves
            ' this method as an ArgumentException after the Finally block has run.
            If _isFileNameAndUniverseValid(fileName, universe) = True Then
                ' Stored before any sheet is parsed, so derived parsing code can read Universe
                ' while rows are processed.
                universe_ = universe

                'Stash the original Thread Culture
                originalThreadCulture = System.Threading.Thread.CurrentThread.CurrentCulture
                'Set the Thread Culture to US English so that the date will be read correctly.
                System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")

                'Set up common Excel refernces
                xlApp = New XL.ApplicationClass
                ' The instance stays hidden and alerts are suppressed, so no dialog can stop the
                ' automation and wait for a user. UserControl set to False keeps the instance
                ' under program control, so it can be shut down by quit_Excel.
                xlApp.Visible = False
                xlApp.DisplayAlerts = False
                xlApp.UserControl = False
                ' The Workbooks collection is held in a variable so that it can be released
                ' explicitly. A reference obtained through a chained property access could not be
                ' released.
                excelWorkBooks = xlApp.Workbooks

                ' Workbooks.Add with a file name creates a new workbook that uses the file as its
                ' template. The loop below reads that copy.
                workBook = excelWorkBooks.Add(fileName)

                If workBook Is Nothing = False Then
                    Try
                        sheets = workBook.Sheets
                        ' Excel collections are 1-based, so the loop runs from 1 to Count
                        ' inclusive. Each item is cast to Worksheet, so every sheet in the
                        ' workbook is expected to be a worksheet. A failed cast falls into the
                        ' general Catch below.
                        For sheetIndex As Integer = 1 To sheets.Count ' multi-worksheet processing()
                            Try
                                xlSheet = CType(sheets.Item(sheetIndex), XL.Worksheet)
                                currentSheetName = xlSheet.Name ' used in Custom Printing methods

                                ' Created on the first sheet only, whether or not that sheet's
                                ' name is valid. The debug statistic handlers are also attached
                                ' once, at the same moment.
                                If statisticsTracker_ Is Nothing Then
                                    statisticsTracker_ = getStatisticsTracking()
                                    _addDebugStatisticsTrackingOutput()
                                End If

                                ' A sheet with an unknown name is recorded as an error with row
                                ' and column -1 and is skipped, and the loop moves on to the next
                                ' sheet.
                                If _isValidWorksheetName(currentSheetName) = True Then
                                    parseWorkSheet(xlSheet, GetFunctionClassesUsedToParseWorksheet(universe))
                                Else
                                    addStatisticForError( _
                                        String.Format(ErrorMessages.INVALIDWORKSHEET, xlSheet.Name, _validWorksheetNames), GetType(ImportExcelFileBase), "ParseFile", -1, -1, Nothing)
                                End If
                            Finally
                                ' Releases each sheet's COM reference at the end of its own
                                ' iteration, whether parsing succeeded or threw.
                                generalExcelFunctions.NAR(xlSheet)
                            End Try
                        Next

                    Catch ex As ImportExcelFileException
                        'Incrementing the Row Statistic to indicate an error has Occured on a row
                        If ex.InnerException Is Nothing = False Then addStatisticForError(ErrorMessages.UNKNOWNERROR, Me.GetType, "parseWorkSheet", -1, -1, ex)
                    Catch ex As Exception
                        'Incrementing the Row Statistic to indicate an error has Occured on a row
                        addStatisticForError(ErrorMessages.UNKNOWNERROR, Me.GetType, "parseWorkSheet", -1, -1, ex)

                        ' The sheet loop sits inside this Try, so any exception that leaves
                        ' parseWorkSheet also ends the remaining sheets. An
                        ' ImportExcelFileException is only recorded, and only when it carries an
                        ' inner exception, and then ParseFile carries on to cleanup and returns
                        ' normally. Any other exception is recorded and rethrown, for example as
                        ' "Error occured on Sheet1 sheet." with the original attached as the inner
                        ' exception.
                        Const ERRORMESSAGEFORMAT As String = "Error occured on {0} sheet."
                        Throw New ApplicationException(String.Format(ERRORMESSAGEFORMAT, currentSheetName), ex)
                    Finally
                        ' Releases the Sheets collection on every path out of the sheet loop.
                        generalExcelFunctions.NAR(sheets)
                    End Try
                End If
            End If

        Finally

            ' When Excel was started, quit_Excel handles the workbook, the collection and the last
            ' sheet together. Otherwise any references that were obtained are released one by one.
            ' Since xlApp is created first, this Else branch normally finds all of them still
            ' Nothing.
            If xlApp Is Nothing = False Then
                generalExcelFunctions.quit_Excel(xlApp, excelWorkBooks, workBook, xlSheet)
            Else
                If excelWorkBooks Is Nothing = False Then generalExcelFunctions.NAR(excelWorkBooks)
                If workBook Is Nothing = False Then generalExcelFunctions.NAR(workBook)
                If xlSheet Is Nothing = False Then generalExcelFunctions.NAR(xlSheet)
            End If

            'Restore original Thread Culture
            If originalThreadCulture Is Nothing = False Then _
                System.Threading.Thread.CurrentThread.CurrentCulture = originalThreadCulture
        End Try
    End Sub

    ''' <summary>
    ''' Builds the report text from the current statistics and then resets them, so a second
    ''' call without a new import reports empty counts. At least one sheet must have been read
    ''' so that a tracker exists.
    ''' </summary>
    Public Function GenerateStatisticsReport() As StringBuilder
        ' Visual Basic initializes this local to Nothing, so the Finally check below still works
        ' when _createStatisticsReport throws before the assignment.
        Dim writer As StatisticsReportOutput

        Try
            writer = _createStatisticsReport()

            ' The text is taken while the output is still open, which is why this step has to come
            ' before Dispose.
            Dim results As StringBuilder = writer.ToStringBuilder
            ' ResetStatistics clears the tracker's counters but not this class's de-duplication
            ' collections. A group, process, task or gateway key counted before the reset is
            ' therefore not counted again if the same instance imports again.
            statisticsTracker_.ResetStatistics()

            ' On success the writer is disposed here and set to Nothing, so the Finally block does
            ' not dispose it a second time. If an exception occurs, the Finally block does the
            ' disposal instead.
            writer.Dispose()
            writer = Nothing

            Return results

        Finally
            If writer Is Nothing = False Then
                writer.Dispose()
                writer = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Writes value through the helper only when three things hold: both arguments are non-Nothing,
    ''' the helper's validator accepts the value, and the value differs from the current one
    ''' according to Equals. For example, with a current Integer 5, a new Integer 5 leaves the
    ''' object untouched, while the String "5" is written because the two values are not equal. Only
    ''' the two exception types declared in this class leave the method.
    ''' </summary>
    Friend Overridable Sub updateValue(ByVal valueOnObjectHelper As ValueOnObjectHelper, ByVal value As Object)

        Try
            ' When either argument is Nothing, the call does nothing and raises no error. This
            ' means a property cannot be cleared to Nothing through this method.
            If valueOnObjectHelper Is Nothing = False And value Is Nothing = False Then
                If valueOnObjectHelper.Validate(value) = True Then

                    Dim valuesAreIdentical As Boolean = False
                    Dim propertyValue As Object = valueOnObjectHelper.Value
                    valuesAreIdentical = _determineIfValuesAreIdentical(propertyValue, value)

                    If valuesAreIdentical = False Then  ' if identical, not much that we can do for the user on the existing value.
                        '  even so what if the original value is incorrect and new is now correct. we should let this happen. problem is that it may bog down the database a little more than we would like.
                        valueOnObjectHelper.Value = value


                    End If
                Else
                    ' Raised whenever the validator returns False. The validator's messages stay
                    ' in the helper's ErrorMessages property for the caller to read.
                    Throw New UpdateValueValidationException
                End If
            End If

        Catch ex As UpdateValueValidationException  ' do not create infinte loop
            ' Rethrown unchanged because UpdateValueValidationException is also an Exception, and
            ' the next Catch would otherwise replace it with a plain UpdateValueException.
            Throw

        Catch ex As Exception
            ' Every other failure is replaced by a plain UpdateValueException built without an
            ' inner exception. This includes GetValueException, SetValueException and a
            ' TargetInvocationException from reflection, so the caller sees only the generic
            ' message.
            Throw New UpdateValueException()
        End Try


    End Sub
#End Region

#Region "Statistics"

    ''' <summary>
    ''' The default tracker is configured with the OtherImports category. An override may choose
    ''' another configuration, but the object it returns must be an
    ''' ImportExcelFileProcessingStatistics, because ParseFile stores it in a field of that type.
    ''' </summary>
    Protected Overridable Function getStatisticsTracking() As IStatisticsTrackStatistics
        Return New ImportExcelFileProcessingStatistics(ImportExcelFileProcessingStatisticsConfgurationCategories.OtherImports)
    End Function

    <Obsolete("This method has been replaced with an overloaded one with no parms.")> _
    Protected Sub incrementRowsProcessed(ByVal row As Integer)
        Debug.Assert(statisticsTracker_.DefaultStatistics.NumberOfRowsProcessed Is Nothing = False, "Missing the NumberOfRowsProcessed statistic. Make sure the right configuration is being used")
        statisticsTracker_.DefaultStatistics.NumberOfRowsProcessed.IncrementCounter()
    End Sub

    Protected Sub incrementRowsProcessed()
        ' Debug.Assert is evaluated only in debug builds. In a release build, a configuration
        ' without this counter fails at the IncrementCounter call instead.
        Debug.Assert(statisticsTracker_.DefaultStatistics.NumberOfRowsProcessed Is Nothing = False, "Missing the NumberOfRowsProcessed statistic. Make sure the right configuration is being used")
        statisticsTracker_.DefaultStatistics.NumberOfRowsProcessed.IncrementCounter()
    End Sub

    ''' <summary>
    ''' Counts distinct abbreviations only. For example, "AB", "AB", "CD" raises
    ''' ProcessGroupsProcessed twice. When the tracker's configuration has no
    ''' ProcessDecompositionStatistics, nothing is counted and the collection is never created.
    ''' </summary>
    Protected Sub incrementProcessGroupsProcessed(ByVal abbreviation As String)
        Dim countIt As Boolean

        If statisticsTracker_.ProcessDecompositionStatistics Is Nothing = False Then
            countIt = True
            ' The collection is created on the first call that has statistics to update. Until
            ' then there is nothing to search, so that first key is always counted.
            If processGroupAbbreviationsProcessed_ Is Nothing = False Then
                If processGroupAbbreviationsProcessed_.Contains(abbreviation) = True Then countIt = False
            Else
                processGroupAbbreviationsProcessed_ = New StringCollection
            End If

            If countIt = True Then
                ' The counter rises and the key is remembered together, so a later call with the
                ' same text takes the countIt = False path.
                statisticsTracker_.ProcessDecompositionStatistics.ProcessGroupsProcessed.IncrementCounter()
                processGroupAbbreviationsProcessed_.Add(abbreviation)
            End If
        End If
    End Sub

    <Obsolete("This method has been replaced with an overloaded one with no parms.")> _
    Protected Sub incrementProcessesProcessed(ByVal row As Integer)
        ' Every call through this overload uses the same String.Empty key. Together, these calls
        ' raise ProcessesProcessed at most once per instance, and also block any other caller that
        ' passes an empty IP code.
        incrementProcessesProcessed(String.Empty)
    End Sub

    ''' <summary>
    ''' Same de-duplication as incrementProcessGroupsProcessed, keyed by process IP code. The match
    ''' is an exact string comparison.
    ''' </summary>
    Protected Sub incrementProcessesProcessed(ByVal ipCode As String)
        Dim countIt As Boolean

        If statisticsTracker_.ProcessDecompositionStatistics Is Nothing = False Then
            countIt = True
            If processIPCodesProcessed_ Is Nothing = False Then
                If processIPCodesProcessed_.Contains(ipCode) = True Then countIt = False
            Else
                processIPCodesProcessed_ = New StringCollection
            End If

            If countIt = True Then
                statisticsTracker_.ProcessDecompositionStatistics.ProcessesProcessed.IncrementCounter()
                processIPCodesProcessed_.Add(ipCode)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same de-duplication, keyed by task IP code in a collection of its own. A task and a process
    ''' that share an IP code are therefore each counted once.
    ''' </summary>
    Protected Sub incrementTasksProcessed(ByVal ipCode As String)
        Dim countIt As Boolean

        If statisticsTracker_.ProcessDecompositionStatistics Is Nothing = False Then
            countIt = True
            If taskIPCodesProcessed_ Is Nothing = False Then
                If taskIPCodesProcessed_.Contains(ipCode) = True Then countIt = False
            Else
                taskIPCodesProcessed_ = New StringCollection
            End If

            If countIt = True Then
                statisticsTracker_.ProcessDecompositionStatistics.TasksProcessed.IncrementCounter()
                taskIPCodesProcessed_.Add(ipCode)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same de-duplication, keyed by gateway id in a collection of its own.
    ''' </summary>
    Protected Sub incrementGatewaysProcessed(ByVal id As String)
        Dim countIt As Boolean

        If statisticsTracker_.ProcessDecompositionStatistics Is Nothing = False Then
            countIt = True
            If gatewayIdsProcessed_ Is Nothing = False Then
                If gatewayIdsProcessed_.Contains(id) = True Then countIt = False
            Else
                gatewayIdsProcessed_ = New StringCollection
            End If

            If countIt = True Then
                statisticsTracker_.ProcessDecompositionStatistics.GatewaysProcessed.IncrementCounter()
                gatewayIdsProcessed_.Add(id)
            End If
        End If
    End Sub

    <Obsolete("This method has been replaced with an overloaded one with no parms.")> _
    Protected Sub incrementRowsUsedForUpdate(ByVal rows As Integer)
        ' Adds exactly one to NumberOfUniverseUpdates per call, whatever rows holds.
        Debug.Assert(statisticsTracker_.DefaultStatistics.NumberOfUniverseUpdates Is Nothing = False, "Missing the NumberOfUniverseUpdates statistic. Make sure the right configuration is being used")
        statisticsTracker_.DefaultStatistics.NumberOfUniverseUpdates.IncrementCounter()
    End Sub

    Protected Sub incrementRowsUsedForUpdate()
        Debug.Assert(statisticsTracker_.DefaultStatistics.NumberOfUniverseUpdates Is Nothing = False, "Missing the NumberOfUniverseUpdates statistic. Make sure the right configuration is being used")
        statisticsTracker_.DefaultStatistics.NumberOfUniverseUpdates.IncrementCounter()
    End Sub

    <Obsolete("This signature has been replaced with one that adds the occuranceFunctionOwn as Type")> _
    Protected Sub addStatisticsForMissingProcessObjectError(ByVal rowNumber As Integer, ByVal columnNumber As Integer, ByVal processIdFromCell As String, ByVal methodNameInError As String)
        ' The cell's process id is built into the message text, and the error is stored without an
        ' owning type.
        Dim errorStatistic As ErrorStatistic = _createErrorStatistic(String.Format("Universe Process could not be found for ProcessId({0}) in the spreadsheet.", processIdFromCell), methodNameInError, rowNumber, columnNumber, Nothing)

        ' Routing rule shared by the error methods below: the error goes to the dedicated list
        ' when both the OtherImports category and that list exist, and falls back to the general
        ' ApplicationErrors list otherwise. Either way, the error is recorded somewhere.
        If statisticsTracker_.OtherImportsStatistics Is Nothing = False Then
            If statisticsTracker_.OtherImportsStatistics.NonExistentProcesses Is Nothing = False Then
                statisticsTracker_.OtherImportsStatistics.NonExistentProcesses.Add(errorStatistic)
            Else
                addStatisticForError(errorStatistic)
            End If
        Else
            addStatisticForError(errorStatistic)
        End If
    End Sub

    Protected Sub addStatisticsForMissingProcessObjectError(ByVal rowNumber As Integer, ByVal processedRow As Object, ByVal ownerMethodNameInError As Object, ByVal methodNameInError As String)
        ' ownerMethodNameInError.GetType records the runtime type of whatever object is passed, so
        ' callers pass Me. Passing Nothing fails before anything is recorded.
        Dim errorStatistic As NonExistentProcessErrorStatistic = New NonExistentProcessErrorStatistic(processedRow, ownerMethodNameInError.GetType, methodNameInError, rowNumber)

        If statisticsTracker_.OtherImportsStatistics Is Nothing = False Then
            If statisticsTracker_.OtherImportsStatistics.NonExistentProcesses Is Nothing = False Then
                statisticsTracker_.OtherImportsStatistics.NonExistentProcesses.Add(errorStatistic)
            Else
                addStatisticForError(errorStatistic)
            End If
        Else
            addStatisticForError(errorStatistic)
        End If
    End Sub

    <Obsolete("This method is obsolete because it needs to proper information to create an ExcelFileProcessNameMismatchErrorStatistic instance.")> _
    Protected Sub addStatisticForProcessNameMismatchError(ByVal rowNumber As Integer, ByVal columnNumber As Integer, ByVal processNameFromCell As String, ByVal methodNameInError As String)
        ' The message states that the process was not found by name, and the error is routed with
        ' the same fallback rule as the missing-process errors.
        Dim errorStatistic As ErrorStatistic = _createErrorStatistic(String.Format("Universe Process could not be found for ProcessName({0}) in the spreadsheet.", processNameFromCell), methodNameInError, rowNumber, columnNumber, Nothing)

        If statisticsTracker_.OtherImportsStatistics Is Nothing = False Then
            If statisticsTracker_.OtherImportsStatistics.ProcessObjectNameMismatch Is Nothing = False Then
                statisticsTracker_.OtherImportsStatistics.ProcessObjectNameMismatch.Add(errorStatistic)
            Else
                addStatisticForError(errorStatistic)
            End If
        Else
            addStatisticForError(errorStatistic)
        End If
    End Sub

    Protected Sub addStatisticForProcessNameMismatchError(ByVal ipCode As String, ByVal rowNumber As Integer, ByVal columnNumber As Integer, ByVal processNameFromCell As String, ByVal ownerMethodNameInError As Type, ByVal methodNameInError As String)
        ' Only the IP code, owner type, method name, row and column reach the statistic.
        ' processNameFromCell is not passed to the constructor.
        Dim errorStatistic As ProcessNameMismatchErrorStatistic = New ProcessNameMismatchErrorStatistic(ipCode, ownerMethodNameInError, methodNameInError, rowNumber, columnNumber)

        If statisticsTracker_.OtherImportsStatistics Is Nothing = False Then
            If statisticsTracker_.OtherImportsStatistics.ProcessObjectNameMismatch Is Nothing = False Then
                statisticsTracker_.OtherImportsStatistics.ProcessObjectNameMismatch.Add(errorStatistic)
            Else
                addStatisticForError(errorStatistic)
            End If
        Else
            addStatisticForError(errorStatistic)
        End If
    End Sub

    <Obsolete("This signature has been replaced with one that adds the ownerMethodNameInError as Type")> _
    Protected Sub addStatisticForError(ByVal message As String, ByVal methodNameInError As String, ByVal rowNumberAtTimeOfError As Integer, ByVal columnNumberAtTimeOfError As Integer, ByVal exception As Exception)
        Dim errorStatistic As ErrorStatistic = _createErrorStatistic(message, methodNameInError, rowNumberAtTimeOfError, columnNumberAtTimeOfError, exception)
        addStatisticForError(errorStatistic)
    End Sub

    Protected Sub addStatisticForError(ByVal message As String, ByVal ownerOfMethodNameInError As Type, ByVal methodNameInError As String, ByVal rowNumberAtTimeOfError As Integer, ByVal columnNumberAtTimeOfError As Integer, ByVal exception As Exception)
        Dim errorStatistic As ErrorStatistic = _createErrorStatistic(message, ownerOfMethodNameInError, methodNameInError, rowNumberAtTimeOfError, columnNumberAtTimeOfError, exception)
        addStatisticForError(errorStatistic)
    End Sub

    Protected Sub addStatisticForError(ByVal errorStatistic As ErrorStatistic)
        ' Every general error path ends here, so the tracker must already exist. That happens only
        ' after ParseFile has reached its first worksheet.
        statisticsTracker_.DefaultStatistics.ApplicationErrors.Add(errorStatistic)
    End Sub
#End Region

#Region "Public Exceptions"
    ''' <summary>
    ''' Message rule: the fixed text alone, or the fixed text and the derived class's text joined by
    ''' a single space through the "{0} {1}" format.
    ''' </summary>
    Public Class UpdateValueException : Inherits ApplicationException

        Private Shared UPDATEVALUEEXCEPTIONERRORMESSAGE As String = "Error occurred during the UpdateValue operation."
        Private Shared UPDATEVALUEEXCEPTIONERRORMESSAGEFORMAT As String = "{0} {1}"

        Public Sub New()
            MyBase.New(UPDATEVALUEEXCEPTIONERRORMESSAGE)
        End Sub

        Public Sub New(ByVal innerException As Exception)
            MyBase.New(UPDATEVALUEEXCEPTIONERRORMESSAGE, innerException)
        End Sub

        Protected Sub New(ByVal derrivedClassMessageToAppend As String)
            ' For example, UpdateValueValidationException reaches this constructor, so its message
            ' is the base sentence, a space, and then its own validation sentence.
            MyBase.New(String.Format(UPDATEVALUEEXCEPTIONERRORMESSAGEFORMAT, UPDATEVALUEEXCEPTIONERRORMESSAGE, derrivedClassMessageToAppend))
        End Sub

        Protected Sub New(ByVal derrivedClassMessageToAppend As String, ByVal innerException As Exception)
            MyBase.New(String.Format(UPDATEVALUEEXCEPTIONERRORMESSAGEFORMAT, UPDATEVALUEEXCEPTIONERRORMESSAGE, derrivedClassMessageToAppend), innerException)
        End Sub

    End Class

    '  Final exception and message for whatever updateValue method is throwing this.
    Public NotInheritable Class UpdateValueValidationException : Inherits UpdateValueException

        ''' <summary>
        ''' This is a separate private field from the base class's field of the same name. Both
        ''' exist, and the derived constructors pass this one as the text to append.
        ''' </summary>
        Private Shared UPDATEVALUEEXCEPTIONERRORMESSAGE As String = "Validation Error occurred during the UpdateValue operation. To avoid this exception in the future, Validation method should be called on the ValueOnObjectHelper prior to calling updateValue method to stop this exception."

        Public Sub New()
            MyBase.New(UPDATEVALUEEXCEPTIONERRORMESSAGE)
        End Sub

        Public Sub New(ByVal innerException As Exception)
            MyBase.New(UPDATEVALUEEXCEPTIONERRORMESSAGE, innerException)
        End Sub
    End Class
#End Region

#Region "Support Classes Nested"
    ''' <summary>
    ''' Holds the column layout that the row parser reads. Derived import classes return a subclass
    ''' of this type from ExcelSpreadsheetColumns to move columns or switch them off.
    ''' </summary>
    Public Class ExcelSpreadsheetColumnsBase

        Protected columnNamesInstance As ColumnNamesBase = Nothing 'This is here to be shared and used, and should only be accessed in the ReadOnly property ColumnNames.

        ''' <summary>
        ''' Friend, so only this assembly can create layouts. Subclasses elsewhere must still chain
        ''' to it.
        ''' </summary>
        Friend Sub New()
        End Sub

        ''' <summary>
        ''' Overridable so that a derived layout can return its own ColumnNamesBase subclass. The
        ''' base version builds the default layout only once per layout object.
        ''' </summary>
        Public Overridable ReadOnly Property ColumnNames() As ColumnNamesBase
            Get
                If columnNamesInstance Is Nothing Then columnNamesInstance = New ImportExcelFileBase.ExcelSpreadsheetColumnsBase.ColumnNamesBase
                Return columnNamesInstance
            End Get
        End Property

        ''' <summary>
        ''' 1-based column numbers, as Excel uses them, so 1 is column A and 6 is column F. The enum
        ''' is Private, so derived layouts change positions by overriding the ColumnNamesBase
        ''' properties rather than by editing it.
        ''' </summary>
        Private Enum _columnNames
            ProcessGroupAbbreviation = 1
            ProcessGroupName = 2
            ProcessIPCode = 3
            ProcessName = 4
            FirstTaskSubProcessIPCode = 5
            FirstTaskSubProcessName = 6
        End Enum

        ''' <summary>
        ''' A value set is an IP code column followed by a name column. This is the step from one
        ''' value set to the next, and also the offset from the last value set's IP code column to
        ''' its first detail column.
        ''' </summary>
        Public Shared COLUMNSINTASKSUBPROCESSVALUESET As Integer = 2 'number of columns in spreadsheet for Task Sub Process ipcode and name
        'The next one need to match the string in the cell in the excel spreadsheet (and this may change).
        Public Shared TASKSUBPROCESSIPCODECOLUMNHEADING As String = "Task/Subprocess IP Code"

        ''' <summary>
        ''' Each property returns a column number. A derived layout that returns 0 or less for the
        ''' group, process or first task column makes the matching _parse method skip that column.
        ''' The method then reports False, which parseWorkSheet treats as a non-empty cell.
        ''' </summary>
        Public Class ColumnNamesBase

            Friend Sub New()
            End Sub

            Public Overridable ReadOnly Property ProcessGroupAbbreviation() As Integer
                Get
                    Return _columnNames.ProcessGroupAbbreviation 'Column A
                End Get
            End Property

            Public Overridable ReadOnly Property ProcessGroupName() As Integer
                Get
                    Return _columnNames.ProcessGroupName 'Column B
                End Get
            End Property

            Public Overridable ReadOnly Property ProcessIPCode() As Integer
                Get
                    Return _columnNames.ProcessIPCode 'Column C
                End Get
            End Property

            Public Overridable ReadOnly Property ProcessName() As Integer
                Get
                    Return _columnNames.ProcessName 'Column D
                End Get
            End Property

            Public Overridable ReadOnly Property FirstTaskSubProcessIPCode() As Integer
                Get
                    Return _columnNames.FirstTaskSubProcessIPCode ' Column E
                End Get
            End Property

            Public Overridable ReadOnly Property FirstTaskSubProcessName() As Integer
                Get
                    Return _columnNames.FirstTaskSubProcessName ' Column F
                End Get
            End Property

        End Class 'class ColumnNamesBase   end

        ' nested class - utility class.
        Public NotInheritable Class HyperlinkParser
            ''' <summary>
            ''' Only the constructor sets this. The server, path and port fields stay at their
            ''' defaults until Parse is called.
            ''' </summary>
            Private fullHyperlink_ As String = Nothing
            Private server_ As String = Nothing
            Private hyperlink_ As String = Nothing
            Private port_ As Integer

            Public ReadOnly Property FullHyperlink() As String
                Get
                    Return fullHyperlink_
                End Get
            End Property
            ''' <summary>
            ''' Returns an empty string rather than Nothing before Parse has run.
            ''' </summary>
            Public ReadOnly Property Server() As String
                Get
                    Dim results As String = String.Empty
                    If server_ Is Nothing = False Then results = server_
                    Return results
                End Get
            End Property
            ''' <summary>
            ''' Returns an empty string rather than Nothing before Parse has run.
            ''' </summary>
            Public ReadOnly Property Hyperlink() As String
                Get
                    Dim results As String = String.Empty
                    If hyperlink_ Is Nothing = False Then results = hyperlink_
                    Return results
                End Get
            End Property

            ''' <summary>
            ''' Returns 0 before Parse. After Parse, it returns the URI's port, which is the
            ''' scheme's default port (80 for http) when the text gives none.
            ''' </summary>
            Public ReadOnly Property Port() As Integer
                Get
                    Return port_
                End Get
            End Property

            Public Sub Parse()
                Dim u As New System.Uri(fullHyperlink_)
                Dim tempHyperlink As String
                port_ = u.Port
                server_ = u.Scheme + Uri.SchemeDelimiter + u.Host
                tempHyperlink = u.AbsolutePath
                If tempHyperlink(0) = "/"c Then
                    tempHyperlink = tempHyperlink.Substring(1, tempHyperlink.Length - 1)
                End If
                hyperlink_ = tempHyperlink
            End Sub

            Public Sub New(ByVal fullHyperlink As String)
                fullHyperlink_ = fullHyperlink
            End Sub
        End Class

    End Class

    ''' <summary>
    ''' The messages are format strings. INVALIDWORKSHEET takes the sheet name and the
    ''' comma-separated list of valid names, and GENERALPROECSSINGERROR takes the row number.
    ''' </summary>
    Protected NotInheritable Class ErrorMessages
        Public Shared CONSTRUCTOR As String = "Both parameters fileName and universe must be specfied and not Nothing."
        Public Shared INVALIDFILE As String = "fileName passed to Constructor must be a file in the location specified and ready for read operation."
        Public Shared INVALIDWORKSHEET As String = "Worksheet name ""{0}"" is invalid. Valid worksheet name(s) are {1}."
        Public Shared GENERALPROECSSINGERROR As String = "Error occured processing row {0}."
        Public Shared UNKNOWNERROR As String = "Unknown System Error: See inner exception for more information."

        ''' <summary>
        ''' The private constructor means this class is only a holder for shared text and is never
        ''' instantiated.
        ''' </summary>
        Private Sub New()
        End Sub
    End Class
#End Region

    ''' <summary>
    ''' Returns the trimmed text of one cell, or an empty string when the cell is empty, so callers
    ''' never receive Nothing. Row and column are 1-based and count from the range's top-left cell.
    ''' parseWorkSheet passes the whole sheet's Cells, so these are absolute sheet coordinates.
    ''' </summary>
    Protected Function getCellValue(ByVal range As XL.Range, ByVal currentRowNumber As Integer, ByVal columnToParse As Integer) As String
        Dim rangeCell As XL.Range = Nothing
        Dim cellValue As String = String.Empty

        Try
            rangeCell = CType(range.Item(currentRowNumber, columnToParse), XL.Range)
            If rangeCell Is Nothing = False Then
                ' CStr formats numbers and dates with the thread's current culture. ParseFile sets
                ' that culture to en-US, so, for example, 1.5 reads as "1.5" on any machine.
                If rangeCell.Value Is Nothing = False Then cellValue = CStr(rangeCell.Value).Trim
            End If
        Finally
            ' The cell's COM reference is released even when reading it throws.
            generalExcelFunctions.NAR(rangeCell)
        End Try

        Return cellValue
    End Function

#Region "Support Methods"

    ''' <summary>
    ''' Matches IsValueValidDelegate and accepts every value without touching errorMessages.
    ''' _createDefaultIsValueValidDelegate finds this method by its name through reflection, so
    ''' renaming it or changing its signature breaks delegate creation at run time rather than at
    ''' compile time.
    ''' </summary>
    Protected Shared Function _defaultValidation(ByVal objectContainingValue As Object, ByVal newValue As Object, ByRef errorMessages As StringCollection) As Boolean
        Return True
    End Function

    Protected Shared Function getPrivateSharedMethodInfo(ByVal objectTypeWhereMethodIsFound As Type, ByVal methodName As String) As System.Reflection.MethodInfo
        ' Static together with NonPublic finds non-public shared methods declared on that exact
        ' type. Statics inherited from base types are not returned, and Nothing comes back when no
        ' method matches.
        Return objectTypeWhereMethodIsFound.GetMethod(methodName, BindingFlags.Static Or BindingFlags.NonPublic)
    End Function

    Friend Function createValueOnObjectUsingPropertyInfoHelper(ByVal objectToUpdate As Object, ByVal getSetPropertyInfo As PropertyInfo) As ValueOnObjectUsingPropertyInfoHelper
        ' The helper built here reads and writes through the PropertyInfo's public accessors and
        ' always passes validation.
        Return New ValueOnObjectUsingPropertyInfoHelper(objectToUpdate, getSetPropertyInfo, AddressOf _defaultValidation)
    End Function

    ''' <summary>
    ''' Both MethodInfos must match the GetValueDelegate and SetValueDelegate signatures, or
    ''' CreateDelegate throws ArgumentException. keyValue is stored and passed as the second
    ''' argument on every get and set.
    ''' </summary>
    Friend Function createValueOnObjectUsingGetAndSetDelegatesHelper(ByVal objectToUpdate As Object, ByVal getValueMethodInfo As MethodInfo, ByVal setValueMethodInfo As MethodInfo, ByVal keyValue As String) As ValueOnObjectUsingGetAndSetDelegatesHelper
        Dim getValueCallback As GetValueDelegate = _createGetValueDelegate(getValueMethodInfo)
        Dim setValueCallback As SetValueDelegate = CType(System.Delegate.CreateDelegate(GetType(SetValueDelegate), setValueMethodInfo), SetValueDelegate)
        Dim isValueValidCallback As IsValueValidDelegate = _createDefaultIsValueValidDelegate()

        Return New ValueOnObjectUsingGetAndSetDelegatesHelper(objectToUpdate, getValueCallback, setValueCallback, keyValue, isValueValidCallback)
    End Function

    ''' <summary>
    ''' The value is read through a method matching GetValueDelegate and written by each unit of
    ''' work in turn. The units may target other objects than objectToGetSetValue.
    ''' </summary>
    Friend Function createValueOnObjectUsingGetAndMutipleSetDelegatesAndPropertyInfosHelper(ByVal objectToGetSetValue As Object, ByVal getValueMethodInfo As MethodInfo, ByVal setValueUnitOfWorkCollection() As ValueOnObjectUsingGetAndMutipleSetDelegatesAndPropertyInfosHelper.SetOperationUnitOfWork, ByVal keyValue As Object) As ValueOnObjectUsingGetAndMutipleSetDelegatesAndPropertyInfosHelper
        Dim getValueCallback As GetValueDelegate = _createGetValueDelegate(getValueMethodInfo)
        Dim isValueValidCallback As IsValueValidDelegate = _createDefaultIsValueValidDelegate()

        Return New ValueOnObjectUsingGetAndMutipleSetDelegatesAndPropertyInfosHelper(objectToGetSetValue, getValueCallback, setValueUnitOfWorkCollection, keyValue, isValueValidCallback)
    End Function

    ''' <summary>
    ''' Same as the previous overload, except that the value is read through the public getter of a
    ''' PropertyInfo instead of a delegate.
    ''' </summary>
    Friend Function createValueOnObjectUsingGetAndMutipleSetDelegatesAndPropertyInfosHelper(ByVal objectToGetSetValue As Object, ByVal getSetValuePropertyInfo As PropertyInfo, ByVal setValueUnitOfWorkCollection() As ValueOnObjectUsingGetAndMutipleSetDelegatesAndPropertyInfosHelper.SetOperationUnitOfWork, ByVal keyValue As Object) As ValueOnObjectUsingGetAndMutipleSetDelegatesAndPropertyInfosHelper
        Dim isValueValidCallback As IsValueValidDelegate = _createDefaultIsValueValidDelegate()

        Return New ValueOnObjectUsingGetAndMutipleSetDelegatesAndPropertyInfosHelper(objectToGetSetValue, getSetValuePropertyInfo, setValueUnitOfWorkCollection, keyValue, isValueValidCallback)
    End Function

#End Region

#Region "Delegates for Method Pointers"
    ''' <summary>
    ''' The key argument is whatever keyValue the helper was created with, passed through unchanged.
    ''' </summary>
    Public Delegate Function GetValueDelegate(ByVal objectToGetValueFrom As Object, ByVal key As Object) As Object
    Public Delegate Sub SetValueDelegate(ByVal objectToSetValueFrom As Object, ByVal key As Object, ByVal value As Object)
    ''' <summary>
    ''' Returns True to accept newValue. errorMessages is ByRef, so a validator can create the
    ''' collection and fill it. The helper keeps it between calls and exposes it as ErrorMessages.
    ''' </summary>
    Public Delegate Function IsValueValidDelegate(ByVal objectContainingValue As Object, ByVal newValue As Object, ByRef errorMessages As StringCollection) As Boolean
#End Region

#Region "Private Methods"

    ''' <summary>
    ''' The output is opened before the report writer fills it. The caller owns the returned object
    ''' and must dispose it, as GenerateStatisticsReport does.
    ''' </summary>
    Private Function _createStatisticsReport() As StatisticsReportOutput
        Dim results As New StatisticsReportOutput
        Dim reportWriter As New StatisticsReportWriter(reportTitle, reportDescription, statisticsTracker_.StatisticItems)

        results.Open()

        reportWriter.WriteStatisticsReport(results)
        Return results
    End Function

    <Obsolete("This method has been replaced with the one that takes in the function owner's type. This is needed to correctly search for a MethodInfo object.")> _
    Private Function _createErrorStatistic(ByVal message As String, ByVal methodNameInError As String, ByVal rowNumberAtTimeOfError As Integer, ByVal columnNumberAtTimeOfError As Integer, ByVal exception As Exception) As ErrorStatistic
        Return New ErrorStatistic(message, Nothing, rowNumberAtTimeOfError, columnNumberAtTimeOfError, exception, Nothing)
    End Function

    Private Function _createErrorStatistic(ByVal message As String, ByVal ownerOfMethodNameInError As Type, ByVal methodNameInError As String, ByVal rowNumberAtTimeOfError As Integer, ByVal columnNumberAtTimeOfError As Integer, ByVal exception As Exception) As ErrorStatistic
        Return New ErrorStatistic(message, ownerOfMethodNameInError, methodNameInError, rowNumberAtTimeOfError, columnNumberAtTimeOfError, exception, Nothing)
    End Function

    ''' <summary>
    ''' Compares with = against each entry of SheetsToProcess and stops at the first match. A sheet
    ''' that matches no entry returns False.
    ''' </summary>
    Private Function _isValidWorksheetName(ByVal worksheetNameToValidate As String) As Boolean
        Dim results As Boolean = False

        Dim worksheetName As String
        For Each worksheetName In SheetsToProcess()
            If worksheetName = worksheetNameToValidate Then
                results = True
                Exit For
            End If
        Next
        Return results
    End Function

    ''' <summary>
    ''' Builds the list shown in the invalid-sheet message. For example, {"Tasks", "Gateways"}
    ''' becomes "Tasks, Gateways".
    ''' </summary>
    Private Function _validWorksheetNames() As String
        Dim results As New StringBuilder

        Dim worksheetName As String
        For Each worksheetName In SheetsToProcess()
            results.Append(String.Format("{0}{1}", worksheetName, ", "))
        Next

        ' Each name was appended with a trailing ", ", so the last separator is cut off here.
        ' SheetsToProcess must therefore hold at least one name.
        results.Remove(results.Length - ", ".Length, ", ".Length)

        Return results.ToString()
    End Function


    ''' <summary>
    ''' Parses one sheet row by row, reading the group, process and first task columns in that
    ''' order. Each _parse call returns True only when its key cell is empty, and the matching exit
    ''' flag decides whether that ends the sheet. Row statistics are counted for non-empty group and
    ''' task cells.
    ''' </summary>
    Protected Overridable Sub parseWorkSheet(ByVal worksheet As XL.Worksheet, ByVal functionsToUse As functionsClass)
        Dim range As XL.Range = Nothing, rows As XL.Range = Nothing

        Try
            Dim rowNumber As Integer
            ' parse sheet by rows
            Try
                'Set up shared types
                _setupSharedTypes()

                ' worksheet.Cells spans the whole sheet, so rows.Count is the sheet's full row
                ' capacity, not the used area. The loop normally ends early through
                ' exitImportOnInvalidProcessGroup when column A is empty.
                range = worksheet.Cells
                rows = range.Rows
                ' Row 1 holds the column headings, including the task/subprocess headings, so data
                ' starts at row 2.
                For rowNumber = 2 To rows.Count
                    If _parseProcessGroup(rowNumber, range, functionsToUse) = True Then
                        If exitImportOnInvalidProcessGroup = True Then Exit For ' Derrived class can choose to not have this method exit import on invalid process Group records.
                    Else
                        ' A row can be counted up to three times: once here for a non-empty group
                        ' cell, once below for a non-empty task cell, and once inside
                        ' _parseCellValue when the process group is found. With the default flags,
                        ' a row with A and E filled counts twice.
                        incrementRowsProcessed()
                    End If

                    ' The process result only decides whether to stop. It never adds to the row
                    ' count here.
                    If _parseProcess(rowNumber, range, functionsToUse) = True Then
                        If exitImportProcessOnInvalidProcess = True Then Exit For ' Derrived class can choose to not have this method exit import on invalid process records.
                    End If

                    If _parseTaskSubprocess(rowNumber, range, functionsToUse) = True Then
                        If exitImportProcessOnInvalidTaskSubProcess = True Then Exit For ' derrived classes can choose to not have this method exit import on invalid tasksubprocess records.
                    Else
                        incrementRowsProcessed()
                    End If

                    ' Progress is written to the debug listeners every 100 rows, for example at
                    ' rows 100 and 200.
                    If rowNumber Mod 100 = 0 Then System.Diagnostics.Debug.WriteLine(String.Format("Current row number {0}", rowNumber))

                Next

            Catch ex As ImportExcelFileException
                'Incrementing the Row Statistic to indicate an error has Occured on a row
                addStatisticForError(String.Format(ErrorMessages.GENERALPROECSSINGERROR, rowNumber), Me.GetType, "parseWorkSheet", rowNumber, -1, ex)
            Catch ex As Exception
                'Incrementing the Row Statistic to indicate an error has Occured on a row
                addStatisticForError(String.Format(ErrorMessages.GENERALPROECSSINGERROR, rowNumber), Me.GetType, "parseWorkSheet", rowNumber, -1, ex)
                ' An ImportExcelFileException raised while parsing rows is recorded with its row
                ' and swallowed, which ends only this sheet. Any other exception is recorded with
                ' its row and wrapped, and ParseFile then records it a second time and skips the
                ' remaining sheets.
                Throw New ImportExcelFileException(ex)
            End Try

        Finally
            ' Released in reverse order of acquisition, on every path out of the method.
            generalExcelFunctions.NAR(rows)
            generalExcelFunctions.NAR(range)
        End Try

    End Sub

    ''' <summary>
    ''' By default, process group abbreviations are resolved against every function in the
    ''' universe's value chain. An override can narrow the set, so that rows for other groups find
    ''' no group.
    ''' </summary>
    Protected Overridable Function GetFunctionClassesUsedToParseWorksheet(ByVal universe As Universe) As functionsClass
        'If the derrived class has a use for a sub set of function classes then it can override this class.
        Return universe.valueChain.allFunctions
    End Function

    ''' <summary>
    ''' Chooses the lookup from the IP code cell. The text "Gateway" means a gateway found by the
    ''' name cell, and anything else means a task or subprocess found by its IP code. Both paths
    ''' return the object as stored in its own diagram, or Nothing when nothing matches.
    ''' </summary>
    Protected Overridable Function getGraphicalObjectToUpdate(ByVal diagram As BPMNDiagram, ByVal ipCode As String, ByVal name As String) As BPMNGraphicalObject
        'Need to return a graphical object with the bpmn.classes graphical object subclass info.
        Dim results As BPMNGraphicalObject = Nothing

        ' This is an exact string match, so a gateway row must hold precisely the text in
        ' GATEWAYCELLVALUE.
        Select Case ipCode
            Case GATEWAYCELLVALUE
                Dim processGateways As bpmn.Collections.BPMNGateways = diagram.getAllGatewaysInDiagram
                results = _getGraphicalObjectFromGatewayName(processGateways, name)
            Case Else
                Dim activities As bpmn.Collections.BPMNActivityObjects = diagram.getAllTasksAndSubprocessesInDiagram
                results = _getGraphicalObjectFromActivityObject(activities, ipCode)
        End Select

        Return results

    End Function

    ''' <summary>
    ''' Writes value through the property's public setter unless the public getter reports an equal
    ''' value. Values from getCellValue are never Nothing, so an empty cell writes "" over the
    ''' existing text.
    ''' </summary>
    <Obsolete("This method is now obsolete. Use the updateValue method.")> _
    Protected Sub populatePropertyWithValue(ByVal objectThatHasPropertyToPopulate As Object, ByVal propertyToPopulate As PropertyInfo, ByVal value As Object)
        Dim valuesAreIdentical As Boolean = False
        If value Is Nothing = False Then
            Dim methodInfoGet As MethodInfo = propertyToPopulate.GetGetMethod
            ' When there is no public getter, the values are treated as different, so the setter
            ' is always called.
            If methodInfoGet Is Nothing = False Then
                Dim propertyValue As Object = methodInfoGet.Invoke(objectThatHasPropertyToPopulate, New Object() {})
                valuesAreIdentical = _determineIfValuesAreIdentical(propertyValue, value)
            End If

            If valuesAreIdentical = False Then
                ' GetSetMethod(False) returns only a public setter, so the target property must
                ' have one.
                Dim methodInfoSet As MethodInfo = propertyToPopulate.GetSetMethod(False)
                methodInfoSet.Invoke(objectThatHasPropertyToPopulate, New Object() {value})
                methodInfoSet = Nothing
            End If
        End If
    End Sub

#Region "ValueOnObjectHelpers"

#Region "Shared classes for interacting with Object objects."
    ' Support class for updateValue function that allows it to be responsible for accepting any value passed to it, while not requiring every method calling it
    '   to know the specific type of data it will be passed as the value to "push" onto an object object.
    Friend MustInherit Class ValueOnObjectHelper

        'Class constants
        Private Shared UNKNOWNMETHODINFOERRORMESSAGE As String = "Uknown MethodInfo"

        'Class attributes
        Private objectContainingValue_ As Object = Nothing
        ''' <summary>
        ''' Set once by the constructor. Validate refuses to run when it is Nothing.
        ''' </summary>
        Private valueValidation_ As IsValueValidDelegate = Nothing
        ''' <summary>
        ''' Starts as Nothing and is passed ByRef to the validator on every Validate call. Whatever
        ''' the validator leaves in it stays until the next call.
        ''' </summary>
        Private errorMessages_ As StringCollection = Nothing

        'Class Properties
        Protected ReadOnly Property objectContainingValue() As Object
            Get
                Return objectContainingValue_
            End Get
        End Property

        ''' <summary>
        ''' The Get reads the current value from objectContainingValue. The Set writes a new value
        ''' by whatever mechanism the concrete helper uses.
        ''' </summary>
        Public MustOverride Property Value() As Object

        Public ReadOnly Property ErrorMessages() As StringCollection
            Get
                Return errorMessages_
            End Get
        End Property

        'Class hepler methods
        Public Function Validate(ByVal value As Object) As Boolean
            ' A missing validator raises ValidateValueException instead of quietly treating the
            ' value as valid.
            If valueValidation_ Is Nothing = True Then
                Throw New ValidateValueException("Delegate to the validation method is not pointing to a valid validation method matching the IsValueValidDelegate delegate.", objectContainingValue, "Unknow validation method name")
            End If

            Return valueValidation_.Invoke(objectContainingValue, value, errorMessages_)
        End Function

        ' OverLoaded method without Property Parameters
        Protected Overridable Function getValueAsObject(ByVal getMethodInfo As MethodInfo) As Object
            ' Parameterless getters still need an empty argument array for MethodInfo.Invoke.
            Return getValueAsObject(getMethodInfo, New Object() {})
        End Function

        ' this one is more flexible, and can be used by classes that have complex Getters (with parameters)
        Protected Overridable Function getValueAsObject(ByVal getMethodInfo As MethodInfo, ByVal parameters() As Object) As Object
            Dim results As Object = Nothing

            If getMethodInfo Is Nothing = False Then
                ' Exceptions thrown inside the getter arrive wrapped in TargetInvocationException.
                ' For a shared method, the target object passed here is ignored.
                results = getMethodInfo.Invoke(objectContainingValue_, parameters)
            Else
                Throw New GetValueException(objectContainingValue_, UNKNOWNMETHODINFOERRORMESSAGE)
            End If

            Return results
        End Function

        Protected Overridable Sub setValue(ByVal setMethodInfo As MethodInfo, ByVal parameters() As Object)
            'call the set.
            If setMethodInfo Is Nothing = False Then
                ' Works the same way as the get path: errors from the setter arrive wrapped in
                ' TargetInvocationException, and a missing MethodInfo raises SetValueException.
                setMethodInfo.Invoke(objectContainingValue_, parameters)
            Else
                Throw New SetValueException(objectContainingValue_, UNKNOWNMETHODINFOERRORMESSAGE)
            End If

        End Sub

        ''' <summary>
        ''' Neither argument is checked here. A Nothing validator surfaces at Validate, and a
        ''' Nothing object surfaces at the first reflective call.
        ''' </summary>
        Protected Sub New(ByVal objectContainingValue As Object, ByVal valueValidation As IsValueValidDelegate)
            objectContainingValue_ = objectContainingValue
            valueValidation_ = valueValidation
        End Sub

#Region "Helper classes"
        'NESTED CLASSES (Exceptions)
        Public MustInherit Class GetSetValueException : Inherits ApplicationException

            ''' <summary>
            ''' The base exception is constructed with no message. Message therefore returns this
            ''' built text whenever one of the informative constructors has run.
            ''' </summary>
            Private message_ As String = Nothing ' Prevent against shadowing

            Protected MustOverride ReadOnly Property GetSetErrorMessagePrefix() As String

            ''' <summary>
            ''' Falls back to the base message for the parameterless constructors, which never build
            ''' message_.
            ''' </summary>
            Public Overrides ReadOnly Property Message() As String
                Get
                    Dim results As String = Nothing

                    ' if message_ is set, then use it as is.
                    If message_ Is Nothing Then
                        results = MyBase.Message
                    Else
                        results = message_
                    End If

                    Return results
                End Get
            End Property
            ''' <summary>
            ''' The placeholders are: {0} the Get, Set or Validate prefix, {1} the object's type
            ''' name, {2} the member name, and {3} the optional descriptive text.
            ''' </summary>
            Protected Overridable Function getMessageFormat() As String
                ' if there is a need for Get and Set to have different error message formats, then derrive these method from the base class and override this method.
                Return "{0} property or method, ""{1}.{2}\"" failed. {3}"
            End Function

            ''' <summary>
            ''' Called from the base constructors. .NET dispatches overridable calls during
            ''' construction to the most derived class, so ValidateValueException's format is used
            ''' even though the message is built here. Overrides of getMessageFormat and
            ''' GetSetErrorMessagePrefix must therefore not depend on derived instance fields, which
            ''' are not yet assigned at that point.
            ''' </summary>
            Private Sub _buildMessage(ByVal objectContainingValue As Object, ByVal nameOfPropertyOrMethodCalledForGetOperation As String, Optional ByVal descriptiveMessage As String = Nothing)
                Dim objectTypeName As String = Nothing

                ' derrived classes can provide an implementation that provides more info.
                If objectContainingValue Is Nothing = False Then objectTypeName = objectContainingValue.GetType.Name Else objectTypeName = "Unknown(object was not instantiated)"
                ' A Nothing descriptiveMessage formats as empty text, so the message then ends
                ' right after "failed. ".
                message_ = String.Format(getMessageFormat(), GetSetErrorMessagePrefix, objectTypeName, nameOfPropertyOrMethodCalledForGetOperation, descriptiveMessage)
            End Sub

            ' I need a constructor for each specific Exceptions specific message format.
            Protected Sub New()
            End Sub

            Protected Sub New(ByVal objectContainingValue As Object, ByVal nameOfPropertyOrMethodCalledForGetOperation As String)
                MyBase.New()
                _buildMessage(objectContainingValue, nameOfPropertyOrMethodCalledForGetOperation)
            End Sub

            Protected Sub New(ByVal descriptiveMessage As String, ByVal objectContainingValue As Object, ByVal nameOfPropertyOrMethodCalledForGetOperation As String)
                MyBase.New()
                _buildMessage(objectContainingValue, nameOfPropertyOrMethodCalledForGetOperation, descriptiveMessage)
            End Sub

            Protected Sub New(ByVal objectContainingValue As Object, ByVal nameOfPropertyOrMethodCalledForGetOperation As String, ByVal innerException As Exception)
                ' Passing Nothing as the message keeps the inner exception while the text comes
                ' from message_ through the Message override.
                MyBase.New(Nothing, innerException)
                _buildMessage(objectContainingValue, nameOfPropertyOrMethodCalledForGetOperation)
            End Sub

            Protected Sub New(ByVal descriptiveMessage As String, ByVal objectContainingValue As Object, ByVal nameOfPropertyOrMethodCalledForGetOperation As String, ByVal innerException As Exception)
                MyBase.New(Nothing, innerException)
                _buildMessage(objectContainingValue, nameOfPropertyOrMethodCalledForGetOperation, descriptiveMessage)
            End Sub

        End Class

        ''' <summary>
        ''' Thrown by the get paths when no MethodInfo, PropertyInfo or delegate is available to
        ''' read the value.
        ''' </summary>
        Public Class GetValueException : Inherits GetSetValueException

            Protected Overrides ReadOnly Property GetSetErrorMessagePrefix() As String
                Get
                    Return "Get"
                End Get
            End Property

            Public Sub New()
                MyBase.New()
            End Sub

            Public Sub New(ByVal objectContainingValue As Object, ByVal nameOfPropertyOrMethodCalledForGetOperation As String)
                MyBase.New(objectContainingValue, nameOfPropertyOrMethodCalledForGetOperation)
            End Sub

            Public Sub New(ByVal descriptiveMessage As String, ByVal objectContainingValue As Object, ByVal nameOfPropertyOrMethodCalledForGetOperation As String)
                MyBase.New(descriptiveMessage, objectContainingValue, nameOfPropertyOrMethodCalledForGetOperation)
            End Sub

            Public Sub New(ByVal objectContainingValue As Object, ByVal nameOfPropertyOrMethodCalledForGetOperation As String, ByVal innerException As Exception)
                MyBase.New(objectContainingValue, nameOfPropertyOrMethodCalledForGetOperation, innerException)
            End Sub

            Public Sub New(ByVal descriptiveMessage As String, ByVal objectContainingValue As Object, ByVal nameOfPropertyOrMethodCalledForGetOperation As String, ByVal innerException As Exception)
                MyBase.New(descriptiveMessage, objectContainingValue, nameOfPropertyOrMethodCalledForGetOperation, innerException)
            End Sub
        End Class
        ''' <summary>
        ''' Thrown by the set paths when no MethodInfo, PropertyInfo, delegate or unit-of-work array
        ''' is available.
        ''' </summary>
        Public Class SetValueException : Inherits GetSetValueException

            Protected Overrides ReadOnly Property GetSetErrorMessagePrefix() As String
                Get
                    Return "Set"
                End Get
            End Property
            Public Sub New()
                MyBase.New()
            End Sub

            Public Sub New(ByVal objectContainingValue As Object, ByVal nameOfPropertyOrMethodCalledForGetOperation As String)
                MyBase.New(objectContainingValue, nameOfPropertyOrMethodCalledForGetOperation)
            End Sub

            Public Sub New(ByVal descriptiveMessage As String, ByVal objectContainingValue As Object, ByVal nameOfPropertyOrMethodCalledForGetOperation As String)
                MyBase.New(descriptiveMessage, objectContainingValue, nameOfPropertyOrMethodCalledForGetOperation)
            End Sub

            Public Sub New(ByVal objectContainingValue As Object, ByVal nameOfPropertyOrMethodCalledForGetOperation As String, ByVal innerException As Exception)
                MyBase.New(objectContainingValue, nameOfPropertyOrMethodCalledForGetOperation, innerException)
            End Sub

            Public Sub New(ByVal descriptiveMessage As String, ByVal objectContainingValue As Object, ByVal nameOfPropertyOrMethodCalledForGetOperation As String, ByVal innerException As Exception)
                MyBase.New(descriptiveMessage, objectContainingValue, nameOfPropertyOrMethodCalledForGetOperation, innerException)
            End Sub

        End Class

        ''' <summary>
        ''' Thrown by ValueOnObjectHelper.Validate when no validation delegate was supplied.
        ''' </summary>
        Public Class ValidateValueException : Inherits GetSetValueException

            Protected Overrides ReadOnly Property GetSetErrorMessagePrefix() As String
                Get
                    Return "Validate"
                End Get
            End Property

            ''' <summary>
            ''' Overrides the shared format. For example, Validate with no delegate on an object of
            ''' type Foo yields: The Validate method ("Foo.Unknow validation method name") failed.
            ''' Delegate to the validation method is not pointing to a valid validation method
            ''' matching the IsValueValidDelegate delegate.
            ''' </summary>
            Protected Overrides Function getMessageFormat() As String
                Return "The {0} method (""{1}.{2}"") failed. {3}"
            End Function
            Public Sub New()
                MyBase.New()
            End Sub

            Public Sub New(ByVal objectToPerformValidation As Object, ByVal nameOfValidateMethod As String)
                MyBase.New(objectToPerformValidation, nameOfValidateMethod)
            End Sub

            Public Sub New(ByVal descriptiveMessage As String, ByVal objectToPerformValidation As Object, ByVal nameOfValidateMethod As String)
                MyBase.New(descriptiveMessage, objectToPerformValidation, nameOfValidateMethod)
            End Sub

            Public Sub New(ByVal objectToPerformValidation As Object, ByVal nameOfValidateMethod As String, ByVal innerException As Exception)
                MyBase.New(objectToPerformValidation, nameOfValidateMethod, innerException)
            End Sub

            Public Sub New(ByVal descriptiveMessage As String, ByVal objectToPerformValidation As Object, ByVal nameOfValidateMethod As String, ByVal innerException As Exception)
                MyBase.New(descriptiveMessage, objectToPerformValidation, nameOfValidateMethod, innerException)
            End Sub

        End Class
#End Region

    End Class

    ''' <summary>
    ''' Reads and writes one property of one object through its PropertyInfo. This is the helper
    ''' built by createValueOnObjectUsingPropertyInfoHelper.
    ''' </summary>
    Friend Class ValueOnObjectUsingPropertyInfoHelper : Inherits ValueOnObjectHelper

        'Class constants
        Private Shared UNKNOWNPROPERTYINFOERRORMESSAGE As String = "Unknown PropertyInfo"

        'Class Attributes
        Private getSetPropertyInfo_ As PropertyInfo = Nothing

        'Class Properties
        Public Overrides Property Value() As Object
            Get
                Dim results As Object = Nothing

                If getSetPropertyInfo_ Is Nothing = False Then
                    ' GetGetMethod returns only a public getter. A property without one reaches
                    ' getValueAsObject as Nothing, which raises GetValueException.
                    results = getValueAsObject(getSetPropertyInfo_.GetGetMethod)
                Else
                    Throw New GetValueException(objectContainingValue, UNKNOWNPROPERTYINFOERRORMESSAGE)
                End If

                Return results
            End Get

            Set(ByVal value As Object)
                If getSetPropertyInfo_ Is Nothing = False Then
                    ' A property without a public setter yields Nothing here, and setValue then
                    ' raises SetValueException.
                    setValue(getSetPropertyInfo_.GetSetMethod, New Object() {value})
                Else
                    Throw New SetValueException(objectContainingValue, UNKNOWNPROPERTYINFOERRORMESSAGE)
                End If

            End Set
        End Property

        ''' <summary>
        ''' The PropertyInfo is not checked here. A Nothing PropertyInfo is reported on the first
        ''' get or set of Value.
        ''' </summary>
        Friend Sub New(ByVal objectThatHasProperty As Object, ByVal getSetPropertyInfo As PropertyInfo, ByVal valueValidation As IsValueValidDelegate)
            MyBase.New(objectThatHasProperty, valueValidation)
            getSetPropertyInfo_ = getSetPropertyInfo
        End Sub

    End Class

    ''' <summary>
    ''' Reads and writes through a pair of get and set delegates, passing the stored key each time.
    ''' For example, a value held in a keyed collection of the object can be read and written
    ''' without a property for each key.
    ''' </summary>
    Friend Class ValueOnObjectUsingGetAndSetDelegatesHelper : Inherits ValueOnObjectHelper

        'Class constants
        Protected Shared UNKNOWNGETVALUEDELEGATEERRORMESSAGE As String = "Unknown GetValueDelegate"
        Protected Shared UNKNOWNSETVALUEDELEGATEERRORMESSAGE As String = "Unknown SetValueDelegate"

        'Class Attributes
        Private getValueDelegate_ As GetValueDelegate = Nothing
        Private setValueDelegate_ As SetValueDelegate = Nothing

        ''' <summary>
        ''' Stays fixed for the helper's lifetime and becomes the key argument of both delegate
        ''' calls.
        ''' </summary>
        Private keyValue_ As Object = Nothing

        'Class Properties
        Public Overrides Property Value() As Object
            Get
                Dim results As Object = Nothing

                If getValueDelegate_ Is Nothing = False Then
                    ' The delegate's Method is called by reflection on objectContainingValue with
                    ' the built argument array. Any target that was bound into the delegate itself
                    ' is not used.
                    results = getValueAsObject(getValueDelegate_.Method, buildGetParameters())
                Else
                    Throw New GetValueException(objectContainingValue, UNKNOWNGETVALUEDELEGATEERRORMESSAGE)
                End If

                Return results
            End Get

            Set(ByVal value As Object)
                If setValueDelegate_ Is Nothing = False Then
                    setValue(setValueDelegate_.Method, buildSetParameters(value))
                Else
                    Throw New SetValueException(objectContainingValue, UNKNOWNSETVALUEDELEGATEERRORMESSAGE)
                End If

            End Set
        End Property

        ''' <summary>
        ''' Produces {objectContainingValue, keyValue_}, matching GetValueDelegate's object and key
        ''' parameters. Overridable so that a subclass can reshape the arguments.
        ''' </summary>
        Protected Overridable Function buildGetParameters() As Object()
            Dim results(1) As Object

            results(0) = objectContainingValue
            results(1) = keyValue_

            Return results
        End Function

        ''' <summary>
        ''' Produces {objectContainingValue, keyValue_, Value}, matching SetValueDelegate's three
        ''' parameters.
        ''' </summary>
        Protected Overridable Function buildSetParameters(ByVal Value As Object) As Object()
            Dim results(2) As Object

            results(0) = objectContainingValue
            results(1) = keyValue_
            results(2) = Value

            Return results
        End Function

        Friend Sub New(ByVal objectThatHasProperty As Object, ByVal getValueDelegate As GetValueDelegate, ByVal setValueDelegate As SetValueDelegate, ByVal keyValue As Object, ByVal valueValidation As IsValueValidDelegate)
            MyBase.New(objectThatHasProperty, valueValidation)
            getValueDelegate_ = getValueDelegate
            setValueDelegate_ = setValueDelegate
            keyValue_ = keyValue
        End Sub

        ''' <summary>
        ''' Leaves both delegates Nothing. It is for subclasses that read and write through fields
        ''' of their own, and the base Value would raise the Unknown delegate exceptions if used.
        ''' </summary>
        Protected Sub New(ByVal objectThatHasProperty As Object, ByVal keyValue As Object, ByVal valueValidation As IsValueValidDelegate)
            MyBase.New(objectThatHasProperty, valueValidation)
            keyValue_ = keyValue
        End Sub

    End Class

    ''' <summary>
    ''' Reads one value through either a get delegate or a PropertyInfo, and writes a new value to
    ''' any number of targets through an array of SetOperationUnitOfWork items. Its own Value
    ''' override replaces the base delegate pair entirely.
    ''' </summary>
    Friend Class ValueOnObjectUsingGetAndMutipleSetDelegatesAndPropertyInfosHelper : Inherits ValueOnObjectUsingGetAndSetDelegatesHelper

        'Class constants
        Protected Shared GETVALUEDELEGATEANDPROPERTYINFOBOTHNOTHING As String = "You must call one of the two constructors with either a valid, instatiated GetValueDelegate or PropertyInfo."
        Protected Shared GETVALUEDELEGATEANDPROPERTYINFOBOTHSET As String = "Both GetValueDelegate and PropertyInfo cannot be set, one must be selected. **This Should Not Happen****"

        Protected Shared SETVALUEDELEGATEANDPROPERTYINFOBOTHNOTHING As String = "You must call one of the two constructors with either a valid, instatiated SetValueDelegate or PropertyInfo."
        Protected Shared SETVALUEDELEGATEANDPROPERTYINFOBOTHSET As String = "Both SetValueDelegate and PropertyInfo cannot be set, one must be selected. **This Should Not Happen****"

        'Class Attributes
        Private getValueDelegate_ As GetValueDelegate = Nothing
        ''' <summary>
        ''' Exactly one of this field and getValueDelegate_ above must be set. Each constructor sets
        ''' only one, but Nothing can still be passed, and the getter checks the rule on every read.
        ''' </summary>
        Private getValuePropertyInfo_ As PropertyInfo = Nothing

        ''' <summary>
        ''' Holds the write targets. Nothing makes the setter throw, while an empty array is
        ''' accepted and writes nothing.
        ''' </summary>
        Private setValueUnitOfWorkCollection_() As SetOperationUnitOfWork = Nothing


        'Class Properties
        Public Overrides Property Value() As Object
            Get
                Dim results As Object = Nothing

                ' Enforces the one-source rule before reading, so exactly one of the two branches
                ' below runs.
                _validGetOperationMethods()

                ' Get operation
                If getValueDelegate_ Is Nothing = False Then
                    ' Uses the inherited buildGetParameters, so the key given to the constructor
                    ' becomes the delegate's second argument.
                    results = getValueAsObject(getValueDelegate_.Method, buildGetParameters())
                ElseIf getValuePropertyInfo_ Is Nothing = False Then
                    results = getValueAsObject(getValuePropertyInfo_.GetGetMethod)
                End If

                Return results
            End Get

            Set(ByVal value As Object)
                Dim eventHandlerRef As SetOperationUnitOfWork.SetWithPropertyInfo = Nothing

                If setValueUnitOfWorkCollection_ Is Nothing = False Then
                    ' A single handler delegate is reused for every unit. RemoveHandler only
                    ' detaches a delegate equal to the one that was attached, so the same handler
                    ' has to be used for both.
                    eventHandlerRef = AddressOf HandleSetWithPropertyInfo

                    For Each unitOfWork As SetOperationUnitOfWork In setValueUnitOfWorkCollection_
                        ' The handler is attached just for this write, so units built with a
                        ' PropertyInfo route their write through HandleSetWithPropertyInfo.
                        AddHandler unitOfWork.OnSetWithPropertyInfo, eventHandlerRef

                        Try
                            ' The units run in array order. An exception stops the remaining
                            ' units, while writes already made by earlier units stay in place.
                            unitOfWork.InvokeSetValueOperation(value)
                        Finally

                            ' Detaching in Finally stops handlers from piling up across writes. A
                            ' handler attached twice would otherwise run the setter twice on the
                            ' next write.
                            RemoveHandler unitOfWork.OnSetWithPropertyInfo, eventHandlerRef
                        End Try
                    Next
                Else
                    Throw New SetValueException(objectContainingValue, UNKNOWNSETVALUEDELEGATEERRORMESSAGE)
                End If

            End Set
        End Property

        ''' <summary>
        ''' Invokes the setter on the unit's object, objectWithSetMethod, with the value.
        ''' </summary>
        Friend Sub HandleSetWithPropertyInfo(ByVal objectWithSetMethod As Object, ByVal value As Object, ByVal setPropertyInfo As PropertyInfo)
            ' Uses the public setter only, so a property without one fails here.
            setPropertyInfo.GetSetMethod.Invoke(objectWithSetMethod, New Object() {value})
        End Sub

        ''' <summary>
        ''' Both sources missing and both sources set are each reported as a GetValueException
        ''' carrying its own explanatory message.
        ''' </summary>
        Private Sub _validGetOperationMethods()
            If getValueDelegate_ Is Nothing = True And getValuePropertyInfo_ Is Nothing = True Then
                Throw New GetValueException(GETVALUEDELEGATEANDPROPERTYINFOBOTHNOTHING, objectContainingValue, UNKNOWNGETVALUEDELEGATEERRORMESSAGE)
            End If

            ' Get operation
            If getValueDelegate_ Is Nothing = False And getValuePropertyInfo_ Is Nothing = False Then
                Throw New GetValueException(GETVALUEDELEGATEANDPROPERTYINFOBOTHSET, objectContainingValue, UNKNOWNGETVALUEDELEGATEERRORMESSAGE)
            End If
        End Sub

        Friend Sub New(ByVal objectThatHasProperty As Object, ByVal getValueDelegate As GetValueDelegate, ByVal setValueUnitOfWorkCollection() As SetOperationUnitOfWork, ByVal keyValue As Object, ByVal valueValidation As IsValueValidDelegate)
            MyBase.New(objectThatHasProperty, keyValue, valueValidation)
            getValueDelegate_ = getValueDelegate
            setValueUnitOfWorkCollection_ = setValueUnitOfWorkCollection
        End Sub

        Friend Sub New(ByVal objectThatHasProperty As Object, ByVal getValuePropertyInfo As PropertyInfo, ByVal setValueUnitOfWorkCollection() As SetOperationUnitOfWork, ByVal keyValue As Object, ByVal valueValidation As IsValueValidDelegate)
            MyBase.New(objectThatHasProperty, keyValue, valueValidation)
            getValuePropertyInfo_ = getValuePropertyInfo
            setValueUnitOfWorkCollection_ = setValueUnitOfWorkCollection
        End Sub

        ''' <summary>
        ''' One write target. It is either an object plus key written through a SetValueDelegate, or
        ''' an object written through a PropertyInfo.
        ''' </summary>
        Friend Class SetOperationUnitOfWork

            Public Delegate Sub SetWithPropertyInfo(ByVal objectWithSetMethod As Object, ByVal value As Object, ByVal setPropertyInfo As PropertyInfo)

            ''' <summary>
            ''' The PropertyInfo path raises this event instead of setting the value itself. With no
            ''' handler attached, RaiseEvent does nothing, so a PropertyInfo unit writes only when
            ''' invoked from the helper's Value setter.
            ''' </summary>
            Public Event OnSetWithPropertyInfo As SetWithPropertyInfo

            Private objectWithSetMethod_ As Object = Nothing
            ''' <summary>
            ''' Used only on the delegate path, where it becomes the delegate's key argument.
            ''' </summary>
            Private keyValue_ As Object = Nothing
            Private setValueDelegate_ As SetValueDelegate = Nothing
            Private setPropertyInfo_ As PropertyInfo = Nothing

            ''' <summary>
            ''' Enforces that exactly one of the delegate and the PropertyInfo is set before
            ''' writing. Both constructors set only one, so a violation comes from passing Nothing.
            ''' </summary>
            Public Sub InvokeSetValueOperation(ByVal value As Object)
                If setValueDelegate_ Is Nothing = True And setPropertyInfo_ Is Nothing = True Then
                    Throw New SetValueException(objectWithSetMethod_, SETVALUEDELEGATEANDPROPERTYINFOBOTHNOTHING)
                End If
                If setValueDelegate_ Is Nothing = False And setPropertyInfo_ Is Nothing = False Then
                    Throw New SetValueException(objectWithSetMethod_, SETVALUEDELEGATEANDPROPERTYINFOBOTHSET)
                End If

                If setValueDelegate_ Is Nothing = False Then
                    ' Unlike the base helper, this calls the delegate directly. A bound target
                    ' inside the delegate is honoured, and the object is passed as the first
                    ' argument as well.
                    setValueDelegate_.Invoke(objectWithSetMethod_, keyValue_, value)

                End If
                If setPropertyInfo_ Is Nothing = False Then
                    RaiseEvent OnSetWithPropertyInfo(objectWithSetMethod_, value, setPropertyInfo_)
                End If
            End Sub

            Friend Sub New(ByVal objectWithSetMethod As Object, ByVal keyValue As Object, ByVal setValueDelegate As SetValueDelegate)
                MyBase.New()
                objectWithSetMethod_ = objectWithSetMethod
                keyValue_ = keyValue
                setValueDelegate_ = setValueDelegate
            End Sub

            Friend Sub New(ByVal objectWithSetMethod As Object, ByVal keyValue As Object, ByVal setPropertyInfo As PropertyInfo)
                MyBase.New()
                objectWithSetMethod_ = objectWithSetMethod
                keyValue_ = keyValue
                setPropertyInfo_ = setPropertyInfo
            End Sub

        End Class

    End Class

#End Region

    ''' <summary>
    ''' Lazily fills cached reflection objects, either through a callback or by creating an instance
    ''' of a given type.
    ''' </summary>
    Protected NotInheritable Class SharedTypeInitializer
        ''' <summary>
        ''' The callback receives the variable ByRef and must assign the created object to it.
        ''' </summary>
        Delegate Sub InstantiateSharedObjectHandler(ByRef objectToInstantiate As Object)

        ''' <summary>
        ''' These typed overloads start from a fresh Nothing temp, so the callback always runs and
        ''' its result overwrites the caller's variable, whatever it held. A result of the wrong
        ''' type fails in CType with InvalidCastException.
        ''' </summary>
        Public Shared Sub InitializeSharedObject(ByRef objectToInitialize As MethodInfo, ByVal instantiateObjectCallback As InstantiateSharedObjectHandler)
            Dim temp As Object = Nothing
            InitializeSharedObject(temp, Nothing, instantiateObjectCallback)

            objectToInitialize = CType(temp, MethodInfo)
        End Sub
        Public Shared Sub InitializeSharedObject(ByRef objectToInitialize As PropertyInfo, ByVal instantiateObjectCallback As InstantiateSharedObjectHandler)
            Dim temp As Object = Nothing
            InitializeSharedObject(temp, Nothing, instantiateObjectCallback)

            objectToInitialize = CType(temp, PropertyInfo)
        End Sub
        Public Shared Sub InitializeSharedObject(ByRef objectToInitialize As SharedClassTypeBase, ByVal instantiateObjectCallback As InstantiateSharedObjectHandler)
            Dim temp As Object = Nothing
            InitializeSharedObject(temp, Nothing, instantiateObjectCallback)

            objectToInitialize = CType(temp, SharedClassTypeBase)
        End Sub
        'Primary method
        Public Shared Sub InitializeSharedObject(ByRef objectToInitialize As Object, ByVal typeOfObjectToInitialize As Type, Optional ByVal instantiateObjectCallback As InstantiateSharedObjectHandler = Nothing)

            ' Nothing happens when the variable is already set. Without a callback, Activator
            ' creates the type with an empty argument list, which needs a public parameterless
            ' constructor.
            If objectToInitialize Is Nothing = True Then
                If instantiateObjectCallback Is Nothing = True Then
                    objectToInitialize = Activator.CreateInstance(typeOfObjectToInitialize, New Object() {})
                Else
                    instantiateObjectCallback.Invoke(objectToInitialize)
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' The fields are Private Shared, so all instances, and every import class, share one cache for
    ''' the whole AppDomain. Each property fills its entry on first use.
    ''' </summary>
    Protected Class SharedTypesToPopulateProperties
        Private Shared bpmnDiagramType_ As SharedBPMNDiagramType = Nothing
        Private Shared bpmnGraphicalObjectType_ As SharedBPMNGraphicalObjectType = Nothing
        Private Shared functionClassType_ As SharedFunctionClassType = Nothing

        Public ReadOnly Property BPMNDiagramType() As SharedBPMNDiagramType
            Get
                ' This resolves to the primary Object overload with a type and no callback, so
                ' Activator creates the object. Visual Basic copies the ByRef Object result back
                ' into the typed field after the call.
                If bpmnDiagramType_ Is Nothing = True Then SharedTypeInitializer.InitializeSharedObject(bpmnDiagramType_, GetType(SharedBPMNDiagramType), Nothing)
                Return bpmnDiagramType_
            End Get
        End Property

        Public ReadOnly Property BPMNGraphicalObjectType() As SharedBPMNGraphicalObjectType
            Get
                If bpmnGraphicalObjectType_ Is Nothing = True Then SharedTypeInitializer.InitializeSharedObject(bpmnGraphicalObjectType_, GetType(SharedBPMNGraphicalObjectType), Nothing)
                Return bpmnGraphicalObjectType_
            End Get
        End Property

        Public ReadOnly Property FunctionClassType() As SharedFunctionClassType
            Get
                If functionClassType_ Is Nothing = True Then SharedTypeInitializer.InitializeSharedObject(functionClassType_, GetType(SharedFunctionClassType), Nothing)
                Return functionClassType_
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Supplies the property names that the shared type classes look up by reflection. The
    ''' subclasses shown use the defaults.
    ''' </summary>
    Public MustInherit Class SharedClassTypeBase
        Friend Overridable ReadOnly Property namePropertyName() As String
            Get
                Return "name"
            End Get
        End Property

        Friend Overridable ReadOnly Property descriptionPropertyName() As String
            Get
                Return "description"
            End Get
        End Property

    End Class 'class end
    ''' <summary>
    ''' Caches BPMNDiagram's "name" PropertyInfo, which _populateProcess uses to write the process
    ''' name onto a process diagram.
    ''' </summary>
    Protected NotInheritable Class SharedBPMNDiagramType : Inherits SharedClassTypeBase

        Private namePropertyType_ As PropertyInfo = Nothing
        'add other properites as needed.

        Public ReadOnly Property NamePropertyType() As PropertyInfo
            Get
                ' Because this instance is itself shared through SharedTypesToPopulateProperties,
                ' the reflection lookup runs once per AppDomain.
                If namePropertyType_ Is Nothing = True Then _
                    SharedTypeInitializer.InitializeSharedObject(namePropertyType_, AddressOf _instantiateNamePropertyType)

                Return namePropertyType_
            End Get
        End Property

        ''' <summary>
        ''' A shared callback has no Me, so it builds a throwaway instance to read the overridable
        ''' property name. GetProperty returns Nothing when no property has that exact name.
        ''' </summary>
        Private Shared Sub _instantiateNamePropertyType(ByRef objectToInstantiate As Object)
            Dim temp As New SharedBPMNDiagramType
            objectToInstantiate = GetType(BPMNDiagram).GetProperty(temp.namePropertyName)
        End Sub
    End Class
    ''' <summary>
    ''' Caches BPMNGraphicalObject's "name" PropertyInfo, which _populateTaskSubtask uses to write
    ''' task, subprocess and gateway names.
    ''' </summary>
    Protected NotInheritable Class SharedBPMNGraphicalObjectType : Inherits SharedClassTypeBase

        Private namePropertyType_ As PropertyInfo = Nothing
        'add other Propertys as needed.

        Public ReadOnly Property NamePropertyType() As PropertyInfo
            Get
                If namePropertyType_ Is Nothing = True Then _
                    SharedTypeInitializer.InitializeSharedObject(namePropertyType_, AddressOf _instantiateNamePropertyType)

                Return namePropertyType_
            End Get
        End Property
        Private Shared Sub _instantiateNamePropertyType(ByRef objectToInstantiate As Object)
            Dim temp As New SharedBPMNGraphicalObjectType
            objectToInstantiate = GetType(BPMNGraphicalObject).GetProperty(temp.namePropertyName)
        End Sub

    End Class 'Class end 
    ''' <summary>
    ''' Caches functionClass's "name" PropertyInfo, which _populateProcessGroup uses to write the
    ''' process group name.
    ''' </summary>
    Protected NotInheritable Class SharedFunctionClassType : Inherits SharedClassTypeBase

        Private namePropertyType_ As PropertyInfo = Nothing
        'add other Propertys as needed.

        Public ReadOnly Property NamePropertyType() As PropertyInfo
            Get
                If namePropertyType_ Is Nothing = True Then _
                    SharedTypeInitializer.InitializeSharedObject(namePropertyType_, AddressOf _instantiateNamePropertyType)

                Return namePropertyType_
            End Get
        End Property
        Private Shared Sub _instantiateNamePropertyType(ByRef objectToInstantiate As Object)
            Dim temp As New SharedFunctionClassType
            objectToInstantiate = GetType(functionClass).GetProperty(temp.namePropertyName)
        End Sub

    End Class
#End Region

#Region "Table Sub Methods"

    ''' <summary>
    ''' Creates the accessor only once per instance. The constructor calls it first, so the later
    ''' call from parseWorkSheet has no effect.
    ''' </summary>
    Private Sub _setupSharedTypes()
        If sharedTypes_ Is Nothing = True Then sharedTypes_ = New SharedTypesToPopulateProperties
    End Sub

    ''' <summary>
    ''' Returns the diagram's graphical object for the activity whose IP code matches, or Nothing
    ''' when the code is empty or unknown.
    ''' </summary>
    Private Function _getGraphicalObjectFromActivityObject(ByVal processTasksAndSubProcesses As bpmn.Collections.BPMNActivityObjects, ByVal ipCode As String) As BPMNGraphicalObject
        Dim results As BPMNGraphicalObject = Nothing

        If ipCode Is Nothing = False And ipCode <> String.Empty Then
            Dim graphicalObject As BPMNActivityObject = processTasksAndSubProcesses.getFromIPCode(ipCode)

            If graphicalObject Is Nothing = False Then
                ' The object is resolved through the activity's own diagram by id, so the caller
                ' receives what that diagram stores for the id rather than the collection's entry.
                results = graphicalObject.BPMNDiagram.getGraphicalObject(graphicalObject.id)
            End If
        End If

        Return results
    End Function

    ''' <summary>
    ''' Returns the diagram's graphical object for the gateway with the given name. results is never
    ''' assigned on a miss, so Nothing is returned when the collection is Nothing or no gateway has
    ''' that name.
    ''' </summary>
    Private Function _getGraphicalObjectFromGatewayName(ByVal gateways As bpmn.Collections.BPMNGateways, ByVal name As String) As BPMNGraphicalObject
        Dim results As BPMNGraphicalObject
        If gateways Is Nothing = False Then
            Dim graphicalObject As BPMNGateway = gateways.getFromName(name)

            If graphicalObject Is Nothing = False Then
                results = graphicalObject.BPMNDiagram.getGraphicalObject(graphicalObject.id)
            End If
        End If

        Return results
    End Function

    Private Function _createGetValueDelegate(ByVal methodToCallBack As System.Reflection.MethodInfo) As GetValueDelegate
        ' CreateDelegate throws ArgumentException when the method's signature does not fit
        ' GetValueDelegate.
        Return CType(System.Delegate.CreateDelegate(GetType(GetValueDelegate), methodToCallBack), GetValueDelegate)
    End Function

    Private Function _createDefaultIsValueValidDelegate() As IsValueValidDelegate
        ' getPrivateSharedMethodInfo searches only statics declared on the given type. This lookup
        ' therefore finds _defaultValidation only when ImportSoftwareExcelFile's BaseType is the
        ' class declaring it.
        Dim validationMethodInfo As System.Reflection.MethodInfo = getPrivateSharedMethodInfo(GetType(ImportSoftwareExcelFile).BaseType, "_defaultValidation")
        Return CType(System.Delegate.CreateDelegate(GetType(IsValueValidDelegate), validationMethodInfo), IsValueValidDelegate)
    End Function

    ''' <summary>
    ''' Returns True or throws, and never returns False. Both names being Nothing, either one being
    ''' Nothing, or a path that does not exist all raise ArgumentException. An empty fileName, for
    ''' instance, fails File.Exists and raises the INVALIDFILE message.
    ''' </summary>
    Private Function _isFileNameAndUniverseValid(ByVal fileName As String, ByVal universe As Universe) As Boolean
        Dim results As Boolean = False

        If fileName Is Nothing = True And universe Is Nothing = True Then
            Throw New ArgumentException(ErrorMessages.CONSTRUCTOR)
        ElseIf fileName Is Nothing = True Or universe Is Nothing = True Then
            Throw New ArgumentException(ErrorMessages.CONSTRUCTOR)
        ElseIf System.IO.File.Exists(fileName) = True Then
            results = True
        Else
            Throw New ArgumentException(ErrorMessages.INVALIDFILE)
        End If

        Return results
    End Function

    ''' <summary>
    ''' Uses the current value's Equals. Two Nothings count as identical, and exactly one Nothing
    ''' counts as different. For example, a boxed Integer 5 and the String "5" are different, so the
    ''' write proceeds.
    ''' </summary>
    Private Function _determineIfValuesAreIdentical(ByVal propertyValue As Object, ByVal value As Object) As Boolean
        Dim results As Boolean = False

        If propertyValue Is Nothing = False And value Is Nothing = False Then
            results = propertyValue.Equals(value)
        ElseIf propertyValue Is Nothing = True And value Is Nothing = True Then
            ' if both are nothing, then the values are the same.
            results = True
        End If

        Return results
    End Function

    ''' <summary>
    ''' Compares the universe process's name with the process name cell (column D by default). A
    ''' difference is recorded only when the tracker has the OtherImports category, and the cell is
    ''' not read at all otherwise.
    ''' </summary>
    Private Sub _trackProcessNameMismatch(ByVal range As XL.Range, ByVal processObjectName As String, ByVal currentRowNumber As Integer, ByVal processIdColumnNumber As Integer, ByVal processId As String, ByVal functionName As String, ByVal processObjectIPCode As String)
        Dim processNameFromCell As String

        If statisticsTracker_.OtherImportsStatistics Is Nothing = False Then
            processNameFromCell = getCellValue(range, currentRowNumber, ExcelSpreadsheetColumns.ColumnNames.ProcessName)
            ' The row and the name column's number are recorded together with the universe
            ' object's IP code, so the report can locate the mismatching cell.
            If processObjectName <> processNameFromCell Then addStatisticForProcessNameMismatchError(processObjectIPCode, currentRowNumber, ExcelSpreadsheetColumns.ColumnNames.ProcessName, processObjectName, Me.GetType, functionName)
        End If
    End Sub

#End Region

#Region "Populate Needed Object Arrays"
    ''' <summary>
    ''' Returns True only when the group abbreviation cell is empty. A column number of 0 or less
    ''' skips the cell and returns False.
    ''' </summary>
    Private Function _parseProcessGroup(ByVal currentRowNumber As Integer, ByVal range As XL.Range, ByVal functionsToUse As functionsClass) As Boolean
        Dim columnToParse As Integer
        Dim results As Boolean = False

        columnToParse = ExcelSpreadsheetColumns.ColumnNames.ProcessGroupAbbreviation
        If columnToParse > 0 Then results = _parseCellValue(currentRowNumber, columnToParse, range, functionsToUse)

        Return results
    End Function

    ''' <summary>
    ''' Returns True only when the process IP code cell is empty, and False when the column is
    ''' switched off.
    ''' </summary>
    Private Function _parseProcess(ByVal currentRowNumber As Integer, ByVal range As XL.Range, ByVal functionsToUse As functionsClass) As Boolean
        Dim columnToParse As Integer
        Dim results As Boolean = False

        columnToParse = ExcelSpreadsheetColumns.ColumnNames.ProcessIPCode
        If columnToParse > 0 Then results = _parseCellValue(currentRowNumber, columnToParse, range, functionsToUse)

        Return results
    End Function

    ''' <summary>
    ''' Returns True only when the first task/subprocess IP code cell is empty. A non-empty cell
    ''' starts the whole chain of value sets for the row.
    ''' </summary>
    Private Function _parseTaskSubprocess(ByVal currentRowNumber As Integer, ByVal range As XL.Range, ByVal functionsToUse As functionsClass) As Boolean
        Dim columnToParse As Integer
        Dim results As Boolean = False

        columnToParse = ExcelSpreadsheetColumns.ColumnNames.FirstTaskSubProcessIPCode
        If columnToParse > 0 Then results = _parseCellValue(currentRowNumber, columnToParse, range, functionsToUse)

        Return results
    End Function

    ''' <summary>
    ''' Reads one key cell and dispatches on which column it is. The return value means only "cell
    ''' was empty"; failed lookups are recorded as statistics or ignored, but never reported through
    ''' it.
    ''' </summary>
    Private Function _parseCellValue(ByVal currentRowNumber As Integer, ByVal columnToParse As Integer, ByVal range As XL.Range, ByVal functionsToUse As functionsClass) As Boolean
        Dim results As Boolean = False
        Dim cellValue As String = getCellValue(range, currentRowNumber, columnToParse)

        If cellValue <> String.Empty Then
            Dim functionItem As functionClass
            Dim processGroupAbbreviation As String
            Dim processGroup As functionClass
            Dim processItem As processWithoutSubProcessClass

            ' The Case values come from the current layout. If a derived layout gives two roles
            ' the same column, the first matching Case wins.
            Select Case columnToParse
                Case ExcelSpreadsheetColumns.ColumnNames.ProcessGroupAbbreviation
                    If processPopulateProcessGroupValues = True Then
                        ' An abbreviation not found in functionsToUse is ignored here without a
                        ' statistic. Only the process branch reports an unknown group.
                        functionItem = functionsToUse.getFunctionFromAbbreviation(cellValue)
                        If functionItem Is Nothing = False Then _populateProcessGroup(range, currentRowNumber, functionItem)
                    End If

                Case ExcelSpreadsheetColumns.ColumnNames.ProcessIPCode
                    If processPopulateProcessValues = True Then
                        ' The process is searched only within the group named in column A of the
                        ' same row.
                        processGroupAbbreviation = getCellValue(range, currentRowNumber, ExcelSpreadsheetColumns.ColumnNames.ProcessGroupAbbreviation)
                        processGroup = functionsToUse.getFunctionFromAbbreviation(processGroupAbbreviation)
                        If processGroup Is Nothing = False Then
                            ' The row is counted as soon as the group is found, even when the
                            ' process lookup then fails.
                            incrementRowsProcessed()
                            processItem = processGroup.getProcessFromExactIPCode(cellValue)
                            If processItem Is Nothing = False Then
                                _trackProcessNameMismatch(range, processItem.name, currentRowNumber, columnToParse, cellValue, "ImportExcelFileBase._parseCellValue", processItem.IPCode)
                                ' The process name cell sits right after the IP code column,
                                ' because _populateProcess reads columnToParse + 1.
                                _populateProcess(range, currentRowNumber, columnToParse, processItem)
                            Else
                                ' The obsolete overload is used, and the error goes to
                                ' NonExistentProcesses when the tracker has that list.
                                addStatisticsForMissingProcessObjectError(currentRowNumber, columnToParse, cellValue, "ImportExcelFileBase._parseCellValue")
                            End If
                        Else
                            addStatisticForError(String.Format("Spreadsheet Process Group with abbreviation ""{0}"" not found in Universe", processGroupAbbreviation), GetType(ImportExcelFileBase), "ImportExcelFileBase._parseCellValue", currentRowNumber, ExcelSpreadsheetColumns.ColumnNames.ProcessGroupAbbreviation, Nothing)
                        End If
                    End If

                Case ExcelSpreadsheetColumns.ColumnNames.FirstTaskSubProcessIPCode
                    ' This branch runs regardless of the populate flags. The detail start column
                    ' is worked out from the heading row for every row, and gives the same answer
                    ' on each.
                    _populateTaskSubtask(range, currentRowNumber, columnToParse, _calculateIndexOfFirstDetailColumn(range, currentRowNumber), functionsToUse)
            End Select
        Else
            ' An empty key cell returns True, which parseWorkSheet checks against the matching
            ' exit flag.
            results = True
        End If

        Return results
    End Function

    Private Sub _populateProcessGroup(ByVal range As XL.Range, ByVal currentRowNumber As Integer, ByVal functionItem As functionClass)
        ' Writes the group name cell onto the function's name property, skipping the write when
        ' the name is already equal.
        populatePropertyWithValue(functionItem, sharedTypes_.FunctionClassType.NamePropertyType, getCellValue(range, currentRowNumber, ExcelSpreadsheetColumns.ColumnNames.ProcessGroupName))
    End Sub

    Private Sub _populateProcess(ByVal range As XL.Range, ByVal currentRowNumber As Integer, ByVal columnToParse As Integer, ByVal processWithoutSubProcessItem As processWithoutSubProcessClass)
        ' The name is written onto the process's diagram rather than onto the process object
        ' itself.
        populatePropertyWithValue(processWithoutSubProcessItem.diagram, sharedTypes_.BPMNDiagramType.NamePropertyType, getCellValue(range, currentRowNumber, columnToParse + 1))
    End Sub

    ''' <summary>
    ''' Handles one IP code and name value set, then recurses to the next value set on the row while
    ''' the heading row marks one. For example, with sets at E/F and G/H, the first call handles
    ''' column 5 and the recursive call handles column 7, with its detail index raised by
    ''' numberOfDetailsCells.
    ''' </summary>
    Private Sub _populateTaskSubtask(ByVal range As XL.Range, ByVal currentRowNumber As Integer, ByVal columnToParse As Integer, ByVal indexOfFirstDetailValueCell As Integer, ByVal functionsToUse As functionsClass)
        Dim graphicalObjectToUpdate As BPMNGraphicalObject
        Dim nextValueSetColumn As Integer
        Dim nameColumn As Integer = columnToParse + 1
        Dim ipCode As String = getCellValue(range, currentRowNumber, columnToParse)
        Dim name As String = getCellValue(range, currentRowNumber, nameColumn)
        Dim processItem As processWithoutSubProcessClass
        ' Every call, recursive ones included, looks the group and process up again from columns A
        ' and C of the same row.
        Dim processGroup As functionClass = functionsToUse.getFunctionFromAbbreviation(getCellValue(range, currentRowNumber, ExcelSpreadsheetColumns.ColumnNames.ProcessGroupAbbreviation))

        If processGroup Is Nothing = False Then
            processItem = processGroup.getProcessFromExactIPCode(getCellValue(range, currentRowNumber, ExcelSpreadsheetColumns.ColumnNames.ProcessIPCode))
            ' A missing group or process ends the row's task processing quietly, including any
            ' further value sets. Missing processes are reported by the process column instead.
            If processItem Is Nothing = False Then
                graphicalObjectToUpdate = getGraphicalObjectToUpdate(processItem.diagram, ipCode, name)
                If graphicalObjectToUpdate Is Nothing = False Then
                    ' The name is written before the derived update, so updateTaskSubProcess sees
                    ' the name already changed.
                    populatePropertyWithValue(graphicalObjectToUpdate, sharedTypes_.BPMNGraphicalObjectType.NamePropertyType, name)
                    updateTaskSubProcess(graphicalObjectToUpdate, range, currentRowNumber, indexOfFirstDetailValueCell)
                End If

                ' The next value set is searched even when this set's object was not found. An
                ' unknown or empty IP code therefore does not stop later sets on the same row.
                nextValueSetColumn = _calculateNextTaskSubProcessValueSetIndex(range, currentRowNumber, columnToParse)
                If nextValueSetColumn > 0 Then _populateTaskSubtask(range, currentRowNumber, nextValueSetColumn, indexOfFirstDetailValueCell + numberOfDetailsCells, functionsToUse)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Finds the column where the first value set's details begin, as the column after the last
    ''' consecutive value set marked in the heading row. Only columns from G onward are checked.
    ''' Headings at G only give 9 (I), while no heading at G gives the default 5 plus 2, which is 7
    ''' (G).
    ''' </summary>
    Private Function _calculateIndexOfFirstDetailColumn(ByVal range As XL.Range, ByVal currentRowNumber As Integer) As Integer

        Dim results As Integer = -1
        Dim taskSubProcessValueSetStartColumn As Integer = -1

        Dim thereIsMoreValuesSets As Boolean
        ' The walk starts at the first value set's IP code column. Each step asks whether a
        ' heading sits two columns further on.
        taskSubProcessValueSetStartColumn = ExcelSpreadsheetColumns.ColumnNames.FirstTaskSubProcessIPCode

        Do
            'This is the IPCode Column
            taskSubProcessValueSetStartColumn = _calculateNextTaskSubProcessValueSetIndex(range, currentRowNumber, taskSubProcessValueSetStartColumn)

            ' deal with case of no "IP Code" at the top of the column.
            thereIsMoreValuesSets = (taskSubProcessValueSetStartColumn > 0)

            ' Every marked column becomes the candidate, so the last consecutive marked column
            ' wins.
            If thereIsMoreValuesSets = True Then
                results = taskSubProcessValueSetStartColumn

                'Else if there is no 'Task Subprocess Details' in the recently checked column, and there was no values in any previous columns, then Default to the initial value of column E.
            ElseIf results = -1 Then
                results = ExcelSpreadsheetColumns.ColumnNames.FirstTaskSubProcessIPCode 'This is needed for Custom Printing, Needs to remain.

                Exit Do
            End If

            ' A gap in the headings ends the walk, so value sets placed after an unmarked pair are
            ' not reached.
            thereIsMoreValuesSets = (taskSubProcessValueSetStartColumn > 0)
        Loop While thereIsMoreValuesSets

        ' All the Custom Printing needs to start in the first Detail.
        If results > 0 Then results += ExcelSpreadsheetColumnsBase.COLUMNSINTASKSUBPROCESSVALUESET ' I am assuming that all Details are exactly the same length as the first one; otherwise I'll need to loop here as well.

        Return results
    End Function

    ''' <summary>
    ''' Returns indexOfTaskSubProcessValueSet plus 2 when row 1 of that column holds the exact
    ''' task/subprocess heading, and -1 otherwise. For example, 5 gives 7 when G1 holds the heading.
    ''' The row argument is not used for the check.
    ''' </summary>
    Private Function _calculateNextTaskSubProcessValueSetIndex(ByVal range As XL.Range, ByVal currentRowNumber As Integer, ByVal indexOfTaskSubProcessValueSet As Integer) As Integer

        Dim results As Integer = -1
        Dim cellValue As String
        Dim IpCodeColumn As Integer

        IpCodeColumn = indexOfTaskSubProcessValueSet + ExcelSpreadsheetColumnsBase.COLUMNSINTASKSUBPROCESSVALUESET

        ' get cell value and test for IP code name
        cellValue = getCellValue(range, COLUMNHEADINGROWINDEX, IpCodeColumn)
        If cellValue = ExcelSpreadsheetColumnsBase.TASKSUBPROCESSIPCODECOLUMNHEADING Then
            results = IpCodeColumn
        End If

        ' Return the index of the next ID Code value set, or -1 if there is none.
        Return results
    End Function

    ''' <summary>
    ''' Attaches the same handler to every statistic item once, right after the tracker is created
    ''' in ParseFile.
    ''' </summary>
    Private Sub _addDebugStatisticsTrackingOutput()

        For Each statistic As IStatisticsStatisticTrackingItem In statisticsTracker_.StatisticItems
            AddHandler statistic.StatisticUpdated, AddressOf OnStatisticUpdated
        Next

    End Sub
    ''' <summary>
    ''' The body is empty, so subscribing to StatisticUpdated has no visible effect.
    ''' </summary>
    Private Sub OnStatisticUpdated(ByVal updatedStatistic As IStatisticsUpdateEventNewValue)

    End Sub
#End Region

#End Region

End Class
