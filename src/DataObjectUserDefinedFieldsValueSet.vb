' Holds one user defined field cell for a row on the data object sheet, and looks up the field
' collection of the data object that the row's parent resolved to.
Imports UniverseCollector


Friend Class DataObjectUserDefinedFieldsValueSet
	Inherits UserDefinedFieldValueSetWithVariableParentColumns

	Protected Overrides Function createNewCellValueType() As ImportDetailValueSetBase
		' Makes a blank copy with the same parent, column and global field definition, so a new
		' cell value starts empty in the same column.
		Return New DataObjectUserDefinedFieldsValueSet(internalParent, New ImportObjectValue(internalValue.ColumnIndex, Nothing), internalGlobalUserDefinedFieldInstance)
	End Function
	''' <summary>
	''' Returns Nothing unless a parent exists, it has a cached hierarchy instance, and that
	''' instance is a BPMNDataobject; any other type, such as a task, yields Nothing.
	''' </summary>
	Protected Overrides Function getUserDefinedFieldsCollection() As BPMN.udf.userdefinedFieldCollection
		Dim userDefinedFieldCollection As BPMN.udf.userDefinedFieldCollection = Nothing

		If Not Parent Is Nothing Then
			If Not Parent.CachedUniverseHierarchyInstance Is Nothing Then
				If TypeOf Parent.CachedUniverseHierarchyInstance Is BPMN.BPMNDataobject Then
					Dim dataObjectParent As BPMN.BPMNDataobject = CType(Parent.CachedUniverseHierarchyInstance, BPMN.BPMNDataobject)

					userDefinedFieldCollection = dataObjectParent.userDefinedFields
				End If
			End If
		End If

		Return userDefinedFieldCollection
	End Function
	Public Sub New(parent As TaskSubProcessItem, userDefinedFieldValue As ImportObjectValue, globalUserDefinedFieldInstance As BPMN.udf.userDefiniedField)
		MyBase.New(parent, userDefinedFieldValue, globalUserDefinedFieldInstance)
	End Sub
End Class
