' Abstract base for section writers that write their whole section themselves, with no separator
' written before it.
Imports Excel_Interface.Statistics.Interfaces

Namespace Statistics.Reports.SectionWriters
    Friend MustInherit Class StatisticItemCustomSectionWithNoSeperaotrWriter
        Implements IStatisticsReportSectionWriter

#Region "Public Instance Methods"

        Public MustOverride Sub WriteSection(ByVal statisticsReportWriter As IStatisticsReportOutputWriter) Implements IStatisticsReportSectionWriter.WriteSection

#End Region

    End Class
End Namespace
