' Forms the base for field value sets whose parent is a task or subprocess item that can change
' from row to row, so the parent is supplied at load time rather than fixed.
Imports UniverseCollector
Friend MustInherit Class UserDefinedFieldValueSetWithVariableParentColumns
	Inherits UserDefinedFieldValueSet


	''' <summary>
	''' The parent is set before the base load, so any field collection lookup during the load sees
	''' this row's item; the result is always Nothing.
	''' </summary>
	Public Overloads Function LoadFromImportRow(row As Integer, range As Microsoft.Office.Interop.Excel.Range, parent As TaskSubProcessItem) As Object
		internalParent = parent

		MyBase.LoadFromImportRow(row, range)

		Return Nothing
	End Function
	Public Sub New(parent As TaskSubProcessItem, userDefinedFieldValue As ImportObjectValue, globalUserDefinedFieldInstance As BPMN.udf.userDefiniedField)
		MyBase.New(userDefinedFieldValue, globalUserDefinedFieldInstance)


		internalParent = parent

	End Sub
End Class
