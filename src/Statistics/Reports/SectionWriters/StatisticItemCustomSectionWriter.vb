' Abstract section writer for a statistic item. It keeps the item and passes the section body
' straight to the derived class, so at this level only the base separator precedes the derived
' lines, with no name or description.
Imports Excel_Interface.Statistics.Interfaces

Namespace Statistics.Reports.SectionWriters
    Friend MustInherit Class StatisticItemCustomSectionWriter
        Inherits StatisticsReportSectionWriter

#Region "Instance Variables"
        Private statisticItem_ As IStatisticsItem = Nothing
#End Region

#Region "Instance Properties"
        Protected Overridable ReadOnly Property StatisticItem() As IStatisticsItem
            Get
                Return statisticItem_
            End Get
        End Property
#End Region

#Region "Overrides"

        Protected Overrides Sub writeStatisticProperties _
            (ByVal statisticsReportWriter As IStatisticsReportOutputWriter)

            writeStatisticPropertiesAfterStatisticsItem(statisticsReportWriter)

        End Sub
#End Region

#Region "Constructor"

        Protected Sub New(ByVal statisticItem As IStatisticsItem)
            ' The parameterless base constructor supplies the default separator writer, a line of
            ' 80 asterisks.
            MyBase.new()
            Me.statisticItem_ = statisticItem

        End Sub

#End Region

#Region "Abstract Methods"
        Protected MustOverride Sub writeStatisticPropertiesAfterStatisticsItem(ByVal statisticsReportWriter As IStatisticsReportOutputWriter)

#End Region

    End Class
End Namespace
