''' <summary>
''' Imports the Data Elements sheet. For each row, a data element name and the CRUD words in the
''' cell to its right become a data item on the BPMN task or gateway the row belongs to.
''' ImportDataElementsExcelFiles chains the process group, process, task/subprocess and DataElement
''' value sets. DataElement reaches its task or gateway through the task/subprocess set's last
''' successfully processed item. Parsing a row sets the four CRUD flags and then loads the name. A
''' new name creates one item in the diagram-wide list and a second item, sharing its id, on the
''' task or gateway. An existing item is compared flag by flag and overwritten.
''' </summary>
Class DataElement
  Inherits ImportCellKeyValueSetBase

  ''' <summary>
  ''' Words in the CRUD cell are split on single spaces. Consecutive spaces produce empty words,
  ''' which match no flag.
  ''' </summary>
  Private Const CRUDSEPERATOR As Char = " "c

  ''' <summary>
  ''' The words _setCRUDFlag recognises in the CRUD cell; any other word is ignored.
  ''' </summary>
  Private Class CRUDCellValues
    Public Const CREATE As String = "Create"
    Public Const READ As String = "Read"
    Public Const UPDATE As String = "Update"
    Public Const DELETE As String = "Delete"
  End Class

  Private parent_ As TaskSubProcesses = Nothing
  ''' <summary>
  ''' CRUD flags start False and are only ever set True by _setCRUDFlag, so a word absent from the
  ''' cell leaves its flag False.
  ''' </summary>
  Private canCreate_ As Boolean = False
  Private canRead_ As Boolean = False
  Private canUpdate_ As Boolean = False
  Private canDelete_ As Boolean = False

  ReadOnly Property DataElementName() As String
    Get
      Return internalKey.Value
    End Get
  End Property

  ReadOnly Property CanCreateData() As Boolean
    Get
      Return canCreate_
    End Get
  End Property

  ReadOnly Property CanReadData() As Boolean
    Get
      Return canRead_
    End Get
  End Property

  ReadOnly Property CanUpdateData() As Boolean
    Get
      Return canUpdate_
    End Get
  End Property

  ReadOnly Property CanDeleteData() As Boolean
    Get
      Return canDelete_
    End Get
  End Property

  ''' <summary>
  ''' The parent is read fresh on each access as the task/subprocess set's
  ''' LastSuccessfulItemProcessed. Every helper that casts it to TaskSubProcessItem therefore
  ''' targets the item that set processed last.
  ''' </summary>
  Protected Overrides Property internalParent() As Object
    Get
      Return parent_.LastSuccessfulItemProcessed
    End Get
    Set(ByVal value As Object)
      Throw New System.NotSupportedException("Setting the internal parent is not supported")
    End Set
  End Property

  ' this is the startingIndex for the first column for the data element, all other column indexes are start index + position in the list of columns
  Public Sub New(ByVal startingIndex As Integer, ByVal parent As TaskSubProcesses)
    ' The key reads the name from column startingIndex into dataItemClass.dataName; parseImportRow
    ' reads the CRUD words from startingIndex + 1.
    MyBase.New(New ImportObjectValueSetKey(startingIndex, GetType(bpmn.additionalInfo.dataItemClass).GetProperty("dataName")), Nothing, True, True, True)

    parent_ = parent
  End Sub

  ''' <summary>
  ''' The CRUD cell is the one just right of the key cell. An empty cell gives Nothing, which VB
  ''' compares equal to String.Empty, so no flag is set. Flags are parsed before the key is loaded,
  ''' and the key load throws an ImportExcelFileException when its cell cannot be read.
  ''' </summary>
  Protected Overrides Sub parseImportRow(ByVal row As Integer, ByVal range As Microsoft.Office.Interop.Excel.Range)
    _parseCRUDProperty(CStr(CType(range.Item(row, internalKey.ColumnIndex + 1), Microsoft.Office.Interop.Excel.Range).Value))
    internalKey.LoadFromImportRow(row, range)
  End Sub

  ''' <summary>
  ''' Creates items only when the row has a name and the diagram-wide list exists; otherwise it
  ''' returns Nothing. Example: name Orders with "Create Read" adds an item named Orders to the
  ''' diagram list. It then adds a second item to the task or gateway with the same id, name Orders,
  ''' create and read True, and update and delete False. The diagram-level item is returned.
  ''' </summary>
  Protected Overrides Function createNewCachedInstance(ByVal row As Integer, ByVal parsedRow As ImportCellKeyValueSetBase) As Object
    Dim newData As Object
    Dim dataElementCollection As bpmn.additionalInfo.dataElementsClass
    Dim allDataElements As bpmn.additionalInfo.dataElementsClass
    Dim parsedDataElementRow As DataElement

    parsedDataElementRow = parsedRow
    dataElementCollection = Nothing

    ' used to check for duplicate mappings of cells to data elements
    allDataElements = _getAllDataElementsFromParentDiagram()

    If parsedDataElementRow.DataElementName <> String.Empty And Not allDataElements Is Nothing Then
      Dim newDataElement = New bpmn.additionalInfo.dataItemClass

      ' update name first before checking if matches
      newDataElement.dataName = CType(parsedDataElementRow.internalName.Value, String)

      ' The diagram-wide item is added first and stays added even when the task or gateway has no
      ' data element list. The task-level copy takes its id from this item after the add.
      allDataElements.add(newDataElement)

      ' there is data in the data element row build it
      _createDataElementInParent(newDataElement, parsedDataElementRow)
      newData = newDataElement
    End If

    Return newData
  End Function

  ''' <summary>
  ''' Looks up an existing item in the task or gateway list by the row's IPCode value. Returns
  ''' Nothing when that value is empty, the list is missing or nothing matches.
  ''' </summary>
  Protected Overrides Function getNewInstanceForCache(ByVal parsedRow As ImportCellKeyValueSetBase) As Object
    Dim dataElement As bpmn.additionalInfo.dataItemClass = Nothing

    ' locate the data to see if an existing data item already matches the requirement
    If parsedRow.IPCode.Value <> String.Empty Then
      dataElement = _getDataItemFromParentDataElements(parsedRow.IPCode.Value)
    End If

    getNewInstanceForCache = dataElement
  End Function

  ''' <summary>
  ''' Only the four CRUD flags are compared; the name serves for the lookup and is not compared. The
  ''' first differing flag makes the row dirty: a stored read of False against a cell containing
  ''' Read returns True. Requires that an item with this name already exists in the task or gateway
  ''' list.
  ''' </summary>
  Protected Overrides Function internalIsDirty(ByVal rowNumber As Integer, ByVal parsedRow As ImportCellKeyValueSetBase) As Boolean
    Dim dataItem As bpmn.additionalInfo.dataItemClass
    Dim dirty As Boolean = False
    Dim parsedDataElement As DataElement = parsedRow
    ' dataElement existing_ is not nothing if we got to isDirty. iID probably exists is not just created. 
    dataItem = _getDataItemFromParentDataElements(parsedDataElement.DataElementName)
    If dataItem.create <> parsedDataElement.canCreate_ Then
      dirty = True
    ElseIf dataItem.read <> parsedDataElement.canRead_ Then
      dirty = True
    ElseIf dataItem.update <> parsedDataElement.canUpdate_ Then
      dirty = True
    ElseIf dataItem.delete <> parsedDataElement.canDelete_ Then
      dirty = True
    End If

    Return dirty
  End Function

  ''' <summary>
  ''' Overwrites the name and all four flags of the matching task-level item with the parsed row's
  ''' values. An empty IPCode or no match leaves everything unchanged.
  ''' </summary>
  Protected Overrides Sub internalUpdateCachedInstance(ByVal rowNumber As Integer, ByVal parsedRow As ImportCellKeyValueSetBase)
    Dim existingDataElement As bpmn.additionalInfo.dataItemClass = Nothing
    ' determine if a dataitem allready exists
    If parsedRow.IPCode.Value <> String.Empty Then
      existingDataElement = _getDataItemFromParentDataElements(parsedRow.IPCode.Value)
      If Not existingDataElement Is Nothing Then
        _mapToUniverseDataElementInstance(existingDataElement, CType(parsedRow, DataElement))
      End If
    End If
  End Sub

  ''' <summary>
  ''' Same mapping, but from this instance's own values onto the given cached item, which must be a
  ''' dataItemClass.
  ''' </summary>
  Protected Overrides Sub internalUpdateCachedInstance(ByVal cachedInstance As Object)
    _mapToUniverseDataElementInstance(cachedInstance, Me)
  End Sub

  ''' <summary>
  ''' New instances take the same key column and start with all CRUD flags False; no parent is
  ''' passed.
  ''' </summary>
  Protected Overrides Function createNewCellValueType() As ImportCellKeyValueSetBase
    Return New DataElement(internalKey.ColumnIndex, Nothing)
  End Function

  ''' <summary>
  ''' Returns the data element list of the current task or gateway, or Nothing for any other
  ''' hierarchy instance.
  ''' </summary>
  Private Function _getDataElementsFromParent() As bpmn.additionalInfo.dataElementsClass
    Dim dataElementCollection As bpmn.additionalInfo.dataElementsClass = Nothing
    Dim hierarchyInstance As Object = CType(Me.internalParent, TaskSubProcessItem).CachedUniverseHierarchyInstance
    If TypeOf hierarchyInstance Is BPMN.BPMNTask Then
      dataElementCollection = CType(hierarchyInstance, BPMN.BPMNTask).dataElements
    ElseIf TypeOf hierarchyInstance Is BPMN.BPMNGateway Then
      dataElementCollection = CType(hierarchyInstance, BPMN.BPMNGateway).dataElements
    End If
    Return dataElementCollection
  End Function

  ''' <summary>
  ''' Goes from the current task or gateway to its BPMNDiagram and returns the diagram's
  ''' allDataElements. Returns Nothing when the hierarchy instance is neither kind or has no
  ''' diagram.
  ''' </summary>
  Private Function _getAllDataElementsFromParentDiagram() As bpmn.additionalInfo.dataElementsClass
    Dim dataElementCollection As bpmn.additionalInfo.dataElementsClass = Nothing

    Dim parentDiagram As BPMN.BPMNDiagram = Nothing
    Dim hierarchyInstance As Object = CType(Me.internalParent, TaskSubProcessItem).CachedUniverseHierarchyInstance
    If TypeOf hierarchyInstance Is BPMN.BPMNTask Then
      parentDiagram = CType(hierarchyInstance, BPMN.BPMNTask).BPMNDiagram
    ElseIf TypeOf hierarchyInstance Is BPMN.BPMNGateway Then
      parentDiagram = CType(hierarchyInstance, BPMN.BPMNGateway).BPMNDiagram
    End If

    If Not parentDiagram Is Nothing Then
      dataElementCollection = parentDiagram.allDataElements
    End If

    Return dataElementCollection
  End Function

  ''' <summary>
  ''' Adds a separate item to the task or gateway list rather than the diagram-level item itself,
  ''' copying its id so both refer to the same element. Nothing is added when that list is Nothing.
  ''' </summary>
  Private Sub _createDataElementInParent(ByVal dataElementReferenceForValues As bpmn.additionalInfo.dataItemClass, ByVal parsedDataElementRow As DataElement)
    Dim dataElementCollection As bpmn.additionalInfo.dataElementsClass = _getDataElementsFromParent()
    With CType(Me.internalParent, TaskSubProcessItem).CachedUniverseHierarchyInstance
      If Not dataElementCollection Is Nothing Then
        Dim newDataElement = New bpmn.additionalInfo.dataItemClass
        newDataElement.id = dataElementReferenceForValues.id
        _mapToUniverseDataElementInstance(newDataElement, parsedDataElementRow)

        dataElementCollection.add(newDataElement)
      End If
    End With
  End Sub

  ''' <summary>
  ''' Name lookup is delegated to getDataElementFromName; the result is Nothing when the task or
  ''' gateway has no list.
  ''' </summary>
  Private Function _getDataItemFromParentDataElements(ByVal dataElementName As String) As bpmn.additionalInfo.dataItemClass
    Dim dataElement As bpmn.additionalInfo.dataItemClass = Nothing

    ' locate the data to see if an existing data item already matches the requirement
    Dim dataElementCollection As bpmn.additionalInfo.dataElementsClass = _getDataElementsFromParent()
    If Not dataElementCollection Is Nothing Then
      dataElement = dataElementCollection.getDataElementFromName(dataElementName)
    End If

    Return dataElement
  End Function

  ''' <summary>
  ''' A value whose trimmed form contains an inner space is split into words, and each word is
  ''' matched separately. Otherwise the trimmed value is matched as one word. Example: "Create
  ''' Delete" has a space at index 6 and sets create and delete. " Read " trims to Read with no
  ''' inner space and sets read. Leading spaces become empty words after the split and are ignored.
  ''' </summary>
  Private Sub _parseCRUDProperty(ByVal valueFromRow As String)
    Dim crudFlags() As String
    Dim crudFlag As String

    If valueFromRow <> String.Empty Then
      If valueFromRow.Trim.IndexOf(CRUDSEPERATOR) > 0 Then
        crudFlags = valueFromRow.Split(CRUDSEPERATOR)

        For Each crudFlag In crudFlags
          _setCRUDFlag(crudFlag)
        Next
      Else
        _setCRUDFlag(valueFromRow.Trim)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Each word is compared against the CRUDCellValues constants. Unknown and empty words change
  ''' nothing, and a repeated word sets the same flag again.
  ''' </summary>
  Private Sub _setCRUDFlag(ByVal crudFlagCellValue As String)
    Select Case crudFlagCellValue
      Case CRUDCellValues.CREATE
        canCreate_ = True
      Case CRUDCellValues.READ
        canRead_ = True
      Case CRUDCellValues.UPDATE
        canUpdate_ = True
      Case CRUDCellValues.DELETE
        canDelete_ = True
    End Select
  End Sub

  ''' <summary>
  ''' Copies the name and all four flags, so a word missing from the row clears a flag previously
  ''' set on the item.
  ''' </summary>
  Private Sub _mapToUniverseDataElementInstance(ByVal universeDataElementInstance As bpmn.additionalInfo.dataItemClass, ByVal dataElement As DataElement)
    universeDataElementInstance.dataName = dataElement.DataElementName
    universeDataElementInstance.create = dataElement.CanCreateData
    universeDataElementInstance.read = dataElement.CanReadData
    universeDataElementInstance.update = dataElement.CanUpdateData
    universeDataElementInstance.delete = dataElement.CanDeleteData
  End Sub

  ''' <summary>
  ''' Row loading is delegated to the base LoadFromImportRow.
  ''' </summary>
  Protected Overrides Sub internalLoadFromImportRow(ByVal row As Integer, ByVal range As Microsoft.Office.Interop.Excel.Range)
    LoadFromImportRow(row, range)
  End Sub

  ''' <summary>
  ''' The name and the key are the same value object, so a row's name is also its lookup key.
  ''' </summary>
  Protected Overrides ReadOnly Property internalName() As ImportObjectValue
    Get
      Return internalKey
    End Get
  End Property

  ''' <summary>
  ''' Likewise, the name's source object is the key's source object.
  ''' </summary>
  Protected Overrides Function nameValueObjectInstance(ByVal objectThatHasProperty As Object) As Object
    Return keyValueObjectInstance(objectThatHasProperty)
  End Function
