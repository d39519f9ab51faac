Imports System.Collections.ObjectModel

''' <summary>
''' A 0-based list of shapes that can be put in export order.
''' </summary>
Public Class BPMNGraphicalObjects
    Inherits Collection(Of BPMNGraphicalObject)

    ''' <summary>
    ''' Sorts in place by IPCode, segment by segment ("-"), numbers compared as numbers and
    ''' before text, so a parent comes before its children ("1", "1-2", "1-10", "2"). Shapes
    ''' without an IPCode follow; ties go by name.
    ''' </summary>
    Public Sub sort()
        CType(Items, List(Of BPMNGraphicalObject)).Sort(AddressOf compareForExport)
    End Sub

    Friend Shared Function compareForExport(ByVal a As BPMNGraphicalObject, ByVal b As BPMNGraphicalObject) As Integer
        Dim codeA As String = TryCast(a, BPMNFlowObject)?.IPCode
        Dim codeB As String = TryCast(b, BPMNFlowObject)?.IPCode
        Dim result As Integer
        If String.IsNullOrEmpty(codeA) Or String.IsNullOrEmpty(codeB) Then
            result = String.IsNullOrEmpty(codeA).CompareTo(String.IsNullOrEmpty(codeB))
        Else
            Dim partsA() As String = codeA.Split("-"c)
            Dim partsB() As String = codeB.Split("-"c)
            For i As Integer = 0 To Math.Min(partsA.Length, partsB.Length) - 1
                Dim numberA, numberB As Integer
                Dim isNumberA As Boolean = Integer.TryParse(partsA(i), numberA)
                Dim isNumberB As Boolean = Integer.TryParse(partsB(i), numberB)
                If isNumberA And isNumberB Then
                    result = numberA.CompareTo(numberB)
                ElseIf isNumberA Or isNumberB Then
                    result = isNumberB.CompareTo(isNumberA)
                Else
                    result = String.CompareOrdinal(partsA(i), partsB(i))
                End If
                If result <> 0 Then Return result
            Next
            result = partsA.Length.CompareTo(partsB.Length)
        End If
        If result = 0 Then result = String.CompareOrdinal(a.name, b.name)
        Return result
    End Function
End Class

