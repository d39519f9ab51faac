Namespace Statistics.Interfaces
    ''' <summary>
    ''' Base of every statistic. Name and Description head its report section; ResetState returns it
    ''' to its empty state.
    ''' </summary>
    Public Interface IStatisticsItem
        ReadOnly Property Name As String
        ReadOnly Property Description As String
        ReadOnly Property IsDefault As Boolean
        Sub ResetState()
    End Interface
End Namespace
