' The payload of StatisticUpdated: which statistic changed, its count, and for error statistics
' the recorded error.
Namespace Statistics.Interfaces
    Public Interface IStatisticsUpdateEventNewValue
        ReadOnly Property Name As String
        ReadOnly Property Description As String
        ReadOnly Property Count As Integer
        ReadOnly Property ErrorStatistic As IStatisticsErrorStatistic
    End Interface
End Namespace
