''' <summary>
''' Adds an optional name to the keyed set. Every name step is skipped when the name is Nothing, so
''' a set may carry a key only.
''' </summary>
Friend MustInherit Class ImportObjectValueSetWithKeyNameBase
    Inherits ImportObjectValueSetWithKeyBase

    Dim name_ As ImportObjectValue

#Region "Property Declarations"

    Protected Overridable ReadOnly Property internalName() As ImportObjectValue
        Get
            Return name_
        End Get
    End Property

#End Region 'Property Declarations

#Region "Method Declarations"

    Protected Overrides Overloads Sub internalLoadFromImportRow(row As Integer, range As Microsoft.Office.Interop.Excel.Range)
        ' The key is loaded before the name, keeping the order that derived classes build on.
        MyBase.internalLoadFromImportRow(row, range)
        if name_ IsNot Nothing Then name_.LoadFromImportRow(row, Range)
    End Sub

    Protected Overridable Overloads Sub internalLoadFromCachedInstanceObject(cachedInstanceObject as Object)
        MyBase.internalLoadFromCachedInstanceObject(cachedInstanceObject)
        if name_ IsNot Nothing then name_.LoadFromImportObject(cachedInstanceObject)
    End Sub

    ''' <summary>
    ''' Hook for derived classes to pick which object holds the name's property. By default it is
    ''' the object itself.
    ''' </summary>
    Protected Overridable Function nameValueObjectInstance(objectThatHasProperty as Object) As Object
        Return objectThatHasProperty
    End Function

#End Region 'Method Declarations

#Region "Constructor Declarations"

    ' Property used to just load a value - no corresponding objects are created on the backing object
    Protected Sub New(key As ImportObjectValueSetKey, name As ImportObjectValue)
        MyBase.New(key)

        ' A Nothing name leaves name_ at Nothing, which has the same effect as assigning it.
        if name IsNot Nothing Then name_ = name

    End Sub

    ' Property used to load a value. If the backing object has the property name (in value), then
    ' it is also possible to update, add or delete on that backing object
    Protected Sub New(key As ImportObjectValueSetKey, name As ImportObjectValue, canUpdate As Boolean, canAdd As Boolean, canDelete As Boolean)
        MyBase.New(key, canUpdate, canAdd, canDelete)

        name_ = name
    End Sub

#End Region

End Class
