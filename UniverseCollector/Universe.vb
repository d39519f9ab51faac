''' <summary>
''' The whole model: one value chain with every process group, and the user-defined fields that
''' the groups, processes and diagram elements can carry.
''' </summary>
Public Class Universe
    Public ReadOnly Property valueChain As New valueChainClass
    Public ReadOnly Property availableUserDefinedFields As New BPMN.udf.availableUserDefinedFields

    ''' <summary>
    ''' One diagram per process, across all process groups. Subprocesses live inside their
    ''' process's diagram, so they add no diagram of their own.
    ''' </summary>
    Public Function getAllDiagramsInUniverse() As List(Of BPMN.BPMNDiagram)
        Return valueChain.allFunctions.getAllDiagramsInFunctions
    End Function

    ''' <summary>
    ''' Number of hierarchy levels: the process group and process levels plus the deepest
    ''' subprocess nesting of any diagram. A universe without subprocesses gives 2.
    ''' </summary>
    Public Function getMaxHierarchyDepth() As Integer
        Dim depth As Integer = 2
        For Each diagram As BPMN.BPMNDiagram In getAllDiagramsInUniverse()
            depth = Math.Max(depth, 2 + diagram.getMaxHierarchyDepth(0, Nothing))
        Next
        Return depth
    End Function

    ''' <summary>
    ''' The top-level process whose IP code equals ipCode, in any process group, or Nothing.
    ''' </summary>
    Public Function getProcessFromExactIPCode(ByVal ipCode As String) As processWithoutSubProcessClass
        Dim functions As functionsClass = valueChain.allFunctions
        For i As Integer = 0 To functions.count - 1
            Dim process As processWithoutSubProcessClass = functions.item(i).getProcessFromExactIPCode(ipCode)
            If process IsNot Nothing Then Return process
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The process or subprocess whose IP code equals ipCode, or Nothing. The diagram of the
    ''' result has currentSubProcess set to the subprocess found, or cleared for a process.
    ''' </summary>
    Public Function getProcessOrSubprocessFromIPCode(ByVal ipCode As String) As processWithoutSubProcessClass
        Dim found As processWithoutSubProcessClass = findProcessOrSubprocess(ipCode)
        If found IsNot Nothing Then found.diagram.currentSubProcess = found.subProcess
        Return found
    End Function

    ''' <summary>
    ''' True when a process or subprocess of the universe has exactly this IP code.
    ''' </summary>
    Public Function IPCodeExists(ByVal ipCode As String) As Boolean
        Return findProcessOrSubprocess(ipCode) IsNot Nothing
    End Function

    Private Function findProcessOrSubprocess(ByVal ipCode As String) As processWithoutSubProcessClass
        Dim functions As functionsClass = valueChain.allFunctions
        For i As Integer = 0 To functions.count - 1
            Dim processes As processesClass = functions.item(i).processes
            For j As Integer = 0 To processes.count - 1
                Dim process As processWithSubProcessClass = processes.item(j)
                If process.IPCode = ipCode Then Return process
                Dim subProcesses As subProcessesClass = process.subProcesses
                For k As Integer = 0 To subProcesses.count - 1
                    If subProcesses.item(k).IPCode = ipCode Then Return subProcesses.item(k)
                Next
            Next
        Next
        Return Nothing
    End Function
End Class

''' <summary>
''' The process groups of the universe, kept in three lists by kind: operations, infrastructure
''' and collaborative.
''' </summary>
Public Class valueChainClass
    Public ReadOnly Property operationalFunctions As New functionsClass
    Public ReadOnly Property infrastructureFunctions As New functionsClass
    Public ReadOnly Property collaborativeFunctions As New functionsClass

    ''' <summary>
    ''' A new list holding the operational, infrastructure and collaborative groups, in that
    ''' order. Adding to it does not change the value chain.
    ''' </summary>
    Public Function allFunctions() As functionsClass
        Dim all As New functionsClass
        For Each functions As functionsClass In {operationalFunctions, infrastructureFunctions, collaborativeFunctions}
            all.items.AddRange(functions.items)
        Next
        Return all
    End Function

    ''' <summary>
    ''' The first group, of any kind, whose name equals name exactly, or Nothing.
    ''' </summary>
    Public Function getFunctionFromName(ByVal name As String) As functionClass
        Return allFunctions.items.Find(Function(f) f.name = name)
    End Function

    ''' <summary>
    ''' The list for "Operations", "Infrastructure" or "Collaborative"; any other text gives an
    ''' empty list.
    ''' </summary>
    Public Function getFunctionsFromFunctionType(ByVal functionType As String) As functionsClass
        Select Case functionType
            Case "Operations"
                Return operationalFunctions
            Case "Infrastructure"
                Return infrastructureFunctions
            Case "Collaborative"
                Return collaborativeFunctions
            Case Else
                Return New functionsClass
        End Select
    End Function
End Class

''' <summary>
''' An ordered list of process groups, indexed from 0.
''' </summary>
Public Class functionsClass
    Friend ReadOnly items As New List(Of functionClass)

    Public Function count() As Integer
        Return items.Count
    End Function

    Public Function item(ByVal index As Integer) As functionClass
        Return items(index)
    End Function

    Public Sub add(ByVal functionItem As functionClass)
        items.Add(functionItem)
    End Sub

    ''' <summary>
    ''' The first group in the list whose abbreviation equals abbreviation exactly, or Nothing.
    ''' </summary>
    Public Function getFunctionFromAbbreviation(ByVal abbreviation As String) As functionClass
        Return items.Find(Function(f) f.abbreviation = abbreviation)
    End Function

    ''' <summary>
    ''' The diagrams of every process of every group in the list.
    ''' </summary>
    Public Function getAllDiagramsInFunctions() As List(Of BPMN.BPMNDiagram)
        Dim diagrams As New List(Of BPMN.BPMNDiagram)
        For Each functionItem As functionClass In items
            diagrams.AddRange(functionItem.getAllDiagramsInFunction)
        Next
        Return diagrams
    End Function
