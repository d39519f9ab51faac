' Writes a report heading to an output writer, optionally naming an output file.
Namespace Statistics.Interfaces
    Public Interface IStatisticsReportHeadingWriter
        Sub WriteSection(statisticsReportWriter As IStatisticsReportOutputWriter, Optional outputFilename As String = Nothing)
    End Interface
End Namespace
