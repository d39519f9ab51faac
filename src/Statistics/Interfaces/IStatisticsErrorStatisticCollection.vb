' Defines a statistic that is a collection of error records. Callers either add a ready-made
' record or pass the error details, in which case the collection builds the record itself. All
' trailing optional arguments may be left as Nothing. As a tracking item it also exposes
' StatisticUpdated and writes its own report section.
Namespace Statistics.Interfaces
    Public Interface IStatisticsErrorStatisticCollection
        Inherits IStatisticsStatisticTrackingItem
        Inherits ICollection

        Sub Add(errorStatistic As IStatisticsErrorStatistic)
        Sub Add(message As String,
                methodInError As System.Reflection.MethodInfo,
                rowNumberAtTimeOfError As Integer,
                columnNumberAtTimeOfError As Integer,
                Optional ByVal statisticsReportSectionWriter As IStatisticsReportSectionWriter = Nothing,
                Optional exceptionType As Type = Nothing,
                Optional source As String = Nothing,
                Optional stackTrace As String = Nothing)
        Function GetEnumerator() As IEnumerator
        Function Item(index As Integer) As IStatisticsErrorStatistic
        ''' <summary>
        ''' Builds a record without storing it, so a caller can inspect it before passing it to the
        ''' single-record Add.
        ''' </summary>
        Function NewErrorStatisticItem(message As String,
                                       methodInError As System.Reflection.MethodInfo,
                                       rowNumberAtTimeOfError As Integer,
                                       columnNumberAtTimeOfError As Integer,
                                       Optional ByVal statisticsReportSectionWriter As IStatisticsReportSectionWriter = Nothing,
                                       Optional exceptionType As Type = Nothing,
                                       Optional source As String = Nothing,
                                       Optional stackTrace As String = Nothing) As IStatisticsErrorStatistic
    End Interface
End Namespace
