' Imports the process decomposition worksheet into the universe as a chain of three value sets:
' process groups, processes under them, and tasks, gateways and subprocesses under each process.
' Event handlers on each level receive what every row finds, adds or updates. After the base class
' parses the sheet, any graphical object still at the origin is laid out in columns, recursing
' into subprocesses. FunctionalGroup reads a functional group code on each row and attaches it to
' the roles of the task or gateway that the task/subprocess value set last processed successfully,
' also registering the name once in that object's diagram.
Option Strict On
Imports System
Imports Excel_Interface.Statistics.Interfaces
Imports BPMN
Imports UniverseCollector
Partial Public Class ImportProcessDecompositionExcelFile
    Inherits ImportExcelFileUsingImportObjectValues

    Protected Overrides ReadOnly Property reportDescription() As String
        Get
            Return "Statistics tracking during the Process Decomposition report import process."
        End Get
    End Property

    Protected Overrides ReadOnly Property reportTitle() As String
        Get
            Return "Process Decomposition Import Statistics"
        End Get
    End Property

    ''' <summary>
    ''' Selects the ProcessDecompositionImport configuration, so the tracker exposes its counters
    ''' through ProcessDecompositionStatistics while OtherImportsStatistics stays Nothing.
    ''' </summary>
    Protected Overrides Function getStatisticsTracking() As IStatisticsTrackStatistics
        Return New Statistics.ImportExcelFile.ImportExcelFileProcessingStatistics(Statistics.ImportExcelFile.ImportExcelFileProcessingStatisticsConfgurationCategories.ProcessDecompositionImport)
    End Function


    ''' <summary>
    ''' Spreadsheet column numbers, counted from 1, that are passed to the value sets;
    ''' TaskSubProcessIP is the starting column given to the task/subprocess value set, which also
    ''' receives the heading range.
    ''' </summary>
    Private Enum ProcessDecompositionColumns As Integer
        ProcessType = 1
        ProcessGroupAbbreviation = 2
        ProcessGroupName = 3
        ProcessGroupDescription = 4
        ProcessIP = 5
        ProcessName = 6
        ProcessDescription = 7
        TaskSubProcessIP = 8
        TaskSubProcessName = 9
        TaskSubProcessDescription = 10
    End Enum

    ''' <summary>
    ''' Builds a new one-element array on each read, naming the only worksheet this import handles.
    ''' </summary>
    Protected Overrides ReadOnly Property SheetsToProcess() As String()
        Get
            Dim targetSheets(0) As String
            targetSheets(0) = "Process Decomposition - All Lev"
            Return targetSheets
        End Get
    End Property

    ''' <summary>
    ''' Builds the value sets parent first: the process value set is given the process group value
    ''' set, and the task/subprocess set is given the process value set, so each level holds a
    ''' reference to the level above it. The array is returned in that same order.
    ''' </summary>
    Protected Overrides Function buildValueSetsForSheet(ByVal universe As UniverseCollector.Universe, ByVal sheetName As String, ByVal columnHeadingRange As Microsoft.Office.Interop.Excel.Range) As IProcessImportValueSet()
        Dim processGroupValueSet As ProcessGroup = ProcessGroup.CreateUpdatableProcessGroupWithDescription(universe, _
                                                                                 ProcessDecompositionColumns.ProcessGroupAbbreviation, _
                                                                                 ProcessDecompositionColumns.ProcessGroupName, _
                                                                                 ProcessDecompositionColumns.ProcessGroupDescription, _
                                                                                 ProcessDecompositionColumns.ProcessType)
        AddHandler processGroupValueSet.ObjectFound, AddressOf OnProcessGroupFound
        AddHandler processGroupValueSet.ObjectAdded, AddressOf OnProcessGroupModified
        AddHandler processGroupValueSet.ObjectUpdated, AddressOf OnProcessGroupModified
        processGroupValueSet.ExitOnInvalidKey = True

        Dim processValueSet As Process = Process.CreateUpdatableProcessWithDescription( _
                                             ProcessDecompositionColumns.ProcessIP, _
                                             ProcessDecompositionColumns.ProcessName, _
                                             ProcessDecompositionColumns.ProcessDescription, _
                                             processGroupValueSet)
        ' Only the process level subscribes to not-found and name-mismatch events here.
        AddHandler processValueSet.ObjectNotFound, AddressOf OnProcessNotFound
        AddHandler processValueSet.ObjectFound, AddressOf OnProcessFound
        AddHandler processValueSet.ObjectAdded, AddressOf OnProcessModified
        AddHandler processValueSet.ObjectUpdated, AddressOf OnProcessModified
        AddHandler processValueSet.ObjectNameMismatch, AddressOf OnProcessNameMisMatch

        Dim taskSubProcess As New TaskSubProcesses(processValueSet, _
                            CInt(ProcessDecompositionColumns.TaskSubProcessIP), _
                            columnHeadingRange, True, True, True, False)
        ' The handler is attached before BuildCollection so that any item that call creates gets
        ' its per-type delegates from TaskSubProcessAdded.
        AddHandler taskSubProcess.ValueSetItemCreated, AddressOf TaskSubProcessAdded
        taskSubProcess.BuildCollection()

        Dim returnValue(2) As IProcessImportValueSet
        returnValue(0) = processGroupValueSet
        returnValue(1) = processValueSet
        returnValue(2) = taskSubProcess
        Return returnValue
    End Function

    ''' <summary>
    ''' The argument must be a TaskSubProcessItem or CType throws InvalidCastException. Each item
    ''' gets one handler list per object kind: tasks get add, update, found and change-to-subprocess
    ''' delegates, gateways get add, update and found, and subprocesses only add and update, with no
    ''' found delegate.
    ''' </summary>
    Protected Sub TaskSubProcessAdded(ByVal item As Object)
        Dim createdItem As TaskSubProcessItem = CType(item, TaskSubProcessItem)

        Dim taskEvents As New TaskSubProcessItem.TaskSubProcessEventHandlerByType("Task")
        taskEvents.AddDelegate = AddressOf OnTaskModified
        taskEvents.UpdateDelegate = AddressOf OnTaskModified
        taskEvents.FoundDelegate = AddressOf OnTaskFound
        taskEvents.TaskChangeToSubProcessDelegate = AddressOf OnTaskChangedToSubProcess
        createdItem.TaskEventsList = taskEvents

        Dim gatewayEvents As New TaskSubProcessItem.TaskSubProcessEventHandlerByType("Gateway")
        gatewayEvents.AddDelegate = AddressOf OnGatewayModified
        gatewayEvents.UpdateDelegate = AddressOf OnGatewayModified
        gatewayEvents.FoundDelegate = AddressOf OnGatewayFound
        createdItem.GatewayEventsList = gatewayEvents

        Dim subProcessEvents As New TaskSubProcessItem.TaskSubProcessEventHandlerByType("Subprocess")
        subProcessEvents.AddDelegate = AddressOf OnSubProcessModified
        subProcessEvents.UpdateDelegate = AddressOf OnSubProcessModified
        createdItem.SubProcessEventsList = subProcessEvents
    End Sub



    ''' <summary>
    ''' The base class parses every row first, so all diagrams exist before layout; then each
    ''' diagram in the universe is laid out and its currentSubProcess is set to Nothing.
    ''' </summary>
    Protected Overrides Sub parseWorkSheet(ByVal worksheet As Microsoft.Office.Interop.Excel.Worksheet, ByVal functionsToUse As UniverseCollector.functionsClass)
        MyBase.parseWorkSheet(worksheet, functionsToUse)

        For Each diagram As BPMN.BPMNDiagram In Me.Universe.getAllDiagramsInUniverse
            _positionGraphicalObjectsInDiagram(diagram)
            diagram.currentSubProcess = Nothing
        Next

    End Sub

    ''' <summary>
    ''' Places objects whose middlePoint is still (0,0) and whose containing subprocess id equals
    ''' callingSubProcessId, where Nothing means the top level; VB string equality treats two
    ''' Nothing ids as equal. Objects stack down a column from (60,40), each one task height plus 20
    ''' below the last; once Y passes 600 the next column starts at Y 40, one task width plus 20 to
    ''' the right. With a task height of 60, Y runs 40, 120, 200 and so on.
    ''' </summary>
    Private Sub _positionGraphicalObjectsInDiagram(ByVal diagram As BPMN.BPMNDiagram, Optional ByVal callingSubProcessId As String = Nothing)
        Dim position As New Point(60, 40)
        Dim bpmnGraphicalObject As BPMN.BPMNGraphicalObject
        Dim graphicalObjects As bpmn.Collections.BPMNGraphicalObjects

        If callingSubProcessId Is Nothing Then
            graphicalObjects = diagram.getAllGraphicalObjectsInDiagram()
        Else
            ' For a nested call the objects come from the subprocess's own collection, looked up
            ' by id; CType throws InvalidCastException if that object is not a BPMNSubProcess.
            Dim bpmnSubProcess As BPMN.BPMNSubProcess = CType(diagram.getGraphicalObject(callingSubProcessId), BPMN.BPMNSubProcess)
            graphicalObjects = bpmnSubProcess.graphicalObjects
        End If

        For Each bpmnGraphicalObject In graphicalObjects

            If bpmnGraphicalObject.middlePoint.Equals(New Point(0, 0)) Then
                Dim containingSubProcessId As String = Nothing
                If Not bpmnGraphicalObject.isContainedInSubProcess Is Nothing Then
                    containingSubProcessId = CType(bpmnGraphicalObject.isContainedInSubProcess, BPMN.BPMNGraphicalObject).id
                End If
                If containingSubProcessId = callingSubProcessId Then
                    bpmnGraphicalObject.middlePoint = position
                    position = New Point(position.X, position.Y + BPMN.BPMNSettings.defaultTaskSize.Height + 20)
                    If position.Y > 600 Then
                        position = New Point(position.X + BPMN.BPMNSettings.defaultTaskSize.Width + 20, 40)
                    End If
                    ' A placed subprocess has its children laid out by a recursive call with its
                    ' own id, starting again at (60,40); the id check keeps a subprocess from
                    ' recursing into itself.
                    If TypeOf (bpmnGraphicalObject) Is BPMN.BPMNSubProcess Then
                        If Not bpmnGraphicalObject.id = callingSubProcessId Then
                            _positionGraphicalObjectsInDiagram(bpmnGraphicalObject.BPMNDiagram, bpmnGraphicalObject.id)
                        End If
                    End If
                End If
            End If
        Next
    End Sub


