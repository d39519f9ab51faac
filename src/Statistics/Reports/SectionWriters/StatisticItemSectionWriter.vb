' Section writer that puts the item's name and description lines after the inherited separator and
' before the lines added by the derived class.
Imports Excel_Interface.Statistics.Interfaces

Namespace Statistics.Reports.SectionWriters
    Friend MustInherit Class StatisticItemSectionWriter
        Inherits StatisticItemCustomSectionWriter

#Region "Overrides"
        Protected Overrides Sub writeStatisticProperties _
                (ByVal statisticsReportWriter As IStatisticsReportOutputWriter)
            'add the name and description
            statisticsReportWriter.WriteLine(String.Format("Statistic Name: {0}", StatisticItem.Name))
            ' An item named "Rows Read" gives "Statistic Name: Rows Read", then its "Description:
            ' ..." line, ahead of the derived lines.
            statisticsReportWriter.WriteLine(String.Format("Description: {0}", StatisticItem.Description))

            'add the derived generic statistice information
            writeStatisticPropertiesAfterStatisticsItem(statisticsReportWriter)

        End Sub
#End Region

#Region "Constructor"
        Public Sub New(ByVal statisticItem As IStatisticsItem)

            MyBase.New(statisticItem)

        End Sub
#End Region


    End Class

End Namespace
