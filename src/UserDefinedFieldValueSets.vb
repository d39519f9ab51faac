' Provides base classes that import user-defined fields as repeating columns, one column for each
' field defined in a global userDefinedFieldCollection. UserDefinedFieldValueSetsBase builds one
' item per global field, each item at the next column and all items sharing the parent given to
' the constructor. Each UserDefinedFieldValueSet reads its single cell and stores the text as the
' propertyValue of the field with the same id. That field lives in a collection supplied by the
' subclass and is added by id and name first. Subclasses supply createNewItem and
' getUserDefinedFieldsCollection.
Option Explicit On

Imports bpmn.udf

Friend MustInherit Class UserDefinedFieldValueSetsBase
    Inherits ImportCellValueSetMultipleOccurrencesBase

    ''' <summary>
    ''' Each field takes one column. With starting index 10 and three fields, the items read columns
    ''' 10, 11 and 12.
    ''' </summary>
    Private Const NUMBEROFUSERDEFINEDCOLUMNSFORAVALUESET As Integer = 1
    Private globalCollectionClassToBuildList_ As userDefinedFieldCollection = Nothing
    Private assignedParent_ As IProcessImportValueSet = Nothing

    ''' <summary>
    ''' Creates one item per global field, in the collection's index order. Each item is stored
    ''' under its OccuranceId and announced through ValueSetItemCreated only after it has been
    ''' added. The column then moves on and the occurrence count grows. The list is flagged as
    ''' initialized only after the loop, and the count is reset first so that a rebuild does not add
    ''' to the previous total.
    ''' </summary>
    Public Overrides Sub BuildCollection()
        Dim i As Integer
        Dim nextIndex As Integer
        Dim parent As IProcessImportValueSet
        Dim importUserDefinedFieldValueSet As ImportCellValueSetMultipleOccuranceItem
        Dim globalUserDefinedFieldInstance As userDefiniedField

        initializeList()
        nextIndex = internalInitializationValuesForList.StartingIndex
        parent = Me.Parent
        resetNumberOfOccurrences()

        For i = 0 To globalCollectionClassToBuildList_.count() - 1
            globalUserDefinedFieldInstance = globalCollectionClassToBuildList_.retrieveFromIndex(i)
            ' Items get the parent passed to the constructor, not Me.Parent.
            importUserDefinedFieldValueSet = CType(createNewItem(nextIndex, assignedParent_, globalUserDefinedFieldInstance), ImportCellValueSetMultipleOccuranceItem)
            addItemToList(importUserDefinedFieldValueSet.OccuranceId, importUserDefinedFieldValueSet)
            raiseValueSetItemCreated(importUserDefinedFieldValueSet)
            nextIndex += internalInitializationValuesForList.NumberOfColumnsInValueSet
            incrementNumberOfOccurrences()
        Next

        setListInitializedFlag()
    End Sub

    ''' <summary>
    ''' Binds a column to userDefiniedField.propertyValue for reading and writing.
    ''' </summary>
    Protected Function createUserDefinedFieldValueObject(ByVal valueColumnIndex As Integer) As ImportObjectValue
        Dim rb As ImportObjectValue

        rb = New ImportObjectValue(valueColumnIndex, GetType(userDefiniedField).GetProperty("propertyValue"))

        Return rb
    End Function

    Protected Overloads MustOverride Function createNewItem(ByVal nextIndex As Integer, ByVal parent As IProcessImportValueSet, ByVal globalUserDefinedField As userDefiniedField) As Object

    ''' <summary>
    ''' The base is given the field count at construction, and BuildCollection re-reads the count
    ''' when it loops. The collection must not be Nothing, because count() is called here.
    ''' </summary>
    Public Sub New(ByVal startingIndex As Integer, ByVal globalCollectionClassToBuildList As userDefinedFieldCollection, ByVal assignedParent As IProcessImportValueSet)
        MyBase.New(startingIndex, NUMBEROFUSERDEFINEDCOLUMNSFORAVALUESET, globalCollectionClassToBuildList.count())
        globalCollectionClassToBuildList_ = globalCollectionClassToBuildList
        assignedParent_ = assignedParent
    End Sub

End Class

Friend MustInherit Class UserDefinedFieldValueSet
    Inherits ImportCellValueSetMultipleOccuranceItem

    Private globalUserDefinedFieldInstance_ As userDefiniedField = Nothing

    Protected MustOverride Function getUserDefinedFieldsCollection() As userDefinedFieldCollection

    Protected ReadOnly Property internalGlobalUserDefinedFieldInstance() As userDefiniedField
        Get
            Return globalUserDefinedFieldInstance_
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the cell is empty or the subclass has no collection. Otherwise it adds
    ''' the field under the global field's id and name, retrieves it by id, and sets propertyValue
    ''' to the cell text.
    ''' </summary>
    Protected Overrides Function createNewCachedInstance(ByVal parsedRow As ImportDetailValueSetBase) As Object
        Dim rb As userDefiniedField = Nothing
        Dim udfValue As String
        Dim udfCollection As userDefinedFieldCollection

        udfCollection = getUserDefinedFieldsCollection()
        If (Not (parsedRow.Value.Value Is Nothing)) And Not (udfCollection Is Nothing) Then
            udfValue = parsedRow.Value.Value.ToString()

            'Add the udf value to the the collection
            udfCollection.addNewPropertyWithName(globalUserDefinedFieldInstance_.id, _
                                                globalUserDefinedFieldInstance_.propertyName)

            rb = udfCollection.retrieveFromId(globalUserDefinedFieldInstance_.id)
            rb.propertyValue = udfValue
        End If

        Return rb
    End Function

    ''' <summary>
    ''' Finds the existing field by the global field's id, or returns Nothing when there is no
    ''' collection.
    ''' </summary>
    Protected Overrides Function getNewInstanceForCache(ByVal parsedRow As ImportDetailValueSetBase) As Object
        Dim rb As userDefiniedField = Nothing
        Dim udfCollection As userDefinedFieldCollection

        udfCollection = getUserDefinedFieldsCollection()
        If Not (udfCollection Is Nothing) Then
            rb = udfCollection.retrieveFromId(globalUserDefinedFieldInstance_.id)
        End If

        Return rb
    End Function

    ''' <summary>
    ''' Values are read back from the cached userDefiniedField.
    ''' </summary>
    Protected Overrides Function getObjectWithPropertyToGetValueFrom() As Object
        'The value comes from the cached item
        Return CachedUniverseHierarchyInstance
    End Function

    ''' <summary>
    ''' Each item reads only its own value column from the row.
    ''' </summary>
    Protected Overrides Sub parseImportRow(ByVal row As Integer, ByVal range As Microsoft.Office.Interop.Excel.Range)
        internalValue.LoadFromImportRow(row, range)
    End Sub

    Public Sub New(ByVal userDefinedFieldValue As ImportObjectValue, ByVal globalUserDefinedFieldInstance As userDefiniedField)
        MyBase.New(userDefinedFieldValue, True, True, False)
        globalUserDefinedFieldInstance_ = globalUserDefinedFieldInstance
    End Sub

End Class
