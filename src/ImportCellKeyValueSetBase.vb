Imports Microsoft.Office.Interop.Excel
Imports UniverseCollector
Imports BPMN

''' <summary>
''' This is the base class to be used to import non-numeric, well-defined values from spreadsheets.
''' Implements the isValidInput, doesCachedInstanceObjectKeyMatchImportRow, and areImportValuesDifferent methods.
''' </summary>
Friend MustInherit Class ImportCellKeyValueSetBase
    Inherits ImportObjectValueSetWithKeyNameDescriptionBase
    Implements IProcessImportValueSet

#Region "Private Members"
    ''' <summary>
    ''' The instance resolved for the last processed row. It is kept across rows, and a row with
    ''' the same key reuses it only when the lookup under the current parent returns it.
    ''' </summary>
    Private cachedInstanceObject_ As Object = Nothing
    Private exitOnInvalidKey_ As Boolean = False
#End Region

#Region "Properties"
    Public ReadOnly Property Parent() As IProcessImportValueSet
        Get
            Return CType(internalParent, IProcessImportValueSet)
        End Get
    End Property

    Public ReadOnly Property CachedUniverseHierarchyInstance() As Object
        Get
            Return Me.cachedInstanceObject_
        End Get
    End Property

    Public ReadOnly Property IPCode() As ImportObjectValueSetKey
        Get
            Return Me.internalKey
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
    ''' This property returns the internal key, so that other classes can treat these ValueSets the same.
    ''' </summary>
    Public ReadOnly Property KeyValueObject() As ImportObjectValueSetKey Implements IProcessImportValueSet.KeyValueObject
        Get
            Return Me.internalKey
        End Get
    End Property
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Parsing goes into a fresh value set, while the resolved cached instance stays on this
    ''' object. The parsed row is returned even when validation fails or the key is blank, so
    ''' callers get one result per row.
    ''' </summary>
    Public Overridable Function LoadFromImportRow(ByVal row As Integer, ByVal range As Range) As Object Implements IProcessImportValueSet.LoadFromImportRow
        Dim parsedRow As ImportCellKeyValueSetBase = Me.createNewCellValueType()
        ' Parse the imported row from Excel into a new value set object (parsedRow).
        parsedRow._parseFromImportRow(row, range)

        ' Check that the object passes all its validation requirements.
        If isValidInput(row, parsedRow) Then
            Me._processRow(row, parsedRow)
        End If

        ' Return the parsed row.
        Return parsedRow
    End Function

    ''' <summary>
    ''' Reads the key and name of the parsed row. Returns False without raising any event when
    ''' the key is empty or no name value is configured. Only a blank name with a present key
    ''' raises a ValidationError, reported at the key's column.
    ''' </summary>
    Protected Overridable Function isValidInput(ByVal row As Integer, ByVal parsedRow As ImportCellKeyValueSetBase) As Boolean
        If parsedRow.internalKey.Value <> String.Empty Then
            If Not (parsedRow.internalName Is Nothing) Then
                If CType(parsedRow.internalName.Value, String) <> String.Empty Then
                    Return True
                Else
                    raiseValidationError(row, Me.internalKey.ColumnIndex, String.Format("Name cannot be blank for a {0} ValueSet.", Me.GetType.FullName))
                End If
            End If
        End If
    End Function

    Protected Overrides Sub internalLoadFromCachedInstanceObject(ByVal cachedInstanceObject As Object)
        MyBase.internalLoadFromCachedInstanceObject(cachedInstanceObject)
    End Sub

    ''' <summary>
    ''' Subclasses must override this. Debug.Assert is compiled out of release builds, and
    ''' LoadFromImportRow calls _parseFromImportRow on whatever is returned here.
    ''' </summary>
    Protected Overridable Function createNewCellValueType() As ImportCellKeyValueSetBase
        Debug.Assert(False, "This method should be overridden by one of the classes in the class relationship.")

        Return Nothing
    End Function
    ''' <summary>
    ''' Must return the existing instance for the parsed key, or Nothing when none exists.
    ''' Nothing leads to creation when canAdd is set, otherwise to ObjectNotFound.
    ''' </summary>
    Protected Overridable Function getNewInstanceForCache(ByVal parsedRow As ImportCellKeyValueSetBase) As Object
        Debug.Assert(False, "This method should be overridden by one of the classes in the class relationship.")

        Return Nothing
    End Function
    ''' <summary>
    ''' Must return a non-Nothing object. A Nothing result makes _processRow throw an
    ''' ImportExcelFileException for the row.
    ''' </summary>
    Protected Overridable Function createNewCachedInstance(ByVal row As Integer, ByVal parsedRow As ImportCellKeyValueSetBase) As Object
        Debug.Assert(False, "This method should be overridden by one of the classes in the class relationship.")

        Return Nothing
    End Function
    ''' <summary>
    ''' Called from _processRow only when areImportValuesDifferent reports a difference and
    ''' canUpdate is set. When _isDirty finds a change, the name and description of a non-empty
    ''' cell are written, then the rest through internalUpdateCachedInstance.
    ''' </summary>
    Protected Overridable Sub updateCachedInstanceObject(ByVal row As Integer, ByVal parsedRow As ImportCellKeyValueSetBase)
        If _isDirty(row, parsedRow) Then
            If Not parsedRow.internalName Is Nothing AndAlso CType(parsedRow.internalName.Value, String) <> String.Empty Then parsedRow.internalName.SetValue(parsedRow.internalName, nameValueObjectInstance(Me.cachedInstanceObject_))
            If Not parsedRow.Description Is Nothing AndAlso CType(parsedRow.Description.Value, String) <> String.Empty Then parsedRow.Description.SetValue(parsedRow.Description, descriptionValueObjectInstance(Me.cachedInstanceObject_))
            internalUpdateCachedInstance(row, parsedRow)
            RaiseEvent ObjectUpdated(row, parsedRow, Me.cachedInstanceObject_, False, True, False)
        End If
    End Sub
    Protected Overridable Sub internalUpdateCachedInstance(ByVal rowNumber As Integer, ByVal parsedRow As ImportCellKeyValueSetBase)
    End Sub
    ''' <summary>
    ''' Replaces the held instance, so the next row's key is compared against this object.
    ''' </summary>
    Protected Overridable Sub internalUpdateCachedInstance(ByVal cachedInstance As Object)
        Me.cachedInstanceObject_ = cachedInstance
    End Sub
    ''' <summary>
    ''' Hook for subclass-specific change checks. The default returns False.
    ''' </summary>
    Protected Overridable Function internalIsDirty(ByVal rowNumber As Integer, ByVal parsedRow As ImportCellKeyValueSetBase) As Boolean
    End Function
#End Region

#Region "Protected Methods"
    ''' <summary>
    ''' This method will parse a row from the import Excel file into objects to be used later on.
    ''' </summary>
    ''' <param name="row">The row number in the Excel file that is being processed.</param>
    ''' <param name="range">The range of cells being imported from the Excel file.</param>
    ''' <remarks></remarks>
    Protected Overridable Sub parseImportRow(ByVal row As Integer, ByVal range As Range)
        MyBase.internalLoadFromImportRow(row, range)
    End Sub

    ''' <summary>
    ''' False when the parsed key is missing or invalid, or when no instance is held yet, so the
    ''' first valid row always goes to the cache. The key read from the cached object passes
    ''' through CStr, so a Nothing property value compares as an empty string.
    ''' </summary>
    Protected Overridable Function doesCachedInstanceObjectKeyMatchImportRow(ByVal parsedRow As ImportCellKeyValueSetBase) As Boolean
        Dim rc As Boolean = False

        If Not (parsedRow.internalKey Is Nothing) Then
            If parsedRow.internalKey.IsValid And Not (Me.cachedInstanceObject_ Is Nothing) Then
                ' The same key under another parent (a task "1" of the next process, the same role of
                ' the next task) is another object, so the held one must also be what the cache gives.
                If parsedRow.internalKey.Value = CStr(parsedRow.internalKey.GetValue(Me.cachedInstanceObject_)) AndAlso Me.getNewInstanceForCache(parsedRow) Is Me.cachedInstanceObject_ Then
                    rc = True
                End If

            End If

        End If

        Return rc
    End Function

    Protected Overridable Function areImportValuesDifferent(ByVal parsedRow As ImportCellKeyValueSetBase, ByVal cachedInstanceObject As Object) As Boolean
        Dim rc As Boolean
        Dim isKeyDifferent As Boolean = False

        '' Check if the key is different.
        isKeyDifferent = Me.internalKey.IsValueDifferent(cachedInstanceObject)

        '' Check if the name is different.
        If Not rc And Not Me.internalName Is Nothing Then
            rc = Me.internalName.IsValueDifferent(cachedInstanceObject)
        End If

        '' Check if the description is different, unless the name was already found different.
        If Not rc And Not Me.Description Is Nothing Then
            rc = Me.Description.IsValueDifferent(cachedInstanceObject)
        End If

        rc = rc Or isKeyDifferent
        Return rc
    End Function
