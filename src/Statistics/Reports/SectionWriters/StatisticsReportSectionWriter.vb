' Abstract base for report sections that start with a separator line: WriteSection writes the
' separator and then the derived class's lines. It also supplies the shared "label: value"
' formatting used across the report.
Imports Excel_Interface.Statistics.Interfaces
Namespace Statistics.Reports.SectionWriters
Friend MustInherit Class StatisticsReportSectionWriter
    Implements IStatisticsReportSectionWriter

#Region "Instance Variables"

    ''' <summary>
    ''' Must not be Nothing, because WriteSection calls it without a check; the parameterless
    ''' constructor sets the default separator writer.
    ''' </summary>
    Private sectionSeperatorWriter_ As IStatisticsReportSectionWriter = Nothing

#End Region

#Region "Public Instance Methods"


    Public Overridable Sub WriteSection(ByVal statisticsReportWriter As IStatisticsReportOutputWriter) Implements IStatisticsReportSectionWriter.WriteSection
        'write the preceeding seperator
        sectionSeperatorWriter_.WriteSection(statisticsReportWriter)

        statisticsReportWriter.Write(String.Empty)

        writeStatisticProperties(statisticsReportWriter)

        statisticsReportWriter.Write(String.Empty)

    End Sub

#End Region

#Region "Public Shared Methods"
    ''' <summary>
    ''' ("Error Count", 4) gives "Error Count: 4"; the value goes through String.Format, so a
    ''' Nothing value leaves the text after the colon empty.
    ''' </summary>
    Public Shared Function FormatLabelTextAndValue(ByVal labelText As String, _
                                                              ByVal value As Object) As String

        Return String.Format("{0}: {1}", _
                          labelText, _
                          value)
    End Function
#End Region

#Region "Protected Instance Methods"
    Protected MustOverride Sub writeStatisticProperties(ByVal statisticsReportWriter As IStatisticsReportOutputWriter)
#End Region

#Region "Constructors"

    Protected Sub New()
        MyBase.new()
        sectionSeperatorWriter_ = New StatisticReportSectionSeperatorWriter()

    End Sub

    Protected Sub New(ByVal sectionSeperatorWriter As IStatisticsReportSectionWriter)
        MyBase.new()
        sectionSeperatorWriter_ = sectionSeperatorWriter

    End Sub
    ''' <summary>
    ''' Wraps the given pattern in a separator writer; a default Seperator still gives 80 asterisks.
    ''' </summary>
    Protected Sub New(ByVal seperatorToUse As StatisticReportSectionSeperatorWriter.Seperator)
        MyBase.new()
        sectionSeperatorWriter_ = New StatisticReportSectionSeperatorWriter(seperatorToUse)

    End Sub


#End Region

End Class
End Namespace
