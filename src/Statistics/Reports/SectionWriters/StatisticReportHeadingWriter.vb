' Writes the report heading from an IStatisticsReportHeading: a title line, the number of
' statistics sections and, when a file name is given, the report file name. Each of these is
' followed by two blank lines. The heading values are read when WriteSection runs, not when the
' writer is built. Each part sits in its own overridable helper, so a derived writer can change
' one part and keep the rest.
Imports Excel_Interface.Statistics.Interfaces

Namespace Statistics.Reports.SectionWriters
    Friend Class StatisticReportHeadingWriter
        Implements IStatisticsReportHeadingWriter

#Region "Instance Variables"

        Private statisticsReportHeading_ As IStatisticsReportHeading = Nothing
#End Region

#Region "Instance Methods"
        ''' <summary>
        ''' A Nothing file name, the default, leaves out the file name line and its spacer; the
        ''' heading must be set, as its members are read unconditionally.
        ''' </summary>
        Public Overridable Sub WriteSection(ByVal statisticsReportWriter As IStatisticsReportOutputWriter, Optional ByVal outputFilename As String = Nothing) Implements IStatisticsReportHeadingWriter.WriteSection

            'write title and description
            writeHeadingSectionTitleDescription(statisticsReportWriter, statisticsReportHeading_.Title, statisticsReportHeading_.Description)
            'write count
            writeHeadingSectionStatisticsCount(statisticsReportWriter, statisticsReportHeading_.Count)

            If outputFilename IsNot Nothing Then
                writeHeadingSectionStatisticsReportFilename(statisticsReportWriter, outputFilename)
            End If
        End Sub
#End Region

#Region "Helper Methods"
        ''' <summary>
        ''' The title is used as the label and the description as the value, so "Import Run" and
        ''' "Nightly load" give "Import Run: Nightly load".
        ''' </summary>
        Protected Overridable Sub writeHeadingSectionTitleDescription(ByVal statisticsReportWriter As IStatisticsReportOutputWriter, _
                                                                      ByVal reportTitle As String, _
                                                                      ByVal reportDescription As String)

            ' The format helper adds no line break. WriteLine supplies it.
            statisticsReportWriter.WriteLine( _
                StatisticsReportSectionWriter.FormatLabelTextAndValue(reportTitle, reportDescription))

            writeHeadingSectionSpacer(statisticsReportWriter)

        End Sub

        Protected Overridable Sub writeHeadingSectionStatisticsCount(ByVal statisticsReportWriter As IStatisticsReportOutputWriter, _
                                                                     ByVal numberOfStatisticsBeingTracked As Integer)
            ' Three statistics give "Statistics Sections In Report: 3".
            statisticsReportWriter.WriteLine( _
                StatisticsReportSectionWriter. _
                    FormatLabelTextAndValue("Statistics Sections In Report", numberOfStatisticsBeingTracked))
            writeHeadingSectionSpacer(statisticsReportWriter)


        End Sub

        Protected Overridable Sub writeHeadingSectionStatisticsReportFilename(ByVal statisticsReportWriter As IStatisticsReportOutputWriter, _
                                                             ByVal statisticsReportFilename As String)
            statisticsReportWriter.WriteLine( _
                StatisticsReportSectionWriter. _
                    FormatLabelTextAndValue("Statistics Report Filename", statisticsReportFilename))
            writeHeadingSectionSpacer(statisticsReportWriter)


        End Sub

        ''' <summary>
        ''' Two empty WriteLine calls, so each heading part is followed by two blank lines.
        ''' </summary>
        Protected Overridable Sub writeHeadingSectionSpacer(ByVal statisticsReportWriter As IStatisticsReportOutputWriter)
            statisticsReportWriter.WriteLine(String.Empty)
            statisticsReportWriter.WriteLine(String.Empty)


        End Sub

#End Region

#Region "Constructors"

        Public Sub New(ByVal statisticsReportHeading As IStatisticsReportHeading)
            MyBase.New()
            Me.statisticsReportHeading_ = statisticsReportHeading
        End Sub

#End Region

    End Class

End Namespace
