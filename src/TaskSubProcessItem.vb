' Matches spreadsheet import rows describing tasks, subprocesses, gateways, events and data
' objects against a BPMN diagram, and creates tasks or gateways when a row has no match.
' getNewInstanceForCache looks up an existing graphical object, by IP code for tasks and
' subprocesses and by name for the other kinds. createNewCachedInstance builds a new task or
' gateway inside the parent subprocess or the diagram's first pool and lane. Both record the
' resolved kind in taskSubProcessType_, which also decides what areImportValuesDifferent compares.
' The diagram is found by walking up the import parents to the nearest one whose cached instance
' is a processWithoutSubProcessClass, stopping at a ProcessGroup.
Imports System.Collections.Specialized
Imports System.Drawing
Imports UniverseCollector

''' <summary>
''' This class is used to represent both a BPMN.BPMNTask and BPMN.BPMNSubProcess object.
''' </summary>
Partial Friend Class TaskSubProcessItem
    Inherits ImportCellKeyValueSetMultipleOccuranceItem
    Implements IImportProcessValueSet

    ''' <summary>
    ''' Separates the levels of a hierarchical IP code; _buildParentIPCode uses it to split the code
    ''' and strip its last level.
    ''' </summary>
    Private Const IPCODESEPERATORCHAR As Char = "-"c
    ''' <summary>
    ''' These five strings are compared against the row's IP code or key value to choose the object
    ''' kind; any other value is treated as a task or subprocess.
    ''' </summary>
    Public Const TASKTYPE As String = "Task"
    Public Const SUBPROCESSTYPE As String = "Subprocess"
    ''' <summary>
    ''' Gateway rows also carry this string as their key value, so _getParentIPCode and
    ''' _getGraphicalObject test for it instead of treating it as a real IP code.
    ''' </summary>
    Public Const GATEWAYTYPE As String = "Gateway"
    Public Const EVENTTYPE As String = "Event"
    Public Const DATAOBJECTTYPE As String = "Data Object"

#Region " Events and Events Handlers associated with this class "
#Region " TaskChangedToSubProcessEvent Event "
    ''' <summary>
    ''' The first argument is the subprocess produced by the conversion; _changeToSubProcess passes
    ''' the item raising the event as the third argument.
    ''' </summary>
    Public Delegate Sub TaskChangedToSubProcessEventHandler(ByVal newSubProcess As BPMN.BPMNSubProcess, ByVal parsedRow As Object, ByVal taskCausingSubProcessChange As Object)
    Public Event TaskChangeToSubProcess As TaskChangedToSubProcessEventHandler
#End Region
#End Region

    ''' <summary>
    ''' Activity found or created for the current row. Only the lookup and creation paths set it,
    ''' and both cache methods clear it before they start.
    ''' </summary>
    Dim activityObject_ As BPMN.BPMNActivityObject

    ''' <summary>
    ''' Returns the base Parent cast to the interface; a Nothing parent stays Nothing.
    ''' </summary>
    Private ReadOnly Property IImportProcessValueSet_Parent() As IImportProcessValueSet Implements IImportProcessValueSet.Parent
        Get
            Return CType(MyBase.Parent, IImportProcessValueSet)
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the parent is some other import item, such as a process row, so callers
    ''' get an enclosing task or subprocess row or nothing.
    ''' </summary>
    Public Overloads ReadOnly Property Parent() As TaskSubProcessItem
        Get
            Parent = Nothing

            If TypeOf MyBase.Parent Is TaskSubProcessItem Then Parent = CType(MyBase.Parent, TaskSubProcessItem)
        End Get
    End Property

    ''' <summary>
    ''' Forwards to the base implementation so that the interface member maps to it.
    ''' </summary>
    Public Overloads ReadOnly Property CachedUniverseHierarchyInstance() As Object Implements IImportProcessValueSet.CachedUniverseHierarchyInstance
        Get
            Return MyBase.CachedUniverseHierarchyInstance()
        End Get
    End Property

    ''' <summary>
    ''' Stays Unknown until a cache lookup or creation finds a kind, the private constructor copies
    ''' one, or _changeToSubProcess sets SubProcess.
    ''' </summary>
    Private taskSubProcessType_ As TaskSubProcessTypes = TaskSubProcessTypes.Unknown
    Public ReadOnly Property TaskSubProcessType() As TaskSubProcessTypes
        Get
            Return taskSubProcessType_
        End Get
    End Property

    ''' <summary>
    ''' Position given as middlePoint to the next task or gateway this item creates.
    ''' </summary>
    Private currentPoint_ As Point

    Public Property CurrentPoint() As Point
        Get
            Return currentPoint_
        End Get
        Set(ByVal Value As Point)
            currentPoint_ = Value
        End Set
    End Property

    ''' <summary>
    ''' Unknown is -1, so none of the real kinds matches the default value; the cache methods attach
    ''' events only when the kind is not Unknown.
    ''' </summary>
    Public Enum TaskSubProcessTypes
        Unknown = -1
        Task = 0
        SubProcess = 1
        Gateway = 2
        EventType = 3
        DataObject = 4
    End Enum

    ''' <summary>
    ''' Holds one complete set of event handlers for one object kind, so the whole set can be
    ''' attached or detached at once.
    ''' </summary>
    Public Structure TaskSubProcessEventHandlerByType
        Private type_ As String
        Public AddDelegate As IProcessImportValueSet.ObjectModifiedEventHandler
        Public UpdateDelegate As IProcessImportValueSet.ObjectModifiedEventHandler
        Public DeleteDelegate As IProcessImportValueSet.ObjectModifiedEventHandler
        Public NotFoundDelegate As IProcessImportValueSet.ObjectNotFoundEventHandler
        Public FoundDelegate As IProcessImportValueSet.ObjectFoundEventHandler
        Public NameMisMatchDelegate As IProcessImportValueSet.ObjectNameMismatchEventHandler
        Public TaskChangeToSubProcessDelegate As TaskChangedToSubProcessEventHandler
        ''' <summary>
        ''' False on a default-constructed value; both constructors set it, and
        ''' _clearCurrentEventsList relies on it.
        ''' </summary>
        Public IsInitialized As Boolean

        Public ReadOnly Property TaskSubProcessType() As String
            Get
                Return type_
            End Get
        End Property

        Public Sub New(ByVal taskSubProcessType As String)
            ' Checked only in debug builds; a release build stores any string.
            Debug.Assert(taskSubProcessType = TASKTYPE Or taskSubProcessType = SUBPROCESSTYPE Or taskSubProcessType = GATEWAYTYPE Or _
                            taskSubProcessType = EVENTTYPE Or taskSubProcessType = DATAOBJECTTYPE, _
                         "TaskSubProcessType parameter but be one of the five constants on this class. They are TASKTYPE, SUBPROCESSTYPE, GATEWAYTYPE, EVENTTYPE, and DATAOBJECTTYPE.")
            type_ = taskSubProcessType
            Me.IsInitialized = True
        End Sub
        ''' <summary>
        ''' Copies every delegate and the kind from another set. The result is marked initialized
        ''' even when the source was default-constructed.
        ''' </summary>
        Public Sub New(ByVal copyValues As TaskSubProcessEventHandlerByType)
            Me.type_ = copyValues.type_
            Me.AddDelegate = copyValues.AddDelegate
            Me.UpdateDelegate = copyValues.UpdateDelegate
            Me.DeleteDelegate = copyValues.DeleteDelegate
            Me.NotFoundDelegate = copyValues.NotFoundDelegate
            Me.FoundDelegate = copyValues.FoundDelegate
            Me.NameMisMatchDelegate = copyValues.NameMisMatchDelegate
            Me.TaskChangeToSubProcessDelegate = copyValues.TaskChangeToSubProcessDelegate
            Me.IsInitialized = True
        End Sub
    End Structure

    ''' <summary>
    ''' Handlers for rows that resolve to a task. The sibling properties below hold the sets for the
    ''' other kinds.
    ''' </summary>
    Public Property TaskEventsList() As TaskSubProcessEventHandlerByType
        Get
            Return taskEventsList_
        End Get
        Set(ByVal Value As TaskSubProcessEventHandlerByType)
            taskEventsList_ = Value
        End Set
    End Property
    ''' <summary>
    ''' Starts as the default structure, with IsInitialized False, until a caller assigns a list
    ''' built with a constructor.
    ''' </summary>
    Private taskEventsList_ As TaskSubProcessEventHandlerByType = New TaskSubProcessEventHandlerByType

    Public Property SubProcessEventsList() As TaskSubProcessEventHandlerByType
        Get
            Return subProcessEventsList_
        End Get
        Set(ByVal Value As TaskSubProcessEventHandlerByType)
            subProcessEventsList_ = Value
        End Set
    End Property
    Private subProcessEventsList_ As TaskSubProcessEventHandlerByType = New TaskSubProcessEventHandlerByType

    Public Property GatewayEventsList() As TaskSubProcessEventHandlerByType
        Get
            Return gatewayEventsList_
        End Get
        Set(ByVal Value As TaskSubProcessEventHandlerByType)
            gatewayEventsList_ = Value
        End Set
    End Property
    Private gatewayEventsList_ As TaskSubProcessEventHandlerByType = New TaskSubProcessEventHandlerByType

    Public Property EventEventsList() As TaskSubProcessEventHandlerByType
        Get
            Return eventEventsList_
        End Get
        Set(ByVal Value As TaskSubProcessEventHandlerByType)
            eventEventsList_ = Value
        End Set
    End Property
    Private eventEventsList_ As TaskSubProcessEventHandlerByType = New TaskSubProcessEventHandlerByType

    Public Property DataObjectEventsList() As TaskSubProcessEventHandlerByType
        Get
            Return dataObjectEventsList_
        End Get
        Set(ByVal Value As TaskSubProcessEventHandlerByType)
            dataObjectEventsList_ = Value
        End Set
    End Property
    Private dataObjectEventsList_ As TaskSubProcessEventHandlerByType = New TaskSubProcessEventHandlerByType

    ''' <summary>
    ''' The handler set attached to this item's events at the moment. _clearCurrentEventsList
    ''' detaches it and _setupCurrentEventsList attaches it.
    ''' </summary>
    Private currentEventList_ As TaskSubProcessEventHandlerByType = New TaskSubProcessEventHandlerByType

