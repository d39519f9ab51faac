Imports System.Drawing

''' <summary>
''' A shape of a diagram. The id is generated on creation and kept when a task becomes a
''' subprocess. middlePoint is the centre of the shape; (0,0) means it has not been placed yet.
''' A top-level shape sits in a process (isContainedInProcess); a nested one sits in a
''' subprocess (isContainedInSubProcess) and has no process.
''' </summary>
Public MustInherit Class BPMNGraphicalObject
    Public ReadOnly Property id As String = Guid.NewGuid.ToString
    Public Property name As String
    Public Property description As String
    Public Property BPMNDiagram As BPMNDiagram
    Public Property middlePoint As Point
    Public Property size As Size
    Public Property isContainedInSubProcess As BPMNSubProcess
    Public Property isContainedInProcess As BPMNProcess
    Public Property isContainedInPool As BPMNPool
    Public Property isContainedInLaneOfPool As BPMNLane
    Public ReadOnly Property hyperlinks As New additionalInfo.hyperlinkCollectionClass
    Public ReadOnly Property userDefinedFields As New udf.userDefinedFieldCollection

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Takes over identity, position, containment and the attached lists of another shape.
    ''' </summary>
    Protected Sub New(ByVal source As BPMNGraphicalObject)
        id = source.id
        name = source.name
        description = source.description
        BPMNDiagram = source.BPMNDiagram
        middlePoint = source.middlePoint
        size = source.size
        isContainedInSubProcess = source.isContainedInSubProcess
        isContainedInProcess = source.isContainedInProcess
        isContainedInPool = source.isContainedInPool
        isContainedInLaneOfPool = source.isContainedInLaneOfPool
        hyperlinks = source.hyperlinks
        userDefinedFields = source.userDefinedFields
    End Sub

    Public ReadOnly Property isTask As Boolean
        Get
            Return Me.GetType Is GetType(BPMNTask)
        End Get
    End Property
    Public ReadOnly Property isSubProcess As Boolean
        Get
            Return TypeOf Me Is BPMNSubProcess
        End Get
    End Property
    Public ReadOnly Property isGateway As Boolean
        Get
            Return TypeOf Me Is BPMNGateway
        End Get
    End Property
    Public ReadOnly Property isDataobject As Boolean
        Get
            Return TypeOf Me Is BPMNDataobject
        End Get
    End Property
    Public ReadOnly Property isStartEvent As Boolean
        Get
            Return TypeOf Me Is BPMNStartEvent
        End Get
    End Property
    Public ReadOnly Property isIntermediateEvent As Boolean
        Get
            Return TypeOf Me Is BPMNIntermediateEvent
        End Get
    End Property
    Public ReadOnly Property isEndEvent As Boolean
        Get
            Return TypeOf Me Is BPMNEndEvent
        End Get
    End Property
End Class

''' <summary>
''' A shape connected by sequence flows. preSet holds the objects whose flows lead here, postSet
''' the objects this one's flows lead to. IPCode is declared here once, so activities, gateways
''' and events share a single property.
''' </summary>
Public MustInherit Class BPMNFlowObject
    Inherits BPMNGraphicalObject

    Public Property IPCode As String
    Public ReadOnly Property preSetConnectedBySequenceFlows As New ArrayList
    Public ReadOnly Property postSetConnectedBySequenceFlows As New ArrayList

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Takes the place of source: its code and its flows.
    ''' </summary>
    Protected Sub New(ByVal source As BPMNFlowObject)
        MyBase.New(source)
        IPCode = source.IPCode
        preSetConnectedBySequenceFlows = source.preSetConnectedBySequenceFlows
        postSetConnectedBySequenceFlows = source.postSetConnectedBySequenceFlows
    End Sub
End Class

''' <summary>
''' A task or subprocess, identified by its hierarchical IPCode (e.g. "1-2-3"), with the
''' collaboration, data, role and software information attached to it.
''' </summary>
Public MustInherit Class BPMNActivityObject
    Inherits BPMNFlowObject

    Public ReadOnly Property collaboration As New additionalInfo.collaborationCollectionClass
    Public ReadOnly Property dataElements As New additionalInfo.dataElementsClass
    Public ReadOnly Property roles As New additionalInfo.functionalGroupCollectionClass
    Public ReadOnly Property softwareSupport As New additionalInfo.softwareSupportCollectionClass

    Protected Sub New()
    End Sub

    Protected Sub New(ByVal source As BPMNActivityObject)
        MyBase.New(source)
        collaboration = source.collaboration
        dataElements = source.dataElements
        roles = source.roles
        softwareSupport = source.softwareSupport
    End Sub
End Class

''' <summary>
''' An atomic activity, and the base of the subprocess it can become: a subprocess carries a
''' task's details. isTask is True for a plain task only.
''' </summary>
Public Class BPMNTask
    Inherits BPMNActivityObject

    Public Sub New()
    End Sub

    Protected Sub New(ByVal source As BPMNTask)
        MyBase.New(source)
    End Sub

    ''' <summary>
    ''' Replaces this task, in place, by a subprocess with the same id, code, name, position,
    ''' containment, flows and attached lists, and no content yet.
    ''' </summary>
    Public Function convertToSubnet() As BPMNSubProcess
        Dim subProcess As New BPMNSubProcess(Me)
        Dim container As Collections.BPMNGraphicalObjects
        If isContainedInSubProcess Is Nothing Then
            container = isContainedInProcess.graphicalObjects
        Else
            container = isContainedInSubProcess.graphicalObjects
        End If
        container(container.IndexOf(Me)) = subProcess
        Return subProcess
    End Function
End Class

''' <summary>
''' An activity that holds its own shapes. pool is the pool of its expanded view, whose lanes
''' its shapes are placed in.
''' </summary>
Public Class BPMNSubProcess
    Inherits BPMNTask

    Public ReadOnly Property graphicalObjects As New Collections.BPMNGraphicalObjects
    Public ReadOnly Property pool As New BPMNPool

    Friend Sub New(ByVal task As BPMNTask)
        MyBase.New(task)
        pool.name = task.name
    End Sub
End Class

''' <summary>
''' A branching or merging point. Gateways have no IPCode of their own and are found by name.
''' </summary>
Public Class BPMNGateway
    Inherits BPMNFlowObject

    Public ReadOnly Property collaboration As New additionalInfo.collaborationCollectionClass
    Public ReadOnly Property dataElements As New additionalInfo.dataElementsClass
    Public ReadOnly Property roles As New additionalInfo.functionalGroupCollectionClass
    Public ReadOnly Property softwareSupport As New additionalInfo.softwareSupportCollectionClass
    Public ReadOnly Property gatewayType As String

    Public Sub setDataBasedXOR()
        _gatewayType = "DataBasedXOR"
    End Sub
