' A report heading that can also write the whole statistics report into an output.
Namespace Statistics.Interfaces
    Public Interface IStatisticsReportWriter
        Inherits IStatisticsReportHeading

        Sub WriteStatisticsReport(statisticsReportOutput As IStatisticsReportOutput)
    End Interface
End Namespace