#Region " New ImportCellKeyValueSetItem instance "
    ''' <summary>
    ''' Makes a copy with the same key, name, description and kind through the private constructor.
    ''' The copy gets no parent and cannot update, add or delete.
    ''' </summary>
    Protected Overrides Function createNewCellValueType() As ImportCellKeyValueSetBase
        Return New TaskSubProcessItem(internalKey, internalName, Description, taskSubProcessType_)
    End Function
#End Region
#Region " Get cache or create instance "
    'I'm going to use a hashtable to pull the diagram instance to make the process of adding
    'subprocess and tasks, gateways, etc., much faster (speed up the uploads).
    Protected Overrides Function getNewInstanceForCache(ByVal parsedRow As ImportCellKeyValueSetBase) As Object
        'Clear the activity object that was returned by the getInstance method (in the parent class, see Debug.Assert in 
        'the _getNewCreatedInstanceFromCache method in the cellKeyValueCollection class
        activityObject_ = Nothing

        ' The enclosing process diagram. If no ancestor provides one, nothing is looked up and the
        ' method returns Nothing.
        Dim processWithoutSubProcess As processWithoutSubProcessClass = _findInTaskSubProcessParentList(CType(internalParent, IProcessImportValueSet))
        Dim tempGraphicalObject As BPMN.BPMNGraphicalObject
        If Not processWithoutSubProcess Is Nothing Then
            Dim tempParsedRow As TaskSubProcessItem = CType(parsedRow, TaskSubProcessItem)

            ' Gateways, events and data objects are chosen by fixed strings in the IP code column.
            ' Any other value is treated as a task or subprocess IP code and looked up by that
            ' code.
            Select Case parsedRow.IPCode.Value
                Case GATEWAYTYPE
                    taskSubProcessType_ = TaskSubProcessTypes.Gateway
                    tempGraphicalObject = _getGatewayGraphicalObject(tempParsedRow, processWithoutSubProcess)

                Case EVENTTYPE
                    taskSubProcessType_ = TaskSubProcessTypes.EventType
                    tempGraphicalObject = _getEventGraphicalObject(tempParsedRow, processWithoutSubProcess)

                Case DATAOBJECTTYPE
                    taskSubProcessType_ = TaskSubProcessTypes.DataObject
                    tempGraphicalObject = _getDataObjectGraphicalObject(tempParsedRow, processWithoutSubProcess)

                Case Else
                    ' The kind is set from the runtime type of the object found, so a row whose
                    ' task was turned into a subprocess resolves to SubProcess. If nothing is
                    ' found, taskSubProcessType_ keeps whatever value it already had.
                    tempGraphicalObject = _getTaskGraphicalObject(tempParsedRow, processWithoutSubProcess)
                    If Not tempGraphicalObject Is Nothing Then
                        If tempGraphicalObject.GetType Is GetType(BPMN.BPMNTask) Then
                            taskSubProcessType_ = TaskSubProcessTypes.Task
                        ElseIf tempGraphicalObject.GetType Is GetType(BPMN.BPMNSubProcess) Then
                            taskSubProcessType_ = TaskSubProcessTypes.SubProcess
                        End If
                    End If
            End Select

            ' Events are set up only when an object was found and its kind is known; a row with no
            ' match gets no handlers here.
            If Not tempGraphicalObject Is Nothing And taskSubProcessType_ <> TaskSubProcessTypes.Unknown Then
                _setupEvents()
            End If
        End If

        Return tempGraphicalObject
    End Function

    ''' <summary>
    ''' Unlike the lookup, this branches on the row's KeyValueObject value. Only gateways and tasks
    ''' can be created.
    ''' </summary>
    Protected Overrides Function createNewCachedInstance(ByVal row As Integer, ByVal parsedRow As ImportCellKeyValueSetBase) As Object
        'Clear the activity object that was returned by the getInstance method (in the parent class, see Debug.Assert in
        'the _getNewCreatedInstanceFromCache method in the cellKeyValueCollection class
        activityObject_ = Nothing

        Dim graphicalObject As Object
        Select Case parsedRow.KeyValueObject.Value
            Case GATEWAYTYPE
                graphicalObject = _createNewBPMNGateway(CType(parsedRow, TaskSubProcessItem))
                taskSubProcessType_ = TaskSubProcessTypes.Gateway

            Case EVENTTYPE, DATAOBJECTTYPE
                ' Events and data objects cannot be created, so a row naming one that is not
                ' already in the diagram stops the import with this exception.
                Throw New NotSupportedException("This application does not allow creating Events and DataObjects.")

            Case Else
                ' Always recorded as Task, even if creating it turned its parent task into a
                ' subprocess. In that case the parent item is the one that switches to SubProcess.
                graphicalObject = _createNewBPMNTaskInstance(row, CType(parsedRow, TaskSubProcessItem))
                taskSubProcessType_ = TaskSubProcessTypes.Task
        End Select

        If Not graphicalObject Is Nothing And taskSubProcessType_ <> TaskSubProcessTypes.Unknown Then
            _setupEvents()
        End If

        Return graphicalObject
    End Function
