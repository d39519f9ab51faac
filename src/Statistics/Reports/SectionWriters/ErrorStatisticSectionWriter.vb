' Writes the lines for a single error statistic: exception type, message and failing method when
' present, then the sheet row and column. Its base class adds no separator, so the lines appear
' exactly where the caller writes them. The method line is built from reflection data as a
' readable signature.
Imports Excel_Interface.Statistics.Interfaces
Imports System.Reflection
Imports System.Text

Namespace Statistics.Reports.SectionWriters
Friend Class ErrorStatisticSectionWriter
    Inherits StatisticItemCustomSectionWithNoSeperaotrWriter

#Region "Instance Variables"
        Private statisticItem_ As IStatisticsErrorStatistic = Nothing

#End Region

#Region "Overrides"

    Public Overrides Sub WriteSection(ByVal statisticsReportWriter As IStatisticsReportOutputWriter)
            ' With no error item, nothing is written at all.
            If statisticItem_ IsNot Nothing Then

                If statisticItem_.ExceptionType IsNot Nothing Then
                    statisticsReportWriter.WriteLine(StatisticsReportSectionWriter. _
                        FormatLabelTextAndValue("Exception Type", statisticItem_.ExceptionType))
                End If

                ' The Nothing checks keep a missing field from producing a label with an empty
                ' value.
                If statisticItem_.Message IsNot Nothing Then
                    statisticsReportWriter.WriteLine(StatisticsReportSectionWriter. _
                        FormatLabelTextAndValue("Message", statisticItem_.Message))
                End If

                If statisticItem_.MethodInError IsNot Nothing Then
                    statisticsReportWriter.WriteLine(StatisticsReportSectionWriter. _
                        FormatLabelTextAndValue("Method Name", buildMethodInfoAsString(statisticItem_.MethodInError)))
                End If

                ' Written even when the other fields are absent; row 5, column 3 gives "Sheet
                ' [Row,Column]: [5,3]".
                statisticsReportWriter.WriteLine(StatisticsReportSectionWriter. _
                FormatLabelTextAndValue("Sheet [Row,Column]", String.Format("[{0},{1}]", _
                                                                                        statisticItem_.RowNumberAtTimeOfError, _
                                                                                        Me.statisticItem_.ColumnNumberAtTimeOfError)))

            End If

        End Sub
#End Region

#Region "Helper Methods"

        ''' <summary>
        ''' Builds a signature from scope, member type, name, parameters and return type. A public
        ''' Function Foo(ByVal x As Integer) As String gives "Public Method Foo(None x As Int32) As
        ''' String", where "None" is the parameter's attribute flags. A Sub shows "As Void", and a
        ''' Nothing method gives an empty string.
        ''' </summary>
        Protected Function buildMethodInfoAsString(ByVal methodInfoToUse As MethodInfo) As String
            Dim methodInfoAsString As New StringBuilder

            If methodInfoToUse IsNot Nothing Then
                methodInfoAsString.Append(String.Format("{0} {1} {2}(", _
                                                         _getScope(methodInfoToUse.IsPublic, methodInfoToUse.IsFamily, methodInfoToUse.IsPrivate), _
                                                         methodInfoToUse.MemberType.ToString, _
                                                         methodInfoToUse.Name))

                'lets do the parameters
                Dim parameters As ParameterInfo() = methodInfoToUse.GetParameters()

                If parameters IsNot Nothing Then
                    Dim hasParameters As Boolean = False
                    Dim infoItem As ParameterInfo
                    For Each infoItem In parameters
                        ' Each parameter is followed by ", " so the list needs no first-item
                        ' check; the last separator is stripped below.
                        methodInfoAsString.Append(String.Format("{0} {1} As {2}{3}", _
                                                                  infoItem.Attributes.ToString(), _
                                                                  infoItem.Name, _
                                                                  infoItem.ParameterType.Name, _
                                                                  ", "))
                        hasParameters = True

                    Next
                    ' Removes the trailing ", " only when at least one parameter was added, so a
                    ' method with no parameters keeps "Foo(".
                    If hasParameters Then methodInfoAsString.Remove(methodInfoAsString.Length - ", ".Length, ", ".Length)
                End If

                'if an object was passed
                If methodInfoToUse.ReturnType IsNot Nothing Then
                    methodInfoAsString.Append(String.Format(") As {0}", _
                                                              methodInfoToUse.ReturnType.Name))
                End If

            End If


            Return methodInfoAsString.ToString()
        End Function


        ''' <summary>
        ''' Checks public first, then protected (family only), then private; Friend and Protected
        ''' Friend methods match none of these and come out as "&lt;undetermined&gt;".
        ''' </summary>
        Private Function _getScope(ByVal isPublic As Boolean, ByVal isProtected As Boolean, ByVal isPrivate As Boolean) As String
            Dim scope As String = Nothing
            If isPublic Then
                scope = "Public"
            ElseIf isProtected Then
                scope = "Protected"
            ElseIf isPrivate Then
                scope = "Private"
            Else
                scope = "<undetermined>"
            End If

            Return scope

        End Function
#End Region

#Region "Constructor"

        Public Sub New(ByVal statisticItem As IStatisticsErrorStatistic)
            MyBase.new()
            Me.statisticItem_ = statisticItem

        End Sub

#End Region

    End Class

End Namespace
