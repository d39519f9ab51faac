Option Strict On
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports Excel_Interface.Statistics.Interfaces
Imports Excel_Interface.Statistics.Reports.ReportWriters
Namespace Statistics.StatisticTracking
    ''' <summary>
    ''' Holds the statistics of one configuration, in the order they were added and by name.
    ''' Every configuration starts with the default statistics (rows processed, universe updates
    ''' and application errors); derived classes add their own after them.
    ''' </summary>
    Public MustInherit Class StatisticsTracker
        Implements IStatisticsTrackStatistics

        ''' <summary>
        ''' Typed view over the default statistics in the tracker's dictionary.
        ''' </summary>
        Public Class DefaultStatisticsProperties
            Private statistics_ As HybridDictionary

            Public ReadOnly Property NumberOfRowsProcessed() As CounterStatistic
                Get
                    Return DirectCast(statistics_(DefaultConfiguration.NumberOfRowsProcessed), CounterStatistic)
                End Get
            End Property

            Public ReadOnly Property NumberOfUniverseUpdates() As CounterStatistic
                Get
                    Return DirectCast(statistics_(DefaultConfiguration.NumberOfUniverseUpdates), CounterStatistic)
                End Get
            End Property

            Public ReadOnly Property ApplicationErrors() As ErrorStatisticCollection
                Get
                    Return DirectCast(statistics_(DefaultConfiguration.ApplicationErrors), ErrorStatisticCollection)
                End Get
            End Property

            Friend Sub New(ByVal statistics As HybridDictionary)
                statistics_ = statistics
            End Sub
        End Class

        ''' <summary>
        ''' The default statistics' names, which are also their dictionary keys.
        ''' </summary>
        Private Class DefaultConfiguration
            Public Const NumberOfRowsProcessed As String = "Number Of Rows Processed"
            Public Const NumberOfUniverseUpdates As String = "Number Of Universe Updates"
            Public Const ApplicationErrors As String = "Application Errors"
        End Class

        Private statisticItems_ As New List(Of IStatisticsStatisticTrackingItem)

        Protected ReadOnly Property internalDefaultStatisticsConfiguration As Integer
        Protected ReadOnly Property internalStatistics As New HybridDictionary

        Private defaultStatistics_ As DefaultStatisticsProperties

        ''' <summary>
        ''' Rows processed, universe updates and application errors; present in every configuration.
        ''' </summary>
        Public ReadOnly Property DefaultStatistics As DefaultStatisticsProperties
            Get
                Return defaultStatistics_
            End Get
        End Property

        ''' <summary>
        ''' A new array on each read, in the order the statistics were added.
        ''' </summary>
        Protected ReadOnly Property internalStatisticItems As IStatisticsStatisticTrackingItem()
            Get
                Return statisticItems_.ToArray()
            End Get
        End Property

        Public ReadOnly Property StatisticItems As IStatisticsStatisticTrackingItem() Implements IStatisticsTrackStatistics.StatisticItems
            Get
                Return internalStatisticItems
            End Get
        End Property

        Public ReadOnly Property Count As Integer Implements IStatisticsTrackStatistics.Count
            Get
                Return statisticItems_.Count
            End Get
        End Property

        Public Function Item(ByVal statisticName As String) As IStatisticsStatisticTrackingItem Implements IStatisticsTrackStatistics.Item
            Return DirectCast(internalStatistics(statisticName), IStatisticsStatisticTrackingItem)
        End Function

        ''' <summary>
        ''' The name must be new to this tracker; HybridDictionary throws on a repeated key.
        ''' </summary>
        Public Sub Add(ByVal statisticItem As IStatisticsStatisticTrackingItem) Implements IStatisticsTrackStatistics.Add
            internalStatistics.Add(statisticItem.Name, statisticItem)
            statisticItems_.Add(statisticItem)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IStatisticsTrackStatistics.GetEnumerator
            Return statisticItems_.GetEnumerator()
        End Function

        Public Function GetEnumeratorForDefaultStatistics() As IEnumerator Implements IStatisticsTrackStatistics.GetEnumeratorForDefaultStatistics
            Return statisticItems_.Where(Function(statistic) statistic.IsDefault).GetEnumerator()
        End Function

        ''' <summary>
        ''' Empties every statistic but keeps them tracked, so the next report shows zero counts
        ''' and no errors.
        ''' </summary>
        Public Sub ResetStatistics() Implements IStatisticsTrackStatistics.ResetStatistics
            For Each statistic As IStatisticsStatisticTrackingItem In statisticItems_
                statistic.ResetState()
            Next
        End Sub

        ''' <summary>
        ''' Removes every statistic, the default ones included.
        ''' </summary>
        Public Sub ClearStatistics() Implements IStatisticsTrackStatistics.ClearStatistics
            internalStatistics.Clear()
            statisticItems_.Clear()
        End Sub

        Public Overridable Function CreateStatisticsReportWriter(ByVal reportTitle As String, ByVal reportDescription As String) As IStatisticsReportWriter Implements IStatisticsTrackStatistics.CreateStatisticsReportWriter
            Return New StatisticsReportWriter(reportTitle, reportDescription, internalStatisticItems)
        End Function

        ''' <summary>
        ''' Starts again from the default statistics only. Overrides call this first and then add
        ''' their configuration's statistics.
        ''' </summary>
        Protected Overridable Sub resetToDefaultStatisticsProfile()
            ClearStatistics()
            Add(New CounterStatistic(DefaultConfiguration.NumberOfRowsProcessed, "Total number of spreadsheet rows processed.", True, Nothing))
            Add(New CounterStatistic(DefaultConfiguration.NumberOfUniverseUpdates, "Total number of rows that updated the universe.", True, Nothing))
            Add(New ErrorStatisticCollection(DefaultConfiguration.ApplicationErrors, "Keeps a list of errors that occurred during an Import.", True))
            defaultStatistics_ = New DefaultStatisticsProperties(internalStatistics)
        End Sub

        ''' <summary>
        ''' The base accepts only DefaultStatisticsConfgurationCategories.DefaultConfiguration.
        ''' </summary>
        Protected Overridable Function validateConstructorParameters(ByVal defaultStatisticsConfiguration As Integer) As Boolean
            Return defaultStatisticsConfiguration = DefaultStatisticsConfgurationCategories.DefaultConfiguration
        End Function

        ''' <summary>
        ''' Throws ArgumentOutOfRangeException when validateConstructorParameters rejects the
        ''' configuration.
        ''' </summary>
        Protected Sub New(ByVal defaultStatisticsConfiguration As Integer)
            internalDefaultStatisticsConfiguration = defaultStatisticsConfiguration
            If Not validateConstructorParameters(defaultStatisticsConfiguration) Then
                Throw New ArgumentOutOfRangeException(NameOf(defaultStatisticsConfiguration))
            End If
            resetToDefaultStatisticsProfile()
        End Sub
    End Class
End Namespace
