' A statistic tracked while work runs: it writes its own report section and raises
' StatisticUpdated to pass listeners its new value.
Namespace Statistics.Interfaces
    Public Interface IStatisticsStatisticTrackingItem
        Inherits IStatisticsItem

        Sub WriteStatistics(statisticsReportWriter As IStatisticsReportOutputWriter)
        Event StatisticUpdated As StatisticUpdatedHandler
        Delegate Sub StatisticUpdatedHandler(newValue As IStatisticsUpdateEventNewValue)
    End Interface
End Namespace
