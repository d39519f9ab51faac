Namespace Statistics.Interfaces
    ''' <summary>
    ''' An error item that supplies the section writer for its own entry in an error collection's
    ''' section.
    ''' </summary>
    Public Interface IStatisticsErrorCollectionItemWriter
        ReadOnly Property StatisticsReportSectionWriter As IStatisticsReportSectionWriter
    End Interface
End Namespace
