' Forms the base for field value set collections on sheets whose parent is a task or subprocess
' item found per row. Subclasses only choose the field definitions and the item type. At each row,
' the item that the task and subprocess collection last processed successfully is pushed into
' every item before the base load runs.
Imports UniverseCollector
Friend MustInherit Class UserDefinedFieldValueSetsWithVariableParentColumns
	Inherits UserDefinedFieldValueSetsBase

	''' <summary>
	''' Holds the task and subprocess key collection of the same sheet; it is read on every row to
	''' find the current parent item.
	''' </summary>
	Private taskSubProcessItemsParent_ As TaskSubProcesses = Nothing

	''' <summary>
	''' Blocked because items need a global field definition; the base must call the three-argument
	''' overload.
	''' </summary>
	Protected Overrides Function createNewItem(startingIndex As Integer, parent As IProcessImportValueSet) As ImportCellValueSetMultipleOccuranceItem
		Throw New NotImplementedException("This method is not implemented because the item class needs the globalUserDefinedField instance.")
	End Function
	Protected Overrides Function createNewItem(nextIndex As Integer, parent As IProcessImportValueSet, globalUserDefinedField As BPMN.udf.userDefiniedField) As Object
		Dim newValueObject As ImportObjectValue
		Dim newValueSetInstance As UserDefinedFieldValueSetWithVariableParentColumns = Nothing

		newValueObject = createUserDefinedFieldValueObject(nextIndex)
		newValueSetInstance = createValueSetInstance(newValueObject, globalUserDefinedField)

		Return newValueSetInstance
	End Function

    ''' <summary>
    ''' Subclasses return an instance of a UserDefinedFieldValueSetWithVariableParentColumns
    ''' subclass; createNewItem stores the result in a variable of that type, so any other type
    ''' fails the conversion.
    ''' </summary>
    Protected MustOverride Function createValueSetInstance(newValueObject As ImportObjectValue, globalUserDefinedField As BPMN.udf.userDefiniedField) As Object

	Public Overrides Function LoadFromImportRow(row As Integer, range As Microsoft.Office.Interop.Excel.Range) As Object
		Dim values As UserDefinedFieldValueSetWithVariableParentColumns
		Dim enumerator As IEnumerator = Me.GetEnumerator()

		' This relies on the task and subprocess collection having handled the current row first;
		' otherwise the items get whichever item was last processed, or Nothing before any
		' success.
		Dim itemParent As TaskSubProcessItem = taskSubProcessItemsParent_.LastSuccessfulItemProcessed

		' The enumerator yields DictionaryEntry pairs; entries with a Nothing value are skipped.
		While (enumerator.MoveNext())
			Dim entry As DictionaryEntry = enumerator.Current
			If Not entry.Value Is Nothing Then
				values = entry.Value
				If Not values Is Nothing Then values.LoadFromImportRow(row, range, itemParent)
			End If
		End While

		MyBase.LoadFromImportRow(row, range)
	End Function
	Public Sub New(universe As Universe, startingIndex As Integer, parent As TaskSubProcesses, globalUserDefinedFields As BPMN.udf.userDefinedFieldCollection)
		' Nothing is passed as the base parent because the parent differs per row and is given to
		' each item during LoadFromImportRow.
		MyBase.New(startingIndex, globalUserDefinedFields, Nothing)
		taskSubProcessItemsParent_ = parent
	End Sub
End Class
