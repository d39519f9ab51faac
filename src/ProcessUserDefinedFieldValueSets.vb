' Builds the collection of user defined field value sets for the process sheet, bound to one fixed
' Process parent and to the universe's process field definitions. Each item pairs a cell value at
' a column with one global field definition.
Imports UniverseCollector


Friend Class ProcessUserDefinedFieldValueSets
	Inherits UserDefinedFieldValueSetsBase

	''' <summary>
	''' Items can only be made with a global field definition, so the base overload without one is
	''' blocked; the base must always call the three-argument overload.
	''' </summary>
	Protected Overrides Function createNewItem(startingIndex As Integer, parent As IProcessImportValueSet) As ImportCellValueSetMultipleOccuranceItem
		Throw New NotImplementedException("This method is not implemented because the item class needs the globalUserDefinedField instance.")
	End Function
	Protected Overrides Function createNewItem(nextIndex As Integer, parent As IProcessImportValueSet, globalUserDefinedField As BPMN.udf.userDefiniedField) As Object
		Dim newValueObject As ImportObjectValue
		Dim newValueSetInstance As ProcessUserDefinedFieldsValueSet = Nothing

		' The cell value object for the given column comes from the base class; the item keeps the
		' shared parent passed in.
		newValueObject = createUserDefinedFieldValueObject(nextIndex)
		newValueSetInstance = New ProcessUserDefinedFieldsValueSet(parent, newValueObject, globalUserDefinedField)

		Return newValueSetInstance
	End Function
	Public Sub New(universe As Universe, startingIndex As Integer, parent As Process)
		MyBase.New(startingIndex, universe.availableUserDefinedFields.udfProcess, parent)
	End Sub
End Class
