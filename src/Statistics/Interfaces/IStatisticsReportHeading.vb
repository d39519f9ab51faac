' Supplies the title, description and count shown at the head of a report.
Namespace Statistics.Interfaces
    Public Interface IStatisticsReportHeading
        ReadOnly Property Title As String
        ReadOnly Property Description As String
        ReadOnly Property Count As Integer
    End Interface
End Namespace
