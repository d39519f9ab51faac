Imports Excel_Interface.Statistics.Interfaces
Imports Excel_Interface.Statistics.Reports.SectionWriters
Namespace Statistics.StatisticTracking
    Partial Public Class ErrorStatisticCollection

        ''' <summary>
        ''' Drawn between error items so they stand apart from the asterisk line that opens each
        ''' statistic section.
        ''' </summary>
        Private Shared ReadOnly DefaultErrorSeperator As New StatisticReportSectionSeperatorWriter.Seperator("-", 80)

        ''' <summary>
        ''' The public Name and Description carry no Implements clause, so these give them to
        ''' IStatisticsItem readers such as the section writers and the tracker.
        ''' </summary>
        Private ReadOnly Property statisticItemName As String Implements IStatisticsItem.Name
            Get
                Return name_
            End Get
        End Property

        Private ReadOnly Property statisticItemDescription As String Implements IStatisticsItem.Description
            Get
                Return description_
            End Get
        End Property

        ''' <summary>
        ''' Walks the stored errors in the order they were added.
        ''' </summary>
        Private Class ErrorStatisticCollectionEnumerator
            Implements IEnumerator

            Private collection_ As ErrorStatisticCollection
            Private index_ As Integer = -1

            Public ReadOnly Property Current As Object Implements IEnumerator.Current
                Get
                    Return collection_.Item(index_)
                End Get
            End Property

            Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
                index_ += 1
                Return index_ < collection_.Count
            End Function

            Public Sub Reset() Implements IEnumerator.Reset
                index_ = -1
            End Sub

            Public Sub New(ByVal collection As ErrorStatisticCollection)
                collection_ = collection
            End Sub
        End Class
    End Class
End Namespace
