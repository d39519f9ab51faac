' Exception for a statistics output file name that still exists after repeated attempts to build a
' unique one.
Namespace Statistics.Exceptions
    Public Class StatisticOutputFileAlreadyExistsAfterRetry
        Inherits ApplicationException

#Region "Class Constants"
        Private Shared ReadOnly ERRORMESSAGEFORMAT As String = _
            "The file name ({0}) already exists. The application has tried {1} times to build a unique filename."
#End Region


#Region "Overloaded Constructors"

        Public Sub New(ByVal statisticOutputFilename As String, _
                       ByVal maximumRetries As Integer)

            ' The arguments fill the message slots in order, so ("stats.txt", 5) reads "The file
            ' name (stats.txt) already exists. The application has tried 5 times to build a unique
            ' filename."
            MyBase.New(String.Format(ERRORMESSAGEFORMAT, _
                                     statisticOutputFilename, _
                                     maximumRetries))

        End Sub

#End Region

    End Class
End Namespace
