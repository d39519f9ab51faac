' Records an import error for a process whose name in the .IP file differs from the spreadsheet,
' with a message naming only its code plus the method, row and column where it arose.
Option Strict On

Imports Excel_Interface.Statistics.StatisticTracking
Imports Excel_Interface.Statistics.Interfaces

Namespace Statistics.ImportExcelFile.StatisticTracking
    Friend Class ProcessNameMismatchErrorStatistic
        Inherits ErrorStatistic

        Private Const ERRORMESSAGE As String = "{0} has a different name in the .IP file than the import spreadsheet."
        ''' <summary>
        ''' Unlike the not-found error, the column comes from the caller rather than from the code's
        ''' column, and the process name is not used.
        ''' </summary>
        Friend Sub New(ByVal parsedProcessFromExcelFile As Process, ByVal ownerOfMethodName As Type, ByVal methodNameInError As String, ByVal rowNumberAtTimeOfError As Integer, ByVal columnNumberAtTimeOfError As Integer)
            Me.New(parsedProcessFromExcelFile.IPCode.Value, ownerOfMethodName, methodNameInError, rowNumberAtTimeOfError, columnNumberAtTimeOfError)
        End Sub
        Friend Sub New(ByVal ipCode As String, ByVal ownerOfMethodName As Type, ByVal methodNameInError As String, ByVal rowNumberAtTimeOfError As Integer, ByVal columnNumberAtTimeOfError As Integer)
            ' Code P1 gives "P1 has a different name in the .IP file than the import
            ' spreadsheet."; the last four arguments are passed as Nothing.
            MyBase.New( _
                String.Format(ERRORMESSAGE, _
                              ipCode), _
                retrieveMethodInfoInstance(ownerOfMethodName, methodNameInError), _
                rowNumberAtTimeOfError, _
                columnNumberAtTimeOfError, CType(Nothing, IStatisticsReportSectionWriter), CType(Nothing, Type), _
                CStr(Nothing), CStr(Nothing))
        End Sub
    End Class


End Namespace
