' Holds one user defined field cell on the task and subprocess sheet, and looks up the field
' collection of the task that the row's parent resolved to.
Imports UniverseCollector


Friend Class TaskUserDefinedFieldsValueSet
	Inherits UserDefinedFieldValueSetWithVariableParentColumns

	Protected Overrides Function createNewCellValueType() As ImportDetailValueSetBase
		' Makes a blank copy with the same parent, column and global field definition, so a new
		' cell value starts empty in the same column.
		Return New TaskUserDefinedFieldsValueSet(internalParent, New ImportObjectValue(internalValue.ColumnIndex, Nothing), internalGlobalUserDefinedFieldInstance)
	End Function
	''' <summary>
	''' Returns Nothing unless a parent exists, it has a cached hierarchy instance, and that
	''' instance is a BPMNTask; any other type yields Nothing.
	''' </summary>
	Protected Overrides Function getUserDefinedFieldsCollection() As BPMN.udf.userdefinedFieldCollection
		Dim userDefinedFieldCollection As BPMN.udf.userDefinedFieldCollection = Nothing

		If Not Parent Is Nothing Then
			If Not Parent.CachedUniverseHierarchyInstance Is Nothing Then
				If TypeOf Parent.CachedUniverseHierarchyInstance Is BPMN.BPMNTask Then
					Dim taskParent As BPMN.BPMNTask = CType(Parent.CachedUniverseHierarchyInstance, BPMN.BPMNTask)

					userDefinedFieldCollection = taskParent.userDefinedFields
				End If
			End If
		End If

		Return userDefinedFieldCollection
	End Function
	Public Sub New(parent As TaskSubProcessItem, userDefinedFieldValue As ImportObjectValue, globalUserDefinedFieldInstance As BPMN.udf.userDefiniedField)
		MyBase.New(parent, userDefinedFieldValue, globalUserDefinedFieldInstance)
	End Sub
End Class
