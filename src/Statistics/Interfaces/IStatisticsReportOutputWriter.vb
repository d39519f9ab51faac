' Minimal text sink report sections write into, with or without line breaks.
Namespace Statistics.Interfaces
    Public Interface IStatisticsReportOutputWriter
        Sub Write(value As String)
        Sub WriteLine(value As String)
    End Interface
End Namespace
