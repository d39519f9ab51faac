Imports Microsoft.Office.Interop.Excel
Imports UniverseCollector
Imports BPMN

''' <summary>
''' Behavior is:
''' 1. Retrieve or create the cached instance object for the parsed row.
''' 2. Update the cached instance object with the parsed value, if it is dirty and updates are allowed.
''' 3. Load the parsed row into the cached instance object.
''' 4. Raise an event when the cached instance object was added or updated.
''' </summary>
''' <remarks></remarks>
Friend MustInherit Class ImportDetailValueSetBase
    Inherits ImportObjectValueSetBase
    Implements IProcessImportValueSet

#Region "Private Members"
    ''' <summary>
    ''' The instance resolved for the most recent row. Unlike the key-based base class, it is
    ''' replaced on every non-blank row.
    ''' </summary>
    Private cachedInstanceObject_ As Object = Nothing
    Private exitOnInvalidKey_ As Boolean = False
#End Region

#Region "Properties"
    Public ReadOnly Property Parent() As IImportProcessValueSet
        Get
            Return CType(internalParent, IImportProcessValueSet)
        End Get
    End Property

    Public ReadOnly Property CachedUniverseHierarchyInstance() As Object
        Get
            Return Me.cachedInstanceObject_
        End Get
    End Property

    Public ReadOnly Property Value() As ImportObjectValue
        Get
            Return Me.internalValue
        End Get
    End Property

    Public Property ExitOnInvalidKey() As Boolean Implements IProcessImportValueSet.ExitOnInvalidKey
        Get
            Return Me.exitOnInvalidKey_
        End Get
        Set(ByVal value As Boolean)
            Me.exitOnInvalidKey_ = value
        End Set
    End Property

    ''' <summary>
    ''' Detail value sets have no key, so callers get Nothing here and must handle it.
    ''' </summary>
    Public ReadOnly Property KeyValueObject() As ImportObjectValueSetKey Implements IProcessImportValueSet.KeyValueObject
        Get
            Return Nothing
        End Get
    End Property
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Rows whose value is Nothing or renders as an empty string are skipped without events.
    ''' The parsed row is still returned.
    ''' </summary>
    Public Overridable Function LoadFromImportRow(ByVal row As Integer, ByVal range As Range) As Object Implements IProcessImportValueSet.LoadFromImportRow
        Dim parsedRow As ImportDetailValueSetBase = Me.createNewCellValueType()

        parsedRow._parseFromImportRow(row, range)

        ' Don't include blank Value Sets!
        If Not parsedRow.internalValue.Value Is Nothing Then
            If parsedRow.internalValue.Value.ToString() <> String.Empty Then
                Me._processRow(row, parsedRow)
            End If
        End If

        Return parsedRow
    End Function

    ' Duplicate of MyBase.internalLoadFromImportObject(objectThatHasProperty), taking the parsed value set as well.
    Protected Overloads Sub internalLoadFromImportObject(ByVal newValue As ImportDetailValueSetBase, ByVal objectThatHasProperty As Object)
        MyBase.internalLoadFromImportObject(objectThatHasProperty)
    End Sub

    Protected Overridable Function internalIsDirty(ByVal rowNumber As Integer, ByVal parsedRow As ImportDetailValueSetBase) As Boolean
    End Function

    Protected Overridable Sub internalUpdateCachedInstance(ByVal rowNumber As Integer, ByVal parsedRow As ImportDetailValueSetBase)

    End Sub
#End Region

    Private Sub _processRow(ByVal row As Integer, ByVal parsedRow As ImportDetailValueSetBase)
        If Me._shouldGetNewCachedUniverseHierarchyInstance(parsedRow) Then
            Me._getNewCachedUniverseHierarchyInstance(row, parsedRow)
        End If
    End Sub

    Protected MustOverride Function createNewCellValueType() As ImportDetailValueSetBase
    Protected MustOverride Function getNewInstanceForCache(ByVal parsedRow As ImportDetailValueSetBase) As Object
    ''' <summary>
    ''' Unlike the key-based base class, creation receives no row number.
    ''' </summary>
    Protected MustOverride Function createNewCachedInstance(ByVal parsedRow As ImportDetailValueSetBase) As Object
    Protected MustOverride Sub parseImportRow(ByVal row As Integer, ByVal range As Range)

    ''' <summary>
    ''' Always True, so every non-blank row queries the cache and no instance is reused between
    ''' rows.
    ''' </summary>
    Private Function _shouldGetNewCachedUniverseHierarchyInstance(ByVal parsedRow As ImportDetailValueSetBase) As Boolean
        Return True
    End Function
    ''' <summary>
    ''' Always returns Nothing. The outcome is kept in cachedInstanceObject_ and reported
    ''' through the raised events.
    ''' </summary>
    Private Function _getNewCachedUniverseHierarchyInstance(ByVal row As Integer, ByVal parsedRow As ImportDetailValueSetBase) As Object
        ' Retrieve a new instance from the cache object (probably in UniverseCollector and cache it.
        Me.cachedInstanceObject_ = Me.getNewInstanceForCache(parsedRow)

        ' If the cached instance object is valid, you will compare it with the parsedObject.
        If Not Me.cachedInstanceObject_ Is Nothing Then
            ' Without update rights, the cached values are read back into this value set
            ' instead of being overwritten.
            If Me.canUpdate Then
                ' Update the cached instance object from the parsed row, if it is dirty.
                Me._updateCachedInstance(row, parsedRow)
            Else
                ' The cached instance object can't be updated.
                ' Just load the cached instance object into this value set.
                Me.internalLoadFromImportObject(Me.cachedInstanceObject_)
            End If
        Else
            ' There is no cached instance object discovered from the cache.
            ' Create a brand new instance object, if adding is allowed.
            If Me.canAdd Then _createNewCachedInstance(row, parsedRow)
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Order matters: the value is written before the second internalIsDirty call, so subclass
    ''' checks see the written value. ObjectUpdated is raised at most once, even when both steps
    ''' changed something.
    ''' </summary>
    Private Sub _updateCachedInstance(ByVal row As Integer, ByVal parsedRow As ImportDetailValueSetBase)
        Dim isInstanceObjectDirty As Boolean = False

        '' Check if the value from the imported cell is different from the value from the cached instance object.
        If Me.canUpdate Then
            If Me._isDirty(row, parsedRow) Then
                ' The values will only be different when trailing white spaces are temporarily removed for testing.
                ' Otherwise, the set value method will be called but it will not change the data inside.
                Me.internalValue.SetValue(parsedRow.internalValue, Me.valueValueObjectInstance(Me.cachedInstanceObject_))
                isInstanceObjectDirty = True
            End If
        End If

        ' Verify if the properties of the cachedInstanceObject are different now that the values have been checked and are stored in the value property.
        If Me.internalIsDirty(row, parsedRow) Then
            ' If the properties of the cachedInstanceObject are dirty on the current iteration of updating the cachedInstanceObject instance.
            internalUpdateCachedInstance(row, parsedRow)
            isInstanceObjectDirty = True
        End If

        ' Finally, load the parsedRow into the cachedInstanceObject!!!!
        Me.internalLoadFromImportObject(parsedRow, Me.cachedInstanceObject_)

        ' Here, we can raise an event to push performance up to a higher level.
        If isInstanceObjectDirty Then
            RaiseEvent ObjectUpdated(row, parsedRow, Me.cachedInstanceObject_, False, True, False)
        End If
    End Sub

    ''' <summary>
    ''' internalIsDirty is also consulted here when the value matches, so it can run twice for
    ''' one row through _updateCachedInstance.
    ''' </summary>
    Private Function _isDirty(ByVal rowNumber As Integer, ByVal parsedRow As ImportDetailValueSetBase) As Boolean
        Dim rc As Boolean = False

        ' Check if the value from the imported cell is different from the value from the cached instance object.
        If Me.canUpdate Then
            If Me.internalValue.IsDirty(parsedRow.internalValue, Me.cachedInstanceObject_) Then
                rc = True
            End If
        End If

        If Not rc Then
            ' This call checks for customized external checks.
            If Me.internalIsDirty(rowNumber, parsedRow) Then
                rc = True
            End If
        End If

        Return rc
    End Function

    Private Sub _createNewCachedInstance(ByVal row As Integer, ByVal parsedRow As ImportDetailValueSetBase)
        Me.cachedInstanceObject_ = Me.createNewCachedInstance(parsedRow)

        ' Load the parsedRow into the new cachedInstanceObject.
        Me.internalLoadFromImportObject(parsedRow, Me.cachedInstanceObject_)

        ' If the new instance object creation was successful, raise an event indicating an Add has been performed.
        RaiseEvent ObjectAdded(row, parsedRow, Me.cachedInstanceObject_, True, False, False)
    End Sub

    ''' <summary>
    ''' Subclass parsing runs before the base class loads from the same row.
    ''' </summary>
    Private Sub _parseFromImportRow(ByVal row As Integer, ByVal range As Range)
        Me.parseImportRow(row, range)
        MyBase.internalLoadFromImportRow(row, range)
    End Sub

