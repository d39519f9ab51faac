Imports System.Drawing

Partial Friend Class TaskSubProcessItem

    ''' <summary>
    ''' Attaches the handlers of the list that belongs to this item's type, after detaching the
    ''' ones attached before. A list that was never built with a constructor attaches nothing.
    ''' </summary>
    Private Sub _setupEvents()
        _clearCurrentEventsList()

        Select Case taskSubProcessType_
            Case TaskSubProcessTypes.Task
                currentEventList_ = taskEventsList_
            Case TaskSubProcessTypes.SubProcess
                currentEventList_ = subProcessEventsList_
            Case TaskSubProcessTypes.Gateway
                currentEventList_ = gatewayEventsList_
            Case TaskSubProcessTypes.EventType
                currentEventList_ = eventEventsList_
            Case TaskSubProcessTypes.DataObject
                currentEventList_ = dataObjectEventsList_
            Case Else
                currentEventList_ = New TaskSubProcessEventHandlerByType
        End Select

        If currentEventList_.IsInitialized Then _setupCurrentEventsList()
    End Sub

    ''' <summary>
    ''' Moves the point for the next new shape down by a task height plus 20; past Y 600 a new
    ''' column starts to the right at Y 40, as the process decomposition layout does.
    ''' </summary>
    Private Sub _calculateNextPoint()
        currentPoint_ = New Point(currentPoint_.X, currentPoint_.Y + BPMN.BPMNSettings.defaultTaskSize.Height + 20)
        If currentPoint_.Y > 600 Then
            currentPoint_ = New Point(currentPoint_.X + BPMN.BPMNSettings.defaultTaskSize.Width + 20, 40)
        End If
    End Sub

End Class
