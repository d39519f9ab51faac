' Writes the section for a collection of error statistics. After the inherited separator, name and
' description, each error item is framed by separator lines and written by its own section writer.
' The error count closes the section.
Imports Excel_Interface.Statistics.Interfaces

Namespace Statistics.Reports.SectionWriters

    Friend Class ErrorStatisticCollectionSectionWriter
        Inherits StatisticItemSectionWriter

#Region "Instance Variables"
        Private statisticItem_ As IStatisticsErrorStatisticCollection = Nothing
        ''' <summary>
        ''' Writes the lines that frame each error item; it must be set whenever the collection has
        ''' items.
        ''' </summary>
        Private errorItemSeperatorWriter_ As IStatisticsReportSectionSeperatorWriter

#End Region

#Region "Overrides"

        Protected Overrides Sub writeStatisticPropertiesAfterStatisticsItem _
                    (ByVal statisticsReportWriter As IStatisticsReportOutputWriter)


            'write the error collection into the report

            Dim errorItem As IStatisticsErrorCollectionItemWriter
            Dim errorStatisticReportSectionwriter As IStatisticsReportSectionWriter

            ' With an empty collection no separators are written, and only the count line follows,
            ' e.g. "Error Count: 0".
            For Each errorItem In statisticItem_

                errorStatisticReportSectionwriter = errorItem.StatisticsReportSectionWriter
                'add a seperatorr
                errorItemSeperatorWriter_.WriteSection(statisticsReportWriter)

                'write the error item
                errorStatisticReportSectionwriter.WriteSection(statisticsReportWriter)
                ' Each item gets a separator before and after, so two adjacent items are parted by
                ' two separator lines.
                errorItemSeperatorWriter_.WriteSection(statisticsReportWriter)

            Next

            'write the error count to the report
            statisticsReportWriter.WriteLine(StatisticsReportSectionWriter. _
                FormatLabelTextAndValue("Error Count", statisticItem_.Count))

        End Sub


#End Region

#Region "Constructor"

        Public Sub New(ByVal statisticItem As IStatisticsErrorStatisticCollection, _
                       ByVal errorItemSeperatorWriter As IStatisticsReportSectionSeperatorWriter)

            MyBase.new(statisticItem)
            Me.statisticItem_ = statisticItem
            Me.errorItemSeperatorWriter_ = errorItemSeperatorWriter

        End Sub

#End Region

    End Class

End Namespace
