' Writes the section for a counter statistic: the inherited separator, name and description lines,
' then its occurrence count.
Imports Excel_Interface.Statistics.Interfaces

Namespace Statistics.Reports.SectionWriters
    Friend Class CounterStatisticSectionWriter
        Inherits StatisticItemSectionWriter

#Region "Instance Variables"
        ''' <summary>
        ''' Kept with the counter type so Counter can be read; the base class exposes the item only
        ''' as IStatisticsItem.
        ''' </summary>
        Private statisticItem_ As IStatisticsCounterStatistic = Nothing
#End Region

#Region "Overrides"
        Protected Overrides Sub writeStatisticPropertiesAfterStatisticsItem _
            (ByVal statisticsReportWriter As IStatisticsReportOutputWriter)
            ' A counter of 12 gives "Number Of Occurrences: 12".
            statisticsReportWriter.WriteLine(String.Format("Number Of Occurrences: {0}", _
                                                            statisticItem_.Counter))
        End Sub
#End Region

#Region "Constructors"
        Public Sub New(ByVal statisticItem As IStatisticsCounterStatistic)
            MyBase.New(statisticItem)
            Me.statisticItem_ = statisticItem

        End Sub
#End Region


    End Class

End Namespace
