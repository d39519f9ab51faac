Partial Class Collaboration

  ''' <summary>
  ''' Reads the collaboration name (the key, also its name), hyperlink and description from the
  ''' three columns starting at startingIndex, for the task or gateway of the parent's row.
  ''' </summary>
  Public Sub New(ByVal startingIndex As Integer, ByVal parent As TaskSubProcesses)
    MyBase.New(parent, _
               New ImportObjectValueSetKey(startingIndex + DetailColumns.Name, GetType(bpmn.additionalInfo.collaborationItemClass).GetProperty("collaborationName")), _
               New ImportObjectValue(startingIndex + DetailColumns.Name, GetType(bpmn.additionalInfo.collaborationItemClass).GetProperty("collaborationName")), _
               New ImportObjectValue(startingIndex + DetailColumns.Description, GetType(bpmn.additionalInfo.collaborationItemClass).GetProperty("description")), _
               NUMBEROFDETAILCOLUMNS)
    add(New ImportHyperlinkObjectValue(startingIndex + DetailColumns.Hyperlink, GetType(bpmn.additionalInfo.collaborationItemClass)))
  End Sub

End Class
