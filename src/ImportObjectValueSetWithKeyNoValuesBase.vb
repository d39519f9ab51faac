''' <summary>
''' Key-only set. It holds no values itself, and its permissions are passed unchanged to the keyed
''' base.
''' </summary>
Friend MustInherit Class ImportObjectValueSetWithKeyNoValuesBase
    Inherits ImportObjectValueSetWithKeyBase

#Region "Constructor Declarations"

    ' A no value set is used when the class that implements it creates values
    ' on a higher class that implements either ImportObjectValueSetOnType or
    ' ImportObjectValueSetOnInstance

    ' Property used to just load a value - no corresponding objects are created on the backing object
    Protected Sub New(key As ImportObjectValueSetKey)
        MyBase.New(key)
    End Sub

    Protected Sub New(key As ImportObjectValueSetKey, canUpdate As Boolean, canAdd As Boolean, canDelete As Boolean)
        MyBase.New(key, canUpdate, canAdd, canDelete)
    End Sub

#End Region

End Class
