Imports System.Collections.ObjectModel

''' <summary>
''' A process model: its pools, each with a process holding the top-level shapes, and the
''' subprocesses nested in them. The queries walk all levels, outer shapes before the shapes they
''' contain. allDataElements, allRoles and allSolutions are the diagram-wide master lists.
''' </summary>
Public Class BPMNDiagram
    Public Property name As String
    Public Property IPCode As String
    Public Property description As String
    ''' <summary>
    ''' Local time in 100-nanosecond ticks.
    ''' </summary>
    Public Property creationDateTimeStamp As Long
    ''' <summary>
    ''' The subprocess that shapes are currently being added to; Nothing at process level.
    ''' </summary>
    Public Property currentSubProcess As BPMNSubProcess
    Public ReadOnly Property poolCollection As New Collections.BPMNPools
    Public ReadOnly Property hyperlinks As New additionalInfo.hyperlinkCollectionClass
    Public ReadOnly Property userDefinedFields As New udf.userDefinedFieldCollection
    Public ReadOnly Property allDataElements As New additionalInfo.dataElementsClass
    Public ReadOnly Property allRoles As New additionalInfo.functionalGroupCollectionClass
    Public ReadOnly Property allSolutions As New additionalInfo.solutionCollectionClass

    Private Iterator Function _allObjects() As IEnumerable(Of BPMNGraphicalObject)
        For Each pool As BPMNPool In poolCollection
            For Each o As BPMNGraphicalObject In _withContents(pool.process.graphicalObjects)
                Yield o
            Next
        Next
    End Function

    Private Iterator Function _withContents(ByVal objects As Collections.BPMNGraphicalObjects) As IEnumerable(Of BPMNGraphicalObject)
        For Each o As BPMNGraphicalObject In objects
            Yield o
            If o.isSubProcess Then
                For Each inner As BPMNGraphicalObject In _withContents(CType(o, BPMNSubProcess).graphicalObjects)
                    Yield inner
                Next
            End If
        Next
    End Function

    Private Function _collect(Of TCollection As {New, Collection(Of TItem)}, TItem)(ByVal objects As IEnumerable(Of BPMNGraphicalObject)) As TCollection
        Dim result As New TCollection
        For Each o As TItem In objects.OfType(Of TItem)()
            result.Add(o)
        Next
        Return result
    End Function

    Public Function getAllGraphicalObjectsInDiagram() As Collections.BPMNGraphicalObjects
        Return _collect(Of Collections.BPMNGraphicalObjects, BPMNGraphicalObject)(_allObjects)
    End Function

    Public Function getAllTasksSubProcessAndGatewaysInDiagram() As Collections.BPMNGraphicalObjects
        Return _collect(Of Collections.BPMNGraphicalObjects, BPMNGraphicalObject)(_allObjects.Where(Function(o) o.isTask Or o.isSubProcess Or o.isGateway))
    End Function

    Public Function getAllTasksSubProcessGatewaysAndDataobjectInDiagram() As Collections.BPMNGraphicalObjects
        Return _collect(Of Collections.BPMNGraphicalObjects, BPMNGraphicalObject)(_allObjects.Where(Function(o) o.isTask Or o.isSubProcess Or o.isGateway Or o.isDataobject))
    End Function

    Public Function getAllTasksAndSubprocessesInDiagram() As Collections.BPMNActivityObjects
        Return _collect(Of Collections.BPMNActivityObjects, BPMNActivityObject)(_allObjects)
    End Function

    Public Function getAllGatewaysInDiagram() As Collections.BPMNGateways
        Return _collect(Of Collections.BPMNGateways, BPMNGateway)(_allObjects)
    End Function

    Public Function getAllStartEventsInDiagram() As Collections.BPMNStartEvents
        Return _collect(Of Collections.BPMNStartEvents, BPMNStartEvent)(_allObjects)
    End Function

    Public Function getAllIntermediateEventsInDiagram() As Collections.BPMNIntermediateEvents
        Return _collect(Of Collections.BPMNIntermediateEvents, BPMNIntermediateEvent)(_allObjects)
    End Function

    Public Function getAllEndEventsInDiagram() As Collections.BPMNEndEvents
        Return _collect(Of Collections.BPMNEndEvents, BPMNEndEvent)(_allObjects)
    End Function

    Public Function getAllDataobjectsInDiagram() As Collections.BPMNDataobjects
        Return _collect(Of Collections.BPMNDataobjects, BPMNDataobject)(_allObjects)
    End Function

    ''' <summary>
    ''' The shape of any kind and at any level with this id, or Nothing.
    ''' </summary>
    Public Function getGraphicalObject(ByVal id As String) As BPMNGraphicalObject
        Return _allObjects.FirstOrDefault(Function(o) o.id = id)
    End Function

    Public Function getTaskFromIPCode(ByVal ipCode As String) As BPMNTask
        Return _allObjects.OfType(Of BPMNTask).FirstOrDefault(Function(t) t.isTask And t.IPCode = ipCode)
    End Function

    Public Function getSubProcessesFromIPCode(ByVal ipCode As String) As BPMNSubProcess
        Return _allObjects.OfType(Of BPMNSubProcess).FirstOrDefault(Function(s) s.IPCode = ipCode)
    End Function

    ''' <summary>
    ''' The deepest nesting of subprocesses below the given subprocess (the diagram's top level
    ''' when Nothing), counted on top of currentDepth: 0 without subprocesses, 1 when there are
    ''' subprocesses but none inside another, and so on.
    ''' </summary>
    Public Function getMaxHierarchyDepth(Optional ByVal currentDepth As Integer = 0, Optional ByVal subProcess As BPMNSubProcess = Nothing) As Integer
        Dim objects As IEnumerable(Of BPMNGraphicalObject)
        If subProcess Is Nothing Then
            objects = poolCollection.SelectMany(Function(p) p.process.graphicalObjects)
        Else
            objects = subProcess.graphicalObjects
        End If
        Dim depth As Integer = currentDepth
        For Each inner As BPMNSubProcess In objects.OfType(Of BPMNSubProcess)()
            depth = Math.Max(depth, getMaxHierarchyDepth(currentDepth + 1, inner))
        Next
        Return depth
    End Function
End Class
