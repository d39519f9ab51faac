Namespace Statistics.Interfaces
''' <summary>
''' Extends a tracked statistic with an integer counter that can be incremented, decremented or
''' reset.
''' </summary>
Public Interface IStatisticsCounterStatistic
    Inherits IStatisticsStatisticTrackingItem

    ReadOnly Property Counter() As Integer
    Sub IncrementCounter()
    Sub DecrementCounter()
    Sub ResetCounter()
End Interface
End Namespace