#Region "Constructors"
    ''' <summary>
    ''' The flags given here decide later whether existing instances may be overwritten and
    ''' missing ones created.
    ''' </summary>
    Protected Sub New(ByVal value As ImportObjectValue, ByVal canUpdate As Boolean, ByVal canAdd As Boolean, ByVal canDelete As Boolean)
        MyBase.New(value, canUpdate, canAdd, canDelete)
    End Sub

    Private Sub New(ByVal value As ImportObjectValue)
        MyBase.New(value)
    End Sub
#End Region
    Public Event ObjectAdded As IProcessImportValueSet.ObjectModifiedEventHandler Implements IProcessImportValueSet.ObjectAdded
    Public Event ObjectUpdated As IProcessImportValueSet.ObjectModifiedEventHandler Implements IProcessImportValueSet.ObjectUpdated
    Public Event ObjectDeleted As IProcessImportValueSet.ObjectModifiedEventHandler Implements IProcessImportValueSet.ObjectDeleted
    Public Event ValidationError As IProcessImportValueSet.ValidationErrorEventHandler Implements IProcessImportValueSet.ValidationError

    <Obsolete("This event is only present to satisfy the IProcessImportValueSet interface. It is not meant to be used, as it will never be raised.", True)> _
    Public Event ObjectNameMismatch As IProcessImportValueSet.ObjectNameMismatchEventHandler Implements IProcessImportValueSet.ObjectNameMismatch
    <Obsolete("This event is only present to satisfy the IProcessImportValueSet interface. It is not meant to be used, as it will never be raised.", True)> _
    Public Event ObjectNotFound As IProcessImportValueSet.ObjectNotFoundEventHandler Implements IProcessImportValueSet.ObjectNotFound
    <Obsolete("This event is only present to satisfy the IProcessImportValueSet interface. It is not meant to be used, as it will never be raised.", True)> _
    Public Event ObjectFound As IProcessImportValueSet.ObjectFoundEventHandler Implements IProcessImportValueSet.ObjectFound
    <Obsolete("This event is only present to satisfy the IProcessImportValueSet interface. It is not meant to be used, as it will never be raised.", True)> _
    Public Event CreatedCachedUniverseHierarchyInstance As IProcessImportValueSet.CreatedCachedUniverseHierarchyInstanceEventHandler Implements IProcessImportValueSet.CreatedCachedUniverseHierarchyInstance
End Class
