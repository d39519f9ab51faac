' Imports a "Roles" Excel sheet into a BPMN model by chaining value sets for process group,
' process, task/sub-processes, functional group and role, built parent first so each row is
' resolved from the outermost group inward. Role reads a role name from its key column and RACI
' words from the column after it. It then creates or updates a roleItemClass under the functional
' group item cached by its FunctionalGroup parent. New role names are mirrored into the diagram's
' allRoles list. Added and updated events from the functional group and role sets all go to
' OnDetailModified.
Imports Microsoft.Office.Interop

Friend Class Role
    Inherits ImportCellKeyValueSetBase

    ''' <summary>
    ''' A single space separates RACI words, so a cell holding "Responsible Accountable" sets two
    ''' flags.
    ''' </summary>
    Private Const RACISEPERATOR As Char = " "c

    ''' <summary>
    ''' The flags start False and only _setRACIFlag sets them, only ever to True; nothing here
    ''' clears them, so each row relies on a fresh instance from createNewCellValueType.
    ''' </summary>
    Private isResponsible_ As Boolean = False
    Private isAccountable_ As Boolean = False
    Private isConsulting_ As Boolean = False
    Private isInformation_ As Boolean = False
    ''' <summary>
    ''' These are the words a RACI cell may hold; any other word, including an empty piece left by
    ''' doubled spaces, matches no Case and is ignored.
    ''' </summary>
    Private Class RACICellValues
        Public Const RESPONSIBLE As String = "Responsible"
        Public Const ACCOUNTABLE As String = "Accountable"
        Public Const CONSULTING As String = "Consulting"
        Public Const INFORMATION As String = "Information"
    End Class


    Public ReadOnly Property RoleName() As String
        Get
            Return internalKey.Value
        End Get
    End Property

    Public ReadOnly Property IsResponsible() As Boolean
        Get
            Return isResponsible_
        End Get
    End Property

    Public ReadOnly Property IsAccountable() As Boolean
        Get
            Return isAccountable_
        End Get
    End Property

    Public ReadOnly Property IsConsulting() As Boolean
        Get
            Return isConsulting_
        End Get
    End Property

    Public ReadOnly Property IsInformation() As Boolean
        Get
            Return isInformation_
        End Get
    End Property

    Public Sub New(ByVal startingIndex As Integer, ByVal parent As FunctionalGroup)
        ' The key is read from column startingIndex and bound to the roleName property of
        ' roleItemClass, so a role is identified by its name within its functional group.
        MyBase.New(New ImportObjectValueSetKey(startingIndex, GetType(bpmn.additionalInfo.functionalGroupItemClass.roleItemClass).GetProperty("roleName")), Nothing, True, True, True)
        internalParent = parent
    End Sub

    Protected Overrides Sub parseImportRow(ByVal row As Integer, ByVal range As Excel.Range)
        ' The RACI cell is read from the column just right of the key. An empty cell gives
        ' Nothing, which VB treats as equal to String.Empty, so _parseRACIProperty leaves all
        ' flags False.
        _parseRACIProperty(CType(CType(range.Item(row, internalKey.ColumnIndex + 1), Excel.Range).Value, String))
        internalKey.LoadFromImportRow(row, range)
    End Sub
    ''' <summary>
    ''' Runs on the configured instance with one row's values in parsedRow. It adds a role only when
    ''' the row has a name and the parent's cached group item exists; otherwise result is never
    ''' assigned and Nothing is returned.
    ''' </summary>
    Protected Overrides Function createNewCachedInstance(ByVal row As Integer, ByVal parsedRow As ImportCellKeyValueSetBase) As Object
        Dim parsedRole As Role = parsedRow
        Dim result As Object
        Dim currentItem As bpmn.additionalInfo.functionalGroupItemClass = Nothing
        Dim parentFunctionalGroupItem As bpmn.additionalInfo.functionalGroupItemClass

        parentFunctionalGroupItem = _getFunctionalGroupItemFromParent()

        If parsedRole.RoleName <> String.Empty And Not parentFunctionalGroupItem Is Nothing Then

            With parentFunctionalGroupItem
                Dim uniRole As bpmn.additionalInfo.functionalGroupItemClass.roleItemClass

                uniRole = New bpmn.additionalInfo.functionalGroupItemClass.roleItemClass
                _mapToUniverseRoleInstance(uniRole, parsedRole)
                .addNewRole(uniRole)
                result = uniRole

                Dim thisBPMNDiagram As BPMN.BPMNDiagram
                Dim masterRolesFG As bpmn.additionalInfo.functionalGroupItemClass
                ' The diagram is reached through the parent FunctionalGroup, so this needs the
                ' instance built with a parent, not a per-row copy.
                thisBPMNDiagram = CType(internalParent, FunctionalGroup).diagram
                masterRolesFG = thisBPMNDiagram.allRoles.getFunctionalGroupItem(.functionalGroup, String.Empty)

                ' If allRoles has no item for this functional group, a clone of the current group
                ' item is added. Otherwise only the role name and id are added, and only when that
                ' name is not already listed, so names stay unique in the master list.
                If masterRolesFG Is Nothing Then
                    masterRolesFG = .Clone
                    thisBPMNDiagram.allRoles.add(masterRolesFG)

                ElseIf masterRolesFG.retrieveRoleFromName(uniRole.roleName) Is Nothing Then
                    masterRolesFG.addNewRole(uniRole.roleName, uniRole.roleId, , , , )
                End If
            End With
        End If
        Return result
    End Function

    ''' <summary>
    ''' Looks up an existing role by the row's key value in the parent group item; returns Nothing
    ''' when the key is empty or no role with that name exists.
    ''' </summary>
    Protected Overrides Function getNewInstanceForCache(ByVal parsedRow As ImportCellKeyValueSetBase) As Object
        Dim roleInstance As bpmn.additionalInfo.functionalGroupItemClass.roleItemClass = Nothing

        If parsedRow.IPCode.Value <> String.Empty Then
            roleInstance = _getRoleItemFromParentFunctionalGroup(parsedRow.IPCode.Value)

        End If

        Return roleInstance

    End Function
    ''' <summary>
    ''' A row is dirty when any of the four RACI flags differs from the stored role. The name is not
    ''' compared because it is the lookup key.
    ''' </summary>
    Protected Overrides Function internalIsDirty(ByVal rowNumber As Integer, ByVal parsedRow As ImportCellKeyValueSetBase) As Boolean

        Dim result As Boolean = False

        Dim parsedRole As Role = parsedRow
        Dim uniRoleInstance As bpmn.additionalInfo.functionalGroupItemClass.roleItemClass = _getRoleItemFromParentFunctionalGroup(parsedRole.RoleName)

        If uniRoleInstance.responsible <> parsedRole.IsResponsible OrElse _
           uniRoleInstance.accountable <> parsedRole.IsAccountable OrElse _
           uniRoleInstance.consulting <> parsedRole.IsConsulting OrElse _
           uniRoleInstance.information <> parsedRole.IsInformation Then
            result = True
        End If

        Return result

    End Function
    ''' <summary>
    ''' Updates the matching role in place by name; a row whose name is empty or not found changes
    ''' nothing.
    ''' </summary>
    Protected Overrides Sub internalUpdateCachedInstance(ByVal rowNumber As Integer, ByVal parsedRow As ImportCellKeyValueSetBase)

        Dim roleInstance As bpmn.additionalInfo.functionalGroupItemClass.roleItemClass = Nothing

        If parsedRow.IPCode.Value <> String.Empty Then
            roleInstance = _getRoleItemFromParentFunctionalGroup(parsedRow.IPCode.Value)
            If Not roleInstance Is Nothing Then
                _mapToUniverseRoleInstance(roleInstance, parsedRow)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies this instance's own parsed name and flags onto the given cached role.
    ''' </summary>
    Protected Overrides Sub internalUpdateCachedInstance(ByVal cachedInstance As Object)
        Dim roleInstance As bpmn.additionalInfo.functionalGroupItemClass.roleItemClass = cachedInstance

        _mapToUniverseRoleInstance(roleInstance, Me)

    End Sub

    ''' <summary>
    ''' Each parsed row gets a fresh Role with the same key column but no parent, so its RACI flags
    ''' start False. Lookups through internalParent therefore run on the configured instance, which
    ''' receives the row copy as parsedRow.
    ''' </summary>
    Protected Overrides Function createNewCellValueType() As ImportCellKeyValueSetBase
        Return New Role(internalKey.ColumnIndex, Nothing)
    End Function

    ''' <summary>
    ''' Returns the parent's cached hierarchy instance only when it is a functionalGroupItemClass.
    ''' Nothing or any other type yields Nothing, so callers must check the result.
    ''' </summary>
    Private Function _getFunctionalGroupItemFromParent() As bpmn.additionalInfo.functionalGroupItemClass
        Dim currentItem As bpmn.additionalInfo.functionalGroupItemClass = Nothing
        If (CType(internalParent, FunctionalGroup).CachedUniverseHierarchyInstance IsNot Nothing) AndAlso
            (TypeOf (CType(internalParent, FunctionalGroup).CachedUniverseHierarchyInstance) Is bpmn.additionalInfo.functionalGroupItemClass) Then
            currentItem = CType(CType(internalParent, FunctionalGroup).CachedUniverseHierarchyInstance, bpmn.additionalInfo.functionalGroupItemClass)
        End If

        Return currentItem
    End Function

    Private Function _getRoleItemFromParentFunctionalGroup(ByVal roleName As String) As bpmn.additionalInfo.functionalGroupItemClass.roleItemClass
        Dim roleItemInstance As bpmn.additionalInfo.functionalGroupItemClass.roleItemClass = Nothing
        Dim functionalGroupItemInstance As bpmn.additionalInfo.functionalGroupItemClass
        functionalGroupItemInstance = _getFunctionalGroupItemFromParent()
        If Not functionalGroupItemInstance Is Nothing Then
            roleItemInstance = functionalGroupItemInstance.retrieveRoleFromName(roleName)
        End If

        Return roleItemInstance
    End Function

    ''' <summary>
    ''' A space found after the first character of the trimmed value means several words. The
    ''' untrimmed value is then split, so "Responsible Consulting" sets two flags. A lone word with
    ''' surrounding spaces, such as " Responsible ", goes the single-word path with the trimmed
    ''' value.
    ''' </summary>
    Private Sub _parseRACIProperty(ByVal valueFromRow As String)
        Dim values As String()

        If valueFromRow <> String.Empty Then
            If valueFromRow.Trim.IndexOf(RACISEPERATOR) > 0 Then
                values = valueFromRow.Split(RACISEPERATOR)

                For Each raciValue As String In values
                    _setRACIFlag(raciValue)
                Next

            Else
                _setRACIFlag(valueFromRow.Trim)

            End If
        End If

    End Sub

    Private Sub _setRACIFlag(ByVal raciFlagCellValue As String)
        Select Case raciFlagCellValue
            Case RACICellValues.RESPONSIBLE
                isResponsible_ = True

            Case RACICellValues.ACCOUNTABLE
                isAccountable_ = True

            Case RACICellValues.CONSULTING
                isConsulting_ = True

            Case RACICellValues.INFORMATION
                isInformation_ = True
        End Select

    End Sub

    ''' <summary>
    ''' Copies the name and all four flags, overwriting any flags already on the role rather than
    ''' merging them.
    ''' </summary>
    Private Sub _mapToUniverseRoleInstance(ByVal universeRoleInstance As bpmn.additionalInfo.functionalGroupItemClass.roleItemClass, ByVal sourceRole As Role)
        universeRoleInstance.roleName = sourceRole.RoleName
        universeRoleInstance.responsible = sourceRole.IsResponsible
        universeRoleInstance.accountable = sourceRole.IsAccountable
        universeRoleInstance.consulting = sourceRole.IsConsulting
        universeRoleInstance.information = sourceRole.IsInformation
    End Sub

    Protected Overrides Sub internalLoadFromImportRow(ByVal row As Integer, ByVal range As Excel.Range)
        Me.LoadFromImportRow(row, range)
    End Sub
    ''' <summary>
    ''' The display name is the key itself, so name lookups below reuse the key lookup.
    ''' </summary>
    Protected Overrides ReadOnly Property internalName() As ImportObjectValue
        Get
            Return internalKey
        End Get
    End Property

    Protected Overrides Function nameValueObjectInstance(ByVal objectThatHasProperty As Object) As Object
        Return keyValueObjectInstance(objectThatHasProperty)
    End Function

