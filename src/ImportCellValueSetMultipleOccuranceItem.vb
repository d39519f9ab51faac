''' <summary>
''' Base for one repeated occurrence of a value set within a row. Each instance gets a fresh Guid at
''' construction, which the owning collection uses as its dictionary key. IsDirty compares a parsed
''' row's value against the object a subclass supplies through getObjectWithPropertyToGetValueFrom.
''' </summary>
Friend MustInherit Class ImportCellValueSetMultipleOccuranceItem
    Inherits ImportDetailValueSetBase

    Private occuranceId_ As System.Guid
    Protected MustOverride Function getObjectWithPropertyToGetValueFrom() As Object

    Public ReadOnly Property OccuranceId() As System.Guid
        Get
            Return occuranceId_
        End Get
    End Property

    Friend Function IsDirty(ByVal rowNumber As Integer, ByVal parsedRow As ImportDetailValueSetBase) As Boolean
        Return internalValue.IsDirty(parsedRow.Value, getObjectWithPropertyToGetValueFrom())
    End Function

    Friend Sub UpdateCachedInstance(ByVal rowNumber As Integer, ByVal parsedRow As ImportDetailValueSetBase)
    End Sub

    Protected Sub New(ByVal value As ImportObjectValue, ByVal canUpdate As Boolean, ByVal canAdd As Boolean, ByVal canDelete As Boolean)
        MyBase.New(value, canUpdate, canAdd, canDelete)
        occuranceId_ = System.Guid.NewGuid()
    End Sub
End Class
