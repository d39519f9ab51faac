' Imports one software-support entry per row for the task or gateway that the parent
' TaskSubProcesses row resolves to. The key is the software package name, followed by solution,
' application, hyperlink, command line, system components, customization level and description.
' isValidInput enforces which columns may be filled together. areImportValuesDifferent decides
' whether the cached item must change. createNewCachedInstance and updateCachedInstanceObject then
' write the values to a softwareSupportItemClass held in the parent's softwareSupport collection.
' Solutions and applications are recorded twice: once in the diagram-wide allSolutions collection
' and once as a clone in the item's own solutions. cachedInstanceObjectsIPCode_ is filled as a
' side effect of the software-support lookups and later narrows key matching.
Option Explicit On

Imports BPMN
Imports BPMN.additionalInfo

Class SoftwareMapping
    Inherits ImportDetailValueSet

    ''' <summary>
    ''' Offsets 0 to 7 of DetailColumns; the base constructor is told that this value set spans this
    ''' many columns.
    ''' </summary>
    Private Const NUMBEROFDETAILCOLUMNS As Integer = 8
    Private solutionItem_ As solutionItemClass = Nothing
    ''' <summary>
    ''' Filled ByRef by _getSoftwareSupportCollection with the task's IPCode or the gateway's name.
    ''' While it is Nothing, doesCachedInstanceObjectKeyMatchImportRow adds no extra check.
    ''' </summary>
    Private cachedInstanceObjectsIPCode_ As String

    ''' <summary>
    ''' Offsets from detailStartColumn. SoftwarePackage is the key and Description goes to the base
    ''' constructor. The other six are added to the detail list in enum order starting at Solution,
    ''' so their detail index is the offset minus one: Solution is 0 and CustomizationLevel is 5.
    ''' </summary>
    Private Enum DetailColumns
        SoftwarePackage = 0
        Solution = 1
        Application = 2
        Hyperlink = 3
        CommandLine = 4
        SystemComponents = 5
        CustomizationLevel = 6
        Description = 7
    End Enum

    ''' <summary>
    ''' Used by createNewDetailValueSetInstance to copy an existing mapping through the base copy
    ''' constructor.
    ''' </summary>
    Private Sub New(ByVal softwareMappingToCopy As SoftwareMapping)
        MyBase.New(softwareMappingToCopy)
    End Sub

    ''' <summary>
    ''' Reads the package (the key) and its six details from the columns starting at
    ''' detailStartColumn, in DetailColumns order, for the task or gateway of the parent's row.
    ''' </summary>
    Public Sub New(ByVal detailStartColumn As Integer, ByVal parent As TaskSubProcesses)
        ' With detailStartColumn 11, the package is read from column 11, the solution from 12 and
        ' the description from 18.
        MyBase.New(parent, _
                   New ImportObjectValueSetKey(detailStartColumn + DetailColumns.SoftwarePackage, GetType(softwareSupportItemClass).GetProperty("softwareProgramName")), _
                   New ImportObjectValue(detailStartColumn + DetailColumns.Description, GetType(softwareSupportItemClass).GetProperty("description")), _
                   NUMBEROFDETAILCOLUMNS)
        ' Solution and Application have no target property, so reflection writes nothing for them.
        ' create and update copy them into solution collections by hand.
        add(New ImportObjectValue(detailStartColumn + DetailColumns.Solution, Nothing))
        add(New ImportObjectValue(detailStartColumn + DetailColumns.Application, Nothing))
        ' The hyperlink uses its own value type, whose GetFullHyperlinkValueObject is used when
        ' comparing.
        add(New ImportHyperlinkObjectValue(detailStartColumn + DetailColumns.Hyperlink, GetType(softwareSupportItemClass)))
        add(New ImportObjectValue(detailStartColumn + DetailColumns.CommandLine, GetType(softwareSupportItemClass).GetProperty("commandLine")))
        add(New ImportObjectValue(detailStartColumn + DetailColumns.SystemComponents, GetType(softwareSupportItemClass).GetProperty("systemComponents")))
        add(New ImportObjectValue(detailStartColumn + DetailColumns.CustomizationLevel, GetType(softwareSupportItemClass).GetProperty("customizationLevel")))
    End Sub

#Region "Protected Functions"

    ''' <summary>
    ''' Applies three rules in turn, and each later rule runs only if the earlier ones passed, so at
    ''' most one error is raised per row. First, the detail columns need a package. Second, a
    ''' solution needs a package. Third, an application needs a non-empty solution. Example: no
    ''' package but a command line gives False with the error on the key column. A package with
    ''' application "A" and a blank solution gives False with the error on the application column.
    ''' </summary>
    Protected Overrides Function isValidInput(ByVal row As Integer, ByVal parsedRow As ImportCellKeyValueSetBase) As Boolean
        Dim rb As Boolean = True
        Dim msd As SoftwareMapping
        Dim isKeys As Boolean
        Dim isData As Boolean
        Dim parsed As ParsedData

        msd = CType(parsedRow, SoftwareMapping)
        parsed = _getParsedData(msd)
        ' The package counts as present whenever its value is not Nothing.
        isKeys = Not (parsed.Key.Value Is Nothing)
        If isKeys Then
            rb = True
        Else
            ' Solution and Application are left out here because the checks below cover them. Or
            ' evaluates every operand, which is harmless because these are plain HasValue reads.
            isData = parsed.HyperLink.HasValue Or parsed.CommandLine.HasValue Or _
                parsed.SystemComponents.HasValue Or parsed.CustomizationLevel.HasValue Or _
                parsed.Description.HasValue

            If isData Then
                rb = False
                raiseValidationError(row, parsed.Key.ColumnIndex, "Hyperlink, Commandline, System Components, Customization Level nor Description may be specified without a Software Package being specified.")
            Else
                rb = True
            End If
        End If

        If rb Then
            If parsed.Solution.HasValue Then
                If Len(CType(parsed.Solution.Value, String)) > 0 And Len(parsed.Key.Value) = 0 Then
                    rb = False
                    raiseValidationError(row, parsed.Solution.ColumnIndex, "Solution may not be specified without a Software Package being specified.")
                End If
            End If
        End If

        ' Only a non-empty application triggers this rule, and it is then tested against the
        ' solution text.
        If rb Then
            If parsed.Application.HasValue Then
                If Len(CType(parsed.Application.Value, String)) > 0 And Len(CType(parsed.Solution.Value, String)) = 0 Then
                    rb = False
                    raiseValidationError(row, parsed.Application.ColumnIndex, "Application may not be specified without a Solution being specified.")
                End If
            End If
        End If

        Return rb
    End Function

    ''' <summary>
    ''' These overrides are marked Obsolete with the error flag set, so any direct reference to them
    ''' in source fails to compile. The cached-instance methods below are the ones that do the work.
    ''' </summary>
    <Obsolete("This method is no longer neccessary", True)> _
    Protected Overrides Function createNewDetailCachedInstance(ByVal parsedRow As ImportCellKeyValueSetBase) As Object

    End Function

    <Obsolete("This method is no longer neccessary", True)> _
    Protected Overrides Function getDetailCachedInstance(ByVal parsedRow As ImportCellKeyValueSetBase) As Object

    End Function

    <Obsolete("This method is no longer neccessary", True)> _
    Protected Overrides Function createNewDetailValueSetInstance() As ImportDetailValueSet
        Return New SoftwareMapping(Me)
    End Function

    <Obsolete("This method is no longer neccessary", True)> _
    Protected Overrides Sub setDetailColumnValue(ByVal rowNumber As Integer, ByVal parsedRow As ImportCellKeyValueSetBase, ByVal detailObjectValue As ImportObjectValue)

    End Sub

    <Obsolete("This method is no longer neccessary", True)> _
    Protected Overrides Sub setDetailColumnValue(ByVal cachedInstance As Object, ByVal detailObjectValue As ImportObjectValue)

    End Sub

    <Obsolete("This method is no longer neccessary", True)> _
    Protected Overrides Function internalIsDetailDirty(ByVal rowNumber As Integer, ByVal parsedRow As ImportCellKeyValueSetBase, ByVal detailObjectValue As ImportObjectValue) As Boolean

    End Function

    ''' <summary>
    ''' Looks up an existing item by package name in the parent task's or gateway's softwareSupport
    ''' collection. As a side effect it records the parent code in cachedInstanceObjectsIPCode_. It
    ''' throws ImportExcelFileException when the parent cannot be resolved.
    ''' </summary>
    Protected Overrides Function getNewInstanceForCache(ByVal parsedRow As ImportCellKeyValueSetBase) As Object
        Return _getSoftwareSupportItem(CType(parsedRow, SoftwareMapping))
    End Function

    ''' <summary>
    ''' Returns True at the first difference found. The checks run in this order: the base
    ''' comparison, the key, the full hyperlink object, system components, customization level, and
    ''' then the solution and application. Command line and description get no extra check in this
    ''' override. A blank solution name leaves the result False.
    ''' </summary>
    Protected Overrides Function areImportValuesDifferent(ByVal parsedRow As ImportCellKeyValueSetBase, ByVal cachedInstanceObject As Object) As Boolean
        Dim rb As Boolean = True
        Dim sm As SoftwareMapping
        Dim ohv As ImportHyperlinkObjectValue
        Dim solName As String
        Dim solItem As solutionItemClass
        Dim appName As String

        rb = MyBase.areImportValuesDifferent(parsedRow, cachedInstanceObject)

        'compare the details of the parsed row and the cached instance object
        If Not rb And TypeOf parsedRow Is SoftwareMapping Then
            sm = CType(parsedRow, SoftwareMapping)
            rb = sm.internalKey.IsValueDifferent(cachedInstanceObject)

            If Not rb Then
                ohv = CType(sm.getDetailImportValueObjectForDetailColumnIndex(DetailColumns.Hyperlink - 1), ImportHyperlinkObjectValue)
                rb = ohv.GetFullHyperlinkValueObject.IsValueDifferent(cachedInstanceObject)
            End If

            If Not rb Then
                rb = sm.getDetailImportValueObjectForDetailColumnIndex(DetailColumns.SystemComponents - 1).IsValueDifferent(cachedInstanceObject)
            End If

            If Not rb Then
                rb = sm.getDetailImportValueObjectForDetailColumnIndex(DetailColumns.CustomizationLevel - 1).IsValueDifferent(cachedInstanceObject)
            End If

            'check against the solution detail
            If Not rb Then
                solName = CType(sm.getDetailImportValueObjectForDetailColumnIndex(DetailColumns.Solution - 1).Value, String)
                If Not (solName Is Nothing) And Not (solName = String.Empty) Then
                    solItem = _getSolutionItem(solName)

                    ' A solution missing from the cached item counts as a change. When the
                    ' solution exists, a non-empty application decides the result. For example, if
                    ' solution S holds {A}, then application B gives True, while A or a blank
                    ' gives False.
                    If solItem Is Nothing Then
                        rb = True
                    Else
                        rb = False

                        appName = CType(sm.getDetailImportValueObjectForDetailColumnIndex(DetailColumns.Application - 1).Value, String)

                        If Not (appName Is Nothing) And Not (appName = String.Empty) Then
                            rb = Not solItem.applicationExist(appName)
                        End If
                    End If
                End If
            End If
        End If

        Return rb
    End Function

    ''' <summary>
    ''' Creates a new item from all the row's strings and adds it to the parent's softwareSupport
    ''' collection, which also sets cachedInstanceObjectsIPCode_. It then attaches a solution clone
    ''' if a solution is given. An application is added to the diagram-wide solution first so that
    ''' its id can be read, and then to the item's own clone with that id.
    ''' </summary>
    Protected Overrides Function createNewCachedInstance(ByVal row As Integer, ByVal parsedRow As ImportCellKeyValueSetBase) As Object
        Dim sm As SoftwareMapping
        Dim detailSoftwareSupportItem As softwareSupportItemClass
        Dim detailSolutionItem As solutionItemClass
        Dim key As ImportObjectValueSetKey
        Dim hyperlink As ImportObjectValue
        Dim commandLine As ImportObjectValue
        Dim customizationLevel As ImportObjectValue
        Dim description As ImportObjectValue
        Dim solution As ImportObjectValue
        Dim systemComponents As ImportObjectValue
        Dim applicationName As ImportObjectValue
        Dim newAppId As String

        sm = CType(parsedRow, SoftwareMapping)
        _getParsedData(sm, key, solution, applicationName, hyperlink, commandLine, systemComponents, customizationLevel, description)

        detailSoftwareSupportItem = _createSoftwareSupportItem(key.Value, _
                                CType(hyperlink.Value, String), CType(commandLine.Value, String), CType(systemComponents.Value, String), CType(customizationLevel.Value, String), CType(description.Value, String))
        ' Passes the hyperlink value itself together with the new item to the hyperlink's
        ' two-argument SetValue.
        hyperlink.SetValue(hyperlink, detailSoftwareSupportItem)
        If Not (solution.Value Is Nothing) And Not (CType(solution.Value, String) = String.Empty) Then
            detailSolutionItem = _createSolutionItem(detailSoftwareSupportItem, CType(solution.Value, String))
        End If

        ' detailSolutionItem is assigned only when a solution is given. This branch relies on
        ' isValidInput having rejected rows with an application and no solution.
        If Not (applicationName.Value Is Nothing) And Not (CType(applicationName.Value, String) = String.Empty) Then
            'add the application to the corresponding solution in the All SOlutions collection
            Dim diagram As BPMN.BPMNDiagram
            Dim allSolutions As solutionCollectionClass
            Dim solItem As solutionItemClass

            diagram = _getCachedInstancesDiagram()
            allSolutions = diagram.allSolutions()
            ' Finds the diagram-wide solution of the same name under this item's package name.
            solItem = allSolutions.item(detailSoftwareSupportItem.softwareProgramName).getSolution(detailSolutionItem.solution, "")
            ' If no diagram-wide solution is found, the application is added to the item's clone
            ' with an empty id.
            newAppId = ""
            If Not (solItem Is Nothing) Then
                If Not solItem.applicationExist(CType(applicationName.Value, String)) Then
                    solItem.addNewApplication(CType(applicationName.Value, String), String.Empty)
                    newAppId = solItem.retrieveApplicationId(CType(applicationName.Value, String))
                Else
                    newAppId = solItem.retrieveApplicationId(CType(applicationName.Value, String))
                End If
            End If

            ' The application is skipped if it is already present, so rerunning the same row adds
            ' no duplicate.
            If Not detailSolutionItem.applicationExist(CType(applicationName.Value, String)) Then
                detailSolutionItem.addNewApplication(CType(applicationName.Value, String), newAppId)
            End If
        End If

        Return detailSoftwareSupportItem
    End Function

    ''' <summary>
    ''' Writes the five string values onto the existing cached item through each value's SetValue.
    ''' It reuses the item's solution of that name, or creates one if the item has none. It then
    ''' registers the application exactly as createNewCachedInstance does.
    ''' </summary>
    Protected Overrides Sub updateCachedInstanceObject(ByVal row As Integer, ByVal parsedRow As ImportCellKeyValueSetBase)
        Dim detailSoftwareSupportItem As softwareSupportItemClass
        Dim sm As SoftwareMapping
        Dim key As ImportObjectValueSetKey
        Dim hyperlink As ImportObjectValue
        Dim commandLine As ImportObjectValue
        Dim customizationLevel As ImportObjectValue
        Dim description As ImportObjectValue
        Dim solution As ImportObjectValue
        Dim systemComponents As ImportObjectValue
        Dim applicationName As ImportObjectValue
        Dim solItem As solutionItemClass
        Dim newAppId As String

        sm = CType(parsedRow, SoftwareMapping)
        _getParsedData(sm, key, solution, applicationName, hyperlink, commandLine, systemComponents, customizationLevel, description)
        ' The cached instance is the softwareSupportItemClass that was returned earlier by
        ' createNewCachedInstance or getNewInstanceForCache.
        detailSoftwareSupportItem = CType(CachedUniverseHierarchyInstance, softwareSupportItemClass)
        hyperlink.SetValue(detailSoftwareSupportItem)
        commandLine.SetValue(detailSoftwareSupportItem)
        systemComponents.SetValue(detailSoftwareSupportItem)
        customizationLevel.SetValue(detailSoftwareSupportItem)
        description.SetValue(detailSoftwareSupportItem)

        If Not (solution.Value Is Nothing) And Not (CType(solution.Value, String) = String.Empty) Then
            ' An existing solution on the item is reused instead of being cloned again.
            solItem = detailSoftwareSupportItem.solutions.getSolution(CType(solution.Value, String), String.Empty)
            If solItem Is Nothing Then
                solItem = _createSolutionItem(detailSoftwareSupportItem, CType(solution.Value, String))
            End If
        End If

        If Not (applicationName.Value Is Nothing) And Not (CType(applicationName.Value, String) = String.Empty) Then
            'add the application to the corresponding solution in the All SOlutions collection
            Dim diagram As BPMN.BPMNDiagram
            Dim allSolutions As solutionCollectionClass
            Dim solItemInAll As solutionItemClass

            diagram = _getCachedInstancesDiagram()
            allSolutions = diagram.allSolutions()
            ' solItem is set only when a solution is given, so this also depends on the
            ' application-needs-solution rule in isValidInput.
            solItemInAll = allSolutions.item(detailSoftwareSupportItem.softwareProgramName).getSolution(solItem.solution, "")
            newAppId = ""
            If Not (solItemInAll Is Nothing) Then
                If Not solItemInAll.applicationExist(CType(applicationName.Value, String)) Then
                    solItemInAll.addNewApplication(CType(applicationName.Value, String), String.Empty)
                    newAppId = solItemInAll.retrieveApplicationId(CType(applicationName.Value, String))
                Else
                    newAppId = solItemInAll.retrieveApplicationId(CType(applicationName.Value, String))
                End If
            End If

            If Not solItem.applicationExist(CType(applicationName.Value, String)) Then
                solItem.addNewApplication(CType(applicationName.Value, String), newAppId)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds a parent check on top of the base key match. Once a parent code is recorded, a row
    ''' matches only if its TaskSubProcessItem's IPCode has that same value. For example, with a
    ''' stored "P1" and a row on task "P2", the result is False. For gateways the stored value is
    ''' the gateway name.
    ''' </summary>
    Protected Overrides Function doesCachedInstanceObjectKeyMatchImportRow(ByVal parsedRow As ImportCellKeyValueSetBase) As Boolean
        Dim rb As Boolean
        Dim ti As TaskSubProcessItem
        Dim m As SoftwareMapping

        rb = MyBase.doesCachedInstanceObjectKeyMatchImportRow(parsedRow)

        If rb And Not cachedInstanceObjectsIPCode_ Is Nothing Then
            m = CType(parsedRow, SoftwareMapping)
            ti = CType(m.internalParent, TaskSubProcessItem)
            If cachedInstanceObjectsIPCode_ <> ti.IPCode.Value Then
                rb = False
            End If
        End If

        Return rb
    End Function

