Imports BPMN
Imports UniverseCollector
Imports Microsoft.Office.Interop

''' <summary>
''' Contract for importing spreadsheet rows against a cached universe. LoadFromImportRow reads one
''' row, and the events report how that row matched.
''' </summary>
Public Interface IProcessImportValueSet

    Delegate Sub CreatedCachedUniverseHierarchyInstanceEventHandler(ByVal sender As Object, ByVal cachedUniverseHierarchyInstance As Object)
    Delegate Sub ObjectFoundEventHandler(ByVal row As Integer, ByVal parsedRow As Object)
    ''' <summary>
    ''' Added, updated and deleted share this handler; the three flags tell which change happened.
    ''' </summary>
    Delegate Sub ObjectModifiedEventHandler(ByVal row As Integer, ByVal parsedRow As Object, ByVal cachedInstance As Object, ByVal wasAdded As Boolean, ByVal wasUpdated As Boolean, ByVal wasDeleted As Boolean)
    Delegate Sub ObjectNameMismatchEventHandler(ByVal row As Integer, ByVal parsedRow As Object, ByVal cachedInstance As Object, ByVal ownerOriginatingFunction As System.Type, ByVal originatingFunctionName As String)
    Delegate Sub ObjectNotFoundEventHandler(ByVal row As Integer, ByVal parsedRow As Object, ByVal ownerOriginatingFunctionName As System.Type, ByVal originatingFunctionName As String)
    ''' <summary>
    ''' Reports both the row and the column so the offending cell can be located.
    ''' </summary>
    Delegate Sub ValidationErrorEventHandler(ByVal row As Integer, ByVal column As Integer, ByVal message As String)

    ''' <summary>
    ''' Triggered when an object with identical ipcode and processgroup is not found in cachedUniverse.
    ''' </summary>
    ''' <param name="parsedRow">includes the ipcode and processgroup of originating function/ processGroupDiagramInfo, processgroup scope </param>
    Event ObjectNotFound As ObjectNotFoundEventHandler
    ''' <summary>
    ''' Triggered when an object with identical ipcode and processgroup is found in cachedUniverse.
    ''' </summary>
    ''' <param name="parsedRow">includes the ipcode and processgroup of originating function/ processGroupDiagramInfo, processgroup scope </param>
    Event ObjectFound As ObjectFoundEventHandler

    Event ObjectAdded As ObjectModifiedEventHandler
    Event ObjectUpdated As ObjectModifiedEventHandler
    Event ObjectDeleted As ObjectModifiedEventHandler

    Event ObjectNameMismatch As ObjectNameMismatchEventHandler
    Event CreatedCachedUniverseHierarchyInstance As CreatedCachedUniverseHierarchyInstanceEventHandler
    Event ValidationError As ValidationErrorEventHandler

    ''' <summary>
    ''' True, continue parsing on any invalid key data, also when an object is found but not all object types were found yet. 
    ''' False, exit parsing only when all origination functions were found.
    ''' </summary>
    Property ExitOnInvalidKey() As Boolean
    ReadOnly Property KeyValueObject() As ImportObjectValueSetKey

    ''' <summary>
    ''' Returns the parsed row as Object; its concrete type is defined by the implementation.
    ''' </summary>
    Function LoadFromImportRow(ByVal row As Integer, ByVal range As Excel.Range) As Object
End Interface
