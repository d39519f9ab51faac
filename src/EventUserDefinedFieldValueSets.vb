' Builds the event variant of the collection of user defined field value sets whose parent is a
' task or subprocess item. The base gets the universe's event field definitions, and each item it
' asks for is an event value set.
Imports UniverseCollector


Friend Class EventUserDefinedFieldValueSets
	Inherits UserDefinedFieldValueSetsWithVariableParentColumns

	Protected Overrides Function createValueSetInstance(newValueObject As ImportObjectValue, globalUserDefinedField As BPMN.udf.userDefiniedField) As Object
        Dim newValueSetInstance As EventUserDefinedFieldsValueSet = Nothing

        ' The parent starts as Nothing and is set per row by the owning collection.
        newValueSetInstance = New EventUserDefinedFieldsValueSet(Nothing, newValueObject, globalUserDefinedField)

        Return newValueSetInstance
    End Function
    Public Sub New(universe As Universe, startingIndex As Integer, parent As TaskSubProcesses)
        MyBase.New(universe, startingIndex, parent, universe.availableUserDefinedFields.udfEvent)
    End Sub
End Class
