' Holds the repeated task/subprocess column groups of an import row, one TaskSubProcessItem per
' occurrence, and loads them in order. createNewItem builds each item from column offsets for an
' IP code key, a name and an optional description. Each column is bound by reflection to a BPMN
' property, together with the add, update and delete permissions. LoadFromImportRow passes a
' drawing position from one item to the next and remembers the last occurrence whose IP code was
' read.
Option Compare Binary
Option Explicit On 
Option Strict On

Imports UniverseCollector
Imports System.Reflection
Imports BPMN
Imports System.Drawing

Partial Friend Class TaskSubProcesses
    Inherits ImportCellKeyValueSetMultipleOccurrencesBase
    Implements IImportProcessValueSet

#Region "Nested Class"

    ''' <summary>
    ''' Offsets from an occurrence's first column. Example: with startingIndex 5, the IP code is
    ''' column 5, the name column 6 and the description column 7.
    ''' </summary>
    Private Enum Columns
        IPCode
        Name
        Description
    End Enum


#End Region

#Region "Private Members"

    Private Const DEFAULTTASKSUBPROCESSCOLUMNHEADING As String = "Task/Subprocess IP Code"
    Private Const DEFAULTTASKSUBPROCESSNUMBEROFVALUESINSET As Integer = 2
    Private Const DEFAULTSTARTPOINTX As Integer = 60
    Private Const DEFAULTSTARTPOINTY As Integer = 40

    Private currentPoint_ As Point
    Private includeDescription_ As Boolean
    Private canAdd_ As Boolean
    Private canUpdate_ As Boolean
    Private canDelete_ As Boolean
    Private numberOfColumnsInValueSet_ As Integer

#End Region

#Region "Overriden Members"

    Protected Overrides Function createNewItem(ByVal startingIndex As Integer, ByVal parent As IProcessImportValueSet) As ImportCellKeyValueSetMultipleOccuranceItem
        ' Without a description, the item gets Nothing in place of a description value object.
        If Not Me.includeDescription_ Then
            Return New TaskSubProcessItem(Me.createIPCodeValueObject(startingIndex), Me.createNameValueObject(startingIndex), Nothing, parent, Me.canUpdate_, Me.canAdd_, Me.canDelete_)
        Else
            Return New TaskSubProcessItem(Me.createIPCodeValueObject(startingIndex), Me.createNameValueObject(startingIndex), Me.createDescriptionValueObject(startingIndex), parent, Me.canUpdate_, Me.canAdd_, Me.canDelete_)
        End If
    End Function

    ''' <summary>
    ''' Loads each occurrence in enumeration order; a shape one of them creates moves currentPoint_
    ''' on for the next. Loading stops after the first occurrence with an invalid key, so later
    ''' occurrences on that row are not loaded.
    ''' </summary>
    Public Overrides Function LoadFromImportRow(ByVal row As Integer, ByVal range As Microsoft.Office.Interop.Excel.Range) As Object
        Dim mciEnum As IEnumerator = Me.GetEnumerator()
        Dim mci As TaskSubProcessItem
        Dim de As DictionaryEntry
        Dim loadFromImportRowResult As Object
        Dim parsedRow As TaskSubProcessItem

        While mciEnum.MoveNext()
            de = CType(mciEnum.Current, DictionaryEntry)
            ' Relies on the base enumerator yielding DictionaryEntry pairs whose Value is the
            ' occurrence item.
            Debug.Assert((de.GetType() Is GetType(DictionaryEntry)), "The base class should be exposing the enumerator as a dictionary enumerator, thus making the items of type DictionaryEntry. If the implementation has changed, then there needs to be something done here too.")

            mci = CType(de.Value, TaskSubProcessItem)
            ' currentPoint_ is handed in before loading and read back after, so the position
            ' carries from one occurrence to the next and across rows on the same instance.
            mci.CurrentPoint = currentPoint_
            loadFromImportRowResult = mci.LoadFromImportRow(row, range)
            currentPoint_ = mci.CurrentPoint

            'Cache hte last successful item processed based on whether or not it succeeded and if the object exists in the universe
            'or was successfully added in.
            If TypeOf loadFromImportRowResult Is TaskSubProcessItem Then
                parsedRow = CType(loadFromImportRowResult, TaskSubProcessItem)
                If Not parsedRow Is Nothing AndAlso _
                    parsedRow.IPCode.Value <> String.Empty Then
                    Me.internalKeyOfLastSuccessfulItemProcessed = mci.OccuranceId
                End If
            End If

            ' Checked after currentPoint_ and the last-success key are updated, so an invalid
            ' occurrence still moves the position before the loop ends.
            If Not mci.KeyValueObject.IsValid Then
                Exit While
            End If
        End While

    End Function

    Public Shadows ReadOnly Property Parent() As IImportProcessValueSet Implements IImportProcessValueSet.Parent
        Get
            ' CType throws InvalidCastException if the base parent does not implement
            ' IImportProcessValueSet.
            Return CType(MyBase.Parent, IImportProcessValueSet)
        End Get
    End Property

    Public ReadOnly Property CachedUniverseHierarchyInstance() As Object Implements IImportProcessValueSet.CachedUniverseHierarchyInstance
        Get
            ' Always Nothing for this value set.
            Return Nothing
        End Get
    End Property

    ReadOnly Property NumberOfColumnsInValueSet() As Integer
        Get
            Return Me.numberOfColumnsInValueSet_
        End Get
    End Property

#End Region

#Region "Protected Members"

    Protected Function createIPCodeValueObject(ByVal startingIndex As Integer) As ImportObjectValueSetKey
        ' The IP code column is the occurrence's key and is bound to BPMNActivityObject.IPCode.
        ' GetProperty matches names case-sensitively and returns Nothing when no property matches.
        Return New ImportObjectValueSetKey(startingIndex + CInt(Columns.IPCode), GetType(BPMN.BPMNActivityObject).GetProperty("IPCode"))
    End Function

    Protected Function createNameValueObject(ByVal startingIndex As Integer) As ImportObjectValue
        ' Name and description bind to the lowercase name and description properties of
        ' BPMNGraphicalObject.
        Return New ImportObjectValue(startingIndex + CInt(Columns.Name), GetType(BPMNGraphicalObject).GetProperty("name"))
    End Function

    Protected Function createDescriptionValueObject(ByVal startingIndex As Integer) As ImportObjectValue
        Return New ImportObjectValue(startingIndex + CInt(Columns.Description), GetType(BPMNGraphicalObject).GetProperty("description"))
    End Function

#End Region

End Class
