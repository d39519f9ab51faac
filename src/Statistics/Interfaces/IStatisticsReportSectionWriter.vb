' Renders one statistic's section of a report into an output writer.
Namespace Statistics.Interfaces
    Public Interface IStatisticsReportSectionWriter
        Sub WriteSection(statisticsReportWriter As IStatisticsReportOutputWriter)
    End Interface
End Namespace
