' Keeps error records as a tracked, reportable statistic. Records are built by the overridable
' NewErrorStatisticItem and held in the CollectionBase list. The detailed Add also announces each
' record through StatisticUpdated. WriteStatistics hands the collection to a section writer,
' either the one given to the constructor or a default built on first use.
Imports Excel_Interface.Statistics.Interfaces
Namespace Statistics.StatisticTracking
    Partial Public Class ErrorStatisticCollection
        Inherits System.Collections.CollectionBase
        Implements IStatisticsErrorStatisticCollection


        ''' <summary>
        ''' Raised by the detailed Add overload after the new record is already in the list; the
        ''' single-record Add does not raise it.
        ''' </summary>
        Public Event StatisticUpdated As Interfaces.IStatisticsStatisticTrackingItem.StatisticUpdatedHandler Implements IStatisticsStatisticTrackingItem.StatisticUpdated

        Private name_ As String = Nothing

        Public ReadOnly Property Name As String
            Get
                Return name_
            End Get
        End Property

        Private description_ As String = Nothing

        Public ReadOnly Property Description As String
            Get
                Return description_
            End Get
        End Property

        Private isDefault_ As Boolean = False

        Public ReadOnly Property IsDefault As Boolean Implements IStatisticsItem.IsDefault
            Get
                Return isDefault_
            End Get
        End Property

        ''' <summary>
        ''' When the constructor got none, stays Nothing until WriteStatistics fills it from
        ''' defaultReportSectionWriter; after that it is kept.
        ''' </summary>
        Private statisticsReportSectionWriter_ As IStatisticsReportSectionWriter

        Protected ReadOnly Property StatisticsReportSectionWriter As IStatisticsReportSectionWriter
            Get
                Return statisticsReportSectionWriter_
            End Get
        End Property

        ''' <summary>
        ''' Passed unchanged, even when Nothing, to each record NewErrorStatisticItem builds in this
        ''' class.
        ''' </summary>
        Private errorItemStatisticsReportSectionWriter_ As IStatisticsReportSectionWriter

        Private errorItemStatisticsReportSectionSeperatorWriter_ As IStatisticsReportSectionSeperatorWriter

        ''' <summary>
        ''' Builds a new writer on each access, bound to this instance and to the configured
        ''' separator writer, or defaultErrorItemSeperatorWriter when none was given.
        ''' </summary>
        Protected Overridable ReadOnly Property defaultReportSectionWriter As IStatisticsReportSectionWriter
            Get
                Return New Reports.SectionWriters.ErrorStatisticCollectionSectionWriter(Me, If(errorItemStatisticsReportSectionSeperatorWriter_, defaultErrorItemSeperatorWriter))
            End Get
        End Property

        Protected Overridable ReadOnly Property defaultErrorItemSeperatorWriter As IStatisticsReportSectionSeperatorWriter
            Get
                Return New Reports.SectionWriters.StatisticReportSectionSeperatorWriter(DefaultErrorSeperator)
            End Get
        End Property

        Public Overridable Function NewErrorStatisticItem(message As String, methodInError As System.Reflection.MethodInfo, rowNumberAtTimeOfError As Integer, columnNumberAtTimeOfError As Integer, Optional ByVal statisticsReportSectionWriter As Interfaces.IStatisticsReportSectionWriter = Nothing, Optional exceptionType As Type = Nothing, Optional source As String = Nothing, Optional stackTrace As String = Nothing) As Interfaces.IStatisticsErrorStatistic Implements Interfaces.IStatisticsErrorStatisticCollection.NewErrorStatisticItem
            ' Creates but does not store a record. The detailed Add goes through this method, so
            ' an override changes the kind of record it stores.
            Return New ErrorStatistic(message, methodInError, rowNumberAtTimeOfError, columnNumberAtTimeOfError, errorItemStatisticsReportSectionWriter_,
                exceptionType, source, stackTrace)
        End Function

        ''' <summary>
        ''' Stores the given record as is, without raising StatisticUpdated.
        ''' </summary>
        Public Sub Add(errorStatistic As Interfaces.IStatisticsErrorStatistic) Implements Interfaces.IStatisticsErrorStatisticCollection.Add
            List.Add(errorStatistic)
        End Sub

        Public Sub Add(message As String, methodInError As System.Reflection.MethodInfo, rowNumberAtTimeOfError As Integer, columnNumberAtTimeOfError As Integer, Optional ByVal statisticsReportSectionWriter As Interfaces.IStatisticsReportSectionWriter = Nothing, Optional exceptionType As Type = Nothing, Optional source As String = Nothing, Optional stackTrace As String = Nothing) Implements Interfaces.IStatisticsErrorStatisticCollection.Add
            Dim newErrorStatistic As IStatisticsErrorStatistic = NewErrorStatisticItem(message, methodInError, rowNumberAtTimeOfError, columnNumberAtTimeOfError,
                                                                                       errorItemStatisticsReportSectionWriter_, exceptionType, source, stackTrace)
            ' The record is stored before the event fires, so a handler sees it in the list;
            ' listeners get the Clone() result, not the stored instance.
            List.Add(newErrorStatistic)
            RaiseEvent StatisticUpdated(New StatisticsUpdateEventNewValue(Name, Description, DirectCast(newErrorStatistic.Clone(), Interfaces.IStatisticsErrorStatistic)))
        End Sub

        Public Function GetEnumerator() As System.Collections.IEnumerator Implements Interfaces.IStatisticsErrorStatisticCollection.GetEnumerator
            Return New ErrorStatisticCollectionEnumerator(Me)
        End Function

        ''' <summary>
        ''' Zero-based; an index outside 0 to Count - 1 makes the underlying list throw.
        ''' </summary>
        Public Function Item(index As Integer) As Interfaces.IStatisticsErrorStatistic Implements Interfaces.IStatisticsErrorStatisticCollection.Item
            Return List(index)
        End Function

        ''' <summary>
        ''' Empties the records only; name, description, flag and writers are kept, and no event is
        ''' raised.
        ''' </summary>
        Public Sub ResetState() Implements Interfaces.IStatisticsItem.ResetState
            Clear()
        End Sub

        Public Overridable Sub WriteStatistics(statisticsReportWriter As Interfaces.IStatisticsReportOutputWriter) Implements Interfaces.IStatisticsStatisticTrackingItem.WriteStatistics
            ' A first call with no writer given builds the default and caches it for later calls.
            If statisticsReportSectionWriter_ Is Nothing Then
                statisticsReportSectionWriter_ = defaultReportSectionWriter
            End If
            statisticsReportSectionWriter_.WriteSection(statisticsReportWriter)
        End Sub

        ''' <summary>
        ''' Any writer argument may be Nothing; WriteStatistics supplies defaults when first needed.
        ''' </summary>
        Public Sub New(name As String, description As String, Optional ByVal isDefault As Boolean = False, _
                       Optional statisticsReportSectionWriter As Interfaces.IStatisticsReportSectionWriter = Nothing, _
                       Optional errorItemStatisticsReportSectionWriter As Interfaces.IStatisticsReportSectionWriter = Nothing, _
                       Optional errorItemStatisticsReportSectionSeperatorWriter As Interfaces.IStatisticsReportSectionSeperatorWriter = Nothing)
            name_ = name
            description_ = description
            statisticsReportSectionWriter_ = statisticsReportSectionWriter
            errorItemStatisticsReportSectionWriter_ = errorItemStatisticsReportSectionWriter
            errorItemStatisticsReportSectionSeperatorWriter_ = errorItemStatisticsReportSectionSeperatorWriter
            isDefault_ = isDefault
        End Sub
    End Class
End Namespace
