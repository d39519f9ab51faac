Namespace additionalInfo
    ''' <summary>
    ''' A 0-based list of the information items attached to an element or diagram.
    ''' </summary>
    Public MustInherit Class collectionClassBase(Of T)
        Protected ReadOnly items As New List(Of T)

        Public ReadOnly Property count As Integer
            Get
                Return items.Count
            End Get
        End Property

        Public Function retrieve(ByVal index As Integer) As T
            Return items(index)
        End Function

        Public Overridable Sub add(ByVal item As T)
            items.Add(item)
        End Sub
    End Class

    ''' <summary>
    ''' A link split into server ("scheme://host"), port and path (hyperlink, without the leading
    ''' "/"), as the import writes it. fullHyperlink puts the parts back together.
    ''' </summary>
    Public MustInherit Class hyperlinkPartsClass
        Public Property hyperlink As String
        Public Property server As String
        Public Property port As Integer

        ''' <summary>
        ''' server:port/hyperlink; the port is left out when 0, and a link without a server is
        ''' just hyperlink.
        ''' </summary>
        Public ReadOnly Property fullHyperlink As String
            Get
                If String.IsNullOrEmpty(server) Then Return hyperlink
                Return server & If(port = 0, "", ":" & port) & "/" & hyperlink
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A link to a document, with its description.
    ''' </summary>
    Public Class hyperlinkItemClass
        Public Property hyperlink As String
        Public Property description As String
    End Class

    ''' <summary>
    ''' The links of an element, diagram or process group.
    ''' </summary>
    Public Class hyperlinkCollectionClass
        Inherits collectionClassBase(Of hyperlinkItemClass)
    End Class

    ''' <summary>
    ''' A collaboration of an activity, e.g. a meeting or a team site, with its link.
    ''' </summary>
    Public Class collaborationItemClass
        Inherits hyperlinkPartsClass

        Public Property collaborationName As String
        Public Property description As String
    End Class

    ''' <summary>
    ''' The collaborations of a task or gateway.
    ''' </summary>
    Public Class collaborationCollectionClass
        Inherits collectionClassBase(Of collaborationItemClass)

        ''' <summary>
        ''' The item with exactly this name, or Nothing.
        ''' </summary>
        Public Function getCollaboration(ByVal collaborationName As String) As collaborationItemClass
            Return items.Find(Function(c) c.collaborationName = collaborationName)
        End Function
    End Class

    ''' <summary>
    ''' A data element and what an activity does with it (create, read, update, delete).
    ''' </summary>
    Public Class dataItemClass
        Public Property id As String
        Public Property dataName As String
        Public Property create As Boolean
        Public Property read As Boolean
        Public Property update As Boolean
        Public Property delete As Boolean
    End Class

    ''' <summary>
    ''' Data elements. The diagram-wide list and an activity's list hold separate items that
    ''' share one id.
    ''' </summary>
    Public Class dataElementsClass
        Inherits collectionClassBase(Of dataItemClass)

        ''' <summary>
        ''' Adds the item, giving it a new id when it has none.
        ''' </summary>
        Public Overrides Sub add(ByVal item As dataItemClass)
            If String.IsNullOrEmpty(item.id) Then item.id = Guid.NewGuid.ToString
            MyBase.add(item)
        End Sub

        ''' <summary>
        ''' The element with exactly this name, or Nothing.
        ''' </summary>
        Public Function getDataElementFromName(ByVal dataName As String) As dataItemClass
            Return items.Find(Function(d) d.dataName = dataName)
        End Function
    End Class

    ''' <summary>
    ''' A functional group (department, team) and its roles in an activity.
    ''' </summary>
    Public Class functionalGroupItemClass
        ''' <summary>
        ''' A role and its RACI flags: responsible, accountable, consulting, information.
        ''' </summary>
        Public Class roleItemClass
            Public Property roleName As String
            Public Property roleId As String
            Public Property responsible As Boolean
            Public Property accountable As Boolean
            Public Property consulting As Boolean
            Public Property information As Boolean
        End Class

        Public ReadOnly Property id As String
        Public Property functionalGroup As String
        ''' <summary>
        ''' The roles (roleItemClass), in the order added.
        ''' </summary>
        Public ReadOnly Property allRolesInList As New ArrayList

        ''' <summary>
        ''' An empty id means a new one is generated.
        ''' </summary>
        Public Sub New(ByVal id As String)
            Me.id = If(id = String.Empty, Guid.NewGuid.ToString, id)
        End Sub

        ''' <summary>
        ''' Adds the role, giving it a new id when it has none.
        ''' </summary>
        Public Sub addNewRole(ByVal role As roleItemClass)
            If String.IsNullOrEmpty(role.roleId) Then role.roleId = Guid.NewGuid.ToString
            allRolesInList.Add(role)
        End Sub

        Public Sub addNewRole(ByVal roleName As String, ByVal roleId As String, Optional ByVal responsible As Boolean = False, Optional ByVal accountable As Boolean = False, Optional ByVal consulting As Boolean = False, Optional ByVal information As Boolean = False)
            addNewRole(New roleItemClass With {.roleName = roleName, .roleId = roleId, .responsible = responsible, .accountable = accountable, .consulting = consulting, .information = information})
        End Sub

        ''' <summary>
        ''' The role with exactly this name, or Nothing.
        ''' </summary>
        Public Function retrieveRoleFromName(ByVal roleName As String) As roleItemClass
            Return allRolesInList.Cast(Of roleItemClass).FirstOrDefault(Function(r) r.roleName = roleName)
        End Function

        ''' <summary>
        ''' A copy with the same id and name and its own copies of the roles.
        ''' </summary>
        Public Function Clone() As functionalGroupItemClass
            Dim copy As New functionalGroupItemClass(id) With {.functionalGroup = functionalGroup}
            For Each r As roleItemClass In allRolesInList
                copy.addNewRole(r.roleName, r.roleId, r.responsible, r.accountable, r.consulting, r.information)
            Next
            Return copy
        End Function
    End Class

    ''' <summary>
    ''' Functional groups with their roles: of a task or gateway, or the diagram-wide list.
    ''' </summary>
    Public Class functionalGroupCollectionClass
        Inherits collectionClassBase(Of functionalGroupItemClass)

        ''' <summary>
        ''' The group with exactly this name, or with this id when one is given; else Nothing.
        ''' </summary>
        Public Function getFunctionalGroupItem(ByVal functionalGroup As String, ByVal id As String) As functionalGroupItemClass
            Return items.Find(Function(g) g.functionalGroup = functionalGroup Or (id <> String.Empty And g.id = id))
        End Function
    End Class

    ''' <summary>
    ''' A solution of a software program and the applications it consists of.
    ''' </summary>
    Public Class solutionItemClass
        Public ReadOnly Property id As String
        Public Property solution As String
        Public Property softwareProgramName As String
        ''' <summary>
        ''' Application ids by application name, in the order added.
        ''' </summary>
        Public ReadOnly Property applicationList As New Specialized.OrderedDictionary

        ''' <summary>
        ''' An empty id means a new one is generated.
        ''' </summary>
        Public Sub New(ByVal id As String)
            Me.id = If(id = String.Empty, Guid.NewGuid.ToString, id)
        End Sub

        Public Function getAllApplicationNames() As ArrayList
            Return New ArrayList(applicationList.Keys)
        End Function

        Public Function applicationExist(ByVal applicationName As String) As Boolean
            Return applicationList.Contains(applicationName)
        End Function

        ''' <summary>
        ''' Adds the application under this id, or under a new one when the id is empty.
        ''' </summary>
        Public Sub addNewApplication(ByVal applicationName As String, ByVal applicationId As String)
            applicationList.Add(applicationName, If(applicationId = String.Empty, Guid.NewGuid.ToString, applicationId))
        End Sub

        Public Function retrieveApplicationId(ByVal applicationName As String) As String
            Return CStr(applicationList(applicationName))
        End Function

        ''' <summary>
        ''' A copy with the same id and its own list of the same applications.
        ''' </summary>
        Public Function clone() As solutionItemClass
            Dim copy As New solutionItemClass(id) With {.solution = solution, .softwareProgramName = softwareProgramName}
            For Each application As DictionaryEntry In applicationList
                copy.applicationList.Add(application.Key, application.Value)
            Next
            Return copy
        End Function
    End Class

    ''' <summary>
    ''' Solutions: of a software program, or the diagram-wide list.
    ''' </summary>
    Public Class solutionCollectionClass
        Inherits collectionClassBase(Of solutionItemClass)

        ''' <summary>
        ''' The solution with exactly this name, or with this id when one is given; else Nothing.
        ''' </summary>
        Public Function getSolution(ByVal solution As String, ByVal id As String) As solutionItemClass
            Return items.Find(Function(s) s.solution = solution Or (id <> String.Empty And s.id = id))
        End Function

        ''' <summary>
        ''' The solutions of one software program, as a new list.
        ''' </summary>
        Public Function item(ByVal softwareProgramName As String) As solutionCollectionClass
            Dim result As New solutionCollectionClass
            result.items.AddRange(items.FindAll(Function(s) s.softwareProgramName = softwareProgramName))
            Return result
        End Function
    End Class

    ''' <summary>
    ''' A software program supporting an activity, with its link and the solutions used.
    ''' </summary>
    Public Class softwareSupportItemClass
        Inherits hyperlinkPartsClass

        Public Property softwareProgramName As String
        Public Property commandLine As String
        Public Property systemComponents As String
        Public Property customizationLevel As String
        Public Property description As String
        Public ReadOnly Property solutions As New solutionCollectionClass
    End Class

    ''' <summary>
    ''' The software supporting a task or gateway.
    ''' </summary>
    Public Class softwareSupportCollectionClass
        Inherits collectionClassBase(Of softwareSupportItemClass)

        ''' <summary>
        ''' The program with exactly this name, or Nothing.
        ''' </summary>
        Public Function getSoftwareItem(ByVal softwareProgramName As String) As softwareSupportItemClass
            Return items.Find(Function(s) s.softwareProgramName = softwareProgramName)
        End Function
    End Class
End Namespace