End Class

''' <summary>
''' A process group: its name, abbreviation, description, kind ("Operations", "Infrastructure" or
''' "Collaborative") and scope, with its processes, hyperlinks and user-defined field values.
''' </summary>
Public Class functionClass
    Public Property name As String
    Public Property abbreviation As String
    Public Property description As String
    Public Property FunctionType As String
    ''' <summary>
    ''' "Scope0" (not in scope), "Scope1" to "Scope3" (phases), "Scope9" (undefined) or "".
    ''' </summary>
    Public Property scope As String = "Scope9"
    Public Property parentFunctionList As functionsClass
    Public ReadOnly Property processes As New processesClass
    Public ReadOnly Property hyperlinks As New BPMN.additionalInfo.hyperlinkCollectionClass
    Public ReadOnly Property userDefinedFields As New BPMN.udf.userDefinedFieldCollection

    Public Sub setScope_Undefined()
        scope = "Scope9"
    End Sub

    ''' <summary>
    ''' The process of this group whose IP code equals ipCode exactly, or Nothing.
    ''' </summary>
    Public Function getProcessFromExactIPCode(ByVal ipCode As String) As processWithoutSubProcessClass
        Return processes.items.Find(Function(p) p.IPCode = ipCode)
    End Function

    Public Function getAllDiagramsInFunction() As List(Of BPMN.BPMNDiagram)
        Return processes.items.ConvertAll(Function(p) p.diagram)
    End Function
End Class

''' <summary>
''' The processes of one process group, indexed from 0.
''' </summary>
Public Class processesClass
    Friend ReadOnly items As New List(Of processWithSubProcessClass)

    Public Function count() As Integer
        Return items.Count
    End Function

    Public Function item(ByVal index As Integer) As processWithSubProcessClass
        Return items(index)
    End Function

    Public Sub add(ByVal process As processWithSubProcessClass)
        items.Add(process)
    End Sub
End Class

''' <summary>
''' A process or subprocess seen through its diagram. For a process, name, IP code and
''' user-defined fields are those of the diagram; for a subprocess, those of the BPMN
''' subprocess inside the diagram.
''' </summary>
Public Class processWithoutSubProcessClass
    Friend ReadOnly subProcess As BPMN.BPMNSubProcess

    Public Sub New()
    End Sub

    Friend Sub New(ByVal diagram As BPMN.BPMNDiagram, ByVal subProcess As BPMN.BPMNSubProcess)
        Me.diagram = diagram
        Me.subProcess = subProcess
    End Sub

    Public Property diagram As BPMN.BPMNDiagram
    Public Property scope As String = "Scope9"

    Public ReadOnly Property name As String
        Get
            Return If(subProcess Is Nothing, diagram.name, subProcess.name)
        End Get
    End Property

    Public ReadOnly Property IPCode As String
        Get
            Return If(subProcess Is Nothing, diagram.IPCode, subProcess.IPCode)
        End Get
    End Property

    Public ReadOnly Property userDefinedFields As BPMN.udf.userDefinedFieldCollection
        Get
            Return If(subProcess Is Nothing, diagram.userDefinedFields, subProcess.userDefinedFields)
        End Get
    End Property
End Class

''' <summary>
''' A top-level process of a process group, owning one diagram. Its subprocesses are read from
''' that diagram at every nesting level.
''' </summary>
Public Class processWithSubProcessClass
    Inherits processWithoutSubProcessClass

    Public Property parentFunction As functionClass

    Public ReadOnly Property subProcesses As subProcessesClass
        Get
            Dim list As New subProcessesClass
            For Each activity As BPMN.BPMNActivityObject In diagram.getAllTasksAndSubprocessesInDiagram
                If TypeOf activity Is BPMN.BPMNSubProcess Then list.items.Add(New processWithoutSubProcessClass(diagram, activity))
            Next
            Return list
        End Get
    End Property
End Class

''' <summary>
''' The subprocesses of one process, indexed from 0.
''' </summary>
Public Class subProcessesClass
    Friend ReadOnly items As New List(Of processWithoutSubProcessClass)

    Public Function count() As Integer
        Return items.Count
    End Function

    Public Function item(ByVal index As Integer) As processWithoutSubProcessClass
        Return items(index)
    End Function
End Class
