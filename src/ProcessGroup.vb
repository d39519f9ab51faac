''' <summary>
''' Import value set for a process group row, bound by reflection to the abbreviation, name,
''' description and FunctionType properties of UniverseCollector.functionClass. The shared factories
''' build the key and name value objects and point parent_ at the universe's list of all functions,
''' where existing groups are looked up by abbreviation. New groups are built from this set's values
''' and filed under the infrastructure, operations or collaborative list, chosen by the function
''' type. The function type is also the only value this class checks for changes and writes back.
''' Parent shadows the base property, while the interface's Parent still returns the base parent.
''' </summary>
Friend Class ProcessGroup
    '---------
    'HAS - a UniverseCollector.Universe (class)
    'IMPLEMENTS - IImportProcessValueSet.Parent
    'IMPLEMENTS - ImportCellKeyValueSetBase's abstract functions
    Inherits ImportCellKeyValueSetBase
    Implements IImportProcessValueSet

    ''' <summary>
    ''' Gives IImportProcessValueSet the base class's parent, which the shadowing Parent below
    ''' hides.
    ''' </summary>
    Private ReadOnly Property importProcessValueSetParent() As IImportProcessValueSet _
    Implements IImportProcessValueSet.Parent
        Get
            Return CType(MyBase.Parent, IImportProcessValueSet)
        End Get
    End Property
    Private parent_ As UniverseCollector.functionsClass = Nothing
    ''' <summary>
    ''' Function list used to look up existing groups; it is set by the factories and reloaded after
    ''' a new group is added.
    ''' </summary>
    Shadows ReadOnly Property Parent() As UniverseCollector.functionsClass
        Get
            Return parent_
        End Get
    End Property
    ''' <summary>
    ''' Exposes the base cached instance through the interface.
    ''' </summary>
    Shadows ReadOnly Property CachedUniverseHierarchyInstance() As Object _
    Implements IImportProcessValueSet.CachedUniverseHierarchyInstance
        Get
            Return MyBase.CachedUniverseHierarchyInstance
        End Get
    End Property

    ''' <summary>
    ''' The key column holds the abbreviation.
    ''' </summary>
    ReadOnly Property Abbreviation() As ImportObjectValueSetKey
        Get
            Return internalKey
        End Get
    End Property

    Private functionType_ As ImportObjectValue = Nothing
    ReadOnly Property FunctionType() As ImportObjectValue
        Get
            Return functionType_
        End Get
    End Property

    ''' <summary>
    ''' Slots in the array built by _buildDefaultValueObjects.
    ''' </summary>
    Private Enum DefaultValueObjectIndicies
        Abbreviation = 0
        Name = 1
    End Enum

    ''' <summary>
    ''' With DEFAULTVALUEOBJECTSARRAYUPPERBOUNDS at 1, the array has slots 0 and 1 for the enum's
    ''' two values. Type.GetProperty returns Nothing if functionClass has no property of that name.
    ''' </summary>
    Private Shared Function _buildDefaultValueObjects(ByVal keyIndex As Integer, ByVal nameIndex As Integer) As ImportObjectValue()
        Dim importObjectValues(DEFAULTVALUEOBJECTSARRAYUPPERBOUNDS) As ImportObjectValue
        Dim functionClassType As System.Type = GetType(UniverseCollector.functionClass)

        importObjectValues(DefaultValueObjectIndicies.Abbreviation) = _
                New ImportObjectValueSetKey(keyIndex, functionClassType.GetProperty("abbreviation"))
        importObjectValues(DefaultValueObjectIndicies.Name) = _
                New ImportObjectValue(nameIndex, functionClassType.GetProperty("name"))

        Return importObjectValues
    End Function

    '********************
    Public Shared Function CreateUpdatableProcessGroupWithDescription(ByVal universe As UniverseCollector.Universe, ByVal keyIndex As Integer, ByVal nameIndex As Integer, _
                                                            ByVal descriptionIndex As Integer, ByVal functionTypeIndex As Integer) As ProcessGroup
        'Default Value Objects
        Dim defaultValueObjects() As ImportObjectValue = _buildDefaultValueObjects(keyIndex, nameIndex)
        'Description
        Dim description As ImportObjectValue
        ' Description and function type bind to functionClass properties in the same way as the
        ' key and name.
        Dim functionClassType As System.Type = GetType(UniverseCollector.functionClass)
        description = New ImportObjectValue(descriptionIndex, functionClassType.GetProperty("description"))
        Dim functionType As New ImportObjectValue(functionTypeIndex, functionClassType.GetProperty("FunctionType"))

        ' Update and add are allowed, but not delete. Unlike CreateProcessGroup, this factory
        ' stores the universe and a function type, which createNewCachedInstance needs to file a
        ' new group.
        Dim processGroup As New ProcessGroup(universe, defaultValueObjects(DefaultValueObjectIndicies.Abbreviation), defaultValueObjects(DefaultValueObjectIndicies.Name), _
                description, functionType, True, True, False)
        processGroup.parent_ = universe.valueChain.allFunctions()
        Return processGroup
    End Function

    Public Shared Function CreateProcessGroup(ByVal universe As UniverseCollector.Universe, ByVal keyIndex As Integer, ByVal nameIndex As Integer) As ProcessGroup
        Dim defaultValueObjects() As ImportObjectValue = _buildDefaultValueObjects(keyIndex, nameIndex)
        ' Built without universe, description or function type, so internalIsDirty returns False
        ' and createNewCachedInstance returns Nothing for sets made here.
        Dim processGroup As New ProcessGroup(defaultValueObjects(DefaultValueObjectIndicies.Abbreviation), defaultValueObjects(DefaultValueObjectIndicies.Name))
        processGroup.parent_ = universe.valueChain.allFunctions()
        Return processGroup
    End Function

    '****************************************************************************
    Protected Overrides Function createNewCellValueType() As ImportCellKeyValueSetBase
        ' The parsing copy shares this set's value objects but has no universe_ or parent_.
        Return New ProcessGroup(internalKey, MyBase.internalName, Description, functionType_)
    End Function
    Protected Overrides Function getNewInstanceForCache(ByVal parsedRow As ImportCellKeyValueSetBase) As Object
        ' Finds the existing function whose abbreviation matches the parsed key value in the list
        ' stored in parent_.
        Return parent_.getFunctionFromAbbreviation(parsedRow.IPCode.Value)
    End Function
    ''' <summary>
    ''' The new function takes its values from this set's own value objects; parsedRow is not read
    ''' here.
    ''' </summary>
    Protected Overrides Function createNewCachedInstance(ByVal row As Integer, ByVal parsedRow As ImportCellKeyValueSetBase) As Object
        Dim newInstance As New UniverseCollector.functionClass
        newInstance.abbreviation = Abbreviation.Value
        newInstance.name = CType(internalName.Value, String)
        If Not Description Is Nothing Then newInstance.description = CType(Description.Value, String)
        If functionType_ IsNot Nothing Then newInstance.FunctionType = CType(functionType_.Value, String)
        newInstance.setScope_Undefined()

        ' A function can be created only when the function type column holds exactly one of
        ' the three constants below; otherwise nothing is created and the row fails.
        Dim parentFunctionList As UniverseCollector.functionsClass = _determineParentFunctionListForNewFunctionClass()
        If parentFunctionList Is Nothing Then Return Nothing
        newInstance.parentFunctionList = parentFunctionList
        parentFunctionList.add(newInstance)

        ' Reloads the all-functions list from the universe after the add.
        parent_ = universe_.valueChain.allFunctions()

        Return newInstance
    End Function
    '****************************************************************************
    Protected Overrides Sub parseImportRow(ByVal row As Integer, ByVal range As Microsoft.Office.Interop.Excel.Range)
        'Other Value Objects
        If functionType_ IsNot Nothing Then functionType_.LoadFromImportRow(row, range)
        ' Function type is read first, then key and name.
        internalLoadFromImportRow(row, range)
    End Sub

    ''' <summary>
    ''' Writes the function type into the cached instance only when it differs; key, name and
    ''' description are not written by this method.
    ''' </summary>
    Protected Overrides Sub internalUpdateCachedInstance(ByVal rowNumber As Integer, ByVal parsedRow As ImportCellKeyValueSetBase)
        Dim processGroup As ProcessGroup = CType(parsedRow, ProcessGroup)
        'This is the only major change that differs from the other functionClasses
        If functionType_ IsNot Nothing Then
            If functionType_.IsDirty(CType(parsedRow, ProcessGroup).functionType_, CachedUniverseHierarchyInstance) Then _
                    functionType_.SetValue(processGroup.functionType_, CachedUniverseHierarchyInstance)
        End If
    End Sub

    ''' <summary>
    ''' Without a function type column there is nothing to compare, so this check never reports the
    ''' row dirty.
    ''' </summary>
    Protected Overrides Function internalIsDirty(ByVal rowNumber As Integer, ByVal parsedRow As ImportCellKeyValueSetBase) As Boolean
        'This is the only major change that differs from the other functionClasses
        If functionType_ IsNot Nothing Then Return functionType_.IsDirty(CType(parsedRow, ProcessGroup).functionType_, CachedUniverseHierarchyInstance)
        Return False
    End Function

    '****************************************************************************
    Private Const INFRASTRUCTUREFUNCTIONTYPE As String = "Infrastructure"
    Private Const OPERATIONSFUNCTIONTYPE As String = "Operations"
    Private Const COLLABORATIVEFUNCTIONTYPE As String = "Collaborative"

    ''' <summary>
    ''' Maps the function type text to one of the universe's three function lists; a missing value
    ''' or any other text yields Nothing.
    ''' </summary>
    Private Function _determineParentFunctionListForNewFunctionClass() As UniverseCollector.functionsClass
        Dim returnValue As UniverseCollector.functionsClass = Nothing
        If Not functionType_ Is Nothing Then
            Select Case CStr(functionType_.Value)
                Case INFRASTRUCTUREFUNCTIONTYPE
                    returnValue = universe_.valueChain.infrastructureFunctions
                Case OPERATIONSFUNCTIONTYPE
                    returnValue = universe_.valueChain.operationalFunctions
                Case COLLABORATIVEFUNCTIONTYPE
                    returnValue = universe_.valueChain.collaborativeFunctions
            End Select
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' This is an upper bound, not a length, so the array has two elements.
    ''' </summary>
    Private Const DEFAULTVALUEOBJECTSARRAYUPPERBOUNDS As Integer = 1

    ''' <summary>
    ''' Plain key and name set with no universe, function type or parent_.
    ''' </summary>
    Public Sub New(ByVal key As ImportObjectValueSetKey, ByVal name As ImportObjectValue)
        MyBase.New(key, name)
    End Sub
    Public Sub New(ByVal key As ImportObjectValueSetKey, ByVal name As ImportObjectValue, _
                ByVal canUpdate As Boolean, ByVal canAdd As Boolean, _
                ByVal canDelete As Boolean)
        MyBase.New(key, name, Nothing, canUpdate, canAdd, canDelete)
    End Sub

    Private universe_ As UniverseCollector.Universe = Nothing

    Private Sub New(ByVal universe As UniverseCollector.Universe, _
                ByVal key As ImportObjectValueSetKey, ByVal name As ImportObjectValue, _
                ByVal description As ImportObjectValue, ByVal functionType As ImportObjectValue, _
                ByVal canUpdate As Boolean, ByVal canAdd As Boolean, _
                ByVal canDelete As Boolean)
        MyBase.New(key, name, description, canUpdate, canAdd, canDelete)
        universe_ = universe
        functionType_ = functionType
    End Sub
    Private Sub New(ByVal key As ImportObjectValueSetKey, ByVal name As ImportObjectValue, _
                ByVal description As ImportObjectValue, ByVal functionType As ImportObjectValue)
        MyBase.New(key, name, description)
        functionType_ = functionType
    End Sub

    ''' <summary>
    ''' Nests the value set under parent through the base internalParent; no function type is
    ''' attached.
    ''' </summary>
    Public Sub New(ByVal key As ImportObjectValueSetKey, ByVal name As ImportObjectValue, _
                ByVal parent As IImportProcessValueSet, _
                 ByVal canUpdate As Boolean, ByVal canAdd As Boolean, _
                ByVal canDelete As Boolean)
        'Creates a ValueSet which is nested under the various values in parent.
        'This peristence exists even if the parent is not associated with an imported value
        MyBase.New(key, name, Nothing, canUpdate, canAdd, canDelete)
        MyBase.internalParent = parent
    End Sub

    ''' <summary>
    ''' Same nesting as above, but this set also carries a description and a function type column.
    ''' </summary>
    Public Sub New(ByVal key As ImportObjectValueSetKey, ByVal name As ImportObjectValue, _
                ByVal description As ImportObjectValue, ByVal functionType As ImportObjectValue, ByVal parent As IImportProcessValueSet, _
                 ByVal canUpdate As Boolean, ByVal canAdd As Boolean, _
                ByVal canDelete As Boolean)
        'Creates a ValueSet which is nested under the various values in parent.
        'This peristence exists even if the parent is not associated with an imported value
        MyBase.New(key, name, description, canUpdate, canAdd, canDelete)
        functionType_ = functionType
        MyBase.internalParent = parent
    End Sub
    Private Sub New(ByVal key As ImportObjectValueSetKey, ByVal name As ImportObjectValue, _
         ByVal description As ImportObjectValue, ByVal functionType As ImportObjectValue, _
         ByVal parent As IImportProcessValueSet)
        'Creates a ValueSet which is nested under the various values in parent.
        'This peristence exists even if the parent is not associated with an imported value
        MyBase.New(key, name, description)
        functionType_ = functionType
        MyBase.internalParent = parent
    End Sub

End Class
