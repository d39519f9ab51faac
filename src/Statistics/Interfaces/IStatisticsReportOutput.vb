' Disposable report destination with Open and Close, whose written text can be read back as a
' StringBuilder.
Namespace Statistics.Interfaces
    Public Interface IStatisticsReportOutput
        Inherits IDisposable
        Inherits IStatisticsReportOutputWriter

        Sub Open()
        Sub Close()
        Function ToStringBuilder() As System.Text.StringBuilder
    End Interface
End Namespace
