' Holds tracked statistics looked up by name. Callers can enumerate all of them or only the
' default ones, and can reset or clear the set. It also creates a report writer over the set, with
' a title and description the caller supplies.
Namespace Statistics.Interfaces
    Public Interface IStatisticsTrackStatistics
        ReadOnly Property Count As Integer
        ReadOnly Property StatisticItems As IStatisticsStatisticTrackingItem()
        Sub Add(statisticItem As IStatisticsStatisticTrackingItem)
        Function GetEnumerator() As IEnumerator
        Function GetEnumeratorForDefaultStatistics() As IEnumerator
        Function Item(statisticName As String) As IStatisticsStatisticTrackingItem
        Sub ResetStatistics()
        Sub ClearStatistics()
        Function CreateStatisticsReportWriter(reportTitle As String, reportDescription As String) As IStatisticsReportWriter
    End Interface
End Namespace
