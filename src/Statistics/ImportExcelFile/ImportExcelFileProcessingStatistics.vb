' Tracks import statistics under one of two fixed configurations chosen at construction: four
' counters for a process decomposition import, or two error lists for other imports. Each
' configuration's items sit in a shared array built once by a shared constructor.
' resetToDefaultStatisticsProfile adds the selected items to the base tracker and wraps the base's
' statistics dictionary in a typed property class, leaving the other class Nothing. Those property
' classes look items up by the same constant names used to build them, so the two must stay equal.
Option Strict On
Imports Excel_Interface.Statistics.Reports.ReportWriters
Imports Excel_Interface.Statistics.Interfaces
Imports Excel_Interface.Statistics.StatisticTracking
Imports System.Collections.Generic
Imports System.Collections.Specialized

Namespace Statistics.ImportExcelFile

    Public NotInheritable Class ImportExcelFileProcessingStatistics
        Inherits StatisticsTracker

        ''' <summary>
        ''' Typed view for the OtherImports configuration; it keeps a reference to the tracker's
        ''' dictionary, so it sees entries added after it was built.
        ''' </summary>
        Public Class OtherImportsProperties
            Private statistics_ As HybridDictionary

            Public ReadOnly Property NonExistentProcesses() As ErrorStatisticCollection
                Get
                    ' HybridDictionary returns Nothing for a missing key; DirectCast throws
                    ' InvalidCastException if the entry is not an ErrorStatisticCollection.
                    Return DirectCast(statistics_(OtherImportsConfiguration.NonExistentProcesses), ErrorStatisticCollection)
                End Get
            End Property

            Public ReadOnly Property ProcessObjectNameMismatch() As ErrorStatisticCollection
                Get
                    Return DirectCast(statistics_(OtherImportsConfiguration.ProcessObjectNameMismatch), ErrorStatisticCollection)
                End Get
            End Property

            Friend Sub New(ByVal statistics As HybridDictionary)
                statistics_ = statistics
            End Sub
        End Class
        Private otherImportsProperties_ As OtherImportsProperties

        Private Class OtherImportsConfiguration

            Public Const NonExistentProcesses As String = "NonExistentProcessErrorStatistics"
            Public Const ProcessObjectNameMismatch As String = "ProcessObjectNameMismatchProcessErrorStatistics"
            ''' <summary>
            ''' Built once by the shared constructor, so every tracker using this configuration adds
            ''' these same item instances.
            ''' </summary>
            Friend Shared ReadOnly Statistics() As IStatisticsStatisticTrackingItem

            Shared Sub New()
                ' Upper bound 1 gives two slots; each constant is passed as the item's first
                ' argument and is the same key the property class reads it by.
                ReDim Statistics(1)
                Statistics(0) = New ErrorStatisticCollection(NonExistentProcesses, "Keeps a list of errors that occurred when a ProcessObject was not found during an Import", True, Nothing, Nothing, Nothing)
                Statistics(1) = New ErrorStatisticCollection(ProcessObjectNameMismatch, "Keeps a list of errors that occurred when a ProcessObject's name did not match the import's ProcessObject's name.", True, Nothing, Nothing, Nothing)
            End Sub
        End Class

        Private Class ProcessDecompositionImportsConfiguration
            Public Const ProcessGroupsProcessed As String = "Process Groups Processed"
            Public Const ProcessesProcessed As String = "Processes Processed"
            Public Const TasksProcessed As String = "Tasks Processed"
            Public Const GatewaysProcessed As String = "Gateways Processed"

            Friend Shared ReadOnly Statistics() As IStatisticsStatisticTrackingItem
            Shared Sub New()
                ' Upper bound 3 gives four counters, one per constant above.
                ReDim Statistics(3)
                Statistics(0) = New CounterStatistic(ProcessGroupsProcessed, "Total number of Process Groups imported.", True, Nothing)
                Statistics(1) = New CounterStatistic(ProcessesProcessed, "Total number of Processes imported.", True, Nothing)
                Statistics(2) = New CounterStatistic(TasksProcessed, "Total number of Tasks imported.", True, Nothing)
                Statistics(3) = New CounterStatistic(GatewaysProcessed, "Total number of Gateways imported.", True, Nothing)
            End Sub
        End Class
        Public Class ProcessDecompositionImportsProperties
            Private statistics_ As HybridDictionary

            Public ReadOnly Property ProcessGroupsProcessed() As CounterStatistic
                Get
                    Return DirectCast(statistics_(ProcessDecompositionImportsConfiguration.ProcessGroupsProcessed), CounterStatistic)
                End Get
            End Property

            Public ReadOnly Property ProcessesProcessed() As CounterStatistic
                Get
                    Return DirectCast(statistics_(ProcessDecompositionImportsConfiguration.ProcessesProcessed), CounterStatistic)
                End Get
            End Property

            Public ReadOnly Property TasksProcessed() As CounterStatistic
                Get
                    Return DirectCast(statistics_(ProcessDecompositionImportsConfiguration.TasksProcessed), CounterStatistic)
                End Get
            End Property

            Public ReadOnly Property GatewaysProcessed() As CounterStatistic
                Get
                    Return DirectCast(statistics_(ProcessDecompositionImportsConfiguration.GatewaysProcessed), CounterStatistic)
                End Get
            End Property

            Friend Sub New(ByVal statistics As HybridDictionary)
                statistics_ = statistics
            End Sub
        End Class
        Private processDecompositionImportsProperties_ As ProcessDecompositionImportsProperties

        Public ReadOnly Property OtherImportsStatistics() As OtherImportsProperties
            Get
                Return otherImportsProperties_
            End Get
        End Property

        Public ReadOnly Property ProcessDecompositionStatistics() As ProcessDecompositionImportsProperties
            Get
                Return processDecompositionImportsProperties_
            End Get
        End Property

        ''' <summary>
        ''' Both typed views are cleared first, so afterwards only the selected configuration's view
        ''' is set, and a value matching neither case leaves both Nothing. Each view is built after
        ''' its items are added, wrapping the filled dictionary.
        ''' </summary>
        Protected Overrides Sub resetToDefaultStatisticsProfile()
            MyBase.resetToDefaultStatisticsProfile()
            otherImportsProperties_ = Nothing
            processDecompositionImportsProperties_ = Nothing
            Select Case internalDefaultStatisticsConfiguration
                Case ImportExcelFileProcessingStatisticsConfgurationCategories.ProcessDecompositionImport
                    For Each statistic As IStatisticsStatisticTrackingItem In ProcessDecompositionImportsConfiguration.Statistics
                        MyBase.Add(statistic)
                    Next
                    processDecompositionImportsProperties_ = New ProcessDecompositionImportsProperties(internalStatistics)
                Case ImportExcelFileProcessingStatisticsConfgurationCategories.OtherImports
                    For Each statistic As IStatisticsStatisticTrackingItem In OtherImportsConfiguration.Statistics
                        MyBase.Add(statistic)
                    Next
                    otherImportsProperties_ = New OtherImportsProperties(internalStatistics)
            End Select
        End Sub

        ''' <summary>
        ''' Accepts only when the object is exactly this class and the value lies between
        ''' OtherImports and ProcessDecompositionImport by number; a derived class that does not
        ''' override this always gets False. Debug.Assert reports a rejection only in debug builds,
        ''' and False is returned either way.
        ''' </summary>
        Protected Overrides Function validateConstructorParameters(ByVal defaultStatisticsConfiguration As Integer) As Boolean
            Dim returnValue As Boolean = False

            If (Me.GetType Is GetType(ImportExcelFileProcessingStatistics)) Then
                If (defaultStatisticsConfiguration < CInt(ImportExcelFileProcessingStatisticsConfgurationCategories.OtherImports) _
                    Or defaultStatisticsConfiguration > CInt(ImportExcelFileProcessingStatisticsConfgurationCategories.ProcessDecompositionImport)) Then
                    Debug.Assert(False, "When creating a ImportExcelFileProcessingStatistics by itself, you should use the enum ImportExcelFileProcessingStatisticsConfgurationCategories to appropriately set the correct values.")
                Else
                    returnValue = True
                End If
            Else
                Debug.Assert(False, String.Format("This class does not accept {0} as one of it's recognized default configurations. Try checking to make sure the derrived class {1} overrides validateConstructorParameters and performs some validation on the configuration pass at the constructor.", defaultStatisticsConfiguration, Me.GetType.Name))
            End If

            Return returnValue
        End Function

        ''' <summary>
        ''' Both configurations build the same writer over the tracker's items; any other
        ''' configuration value returns Nothing.
        ''' </summary>
        Public Overrides Function CreateStatisticsReportWriter(ByVal reportTitle As String, ByVal reportDescription As String) As IStatisticsReportWriter
            Dim reportWriter As IStatisticsReportWriter = Nothing

            Select Case internalDefaultStatisticsConfiguration
                Case CInt(ImportExcelFileProcessingStatisticsConfgurationCategories.OtherImports)
                    reportWriter = New StatisticsReportWriter(reportTitle, reportDescription, internalStatisticItems)
                Case CInt(ImportExcelFileProcessingStatisticsConfgurationCategories.ProcessDecompositionImport)
                    reportWriter = New StatisticsReportWriter(reportTitle, reportDescription, internalStatisticItems)
            End Select


            Return reportWriter
        End Function

        ''' <summary>
        ''' Passes the enum to the base tracker as its integer value.
        ''' </summary>
        Public Sub New(ByVal defaultStatisticsConfiguration As ImportExcelFileProcessingStatisticsConfgurationCategories)
            MyBase.New(CInt(defaultStatisticsConfiguration))
        End Sub

    End Class
End Namespace
