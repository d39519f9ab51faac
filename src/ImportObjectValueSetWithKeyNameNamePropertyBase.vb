''' <summary>
''' Makes the inherited name public and adds no state of its own.
''' </summary>
Friend MustInherit Class ImportObjectValueSetWithKeyNameNamePropertyBase
    Inherits ImportObjectValueSetWithKeyNameBase

#Region "Property Declarations"

    ''' <summary>
    ''' Returns Nothing when the set was built without a name.
    ''' </summary>
    Public ReadOnly Property Name() As ImportObjectValue
        Get
            Return MyBase.internalName
        End Get
    End Property

#End Region 'Property Declarations

#Region "Constructor Declarations"

    ' Property used to just load a value - no corresponding objects are created on the backing object
    Protected Sub New(key As ImportObjectValueSetKey, name As ImportObjectValue)
        MyBase.New(key, name)
    End Sub

    Protected Sub New(key As ImportObjectValueSetKey, name As ImportObjectValue, canUpdate As Boolean, canAdd As Boolean, canDelete As Boolean)
        MyBase.New(key, name, canUpdate, canAdd, canDelete)
    End Sub

#End Region

End Class
