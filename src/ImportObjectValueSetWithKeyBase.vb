''' <summary>
''' Holds a key value set plus update, add and delete permissions and an optional parent object for
''' one imported entry. The key is loaded either from a spreadsheet row or from a cached instance
''' object. Subclasses override the loading methods to add their own values after the key.
''' </summary>
Friend MustInherit Class ImportObjectValueSetWithKeyBase

#Region "Field Declarations"

    Dim parent_ As Object
    ''' <summary>
    ''' Set only by the constructors; the loading methods dereference it, so it must not be Nothing.
    ''' </summary>
    Dim key_    As ImportObjectValueSetKey

    ''' <summary>
    ''' All false by default; the one-argument constructor leaves them so, giving a load-only set.
    ''' </summary>
    Dim canUpdate_ As Boolean = false
    Dim canAdd_ As Boolean    = false
    Dim canDelete_ As Boolean = false

#End Region 'Field Declarations

#Region "Property Declarations"

    Protected ReadOnly Property internalKey() As ImportObjectValueSetKey
        Get
            Return key_
        End Get
    End Property

    Protected ReadOnly Property canUpdate() As Boolean
        Get
            Return canUpdate_
        End Get
    End Property

    ''' <summary>
    ''' No constructor sets this.
    ''' </summary>
    Protected Overridable Property internalParent() As Object
        Get
            Return parent_
        End Get
        Set
            parent_ = value
        End Set
    End Property

    Protected ReadOnly Property canAdd() As Boolean
        Get
            Return canAdd_
        End Get
    End Property

    Protected ReadOnly Property canDelete() As Boolean
        Get
            Return canDelete_
        End Get
    End Property

#End Region 'Property Declarations

#Region "Method Declarations"

    Protected Overridable Sub internalLoadFromImportRow(row As Integer, range As Microsoft.Office.Interop.Excel.Range)
        key_.LoadFromImportRow(row, Range)
    End Sub

    Protected Overridable Sub internalLoadFromCachedInstanceObject(cachedInstanceObject as Object)
        ' The key reads straight from the cached object, not through keyValueObjectInstance.
        key_.LoadFromImportObject(cachedInstanceObject)
    End Sub

    ''' <summary>
    ''' Default returns the argument unchanged.
    ''' </summary>
    Protected Overridable Function keyValueObjectInstance(objectThatHasProperty as Object) As Object
        Return objectThatHasProperty
    End Function

#End Region 'Method Declarations

#Region "Constructor Declarations"

    Protected Sub New(key As ImportObjectValueSetKey)
        key_ = key
    End Sub

    Protected Sub New(key As ImportObjectValueSetKey, canUpdate As Boolean, canAdd As Boolean, canDelete As Boolean)
        key_ = key
        canUpdate_ = canUpdate
        canAdd_    = canAdd
        canDelete_ = canDelete
    End Sub

#End Region

End Class
