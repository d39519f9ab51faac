' Holds one user defined field cell on the process sheet, and resolves the field collection from
' the processWithoutSubProcessClass instance that the process key resolved to.
Imports UniverseCollector


Friend Class ProcessUserDefinedFieldsValueSet
    Inherits UserDefinedFieldValueSet


    Protected Overrides Function createNewCellValueType() As ImportDetailValueSetBase
        ' Makes a blank copy with the same parent, column and global field definition, so a new
        ' cell value starts empty in the same column.
        Return New ProcessUserDefinedFieldsValueSet(internalParent, New ImportObjectValue(internalValue.ColumnIndex, Nothing), internalGlobalUserDefinedFieldInstance)
    End Function
    ''' <summary>
    ''' Returns Nothing unless a parent exists, it has a cached hierarchy instance, and that
    ''' instance is a processWithoutSubProcessClass; any other process type yields Nothing.
    ''' </summary>
    Protected Overrides Function getUserDefinedFieldsCollection() As BPMN.udf.userdefinedFieldCollection
        Dim userDefinedFieldCollection As BPMN.udf.userDefinedFieldCollection = Nothing

        If Not Me.Parent Is Nothing Then
            If Not Parent.CachedUniverseHierarchyInstance Is Nothing Then
                If TypeOf Parent.CachedUniverseHierarchyInstance Is processWithoutSubProcessClass Then
                    Dim processParent As processWithoutSubProcessClass = CType(Parent.CachedUniverseHierarchyInstance, processWithoutSubProcessClass)

                    userDefinedFieldCollection = processParent.userDefinedFields
                End If
            End If
        End If

        Return userDefinedFieldCollection
    End Function
    ''' <summary>
    ''' The parent is stored after the base constructor runs and stays fixed for the item's life,
    ''' since every row on this sheet has the same process key set.
    ''' </summary>
    Public Sub New(ByVal parent As Process, ByVal userDefinedFieldValue As ImportObjectValue, ByVal globalUserDefinedFieldInstance As BPMN.udf.userDefiniedField)
        MyBase.New(userDefinedFieldValue, globalUserDefinedFieldInstance)

        internalParent = parent
    End Sub
End Class
