' Maps one spreadsheet column holding a full hyperlink onto an object that exposes the full
' hyperlink and its link, port and server parts as separate properties. Only the full-hyperlink
' value is tied to the column. The link, port and server values are filled by running
' HyperlinkParser over the full text. Reading a row loads the full value and then splits it.
' Writes and dirty checks work part by part, and a plain value handed to them is first split into
' parts on a copy of this instance.
Imports System.Reflection

Public Class ImportHyperlinkObjectValue
    Inherits Excel_Interface.ImportObjectValue

#Region "Constant Declarations"

    ''' <summary>
    ''' Property names looked up by reflection on the type given to the constructor; that type must
    ''' expose all four.
    ''' </summary>
    Const HYPERLINKFULLHYPERLINKPROPERTYNAME As String = "fullHyperlink"
    Const HYPERLINKHYPERLINKPROPERTYNAME As String = "hyperlink"
    Const HYPERLINKPORTPROPERTYNAME As String = "port"
    Const HYPERLINKSERVERPROPERTYNAME As String = "server"

#End Region 'Constant Declarations

#Region "Field Declaraitions"

    ''' <summary>
    ''' Holds the raw cell text; the other three fields are only ever filled from it by parsing or
    ''' from an object.
    ''' </summary>
    Dim fullHyperlink_ As ImportObjectValue = Nothing
    Dim hyperlink_ As ImportObjectValue = Nothing
    Dim port_ As ImportObjectValue = Nothing
    Dim server_ As ImportObjectValue = Nothing

#End Region 'Field Declarations

#Region "Constructor Declarations"

    Sub New(ByVal columnIndex As Integer, ByVal typeContainingHyperlinkProperties As Type)
        ' No property info goes to the base; the four part values carry it, which is why
        ' HasPropertyInfo is overridden.
        MyBase.New(columnIndex, Nothing)

        fullHyperlink_ = New ImportObjectValue(columnIndex, typeContainingHyperlinkProperties.GetProperty(HYPERLINKFULLHYPERLINKPROPERTYNAME))
        ' The parts get -1 instead of the column index, so LoadFromImportRow reads only
        ' fullHyperlink_ from the sheet and fills these by parsing.
        hyperlink_ = New ImportObjectValue(-1, typeContainingHyperlinkProperties.GetProperty(HYPERLINKHYPERLINKPROPERTYNAME))
        port_ = New ImportObjectValue(-1, typeContainingHyperlinkProperties.GetProperty(HYPERLINKPORTPROPERTYNAME))
        server_ = New ImportObjectValue(-1, typeContainingHyperlinkProperties.GetProperty(HYPERLINKSERVERPROPERTYNAME))

    End Sub 'New

    ''' <summary>
    ''' Builds new part objects from the source's parts, so parsing into this copy in SetValue or
    ''' IsDirty writes to the copy's parts and not to the source's.
    ''' </summary>
    Sub New(ByVal valueToCopy As ImportHyperlinkObjectValue)
        MyBase.New(valueToCopy.ColumnIndex, Nothing)

        fullHyperlink_ = New ImportObjectValue(valueToCopy.fullHyperlink_)
        hyperlink_ = New ImportObjectValue(valueToCopy.hyperlink_)
        port_ = New ImportObjectValue(valueToCopy.port_)
        server_ = New ImportObjectValue(valueToCopy.server_)

    End Sub 'New

#End Region 'Constructor Declarations

#Region "Property Declarations"

    Public Overrides ReadOnly Property HasPropertyInfo() As Boolean
        Get
            Return true
        End Get
    End Property

    Public ReadOnly Property GetFullHyperlinkValueObject() As ImportObjectValue
        Get
            Return Me.fullHyperlink_
        End Get
    End Property

#End Region 'Property Declarations

