Imports Excel_Interface.Statistics.ImportExcelFile
Imports Excel_Interface.Statistics.Reports.ReportWriters
Imports Excel_Interface.Statistics.StatisticTracking
Imports Xunit

''' <summary>
''' The import statistics report, reached the way ImportExcelFileBase builds it. Each
''' configuration's own statistics are Shared between trackers, so the tests reset first and run
''' in this one class, one at a time.
''' </summary>
Public Class StatisticsTests

    ''' <summary>
    ''' Writes the tracker's statistic items through a report writer into an in-memory output and
    ''' returns the text. The assertions search this text, so the title "Import Of Roles" and the
    ''' description "Roles read from the workbook" surface as the "Import Of Roles: Roles read from
    ''' the workbook" line.
    ''' </summary>
    Private Shared Function writeReport(ByVal tracker As ImportExcelFileProcessingStatistics) As String
        Using output As New StatisticsReportOutput
            ' The output is opened before the writer runs, and the text is read inside the Using
            ' block while the output still exists.
            output.Open()
            Call New StatisticsReportWriter("Import Of Roles", "Roles read from the workbook", tracker.StatisticItems).WriteStatisticsReport(output)
            Return output.ToStringBuilder.ToString
        End Using
    End Function

    ''' <summary>
    ''' Each row pairs a configuration with the name of one statistic that only that configuration
    ''' adds to the report, alongside the default statistics both share.
    ''' </summary>
    <Theory>
    <InlineData(ImportExcelFileProcessingStatisticsConfgurationCategories.OtherImports, "NonExistentProcessErrorStatistics")>
    <InlineData(ImportExcelFileProcessingStatisticsConfgurationCategories.ProcessDecompositionImport, "Tasks Processed")>
    Public Sub ReportShowsCountsAndErrors(ByVal configuration As ImportExcelFileProcessingStatisticsConfgurationCategories, ByVal configurationStatisticName As String)
        Dim tracker As New ImportExcelFileProcessingStatistics(configuration)
        ' Resetting first clears counts and errors left in the Shared statistics by earlier tests.
        ' Without it, the count below could read more than 3.
        tracker.ResetStatistics()
        ' Three increments produce the expected "Number Of Occurrences: 3".
        tracker.DefaultStatistics.NumberOfRowsProcessed.IncrementCounter()
        tracker.DefaultStatistics.NumberOfRowsProcessed.IncrementCounter()
        tracker.DefaultStatistics.NumberOfRowsProcessed.IncrementCounter()
        ' Row 7 and column 3 come back as "[7,3]". The FormatException supplies the expected
        ' exception type.
        tracker.DefaultStatistics.ApplicationErrors.Add(New ErrorStatistic("Role name is empty.", GetType(StatisticsTests), "StatisticsTests.writeReport", 7, 3, New FormatException(), Nothing))

        Dim report As String = writeReport(tracker)

        Assert.Contains("Import Of Roles: Roles read from the workbook", report)
        Assert.Contains("Statistic Name: Number Of Rows Processed", report)
        Assert.Contains("Number Of Occurrences: 3", report)
        Assert.Contains("Statistic Name: " & configurationStatisticName, report)
        Assert.Contains("Exception Type: System.FormatException", report)
        Assert.Contains("Message: Role name is empty.", report)
        ' The type and the method name passed with the error are expected to come back as the
        ' private writeReport declaration.
        Assert.Contains("Method Name: Private Method writeReport(", report)
        Assert.Contains("Sheet [Row,Column]: [7,3]", report)
        Assert.Contains("Error Count: 1", report)
    End Sub

    <Fact>
    Public Sub ReportAfterResetShowsZeroCountsAndNoErrors()
        Dim tracker As New ImportExcelFileProcessingStatistics(ImportExcelFileProcessingStatisticsConfgurationCategories.ProcessDecompositionImport)
        ' These two counters are raised to 1 so that the check below can show the reset brought
        ' them back.
        tracker.ProcessDecompositionStatistics.TasksProcessed.IncrementCounter()
        tracker.DefaultStatistics.NumberOfUniverseUpdates.IncrementCounter()
        ' This overload is given no type or exception, only the message and the row and column.
        tracker.DefaultStatistics.ApplicationErrors.Add(New ErrorStatistic("Task row skipped.", Nothing, 4, 2, Nothing, Nothing))
        ' Seeing the message before the reset shows that its absence afterwards comes from
        ' ResetStatistics, not from a report that never listed it.
        Assert.Contains("Task row skipped.", writeReport(tracker))

        tracker.ResetStatistics()
        Dim report As String = writeReport(tracker)

        Assert.DoesNotContain("Task row skipped.", report)
        ' Both counters raised above would print 1 if the reset had not cleared them.
        Assert.DoesNotContain("Number Of Occurrences: 1", report)
        Assert.Contains("Number Of Occurrences: 0", report)
        Assert.Contains("Error Count: 0", report)
    End Sub
End Class
