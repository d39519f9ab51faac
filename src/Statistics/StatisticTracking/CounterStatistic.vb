Option Strict On
Imports Excel_Interface.Statistics.Interfaces
Imports Excel_Interface.Statistics.Reports.SectionWriters
Namespace Statistics.StatisticTracking
    ''' <summary>
    ''' Counts occurrences of one event. Its report section gives the name, the description and
    ''' "Number Of Occurrences: N".
    ''' </summary>
    Public Class CounterStatistic
        Implements IStatisticsCounterStatistic

        ''' <summary>
        ''' Raised by IncrementCounter and DecrementCounter with the new count; resets raise nothing.
        ''' </summary>
        Public Event StatisticUpdated As IStatisticsStatisticTrackingItem.StatisticUpdatedHandler Implements IStatisticsStatisticTrackingItem.StatisticUpdated

        Public ReadOnly Property Name As String Implements IStatisticsItem.Name
        Public ReadOnly Property Description As String Implements IStatisticsItem.Description
        Public ReadOnly Property IsDefault As Boolean Implements IStatisticsItem.IsDefault

        Private counter_ As Integer

        Public ReadOnly Property Counter As Integer Implements IStatisticsCounterStatistic.Counter
            Get
                Return counter_
            End Get
        End Property

        ''' <summary>
        ''' Nothing until the first WriteStatistics when no writer was given; the default one is
        ''' then built once and kept.
        ''' </summary>
        Private statisticsReportSectionWriter_ As IStatisticsReportSectionWriter

        Public Sub IncrementCounter() Implements IStatisticsCounterStatistic.IncrementCounter
            counter_ += 1
            RaiseEvent StatisticUpdated(New StatisticsUpdateEventNewValue(Name, Description, counter_))
        End Sub

        Public Sub DecrementCounter() Implements IStatisticsCounterStatistic.DecrementCounter
            counter_ -= 1
            RaiseEvent StatisticUpdated(New StatisticsUpdateEventNewValue(Name, Description, counter_))
        End Sub

        Public Sub ResetCounter() Implements IStatisticsCounterStatistic.ResetCounter
            counter_ = 0
        End Sub

        Public Sub ResetState() Implements IStatisticsItem.ResetState
            ResetCounter()
        End Sub

        Public Sub WriteStatistics(ByVal statisticsReportWriter As IStatisticsReportOutputWriter) Implements IStatisticsStatisticTrackingItem.WriteStatistics
            If statisticsReportSectionWriter_ Is Nothing Then
                statisticsReportSectionWriter_ = New CounterStatisticSectionWriter(Me)
            End If
            statisticsReportSectionWriter_.WriteSection(statisticsReportWriter)
        End Sub

        ''' <summary>
        ''' A Nothing writer gives the default counter section at the first write.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal description As String, ByVal isDefault As Boolean, ByVal statisticsReportSectionWriter As IStatisticsReportSectionWriter)
            Me.Name = name
            Me.Description = description
            Me.IsDefault = isDefault
            statisticsReportSectionWriter_ = statisticsReportSectionWriter
        End Sub
    End Class
End Namespace
