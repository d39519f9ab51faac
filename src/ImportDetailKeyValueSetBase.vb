Option Strict On
Option Explicit On

Imports Microsoft.VisualBasic
Imports Microsoft.Office.Interop

''' <summary>
''' Base for value sets where many rows share one cached object. The object is kept across rows and
''' is reused only when the lookup under the current parent returns it.
''' </summary>
Friend MustInherit Class ImportDetailKeyValueSetBase
    Inherits ImportObjectValueSetWithKeyBase
    Implements IProcessImportValueSet

    'used to store the IP found value object to be used in each iteration of something because this value
    'doesn't change once it is set
    'this is your object that is returned when you call GetObject on the TranslationObject
    Private cachedInstanceObject_ As Object = Nothing


    'by default, this will turn off the event that is raised and the validation error
    Private exitOnInvalidKey_ As Boolean = False


#Region " Create specific type of row create methods "
    ''' <summary>
    ''' Each row is parsed into a new instance from this factory. LoadFromImportRow returns that
    ''' instance, while Me keeps the cached object from row to row.
    ''' </summary>
    Protected MustOverride Function createNewCellValueType() As ImportDetailKeyValueSetBase
#End Region

#Region " Create new cached instance "
    ''' <summary>
    ''' Returns the existing object for the row's key, or Nothing when there is none. Nothing raises
    ''' ObjectNotFound and, if adding is allowed, leads to createNewCachedInstance.
    ''' </summary>
    Protected MustOverride Function getNewInstanceForCache(ByVal parsedRow As ImportDetailKeyValueSetBase) As Object
    Protected MustOverride Function createNewCachedInstance(ByVal parsedRow As ImportDetailKeyValueSetBase) As Object
#End Region

#Region " Parse import row "
    Protected MustOverride Sub parseImportRow(ByVal row As Integer, ByVal range As Excel.Range)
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
            Return CType(internalParent, IProcessImportValueSet)
        End Get
    End Property

    Public ReadOnly Property CachedUniverseHierarchyInstance() As Object
        Get
            Return cachedInstanceObject_
        End Get
    End Property

    Public ReadOnly Property IPCode() As ImportObjectValueSetKey
        Get
            Return internalKey
        End Get
    End Property

    Public Property ExitOnInvalidKey() As Boolean Implements IProcessImportValueSet.ExitOnInvalidKey
        Get
            Return exitOnInvalidKey_
        End Get
        Set(ByVal value As Boolean)
            exitOnInvalidKey_ = value
        End Set
    End Property

    Public ReadOnly Property KeyValueObject() As ImportObjectValueSetKey Implements IProcessImportValueSet.KeyValueObject
        Get
            Return internalKey
        End Get
    End Property

#End Region

#Region "Methods"
    ''' <summary>
    ''' Returns the freshly parsed row, not Me. Me is also parsed from the same row in _processRow,
    ''' before the cache step.
    ''' </summary>
    Public Overridable Function LoadFromImportRow(ByVal row As Integer, ByVal range As Microsoft.Office.Interop.Excel.Range) As Object Implements IProcessImportValueSet.LoadFromImportRow

        Dim parsedRow As ImportDetailKeyValueSetBase = createNewCellValueType()

        parsedRow._parseFromImportRow(row, range)

        _processRow(row, parsedRow, range)

        Return parsedRow

    End Function
#End Region

#Region "Constructor"
    Protected Sub New(ByVal key As ImportObjectValueSetKey, ByVal canUpdate As Boolean, ByVal canAdd As Boolean, ByVal canDelete As Boolean)
        MyBase.New(key, canUpdate, canAdd, canDelete)
    End Sub
#End Region

#End Region

#Region "Private Implementation"

#Region "Methods"
    Protected Shadows Sub internalLoadFromCachedInstanceObject(ByVal cachedInstanceObject As Object)

        MyBase.internalLoadFromCachedInstanceObject(cachedInstanceObject)

    End Sub

#Region " _processRow "
    Private Sub _processRow(ByVal row As Integer, ByVal parsedRow As ImportDetailKeyValueSetBase, ByVal range As Microsoft.Office.Interop.Excel.Range)

        Dim shouldGetNewCachedUniverseHierarchyInstance As Boolean = _shouldGetNewCachedUniverseHierarchyInstance(parsedRow)

        ' Me is parsed before the cache step, so the values it writes to the cached object come
        ' from the current row.
        _parseFromImportRow(row, range)

        If shouldGetNewCachedUniverseHierarchyInstance Then

            _getNewCachedUniverseHierarchyInstance(row, parsedRow)

        End If


    End Sub
#End Region

