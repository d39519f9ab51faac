' Imports user defined field values from an Excel workbook with one sheet per kind of object. For
' each sheet it builds an ordered array of value sets: parent key sets first (process group, then
' process, then task or subprocess where needed), and last a collection of user defined field
' value sets whose first column follows the key columns. Each value set item created while the
' collection is built is wired to OnDetailModified. The key column positions are fixed by the
' column enumeration, except on sheets with a variable number of task and subprocess key columns.
Imports UniverseCollector
Public Class ImportUserDefinedFieldsExcelFile
	Inherits ImportExcelFileUsingImportObjectValues

	''' <summary>
	''' Sheet names matched exactly against worksheet names; the same constants drive both
	''' SheetsToProcess and the Select Case in buildValueSetsForSheet.
	''' </summary>
	Private NotInheritable Class ValidSheetNames
		Public Const PROCESSGROUPS As String = "Process Groups"
		Public Const PROCESSES As String = "Processes"
		Public Const TASKS As String = "Tasks and Subprocesses"
		Public Const GATEWAYS As String = "Gateways"
		Public Const EVENTS As String = "Events"
		Public Const DATAOBJECTS As String = "Data Objects"

		Private Sub New()

		End Sub
	End Class
	''' <summary>
	''' One-based column positions of the fixed parent key columns; user defined field columns start
	''' right after the last key column a sheet uses.
	''' </summary>
	Private Enum UserDefinedFieldsColumns
		ProcessGroupAbbreviation = 1
		ProcessGroupName = 2
		ProcessIP = 3
		ProcessName = 4
		TaskSubProcessIP = 5
		TaskSubProcessName = 6
	End Enum
	Private Delegate Sub AllParentKeyColumnsAndUserDefinedFieldsValueSetConstructorHandler(universe As Universe, columnHeadingRange As Microsoft.Office.Interop.Excel.Range)
	Protected Overrides ReadOnly Property reportDescription As String
		Get
			Return "Statistics tracking during the User Defined Fields import process."
		End Get
	End Property
	Protected Overrides ReadOnly Property reportTitle As String
		Get
			Return "User Defined Fields Import Statistics"
		End Get
	End Property
	''' <summary>
	''' Sheets processed by the import; each name must have a branch in buildValueSetsForSheet.
	''' </summary>
	Protected Overrides ReadOnly Property SheetsToProcess As String()
		Get
			Return {ValidSheetNames.PROCESSGROUPS, _
					ValidSheetNames.PROCESSES, _
					ValidSheetNames.TASKS, _
				    ValidSheetNames.GATEWAYS, _
				    ValidSheetNames.EVENTS, _
				    ValidSheetNames.DATAOBJECTS}
		End Get
	End Property
	Protected Overrides Function getStatisticsTracking() As Statistics.Interfaces.IStatisticsTrackStatistics
		Return New Statistics.ImportExcelFile.ImportExcelFileProcessingStatistics(Statistics.ImportExcelFile.ImportExcelFileProcessingStatisticsConfgurationCategories.OtherImports)
	End Function
	''' <summary>
	''' Every item type the collections here create inherits from UserDefinedFieldValueSet, so the
	''' cast holds; updates and additions on each item are both routed to OnDetailModified.
	''' </summary>
	Protected Sub userDefinedFieldsAdded(item As Object)
		Dim values As UserDefinedFieldValueSet = CType(item, UserDefinedFieldValueSet)

		AddHandler values.ObjectUpdated, AddressOf OnDetailModified
		AddHandler values.ObjectAdded, AddressOf OnDetailModified
	End Sub

	''' <summary>
	''' Chooses the value set builder by sheet name; only the task, gateway, event and data object
	''' sheets need the heading range, because their task key columns vary in width.
	''' </summary>
	Protected Overrides Function buildValueSetsForSheet(universe As Universe, sheetName As String, columnHeadingRange As Microsoft.Office.Interop.Excel.Range) As IProcessImportValueSet()
		Dim valueSets() As IProcessImportValueSet

		Select Case sheetName
			Case ValidSheetNames.PROCESSGROUPS
				valueSets = _buildProcessGroupsValueSets(universe)
			Case ValidSheetNames.PROCESSES
				valueSets = _buildProcessesValueSets(universe)
			Case ValidSheetNames.TASKS
				valueSets = _buildTasksValueSets(universe, columnHeadingRange)
			Case ValidSheetNames.GATEWAYS
				valueSets = _buildGatewaysValueSets(universe, columnHeadingRange)
			Case ValidSheetNames.EVENTS
				valueSets = _buildEventsValueSets(universe, columnHeadingRange)
			Case ValidSheetNames.DATAOBJECTS
				valueSets = _buildDataObjectsValueSets(universe, columnHeadingRange)
		End Select

		Return valueSets
	End Function

	Private Function _buildProcessGroupsValueSets(universe As Universe) As IProcessImportValueSet()
		' A VB upper bound of 1 gives two slots: the process group key set, then the field
		' collection.
		Dim valueSets(1) As IProcessImportValueSet
		Dim parentObject As ProcessGroup
		Dim userDefinedFieldValueSets As ProcessGroupUserDefinedFieldValueSets

		parentObject = _createProcessGroup(universe)
		valueSets(0) = parentObject

		' The fields start at ProcessGroupName + 1 = 3, right after the abbreviation (1) and name
		' (2) columns.
		userDefinedFieldValueSets = New ProcessGroupUserDefinedFieldValueSets(universe, UserDefinedFieldsColumns.ProcessGroupName + 1, parentObject)
		valueSets(1) = userDefinedFieldValueSets
		' The handler is attached before BuildCollection so that items created while building the
		' collection are also wired.
		AddHandler userDefinedFieldValueSets.ValueSetItemCreated, AddressOf userDefinedFieldsAdded
		userDefinedFieldValueSets.BuildCollection()

		Return valueSets
	End Function

	Private Function _buildProcessesValueSets(universe As Universe) As IProcessImportValueSet()
		' Upper bound 2 gives three slots, ordered group, process, then fields; the process is
		' created from the group object.
		Dim valueSets(2) As IProcessImportValueSet
		Dim parentObject As Process
		Dim processGroupObject As ProcessGroup
		Dim userDefinedFieldValueSets As ProcessUserDefinedFieldValueSets

		processGroupObject = _createProcessGroup(universe)
		valueSets(0) = processGroupObject

		parentObject = _createProcess(processGroupObject)
		valueSets(1) = parentObject

		' The fields start at ProcessName + 1 = 5, after the group abbreviation, group name,
		' process IP and process name columns.
		userDefinedFieldValueSets = New ProcessUserDefinedFieldValueSets(universe, UserDefinedFieldsColumns.ProcessName + 1, parentObject)
		valueSets(2) = userDefinedFieldValueSets
		AddHandler userDefinedFieldValueSets.ValueSetItemCreated, AddressOf userDefinedFieldsAdded
		userDefinedFieldValueSets.BuildCollection()

		Return valueSets
	End Function

	Private Function _buildTasksValueSets(universe As Universe, columnHeadingRange As Microsoft.Office.Interop.Excel.Range) As IProcessImportValueSet()

		Return _buildAllParentKeyColumnsAndUserDefinedFieldsValueSets(universe, columnHeadingRange, GetType(TaskUserDefinedFieldValueSets))

	End Function

	Private Function _buildGatewaysValueSets(universe As Universe, columnHeadingRange As Microsoft.Office.Interop.Excel.Range) As IProcessImportValueSet()

		Return _buildAllParentKeyColumnsAndUserDefinedFieldsValueSets(universe, columnHeadingRange, GetType(GatewayUserDefinedFieldValueSets))

	End Function
	Private Function _buildEventsValueSets(universe As Universe, columnHeadingRange As Microsoft.Office.Interop.Excel.Range) As IProcessImportValueSet()
		Return _buildAllParentKeyColumnsAndUserDefinedFieldsValueSets(universe, columnHeadingRange, GetType(EventUserDefinedFieldValueSets))

	End Function
	Private Function _buildDataObjectsValueSets(universe As Universe, columnHeadingRange As Microsoft.Office.Interop.Excel.Range) As IProcessImportValueSet()

		Return _buildAllParentKeyColumnsAndUserDefinedFieldsValueSets(universe, columnHeadingRange, GetType(DataObjectUserDefinedFieldValueSets))

	End Function

	''' <summary>
	''' Shared by the task, gateway, event and data object sheets. The type passed in must have a
	''' public constructor taking (Universe, Integer, TaskSubProcesses) and must derive from
	''' UserDefinedFieldValueSetsWithVariableParentColumns; otherwise Activator or the cast throws
	''' at run time.
	''' </summary>
	Private Function _buildAllParentKeyColumnsAndUserDefinedFieldsValueSets(universe As Universe, columnHeadingRange As Microsoft.Office.Interop.Excel.Range, allParentKeyColumnsAndUserDefinedFieldsValueSetType As Type) As IProcessImportValueSet()
		Dim valueSets(3) As IProcessImportValueSet
		Dim parentObject As Process
		Dim processGroupObject As ProcessGroup
		Dim taskSubProcessObject As TaskSubProcesses
		Dim userDefinedFieldValueSets As UserDefinedFieldValueSetsWithVariableParentColumns
        Dim firstUserDefinedFieldColumnIndex As Integer

		processGroupObject = _createProcessGroup(universe)
		valueSets(0) = processGroupObject
		parentObject = _createProcess(processGroupObject)
		valueSets(1) = parentObject
		' The task collection is built from the heading range before the field columns are worked
		' out, because its occurrence count sets where they begin.
		taskSubProcessObject = _createTaskSubProcesses(parentObject, columnHeadingRange)
		valueSets(2) = taskSubProcessObject
		' The task key columns start at 5 and take occurrences × columns per occurrence, so with 3
		' occurrences of 2 columns the first field column is 5 + 6 = 11.
		firstUserDefinedFieldColumnIndex = CInt(UserDefinedFieldsColumns.TaskSubProcessIP) + (taskSubProcessObject.NumberOfOccurrences * taskSubProcessObject.NumberOfColumnsInValueSet)

		userDefinedFieldValueSets = CType(Activator.CreateInstance(allParentKeyColumnsAndUserDefinedFieldsValueSetType, universe, firstUserDefinedFieldColumnIndex, taskSubProcessObject), UserDefinedFieldValueSetsWithVariableParentColumns)
		valueSets(3) = userDefinedFieldValueSets
		AddHandler userDefinedFieldValueSets.ValueSetItemCreated, AddressOf userDefinedFieldsAdded
		userDefinedFieldValueSets.BuildCollection()

		Return valueSets
	End Function

	Private Function _createProcessGroup(universe As Universe) As ProcessGroup
		Dim newProcessGroup As ProcessGroup

		' The group key is read from column 1 (abbreviation) and its name from column 2.
		newProcessGroup = ProcessGroup.CreateProcessGroup(universe, _
														UserDefinedFieldsColumns.ProcessGroupAbbreviation, _
														UserDefinedFieldsColumns.ProcessGroupName)
		AddHandler newProcessGroup.ObjectFound, AddressOf OnProcessGroupFound
		AddHandler newProcessGroup.ObjectNotFound, AddressOf OnProcessGroupNotFound
		AddHandler newProcessGroup.ObjectNameMismatch, AddressOf OnProcessGroupNameMismatch
		newProcessGroup.ExitOnInvalidKey = True 'force exit because we shouldn't import anything if a parent key column has errors.

		Return newProcessGroup
	End Function

	Private Function _createProcess(parentProcessGroup As ProcessGroup) As Process
		Dim newProcess As Process

		' The process key is read from column 3 (IP) and its name from column 4, scoped to the
		' given process group.
		newProcess = Process.CreateProcess(UserDefinedFieldsColumns.ProcessIP, _
										UserDefinedFieldsColumns.ProcessName, _
										parentProcessGroup)
		AddHandler newProcess.ObjectNotFound, AddressOf OnProcessNotFound
		AddHandler newProcess.ObjectFound, AddressOf OnProcessFound
		AddHandler newProcess.ObjectNameMismatch, AddressOf OnProcessNameMisMatch

		Return newProcess
	End Function

	Private Function _createTaskSubProcesses(parentProcess As Process, columnHeadingRange As Microsoft.Office.Interop.Excel.Range) As TaskSubProcesses
		Dim taskObject As TaskSubProcesses

		' The task and subprocess key columns start at column 5; the heading range lets the
		' collection find how many occurrences the sheet holds.
		taskObject = New TaskSubProcesses(parentProcess, UserDefinedFieldsColumns.TaskSubProcessIP, columnHeadingRange, False, False, False, False)
		taskObject.BuildCollection()

		Return taskObject
	End Function

End Class