#End Region

#Region " areImportValuesDifferent "
    ''' <summary>
    ''' Result is True if any compared value differs. For example, a task whose name changed but
    ''' whose IP code and description match returns True through bDifferent.
    ''' </summary>
    Protected Overrides Function areImportValuesDifferent(ByVal parsedRow As ImportCellKeyValueSetBase, ByVal cachedInstanceObject As Object) As Boolean
        Dim bDifferent As Boolean = False
        Dim ipCodeIsDifferent As Boolean = False

        Dim tempGraphicalObject As BPMN.BPMNGraphicalObject = CType(cachedInstanceObject, BPMN.BPMNGraphicalObject)

        ' Only tasks and subprocesses compare IPCode. For gateways, events and data objects only
        ' the name and description are compared.
        If taskSubProcessType_ = TaskSubProcessTypes.Task Or taskSubProcessType_ = TaskSubProcessTypes.SubProcess Then ipCodeIsDifferent = internalKey.IsValueDifferent(CType(cachedInstanceObject, BPMN.BPMNActivityObject))

        ' bDifferent is still False here, so the name is always compared when present. The
        ' description is compared only if the name matched.
        If Not bDifferent And Not internalName Is Nothing Then bDifferent = internalName.IsValueDifferent(tempGraphicalObject)

        If Not bDifferent And Not Description Is Nothing Then bDifferent = Description.IsValueDifferent(tempGraphicalObject)

        Return ipCodeIsDifferent Or bDifferent
    End Function
#End Region

    ''' <summary>
    ''' Undoes _setupCurrentEventsList for the same currentEventList_. It has to run before
    ''' currentEventList_ is replaced, or the old handlers stay attached.
    ''' </summary>
    Private Sub _clearCurrentEventsList()
        ' A default-constructed structure has IsInitialized False and no delegates. Nothing is
        ' removed until the list has been built with one of the constructors.
        If currentEventList_.IsInitialized Then
            RemoveHandler ObjectAdded, currentEventList_.AddDelegate
            RemoveHandler ObjectDeleted, currentEventList_.DeleteDelegate
            RemoveHandler ObjectFound, currentEventList_.FoundDelegate
            RemoveHandler ObjectNameMismatch, currentEventList_.NameMisMatchDelegate
            RemoveHandler ObjectNotFound, currentEventList_.NotFoundDelegate
            RemoveHandler ObjectUpdated, currentEventList_.UpdateDelegate
            RemoveHandler TaskChangeToSubProcess, currentEventList_.TaskChangeToSubProcessDelegate
        End If
    End Sub

    ''' <summary>
    ''' Attaches every delegate of currentEventList_ without checking IsInitialized. Pair it with
    ''' _clearCurrentEventsList so that handlers are not attached twice.
    ''' </summary>
    Private Sub _setupCurrentEventsList()
        AddHandler ObjectAdded, currentEventList_.AddDelegate
        AddHandler ObjectDeleted, currentEventList_.DeleteDelegate
        AddHandler ObjectFound, currentEventList_.FoundDelegate
        AddHandler ObjectNameMismatch, currentEventList_.NameMisMatchDelegate
        AddHandler ObjectNotFound, currentEventList_.NotFoundDelegate
        AddHandler ObjectUpdated, currentEventList_.UpdateDelegate
        AddHandler TaskChangeToSubProcess, currentEventList_.TaskChangeToSubProcessDelegate
    End Sub