End Class

''' <summary>
''' Something that happens: a start, intermediate or end event.
''' </summary>
Public MustInherit Class BPMNEvent
    Inherits BPMNFlowObject
End Class

''' <summary>
''' Where the process starts.
''' </summary>
Public Class BPMNStartEvent
    Inherits BPMNEvent
End Class

''' <summary>
''' An event within the flow. With trigger "Link" it connects to an event of the same IPCode
''' in another process.
''' </summary>
Public Class BPMNIntermediateEvent
    Inherits BPMNEvent

    Public Property trigger As String
End Class

''' <summary>
''' Where a path of the process ends.
''' </summary>
Public Class BPMNEndEvent
    Inherits BPMNEvent
End Class

''' <summary>
''' A document or other data shown in the diagram.
''' </summary>
Public Class BPMNDataobject
    Inherits BPMNGraphicalObject
End Class

''' <summary>
''' A lane of a pool, placed like a shape by its middle point and size.
''' </summary>
Public Class BPMNLane
    Public Property name As String
    Public Property middlePoint As Point
    Public Property size As Size

    ''' <summary>
    ''' The upper left corner of the lane's bounding box.
    ''' </summary>
    Public Function getLeftUpperPointBB() As Point
        Return New Point(middlePoint.X - size.Width \ 2, middlePoint.Y - size.Height \ 2)
    End Function
End Class

''' <summary>
''' A participant: the process it runs and the lanes it is divided into.
''' </summary>
Public Class BPMNPool
    Public Property name As String
    Public Property process As BPMNProcess
    Public ReadOnly Property laneCollection As New Collections.BPMNLanes
End Class

''' <summary>
''' The top-level shapes of a pool.
''' </summary>
Public Class BPMNProcess
    Public ReadOnly Property id As String = Guid.NewGuid.ToString
    Public ReadOnly Property graphicalObjects As New Collections.BPMNGraphicalObjects
End Class

''' <summary>
''' Default shape sizes for newly created tasks and gateways.
''' </summary>
Public NotInheritable Class BPMNSettings
    Public Shared ReadOnly Property defaultTaskSize As New Size(90, 60)
    Public Shared ReadOnly Property defaultGateWaySize As New Size(40, 40)
End Class
