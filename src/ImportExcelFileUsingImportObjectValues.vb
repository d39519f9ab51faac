' Imports a worksheet row by row into the universe, using value sets that a derived class builds,
' and turns the notifications those value sets raise into import statistics. parseWorkSheet calls
' buildValueSetsForSheet once per sheet and stores the result in importValueSets_. It then calls
' ExecuteRow for each data row, starting at row 2, until column A is blank. Each row's exceptions
' are recorded and do not stop the sheet. The On... handlers receive found, not-found, modified,
' mismatch and validation notifications and forward them to the base class's statistics methods.
' The modified handlers share lastRowIndexUsedForAddUpdate_, so a row counts once toward rows used
' for update. Optional timing and trace output come from ImportPerformanceTracing.
Imports UniverseCollector
Imports BPMN
Imports Excel_Interface.Statistics
Imports Excel_Interface.Statistics.ImportExcelFile
Imports Excel_Interface.Exceptions

Public MustInherit Class ImportExcelFileUsingImportObjectValues
    Inherits ImportExcelFileBase


#Region "Fields"

    'Array that holds all the value sets that need to be imported into the universe.
    Private importValueSets_ As IProcessImportValueSet()
    ''' <summary>
    ''' Row of the last add or update counted by _checkGlobalRowsUpdatedCounter. The value -1
    ''' matches no worksheet row, so the first modification in an import always counts.
    ''' </summary>
    Private lastRowIndexUsedForAddUpdate_ As Int32 = -1

    ''' <summary>
    ''' The signatures of a row's load (ExecuteRow) and of one value set's load.
    ''' </summary>
    Public Delegate Sub ExecuteRowHandler(ByVal row As Int32, ByVal range As Microsoft.Office.Interop.Excel.Range, ByVal valueSets As IProcessImportValueSet())
    ''' <summary>
    ''' ExecuteRow has the ExecuteRowHandler shape; ExecuteColumnHandler takes the same row and
    ''' range but a single value set.
    ''' </summary>
    Public Delegate Sub ExecuteColumnHandler(ByVal row As Int32, ByVal range As Microsoft.Office.Interop.Excel.Range, ByVal valueSet As IProcessImportValueSet)

#End Region

#Region "Constructor"

    ''' <summary>
    ''' The only constructor is Friend, so a class deriving from this MustInherit class must be in
    ''' the same assembly.
    ''' </summary>
    Friend Sub New()
    End Sub

#End Region

#Region "Abstract"
    'This method should be overriden in the derived class to load the value sets into the 
    'importValueSets_ array.
    Protected MustOverride Function buildValueSetsForSheet(ByVal universe As UniverseCollector.Universe, ByVal sheetName As String, ByVal columnHeadingRange As Microsoft.Office.Interop.Excel.Range) As IProcessImportValueSet()

#End Region

#Region "Row Handler"
    ''' <summary>
    ''' Loads one row into each entry of the field importValueSets_, in array order, and skips
    ''' Nothing entries. Exceptions from LoadFromImportRow are not caught here; they reach the
    ''' per-row Catch blocks in parseWorkSheet.
    ''' </summary>
    Private Sub ExecuteRow(ByVal row As Int32, ByVal range As Microsoft.Office.Interop.Excel.Range, ByVal valueSets As IProcessImportValueSet())
        Dim valueSet As IProcessImportValueSet

        For Each valueSet In importValueSets_
            If Not valueSet Is Nothing Then
                'load value sets
                valueSet.LoadFromImportRow(row, range)

                'if we are exiting on invalid keys then check to see if we should exit on this value set and if it is the case
                '   then exit the loop and control will continue after it
                If (Not valueSet.KeyValueObject Is Nothing) Then
                    ' Example: with sets A, B and C, where A's key is invalid and A has
                    ' ExitOnInvalidKey True, B and C are not loaded for this row. If
                    ' ExitOnInvalidKey is False, loading carries on. A set whose KeyValueObject is
                    ' Nothing never ends the row.
                    If (Not valueSet.KeyValueObject.IsValid()) And valueSet.ExitOnInvalidKey Then
                        Exit Sub
                    End If
                End If
            End If

        Next
    End Sub

#End Region