#Region " getGraphicalObjects "
    ''' <summary>
    ''' Looks the row's IP code up among every task and subprocess in the diagram. It stores the
    ''' match in activityObject_ and returns the diagram's graphical object with the same id.
    ''' </summary>
    Private Function _getTaskGraphicalObject(ByVal parsedRow As TaskSubProcessItem, ByVal processWithoutSubProcess As processWithoutSubProcessClass) As BPMN.BPMNGraphicalObject
        _getTaskGraphicalObject = Nothing

        Dim totalActivityObjects As BPMN.Collections.BPMNActivityObjects = processWithoutSubProcess.diagram.getAllTasksAndSubprocessesInDiagram
        ' A row with an empty or missing IP code is never looked up and yields Nothing.
        If Not parsedRow.internalKey.Value Is Nothing And Not parsedRow.internalKey.Value = String.Empty Then
            activityObject_ = totalActivityObjects.getFromIPCode(parsedRow.internalKey.Value)
            If Not activityObject_ Is Nothing Then
                _getTaskGraphicalObject = activityObject_.BPMNDiagram.getGraphicalObject(activityObject_.id)
            End If
        End If
    End Function

    ''' <summary>
    ''' Gateways have no IP code, so they are matched by the row's name. A missing gateway
    ''' collection or a missing name returns Nothing.
    ''' </summary>
    Private Function _getGatewayGraphicalObject(ByVal parsedRow As TaskSubProcessItem, ByVal processWithoutSubProcess As processWithoutSubProcessClass) As BPMN.BPMNGraphicalObject
        _getGatewayGraphicalObject = Nothing

        Dim gateWays As BPMN.Collections.BPMNGateways = processWithoutSubProcess.diagram.getAllGatewaysInDiagram
        If Not gateWays Is Nothing Then
            Dim tempGateway As BPMN.BPMNGateway = gateWays.getFromName(CType(parsedRow.internalName.Value, String))
            If Not tempGateway Is Nothing Then
                _getGatewayGraphicalObject = tempGateway.BPMNDiagram.getGraphicalObject(tempGateway.id)
            End If
        End If
    End Function

    ''' <summary>
    ''' Matches the row name against start, end and intermediate events together. The combined list
    ''' is rebuilt on every call, so each lookup reads all events in the diagram.
    ''' </summary>
    Private Function _getEventGraphicalObject(ByVal parsedRow As TaskSubProcessItem, ByVal processWithoutSubProcess As processWithoutSubProcessClass) As BPMN.BPMNGraphicalObject
        _getEventGraphicalObject = Nothing

        If Not parsedRow Is Nothing Then
            Dim eventName As String = CType(parsedRow.internalName.Value, String)
            ' HybridDictionary created without the case-insensitive flag compares keys by exact
            ' case, so a row name must match the event name's capitalisation.
            Dim combinedEventsList As HybridDictionary = _getCombinedEventsList(processWithoutSubProcess)
            If combinedEventsList.Contains(eventName) Then
                Dim graphicalObjectEntryValue As CombinedGraphicalObjectDictionaryEntryValue = CType(combinedEventsList(eventName), CombinedGraphicalObjectDictionaryEntryValue)
                ' An entry whose id or diagram is missing is not resolved and gives Nothing.
                If graphicalObjectEntryValue.IsValidToRetrieveGraphicalObject Then
                    _getEventGraphicalObject = graphicalObjectEntryValue.GraphicalObject
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Matches the data object by name, with the same exact-case rule as events.
    ''' </summary>
    Private Function _getDataObjectGraphicalObject(ByVal parsedRow As TaskSubProcessItem, ByVal processWithoutSubProcess As processWithoutSubProcessClass) As BPMN.BPMNGraphicalObject
        _getDataObjectGraphicalObject = Nothing

        If Not parsedRow Is Nothing Then
            Dim dataObjectName As String = CType(parsedRow.internalName.Value, String)
            Dim combinedDataObjectsList As HybridDictionary = _getCombinedDataObjectsList(processWithoutSubProcess)
            If combinedDataObjectsList.Contains(dataObjectName) Then
                Dim graphicalObjectEntryValue As CombinedGraphicalObjectDictionaryEntryValue = CType(combinedDataObjectsList(dataObjectName), CombinedGraphicalObjectDictionaryEntryValue)
                If graphicalObjectEntryValue.IsValidToRetrieveGraphicalObject Then
                    _getDataObjectGraphicalObject = graphicalObjectEntryValue.GraphicalObject
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds a single name-keyed list from three event kinds. Because names must be unique across
    ''' all three, a start event and an end event with the same name cause a DuplicateNameException.
    ''' </summary>
    Private Function _getCombinedEventsList(ByVal processWithoutSubprocess As processWithoutSubProcessClass) As HybridDictionary
        Dim combinedEventList As HybridDictionary = New HybridDictionary
        Dim diagram As BPMN.BPMNDiagram = processWithoutSubprocess.diagram

        _addStartEventsToList(combinedEventList, diagram)
        _addEndEventsToList(combinedEventList, diagram)
        _addIntermediateEventsToList(combinedEventList, diagram)

        Return combinedEventList
    End Function

    ''' <summary>
    ''' Adds every start event that has an id, name and diagram. Null enumerators or null instances
    ''' are skipped, not treated as errors.
    ''' </summary>
    Private Sub _addStartEventsToList(ByVal combinedList As HybridDictionary, ByVal diagram As BPMN.BPMNDiagram)
        Debug.Assert(Not combinedList Is Nothing, "Parameter combinedList must be instantiated prior to calling this method.")
        Debug.Assert(Not diagram Is Nothing, "Parameter diagram must be instantiated prior to calling this method.")

        Dim startEvents As BPMN.Collections.BPMNStartEvents = diagram.getAllStartEventsInDiagram
        If Not startEvents Is Nothing Then
            Dim startEvent As BPMN.Collections.IBPMNStartEventEnumerator = startEvents.GetEnumerator
            If Not startEvent Is Nothing Then
                Dim startEventInstance As BPMN.BPMNStartEvent
                Do While startEvent.MoveNext
                    startEventInstance = CType(startEvent.Current, BPMN.BPMNStartEvent)
                    If Not startEventInstance Is Nothing Then
                        _addCombinedGraphicalDictionaryEntryValueToCombinedList(combinedList, _
                                                                      New CombinedGraphicalObjectDictionaryEntryValue(startEventInstance))
                    End If
                Loop
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same as _addStartEventsToList, for end events.
    ''' </summary>
    Private Sub _addEndEventsToList(ByVal combinedList As HybridDictionary, ByVal diagram As BPMN.BPMNDiagram)
        Debug.Assert(Not combinedList Is Nothing, "Parameter combinedList must be instantiated prior to calling this method.")
        Debug.Assert(Not diagram Is Nothing, "Parameter diagram must be instantiated prior to calling this method.")

        Dim endEvents As BPMN.Collections.BPMNEndEvents = diagram.getAllEndEventsInDiagram
        If Not endEvents Is Nothing Then
            Dim endEvent As BPMN.Collections.IBPMNEndEventEnumerator = endEvents.GetEnumerator
            If Not endEvent Is Nothing Then
                Dim endEventInstance As BPMN.BPMNEndEvent
                Do While endEvent.MoveNext
                    endEventInstance = CType(endEvent.Current, BPMN.BPMNEndEvent)
                    If Not endEventInstance Is Nothing Then
                        _addCombinedGraphicalDictionaryEntryValueToCombinedList(combinedList, _
                                                                      New CombinedGraphicalObjectDictionaryEntryValue(endEventInstance))
                    End If
                Loop
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same as _addStartEventsToList, for intermediate events.
    ''' </summary>
    Private Sub _addIntermediateEventsToList(ByVal combinedList As HybridDictionary, ByVal diagram As BPMN.BPMNDiagram)
        Debug.Assert(Not combinedList Is Nothing, "Parameter combinedList must be instantiated prior to calling this method.")
        Debug.Assert(Not diagram Is Nothing, "Parameter diagram must be instantiated prior to calling this method.")

        Dim IntEvents As BPMN.Collections.BPMNIntermediateEvents = diagram.getAllIntermediateEventsInDiagram
        If Not IntEvents Is Nothing Then
            Dim IntEvent As BPMN.Collections.IBPMNIntermediateEventEnumerator = IntEvents.GetEnumerator
            If Not IntEvent Is Nothing Then
                Dim IntEventInstance As BPMN.BPMNIntermediateEvent
                Do While IntEvent.MoveNext
                    IntEventInstance = CType(IntEvent.Current, BPMN.BPMNIntermediateEvent)
                    If Not IntEventInstance Is Nothing Then
                        _addCombinedGraphicalDictionaryEntryValueToCombinedList(combinedList, _
                                                                      New CombinedGraphicalObjectDictionaryEntryValue(IntEventInstance))
                    End If
                Loop
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the name-keyed list of the diagram's data objects. Duplicate names throw, as they do
    ''' for events.
    ''' </summary>
    Private Function _getCombinedDataObjectsList(ByVal processWithoutSubprocess As processWithoutSubProcessClass) As HybridDictionary
        Dim combinedDataObjectsList As HybridDictionary = New HybridDictionary
        Dim diagram As BPMN.BPMNDiagram = processWithoutSubprocess.diagram
        Debug.Assert(Not diagram Is Nothing, "Parameter diagram must be instantiated prior to calling this method.")

        Dim dataObjects As BPMN.Collections.BPMNDataobjects = diagram.getAllDataobjectsInDiagram
        If Not dataObjects Is Nothing Then
            Dim dataObject As BPMN.Collections.IBPMNDataobjectEnumerator = dataObjects.GetEnumerator
            If Not dataObject Is Nothing Then
                Dim dataObjectInstance As BPMN.BPMNDataobject
                Do While dataObject.MoveNext
                    dataObjectInstance = CType(dataObject.Current, BPMN.BPMNDataobject)
                    If Not dataObjectInstance Is Nothing Then
                        _addCombinedGraphicalDictionaryEntryValueToCombinedList(combinedDataObjectsList, _
                                                                      New CombinedGraphicalObjectDictionaryEntryValue(dataObjectInstance))
                    End If
                Loop
            End If
        End If

        Return combinedDataObjectsList
    End Function

    ''' <summary>
    ''' Entries without a name or id are left out without notice. A second entry with a name already
    ''' in the list throws and stops the whole lookup.
    ''' </summary>
    Private Sub _addCombinedGraphicalDictionaryEntryValueToCombinedList(ByVal combinedList As HybridDictionary, _
                                                                        ByVal value As CombinedGraphicalObjectDictionaryEntryValue)
        If Not value Is Nothing Then
            If value.IsValidToInsertIntoList Then
                If Not combinedList.Contains(value.Name) Then
                    combinedList.Add(value.Name, value)
                Else
                    ' The details include the id and the name and description of the graphical
                    ' object whose name repeats.
                    Throw New DuplicateNameException(String.Format("Name ""{0}"" is not unique or not in the list of values." & vbLf & _
                                                                   "Details:" & vbLf & "Id: {1}" & vbLf & "Graphical Object Name: {2}" & vbLf & "Graphical Object Description: {3}" & vbLf, _
                                                                   value.Name, value.Id, value.GraphicalObject.name, value.GraphicalObject.description))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Records an event's or data object's id, name and diagram, so the list can be keyed by name
    ''' while the graphical object is resolved through the diagram by id when it is read.
    ''' </summary>
    Private Class CombinedGraphicalObjectDictionaryEntryValue
        Private id_ As String = Nothing
        Private name_ As String = Nothing
        Private diagram_ As BPMN.BPMNDiagram = Nothing

        Public ReadOnly Property Id() As String
            Get
                Return id_
            End Get
        End Property
        Public ReadOnly Property Name() As String
            Get
                Return name_
            End Get
        End Property
        ''' <summary>
        ''' Resolved each time it is read, by asking the diagram for the object with this id.
        ''' </summary>
        Public ReadOnly Property GraphicalObject() As BPMN.BPMNGraphicalObject
            Get
                Debug.Assert((Not diagram_ Is Nothing And Not id_ Is Nothing And Not id_ = String.Empty), "diagram_ and id_ must be instantiated and populated appropriately.")
                Return diagram_.getGraphicalObject(id_)
            End Get
        End Property
        ''' <summary>
        ''' Insertion also needs a non-empty name, because the name is the dictionary key.
        ''' </summary>
        Public ReadOnly Property IsValidToInsertIntoList() As Boolean
            Get
                Dim bValid As Boolean = False
                If Not diagram_ Is Nothing And Not id_ Is Nothing And id_ <> String.Empty And _
                   Not name_ Is Nothing And name_ <> String.Empty Then
                    bValid = True
                End If

                Return bValid
            End Get
        End Property
        ''' <summary>
        ''' Retrieval needs only the diagram and id, not the name.
        ''' </summary>
        Public ReadOnly Property IsValidToRetrieveGraphicalObject() As Boolean
            Get
                Dim bValid As Boolean = False
                If Not diagram_ Is Nothing And Not id_ Is Nothing And id_ <> String.Empty Then
                    bValid = True
                End If

                Return bValid
            End Get
        End Property

        Public Sub New(ByVal eventInstance As BPMN.BPMNStartEvent)
            id_ = eventInstance.id
            name_ = eventInstance.name
            diagram_ = eventInstance.BPMNDiagram
        End Sub
        Public Sub New(ByVal eventInstance As BPMN.BPMNEndEvent)
            id_ = eventInstance.id
            name_ = eventInstance.name
            diagram_ = eventInstance.BPMNDiagram
        End Sub
        Public Sub New(ByVal eventInstance As BPMN.BPMNIntermediateEvent)
            id_ = eventInstance.id
            name_ = eventInstance.name
            diagram_ = eventInstance.BPMNDiagram
        End Sub
        Public Sub New(ByVal dataObject As BPMN.BPMNDataobject)
            id_ = dataObject.id
            name_ = dataObject.name
            diagram_ = dataObject.BPMNDiagram
        End Sub
    End Class