Namespace Collections
    ''' <summary>
    ''' Enumerators of the lane, event and data object lists; Current is the element.
    ''' </summary>
    Public Interface IBPMNLaneEnumerator
        Inherits IEnumerator
    End Interface
    Public Interface IBPMNStartEventEnumerator
        Inherits IEnumerator
    End Interface
    Public Interface IBPMNIntermediateEventEnumerator
        Inherits IEnumerator
    End Interface
    Public Interface IBPMNEndEventEnumerator
        Inherits IEnumerator
    End Interface
    Public Interface IBPMNDataobjectEnumerator
        Inherits IEnumerator
    End Interface

    ''' <summary>
    ''' Walks a list for the typed enumerator interfaces above.
    ''' </summary>
    Friend NotInheritable Class BPMNEnumerator
        Implements IBPMNLaneEnumerator, IBPMNStartEventEnumerator, IBPMNIntermediateEventEnumerator, IBPMNEndEventEnumerator, IBPMNDataobjectEnumerator

        Private ReadOnly inner_ As IEnumerator

        Public Sub New(ByVal inner As IEnumerable)
            inner_ = inner.GetEnumerator
        End Sub

        Public ReadOnly Property Current As Object Implements IEnumerator.Current
            Get
                Return inner_.Current
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            Return inner_.MoveNext
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            inner_.Reset()
        End Sub
    End Class

    ''' <summary>
    ''' The shapes of a process or subprocess, or the result of a diagram query.
    ''' </summary>
    Public Class BPMNGraphicalObjects
        Inherits Global.BPMN.BPMNGraphicalObjects

        Public Function getAllIntermediateEvents() As BPMNIntermediateEvents
            Dim result As New BPMNIntermediateEvents
            For Each e As BPMNIntermediateEvent In Me.OfType(Of BPMNIntermediateEvent)()
                result.Add(e)
            Next
            Return result
        End Function

        Public Function getAllSubProcesses() As BPMNSubProcesses
            Dim result As New BPMNSubProcesses
            For Each s As BPMNSubProcess In Me.OfType(Of BPMNSubProcess)()
                result.Add(s)
            Next
            Return result
        End Function
    End Class

    ''' <summary>
    ''' Tasks and subprocesses, found by exact IPCode.
    ''' </summary>
    Public Class BPMNActivityObjects
        Inherits Collection(Of BPMNActivityObject)

        Public Function getFromIPCode(ByVal ipCode As String) As BPMNActivityObject
            Return Me.FirstOrDefault(Function(a) a.IPCode = ipCode)
        End Function
    End Class

    ''' <summary>
    ''' Gateways, found by exact name.
    ''' </summary>
    Public Class BPMNGateways
        Inherits Collection(Of BPMNGateway)

        Public Function getFromName(ByVal name As String) As BPMNGateway
            Return Me.FirstOrDefault(Function(g) g.name = name)
        End Function
    End Class

    ''' <summary>
    ''' Subprocesses, 0-based.
    ''' </summary>
    Public Class BPMNSubProcesses
        Inherits Collection(Of BPMNSubProcess)
    End Class

    ''' <summary>
    ''' Intermediate events.
    ''' </summary>
    Public Class BPMNIntermediateEvents
        Inherits Collection(Of BPMNIntermediateEvent)

        ''' <summary>
        ''' Sorts in place in the same order as BPMNGraphicalObjects.sort.
        ''' </summary>
        Public Sub sort()
            CType(Items, List(Of BPMNIntermediateEvent)).Sort(AddressOf Global.BPMN.BPMNGraphicalObjects.compareForExport)
        End Sub

        Public Shadows Function GetEnumerator() As IBPMNIntermediateEventEnumerator
            Return New BPMNEnumerator(Items)
        End Function
    End Class

    ''' <summary>
    ''' Start events.
    ''' </summary>
    Public Class BPMNStartEvents
        Inherits Collection(Of BPMNStartEvent)

        Public Shadows Function GetEnumerator() As IBPMNStartEventEnumerator
            Return New BPMNEnumerator(Items)
        End Function
    End Class

    ''' <summary>
    ''' End events.
    ''' </summary>
    Public Class BPMNEndEvents
        Inherits Collection(Of BPMNEndEvent)

        Public Shadows Function GetEnumerator() As IBPMNEndEventEnumerator
            Return New BPMNEnumerator(Items)
        End Function
    End Class

    ''' <summary>
    ''' Data objects.
    ''' </summary>
    Public Class BPMNDataobjects
        Inherits Collection(Of BPMNDataobject)

        Public Shadows Function GetEnumerator() As IBPMNDataobjectEnumerator
            Return New BPMNEnumerator(Items)
        End Function
    End Class

    ''' <summary>
    ''' The lanes of a pool, top to bottom.
    ''' </summary>
    Public Class BPMNLanes
        Inherits Collection(Of BPMNLane)

        ''' <summary>
        ''' The first lane, or Nothing when the pool has none.
        ''' </summary>
        Public ReadOnly Property first As BPMNLane
            Get
                Return Me.FirstOrDefault
            End Get
        End Property

        Public Shadows Function GetEnumerator() As IBPMNLaneEnumerator
            Return New BPMNEnumerator(Items)
        End Function
    End Class

    ''' <summary>
    ''' The pools of a diagram.
    ''' </summary>
    Public Class BPMNPools
        Inherits Collection(Of BPMNPool)

        Public ReadOnly Property first As BPMNPool
            Get
                Return Me.FirstOrDefault
            End Get
        End Property
    End Class
End Namespace