#Region "Method Declarations"

    ''' <summary>
    ''' Returns the object's full-hyperlink property as is; the three parts are not recombined.
    ''' </summary>
    Public Overrides Function GetValue(ByVal objectThatHasProperty As Object) As Object
        Return fullHyperlink_.GetValue(objectThatHasProperty)
    End Function 'GetValue

    ''' <summary>
    ''' Compares the parts stored in the given value with those on the object. A plain value is
    ''' first split into parts on a copy of this instance, as in SetValue. It stops at the first
    ''' part that differs, in the order link, port, server.
    ''' </summary>
    Public Overrides Function IsDirty(ByVal objectValueToCompare As Excel_Interface.ImportObjectValue, ByVal objectThatHasPropertyToGetValueFrom As Object) As Boolean
        Dim dirty As Boolean = False
        Dim hyperlinkToCompare As ImportHyperlinkObjectValue

        If TypeOf objectValueToCompare Is ImportHyperlinkObjectValue Then
            hyperlinkToCompare = objectValueToCompare
        Else
            ' Force the object to have all the properties
            hyperlinkToCompare = New ImportHyperlinkObjectValue(Me)
            hyperlinkToCompare._parseFromFullHyperlinkImportObjectValue(objectValueToCompare)
        End If

        Dim hyperlinkValue As String  = hyperlinkToCompare.hyperlink_.Value
        Dim portValue      As String  = hyperlinkToCompare.port_.Value

        ' A compared value with no port is taken as "0", so it matches an object whose port
        ' property reads back as "0".
        If portValue Is Nothing Then
            portValue = "0"
        End If

        Dim serverValue    As String  = hyperlinkToCompare.server_.Value

        ' Each object property is converted with CStr before the string comparison.
        If CStr(hyperlink_.GetValue(objectThatHasPropertyToGetValueFrom)) <> hyperlinkValue Then
            dirty = True
        ElseIf CStr(port_.GetValue(objectThatHasPropertyToGetValueFrom)) <> portValue Then
            dirty = True
        ElseIf CStr(server_.GetValue(objectThatHasPropertyToGetValueFrom)) <> serverValue Then
            dirty = True
        End If

        Return dirty

    End Function 'IsDirty

    ''' <summary>
    ''' Only the three parts are loaded from the object; fullHyperlink_ keeps whatever the last row
    ''' gave it.
    ''' </summary>
    Public Overrides Sub LoadFromImportObject(ByVal objectThatHasProperty As Object)

        internalLoadFromImportObject(hyperlink_, objectThatHasProperty)
        internalLoadFromImportObject(port_, objectThatHasProperty)
        internalLoadFromImportObject(server_, objectThatHasProperty)

    End Sub 'LoadFromImportObject

    Public Overrides Sub SetValue(ByVal newValue As ImportObjectValue, ByVal objectThatHasPropertyToUpdate As Object)

        Dim newValueToUse As ImportHyperlinkObjectValue

        If TypeOf newValue Is ImportHyperlinkObjectValue Then
            newValueToUse = newValue
        Else
            ' A plain value only holds the full text, so a copy with the part property infos is
            ' needed to split it before each part can be written.
            newValueToUse = New ImportHyperlinkObjectValue(Me)

            newValueToUse._parseFromFullHyperlinkImportObjectValue(newValue)
        End If

        hyperlink_.SetValue(newValueToUse.hyperlink_, objectThatHasPropertyToUpdate)
        port_.SetValue(newValueToUse.port_, objectThatHasPropertyToUpdate)
        server_.SetValue(newValueToUse.server_, objectThatHasPropertyToUpdate)

    End Sub 'SetValue

    ''' <summary>
    ''' Writes each part's currently stored value; the full-hyperlink property itself is never
    ''' written back.
    ''' </summary>
    Public Overrides Sub SetValue(ByVal objectThatHasPropertyToUpdate As Object)

        hyperlink_.SetValue(objectThatHasPropertyToUpdate)
        port_.SetValue(objectThatHasPropertyToUpdate)
        server_.SetValue(objectThatHasPropertyToUpdate)

    End Sub

    Public Overrides Sub LoadFromImportRow(ByVal row As Integer, ByVal range As Microsoft.Office.Interop.Excel.Range)

        ' Order matters: the cell must be loaded before it can be parsed into the parts.
        fullHyperlink_.LoadFromImportRow(row, range)
        _parseFromFullHyperlinkImportObjectValue(fullHyperlink_)

    End Sub 'LoadFromImportRow

    Private Sub _parseFromFullHyperlinkImportObjectValue(ByVal fullHyperlink As ImportObjectValue)


        ' On Nothing or empty text nothing is parsed, and the parts keep whatever values they held
        ' before.
        If fullHyperlink.Value IsNot Nothing AndAlso CStr(fullHyperlink.Value) <> string.Empty Then

            Dim parser As New ImportExcelFileBase.ExcelSpreadsheetColumnsBase.HyperlinkParser(fullHyperlink.Value)
            parser.Parse()

            internalSetValue(hyperlink_, parser.Hyperlink)
            internalSetValue(port_, parser.Port)
            internalSetValue(server_, parser.Server)

        End If

    End Sub

#End Region 'Method Declrations

End Class
