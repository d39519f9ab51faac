' Records an import error for a process that was not found, with a message naming its code and
' name plus the method, row and column where it arose.
Option Strict On

Imports Excel_Interface.Statistics.StatisticTracking
Imports Excel_Interface.Statistics.Interfaces

Namespace Statistics.ImportExcelFile.StatisticTracking
    Friend Class NonExistentProcessErrorStatistic
        Inherits ErrorStatistic

        Private Const ERRORMESSAGE As String = "{0} {1} was not found in the .IP file."
        ''' <summary>
        ''' Takes the code, the name converted to a string, and the code's column from the parsed
        ''' process, so only the row comes from the caller.
        ''' </summary>
        Friend Sub New(ByVal parsedProcessFromExcelFile As Process, ByVal ownerOfMethodName As Type, ByVal methodNameInError As String, ByVal rowNumberAtTimeOfError As Integer)
            Me.New(parsedProcessFromExcelFile.IPCode.Value, CStr(parsedProcessFromExcelFile.Name.Value), ownerOfMethodName, methodNameInError, rowNumberAtTimeOfError, parsedProcessFromExcelFile.IPCode.ColumnIndex)
        End Sub
        Friend Sub New(ByVal ipCode As String, ByVal processName As String, ByVal ownerOfMethodName As Type, ByVal methodNameInError As String, ByVal rowNumberAtTimeOfError As Integer, ByVal columnNumberAtTimeOfError As Integer)
            ' Code P1 and name Order give "P1 Order was not found in the .IP file."; the method is
            ' resolved from the owner type and method name.
            MyBase.New( _
                String.Format(ERRORMESSAGE, _
                              ipCode, _
                              processName), _
                retrieveMethodInfoInstance(ownerOfMethodName, methodNameInError), _
                rowNumberAtTimeOfError, _
                columnNumberAtTimeOfError, CType(Nothing, IStatisticsReportSectionWriter), CType(Nothing, Type), _
                CStr(Nothing), CStr(Nothing))
        End Sub
    End Class


End Namespace
