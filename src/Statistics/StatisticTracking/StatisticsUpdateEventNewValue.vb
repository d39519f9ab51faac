Imports Excel_Interface.Statistics.Interfaces
Namespace Statistics.StatisticTracking
    ''' <summary>
    ''' Payload of StatisticUpdated: a counter sends its new count, an error collection the new
    ''' error. The field the sender does not use stays 0 or Nothing.
    ''' </summary>
    Friend Class StatisticsUpdateEventNewValue
        Implements IStatisticsUpdateEventNewValue

        Public ReadOnly Property Name As String Implements IStatisticsUpdateEventNewValue.Name
        Public ReadOnly Property Description As String Implements IStatisticsUpdateEventNewValue.Description
        Public ReadOnly Property Count As Integer Implements IStatisticsUpdateEventNewValue.Count
        Public ReadOnly Property ErrorStatistic As IStatisticsErrorStatistic Implements IStatisticsUpdateEventNewValue.ErrorStatistic

        Public Sub New(ByVal name As String, ByVal description As String, ByVal count As Integer)
            Me.Name = name
            Me.Description = description
            Me.Count = count
        End Sub

        Public Sub New(ByVal name As String, ByVal description As String, ByVal errorStatistic As IStatisticsErrorStatistic)
            Me.Name = name
            Me.Description = description
            Me.ErrorStatistic = errorStatistic
        End Sub
    End Class
End Namespace
