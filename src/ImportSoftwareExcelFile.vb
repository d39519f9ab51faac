' Builds the chain of import value sets that read the "Software" sheet and write software mappings
' into the universe. buildValueSetsForSheet creates four sets in a fixed order, process group,
' process, task or sub-process occurrences, then software mapping, and each set is built from the
' one before it. The event handlers inherited from the base class are attached to every set, and
' to each task occurrence as it is created, so that statistics and validation errors are reported.
' The software mapping columns begin right after the last task occurrence column.
Option Explicit On

Imports UniverseCollector
Imports BPMN

'***************************************************************************************************************
'***************************************************************************************************************
'**   Class:  ImportSoftwareExcelFile
'**   Description
'**      This class is derived from the class ImportExcelFileUsingImportObjectValues
'**   that reads the software mapping data from an Excel file and sets the 
'**   corresponding USM properties.    
'***************************************************************************************************************
'***************************************************************************************************************

Public Class ImportSoftwareExcelFile
	Inherits ImportExcelFileUsingImportObjectValues

	''' <summary>
	''' Name of the detail being imported.
	''' </summary>
	Private Const DETAILNAME As String = "Software Mapping"
	''' <summary>
	''' Text returned by reportDescription for the statistics report.
	''' </summary>
	Private Const DESCRIPTION As String = "Statistics tracking during the Software Mappings import process."
	Private Const TITLE As String = "Software Mappings Import Statistics"
	''' <summary>
	''' The only sheet listed by SheetsToProcess.
	''' </summary>
	Private Const SHEETNAME As String = "Software"

	Public Sub New()
		MyBase.New()
	End Sub

	Protected Overrides ReadOnly Property reportDescription() As String
		Get
			Return DESCRIPTION
		End Get
	End Property

	Protected Overrides ReadOnly Property reportTitle() As String
		Get
			Return TITLE
		End Get
	End Property

	Protected Overrides ReadOnly Property SheetsToProcess() As String()
		Get
			Return New String() {SHEETNAME}
		End Get
	End Property

#Region "ColumnEnumarations"

	''' <summary>
	''' One-based column numbers of the fixed leading columns. Task occurrences start at
	''' TaskSubProcessIP and repeat to the right.
	''' </summary>
	Private Enum DataElementsColumns
		ProcessGroupAbbreviation = 1
		ProcessGroupName = 2
		ProcessIP = 3
		ProcessName = 4
		TaskSubProcessIP = 5
	End Enum

#End Region

#Region "Overrides"

	''' <summary>
	''' Returns the four sets in parent-to-child order. The process needs its process group, the
	''' task occurrences need their process, and the mapping needs the task occurrences and their
	''' column span. Changing this order would break those links.
	''' </summary>
	Protected Overrides Function buildValueSetsForSheet(ByVal universe As Universe, _
												ByVal sheetName As String, _
												ByVal columnHeadingRange As Global.Microsoft.Office.Interop.Excel.Range) As IProcessImportValueSet()
		' Dim rb(3) gives indexes 0 to 3, one slot for each of the four sets.
		Dim rb(3) As IProcessImportValueSet
		Dim newSoftwareMapping As SoftwareMapping
		Dim detailStartColumn As Integer
		Dim newProcess As Process
		Dim newTaskSubProcesses As TaskSubProcesses
		Dim newProcessGroup As ProcessGroup

		newProcessGroup = _createProcessGroup(universe)
		rb(0) = newProcessGroup

		newProcess = _createProcess(newProcessGroup)
		rb(1) = newProcess

		newTaskSubProcesses = _createTaskSubProcesses(newProcess, columnHeadingRange)
		rb(2) = newTaskSubProcesses

		' The first mapping column comes after all task occurrences. For example, 3 occurrences of
		' 2 columns each give 5 + 3 * 2 = 11, because the tasks fill columns 5 to 10.
		detailStartColumn = DataElementsColumns.TaskSubProcessIP + (newTaskSubProcesses.NumberOfOccurrences * newTaskSubProcesses.NumberOfColumnsInValueSet)
		newSoftwareMapping = New SoftwareMapping(detailStartColumn, newTaskSubProcesses)
		rb(3) = newSoftwareMapping
		' Added and updated mappings both feed the same detail statistics handler.
		AddHandler newSoftwareMapping.ObjectAdded, AddressOf OnDetailModified
		AddHandler newSoftwareMapping.ObjectUpdated, AddressOf OnDetailModified
		AddHandler newSoftwareMapping.ValidationError, AddressOf OnValidationError

		Return rb
	End Function

	Private Function _createProcessGroup(ByVal universe As Universe) As ProcessGroup
		Dim rb As ProcessGroup
		Dim abbreviationColumn As Integer
		Dim nameColumn As Integer

		abbreviationColumn = DataElementsColumns.ProcessGroupAbbreviation
		nameColumn = DataElementsColumns.ProcessGroupName

		rb = ProcessGroup.CreateProcessGroup(universe, abbreviationColumn, nameColumn)
		AddHandler rb.ObjectFound, AddressOf OnProcessGroupFound
		AddHandler rb.ObjectNotFound, AddressOf OnProcessGroupNotFound
		AddHandler rb.ObjectNameMismatch, AddressOf OnProcessGroupNameMismatch
		AddHandler rb.ValidationError, AddressOf OnValidationError
		' Only the process group is given ExitOnInvalidKey.
		rb.ExitOnInvalidKey = True

		Return rb
	End Function

	Private Function _createProcess(ByVal parentProcessGroup As ProcessGroup) As Process
		Dim rb As Process
		Dim nameColumn As Integer
		Dim ipCodeColumn As Integer

		ipCodeColumn = DataElementsColumns.ProcessIP
		nameColumn = DataElementsColumns.ProcessName
		rb = Process.CreateProcess(ipCodeColumn, nameColumn, parentProcessGroup)

		AddHandler rb.ObjectNotFound, AddressOf OnProcessNotFound
		AddHandler rb.ObjectFound, AddressOf OnProcessFound
		AddHandler rb.ObjectNameMismatch, AddressOf OnProcessNameMisMatch
		AddHandler rb.ValidationError, AddressOf OnValidationError

		Return rb
	End Function

	''' <summary>
	''' Task occurrence columns start at TaskSubProcessIP and are located using the heading row.
	''' </summary>
	Private Function _createTaskSubProcesses(ByVal parentProcess As Process, ByVal columnHeadingRange As Global.Microsoft.Office.Interop.Excel.Range) As TaskSubProcesses
		Dim rb As TaskSubProcesses
		Dim ipCodeOfTaskColumn As Integer

		ipCodeOfTaskColumn = DataElementsColumns.TaskSubProcessIP
		rb = New TaskSubProcesses(parentProcess, _
								ipCodeOfTaskColumn, _
								columnHeadingRange, _
								False, _
								False, _
								False, _
								False)
		' The handler is attached before BuildCollection so that any item reported through
		' ValueSetItemCreated during the build receives its own handlers.
		AddHandler rb.ValueSetItemCreated, AddressOf _onTaskSubProcessItemCreated
		rb.BuildCollection()

		Return rb
	End Function

	''' <summary>
	''' Wires each new task occurrence to the task statistics and validation handlers. The cast
	''' assumes that only TaskSubProcessItem objects are raised.
	''' </summary>
	Private Sub _onTaskSubProcessItemCreated(ByVal item As Object)
		Dim createdItem As TaskSubProcessItem

		createdItem = CType(item, TaskSubProcessItem)
		AddHandler createdItem.ObjectFound, AddressOf OnTaskFound
		AddHandler createdItem.ObjectAdded, AddressOf OnTaskModified
		AddHandler createdItem.ObjectUpdated, AddressOf OnTaskModified
		AddHandler createdItem.TaskChangeToSubProcess, AddressOf OnTaskChangedToSubProcess
		AddHandler createdItem.ValidationError, AddressOf OnValidationError
	End Sub

#End Region

End Class
