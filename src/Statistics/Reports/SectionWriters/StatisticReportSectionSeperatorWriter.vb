' Writes a separator line into a report. The line comes from the Seperator structure, which
' repeats a text pattern a set number of times. When the pattern is empty or the count is zero, it
' falls back to one asterisk repeated 80 times.
Imports Excel_Interface.Statistics.Interfaces
Imports System.Text
Namespace Statistics.Reports.SectionWriters
Friend Class StatisticReportSectionSeperatorWriter
    Implements IStatisticsReportSectionSeperatorWriter

#Region "Instance Variables"

    Private seperator_ As Seperator


#End Region

#Region "Public Instance Methods"

    Public Overridable Sub WriteSection(ByVal statisticsReportWriter As IStatisticsReportOutputWriter) Implements IStatisticsReportSectionSeperatorWriter.WriteSection
        'send the seperator to the report writer
        statisticsReportWriter.WriteLine(seperator_.ToString())

    End Sub

#End Region

#Region "Constructors"
    ''' <summary>
    ''' Leaves seperator_ at its default value, which has no pattern and a zero count, so the line
    ''' comes out as 80 asterisks.
    ''' </summary>
    Public Sub New()
        MyBase.New()

    End Sub

    Public Sub New(ByVal seperatorToUse As Seperator)
        MyBase.New()
        seperator_ = seperatorToUse

    End Sub
#End Region

#Region "Private Structures"
    Public Structure Seperator


#Region "Structure Constants"
        Private Const DEFAULTSEPERATORCHAR As String = "*"
        Private Const DEFAULTNUMBEROFTIMESTOREPEATSEPERATORPATTERN As Integer = 80
#End Region

#Region "Structure Properties"
        Private stringPattern_ As String
        Private numberOfTimesToRepeatStringPattern_ As Integer

#End Region

#Region "Public Instance Methods"
        Public Overrides Function ToString() As String

            _applyDefaults()

            ' The capacity is the exact result length; the count must not be negative, since a
            ' negative capacity makes the StringBuilder constructor throw.
            Dim seperatorString As New StringBuilder(numberOfTimesToRepeatStringPattern_ * stringPattern_.Length)

            ' A one-character pattern uses the repeat overload of Append; longer patterns are
            ' appended in a loop, so "-=" with count 3 gives "-=-=-=".
            If stringPattern_.Length = 1 Then
                seperatorString.Append(stringPattern_.Chars(0), numberOfTimesToRepeatStringPattern_)
            Else
                Dim actualCount As Integer
                For actualCount = 0 To numberOfTimesToRepeatStringPattern_ - 1
                    seperatorString.Append(stringPattern_)
                Next
            End If


            Return seperatorString.ToString
        End Function


#End Region

#Region "Private Instance Methods"
        ''' <summary>
        ''' Applied at each ToString, so a default-constructed structure still yields a separator.
        ''' </summary>
        Private Sub _applyDefaults()
            If stringPattern_ Is Nothing Or stringPattern_ = String.Empty Then
                stringPattern_ = DEFAULTSEPERATORCHAR
            End If

            If numberOfTimesToRepeatStringPattern_ = 0 Then
                numberOfTimesToRepeatStringPattern_ = DEFAULTNUMBEROFTIMESTOREPEATSEPERATORPATTERN
            End If

        End Sub


#End Region

#Region "Constructors"


        Public Sub New(ByVal stringPattern As String, ByVal numberOfTimesToRepeatPattern As Integer)
            Me.stringPattern_ = stringPattern
            Me.numberOfTimesToRepeatStringPattern_ = numberOfTimesToRepeatPattern

        End Sub

#End Region
    End Structure
#End Region
End Class
End Namespace
