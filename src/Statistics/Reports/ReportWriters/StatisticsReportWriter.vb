' Assembles a complete statistics report: the heading first, then each tracked statistic in array
' order, all written to the one output passed in. The class also serves as the heading's data
' source. It gives the heading writer its title, description and statistic count, which are read
' when the report is written.
Imports Excel_Interface.Statistics.Interfaces
Imports Excel_Interface.Statistics.Reports.SectionWriters
Namespace Statistics.Reports.ReportWriters
Friend Class StatisticsReportWriter
    Implements IStatisticsReportWriter

    Private NotInheritable Class ApplicationConfigurationSettingKeys
        Public Shared ReadOnly STATISTICSOUTPUTFILEDEFAULTPATHNAME As String = _
            "StatisticsOutputFileDefaultPathname"
    End Class

#Region "Instance Variables"

    Private title_ As String = Nothing
    Private description_ As String = Nothing
    Private statistics_ As IStatisticsStatisticTrackingItem()
    Private reportHeadingWriter_ As StatisticReportHeadingWriter = Nothing
#End Region

#Region "Public Read Only Properties"
    ''' <summary>
    ''' Upper bound plus one, so an empty array gives 0; the array from the constructor must not be
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property Count() As Integer Implements IStatisticsReportHeading.Count
        Get
            Return statistics_.GetUpperBound(0) + 1
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements IStatisticsReportHeading.Description
        Get
            Return description_
        End Get
    End Property

    Public ReadOnly Property Title() As String Implements IStatisticsReportHeading.Title
        Get
            Return title_
        End Get
    End Property
#End Region


#Region "Public Instance Methods"
    Public Overridable Sub WriteStatisticsReport(ByVal statisticsReportOutput As IStatisticsReportOutput) _
        Implements IStatisticsReportWriter.WriteStatisticsReport

        ' The heading writer holds this instance as its heading, so it reads Title, Description
        ' and Count at the moment it writes.
        Dim reportHeadingWriter As IStatisticsReportHeadingWriter = getStatisticsReportHeadingWriter(reportHeadingWriter_)

        ' No file name is passed, so the heading's optional report file name line is left out.
        reportHeadingWriter.WriteSection(statisticsReportOutput)

        Dim currentStatistic As IStatisticsStatisticTrackingItem

        For Each currentStatistic In statistics_
            currentStatistic.WriteStatistics(statisticsReportOutput)
        Next
    End Sub
#End Region

    ''' <summary>
    ''' Overridable hook: the base returns the given writer when there is one, and otherwise builds
    ''' a StatisticReportHeadingWriter over this report.
    ''' </summary>
    Protected Overridable Function getStatisticsReportHeadingWriter(ByVal statisticsReportHeadingWriterFromBaseClass As IStatisticsReportHeadingWriter) As IStatisticsReportHeadingWriter
        Dim headingWriter As IStatisticsReportHeadingWriter = statisticsReportHeadingWriterFromBaseClass
        If headingWriter Is Nothing Then
            headingWriter = New StatisticReportHeadingWriter(Me)


        End If

        Return headingWriter

    End Function


#Region "Constructors"


    Public Sub New(ByVal title As String, _
                   ByVal description As String, _
                   ByVal statistics As IStatisticsStatisticTrackingItem())

        MyBase.New()
        Me.title_ = title
        Me.description_ = description
        Me.statistics_ = statistics

    End Sub



#End Region
End Class
End Namespace