#End Region

#Region " Create new BPMN Objects "
    ''' <summary>
    ''' Places a new task inside the parent subprocess when the parent IP code names one. If the
    ''' parent is a plain task, that task is first converted to a subprocess. With no parent it goes
    ''' into the process of the diagram's first pool and first lane.
    ''' </summary>
    Private Function _createNewBPMNTaskInstance(ByVal row As Integer, ByVal parsedRow As TaskSubProcessItem) As BPMN.BPMNTask
        Dim newTask As New BPMN.BPMNTask
        Dim diag As BPMN.BPMNDiagram = Nothing
        Dim currentLane As BPMN.BPMNLane
        Dim currentTask As BPMN.BPMNTask = Nothing
        Dim currentPool As BPMN.BPMNPool = Nothing
        Dim currentProcess As BPMN.BPMNProcess = Nothing
        Dim currentSubProcess As BPMN.BPMNSubProcess = _getParentSubProcess(parsedRow)

        If currentSubProcess Is Nothing Then
            'Check if a task parent exists.  If it does, convert that task to a subprocess
            currentTask = _getParentTask(parsedRow)
            If Not currentTask Is Nothing Then
                ' Converting here lets a task row with a child row become a subprocess.
                ' _changeToSubProcess then moves the parent import item to the subprocess and
                ' raises its events.
                currentSubProcess = currentTask.convertToSubnet()
                CType(internalParent, TaskSubProcessItem)._changeToSubProcess(row, currentSubProcess, parsedRow, Me)
            End If
        End If

        If Not currentSubProcess Is Nothing Then
            'This task is situated on a subprocess
            currentProcess = Nothing
            'Get the task's diagram and current pool and lane
            diag = currentSubProcess.BPMNDiagram
            ' The diagram's current subprocess is set or cleared before the task is added, so it
            ' matches the container the task is placed in.
            diag.currentSubProcess = currentSubProcess
            currentPool = currentSubProcess.isContainedInPool
            currentLane = currentSubProcess.isContainedInLaneOfPool
        Else
            'This task is situated in a process
            'Get the task's diagram and process
            Dim p As processWithoutSubProcessClass = _findInTaskSubProcessParentList(CType(internalParent, IProcessImportValueSet))
            diag = p.diagram
            diag.currentSubProcess = Nothing
            ' Requires the diagram to have at least one pool with a process and a lane; the first
            ' of each is used without a check.
            currentProcess = diag.poolCollection.first.process
            'Get the task's default pool and lane
            currentPool = diag.poolCollection.first
            currentLane = currentPool.laneCollection.first
        End If

        'Set values to newTask
        newTask.IPCode = Me.IPCode.Value
        newTask.name = CType(internalName.Value, String)
        newTask.description = CType(Description.Value, String)
        newTask.middlePoint = currentPoint_
        newTask.isContainedInPool = currentPool
        newTask.isContainedInProcess = currentProcess
        newTask.isContainedInSubProcess = currentSubProcess
        newTask.BPMNDiagram = diag
        newTask.size = BPMN.BPMNSettings.defaultTaskSize
        newTask.isContainedInLaneOfPool = currentLane

        If Not currentSubProcess Is Nothing Then
            currentSubProcess.graphicalObjects.Add(newTask)
            ' activityObject_ becomes the enclosing subprocess when the task is nested and the
            ' task itself when it is top-level.
            activityObject_ = currentSubProcess
        ElseIf Not currentProcess Is Nothing Then
            currentProcess.graphicalObjects.Add(newTask)
            activityObject_ = newTask
        End If

        'Increment point
        _calculateNextPoint()

        'Return the value
        _createNewBPMNTaskInstance = newTask
    End Function

    ''' <summary>
    ''' Gateways start in the diagram's first pool and lane. A parent subprocess overrides the pool,
    ''' lane and diagram. Every new gateway is made data-based XOR.
    ''' </summary>
    Private Function _createNewBPMNGateway(ByVal parsedRow As TaskSubProcessItem) As BPMN.BPMNGateway
        Dim newGateway As New BPMN.BPMNGateway
        Dim p As processWithoutSubProcessClass = _findInTaskSubProcessParentList(CType(internalParent, IProcessImportValueSet))
        Dim diag As BPMN.BPMNDiagram = p.diagram
        Dim currentProcess As BPMN.BPMNProcess = Nothing
        Dim currentSubProcess As BPMN.BPMNSubProcess = _getParentSubProcess(parsedRow)

        Dim currentPool As BPMN.BPMNPool = diag.poolCollection.first
        Dim currentLane As BPMN.BPMNLane = currentPool.laneCollection.first
        If currentSubProcess Is Nothing Then
            'Gateway is contained in a process
            currentProcess = _getProcessFromParent(Me)
        Else
            currentPool = currentSubProcess.isContainedInPool
            currentLane = currentSubProcess.isContainedInLaneOfPool
            diag = currentSubProcess.BPMNDiagram
        End If

        newGateway.name = CType(internalName.Value, String)
        newGateway.description = CType(Description.Value, String)
        newGateway.middlePoint = currentPoint_
        newGateway.isContainedInPool = currentPool
        newGateway.isContainedInProcess = currentProcess
        newGateway.isContainedInSubProcess = currentSubProcess
        newGateway.BPMNDiagram = diag
        newGateway.size = BPMN.BPMNSettings.defaultGateWaySize
        newGateway.isContainedInLaneOfPool = currentLane
        newGateway.setDataBasedXOR()

        If Not currentSubProcess Is Nothing Then
            currentSubProcess.graphicalObjects.Add(newGateway)
        ElseIf Not currentProcess Is Nothing Then
            currentProcess.graphicalObjects.Add(newGateway)
        End If

        'Increment point
        _calculateNextPoint()

        'return value
        _createNewBPMNGateway = newGateway
    End Function

    ''' <summary>
    ''' Returns the parent only when it is flagged as a task and is really a BPMNTask, so a
    ''' subprocess is never returned here.
    ''' </summary>
    Private Function _getParentTask(ByVal parsedRow As TaskSubProcessItem) As BPMN.BPMNTask
        _getParentTask = Nothing

        Dim parentGraphicalObject As BPMN.BPMNGraphicalObject = _getParentGraphicalObject(parsedRow)

        If Not parentGraphicalObject Is Nothing Then
            If parentGraphicalObject.isTask Then
                If TypeOf parentGraphicalObject Is BPMN.BPMNTask Then
                    _getParentTask = CType(parentGraphicalObject, BPMN.BPMNTask)
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Same test as _getParentTask, for a parent that is flagged as a subprocess and is really a
    ''' BPMNSubProcess.
    ''' </summary>
    Private Function _getParentSubProcess(ByVal parsedRow As TaskSubProcessItem) As BPMN.BPMNSubProcess
        _getParentSubProcess = Nothing

        Dim parentGraphicalObject As BPMN.BPMNGraphicalObject = _getParentGraphicalObject(parsedRow)

        If Not parentGraphicalObject Is Nothing Then
            If parentGraphicalObject.isSubProcess Then
                If TypeOf parentGraphicalObject Is BPMN.BPMNSubProcess Then
                    _getParentSubProcess = CType(parentGraphicalObject, BPMN.BPMNSubProcess)
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Resolves the parent IP code to a graphical object. A top-level row has no parent code and
    ''' yields Nothing.
    ''' </summary>
    Private Function _getParentGraphicalObject(ByVal parsedRow As TaskSubProcessItem) As BPMN.BPMNGraphicalObject
        _getParentGraphicalObject = Nothing

        Dim parentIPCode As String = _getParentIPCode(parsedRow)
        If Not parentIPCode Is Nothing Then
            _getParentGraphicalObject = _getGraphicalObjectUsingIPCode(parentIPCode)
        End If
    End Function

    ''' <summary>
    ''' For tasks the parent code comes from the row's own IP code, with its last level removed.
    ''' Gateway rows carry the gateway marker as key, so they use the parent item's IP code.
    ''' </summary>
    Private Function _getParentIPCode(ByVal parsedRow As TaskSubProcessItem) As String
        _getParentIPCode = Nothing
        Dim ipCodeParts() As String

        If parsedRow.internalKey.IsValid Then
            If parsedRow.internalKey.Value <> GATEWAYTYPE Then
                ipCodeParts = parsedRow.internalKey.Value.Split(New Char() {IPCODESEPERATORCHAR})
                _getParentIPCode = _buildParentIPCode(ipCodeParts)
            Else
                If Not Parent Is Nothing Then
                    If Parent.IPCode.IsValid Then
                        _getParentIPCode = Parent.IPCode.Value
                    End If
                End If
            End If
        End If

        ' A single-level code produces an empty string, which is turned into Nothing so that
        ' callers treat the row as top-level.
        If _getParentIPCode = String.Empty Then _getParentIPCode = Nothing
    End Function

    ''' <summary>
    ''' Searches only the diagram of the nearest process ancestor, so a parent code that exists in
    ''' another diagram is not found.
    ''' </summary>
    Private Function _getGraphicalObjectUsingIPCode(ByVal ipCodeOfActivityObjectToRetrieve As String) As BPMN.BPMNGraphicalObject
        _getGraphicalObjectUsingIPCode = Nothing

        Dim p As processWithoutSubProcessClass = _findInTaskSubProcessParentList(CType(internalParent, IProcessImportValueSet))
        If Not p Is Nothing Then
            Dim diag As BPMN.BPMNDiagram = p.diagram
            Dim taskList As BPMN.Collections.BPMNActivityObjects = diag.getAllTasksAndSubprocessesInDiagram
            If Not taskList Is Nothing Then
                Dim activityObject As BPMN.BPMNActivityObject = taskList.getFromIPCode(ipCodeOfActivityObjectToRetrieve)
                If Not activityObject Is Nothing Then
                    _getGraphicalObjectUsingIPCode = diag.getGraphicalObject(activityObject.id)
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Rejoins every part except the last. For example, "1-2-3" splits into three parts, upperBound
    ''' is 2 - 1 = 1, and the loop appends "1", "-", "2" to give "1-2". A single part "5" gives an
    ''' upperBound of -1, so the loop does not run and the result is "".
    ''' </summary>
    Private Function _buildParentIPCode(ByVal ipCodeParts() As String) As String
        Dim parentIPCode As New System.Text.StringBuilder

        Dim upperBound As Integer = ipCodeParts.GetUpperBound(0) - 1

        For i As Integer = ipCodeParts.GetLowerBound(0) To upperBound
            parentIPCode.Append(ipCodeParts(i))
            ' The separator goes only between the parts that are kept, so the result never ends
            ' with "-".
            If i < upperBound Then parentIPCode.Append(IPCODESEPERATORCHAR)
        Next

        Return parentIPCode.ToString
    End Function

    ''' <summary>
    ''' Follows the item's parent chain to its diagram's first pool and returns that pool's process.
    ''' A missing link at any step gives Nothing instead of an exception.
    ''' </summary>
    Private Function _getProcessFromParent(ByVal taskSubProcessItem As TaskSubProcessItem) As BPMN.BPMNProcess
        _getProcessFromParent = Nothing
        If Not taskSubProcessItem Is Nothing Then
            Dim p As processWithoutSubProcessClass = _findInTaskSubProcessParentList(CType(taskSubProcessItem.internalParent, IProcessImportValueSet))
            If Not p Is Nothing Then
                If Not p.diagram Is Nothing Then
                    If Not p.diagram.poolCollection Is Nothing Then
                        If Not p.diagram.poolCollection.first Is Nothing Then
                            If Not p.diagram.poolCollection.first.process Is Nothing Then
                                _getProcessFromParent = p.diagram.poolCollection.first.process
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the parent row's cached instance only when that instance is a subprocess. A parent
    ''' that is not a task or subprocess item gives Nothing.
    ''' </summary>
    Private Function _getSubProcessFromParent(ByVal taskSubProcessItem As TaskSubProcessItem) As BPMN.BPMNSubProcess
        _getSubProcessFromParent = Nothing
        If Not taskSubProcessItem.Parent Is Nothing Then
            If TypeOf taskSubProcessItem.Parent.CachedUniverseHierarchyInstance Is BPMN.BPMNSubProcess Then
                _getSubProcessFromParent = CType(taskSubProcessItem.Parent.CachedUniverseHierarchyInstance, BPMN.BPMNSubProcess)
            End If
        End If
    End Function