#End Region

    ''' <summary>
    ''' Rows whose key is invalid are treated as blank and skipped without any event.
    ''' </summary>
    Private Sub _processRow(ByVal row As Integer, ByVal parsedRow As ImportCellKeyValueSetBase)
        '' If the key of the parsedRow is not valid, then it is a blank row. Ignore it.
        If parsedRow.internalKey.IsValid Then
            '' If this parsed row is the same "type" as the already cached instance object, then you don't need a new instance object.
            '' Otherwise, the parsed row is a "new type" < as defined by the key > and the cached instance object cannot be re-used and updated. We need to get a new instance
            '' object from the cache. If it does not exist, we need to create it.
            If Not doesCachedInstanceObjectKeyMatchImportRow(parsedRow) Then
                ' Retrieve a new instance from the cache object (probably in UniverseCollector and cache it.
                Me.cachedInstanceObject_ = Me.getNewInstanceForCache(parsedRow)
                ' Nothing from the cache means no instance exists for this key yet.
                If Me.cachedInstanceObject_ Is Nothing Then
                    If Me.canAdd Then
                        Me.cachedInstanceObject_ = Me.createNewCachedInstance(row, parsedRow)
                        If Me.cachedInstanceObject_ Is Nothing Then
                            Throw New Excel_Interface.Exceptions.ImportExcelFileException(String.Format("Failed to create a new cached instance object for {0}.", Me.GetType.Name), row, -1)
                        End If
                        RaiseEvent ObjectAdded(row, parsedRow, Me.cachedInstanceObject_, True, False, False)

                    Else
                        ' No instance is held after this, so the next row always goes back to
                        ' the cache.
                        RaiseEvent ObjectNotFound(row, parsedRow, Me.GetType, "ImportCellKeyValueSetBase._processRow")
                    End If

                Else
                    ' Raise an event as we've found an instance object for the parsedRow.
                    RaiseEvent ObjectFound(row, parsedRow)
                End If       ' End of If Me.getNewInstanceForCache <-- returned no instance object.
            Else
                ' Raise an event as we've found an instance object for the parsedRow.
                RaiseEvent ObjectFound(row, parsedRow)
            End If

            ' Check if the parsedRow values are different from the cachedInstanceObject's values.
            If Not Me.cachedInstanceObject_ Is Nothing AndAlso areImportValuesDifferent(parsedRow, Me.cachedInstanceObject_) Then
                ' Finally, update the cached instance object; without canUpdate the difference is reported.
                If canUpdate Then
                    updateCachedInstanceObject(row, parsedRow)
                Else
                    RaiseEvent ObjectNameMismatch(row, parsedRow, Me.cachedInstanceObject_, Me.GetType, "ImportCellKeyValueSetBase._processRow")
                End If
            End If   ' End of If areImportValuesDifferent(parsedRow, Me.cachedInstanceObject_).
        End If   ' End of If parsedRow.internalKey.IsValid.
    End Sub

    ''' <summary>
    ''' Obsolete with the error flag set to True, so any call to this member fails to compile.
    ''' </summary>
    <Obsolete("This function is now being replaced by doesCachedInstanceObjectKeyMatchImportRow", True)> _
    Private Function _shouldGetNewCachedUniverseHierarchyInstance(ByVal parsedRow As ImportCellKeyValueSetBase) As Boolean
        Dim rc As Boolean
        Dim doesNameMatch As Boolean = True
        rc = True

        ' Now check if the name & key exactly match the cache.
        If Not Me.cachedInstanceObject_ Is Nothing Then
            If parsedRow.internalKey.IsValid() Then
                ' Check if the key matches.
                If CType(Me.internalKey.GetValue(Me.cachedInstanceObject_), String) = parsedRow.internalKey.Value Then
                    ' Check if the parsed item's name is NOT nothing.
                    If Not parsedRow.internalName Is Nothing Then
                        If Not parsedRow.internalName.Value Is Nothing And CType(parsedRow.internalName.Value, String) <> String.Empty Then
                            Debug.Assert(TypeOf parsedRow.internalName.Value Is String, "Assumed name from Universe Hierarchy would be of type string.")

                            ' Check if the key and name match both the latest cache instance and the Excel parsedItem.
                            If CType(Me.internalName.GetValue(Me.cachedInstanceObject_), String) = CType(parsedRow.internalName.Value, String) Then
                                ' You've already got the Universe Hierarchy instance object, no need to run GetUniverseHierarchyInstance.
                                rc = False
                            End If
                        Else
                            ' The name is empty, so make sure the key is the same as the cache and the parsed key! Otherwise, return rc = true.
                            If parsedRow.internalKey.Value = Me.internalKey.Value Then
                                ' The Universe Hierarchy is empty or blank, so the names can be ignored.
                                rc = False
                            End If
                        End If
                    End If
                End If
            Else
                ' The cache has an instance object, but the key is invalid in the new Excel cell value.
                ' This is likely due to a trailing blank row, or bad data.
                rc = False
            End If
        End If

        Return rc
    End Function

    <Obsolete("This function is now being replaced by retrieveCachedInstanceObject", True)> _
    Private Function _getNewCachedUniverseHierarchyInstance(ByVal row As Integer, ByVal parsedRow As ImportCellKeyValueSetBase) As Object
    End Function

    <Obsolete("This function is now being replaced by retrieveCachedInstanceObject", True)> _
    Private Sub _updateCachedInstance(ByVal row As Integer, ByVal parsedRow As ImportCellKeyValueSetBase)
    End Sub

    ''' <summary>
    ''' Name and description only count as changed when the parsed cell is non-empty, so a blank
    ''' cell never flags the cached value. With canUpdate off, only internalIsDirty decides.
    ''' </summary>
    Private Function _isDirty(ByVal rowNumber As Integer, ByVal parsedRow As ImportCellKeyValueSetBase) As Boolean
        Dim rc As Boolean = False

        ' Check if the values are different from the cached instance object's values.
        If Me.canUpdate Then

            ' Check if the key from the imported cell is different from the key from the cached instance object.
            If Me.internalKey.IsDirty(parsedRow.internalKey, Me.cachedInstanceObject_) Then
                rc = True
            End If

            ' Check if the name from the imported cell is different from the name from the cached instance object.
            If Not (parsedRow.internalName Is Nothing) Then
                If Not (parsedRow.internalName.Value Is Nothing) Then
                    If CType(parsedRow.internalName.Value, String) <> String.Empty Then
                        If Me.internalName.IsDirty(parsedRow.internalName, nameValueObjectInstance(Me.cachedInstanceObject_)) Then
                            rc = True
                        End If
                    End If
                End If
            End If

            ' Check if the description from the imported cell is different from the description from the cached instance object.
            If Not (parsedRow.Description Is Nothing) Then
                If Not (parsedRow.Description.Value Is Nothing) Then
                    If CType(parsedRow.Description.Value, String) <> String.Empty Then
                        If Me.Description.IsDirty(parsedRow.Description, descriptionValueObjectInstance(Me.cachedInstanceObject_)) Then
                            rc = True
                        End If
                    End If
                End If
            End If
        End If

        ' Subclass checks run only when the standard fields showed no change, so they are
        ' skipped once rc is True.
        If Not rc Then
            ' This call checks for customized external checks.
            If Me.internalIsDirty(rowNumber, parsedRow) Then
                rc = True
            End If
        End If

        Return rc
    End Function

    ''' <summary>
    ''' Raises ObjectAdded after creating the instance, as the creation path in _processRow does.
    ''' </summary>
    Private Sub _createNewCachedInstance(ByVal row As Integer, ByVal parsedRow As ImportCellKeyValueSetBase)
        Me.cachedInstanceObject_ = Me.createNewCachedInstance(row, parsedRow)

        ' If the new instance object creation was successful, raise an event indicating an Add has been performed.
        RaiseEvent ObjectAdded(row, parsedRow, Me.cachedInstanceObject_, True, False, False)
    End Sub

    ''' <summary>
    ''' parseImportRow is overridable, so a subclass can replace or extend the base column
    ''' parsing.
    ''' </summary>
    Private Sub _parseFromImportRow(ByVal row As Integer, ByVal range As Range)
        parseImportRow(row, range)
    End Sub

#Region "Constructors"
    ''' <summary>
    ''' Constructors without a description pass Nothing, so no description is compared for this
    ''' value set.
    ''' </summary>
    Protected Sub New(ByVal key As ImportObjectValueSetKey, ByVal name As ImportObjectValue, ByVal canUpdate As Boolean, ByVal canAdd As Boolean, ByVal canDelete As Boolean)
        MyBase.New(key, name, Nothing, canUpdate, canAdd, canDelete)
    End Sub

    Protected Sub New(ByVal key As ImportObjectValueSetKey, ByVal name As ImportObjectValue, ByVal description As ImportObjectValue, ByVal canUpdate As Boolean, ByVal canAdd As Boolean, ByVal canDelete As Boolean)
        MyBase.New(key, name, description, canUpdate, canAdd, canDelete)
    End Sub

    Protected Sub New(ByVal key As ImportObjectValueSetKey, ByVal name As ImportObjectValue)
        MyBase.New(key, name, Nothing)
    End Sub

    Protected Sub New(ByVal key As ImportObjectValueSetKey, ByVal name As ImportObjectValue, ByVal description As ImportObjectValue)
        MyBase.New(key, name, description)
    End Sub
#End Region

    Public Event ObjectNotFound As IProcessImportValueSet.ObjectNotFoundEventHandler Implements IProcessImportValueSet.ObjectNotFound
    Public Event ObjectFound As IProcessImportValueSet.ObjectFoundEventHandler Implements IProcessImportValueSet.ObjectFound
    Public Event ObjectAdded As IProcessImportValueSet.ObjectModifiedEventHandler Implements IProcessImportValueSet.ObjectAdded
    Public Event ObjectUpdated As IProcessImportValueSet.ObjectModifiedEventHandler Implements IProcessImportValueSet.ObjectUpdated
    Public Event ObjectDeleted As IProcessImportValueSet.ObjectModifiedEventHandler Implements IProcessImportValueSet.ObjectDeleted
    Public Event ObjectNameMismatch As IProcessImportValueSet.ObjectNameMismatchEventHandler Implements IProcessImportValueSet.ObjectNameMismatch
    Public Event CreatedCachedUniverseHierarchyInstance As IProcessImportValueSet.CreatedCachedUniverseHierarchyInstanceEventHandler Implements IProcessImportValueSet.CreatedCachedUniverseHierarchyInstance
    Public Event ValidationError As IProcessImportValueSet.ValidationErrorEventHandler Implements IProcessImportValueSet.ValidationError

    Protected Sub raiseObjectFoundEvent(ByVal row As Integer, ByVal parsedRow As Object)
        RaiseEvent ObjectFound(row, parsedRow)
    End Sub

    Protected Sub raiseCreatedCachedUniverseHierarchyInstanceEvent()
        ' Reports the instance currently held, so call this only after the instance has been
        ' set for the row.
        RaiseEvent CreatedCachedUniverseHierarchyInstance(Me, Me.cachedInstanceObject_)
    End Sub

    Protected Sub raiseAddEvent(ByVal rowNumber As Integer, ByVal parsedRow As Object)
        ' For subclasses that create instances themselves. The flags match those used by
        ' _createNewCachedInstance.
        RaiseEvent ObjectAdded(rowNumber, parsedRow, Me.cachedInstanceObject_, True, False, False)
    End Sub

    Protected Sub raiseValidationError(ByVal rowNumber As Integer, ByVal columnNumber As Integer, ByVal description As String)
        RaiseEvent ValidationError(rowNumber, columnNumber, description)
    End Sub
End Class