#End Region

#Region "Private Functions"

    ''' <summary>
    ''' Finds the solution by name in the diagram-wide allSolutions, and creates and adds it there
    ''' if it is absent. It then returns a clone tagged with the item's package name and adds that
    ''' clone to the item's solutions. The global entry and the item's copy are separate objects. A
    ''' second row naming the same solution reuses the global entry and receives a fresh clone.
    ''' </summary>
    Private Function _createSolutionItem(ByVal softwareSupportItem As additionalInfo.softwareSupportItemClass, _
                                            ByVal solutionName As String) As additionalInfo.solutionItemClass
        Dim rb As additionalInfo.solutionItemClass
        Dim allSolutions As solutionCollectionClass
        Dim solution As solutionItemClass
        Dim diagram As BPMN.BPMNDiagram

        diagram = _getCachedInstancesDiagram()

        allSolutions = diagram.allSolutions
        solution = allSolutions.getSolution(solutionName, String.Empty)
        If solution Is Nothing Then
            solution = New solutionItemClass(String.Empty)
            solution.solution = solutionName
            solution.softwareProgramName = softwareSupportItem.softwareProgramName
            allSolutions.add(solution)
        End If
        rb = solution.clone()
        rb.softwareProgramName = softwareSupportItem.softwareProgramName
        softwareSupportItem.solutions.add(rb)

        Return rb
    End Function

    ''' <summary>
    ''' Returns each value object through a ByRef parameter.
    ''' </summary>
    Private Sub _getParsedData(ByVal parsedSoftwareMapping As SoftwareMapping, _
                                ByRef key As ImportObjectValueSetKey, _
                                ByRef solution As ImportObjectValue, _
                                ByRef application As ImportObjectValue, _
                                ByRef hyperlink As ImportObjectValue, _
                                ByRef commandLine As ImportObjectValue, _
                                ByRef systemComponents As ImportObjectValue, _
                                ByRef customizationLevel As ImportObjectValue, _
                                ByRef description As ImportObjectValue)

        key = parsedSoftwareMapping.internalKey
        solution = parsedSoftwareMapping.getDetailImportValueObjectForDetailColumnIndex(DetailColumns.Solution - 1)
        application = parsedSoftwareMapping.getDetailImportValueObjectForDetailColumnIndex(DetailColumns.Application - 1)
        hyperlink = parsedSoftwareMapping.getDetailImportValueObjectForDetailColumnIndex(DetailColumns.Hyperlink - 1)
        commandLine = parsedSoftwareMapping.getDetailImportValueObjectForDetailColumnIndex(DetailColumns.CommandLine - 1)
        systemComponents = parsedSoftwareMapping.getDetailImportValueObjectForDetailColumnIndex(DetailColumns.SystemComponents - 1)
        customizationLevel = parsedSoftwareMapping.getDetailImportValueObjectForDetailColumnIndex(DetailColumns.CustomizationLevel - 1)
        ' Description comes from the base property, because it is not in the detail list.
        description = parsedSoftwareMapping.Description
    End Sub

    ''' <summary>
    ''' The same lookups as the ByRef overload, packaged in one ParsedData for isValidInput.
    ''' </summary>
    Private Function _getParsedData(ByVal parsedSoftwareMapping As SoftwareMapping) As ParsedData
        Return New ParsedData() With {.Key = parsedSoftwareMapping.internalKey, _
                                        .Solution = parsedSoftwareMapping.getDetailImportValueObjectForDetailColumnIndex(DetailColumns.Solution - 1), _
                                        .Application = parsedSoftwareMapping.getDetailImportValueObjectForDetailColumnIndex(DetailColumns.Application - 1), _
                                        .HyperLink = parsedSoftwareMapping.getDetailImportValueObjectForDetailColumnIndex(DetailColumns.Hyperlink - 1), _
                                        .CommandLine = parsedSoftwareMapping.getDetailImportValueObjectForDetailColumnIndex(DetailColumns.CommandLine - 1), _
                                        .SystemComponents = parsedSoftwareMapping.getDetailImportValueObjectForDetailColumnIndex(DetailColumns.SystemComponents - 1), _
                                        .CustomizationLevel = parsedSoftwareMapping.getDetailImportValueObjectForDetailColumnIndex(DetailColumns.CustomizationLevel - 1), _
                                        .Description = parsedSoftwareMapping.Description}
    End Function

    ''' <summary>
    ''' Returns whatever getSoftwareItem finds for the package name. The parent code is recorded
    ''' before the lookup.
    ''' </summary>
    Private Function _getSoftwareSupportItem(ByVal parsedRow As SoftwareMapping) As softwareSupportItemClass
        Dim softwareSupportCollection As softwareSupportCollectionClass
        Dim rb As softwareSupportItemClass

        softwareSupportCollection = _getSoftwareSupportCollection(cachedInstanceObjectsIPCode_)
        If Not softwareSupportCollection Is Nothing Then
            rb = softwareSupportCollection.getSoftwareItem(parsedRow.internalKey.Value)
        Else
            Throw New Exceptions.ImportExcelFileException(String.Format("{0}'s parent's softwareSupportCollection is not set to a reference.", Me.GetType().FullName, internalParentAsTaskSubProcessItem.GetType().FullName))
        End If

        Return rb
    End Function

    ''' <summary>
    ''' All properties are set before the item is added to the parent's collection. The ByRef string
    ''' parameters are only read.
    ''' </summary>
    Private Function _createSoftwareSupportItem(ByVal softwareName As String, _
                                        ByRef hyperlink As String, _
                                        ByRef commandLine As String, _
                                        ByRef systemComponents As String, _
                                        ByRef customizationLevel As String, _
                                        ByRef description As String) As softwareSupportItemClass
        Dim rb As softwareSupportItemClass
        Dim softwareSupportCollection As softwareSupportCollectionClass

        rb = New softwareSupportItemClass()
        rb.softwareProgramName = softwareName
        rb.hyperlink = hyperlink
        rb.commandLine = commandLine
        rb.systemComponents = systemComponents
        rb.customizationLevel = customizationLevel
        rb.description = description

        softwareSupportCollection = _getSoftwareSupportCollection(cachedInstanceObjectsIPCode_)
        If Not softwareSupportCollection Is Nothing Then
            softwareSupportCollection.add(rb)
        Else
            Throw New Exceptions.ImportExcelFileException(String.Format("{0}'s parent's softwareSupportCollection is not set to a reference.", Me.GetType().FullName, internalParentAsTaskSubProcessItem.GetType().FullName))
        End If

        Return rb
    End Function

    ''' <summary>
    ''' Resolves the parent occurrence's cached object. A BPMNTask yields its softwareSupport and
    ''' IPCode, and a BPMNGateway yields its softwareSupport and name, both returned ByRef. A
    ''' missing parent, a missing cached object or any other type throws ImportExcelFileException.
    ''' The returned collection itself can still be Nothing, which both callers check.
    ''' </summary>
    Private Function _getSoftwareSupportCollection(ByRef ipCodeOfParent As String) As softwareSupportCollectionClass
        'Returns the software support collection class relative to this detail object
        Dim rb As softwareSupportCollectionClass
        Dim parent As Object
        Dim msgDetails As String

        If Not internalParentAsTaskSubProcessItem Is Nothing Then
            parent = internalParentAsTaskSubProcessItem.CachedUniverseHierarchyInstance
            If Not parent Is Nothing Then
                If TypeOf parent Is BPMNTask Then
                    rb = CType(parent, BPMNTask).softwareSupport
                    ipCodeOfParent = CType(parent, BPMN.BPMNActivityObject).IPCode
                ElseIf TypeOf parent Is BPMN.BPMNGateway Then
                    rb = CType(parent, BPMN.BPMNGateway).softwareSupport
                    ipCodeOfParent = CType(parent, BPMN.BPMNGateway).name
                Else
                    ' Describes the parent occurrence in the exception so that the offending row
                    ' can be identified.
                    msgDetails = String.Format("Type: {0}, IPCode: {1}, Name: {2}, Description: {3}, OccuranceId: {4}", _
                                                internalParentAsTaskSubProcessItem.TaskSubProcessType, _
                                                internalParentAsTaskSubProcessItem.IPCode, _
                                                internalParentAsTaskSubProcessItem.Name, _
                                                internalParentAsTaskSubProcessItem.Description, _
                                                internalParentAsTaskSubProcessItem.OccuranceId)
                    Throw New Exceptions.ImportExcelFileException(String.Format("{0}'s parent's({1}) cachedInstanceObject must be set to one of the following to be valid; {2}. Additional Info: {3}", _
                                                                                Me.GetType().FullName, _
                                                                                internalParentAsTaskSubProcessItem.GetType().FullName, _
                                                                                "BPMNTask, BPMNGateway", _
                                                                                msgDetails))
                End If
            Else
                Throw New Exceptions.ImportExcelFileException(String.Format("{0}'s parent's({1}) cachedInstanceObject is not set to a reference.", Me.GetType().FullName, internalParentAsTaskSubProcessItem.GetType().FullName))
            End If
        Else
            Throw New Exceptions.ImportExcelFileException(String.Format("{0}'s parent is not set to a reference.", Me.GetType().FullName))
        End If

        Return rb
    End Function

    ''' <summary>
    ''' Returns the diagram of the parent's task or gateway. Unlike _getSoftwareSupportCollection,
    ''' it returns Nothing instead of throwing when the parent, its cached object or the type does
    ''' not fit.
    ''' </summary>
    Private Function _getCachedInstancesDiagram() As BPMN.BPMNDiagram
        Dim rb As BPMN.BPMNDiagram = Nothing
        Dim universeHierarchyClass As Object

        If Not (internalParentAsTaskSubProcessItem Is Nothing) Then
            universeHierarchyClass = internalParentAsTaskSubProcessItem.CachedUniverseHierarchyInstance
            If Not (universeHierarchyClass Is Nothing) Then
                If TypeOf universeHierarchyClass Is BPMNTask Then
                    rb = CType(universeHierarchyClass, BPMNTask).BPMNDiagram
                ElseIf TypeOf universeHierarchyClass Is BPMNGateway Then
                    rb = CType(universeHierarchyClass, BPMNGateway).BPMNDiagram
                End If
            End If
        End If

        Return rb
    End Function

    <Obsolete("This method is no longer neccessary", True)> _
    Private Sub _setupSolutionItem(ByVal cachedInstance As Object, ByVal detailObjectValue As ImportObjectValue)

    End Sub

    <Obsolete("This method is no longer neccessary", True)> _
    Private Function _isSolutionDirty(ByVal rowNumber As Integer, ByVal parsedRow As ImportCellKeyValueSetBase, ByVal detailObjectValue As ImportObjectValue) As Boolean

    End Function

    ''' <summary>
    ''' Searches the solutions of this value set's own cached item, and returns Nothing when there
    ''' is no cached item.
    ''' </summary>
    Private Function _getSolutionItem(ByVal solutionName As String) As solutionItemClass
        Return _getSolutionItem(CType(CachedUniverseHierarchyInstance, softwareSupportItemClass), solutionName)
    End Function

    Private Function _getSolutionItem(ByVal softwareSupportItemInstance As softwareSupportItemClass, ByVal solutionName As String) As solutionItemClass
        Dim rb As solutionItemClass = Nothing

        If Not (softwareSupportItemInstance Is Nothing) Then
            rb = softwareSupportItemInstance.solutions.getSolution(solutionName, String.Empty)
        End If

        Return rb
    End Function

    ''' <summary>
    ''' Uses solutionItem_, which the import methods above never set.
    ''' </summary>
    <Obsolete("This method is no longer neccessary", True)> _
    Private Sub _setupApplicationItem(ByVal cachedInstance As Object, ByVal detailObjectValue As ImportObjectValue)
        Dim applicationName As String

        If Not (solutionItem_ Is Nothing) Then
            applicationName = CType(detailObjectValue.Value, String)
            If Not solutionItem_.applicationExist(applicationName) Then
                solutionItem_.addNewApplication(applicationName, String.Empty)
            End If
        End If
    End Sub

    <Obsolete("This method is no longer neccessary", True)> _
    Private Function _isApplicationDirty(ByVal rowNumber As Integer, ByVal parsedRow As ImportCellKeyValueSetBase, ByVal detailObjectValue As ImportObjectValue) As Boolean
        Dim rb As Boolean = False
        Dim applicationName As String

        If Not (solutionItem_ Is Nothing) Then
            applicationName = CType(detailObjectValue.Value, String)
            If Not solutionItem_.applicationExist(applicationName) Then
                rb = True
            End If
        End If

        Return rb
    End Function

#End Region

End Class