#End Region

    'IPCode of Diagram Name used for Events and DataObjects
    Private Function _getGraphicalObject() As BPMN.BPMNGraphicalObject
        ' Resolves this item's own key, not a parsed row's. The gateway marker key means a name
        ' lookup, and any other non-empty key is an activity IP code, which is also stored in
        ' activityObject_.
        _getGraphicalObject = Nothing

        Dim currentParent As IProcessImportValueSet = CType(internalParent, IProcessImportValueSet)
        Dim processWithoutSubProcess As processWithoutSubProcessClass = _findInTaskSubProcessParentList(currentParent)

        If Not processWithoutSubProcess Is Nothing AndAlso Not processWithoutSubProcess.diagram Is Nothing Then
            Dim tempDiagram As BPMN.BPMNDiagram = processWithoutSubProcess.diagram
            If Not tempDiagram Is Nothing Then
                Select Case internalKey.Value
                    Case GATEWAYTYPE
                        'providing IPCode of GATEWAYTYPE to the Task constuctor to identify the gateway objcets.
                        Dim gateWays As BPMN.Collections.BPMNGateways = tempDiagram.getAllGatewaysInDiagram
                        If Not gateWays Is Nothing Then
                            Dim tempGateway As BPMN.BPMNGateway = gateWays.getFromName(CType(internalName.Value, String))
                            If Not tempGateway Is Nothing Then
                                _getGraphicalObject = tempGateway.BPMNDiagram.getGraphicalObject(tempGateway.id)
                            End If
                        End If

                    Case Else
                        Dim totalActivityObjects As BPMN.Collections.BPMNActivityObjects = tempDiagram.getAllTasksAndSubprocessesInDiagram
                        If Not internalKey Is Nothing Then
                            If Not internalKey.Value Is Nothing And Not internalKey.Value = String.Empty Then
                                activityObject_ = totalActivityObjects.getFromIPCode(internalKey.Value)
                                If Not activityObject_ Is Nothing Then
                                    _getGraphicalObject = activityObject_.BPMNDiagram.getGraphicalObject(activityObject_.id)
                                End If
                            End If
                        End If
                End Select
            End If
        End If
    End Function

    ''' <summary>
    ''' Walks up the parent chain recursively. For example, a task under a subprocess row under a
    ''' process row skips the subprocess's cached BPMNSubProcess and returns the process row's
    ''' processWithoutSubProcessClass.
    ''' </summary>
    Private Function _findInTaskSubProcessParentList(ByVal currentParent As IImportProcessValueSet) As processWithoutSubProcessClass
        _findInTaskSubProcessParentList = Nothing

        If Not currentParent Is Nothing Then
            Dim diag As Object = currentParent.CachedUniverseHierarchyInstance
            ' A parent with no cached instance ends the search with Nothing; the search does not
            ' continue past it.
            If Not diag Is Nothing Then
                If TypeOf diag Is processWithoutSubProcessClass Then
                    _findInTaskSubProcessParentList = CType(diag, processWithoutSubProcessClass)
                Else
                    'This code is used to stop the while statement when the TaskSubProces is contained in a processGroup item
                    If TypeOf currentParent.Parent Is ProcessGroup Then
                        _findInTaskSubProcessParentList = Nothing
                    Else
                        _findInTaskSubProcessParentList = _findInTaskSubProcessParentList(currentParent.Parent)
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Called on the parent item when a child row's creation converted that parent's task to a
    ''' subprocess, so this item now represents the subprocess.
    ''' </summary>
    Private Sub _changeToSubProcess(ByVal row As Integer, ByVal subProcess As BPMN.BPMNSubProcess, _
                                    ByVal parsedRow As Object, _
                                    ByVal taskSubProcessItemThatCausedChange As TaskSubProcessItem)
        taskSubProcessType_ = TaskSubProcessTypes.SubProcess
        ' The cached instance is replaced before any event is raised, so handlers that read
        ' CachedUniverseHierarchyInstance see the subprocess.
        internalUpdateCachedInstance(subProcess)
        RaiseEvent TaskChangeToSubProcess(subProcess, parsedRow, Me)
        ' _setupEvents runs after the kind becomes SubProcess and before the found, created and
        ' add events are raised for the row.
        _setupEvents()
        raiseObjectFoundEvent(row, parsedRow)
        raiseCreatedCachedUniverseHierarchyInstanceEvent()
        raiseAddEvent(row, parsedRow)
    End Sub

#Region " New Constructors "
    ''' <summary>
    ''' No description and no parent; internalParent has to be set some other way before any diagram
    ''' lookup can succeed.
    ''' </summary>
    Public Sub New(ByVal key As ImportObjectValueSetKey, ByVal name As ImportObjectValue, ByVal canUpdate As Boolean, ByVal canAdd As Boolean, ByVal canDelete As Boolean)
        MyBase.New(key, name, Nothing, canUpdate, canAdd, canDelete)
    End Sub

    Public Sub New(ByVal key As ImportObjectValueSetKey, ByVal name As ImportObjectValue, ByVal description As ImportObjectValue, ByVal canUpdate As Boolean, ByVal canAdd As Boolean, ByVal canDelete As Boolean)
        MyBase.New(key, name, description, canUpdate, canAdd, canDelete)
    End Sub

    ''' <summary>
    ''' Sets the parent used by _findInTaskSubProcessParentList to locate the diagram.
    ''' </summary>
    Public Sub New(ByVal key As ImportObjectValueSetKey, ByVal name As ImportObjectValue, ByVal parent As IProcessImportValueSet, ByVal canUpdate As Boolean, ByVal canAdd As Boolean, ByVal canDelete As Boolean)
        MyBase.New(key, name, Nothing, canUpdate, canAdd, canDelete)
        internalParent = parent
    End Sub

    Public Sub New(ByVal key As ImportObjectValueSetKey, ByVal name As ImportObjectValue, ByVal description As ImportObjectValue, ByVal parent As IProcessImportValueSet, ByVal canUpdate As Boolean, ByVal canAdd As Boolean, ByVal canDelete As Boolean)
        MyBase.New(key, name, description, canUpdate, canAdd, canDelete)
        internalParent = parent
    End Sub

    ''' <summary>
    ''' Used only by createNewCellValueType. Unlike the public constructors, it sets a known kind
    ''' and attaches events immediately.
    ''' </summary>
    Private Sub New(ByVal key As ImportObjectValueSetKey, ByVal name As ImportObjectValue, ByVal description As ImportObjectValue, ByVal taskSubProcessType As TaskSubProcessTypes)
        MyBase.New(key, name, description, False, False, False)
        taskSubProcessType_ = taskSubProcessType
        _setupEvents()
    End Sub
#End Region
End Class