#Region " _shouldGetNewCachedUniverseHierarchyInstance "
    ''' <summary>
    ''' True when nothing is cached yet, or when the row key is valid and differs from the cached
    ''' object's key or the cache gives another object for it. If the key is not valid and an
    ''' object is cached, the cache is kept, so such rows stay attached to the last object.
    ''' </summary>
    Private Function _shouldGetNewCachedUniverseHierarchyInstance(ByVal parsedRow As ImportDetailKeyValueSetBase) As Boolean
        Dim returnValue As Boolean = True

        If Not Me.cachedInstanceObject_ Is Nothing Then

            If parsedRow.internalKey.IsValid Then
                ' The comparison goes through CStr and string equality, so the key on the cached
                ' object must be a string. The assert flags any other type in debug builds.
                Debug.Assert(TypeOf ((internalKey.GetValue(keyValueObjectInstance(Me.cachedInstanceObject_)))) Is String, "Assumed ipCode and Abbreviation to be of type string")
                ' The same key under another parent is another object, so the cache must give this one.
                If CStr((internalKey.GetValue(keyValueObjectInstance(Me.cachedInstanceObject_)))) = parsedRow.internalKey.Value AndAlso getNewInstanceForCache(parsedRow) Is Me.cachedInstanceObject_ Then
                    returnValue = False
                End If

            Else
                returnValue = False
            End If

        End If

        Return returnValue

    End Function
#End Region

#Region " _getNewCachedInstance "
    ''' <summary>
    ''' Does nothing when the row key is not valid. It always returns Nothing; the outcome is left
    ''' in cachedInstanceObject_.
    ''' </summary>
    Private Function _getNewCachedUniverseHierarchyInstance(ByVal row As Integer, ByVal parsedRow As ImportDetailKeyValueSetBase) As Object

        If parsedRow.internalKey.IsValid Then

            cachedInstanceObject_ = getNewInstanceForCache(parsedRow)

            If Not Me.cachedInstanceObject_ Is Nothing Then

                Dim ipCode As String = CStr(internalKey.GetValue(keyValueObjectInstance(Me.cachedInstanceObject_)))

                If ipCode <> parsedRow.internalKey.Value Then
                    ' New Instance
                    If Me.canAdd Then
                        _createNewCachedInstance(row, parsedRow)

                        If Not Me.cachedInstanceObject_ Is Nothing Then
                            ' _createNewCachedInstance has already raised ObjectAdded.
                            RaiseEvent CreatedCachedUniverseHierarchyInstance(Me, Me.cachedInstanceObject_)
                        Else
                            Debug.Assert(False, "Failed to create CachedUniverseHierarchyInstance.")

                        End If
                    End If

                Else

                    ' When updating is not allowed, the found object stays cached, but Me is not
                    ' loaded from it and no event is raised.
                    If Me.canUpdate Then

                        internalLoadFromCachedInstanceObject(Me.cachedInstanceObject_)
                        RaiseEvent ObjectUpdated(row, parsedRow, Me.cachedInstanceObject_, False, True, False)
                        RaiseEvent CreatedCachedUniverseHierarchyInstance(Me, Me.cachedInstanceObject_)

                    End If
                End If

            Else
                ' Raised whether or not adding is allowed. If adding is not allowed the cache
                ' stays Nothing, so the next row looks the key up again.
                RaiseEvent ObjectNotFound(row, parsedRow, GetType(ImportDetailKeyValueSetBase), "_getNewCachedUniverseHierarchyInstance")
                If Me.canAdd Then
                    _createNewCachedInstance(row, parsedRow)
                End If

            End If

        End If


    End Function
#End Region


    ''' <summary>
    ''' Always replaces the cache. Me is loaded from the new object before ObjectAdded is raised, so
    ''' handlers already see those values on Me.
    ''' </summary>
    Private Sub _createNewCachedInstance(ByVal row As Integer, ByVal parsedRow As ImportDetailKeyValueSetBase)

        cachedInstanceObject_ = createNewCachedInstance(parsedRow)
        ' A subclass that adds nothing for this row (Nothing) leaves nothing to load or report.
        If Me.cachedInstanceObject_ Is Nothing Then Exit Sub

        internalLoadFromCachedInstanceObject(Me.cachedInstanceObject_)
        RaiseEvent ObjectAdded(row, parsedRow, Me.cachedInstanceObject_, True, False, False)

    End Sub

#Region " _parseFromImportRow "
    ''' <summary>
    ''' The subclass parse runs before the base load for the same row.
    ''' </summary>
    Private Sub _parseFromImportRow(ByVal row As Integer, ByVal range As Excel.Range)

        parseImportRow(row, range)
        MyBase.internalLoadFromImportRow(row, range)

    End Sub
#End Region

#End Region

#Region "Constructor"
    Private Sub New(ByVal key As ImportObjectValueSetKey)
        MyBase.New(key)

    End Sub

#End Region


#End Region

End Class
