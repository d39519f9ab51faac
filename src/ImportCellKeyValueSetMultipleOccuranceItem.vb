' Gives each occurrence item of a repeated column group a Guid, created once in the constructor,
' which the owning list uses as the item's dictionary key. It also exposes the base class's dirty
' check and cache update to other classes in the assembly.
Option Explicit On
Option Strict On

Imports Microsoft.VisualBasic
Imports Microsoft.Office.Interop


Friend MustInherit Class ImportCellKeyValueSetMultipleOccuranceItem
    Inherits ImportCellKeyValueSetBase

    Private occuranceId_ As Guid

#Region "Public Interface"
#Region "Properties"
    Public ReadOnly Property OccuranceId() As Guid
        Get
            Return Me.occuranceId_
        End Get
    End Property
#End Region


#End Region

#Region "Private Implementation"

#Region "Methods"

    Friend Function IsDirty(ByVal rowNumber As Integer, ByVal parsedRow As ImportCellKeyValueSetBase) As Boolean

        Return MyBase.internalIsDirty(rowNumber, parsedRow)

    End Function

    Friend Sub UpdateCachedInstance(ByVal rowNumber As Integer, ByVal parsedRow As ImportCellKeyValueSetBase)

        MyBase.internalUpdateCachedInstance(rowNumber, parsedRow)

    End Sub

#End Region

#Region "Constructor"
    Protected Sub New(ByVal key As ImportObjectValueSetKey, ByVal name As ImportObjectValue, ByVal description As ImportObjectValue, ByVal canUpdate As Boolean, ByVal canAdd As Boolean, ByVal canDelete As Boolean)
        MyBase.New(key, name, description, canUpdate, canAdd, canDelete)
        ' A fresh Guid per instance means items built from identical headings still get distinct
        ' keys, so adding them to a ListDictionary never collides.
        Me.occuranceId_ = System.Guid.NewGuid
    End Sub
#End Region

#End Region
End Class
