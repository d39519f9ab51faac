''' <summary>
''' Adds an optional description after the key and name. Every description step is skipped when it
''' is Nothing.
''' </summary>
Friend MustInherit Class ImportObjectValueSetWithKeyNameDescriptionBase
    Inherits ImportObjectValueSetWithKeyNameNamePropertyBase

    Dim description_ As ImportObjectValue = Nothing

#Region "Property Declarations"

    Public ReadOnly Property Description() As ImportObjectValue
        Get
            Return description_
        End Get
    End Property

#End Region 'Property Declarations

#Region "Method Declarations"

    Protected Overrides Overloads Sub internalLoadFromImportRow(row As Integer, range As Microsoft.Office.Interop.Excel.Range)
        ' The key and name are loaded before the description.
        MyBase.internalLoadFromImportRow(row, range)

        if Description IsNot Nothing Then description_.LoadFromImportRow(row, Range)
    End Sub

    Protected Overridable Overloads Sub internalLoadFromCachedInstanceObject(cachedInstanceObject as Object)
        MyBase.internalLoadFromCachedInstanceObject(cachedInstanceObject)
        if Description IsNot Nothing Then description_.LoadFromImportObject(cachedInstanceObject)
    End Sub

    ''' <summary>
    ''' Hook for derived classes to pick which object holds the description's property. By default
    ''' it is the object itself.
    ''' </summary>
    Protected Overridable Function descriptionValueObjectInstance(objectThatHasProperty as Object) As Object
        Return objectThatHasProperty
    End Function

#End Region 'Method Declarations

#Region "Constructor Declarations"

    ' Property used to just load a value - no corresponding objects are created on the backing object
    Protected Sub New(key As ImportObjectValueSetKey, name As ImportObjectValue, description As ImportObjectValue)
        MyBase.New(key, name)

        ' Description may be Nothing, which makes this a set with a key and name only.
        description_ = description

    End Sub

    ' Property used to load a value. If the backing object has the property name (in value), then
    ' it is also possible to update, add or delete on that backing object
    Protected Sub New(key As ImportObjectValueSetKey, name As ImportObjectValue, description As ImportObjectValue, canUpdate As Boolean, canAdd As Boolean, canDelete As Boolean)
        MyBase.New(key, name, canUpdate, canAdd, canDelete)

        description_ = description

    End Sub

#End Region

End Class
