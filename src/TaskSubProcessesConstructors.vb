Option Strict On

Imports System.Drawing

Partial Friend Class TaskSubProcesses

    ''' <summary>
    ''' Task/subprocess columns read as IP code and name only; nothing is added, updated or deleted.
    ''' </summary>
    Public Sub New(ByVal parent As Process, ByVal startingIndex As Integer, ByVal columnHeadingRange As Microsoft.Office.Interop.Excel.Range)
        Me.New(parent, startingIndex, columnHeadingRange, False, False, False, False)
    End Sub

    ''' <summary>
    ''' Each occurrence is IP code and name, plus a description column when includeDescription is
    ''' True. The flags are in the order of the TaskSubProcessItem constructor: canUpdate, canAdd,
    ''' canDelete.
    ''' </summary>
    Public Sub New(ByVal parent As Process, ByVal startingIndex As Integer, ByVal columnHeadingRange As Microsoft.Office.Interop.Excel.Range, _
                   ByVal includeDescription As Boolean, ByVal canUpdate As Boolean, ByVal canAdd As Boolean, ByVal canDelete As Boolean)
        MyBase.New(startingIndex, DEFAULTTASKSUBPROCESSCOLUMNHEADING, DEFAULTTASKSUBPROCESSNUMBEROFVALUESINSET + If(includeDescription, 1, 0), columnHeadingRange)
        Me.internalParent = parent
        Me.includeDescription_ = includeDescription
        Me.canUpdate_ = canUpdate
        Me.canAdd_ = canAdd
        Me.canDelete_ = canDelete
        Me.numberOfColumnsInValueSet_ = DEFAULTTASKSUBPROCESSNUMBEROFVALUESINSET + If(includeDescription, 1, 0)
        Me.currentPoint_ = New Point(DEFAULTSTARTPOINTX, DEFAULTSTARTPOINTY)
    End Sub

End Class
