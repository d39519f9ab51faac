Namespace Statistics.Interfaces
    ''' <summary>
    ''' Base of every statistic. ResetState returns it to its empty state.
    ''' </summary>
    Public Interface IStatisticsItem
        ReadOnly Property IsDefault As Boolean
        Sub ResetState()
    End Interface
End Namespace
