' Builds the data object variant of the collection of user defined field value sets whose parent
' is a task or subprocess item. The base gets the universe's data object field definitions, and
' each item it asks for is a data object value set.
Imports UniverseCollector


Friend Class DataObjectUserDefinedFieldValueSets
	Inherits UserDefinedFieldValueSetsWithVariableParentColumns

	Protected Overrides Function createValueSetInstance(newValueObject As ImportObjectValue, globalUserDefinedField As BPMN.udf.userDefiniedField) As Object
        Dim newValueSetInstance As DataObjectUserDefinedFieldsValueSet = Nothing

        ' The parent is left Nothing here because the owning collection hands each item the
        ' current task or subprocess item when a row is loaded.
        newValueSetInstance = New DataObjectUserDefinedFieldsValueSet(Nothing, newValueObject, globalUserDefinedField)

        Return newValueSetInstance
    End Function
    Public Sub New(universe As Universe, startingIndex As Integer, parent As TaskSubProcesses)
        MyBase.New(universe, startingIndex, parent, universe.availableUserDefinedFields.udfDataObject)
    End Sub
End Class
