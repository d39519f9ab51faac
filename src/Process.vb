' Binds spreadsheet columns for a process under a ProcessGroup to a process in the universe
' hierarchy and its BPMN diagram. The shared factories pair the IP code column with the process
' type's IPCode property and pair the name and optional description columns with BPMNDiagram
' properties. The protected overrides find an existing process by exact IP code under the parent's
' cached functionClass. If there is none, they build a new process with a one-pool diagram,
' compare imported values, and send name and description writes to the cached process's diagram.
' The parent must be set, and its cached instance must be a functionClass, before those overrides
' run.
Imports BPMN
Imports UniverseCollector

Friend Class Process
    Inherits ImportCellKeyValueSetBase
    Implements IImportProcessValueSet

    ''' <summary>
    ''' This is an upper bound, not a count, so the VB array declared with it has two slots, 0 and
    ''' 1, matching the enum below.
    ''' </summary>
    Private Const DEFAULTVALUEOBJECTSARRAYUPPERBOUNDS As Integer = 1
    ''' <summary>
    ''' These are the slot positions in the array returned by _buildDefaultValueObjects, and the
    ''' factories read the key and name back from them.
    ''' </summary>
    Private Enum DefaultValueObjectIndicies
        IPCode = 0
        Name = 1
    End Enum

#Region "IImportCellKeyValueSet Members"
    ''' <summary>
    ''' Shadows the base Parent with the interface type; CType throws InvalidCastException if the
    ''' base parent is some other type.
    ''' </summary>
    Public Shadows ReadOnly Property Parent() As IImportProcessValueSet Implements IImportProcessValueSet.Parent
        Get
            Return CType(MyBase.Parent, IImportProcessValueSet)
        End Get
    End Property

    ''' <summary>
    ''' The interface sees the untyped base instance, while the public Shadows property below casts
    ''' the same object to processWithoutSubProcessClass.
    ''' </summary>
    Private ReadOnly Property IImportProcessValueSet_CachedUniverseHierarchyInstance() As Object Implements IImportProcessValueSet.CachedUniverseHierarchyInstance
        Get
            Return MyBase.CachedUniverseHierarchyInstance
        End Get
    End Property
    Public Shadows ReadOnly Property CachedUniverseHierarchyInstance() As UniverseCollector.processWithoutSubProcessClass
        Get
            Return CType(MyBase.CachedUniverseHierarchyInstance(), UniverseCollector.processWithoutSubProcessClass)
        End Get
    End Property

#End Region

#Region "IImportCellKeyValueSet Functions"


