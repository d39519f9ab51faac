' Holds a statistics report in memory. Open creates an empty memory stream, Write and WriteLine
' append text to it as UTF-16 bytes, and ToStringBuilder decodes the whole stream back into text.
' Open must come before any write: in release builds, writes made without it are dropped silently,
' and debug builds assert. Close and Dispose both release the stream and clear the open flag, so
' Open can be called again afterwards to start a fresh, empty report.
Imports Excel_Interface.Statistics.Interfaces
Imports System.IO
Imports System.Text
Namespace Statistics.Reports.ReportWriters
Friend Class StatisticsReportOutput
    Implements IStatisticsReportOutput


#Region "Instance Variables"
    ''' <summary>
    ''' Guards Open so that a second call does not replace the stream and lose what was written;
    ''' _closeStore resets it.
    ''' </summary>
    Private isStoreOpen_ As Boolean = False
    Private store_ As Stream = Nothing
#End Region

#Region "Instance Methods"

    Public Sub Open() Implements IStatisticsReportOutput.Open
        Debug.Assert(Not isStoreOpen_, "OpenWriter has already been called once.")
        If isStoreOpen_ Then Exit Sub

        _initializeStore()
    End Sub


    Sub Close() Implements IStatisticsReportOutput.Close
        _closeStore()
    End Sub

    Sub Dispose() Implements IDisposable.Dispose
        _cleanInstance()
        GC.SuppressFinalize(Me)
    End Sub

    Sub Write(ByVal value As String) Implements IStatisticsReportOutputWriter.Write
        Debug.Assert(store_ IsNot Nothing, "Open needs to be called before write")
        If store_ Is Nothing Then Exit Sub
        ' Encoding.Unicode is UTF-16 little-endian, two bytes per code unit, and has to match the
        ' decoding in ToStringBuilder.
        Dim bytesToStoreRepresentingValue() As Byte = Encoding.Unicode.GetBytes(value)
        store_.Write(bytesToStoreRepresentingValue, 0, bytesToStoreRepresentingValue.Length)
    End Sub


    Sub WriteLine(ByVal value As String) Implements IStatisticsReportOutputWriter.WriteLine
        Debug.Assert(store_ IsNot Nothing, "Open needs to be called before write")
        Write(value)
        Write(Environment.NewLine)

    End Sub

    Function ToStringBuilder() As System.Text.StringBuilder Implements IStatisticsReportOutput.ToStringBuilder
        ' Returns Nothing when Open was never called or the store is closed; an open but empty
        ' store yields an empty builder.
        If store_ Is Nothing Then Exit Function
        Dim outputRepresentation As StringBuilder = Nothing
        Try
            outputRepresentation = New StringBuilder(4198)
            Dim inputBuffer(1024) As Byte
            Dim numberOfBytesRead As Integer = -1

            ' Rewinds so the read starts at the first written byte; the read leaves the position
            ' at the end again, so later writes still append.
            store_.Position = 0

            numberOfBytesRead = store_.Read(inputBuffer, 0, 1024)

            ' 1024 is an even count, so each full chunk holds whole two-byte code units, and a
            ' shorter read means the end was reached. For example, 2500 bytes decode as 1024 and
            ' 1024 in the loop, then 452 after it; exactly 2048 bytes ends on a read of 0 and
            ' appends nothing more.
            While numberOfBytesRead = 1024
                outputRepresentation.Append(Encoding.Unicode.GetChars(inputBuffer, 0, numberOfBytesRead))
                If numberOfBytesRead > 0 Then
                    numberOfBytesRead = store_.Read(inputBuffer, 0, 1024)
                End If
            End While

            If numberOfBytesRead > 0 Then
                outputRepresentation.Append(Encoding.Unicode.GetChars(inputBuffer, 0, numberOfBytesRead))
            End If


        Catch ex As Exception
            Throw

        End Try

        Return outputRepresentation
    End Function
#End Region

#Region "Helper Methods"
    Private Sub _initializeStore()
        store_ = New MemoryStream()
        isStoreOpen_ = True
    End Sub

    Private Sub _cleanInstance()
        Try
            _closeStore()
        Catch ex As Exception
            '           eat exception if we can't clean the instance
        End Try


    End Sub

    Private Sub _closeStore()
        If store_ IsNot Nothing Then
            store_.Close()
            store_ = Nothing
        End If
        isStoreOpen_ = False
    End Sub
#End Region
End Class
End Namespace
