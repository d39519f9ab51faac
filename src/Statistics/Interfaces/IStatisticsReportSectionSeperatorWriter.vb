Namespace Statistics.Interfaces
    ''' <summary>
    ''' Writes the separator line between report sections or between error items. WriteSection is
    ''' inherited, so a separator writer can stand wherever a section writer is expected.
    ''' </summary>
    Public Interface IStatisticsReportSectionSeperatorWriter
        Inherits IStatisticsReportSectionWriter
    End Interface
End Namespace