#Region "Constructors"

    ''' <summary>
    ''' This factory permits update and add but not delete, and it also maps the description column.
    ''' </summary>
    Public Shared Function CreateUpdatableProcessWithDescription(ByVal ipCodeIndex As Integer, ByVal nameIndex As Integer, ByVal descriptionIndex As Integer, ByVal parent As ProcessGroup) As Process
        Dim processType As Type = GetType(UniverseCollector.processWithoutSubProcessClass)
        Dim diagramType As Type = GetType(BPMNDiagram)
        Dim defaultValueObjects As ImportObjectValue() = _buildDefaultValueObjects(ipCodeIndex, nameIndex)
        ' The description is written to BPMNDiagram.description, so descriptionValueObjectInstance
        ' must hand back the diagram rather than the process.
        Dim descriptionValue As New ImportObjectValue(descriptionIndex, diagramType.GetProperty("description"))
        ' The cast to ImportObjectValueSetKey holds because _buildDefaultValueObjects stores that
        ' subtype in the IPCode slot.
        Return New Process(CType(defaultValueObjects(DefaultValueObjectIndicies.IPCode), ImportObjectValueSetKey), defaultValueObjects(DefaultValueObjectIndicies.Name), descriptionValue, parent, True, True, False)
    End Function

    ''' <summary>
    ''' This mapping is read-only because all three flags are False, and it has no description, so
    ''' the constructor passes Nothing for it.
    ''' </summary>
    Public Shared Function CreateProcess(ByVal ipCodeIndex As Integer, ByVal nameIndex As Integer, ByVal parent As ProcessGroup) As Process
        Dim defaultValueObjects As ImportObjectValue() = _buildDefaultValueObjects(ipCodeIndex, nameIndex)
        Return New Process(CType(defaultValueObjects(DefaultValueObjectIndicies.IPCode), ImportObjectValueSetKey), defaultValueObjects(DefaultValueObjectIndicies.Name), parent, False, False, False)
    End Function

#End Region

#Region "External Function Overird"

    ''' <summary>
    ''' Copies the key, name and description into a fresh instance through the private
    ''' three-argument constructor, so the parent and the permission flags are not carried over.
    ''' </summary>
    Protected Overrides Function createNewCellValueType() As Excel_Interface.ImportCellKeyValueSetBase
        Return New Process(Me.internalKey, Me.internalName, Me.Description)
    End Function

    ''' <summary>
    ''' Returns Nothing whenever the parent is not a value set, has no cached instance, or is not
    ''' exactly a functionClass; the asserts only signal this in debug builds.
    ''' </summary>
    Protected Overrides Function getNewInstanceForCache(ByVal parsedRow As ImportCellKeyValueSetBase) As Object
        Dim newInstance As Object = Nothing
        If (TypeOf Me.internalParent Is ImportCellKeyValueSetBase) Then
            Dim parentValueSet As ImportCellKeyValueSetBase = CType(Me.internalParent, ImportCellKeyValueSetBase)
            If (Not parentValueSet.CachedUniverseHierarchyInstance Is Nothing) Then
                ' The type comparison is exact, so an instance of a class derived from
                ' functionClass falls to the assert branch.
                If (parentValueSet.CachedUniverseHierarchyInstance.GetType Is GetType(UniverseCollector.functionClass)) Then
                    Dim parentFunction As UniverseCollector.functionClass = CType(parentValueSet.CachedUniverseHierarchyInstance, UniverseCollector.functionClass)
                    newInstance = parentFunction.getProcessFromExactIPCode(parsedRow.IPCode.Value)
                Else
                    Debug.Assert(False, String.Format("CachedUniverseHierarchyInstance for ProcessGroup needs to be functionClass, not {0}.", parentValueSet.CachedUniverseHierarchyInstance.GetType.Name))
                End If
            Else
                Debug.Assert(False, String.Format("ProcessGroup did not setup it's internal parent. Check either the report class that is being used or the static createnewprocessgroup public function."))
            End If
        Else
            Debug.Assert(False, String.Format("Type of parent for Process needs to be ProcessGroup, not {0}. Unless this method is overridden in a derrived class.", Me.internalParent.GetType.Name))
        End If
        Return newInstance
    End Function

    ''' <summary>
    ''' Unlike getNewInstanceForCache, this method casts without checks, so a parent that is not a
    ''' ProcessGroup, or a cached instance that is not a functionClass, throws InvalidCastException.
    ''' </summary>
    Protected Overrides Function createNewCachedInstance(ByVal row As Integer, ByVal parsedRow As ImportCellKeyValueSetBase) As Object
        Dim parentProcessGroup As ProcessGroup = CType(Me.internalParent, ProcessGroup)
        Dim parentUniverseFunction As functionClass = CType(parentProcessGroup.CachedUniverseHierarchyInstance, functionClass)
        Dim paramProcess As New processWithSubProcessClass
        Dim paramDiagram As BPMNDiagram
        Dim paramProcessStruct As New BPMNProcess
        ' The new diagram gets one pool with a fixed placeholder name, wrapping an empty
        ' BPMNProcess.
        Dim poolStruct As New BPMNPool()
        With poolStruct
            .name = "Pool Name"
            .process = paramProcessStruct
        End With
        paramDiagram = New BPMNDiagram()
        paramDiagram.poolCollection.add(poolStruct)

        With paramDiagram
            .name = CType(parsedRow.Name.Value, String)
            .IPCode = parsedRow.IPCode.Value
            .description = CType(parsedRow.Description.Value, String)
            ' Ticks counts 100-nanosecond intervals of the local clock.
            .creationDateTimeStamp = Now.Ticks
        End With
        With paramProcess
            .diagram = paramDiagram
            .parentFunction = parentUniverseFunction
        End With
        ' Adding to the parent's collection must happen before the lookup below, or the search by
        ' IP code would find nothing.
        parentUniverseFunction.processes.add(paramProcess)

        ' Returns whatever the function's exact-code lookup yields for the new process's IPCode,
        ' not paramProcess directly.
        Return parentUniverseFunction.getProcessFromExactIPCode(paramProcess.IPCode)

    End Function

    ''' <summary>
    ''' The argument is ignored; name values are written to the cached process's diagram because the
    ''' name column is bound to a BPMNDiagram property.
    ''' </summary>
    Protected Overrides Function nameValueObjectInstance(ByVal objectThatHasProperty As Object) As Object
        Dim cachedProcess As processWithoutSubProcessClass = Me.CachedUniverseHierarchyInstance
        Return cachedProcess.diagram
    End Function

    Protected Overrides Function descriptionValueObjectInstance(ByVal objectThatHasProperty As Object) As Object
        Dim cachedProcess As processWithoutSubProcessClass = Me.CachedUniverseHierarchyInstance
        Return cachedProcess.diagram
    End Function

    ''' <summary>
    ''' The key is compared against the process itself, while name and description are compared
    ''' against its diagram. Name and description short-circuit, so the description is checked only
    ''' when the name matches. For example, if the key matches and the name differs, the description
    ''' is skipped and the result is True.
    ''' </summary>
    Protected Overrides Function areImportValuesDifferent(ByVal parsedRow As ImportCellKeyValueSetBase, ByVal cachedInstanceObject As Object) As Boolean
        Dim valuesDiffer As Boolean
        Dim keyDiffer As Boolean = False
        keyDiffer = Me.internalKey.IsValueDifferent(Me.CachedUniverseHierarchyInstance)
        If (Not valuesDiffer And Not Me.internalName Is Nothing) Then valuesDiffer = Me.internalName.IsValueDifferent(Me.CachedUniverseHierarchyInstance.diagram)
        If (Not valuesDiffer And Not Me.Description Is Nothing) Then valuesDiffer = Me.Description.IsValueDifferent(Me.CachedUniverseHierarchyInstance.diagram)
        valuesDiffer = valuesDiffer Or keyDiffer
        Return valuesDiffer

    End Function

    ''' <summary>
    ''' Slot 0 receives a key object bound to the process IPCode property, and slot 1 receives a
    ''' plain value bound to the diagram's name property.
    ''' </summary>
    Private Shared Function _buildDefaultValueObjects(ByVal ipCodeIndex As Integer, ByVal nameIndex As Integer) As ImportObjectValue()
        Dim defaultValueObjects(DEFAULTVALUEOBJECTSARRAYUPPERBOUNDS) As ImportObjectValue
        Dim processType As Type = GetType(UniverseCollector.processWithoutSubProcessClass)
        Dim diagramType As Type = GetType(BPMNDiagram)

        defaultValueObjects(DefaultValueObjectIndicies.IPCode) = New ImportObjectValueSetKey(ipCodeIndex, processType.GetProperty("IPCode"))
        defaultValueObjects(DefaultValueObjectIndicies.Name) = New ImportObjectValue(nameIndex, diagramType.GetProperty("name"))

        Return defaultValueObjects
    End Function

#End Region

#End Region

#Region "Constructors"

    ''' <summary>
    ''' With no description, the base receives a typed Nothing, which selects the base overload that
    ''' takes an ImportObjectValue.
    ''' </summary>
    Public Sub New(ByVal key As ImportObjectValueSetKey, ByVal name As ImportObjectValue, ByVal canUpdate As Boolean, ByVal canAdd As Boolean, ByVal canDelete As Boolean)
        MyBase.New(key, name, DirectCast(Nothing, ImportObjectValue), canUpdate, canAdd, canDelete)
    End Sub

    Public Sub New(ByVal key As ImportObjectValueSetKey, ByVal name As ImportObjectValue, ByVal description As ImportObjectValue, ByVal canUpdate As Boolean, ByVal canAdd As Boolean, ByVal canDelete As Boolean)
        MyBase.New(key, name, description, canUpdate, canAdd, canDelete)
    End Sub

    Private Sub New(ByVal key As ImportObjectValueSetKey, ByVal name As ImportObjectValue, ByVal description As ImportObjectValue)
        MyBase.New(key, name, description)
    End Sub

    ''' <summary>
    ''' The parent is assigned after the base constructor, and getNewInstanceForCache and
    ''' createNewCachedInstance rely on it.
    ''' </summary>
    Public Sub New(ByVal key As ImportObjectValueSetKey, ByVal name As ImportObjectValue, ByVal parent As IImportProcessValueSet, ByVal canUpdate As Boolean, ByVal canAdd As Boolean, ByVal canDelete As Boolean)
        MyBase.New(key, name, DirectCast(Nothing, ImportObjectValue), canUpdate, canAdd, canDelete)
        Me.internalParent = parent
    End Sub

    Public Sub New(ByVal key As ImportObjectValueSetKey, ByVal name As ImportObjectValue, ByVal description As ImportObjectValue, ByVal parent As IImportProcessValueSet, ByVal canUpdate As Boolean, ByVal canAdd As Boolean, ByVal canDelete As Boolean)
        MyBase.New(key, name, description, canUpdate, canAdd, canDelete)
        Me.internalParent = parent
    End Sub

    Private Sub New(ByVal key As ImportObjectValueSetKey, ByVal name As ImportObjectValue, ByVal description As ImportObjectValue, ByVal parent As IImportProcessValueSet)
        MyBase.New(key, name, description)
        Me.internalParent = parent
    End Sub

#End Region

End Class
