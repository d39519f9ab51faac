Option Strict On
Imports System.Reflection
Imports Excel_Interface.Statistics.Interfaces
Imports Excel_Interface.Statistics.Reports.SectionWriters
Namespace Statistics.StatisticTracking
    ''' <summary>
    ''' One recorded error: its message, the method it happened in, the sheet row and column and,
    ''' when an exception was caught, the exception's type, source and stack trace. Error
    ''' collections store these and write each one through its own section writer.
    ''' </summary>
    Public Class ErrorStatistic
        Implements IStatisticsErrorStatistic, IStatisticsErrorCollectionItemWriter

        Public ReadOnly Property Message As String Implements IStatisticsErrorStatistic.Message
        Public ReadOnly Property MethodInError As MethodInfo Implements IStatisticsErrorStatistic.MethodInError
        Public ReadOnly Property RowNumberAtTimeOfError As Integer Implements IStatisticsErrorStatistic.RowNumberAtTimeOfError
        Public ReadOnly Property ColumnNumberAtTimeOfError As Integer Implements IStatisticsErrorStatistic.ColumnNumberAtTimeOfError
        Public ReadOnly Property ExceptionType As Type Implements IStatisticsErrorStatistic.ExceptionType
        Public ReadOnly Property Source As String Implements IStatisticsErrorStatistic.Source
        Public ReadOnly Property StackTrace As String Implements IStatisticsErrorStatistic.StackTrace
        ''' <summary>
        ''' No constructor takes a sheet name, so this stays Nothing.
        ''' </summary>
        Public ReadOnly Property SheetName As String Implements IStatisticsErrorStatistic.SheetName

        ''' <summary>
        ''' The kind of error, e.g. "NonExistentProcessErrorStatistic".
        ''' </summary>
        Public ReadOnly Property Name As String Implements IStatisticsItem.Name
            Get
                Return Me.GetType.Name
            End Get
        End Property

        Public ReadOnly Property Description As String Implements IStatisticsItem.Description
            Get
                Return Message
            End Get
        End Property

        ''' <summary>
        ''' A single error is never one of a tracker's default statistics.
        ''' </summary>
        Public ReadOnly Property IsDefault As Boolean Implements IStatisticsItem.IsDefault
            Get
                Return False
            End Get
        End Property

        Private statisticsReportSectionWriter_ As IStatisticsReportSectionWriter

        ''' <summary>
        ''' The writer given to the constructor, or else a default one built at the first read.
        ''' </summary>
        Public ReadOnly Property StatisticsReportSectionWriter As IStatisticsReportSectionWriter Implements IStatisticsErrorCollectionItemWriter.StatisticsReportSectionWriter
            Get
                If statisticsReportSectionWriter_ Is Nothing Then
                    statisticsReportSectionWriter_ = New ErrorStatisticSectionWriter(Me)
                End If
                Return statisticsReportSectionWriter_
            End Get
        End Property

        ''' <summary>
        ''' A recorded error has nothing to clear; its collection's ResetState drops it.
        ''' </summary>
        Public Sub ResetState() Implements IStatisticsItem.ResetState
        End Sub

        Public Function Clone() As Object Implements ICloneable.Clone
            Return MemberwiseClone()
        End Function

        ''' <summary>
        ''' Finds methodName on ownerOfMethod or, failing that, on its base types, whatever its
        ''' scope. A dotted name such as "ImportExcelFileBase._parseCellValue" is looked up by its
        ''' last part. Gives Nothing when either argument is Nothing, nothing matches, or the name
        ''' is overloaded on the first type that declares it.
        ''' </summary>
        Protected Shared Function retrieveMethodInfoInstance(ByVal ownerOfMethod As Type, ByVal methodName As String) As MethodInfo
            If methodName Is Nothing Then Return Nothing
            Dim shortName As String = methodName.Substring(methodName.LastIndexOf("."c) + 1)
            Dim currentType As Type = ownerOfMethod

            While currentType IsNot Nothing
                Dim matches As MethodInfo() = Array.FindAll(currentType.GetMethods(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.DeclaredOnly),
                                                            Function(method) method.Name = shortName)
                If matches.Length = 1 Then Return matches(0)
                If matches.Length > 1 Then Return Nothing
                currentType = currentType.BaseType
            End While

            Return Nothing
        End Function

        ''' <summary>
        ''' Every other constructor ends here. Nothing for the writer gives the default error
        ''' section.
        ''' </summary>
        Public Sub New(ByVal message As String, ByVal methodInError As MethodInfo, ByVal rowNumberAtTimeOfError As Integer, ByVal columnNumberAtTimeOfError As Integer,
                       ByVal statisticsReportSectionWriter As IStatisticsReportSectionWriter, ByVal exceptionType As Type, ByVal source As String, ByVal stackTrace As String)
            Me.Message = message
            Me.MethodInError = methodInError
            Me.RowNumberAtTimeOfError = rowNumberAtTimeOfError
            Me.ColumnNumberAtTimeOfError = columnNumberAtTimeOfError
            statisticsReportSectionWriter_ = statisticsReportSectionWriter
            Me.ExceptionType = exceptionType
            Me.Source = source
            Me.StackTrace = stackTrace
        End Sub

        ''' <summary>
        ''' Takes the type, source and stack trace from the exception, which may be Nothing.
        ''' </summary>
        Public Sub New(ByVal message As String, ByVal methodInError As MethodInfo, ByVal rowNumberAtTimeOfError As Integer, ByVal columnNumberAtTimeOfError As Integer,
                       ByVal exception As Exception, ByVal statisticsReportSectionWriter As IStatisticsReportSectionWriter)
            Me.New(message, methodInError, rowNumberAtTimeOfError, columnNumberAtTimeOfError, statisticsReportSectionWriter,
                   exception?.GetType, exception?.Source, exception?.StackTrace)
        End Sub

        ''' <summary>
        ''' Looks the method up by name through retrieveMethodInfoInstance.
        ''' </summary>
        Public Sub New(ByVal message As String, ByVal ownerOfMethod As Type, ByVal methodName As String, ByVal rowNumberAtTimeOfError As Integer, ByVal columnNumberAtTimeOfError As Integer,
                       ByVal exception As Exception, ByVal statisticsReportSectionWriter As IStatisticsReportSectionWriter)
            Me.New(message, retrieveMethodInfoInstance(ownerOfMethod, methodName), rowNumberAtTimeOfError, columnNumberAtTimeOfError, exception, statisticsReportSectionWriter)
        End Sub
    End Class
End Namespace
