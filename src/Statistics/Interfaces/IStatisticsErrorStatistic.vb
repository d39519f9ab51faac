' Describes one recorded error as a read-only, cloneable statistic: the exception details, the
' method that failed, and the sheet, row and column being processed when it happened.
Namespace Statistics.Interfaces
    Public Interface IStatisticsErrorStatistic
        Inherits IStatisticsItem
        Inherits ICloneable

        Readonly Property ExceptionType As Type
        Readonly Property Message As String
        Readonly Property StackTrace As String
        Readonly Property MethodInError As System.Reflection.MethodInfo
        Readonly Property Source As String
        Readonly Property RowNumberAtTimeOfError As Integer
        Readonly Property ColumnNumberAtTimeOfError As Integer
        Readonly Property SheetName As String
    End Interface
End Namespace
