' Keeps an ordered list of item objects, one for each repeated group of columns in a spreadsheet
' heading row, and passes each import row through all of them. The constructor only stores the
' scan settings. BuildCollection must be called next: it walks the heading row, creates items
' through the subclass factory, chains each item to the one before it and releases the heading
' range. After that, LoadFromImportRow, the dirty check and the cache update loop over the items
' in creation order. The id of the last item that got a filled key is remembered for
' LastSuccessfulItemProcessed.
Imports Microsoft.VisualBasic
Imports Microsoft.Office.Interop
Imports System.Collections


Friend MustInherit Class ImportCellKeyValueSetMultipleOccurrencesBase
    Implements IProcessImportValueSet


    Private parent_ As IProcessImportValueSet = Nothing
    ''' <summary>
    ''' Stays -1 until BuildCollection runs; after that it holds the number of groups found, which
    ''' equals the item count.
    ''' </summary>
    Private numberOfOccurrences_ As Integer = -1
    Private columnHeadingNameUsed_ As String = Nothing
    Private items_ As Specialized.ListDictionary = Nothing
    ''' <summary>
    ''' Set only when BuildCollection completes the scan; the assertions in the members below check
    ''' it.
    ''' </summary>
    Private listInitialized_ As Boolean = False

    Private exitOnInvalidKey_ As Boolean = False
    ''' <summary>
    ''' Holds the scan settings between the constructor and BuildCollection; because it is a
    ''' structure, assigning Nothing resets it to default field values rather than leaving a null
    ''' reference.
    ''' </summary>
    Private initializationValuesForList_ As initializationValuesForList = Nothing

    ''' <summary>
    ''' Stays Guid.Empty until a row fills an item's key; item ids come from Guid.NewGuid, so in
    ''' that state LastSuccessfulItemProcessed finds no entry and returns Nothing.
    ''' </summary>
    Private keyOfLastSuccessfulRowProcessed_ As Guid = Guid.Empty

#Region " Create new item "
    ''' <summary>
    ''' Builds the item whose columns begin at startingIndex; parent is the previously created item,
    ''' or this list's parent for the first one.
    ''' </summary>
    Protected MustOverride Function createNewItem(ByVal startingIndex As Integer, ByVal parent As IProcessImportValueSet) As ImportCellKeyValueSetMultipleOccuranceItem
#End Region

#Region " Events Auxiliary "
    ''' <summary>
    ''' Raised once per item during BuildCollection, right after the item is added, so listeners can
    ''' attach to each occurrence.
    ''' </summary>
    Public Event ValueSetItemCreated(ByVal item As Object)
#End Region

#Region " Events "
    Public Event ObjectNotFound As IProcessImportValueSet.ObjectNotFoundEventHandler Implements IProcessImportValueSet.ObjectNotFound
    Public Event ObjectFound As IProcessImportValueSet.ObjectFoundEventHandler Implements IProcessImportValueSet.ObjectFound
    Public Event ObjectAdded As IProcessImportValueSet.ObjectModifiedEventHandler Implements IProcessImportValueSet.ObjectAdded
    Public Event ObjectUpdated As IProcessImportValueSet.ObjectModifiedEventHandler Implements IProcessImportValueSet.ObjectUpdated
    Public Event ObjectDeleted As IProcessImportValueSet.ObjectModifiedEventHandler Implements IProcessImportValueSet.ObjectDeleted
    Public Event ObjectNameMismatch As IProcessImportValueSet.ObjectNameMismatchEventHandler Implements IProcessImportValueSet.ObjectNameMismatch
    Public Event CreatedCachedUniverseHierarchyInstance As IProcessImportValueSet.CreatedCachedUniverseHierarchyInstanceEventHandler Implements IProcessImportValueSet.CreatedCachedUniverseHierarchyInstance
    Public Event ValidationError As IProcessImportValueSet.ValidationErrorEventHandler Implements IProcessImportValueSet.ValidationError
#End Region

#Region "Public Interface"

#Region "Properties"
    Public ReadOnly Property Parent() As IProcessImportValueSet
        Get
            Return Me.parent_
        End Get
    End Property

    Public ReadOnly Property CachedUniverseHierarchyInstance() As Object
        Get
            Debug.Assert(False, "This method is not to be called. It does nothing. The ImportCellKeyValueSetMultipleOccuranceItem instances in the list have this property and those are what you should use.")
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property NumberOfOccurrences() As Integer
        Get
            Debug.Assert(Me.listInitialized_, "BuildCollection() must be called before the list can be used.")
            Return Me.numberOfOccurrences_
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Debug.Assert(Me.listInitialized_, "BuildCollection() must be called before the list can be used.")
            Return Me.items_.Count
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
    ''' This list has no key of its own; the keys are held by the items.
    ''' </summary>
    Public ReadOnly Property KeyValueObject() As ImportObjectValueSetKey Implements IProcessImportValueSet.KeyValueObject
        Get
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Looks up the remembered Guid in items_ and returns that entry, or Nothing when no row has
    ''' filled a key yet or the entry is not an item.
    ''' </summary>
    Public ReadOnly Property LastSuccessfulItemProcessed() As ImportCellKeyValueSetMultipleOccuranceItem
        Get
            Debug.Assert(Me.listInitialized_, "BuildCollection() must be called before the list can be used.")
            Dim rValue As ImportCellKeyValueSetMultipleOccuranceItem = Nothing

            If Not Me.items_ Is Nothing Then

                If Me.items_.Contains(Me.keyOfLastSuccessfulRowProcessed_) Then

                    Dim item As Object = Me.items_(keyOfLastSuccessfulRowProcessed_)

                    If Not item Is Nothing Then

                        If TypeOf (item) Is ImportCellKeyValueSetMultipleOccuranceItem Then

                            rValue = CType(item, ImportCellKeyValueSetMultipleOccuranceItem)

                        End If

                    End If

                End If

            End If

            Return rValue

        End Get
    End Property


#End Region

#Region "Methods"

    Public Function GetEnumerator() As System.Collections.IEnumerator
        Debug.Assert(Me.listInitialized_, "BuildCollection() must be called before the list can be used.")
        Return Me.items_.GetEnumerator

    End Function

    ''' <summary>
    ''' Hands the same row and range to each item in creation order and collects whatever each one
    ''' returns, Nothing included, so the result has one slot per item in the same positions. With
    ''' three items where only the first two return a filled key, the stored id ends up as the
    ''' second item's.
    ''' </summary>
    Public Overridable Function LoadFromImportRow(ByVal row As Integer, ByVal range As Microsoft.Office.Interop.Excel.Range) As Object Implements IProcessImportValueSet.LoadFromImportRow
        Debug.Assert(Me.listInitialized_, "BuildCollection() must be called before the list can be used.")
        Dim returnItems As New ArrayList

        Dim enum_ As IDictionaryEnumerator = items_.GetEnumerator

        While enum_.MoveNext

            Dim item As ImportCellKeyValueSetMultipleOccuranceItem = CType(enum_.Value, ImportCellKeyValueSetMultipleOccuranceItem)

            Dim returnItem As Object = item.LoadFromImportRow(row, range)
            returnItems.Add(returnItem)

            If Not returnItem Is Nothing Then

                If TypeOf (returnItem) Is ImportCellKeyValueSetMultipleOccuranceItem Then

                    Dim realItem As ImportCellKeyValueSetMultipleOccuranceItem = CType(returnItem, ImportCellKeyValueSetMultipleOccuranceItem)

                    ' Trim makes a key cell holding only spaces count as empty; the id stored is
                    ' the looping item's, not the returned object's.
                    If realItem.IPCode.Value.Trim <> String.Empty Then

                        Me.keyOfLastSuccessfulRowProcessed_ = item.OccuranceId

                    End If

                End If

            End If

        End While

        Return CType(returnItems.ToArray(GetType(ImportCellKeyValueSetMultipleOccuranceItem)), ImportCellKeyValueSetMultipleOccuranceItem())

    End Function


    ''' <summary>
    ''' Scans the heading row from StartingIndex in steps of NumberOfColumnsInValueSet and creates
    ''' one item for each position whose heading equals the configured name; the first mismatch ends
    ''' the scan. Example: start 5, step 3, matching headings at 5, 8 and 11 but not at 14 give
    ''' three items.
    ''' </summary>
    Public Overridable Sub BuildCollection()
        Me.items_ = New Specialized.ListDictionary

        Try


            Me.columnHeadingNameUsed_ = Me.initializationValuesForList_.ColumnHeadingNameToDetermineOccurrences
            Dim startingIndex As Integer = Me.initializationValuesForList_.StartingIndex
            ' Each new item gets the previous one as its parent, so the items form a chain that
            ' starts at this list's parent.
            Dim lastItem As IProcessImportValueSet = Me.parent_
            Me.numberOfOccurrences_ = 0

            While startingIndex <> -1

                Dim columnHeadingValueObject As New ImportObjectValue(startingIndex, Nothing)

                ' Reads the heading cell in row 1 of the heading range at the current column.
                columnHeadingValueObject.LoadFromImportRow(1, Me.initializationValuesForList_.ColumnHeadingRange)

                Dim ColumnHeadingValue As String = CStr(columnHeadingValueObject.Value)

                ' Plain string comparison with no trimming, so a heading with extra spaces ends
                ' the scan.
                If ColumnHeadingValue = Me.columnHeadingNameUsed_ Then

                    Dim newItem As ImportCellKeyValueSetMultipleOccuranceItem = Me.createNewItem(startingIndex, lastItem)
                    Me.items_.Add(newItem.OccuranceId, newItem)

                    RaiseEvent ValueSetItemCreated(newItem)

                    lastItem = newItem
                    startingIndex = startingIndex + Me.initializationValuesForList_.NumberOfColumnsInValueSet
                    Me.numberOfOccurrences_ = Me.numberOfOccurrences_ + 1

                Else

                    ' -1 is the loop's stop marker.
                    startingIndex = -1

                End If

            End While

            ' Disposing hands the heading range to generalExcelFunctions.NAR and clears it, so the
            ' sheet is no longer referenced after the scan.
            Me.listInitialized_ = True
            Me.initializationValuesForList_.Dispose()
            Me.initializationValuesForList_ = Nothing

        Finally
            ' Runs whether or not an exception was thrown, so the heading range is handed over for
            ' release even when item creation fails.
            If Not Me.initializationValuesForList_.IsDisposed Then
                Me.initializationValuesForList_.Dispose()
                Me.initializationValuesForList_ = Nothing
            End If
        End Try

    End Sub

#End Region

#Region "Constructor"

    Public Sub New(ByVal startingIndex As Integer, ByVal columnHeadingNameToDetermineOccurrences As String, ByVal numberOfColumnsInValueSet As Integer, ByVal columnHeadingRange As Excel.Range)
        MyBase.New()


        ' Assigning Nothing gives the structure default values, and then the four settings are
        ' filled in; nothing is read from the sheet until BuildCollection.
        Me.initializationValuesForList_ = Nothing
        Me.initializationValuesForList_.StartingIndex = startingIndex
        Me.initializationValuesForList_.ColumnHeadingNameToDetermineOccurrences = columnHeadingNameToDetermineOccurrences
        Me.initializationValuesForList_.NumberOfColumnsInValueSet = numberOfColumnsInValueSet
        Me.initializationValuesForList_.ColumnHeadingRange = columnHeadingRange

    End Sub
#End Region

#End Region

#Region "Private Implementation"

#Region "Properties"
    ''' <summary>
    ''' The only way to set the list's parent; the constructor leaves it Nothing, so it must be set
    ''' before BuildCollection for the first item to receive a parent.
    ''' </summary>
    Protected Overridable Property internalParent() As IProcessImportValueSet
        Get
            Return Me.parent_
        End Get
        Set(ByVal value As IProcessImportValueSet)
            Me.parent_ = value
        End Set
    End Property

    Protected Property internalKeyOfLastSuccessfulItemProcessed() As Guid
        Get
            Return Me.keyOfLastSuccessfulRowProcessed_
        End Get
        Set(ByVal value As Guid)
            Me.keyOfLastSuccessfulRowProcessed_ = value
        End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Updates only the items whose own dirty check reports a change for this row; clean items are
    ''' left as they are.
    ''' </summary>
    Protected Overridable Sub internalUpdateCachedInstance(ByVal rowNumber As Integer, ByVal parsedRow As ImportCellKeyValueSetBase)
        Debug.Assert(Me.listInitialized_, "BuildCollection() must be called before the list can be used.")

        For Each entry As DictionaryEntry In Me.items_

            Dim item As ImportCellKeyValueSetMultipleOccuranceItem = CType(entry.Value, ImportCellKeyValueSetMultipleOccuranceItem)

            If item.IsDirty(rowNumber, parsedRow) Then
                item.UpdateCachedInstance(rowNumber, parsedRow)
            End If

        Next

    End Sub

    ''' <summary>
    ''' Returns True as soon as one item reports dirty, and the remaining items are not asked; an
    ''' empty list gives False.
    ''' </summary>
    Protected Overridable Function internalIsDirty(ByVal rowNumber As Integer, ByVal parsedRow As ImportCellKeyValueSetBase) As Boolean
        Debug.Assert(Me.listInitialized_, "BuildCollection() must be called before the list can be used.")
        Dim returnValue As Boolean = False

        For Each entry As DictionaryEntry In Me.items_

            Dim item As ImportCellKeyValueSetMultipleOccuranceItem = CType(entry.Value, ImportCellKeyValueSetMultipleOccuranceItem)

            If item.IsDirty(rowNumber, parsedRow) Then
                returnValue = True
                Exit For
            End If

        Next

        Return returnValue

    End Function

    ''' <summary>
    ''' Holds the scan settings and owns the heading range until Dispose releases it.
    ''' </summary>
    Private Structure initializationValuesForList
        Implements IDisposable

        Public ColumnHeadingNameToDetermineOccurrences As String
        Public StartingIndex As Integer
        Private columnHeadingRange_ As Excel.Range

        Public NumberOfColumnsInValueSet As Integer

        Public Property ColumnHeadingRange() As Excel.Range
            Get
                Return Me.columnHeadingRange_
            End Get
            Set(ByVal Value As Excel.Range)
                Me.columnHeadingRange_ = Value
                ' Assigning a range marks the settings as not disposed, so a later Dispose will
                ' release it.
                Me.isDisposed_ = False
            End Set
        End Property


        Private isDisposed_ As Boolean
        Public ReadOnly Property IsDisposed() As Boolean
            Get
                Return Me.isDisposed_
            End Get
        End Property

        Private Sub _cleanupInstance()
            If Not Me.columnHeadingRange_ Is Nothing Then
                generalExcelFunctions.NAR(Me.columnHeadingRange_)
                Me.columnHeadingRange_ = Nothing
            End If
        End Sub

        Public Sub Dispose() Implements System.IDisposable.Dispose

            ' The flag makes a second Dispose call do nothing.
            If Not Me.isDisposed_ Then
                _cleanupInstance()
                Me.isDisposed_ = True
            End If

            GC.SuppressFinalize(Me)

        End Sub

        Protected Overrides Sub Finalize()
            _cleanupInstance()
        End Sub

    End Structure


#End Region
#End Region
End Class
