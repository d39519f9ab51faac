' Imports rows of the Collaboration sheet, turning each row's collaboration detail into an item on
' the BPMN task or gateway reached through the task/subprocess value set.
' ImportCollaborationExcelFile builds four chained value sets for the sheet: process group,
' process, task/subprocess and the Collaboration detail. Each set is created from the one before
' it, and the detail's first column sits after every task/subprocess column. Existing items are
' looked up by the row's key value. A new item receives the key and description before it is added
' to the task's or gateway's collection.
Partial Class Collaboration
  Inherits ImportDetailValueSet

  ' the columns Name, hyperlink, description
  Private Const NUMBEROFDETAILCOLUMNS As Integer = 3

  ''' <summary>
  ''' Positions 0 to 2 of the name, hyperlink and description columns within one collaboration
  ''' detail.
  ''' </summary>
  Private Enum DetailColumns
    Name = 0
    Hyperlink = 1
    Description = 2
  End Enum

  ''' <summary>
  ''' Hands the instance to the base copy constructor; createNewDetailValueSetInstance relies on it
  ''' to create sibling value sets.
  ''' </summary>
  Private Sub New(ByVal collaborationToCopy As Collaboration)
    MyBase.New(collaborationToCopy)
  End Sub

  ''' <summary>
  ''' Returns Nothing and adds nothing when the parent hierarchy instance is neither a task nor a
  ''' gateway. Otherwise it writes the key and description onto a fresh item, appends the item to
  ''' that collection and returns it.
  ''' </summary>
  Protected Overrides Function createNewDetailCachedInstance(ByVal parsedRow As ImportCellKeyValueSetBase) As Object
    Dim collaborationCollection As bpmn.additionalInfo.collaborationCollectionClass
    Dim newCollaborationItem As bpmn.additionalInfo.collaborationItemClass

    newCollaborationItem = Nothing
    ' parsedRow must be a Collaboration; any other ImportCellKeyValueSetBase raises an
    ' InvalidCastException at this cast.
    With CType(parsedRow, Collaboration)
      collaborationCollection = _getDetailCollection()
      If Not collaborationCollection Is Nothing Then
        ' Each value object below is passed as its own source, so the cell value it loaded is
        ' written into the matching property of the new item.
        newCollaborationItem = New bpmn.additionalInfo.collaborationItemClass

        ' give the collaboration its key value
        .internalKey.SetValue(.internalKey, newCollaborationItem)

        ' set collaboration description
        .Description.SetValue(.Description, newCollaborationItem)

        ' add to the data item collection for the cell value set
        collaborationCollection.add(newCollaborationItem)
      End If
    End With

    createNewDetailCachedInstance = newCollaborationItem
  End Function

  Protected Overrides Function getDetailCachedInstance(ByVal parsedRow As ImportCellKeyValueSetBase) As Object
    Dim collaborationItem As bpmn.additionalInfo.collaborationItemClass = Nothing

    ' locate the data to see if an existing collaboration item already matches the key
    Dim collaborationCollection As bpmn.additionalInfo.collaborationCollectionClass = _getDetailCollection()

    If Not collaborationCollection Is Nothing Then
      ' Matching goes by the parsed row's key string, and the result is whatever getCollaboration
      ' returns for it. The result is Nothing when there is no collection.
      collaborationItem = collaborationCollection.getCollaboration(CType(parsedRow, Collaboration).internalKey.Value)
    End If

    getDetailCachedInstance = collaborationItem
  End Function

  Protected Overrides Function createNewDetailValueSetInstance() As ImportDetailValueSet
    Return New Collaboration(Me)
  End Function

  ''' <summary>
  ''' Only a BPMNTask or a BPMNGateway carries a collaboration list. Any other hierarchy instance
  ''' yields Nothing, which both callers treat as nothing to look up or add.
  ''' </summary>
  Private Function _getDetailCollection() As bpmn.additionalInfo.collaborationCollectionClass
    Dim collaborationCollection As bpmn.additionalInfo.collaborationCollectionClass = Nothing
    Dim hierarchyInstance As Object = Me.internalParentAsTaskSubProcessItem.CachedUniverseHierarchyInstance
    If TypeOf hierarchyInstance Is BPMN.BPMNTask Then
      collaborationCollection = CType(hierarchyInstance, BPMN.BPMNTask).collaboration
    ElseIf TypeOf hierarchyInstance Is BPMN.BPMNGateway Then
      collaborationCollection = CType(hierarchyInstance, BPMN.BPMNGateway).collaboration
    End If
    _getDetailCollection = collaborationCollection
  End Function
End Class

''' <summary>
''' Sheet importer that runs each Collaboration row through the chained value sets built below and
''' reports additions and updates through OnDetailModified.
''' </summary>
Public Class ImportCollaborationExcelFile
  Inherits ImportExcelFileUsingImportObjectValues

#Region " Excel Columns Enumerations "

  ''' <summary>
  ''' One-based sheet columns of the fixed leading fields; the repeating task/subprocess columns
  ''' start at column 5.
  ''' </summary>
  Private Enum DataElementsColumns

    ProcessGroupAbbreviation = 1
    ProcessGroupName = 2
    ProcessIP = 3
    ProcessName = 4
    TaskSubProcessIP = 5
  End Enum

#End Region

  Private Const DETAILNAME As String = "Collaboration"
  Private Const DESCRIPTION As String = "Statistics tracking during the Collaborations import process."
  Private Const TITLE As String = "Collaborations Import Statistics"
  Private Const SHEETNAME As String = "Collaboration"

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
      Return New String() {"Collaboration"}
    End Get
  End Property

  ''' <summary>
  ''' Each value set is built from the one before it and stored in that order at indexes 0 to 3. The
  ''' collaboration detail starts after every task/subprocess column, so 2 occurrences of 3 columns
  ''' each give an offset of 5 + 2 * 3 = 11.
  ''' </summary>
  Protected Overrides Function buildValueSetsForSheet(ByVal universe As UniverseCollector.Universe, ByVal sheetName As String, ByVal columnHeadingRange As Microsoft.Office.Interop.Excel.Range) As IProcessImportValueSet()
    Dim _processGroup As ProcessGroup
    Dim _process As Process
    Dim taskSubProcess As TaskSubProcesses
    Dim collaboration As Collaboration
    Dim collaborationColumnsOffset As Integer
    Dim processImportValueSet(3) As IProcessImportValueSet 'an array of operations that are used to process the import valueset

    _processGroup = _createProcessGroup(universe)
    processImportValueSet(0) = _processGroup

    _process = _createProcess(_processGroup)
    processImportValueSet(1) = _process

    taskSubProcess = _createTaskSubProcesses(_process, columnHeadingRange)
    processImportValueSet(2) = taskSubProcess

    collaborationColumnsOffset = DataElementsColumns.TaskSubProcessIP + (taskSubProcess.NumberOfOccurrences * taskSubProcess.NumberOfColumnsInValueSet)
    collaboration = New Collaboration(collaborationColumnsOffset, taskSubProcess)
    processImportValueSet(3) = collaboration

    ' Additions and updates of collaboration items both go to the same handler.
    AddHandler collaboration.ObjectAdded, AddressOf OnDetailModified
    AddHandler collaboration.ObjectUpdated, AddressOf OnDetailModified

    Return processImportValueSet
  End Function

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

  Private Function _createTaskSubProcesses(ByVal parentProcess As Process, ByVal columnHeadingRange As Microsoft.Office.Interop.Excel.Range) As TaskSubProcesses
    Dim _taskSubProcess = New TaskSubProcesses(parentProcess, DataElementsColumns.TaskSubProcessIP, columnHeadingRange, False, False, False, False)
    ' BuildCollection runs before returning, ahead of buildValueSetsForSheet reading
    ' NumberOfOccurrences and NumberOfColumnsInValueSet for the detail offset.
    _taskSubProcess.BuildCollection()

    Return _taskSubProcess
  End Function
End Class
