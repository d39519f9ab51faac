''' <summary>
''' Holds a fixed number of repeated value-set occurrences laid out side by side in an import row,
''' and drives them as one IProcessImportValueSet. The constructor only records the starting column,
''' the width of one occurrence and how many to create. BuildCollection must run next: it creates
''' each item through the subclass's createNewItem, chains each item's parent to the previous one,
''' and raises ValueSetItemCreated. Count, NumberOfOccurrences, GetEnumerator and LoadFromImportRow
''' assert that the list was built. The protected helpers let an overriding BuildCollection repeat
''' those steps itself.
''' </summary>
Friend MustInherit Class ImportCellValueSetMultipleOccurrencesBase
    'HAS a collection of ImportCellValueSetMultipleOccuranceItem's
    Implements IProcessImportValueSet

    ''' <summary>
    ''' Parent handed to the first item built; each later item gets the item before it as its parent
    ''' instead.
    ''' </summary>
    Private parent_ As IProcessImportValueSet = Nothing
    ReadOnly Property Parent() As IProcessImportValueSet
        Get
            Return parent_
        End Get
    End Property

    ReadOnly Property CachedUniverseHierarchyInstance() As Object
        Get
            Debug.Assert(False, "This method is not to be called. It does nothing. The ImportCellKeyValueSetMultipleOccuranceItem instances in the list have this property and those are what you should use.")
            Return Nothing
        End Get
    End Property

    'Has a collection of ImportObjectValue's... those are likely a part of the 
    '  CellValueSets of the ImportCellKeyValueSetMultipleOccuranceItem's.

    Private numberOfOccurrences_ As Integer = -1
    ''' <summary>
    ''' Reads -1 until BuildCollection runs, then the number of items it created.
    ''' </summary>
    ReadOnly Property NumberOfOccurrences() As Integer
        Get
            Debug.Assert(listInitialized_, "BuildCollection() must be called before the list can be used.")
            Return numberOfOccurrences_
        End Get
    End Property

    ''' <summary>
    ''' Items are keyed by each item's OccuranceId, and ListDictionary enumerates in insertion
    ''' order, so enumeration follows column order. The field stays Nothing until BuildCollection or
    ''' initializeList runs, so Count or enumeration before that fails once the assertion is not
    ''' enforced.
    ''' </summary>
    Private items_ As System.Collections.Specialized.ListDictionary = Nothing
    ReadOnly Property Count() As Integer
        Get
            Debug.Assert(listInitialized_, "BuildCollection() must be called before the list can be used.")
            Return items_.Count
        End Get
    End Property

    ''' <summary>
    ''' Set only by BuildCollection or setListInitializedFlag; the assertions in the accessors check
    ''' it.
    ''' </summary>
    Private listInitialized_ As Boolean = False
    Private exitOnInvalidKey_ As Boolean = False
    Property ExitOnInvalidKey() As Boolean Implements IProcessImportValueSet.ExitOnInvalidKey
        Get
            Return exitOnInvalidKey_
        End Get
        Set(ByVal Value As Boolean)
            exitOnInvalidKey_ = Value
        End Set
    End Property

    ReadOnly Property KeyValueObject() As ImportObjectValueSetKey _
    Implements IProcessImportValueSet.KeyValueObject
        Get
            ' The collection has no key column of its own, so no key object is exposed.
            Return Nothing
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator
        Debug.Assert(listInitialized_, "BuildCollection() must be called before the list can be used.")
        Return items_.GetEnumerator
    End Function

    ''' <summary>
    ''' Passes the same row and range to every item in insertion order. Each item reads only its own
    ''' columns because its starting index was offset when it was built.
    ''' </summary>
    Public Overridable Function LoadFromImportRow(ByVal row As Integer, ByVal range As Microsoft.Office.Interop.Excel.Range) As Object Implements IProcessImportValueSet.LoadFromImportRow
        Debug.Assert(listInitialized_, "BuildCollection() must be called before the list can be used.")
        Dim dictionaryEntry As System.Collections.DictionaryEntry
        Dim cellValueSetMultipleOccuranceItem As ImportCellValueSetMultipleOccuranceItem

        Dim enumerator As System.Collections.IDictionaryEnumerator = items_.GetEnumerator
        While enumerator.MoveNext
            dictionaryEntry = enumerator.Current
            cellValueSetMultipleOccuranceItem = CType(dictionaryEntry.Value, ImportCellValueSetMultipleOccuranceItem)
            cellValueSetMultipleOccuranceItem.LoadFromImportRow(row, range)
        End While
    End Function

    ''' <summary>
    ''' Called once per occurrence by BuildCollection with that occurrence's first column and the
    ''' parent it should hang under.
    ''' </summary>
    Protected MustOverride Function createNewItem(ByVal startingIndex As Integer, ByVal parent As IProcessImportValueSet) As ImportCellValueSetMultipleOccuranceItem

    ''' <summary>
    ''' Snapshot of the constructor arguments that BuildCollection reads.
    ''' </summary>
    Friend Structure initializationValuesForList
        Public StartingIndex As Integer
        Public NumberOfColumnsInValueSet As Integer
        Public NumberOfItemsToCreate As Integer
    End Structure
    Private initializationValuesForList_ As initializationValuesForList = Nothing

    Protected Overridable Property internalParent() As IProcessImportValueSet
        Get
            Return parent_
        End Get
        Set(ByVal value As IProcessImportValueSet)
            parent_ = value
        End Set
    End Property

    ''' <summary>
    ''' Returns a copy because the structure is a value type, so changing the result does not alter
    ''' what BuildCollection uses.
    ''' </summary>
    Protected ReadOnly Property internalInitializationValuesForList() As initializationValuesForList
        Get
            Return initializationValuesForList_
        End Get
    End Property

    ''' <summary>
    ''' Calling this again discards the previous items and count and starts from a new dictionary. A
    ''' NumberOfItemsToCreate of zero or less leaves the list empty but still marks it built.
    ''' </summary>
    Public Overridable Sub BuildCollection()

        items_ = New System.Collections.Specialized.ListDictionary
        Dim lastCellValueSet As ImportCellValueSetMultipleOccuranceItem
        Dim startingIndex As Integer = initializationValuesForList_.StartingIndex
        Dim currentParent As IProcessImportValueSet = parent_
        numberOfOccurrences_ = 0
        ' NumberOfItemsToCreate items are built. With StartingIndex 10, 4 columns and
        ' NumberOfItemsToCreate 2, items start at columns 10 and 14, and NumberOfOccurrences
        ' ends at 2.
        For i As Integer = 0 To initializationValuesForList_.NumberOfItemsToCreate - 1
            lastCellValueSet = createNewItem(startingIndex, currentParent)
            ' Each Guid is new, so ListDictionary.Add does not meet a duplicate key here.
            items_.Add(lastCellValueSet.OccuranceId, lastCellValueSet)
            ' Raised once per item, in creation order, before the list is marked built.
            RaiseEvent ValueSetItemCreated(lastCellValueSet)
            ' Chains the next occurrence under this one.
            currentParent = lastCellValueSet

            startingIndex += initializationValuesForList_.NumberOfColumnsInValueSet
            numberOfOccurrences_ += 1
        Next

        listInitialized_ = True
    End Sub

    ''' <summary>
    ''' Together with the helpers below, this lets a subclass that overrides BuildCollection rebuild
    ''' the list step by step. addItemToList needs this called first, since items_ is Nothing until
    ''' then.
    ''' </summary>
    Protected Sub initializeList()
        items_ = New System.Collections.Specialized.ListDictionary
    End Sub

    Protected Sub addItemToList(ByVal key As Object, ByVal item As ImportCellValueSetMultipleOccuranceItem)
        items_.Add(key, item)
    End Sub

    Protected Sub resetNumberOfOccurrences()
        numberOfOccurrences_ = 0
    End Sub

    Protected Sub incrementNumberOfOccurrences()
        numberOfOccurrences_ += 1
    End Sub

    Protected Sub raiseValueSetItemCreated(ByVal itemCreated As Object)
        RaiseEvent ValueSetItemCreated(itemCreated)
    End Sub

    ''' <summary>
    ''' Must be called at the end of an overriding build, or every accessor's assertion fails.
    ''' </summary>
    Protected Sub setListInitializedFlag()
        listInitialized_ = True
    End Sub

    Public Delegate Sub ValueSetItemCreatedEventHandler(ByVal item As Object)
    Public Event ValueSetItemCreated As ImportCellValueSetMultipleOccurrencesBase.ValueSetItemCreatedEventHandler
    Public Event ObjectAdded As IProcessImportValueSet.ObjectModifiedEventHandler Implements IProcessImportValueSet.ObjectAdded
    Public Event ObjectUpdated As IProcessImportValueSet.ObjectModifiedEventHandler Implements IProcessImportValueSet.ObjectUpdated
    Public Event ObjectDeleted As IProcessImportValueSet.ObjectModifiedEventHandler Implements IProcessImportValueSet.ObjectDeleted
    Public Event ValidationError As IProcessImportValueSet.ValidationErrorEventHandler Implements IProcessImportValueSet.ValidationError
    ''' <summary>
    ''' Obsolete with the error flag set to True, so any code that references this event fails to
    ''' compile.
    ''' </summary>
    <Obsolete("This event is only present to satisfy the IProcessImportValueSet interface. It is not meant to be used, as it will never be raised.", True)> _
    Public Event ObjectNotFound As IProcessImportValueSet.ObjectNotFoundEventHandler Implements IProcessImportValueSet.ObjectNotFound
    <Obsolete("This event is only present to satisfy the IProcessImportValueSet interface. It is not meant to be used, as it will never be raised.", True)> _
    Public Event ObjectFound As IProcessImportValueSet.ObjectFoundEventHandler Implements IProcessImportValueSet.ObjectFound
    <Obsolete("This event is only present to satisfy the IProcessImportValueSet interface. It is not meant to be used, as it will never be raised.", True)> _
    Public Event ObjectNameMismatch As IProcessImportValueSet.ObjectNameMismatchEventHandler Implements IProcessImportValueSet.ObjectNameMismatch
    <Obsolete("This event is only present to satisfy the IProcessImportValueSet interface. It is not meant to be used, as it will never be raised.", True)> _
    Public Event CreatedCachedUniverseHierarchyInstance As IProcessImportValueSet.CreatedCachedUniverseHierarchyInstanceEventHandler Implements IProcessImportValueSet.CreatedCachedUniverseHierarchyInstance

    ''' <summary>
    ''' Only stores the layout; no items exist until BuildCollection is called.
    ''' </summary>
    Public Sub New(ByVal startingIndex As Integer, ByVal numberOfColumnsInValueSet As Integer, ByVal numberOfItemsToCreate As Integer)
        MyBase.New()

        initializationValuesForList_ = New initializationValuesForList
        initializationValuesForList_.StartingIndex = startingIndex
        initializationValuesForList_.NumberOfColumnsInValueSet = numberOfColumnsInValueSet
        initializationValuesForList_.NumberOfItemsToCreate = numberOfItemsToCreate

    End Sub
End Class