End Class

''' <summary>
''' Reads a functional group code from one column and attaches it to the task or gateway that the
''' owning TaskSubProcesses last processed successfully; the key is the functionalGroup property of
''' functionalGroupItemClass, found by reflection.
''' </summary>
Friend Class FunctionalGroup
    Inherits ImportDetailKeyValueSetBase

    Private parent_ As TaskSubProcesses
    Public Sub New(ByVal startingIndex As Integer, ByVal parent As TaskSubProcesses)
        MyBase.New(New ImportObjectValueSetKey(startingIndex, GetType(bpmn.additionalInfo.functionalGroupItemClass).GetProperty("functionalGroup")), True, True, True)
        parent_ = parent
    End Sub

    ''' <summary>
    ''' Creates a group only when the row's IPCode is not empty and the parent object has a roles
    ''' collection, that is a task or gateway, and otherwise returns Nothing. The new item goes into
    ''' that object's roles, and a separate item with the same name goes into the diagram's allRoles
    ''' only if none is there yet, so the diagram-wide list holds each name once.
    ''' </summary>
    Protected Overrides Function createNewCachedInstance(ByVal parsedRow As ImportDetailKeyValueSetBase) As Object
        Dim retVal As bpmn.additionalInfo.functionalGroupItemClass = Nothing
        Dim functionalGroups As bpmn.additionalInfo.functionalGroupCollectionClass = _getFunctionalGroupCollectionFromParent()
        If Not parsedRow.IPCode.Value = String.Empty And Not functionalGroups Is Nothing Then
            retVal = New bpmn.additionalInfo.functionalGroupItemClass(String.Empty)
            retVal.functionalGroup = parsedRow.IPCode.Value
            functionalGroups.add(retVal)
            If diagram.allRoles.getFunctionalGroupItem(retVal.functionalGroup, "") Is Nothing Then
                Dim functionalGroupToAdd As bpmn.additionalInfo.functionalGroupItemClass = New bpmn.additionalInfo.functionalGroupItemClass(String.Empty)
                functionalGroupToAdd.functionalGroup = retVal.functionalGroup

                diagram.allRoles.add(functionalGroupToAdd)
            End If
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Makes a parser for the same column with no TaskSubProcesses parent.
    ''' </summary>
    Protected Overrides Function createNewCellValueType() As ImportDetailKeyValueSetBase
        Return New FunctionalGroup(Me.internalKey.ColumnIndex, Nothing)
    End Function

    ''' <summary>
    ''' Looks up an existing group by the row's code in the parent object's roles, returning Nothing
    ''' when the code is empty or the parent has no roles collection.
    ''' </summary>
    Protected Overrides Function getNewInstanceForCache(ByVal parsedRow As ImportDetailKeyValueSetBase) As Object
        Dim retVal As bpmn.additionalInfo.functionalGroupItemClass = Nothing
        Dim functionalGroups As bpmn.additionalInfo.functionalGroupCollectionClass = _getFunctionalGroupCollectionFromParent()
        If Not parsedRow.IPCode.Value = String.Empty And Not functionalGroups Is Nothing Then
            retVal = functionalGroups.getFunctionalGroupItem(parsedRow.IPCode.Value, String.Empty)

        End If
        Return retVal
    End Function

    Protected Overrides Sub parseImportRow(ByVal row As Integer, ByVal range As Microsoft.Office.Interop.Excel.Range)
        MyBase.internalLoadFromImportRow(row, range)
    End Sub

    ''' <summary>
    ''' Returns the roles of the cached task or gateway behind the current parent item; for a
    ''' diagram or any other object retVal is never assigned and Nothing is returned, so both create
    ''' and lookup yield Nothing.
    ''' </summary>
    Private Function _getFunctionalGroupCollectionFromParent() As bpmn.additionalInfo.functionalGroupCollectionClass
        Dim retVal As bpmn.additionalInfo.functionalGroupCollectionClass
        Dim taskSubProcessItem As TaskSubProcessItem = CType(Me.internalParent, TaskSubProcessItem)
        Dim universeHierarchy As Object = taskSubProcessItem.CachedUniverseHierarchyInstance
        Dim bpmnTask As BPMN.BPMNTask = Nothing
        Dim bpmnGateway As BPMN.BPMNGateway = Nothing
        Dim bpmnSubProcess As BPMN.BPMNSubProcess = Nothing
        Dim bpmnDiagram As BPMN.BPMNDiagram = Nothing


        If TypeOf (universeHierarchy) Is BPMN.BPMNTask Then
            bpmnTask = CType(universeHierarchy, BPMN.BPMNTask)
            retVal = bpmnTask.roles
        ElseIf TypeOf (universeHierarchy) Is BPMN.BPMNGateway Then
            bpmnGateway = CType(universeHierarchy, BPMN.BPMNGateway)
            retVal = bpmnGateway.roles
        ElseIf TypeOf (universeHierarchy) Is BPMN.BPMNDiagram Then
            bpmnDiagram = CType(universeHierarchy, BPMN.BPMNDiagram)
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Reaches the diagram through the parent item's cached object, which must be a
    ''' BPMNGraphicalObject or DirectCast throws.
    ''' </summary>
    Public ReadOnly Property diagram() As BPMN.BPMNDiagram
        Get
            Return DirectCast(CType(Me.internalParent, TaskSubProcessItem).CachedUniverseHierarchyInstance, BPMN.BPMNGraphicalObject).BPMNDiagram
        End Get
    End Property

    ''' <summary>
    ''' The parent is always the item the TaskSubProcesses last processed successfully, so each row
    ''' attaches to the current task or gateway; assigning it throws NotSupportedException.
    ''' </summary>
    Protected Overrides Property internalParent() As Object
        Get
            Return parent_.LastSuccessfulItemProcessed
        End Get
        Set(ByVal Value As Object)
            Throw New NotSupportedException("Setting the internal parent is not supported")
        End Set
    End Property

End Class