#Region "Override"
    ''' <summary>
    ''' Row 1 is never loaded as data. Rows start at 2 and stop at the first empty column-A cell, or
    ''' when the row number reaches rows.Count. An exception outside the row loop, such as one from
    ''' buildValueSetsForSheet, is rethrown wrapped with currentRowNumber, which is still 0 if the
    ''' loop had not begun.
    ''' </summary>
    Protected Overrides Sub parseWorkSheet(ByVal worksheet As Microsoft.Office.Interop.Excel.Worksheet, ByVal functionsToUse As UniverseCollector.functionsClass)
        Dim currentRowNumber As Int32
        Dim range As Microsoft.Office.Interop.Excel.Range, rows As Microsoft.Office.Interop.Excel.Range = Nothing
        Dim rowCounter As Int32 = 0
        Try

            'Get a reference to the first cell so we can generate text.
            range = worksheet.Cells

            'Get a reference to the rows in the worksheet
            rows = range.Rows

            'determine the value sets to be imported into the universe
            importValueSets_ = buildValueSetsForSheet(Me.Universe, worksheet.Name, worksheet.Cells)

            ' Created and used only inside ShouldRecordPerformance checks. With tracing off it
            ' stays Nothing, and none of the timer calls run.
            Dim overallPerformanceTracing As ImportPerformanceTracing
            If ImportPerformanceTracing.ShouldRecordPerformance Then
                overallPerformanceTracing = New ImportPerformanceTracing()

                Trace.WriteLine("**************************************************************************************************")
                Trace.WriteLine(String.Format("{0}({1}) Import Started on {2}", worksheet.Application.ActiveWorkbook.FullName, worksheet.Name, Date.Now.ToString()))
                ' EntireImport spans the whole row loop and is closed once the loop ends.
                overallPerformanceTracing.StartTimer("EntireImport")
            End If

            'Loop through each row in the worksheet
            currentRowNumber = 2

            While currentRowNumber < rows.Count

                Try
                    Dim currentCell As Microsoft.Office.Interop.Excel.Range

                    'Get a reference to the first cell.
                    currentCell = range.Item(currentRowNumber, 1)

                    'Since we are using a named range to get the entire spreadsheet, excel will return the full size of the spreadsheet,
                    'this check is to see if that has been reached, or if there are any blank cells in the spreadsheet.
                    If currentCell.Value Is Nothing Then
                        ' currentCell is handed to NAR on both the blank and the non-blank path,
                        ' before leaving the loop and before loading the row.
                        generalExcelFunctions.NAR(currentCell)
                        Exit While
                    End If
                    generalExcelFunctions.NAR(currentCell)

                    ' Each row is complete before the next one is read.
                    ExecuteRow(currentRowNumber, range, importValueSets_)

                    ' Counted only when ExecuteRow returns without throwing, which includes rows
                    ' cut short by an invalid key.
                    Me.incrementRowsProcessed()

                    If ImportPerformanceTracing.ShouldRecordPerformance Then
                        Trace.WriteLine(String.Empty)
                        Trace.WriteLine(String.Format("*START OF ROW {0}*************************************************************************************", currentRowNumber))
                        overallPerformanceTracing.StartTimer("ImportRow")
                    End If

                Catch ive As ImportValueSetValidationException
                    ' Row and column go into the message text, while the numeric row and column
                    ' arguments are -1. The exception's TargetSite supplies the reporting type and
                    ' method name.
                    Me.addStatisticForError(String.Format("**VALIDATION ERROR AT ROW {0}, COLUMN {1}** - {2}", currentRowNumber, ive.Col, ive.Message), ive.TargetSite.ReflectedType(), ive.TargetSite.Name, -1, -1, ive)

                    If ImportPerformanceTracing.ShouldRecordPerformance Then
                        Trace.WriteLine(String.Format("**VALIDATION ERROR AT ROW {0}, COLUMN {1}** - {2}", currentRowNumber, ive.Col, ive.Message))
                        Trace.Flush()
                    End If

                Catch ex As Exception
                    ' Any other exception is recorded with its full ToString text, and the loop
                    ' goes on to the next row. This catch must stay below the
                    ' ImportValueSetValidationException catch, because the first matching Catch
                    ' wins.
                    Me.addStatisticForError(String.Format("**UNKNOWN ERROR AT ROW {0}** - {1}", currentRowNumber, ex.ToString()), ex.TargetSite.ReflectedType(), ex.TargetSite.Name, -1, -1, ex)

                    If ImportPerformanceTracing.ShouldRecordPerformance Then
                        Trace.WriteLine(String.Format("**UNKNOWN ERROR AT ROW {0}** - {1}", currentRowNumber, ex.ToString()))
                        Trace.Flush()
                    End If
                End Try

                If ImportPerformanceTracing.ShouldRecordPerformance Then
                    overallPerformanceTracing.EndTimerAndWriteToLog("ImportRow", String.Format("Import Row({0}) Processing Complete", currentRowNumber))

                    Trace.WriteLine(String.Format("*END OF ROW {0}*************************************************************************************", currentRowNumber))
                    Trace.WriteLine(String.Empty)
                    Trace.Flush()

                    ' rowCounter only advances with tracing on and only feeds the EntireImport
                    ' message.
                    rowCounter = rowCounter + 1
                End If

                currentRowNumber = currentRowNumber + 1

            End While

            If ImportPerformanceTracing.ShouldRecordPerformance Then
                overallPerformanceTracing.EndTimerAndWriteToLog("EntireImport", String.Format("Entire Import Complete for {0} rows", rowCounter))
            End If

        Catch ex As Exception
            ' Wraps a failure that escaped the per-row handling, using the GENERALPROECSSINGERROR
            ' format with the row number reached.
            Throw New ApplicationException(String.Format(ErrorMessages.GENERALPROECSSINGERROR, currentRowNumber), ex)
        Finally
            If ImportPerformanceTracing.ShouldRecordPerformance Then
                Trace.WriteLine(String.Format("{0}({1}) Import Ended on {2}", worksheet.Application.ActiveWorkbook.FullName, worksheet.Name, Date.Now.ToString()))
                Trace.WriteLine("**************************************************************************************************")
            End If

            'clean up
            generalExcelFunctions.NAR(rows)
            ' Runs on success and failure alike. rows starts as Nothing and range is unassigned,
            ' so both may still be Nothing if worksheet.Cells failed.
            generalExcelFunctions.NAR(range)
        End Try
    End Sub

    Protected Overrides Function getStatisticsTracking() As Interfaces.IStatisticsTrackStatistics
        ' Statistics for this importer are tracked under the OtherImports configuration category.
        Return New ImportExcelFileProcessingStatistics(ImportExcelFileProcessingStatisticsConfgurationCategories.OtherImports)
    End Function

    ''' <summary>
    ''' The Get has no Return, so Visual Basic yields the Integer default, 0.
    ''' </summary>
    Protected Overrides ReadOnly Property numberOfDetailsCells() As Integer
        Get
        End Get
    End Property

    ''' <summary>
    ''' No-op in this class.
    ''' </summary>
    Protected Overrides Sub updateTaskSubProcess(ByVal graphicalObjectToUpdate As BPMN.BPMNGraphicalObject, ByVal range As Microsoft.Office.Interop.Excel.Range, ByVal currentRowNumber As Integer, ByVal indexOfFirstDetailValueCell As Integer)
    End Sub

