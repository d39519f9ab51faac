''' <summary>
''' Base for a detail value set that sits under whichever item its TaskSubProcesses parent processed
''' last, carrying a list of detail columns beside its key, name and description. Parsing loads the
''' detail columns first and then the key and name columns. Dirty checks and updates go column by
''' column, using each column's property info when it has one and otherwise falling back to
''' overridable methods that throw unless a subclass implements them. A parsed row's columns are
''' matched to this set's columns by list position, derived from the last detail column's index.
''' Subclasses supply the cached object and fresh value-set copies through the abstract factories.
''' </summary>
Friend MustInherit Class ImportDetailValueSet
    'HAS a TaskSubProcesses
    '---------
    'IMPLEMENTS - IProcessImportValueSet's items dealing with TaskSubProcess
    'IMPLEMENTS - ImportCellKeyValueSetBase's abstract functions
    Inherits ImportCellKeyValueSetBase

    Private parent_ As TaskSubProcesses = Nothing
    Protected MustOverride Function createNewDetailCachedInstance(ByVal parsedRow As ImportCellKeyValueSetBase) As Object
    Protected MustOverride Function getDetailCachedInstance(ByVal parsedRow As ImportCellKeyValueSetBase) As Object
    Protected MustOverride Function createNewDetailValueSetInstance() As ImportDetailValueSet

    ''' <summary>
    ''' Reads the parent's LastSuccessfulItemProcessed on every access, so the effective parent
    ''' moves as the parent processes rows; it cannot be assigned.
    ''' </summary>
    Protected Overrides Property internalParent() As Object
        Get
            Return parent_.LastSuccessfulItemProcessed
        End Get
        Set(ByVal Value As Object)
            Throw New NotSupportedException("Setting the internal parent is not supported")
        End Set
    End Property

    Protected ReadOnly Property internalParentAsTaskSubProcessItem() As TaskSubProcessItem
        Get
            Return parent_.LastSuccessfulItemProcessed
        End Get
    End Property

    Protected ReadOnly Property internalParentAsTaskSubProcesses() As TaskSubProcesses
        Get
            Return parent_
        End Get
    End Property
    '--------
    Private detailColumns_ As System.Collections.ArrayList = Nothing
    ''' <summary>
    ''' Detail columns are looked up later by position, so the order of these calls fixes which
    ''' parsed value each column is paired with.
    ''' </summary>
    Protected Sub [add](ByVal detailColumn As ImportObjectValue)
        detailColumns_.Add(detailColumn)
    End Sub
    ''' <summary>
    ''' Casts the parsed row to ImportDetailValueSet, so it must be one, and reads that row's detail
    ''' column at the given list position.
    ''' </summary>
    Protected Function getDetailImportValueObjectForDetailColumnIndex(ByVal columnIndex As Integer, ByVal parsedRowToRetrieveImportValueObjectFrom As ImportCellKeyValueSetBase) As ImportObjectValue
        Return CType(parsedRowToRetrieveImportValueObjectFrom, ImportDetailValueSet).getDetailImportValueObjectForDetailColumnIndex(columnIndex)
    End Function
    ''' <summary>
    ''' columnIndex here is a list position, not a sheet column; a value outside 0 to Count - 1
    ''' makes ArrayList raise ArgumentOutOfRangeException.
    ''' </summary>
    Protected Function getDetailImportValueObjectForDetailColumnIndex(ByVal columnIndex As Integer) As ImportObjectValue
        Return CType(detailColumns_.Item(columnIndex), ImportObjectValue)
    End Function
    ''' <summary>
    ''' Used for detail columns without property info when the cached instance is updated from a
    ''' parsed row; a subclass with such columns must override it.
    ''' </summary>
    Protected Overridable Sub setDetailColumnValue(ByVal rowNumber As Integer, ByVal parsedRow As ImportCellKeyValueSetBase, ByVal detailObjectValue As ImportObjectValue)
        Throw New NotImplementedException("You must implement the setDetailColumnValue(ByVal rowNumber As Integer, ByVal parsedRow As ImportCellKeyValueSetBase, ByVal detailObjectValue As ImportObjectValue) method.")
    End Sub
    ''' <summary>
    ''' Counterpart for the one-argument update path, which createNewCachedInstance uses for columns
    ''' without property info.
    ''' </summary>
    Protected Overridable Sub setDetailColumnValue(ByVal cachedInstance As Object, ByVal detailObjectValue As ImportObjectValue)
        Throw New NotImplementedException("You must implement the setDetailColumnValue(ByVal cachedInstance As Object, ByVal detailObjectValue As ImportObjectValue) method.")
    End Sub
    ''' <summary>
    ''' Dirty check for columns without property info; it is reached only while no earlier column
    ''' has been found dirty.
    ''' </summary>
    Protected Overridable Function internalIsDetailDirty(ByVal rowNumber As Integer, ByVal parsedRow As ImportCellKeyValueSetBase, ByVal detailObjectValue As ImportObjectValue) As Boolean
        Throw New NotImplementedException("You must implement the internalIsDetailDirty(ByVal rowNumber As Integer, ByVal parsedRow As ImportCellKeyValueSetBase, ByVal detailObjectValue As ImportObjectValue) As Boolean method.")
    End Function
    '****************************************************************************
    Protected Overrides Sub parseImportRow(ByVal row As Integer, ByVal range As Microsoft.Office.Interop.Excel.Range)
        'Detail Columns
        '-----------------
        For Each detailObjectValue As ImportObjectValue In detailColumns_
            ' Each detail column reads its own cell from the row before the key and name are
            ' loaded.
            detailObjectValue.LoadFromImportRow(row, range)
        Next

        'Detail's Key/Name Columns
        '-----------------
        internalLoadFromImportRow(row, range)
    End Sub

    ''' <summary>
    ''' The new object gets its detail values from this set's own columns through the
    ''' single-argument internalUpdateCachedInstance, not from parsedRow's columns; parsedRow only
    ''' reaches the subclass factory.
    ''' </summary>
    Protected Overrides Function createNewCachedInstance(ByVal row As Integer, ByVal parsedRow As ImportCellKeyValueSetBase) As Object
        'build cached instance.. it should be fully populated
        Dim newCachedInstanceObject As Object = createNewDetailCachedInstance(parsedRow)

        'now, update the cached instance with the values from the parsedRow
        internalUpdateCachedInstance(newCachedInstanceObject)

        'return the newCachedInstanceObject
        Return newCachedInstanceObject
    End Function
    Protected Overrides Function getNewInstanceForCache(ByVal parsedRow As ImportCellKeyValueSetBase) As Object
        'be sure to only return a NEW BLANK instance of the detailobjectValue
        'The detailObjectValue's CachedUniverseHierarchyInstance property will have to be set
        '  later on, when the ImportCellKeyValueSetBase.CachedUniverseHierarchyInstance property
        '  is set
        Return getDetailCachedInstance(parsedRow)
    End Function
    ''' <summary>
    ''' Returns False when there are no detail columns, and True as soon as one column differs,
    ''' skipping the rest.
    ''' </summary>
    Protected Overrides Function internalIsDirty(ByVal rowNumber As Integer, ByVal parsedRow As ImportCellKeyValueSetBase) As Boolean
        'Detail Columns ... propagate
        '---------------
        Dim detailsHaveChanged As Boolean = False
        If detailColumns_ IsNot Nothing Then
            If detailColumns_.Count > 0 Then
                Dim lastDetailColumnColumnIndex As Integer = _getLastDetailColumnsColumnIndex()
                For Each detailObjectValue As ImportObjectValue In detailColumns_
                    If detailObjectValue.HasPropertyInfo Then
                        ' The position is the last detail column's index minus this column's
                        ' index. With columns added at 5, 6 and 7, the last index is 7, so column
                        ' 5 is compared with the parsed row's entry at position 2 and column 7
                        ' with position 0.
                        If detailObjectValue.IsDirty( _
                            getDetailImportValueObjectForDetailColumnIndex( _
                                lastDetailColumnColumnIndex - detailObjectValue.ColumnIndex _
                                , parsedRow), CachedUniverseHierarchyInstance _
                        ) Then
                            detailsHaveChanged = True
                            Exit For
                        End If
                    Else
                        If internalIsDetailDirty(rowNumber, parsedRow, detailObjectValue) Then
                            detailsHaveChanged = True
                            Exit For
                        End If
                    End If
                Next
            End If
        End If

        Return detailsHaveChanged
    End Function
    ''' <summary>
    ''' Writes values into CachedUniverseHierarchyInstance, taking each one from parsedRow at the
    ''' position worked out as in internalIsDirty.
    ''' </summary>
    Protected Overrides Sub internalUpdateCachedInstance(ByVal rowNumber As Integer, ByVal parsedRow As ImportCellKeyValueSetBase)
        'the detail's key/name columns are handled in ImportCellKeyValueSetBase.UpdateCachedInstance()
        'all that is needed here is to set the value of this detail's associated attibute for each
        '  of the detailColumns_
        For Each detailObjectValue As ImportObjectValue In detailColumns_
            If detailObjectValue.HasPropertyInfo Then
                Dim lastDetailColumnColumnIndex As Integer = _getLastDetailColumnsColumnIndex()
                detailObjectValue.SetValue( _
                    getDetailImportValueObjectForDetailColumnIndex( _
                        lastDetailColumnColumnIndex - detailObjectValue.ColumnIndex _
                        , parsedRow), CachedUniverseHierarchyInstance)
            Else
                setDetailColumnValue(rowNumber, parsedRow, detailObjectValue)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Same loop as the overload above, but it reads from this set's own detail columns and writes
    ''' into the object passed in.
    ''' </summary>
    Protected Overrides Sub internalUpdateCachedInstance(ByVal cachedInstance As Object)
        'the detail's key/name columns are handled in ImportCellKeyValueSetBase.UpdateCachedInstance()
        'all that is needed here is to set the value of this detail's associated attibute for each
        '  of the detailColumns_
        For Each detailObjectValue As ImportObjectValue In detailColumns_
            If detailObjectValue.HasPropertyInfo Then
                Dim lastDetailColumnColumnIndex As Integer = _getLastDetailColumnsColumnIndex()
                detailObjectValue.SetValue( _
                    getDetailImportValueObjectForDetailColumnIndex( _
                        lastDetailColumnColumnIndex - detailObjectValue.ColumnIndex _
                        ), cachedInstance)
            Else
                setDetailColumnValue(cachedInstance, detailObjectValue)
            End If
        Next
    End Sub
    '****************************************************************************
    Protected Overrides Function createNewCellValueType() As ImportCellKeyValueSetBase
        Return createNewDetailValueSetInstance()
    End Function

    Protected Overrides Sub internalLoadFromCachedInstanceObject(ByVal objectThatHasProperty As Object)
        'need to make sure we copy the ImportObjectValue objects in the 
        '  detailColumns_ array as well!
        'Note: the update has copied the ImportObjectValue.Value values over.. 
        '      but we still need to copy the hasPropertyMatch object over
        '      and the cached instance.

        MyBase.internalLoadFromCachedInstanceObject(objectThatHasProperty)
        ' Only another detail value set has detail columns to copy; for any other object only the
        ' base copy runs.
        If TypeOf objectThatHasProperty Is ImportDetailValueSet Then
            Dim importDetailValueSet As ImportDetailValueSet = _
                    CType(objectThatHasProperty, ImportDetailValueSet)
            Dim detailObjectValue As ImportObjectValue
            Dim importDetailObjectValue As ImportObjectValue
            ' Copies pairwise by position and counts over the source's list, so this set needs at
            ' least as many detail columns as the source or Item throws.
            For i As Integer = 0 To importDetailValueSet.detailColumns_.Count - 1
                detailObjectValue = CType(detailColumns_.Item(i), ImportObjectValue)
                importDetailObjectValue = CType(importDetailValueSet.detailColumns_.Item(i), ImportObjectValue)
                detailObjectValue.LoadFromImportObject(importDetailObjectValue)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns 0 when the list is Nothing, empty, or ends with a Nothing entry; otherwise it
    ''' returns the ColumnIndex of the last column added.
    ''' </summary>
    Private Function _getLastDetailColumnsColumnIndex() As Integer
        Dim returnValue As Integer = 0
        If detailColumns_ IsNot Nothing Then
            Dim detailObjectValue As ImportObjectValue
            If detailColumns_.Count > 0 Then
                detailObjectValue = CType(detailColumns_.Item(detailColumns_.Count - 1), ImportObjectValue)
                If Not detailObjectValue Is Nothing Then
                    returnValue = detailObjectValue.ColumnIndex
                End If
            End If
        End If
        Return returnValue
    End Function
    '****************************************************************************
    Protected Sub New(ByVal parent As TaskSubProcesses, _
                    ByVal key As ImportObjectValueSetKey, _
                    ByVal name As ImportObjectValue, _
                    ByVal description As ImportObjectValue, _
                    ByVal numberOfDetailColumns As Integer)
        MyBase.New(key, name, description, True, True, True)
        parent_ = parent
        ' The argument sets capacity only; the list starts empty and is filled through add.
        detailColumns_ = New System.Collections.ArrayList(numberOfDetailColumns)
    End Sub
    Protected Sub New(ByVal parent As TaskSubProcesses, _
                    ByVal key As ImportObjectValueSetKey, _
                    ByVal description As ImportObjectValue, _
                    ByVal numberOfDetailColumns As Integer)
        ' Variant without a name column; Nothing is passed as the name.
        MyBase.New(key, Nothing, description, True, True, True)
        parent_ = parent
        detailColumns_ = New System.Collections.ArrayList(numberOfDetailColumns)
    End Sub
    Protected Sub New(ByVal importDetailValueSetToCopy As ImportDetailValueSet)
        MyBase.New(importDetailValueSetToCopy.internalKey, importDetailValueSetToCopy.internalName, importDetailValueSetToCopy.Description, True, True, True)
        parent_ = importDetailValueSetToCopy.parent_
        ' ArrayList.Clone is shallow, so the copy shares the same ImportObjectValue objects with
        ' the source.
        detailColumns_ = CType(importDetailValueSetToCopy.detailColumns_.Clone, Global.System.Collections.ArrayList)
    End Sub
End Class
