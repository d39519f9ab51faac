' Turns a set of tracked statistics into a finished report output.
Namespace Statistics.Interfaces
    Public Interface IStatisticsReport
        Function BuildReport(statistics As IStatisticsTrackStatistics) As IStatisticsReportOutput
    End Interface
End Namespace