#End Region

#Region "Event Handlers"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This method is called when a process group should be updated but the cache
    ''' could not find the object referenced.
    ''' </summary>
    ''' <param name="row">The row that is being processed.</param>
    ''' <param name="parsedRow">The parsed values for the row.</param>
    ''' <param name="ownerOccuranceFunction">The type of the class that called
    ''' the OnProcessGroupFound function</param>
    ''' <param name="occuranceFunctionName">The name of the function that raised
    ''' the event.</param>
    ''' -----------------------------------------------------------------------------
    Public Sub OnProcessGroupNotFound(ByVal row As Int32, ByVal parsedRow As Object, ByVal ownerOccuranceFunction As Type, ByVal occuranceFunctionName As String)
        Dim processGroup As ProcessGroup = CType(parsedRow, ProcessGroup)
        ' Reports the missing group by its abbreviation value and that value's column, so the
        ' error points at the abbreviation cell.
        Me.addStatisticsForMissingProcessObjectError(row, processGroup.Abbreviation.ColumnIndex, processGroup.Abbreviation.Value, occuranceFunctionName)
    End Sub
    Public Sub OnProcessGroupFound(ByVal row As Int32, ByVal parsedRow As Object)
        ' A found group is counted by its abbreviation each time it is reported.
        Me.incrementProcessGroupsProcessed(CType(parsedRow, ProcessGroup).Abbreviation.Value)
    End Sub
    Public Sub OnProcessGroupModified(ByVal row As Int32, ByVal parsedRow As Object, ByVal cachedInstance As Object, ByVal wasAdded As Boolean, ByVal wasUpdated As Boolean, ByVal wasDeleted As Boolean)
        ' For groups only the row counter changes; the added, updated and deleted flags are
        ' ignored.
        Me._checkGlobalRowsUpdatedCounter(row)
    End Sub
    Public Sub OnProcessGroupNameMismatch(ByVal row As Int32, ByVal parsedRow As Object, ByVal cachedInstance As Object, ByVal ownerOriginatingFunction As Type, ByVal originatingFunctionName As String)
        Dim pgValueObject As ProcessGroup = CType(parsedRow, ProcessGroup)

        ' Reports the name cell's column and text together with the group abbreviation.
        Me.addStatisticForProcessNameMismatchError(pgValueObject.Abbreviation.Value, row, pgValueObject.Name.ColumnIndex, CStr(pgValueObject.Name.Value), Nothing, originatingFunctionName)
    End Sub
    'Increments the processes processed
    Public Sub OnProcessNotFound(ByVal row As Int32, ByVal parsedRow As Object, ByVal ownerOccuranceFunction As Type, ByVal occuranceFunctionName As String)
        ' Unlike OnProcessGroupNotFound, this passes the parsed row and caller type straight to
        ' another addStatisticsForMissingProcessObjectError overload.
        Me.addStatisticsForMissingProcessObjectError(row, parsedRow, ownerOccuranceFunction, occuranceFunctionName)
    End Sub
    Public Sub OnProcessFound(ByVal row As Int32, ByVal parsedRow As Object)
        Me.incrementProcessesProcessed(CType(parsedRow, Process).IPCode.Value)
    End Sub
    Public Sub OnProcessModified(ByVal row As Int32, ByVal parsedRow As Object, ByVal cachedInstance As Object, ByVal wasAdded As Boolean, ByVal wasUpdated As Boolean, ByVal wasDeleted As Boolean)
        Me._checkGlobalRowsUpdatedCounter(row)

        ' A found process is counted every time, but a modified one only when it was added;
        ' updates and deletes only touch the row counter.
        If wasAdded Then
            Me._incrementProcessProcessed(row, parsedRow, cachedInstance)
        End If
    End Sub
    Public Sub OnProcessNameMisMatch(ByVal row As Int32, ByVal parsedRow As Object, ByVal cachedInstance As Object, ByVal ownerOccuranceFunction As Type, ByVal occuranceFunctionName As String)
        Dim pValueObject As Process = CType(parsedRow, Process)

        Me.addStatisticForProcessNameMismatchError(pValueObject.IPCode.Value, row, pValueObject.Name.ColumnIndex, CStr(pValueObject.Name.Value), Nothing, occuranceFunctionName)
    End Sub
    'Increments the tasks processed
    Friend Sub OnTaskModified(ByVal row As Int32, ByVal parsedRow As Object, ByVal cachedInstance As Object, ByVal wasAdded As Boolean, ByVal wasUpdated As Boolean, ByVal wasDeleted As Boolean)
        Me._checkGlobalRowsUpdatedCounter(row)

        ' Same rule as processes: only an added task increments the task count here, while
        ' OnTaskFound always counts.
        If wasAdded Then
            Me._incrementTaskProcessed(row, parsedRow)
        End If
    End Sub
    Friend Sub OnTaskFound(ByVal row As Int32, ByVal parsedRow As Object)
        Me._incrementTaskProcessed(row, parsedRow)
    End Sub
    Friend Sub OnTaskChangedToSubProcess(ByVal newSubProcess As BPMNSubProcess, ByVal parsedRow As Object, ByVal taskCausingSubProcessChange As Object)
        If Not Me.statisticsTracker.ProcessDecompositionStatistics Is Nothing Then
            ' When a task turns into a subprocess, one task is taken back off TasksProcessed.
            ' Nothing is decremented when decomposition statistics are not tracked.
            Me.statisticsTracker.ProcessDecompositionStatistics.TasksProcessed.DecrementCounter()
        End If
    End Sub
    'Increments the gateways processed
    Friend Sub OnGatewayModified(ByVal row As Int32, ByVal parsedRow As Object, ByVal cachedInstance As Object, ByVal wasAdded As Boolean, ByVal wasUpdated As Boolean, ByVal wasDeleted As Boolean)
        Me._checkGlobalRowsUpdatedCounter(row)

        If wasAdded Then
            Me._incrementGatewayProcessed(row, parsedRow, cachedInstance)
        End If
    End Sub
    Friend Sub OnGatewayFound(ByVal row As Int32, ByVal parsedRow As Object)
        ' Found gateways have no cached instance, so they are counted by the parsed name.
        Me._incrementGatewayProcessed(row, parsedRow)
    End Sub
    'Increments the subprocesses processed
    Friend Sub OnSubProcessModified(ByVal row As Int32, ByVal parsedRow As Object, ByVal cachedInstance As Object, ByVal wasAdded As Boolean, ByVal wasUpdated As Boolean, ByVal wasDeleted As Boolean)
        ' Subprocess changes only count toward rows used for update.
        Me._checkGlobalRowsUpdatedCounter(row)
    End Sub
    'Increments the details row modified
    Friend Sub OnDetailModified(ByVal row As Int32, ByVal parsedRow As Object, ByVal cachedInstance As Object, ByVal wasAdded As Boolean, ByVal wasUpdated As Boolean, ByVal wasDeleted As Boolean)
        Me._checkGlobalRowsUpdatedCounter(row)
    End Sub

    Friend Sub OnValidationError(ByVal row As Int32, ByVal column As Int32, ByVal description As String)
        Dim originalText As String = String.Format("**Validation Error at Row({0}), Column({1}) - {2}.", row, column, description)
        ' Written to the trace regardless of the performance switch, and recorded with the real
        ' row and column rather than -1.
        Trace.WriteLine(originalText)
        Trace.Flush()
        Me.addStatisticForError(originalText, Nothing, Nothing, row, column, Nothing)
    End Sub

    Private Sub _checkGlobalRowsUpdatedCounter(ByVal row As Int32)
        ' Counts a row once. Example: a task and a gateway both modified on row 7 give one
        ' increment, and a change on row 8 gives another. Only consecutive repeats merge, so
        ' coming back to row 7 after row 8 counts again.
        If Not Me.lastRowIndexUsedForAddUpdate_ = row Then
            Me.incrementRowsUsedForUpdate()
            Me.lastRowIndexUsedForAddUpdate_ = row
        End If
    End Sub
    Private Sub _incrementProcessProcessed(ByVal row As Int32, ByVal parsedRow As Object, ByVal cachedInstance As Object)
        Me.incrementProcessesProcessed(CType(parsedRow, Process).IPCode.Value)
    End Sub
    Private Sub _incrementTaskProcessed(ByVal row As Int32, ByVal parsedRow As Object, ByVal cachedInstance As Object)
        Me.incrementTasksProcessed(CType(parsedRow, TaskSubProcessItem).IPCode.Value)
    End Sub
    Private Sub _incrementTaskProcessed(ByVal row As Int32, ByVal parsedRow As Object)
        ' Overload for callers with no cached instance; the parsed row is cast to
        ' TaskSubProcessItem.
        Me._incrementTaskProcessed(row, parsedRow, Nothing)
    End Sub
    Private Sub _incrementGatewayProcessed(ByVal row As Int32, ByVal parsedRow As Object, ByVal cachedInstance As Object)
        ' Starts from the parsed Name cell text. When a cached BPMNGateway is given, its id is
        ' used instead, so a gateway reported by OnGatewayModified as added is counted by id.
        Dim name As String = CStr(CType(parsedRow, TaskSubProcessItem).Name.Value)

        If Not cachedInstance Is Nothing Then
            name = CType(cachedInstance, BPMNGateway).id
        End If

        Me.incrementGatewaysProcessed(name)
    End Sub
    Private Sub _incrementGatewayProcessed(ByVal row As Int32, ByVal parsedRow As Object)
        Me._incrementGatewayProcessed(row, parsedRow, Nothing)
    End Sub
#End Region

End Class