End Class


Public Class ImportRolesExcelFiles
    Inherits ImportExcelFileUsingImportObjectValues

    ''' <summary>
    ''' Only the worksheet named "Roles" is processed.
    ''' </summary>
    Protected Overrides ReadOnly Property SheetsToProcess() As String()
        Get
            Dim sheetsToProcess_(0) As String
            sheetsToProcess_(0) = "Roles"
            Return sheetsToProcess_
        End Get
    End Property

    ''' <summary>
    ''' Fixed 1-based column numbers for the leading columns; the task/sub-process block starts at
    ''' TaskSubProcessIP and may span several columns.
    ''' </summary>
    Private Enum RolesColumns
        'Please look at the Excel file and change these indices accordingly.
        ProcessGroupAbbreviation = 1
        ProcessGroupName = 2
        ProcessIP = 3
        ProcessName = 4
        TaskSubProcessIP = 5
    End Enum

    Protected Overrides Function buildValueSetsForSheet(ByVal universe As UniverseCollector.Universe, ByVal sheetName As String, ByVal columnHeadingRange As Excel.Range) As IProcessImportValueSet()
        Dim groupValueSets As IProcessImportValueSet()
        Dim firstAvailableColumnIndex As Integer

        'The importValeSets must be in the order in which they should be saved.
        '  Grouper Objects (e.g. Parents) should be created before detail objects (Child)
        ReDim groupValueSets(4)
        Dim processGroupValueSet As ProcessGroup = _createProcessGroup(universe)
        groupValueSets(0) = processGroupValueSet

        Dim processValueSet As Process = _createProcess(processGroupValueSet)
        groupValueSets(1) = processValueSet

        Dim taskSubProcessesValueSet As TaskSubProcesses = _createTaskSubProcesses(processValueSet, columnHeadingRange)
        groupValueSets(2) = taskSubProcessesValueSet

        ' The functional group column follows the task/sub-process block. With 3 occurrences of 2
        ' columns each it is 5 + 3 * 2 = 11, so the role name is in 12 and its RACI cell in 13.
        firstAvailableColumnIndex = RolesColumns.TaskSubProcessIP + taskSubProcessesValueSet.NumberOfOccurrences * taskSubProcessesValueSet.NumberOfColumnsInValueSet
        Dim functionalGroupValueSet As FunctionalGroup = New FunctionalGroup(firstAvailableColumnIndex, taskSubProcessesValueSet)
        groupValueSets(3) = functionalGroupValueSet

        ' Adding or updating a functional group or role counts as a detail change for the import.
        AddHandler functionalGroupValueSet.ObjectAdded, AddressOf OnDetailModified
        AddHandler functionalGroupValueSet.ObjectUpdated, AddressOf OnDetailModified

        firstAvailableColumnIndex += 1
        Dim roleValueSet As Role = New Role(firstAvailableColumnIndex, functionalGroupValueSet)
        groupValueSets(4) = roleValueSet

        AddHandler roleValueSet.ObjectAdded, AddressOf OnDetailModified
        AddHandler roleValueSet.ObjectUpdated, AddressOf OnDetailModified

        Return groupValueSets

    End Function

    ''' <summary>
    ''' Wires a user-defined field set's events to the same handler, so its changes count like other
    ''' detail changes.
    ''' </summary>
    Protected Sub userDefinedFieldsAdded(ByVal item As Object)
        Dim currentItem As UserDefinedFieldValueSet
        currentItem = item

        AddHandler currentItem.ObjectUpdated, AddressOf OnDetailModified
        AddHandler currentItem.ObjectAdded, AddressOf OnDetailModified
    End Sub


    Private Function _createProcessGroup(ByVal universe As UniverseCollector.Universe) As ProcessGroup
        ' The process group set reads its key from the abbreviation column and its name from the
        ' name column, raising found, not-found and name-mismatch events.
        Dim processGroupIPValueSet As ProcessGroup = ProcessGroup.CreateProcessGroup(universe, RolesColumns.ProcessGroupAbbreviation, RolesColumns.ProcessGroupName)
        AddHandler processGroupIPValueSet.ObjectFound, AddressOf OnProcessGroupFound
        AddHandler processGroupIPValueSet.ObjectNotFound, AddressOf OnProcessGroupNotFound
        AddHandler processGroupIPValueSet.ObjectNameMismatch, AddressOf OnProcessGroupNameMismatch
        ' Only the process group set is told to exit on an invalid key; the process and later sets
        ' keep their default behaviour.
        processGroupIPValueSet.ExitOnInvalidKey = True
        Return processGroupIPValueSet
    End Function

    Private Function _createProcess(ByVal parentProcessGroup As ProcessGroup) As Process
        ' The process set is tied to the process group set, so each process is resolved within
        ' that row's group.
        Dim processIPValueSet As Process = Process.CreateProcess(RolesColumns.ProcessIP, RolesColumns.ProcessName, parentProcessGroup)

        AddHandler processIPValueSet.ObjectNotFound, AddressOf OnProcessNotFound
        AddHandler processIPValueSet.ObjectFound, AddressOf OnProcessFound
        AddHandler processIPValueSet.ObjectNameMismatch, AddressOf OnProcessNameMisMatch

        Return processIPValueSet
    End Function

    Private Function _createTaskSubProcesses(ByVal parentProcess As Process, ByVal columnHeadingRange As Excel.Range) As TaskSubProcesses
        ' BuildCollection runs before the set is returned, because buildValueSetsForSheet reads
        ' its occurrence count next to place the functional group and role columns.
        Dim taskSubProcessesInstance As TaskSubProcesses = New TaskSubProcesses(parentProcess, RolesColumns.TaskSubProcessIP, columnHeadingRange)
        taskSubProcessesInstance.BuildCollection()
        Return taskSubProcessesInstance
    End Function

    Protected Overrides Function getStatisticsTracking() As Excel_Interface.Statistics.Interfaces.IStatisticsTrackStatistics
        ' Statistics for this import are filed under the OtherImports category.
        Return New Statistics.ImportExcelFile.ImportExcelFileProcessingStatistics(Statistics.ImportExcelFile.ImportExcelFileProcessingStatisticsConfgurationCategories.OtherImports)
    End Function

    Protected Overrides ReadOnly Property reportDescription() As String
        Get
            Return "Statistics tracking during the Roles import process."
        End Get
    End Property

    Protected Overrides ReadOnly Property reportTitle() As String
        Get
            Return "Roles Import Statistics"
        End Get
    End Property
End Class
