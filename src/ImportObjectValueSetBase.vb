''' <summary>
''' Base for a value set built on one ImportObjectValue. All three permissions stay False unless the
''' four-argument constructor sets them.
''' </summary>
Friend MustInherit Class ImportObjectValueSetBase

#Region "Field Declarations"

    Dim parent_ As Object
    Dim value_  As ImportObjectValue     = Nothing

    Dim canUpdate_ As Boolean = false
    Dim canAdd_    As Boolean = false
    Dim canDelete_ As Boolean = false

#End Region 'Field Declarations

#Region "Property Declarations"

    Protected ReadOnly Property internalValue() As ImportObjectValue
        Get
            Return value_
        End Get
    End Property

    Protected ReadOnly Property canUpdate() As Boolean
        Get
            Return canUpdate_
        End Get
    End Property

    ''' <summary>
    ''' The parent is never set here. It is left to derived classes, and the property is overridable
    ''' so they can redirect it.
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
        value_.LoadFromImportRow(row, Range)
    End Sub

    Protected Overridable Sub internalLoadFromImportObject(objectThatHasProperty as Object)
        value_.GetValue(valueValueObjectInstance(objectThatHasProperty))
    End Sub

    ''' <summary>
    ''' Hook for derived classes to pick which object holds the value's property. By default it is
    ''' the object itself.
    ''' </summary>
    Protected Overridable Function valueValueObjectInstance(objectThatHasProperty as Object) As Object
        Return objectThatHasProperty
    End Function

#End Region 'Method Declarations

#Region "Constructor Declarations"

    ' Property used to just load a value - no corresponding objects are created on the backing object
    Protected Sub New(value As ImportObjectValue)
        ' The permission flags keep their False defaults, so this set can only load.
        value_ = value
    End Sub

    ' Property used to load a value. If the backing object has the property name (in value), then
    ' it is also possible to update, add or delete on that backing object
    Protected Sub New(value As ImportObjectValue, canUpdate As Boolean, canAdd As Boolean, canDelete As Boolean)
        value_     = value
        canUpdate_ = canUpdate
        canAdd_    = canAdd
        canDelete_ = canDelete
    End Sub

#End Region

End Class
