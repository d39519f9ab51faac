' Times named sections of an import and writes their durations to Trace. Timing is gated by a
' BooleanSwitch named ImportPerformanceSwitch, read from the diagnostics configuration. StartTimer
' stores the current time under a name. EndTimerAndWriteToLog removes that entry, formats the
' elapsed time and flushes the trace, so a name must be ended before it can be started again.
' Callers check ShouldRecordPerformance first; the Debug.Assert guards run only in debug builds.
Option Compare Binary
Option Explicit On 
Option Strict On

Imports System.Diagnostics

Friend Class ImportPerformanceTracing
    Implements IDisposable

#Region "Constructor"

    Friend Sub New()
        Me.timers_ = New Collections.Specialized.HybridDictionary()
        isDisposed_ = False
    End Sub

#End Region

#Region "Starting and Ending Timers"

    Public Sub StartTimer(ByVal name As String)
        Debug.Assert(recordPerformance_.Enabled, "Performance traceswitch must be enabled before calling this method. Put an If statement around your code using this class's property ShouldRecordPerformance and only call this method is it is true.")
        Debug.Assert(Not Me.timers_.Contains(name), String.Format("Timer ""{0}"" is already added to the collection, choose another name.", name))

        ' A duplicate name also makes HybridDictionary.Add throw in release builds, where the
        ' assertions are not compiled in.
        Me.timers_.Add(name, Date.Now)
    End Sub

    'After ending the timer it will be removed from the collection. If you are saying you are done in this
    ' manner, it is your responsibility to also flag the boolean variable you set to call this method.
    Public Sub EndTimerAndWriteToLog(ByVal name As String, ByVal description As String)
        Debug.Assert(recordPerformance_.Enabled, "Performance traceswitch must be enabled before calling this method. Put an If statement around your code using this class's property ShouldRecordPerformance and only call this method is it is true.")
        Debug.Assert(Me.timers_.Contains(name), "Timer name does not exist in the collection.")


        Dim endDate As Date = Date.Now
        Dim startDate As Date = CDate(timers_.Item(name))
        Dim spanTime As TimeSpan
        Dim textOutputSpan As String

        Me.timers_.Remove(name)
        spanTime = endDate.Subtract(startDate)

        ' Picks the largest non-zero unit. Example: 1 h 2 min 3 s 400 ms gives "desc, executed in
        ' 1 hours, 2 minutes, 3 seconds, 400 milliseconds.", while 250 ms leaves textOutputSpan
        ' unset.
        If spanTime.Hours >= 1 Then
            textOutputSpan = String.Format("{0} hours, {1} minutes, {2} seconds", spanTime.Hours, spanTime.Minutes, spanTime.Seconds)
        ElseIf spanTime.Minutes >= 1 Then
            textOutputSpan = String.Format("{0} minutes, {1} seconds", spanTime.Minutes, spanTime.Seconds)
        ElseIf spanTime.Seconds >= 1 Then
            textOutputSpan = String.Format("{0} seconds", spanTime.Seconds)
        End If

        ' In a Visual Basic string comparison an unset String equals String.Empty, so sub-second
        ' spans take the Else branch, e.g. "desc, executed in 250 milliseconds."
        If textOutputSpan <> String.Empty Then
            Trace.WriteLine(String.Format("{0}, executed in {1}, {2} milliseconds.", description, textOutputSpan, spanTime.Milliseconds))
        Else
            Trace.WriteLine(String.Format("{0}, executed in {1} milliseconds.", description, spanTime.Milliseconds))
        End If

        Trace.Flush()
    End Sub

#End Region

#Region "Public Properties"

    Public Shared ReadOnly Property ShouldRecordPerformance() As Boolean
        Get
            ' Shared and read from the switch on each call, so it can be checked before any
            ' instance exists.
            Return ImportPerformanceTracing.recordPerformance_.Enabled
        End Get
    End Property

#End Region

#Region "IDisposable Support"

    Public Sub Dispose() Implements System.IDisposable.Dispose
        Try
            _cleanupInstance()
        Finally
            Me.isDisposed_ = True
            GC.SuppressFinalize(Me)
        End Try
    End Sub

    Private Sub _cleanupInstance()
        Trace.Flush()

        Me.timers_.Clear()
        ' After Dispose the collection is Nothing, so StartTimer and EndTimerAndWriteToLog can no
        ' longer be used on this instance.
        Me.timers_ = Nothing
    End Sub

#End Region

#Region "Private Members"

    Private Const SWITCH As String = "ImportPerformanceSwitch"
    Private Shared recordPerformance_ As BooleanSwitch = New BooleanSwitch(SWITCH, "Log Performance Data Switch")

    Private Const TRACESWRITER As String = "ImportPerformanceLog"

    Private isDisposed_ As Boolean
    Private timers_ As Specialized.HybridDictionary

#End Region

End Class