End Class

''' <summary>
''' Importer for the Data Elements sheet; its statistics use the OtherImports category.
''' </summary>
Public Class ImportDataElementsExcelFiles
  Inherits ImportExcelFileUsingImportObjectValues
#Region " Excel Columns Enumerations "
  ''' <summary>
  ''' One-based columns of the leading fields; the task/subprocess columns start at column 5.
  ''' </summary>
  Private Enum DataElementsColumns

    ProcessGroupAbbreviation = 1
    ProcessGroupName = 2
    ProcessIP = 3
    ProcessName = 4
    TaskSubProcessIP = 5
  End Enum

#End Region


  Protected Overrides ReadOnly Property reportDescription() As String
    Get
      Return "Statistics tracking during the Data Elements import process."
    End Get
  End Property

  Protected Overrides ReadOnly Property reportTitle() As String
    Get
      Return "Data Elements Import Statistics"
    End Get
  End Property

  Protected Overrides ReadOnly Property SheetsToProcess() As String()
    Get
      Return New String() {"Data Elements"}
    End Get
  End Property

  Protected Overrides Function getStatisticsTracking() As Statistics.Interfaces.IStatisticsTrackStatistics
    Return New Statistics.ImportExcelFile.ImportExcelFileProcessingStatistics(Statistics.ImportExcelFile.ImportExcelFileProcessingStatisticsConfgurationCategories.OtherImports)
  End Function

  ''' <summary>
  ''' Builds the chain in parent order at indexes 0 to 3. The data element key column follows every
  ''' task/subprocess column: 4 occurrences of 2 columns put it at 5 + 4 * 2 = 13, with the CRUD
  ''' words in column 14.
  ''' </summary>
  Protected Overrides Function buildValueSetsForSheet(ByVal universe As UniverseCollector.Universe, ByVal sheetName As String, ByVal columnHeadingRange As Microsoft.Office.Interop.Excel.Range) As IProcessImportValueSet()
    Dim _processGroup As ProcessGroup
    Dim _process As Process
    Dim taskSubProcess As TaskSubProcesses
    Dim dataElement As DataElement
    Dim dataElementColumnsOffset As Integer
    Dim processImportValueSet(3) As IProcessImportValueSet 'an array of operations that are used to process the import valueset

    _processGroup = _createProcessGroup(universe)
    processImportValueSet(0) = _processGroup

    _process = _createProcess(_processGroup)
    processImportValueSet(1) = _process

    taskSubProcess = _createTaskSubProcesses(_process, columnHeadingRange)
    processImportValueSet(2) = taskSubProcess

    dataElementColumnsOffset = DataElementsColumns.TaskSubProcessIP + (taskSubProcess.NumberOfOccurrences * taskSubProcess.NumberOfColumnsInValueSet)
    dataElement = New DataElement(dataElementColumnsOffset, taskSubProcess)
    processImportValueSet(3) = dataElement

    ' Additions and updates of data elements both go to OnDetailModified.
    AddHandler dataElement.ObjectAdded, AddressOf OnDetailModified
    AddHandler dataElement.ObjectUpdated, AddressOf OnDetailModified

    Return processImportValueSet
  End Function

  ''' <summary>
  ''' Hooks the same modification handler to a user defined field value set. Any other item type
  ''' raises an InvalidCastException at the cast.
  ''' </summary>
  Protected Sub userDefinedFieldsAdded(ByVal item As Object)
    Dim userDefinedFieldItem = CType(item, UserDefinedFieldValueSet)
    AddHandler userDefinedFieldItem.ObjectUpdated, AddressOf OnDetailModified
    AddHandler userDefinedFieldItem.ObjectAdded, AddressOf OnDetailModified
  End Sub

  Private Function _createProcessGroup(universe As UniverseCollector.Universe) As ProcessGroup
    ' this valueset is just a place holder and an actual value to parent the postprocess operation
    Dim _processGroup As ProcessGroup = ProcessGroup.CreateProcessGroup(universe, DataElementsColumns.ProcessGroupAbbreviation, DataElementsColumns.ProcessGroupName)
    AddHandler _processGroup.ObjectFound, AddressOf OnProcessGroupFound
    AddHandler _processGroup.ObjectNotFound, AddressOf OnProcessGroupNotFound
    AddHandler _processGroup.ObjectNameMismatch, AddressOf OnProcessGroupNameMismatch
    _processGroup.ExitOnInvalidKey = True
    Return _processGroup
  End Function

  Private Function _createProcess(ByVal parentProcessGroup As ProcessGroup) As Process
    Dim _process As Process = Process.CreateProcess(DataElementsColumns.ProcessIP, DataElementsColumns.ProcessName, parentProcessGroup)
    AddHandler _process.ObjectNotFound, AddressOf OnProcessNotFound
    AddHandler _process.ObjectFound, AddressOf OnProcessFound
    AddHandler _process.ObjectNameMismatch, AddressOf OnProcessNameMisMatch
    Return _process
  End Function

  Private Function _createTaskSubProcesses(parentProcess As Process, columnHeadingRange As Microsoft.Office.Interop.Excel.Range) As TaskSubProcesses
    Dim _taskSubProcess = New TaskSubProcesses(parentProcess, DataElementsColumns.TaskSubProcessIP, columnHeadingRange, False, False, False, False)
    ' BuildCollection runs before NumberOfOccurrences and NumberOfColumnsInValueSet are read for
    ' the data element offset.
    _taskSubProcess.BuildCollection()

    Return _taskSubProcess
  End Function
End Class
