Imports Microsoft.Office.Interop
Imports UniverseCollector

''' <summary>
''' Reads a scope sheet and sets scope on matching groups and processes of the universe. Column A
''' holds the value chain, column B holds a group abbreviation or a process IP code, and columns D
''' to H hold the scope marks.
''' </summary>
Public Class visitAndParseExcelXLSFilesWithScope
    Private _filename As String
    Private _universe As Universe

    Public Sub New(ByVal filename As String, ByVal universe As Universe)
        _filename = filename
        _universe = universe
    End Sub
    Public Sub parseFile()
        'Deze procedure wordt aangeroepen wanneer dit type file geselecteerd is
        'Wissel cultuur om title leesbaar te houden.      
        Dim currentCulture As System.Globalization.CultureInfo
        currentCulture = System.Threading.Thread.CurrentThread.CurrentCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")

        'Stel Excel applicatie in.
        Dim myExcelApplication As Excel.Application = New Excel.ApplicationClass
        myExcelApplication.Application.IgnoreRemoteRequests = True
        myExcelApplication.Visible = False
        myExcelApplication.DisplayAlerts = False
        myExcelApplication.UserControl = False

        'Voeg een workbook toe aan de workbooks collection.
        Dim oWorkbooks As Excel.Workbooks

        oWorkbooks = myExcelApplication.Workbooks
        Dim owb As Excel.Workbook = Nothing
        Dim owst As Excel.Worksheet = Nothing
        Try
            ' Add with a file name creates a new workbook based on that file, so the file itself is
            ' not opened for editing.
            owb = oWorkbooks.Add(_filename)
            If Not owb Is Nothing Then
                owst = owb.ActiveSheet
                Call parseWorkSheet(owst)
            End If
        Finally
            'clean up settings
            generalExcelFunctions.quit_Excel(myExcelApplication, oWorkbooks, owb, owst)
            'Cultuur terug laten wisselen. 
            System.Threading.Thread.CurrentThread.CurrentCulture = currentCulture
        End Try
        Exit Sub
    End Sub

    Private Sub parseWorkSheet(ByVal worksheet As Excel.Worksheet)
        Dim cellsRange As Excel.Range = worksheet.Cells
        Dim rowsRange As Excel.Range = cellsRange.Rows
        ' Rows start at 2. The loop ends at the first row whose column B is empty, well before the
        ' sheet's row count.
        For r = 2 To rowsRange.Count ' loop over de volledig ingevulde rijen heen
            'Haal de value chain op uit kolom A
            Dim aRange As Excel.Range = cellsRange.Item(r, ColumnIndex:=1)
            Dim value As String = aRange.Value 'wordt verwacht infrastructure, operations, collaborative te zijn
            Call generalExcelFunctions.NAR(aRange)
            Dim FunctionCollection As functionsClass
            ' The comparison ignores case. An empty or unknown column A value leaves the
            ' collection from an earlier row in place, because locals declared in a VB loop body
            ' keep their value across iterations. Before the first known value no group is looked up.
            If Not (value = "" OrElse Not (value.ToLower = "infrastructure" Or value.ToLower = "operations" Or value.ToLower = "collaborative")) Then
                Select Case value.ToLower
                    Case Is = "infrastructure"
                        FunctionCollection = _universe.valueChain.infrastructureFunctions
                    Case Is = "operations"
                        FunctionCollection = _universe.valueChain.operationalFunctions
                    Case Is = "collaborative"
                        FunctionCollection = _universe.valueChain.collaborativeFunctions
                End Select
            End If
            'Haal de Function Abbreviation op uit kolom B
            aRange = cellsRange.Item(r, ColumnIndex:=2)
            Dim abbrev As String = aRange.Value
            If abbrev Is Nothing Then
                abbrev = ""
            End If
            Call generalExcelFunctions.NAR(aRange)

            'Haal de rest van de informatie op, indien de functieAbbreviation niet is ingevuld, stop je met parsen.
            If Not abbrev = "" Then
                'Haal de scope uit de verschillende kolommen
                Dim Scope As String = Me.getScopeFromRow(cellsRange, r)
                Dim aFunction As functionClass
                ' A value without "-" is a group abbreviation. A value with "-" is an IP code,
                ' which is matched exactly within the group found on the most recent group row.
                If abbrev.IndexOf("-"c) = -1 Then
                    'Ophalen van de Function uit de functiecollectie adhv van de Abbreviated name
                    If Not FunctionCollection Is Nothing Then aFunction = FunctionCollection.getFunctionFromAbbreviation(abbrev)
                    If Not aFunction Is Nothing Then
                        aFunction.scope = Scope
                    End If
                Else
                    If Not aFunction Is Nothing Then
                        Dim aProcess = aFunction.getProcessFromExactIPCode(abbrev)
                        If Not aProcess Is Nothing Then
                            aProcess.scope = Scope
                        End If
                    End If
                End If

            Else 'geen verdere functies parsen 
                Exit For
            End If
        Next
        Call generalExcelFunctions.NAR(rowsRange)
        Call generalExcelFunctions.NAR(cellsRange)
    End Sub

    ''' <summary>
    ''' A scope column counts as marked when its text is "x" in any case. No mark gives "", one mark
    ''' gives that scope's name, and more than one gives "Scope9". For example, x under Scope1 and
    ''' Scope3 gives "Scope9".
    ''' </summary>
    Private Function getScopeFromRow(ByVal range As Excel.Range, ByVal currentRowNumber As Integer) As String
        Dim nbrIxed As Integer = 0
        Dim aRange As Excel.Range
        Dim Scope1 As String = ""
        Dim Scope2 As String = ""
        Dim Scope3 As String = ""
        Dim Scope0 As String = ""
        Dim Scope9 As String = ""
        Dim SCopeString As String = ""
        'Haal de individuele scopes op uit de sheet
        aRange = range.Item(currentRowNumber, getColumnNumber("Scope1"))
        Scope1 = aRange.Value
        Call generalExcelFunctions.NAR(aRange)
        aRange = range.Item(currentRowNumber, getColumnNumber("Scope2"))
        Scope2 = aRange.Value
        Call generalExcelFunctions.NAR(aRange)
        aRange = range.Item(currentRowNumber, getColumnNumber("Scope3"))
        Scope3 = aRange.Value
        Call generalExcelFunctions.NAR(aRange)
        aRange = range.Item(currentRowNumber, getColumnNumber("Scope0"))
        Scope0 = aRange.Value
        Call generalExcelFunctions.NAR(aRange)
        aRange = range.Item(currentRowNumber, getColumnNumber("Scope9"))
        Scope9 = aRange.Value
        Call generalExcelFunctions.NAR(aRange)
        If Not Scope1 Is Nothing AndAlso Scope1.ToLower = "x" Then
            nbrIxed += 1
            SCopeString = "Scope1"
        End If
        If Not Scope2 Is Nothing AndAlso Scope2.ToLower = "x" Then
            nbrIxed += 1
            SCopeString = "Scope2"
        End If
        If Not Scope3 Is Nothing AndAlso Scope3.ToLower = "x" Then
            nbrIxed += 1
            SCopeString = "Scope3"
        End If
        If Not Scope0 Is Nothing AndAlso Scope0.ToLower = "x" Then
            nbrIxed += 1
            SCopeString = "Scope0"
        End If
        If Not Scope9 Is Nothing AndAlso Scope9.ToLower = "x" Then
            nbrIxed += 1
            SCopeString = "Scope9"
        End If
        If nbrIxed = 0 Then
            Return ""
        ElseIf nbrIxed > 1 Then
            Return "Scope9"
        Else
            Return SCopeString
        End If
    End Function

    ''' <summary>
    ''' Maps scope names to 1-based columns: Scope1 to Scope3 are D to F, Scope0 is G and Scope9 is
    ''' H. An unknown name returns the untyped variable unset, which is Nothing.
    ''' </summary>
    Public Function getColumnNumber(ByVal scope As String)
        Dim ColumnNumber

        Select Case scope
            Case Is = "Scope0"
                ColumnNumber = 7
            Case Is = "Scope1"
                ColumnNumber = 4
            Case Is = "Scope2"
                ColumnNumber = 5
            Case Is = "Scope3"
                ColumnNumber = 6
            Case Is = "Scope9"
                ColumnNumber = 8
            Case Else
                'do nothing
        End Select
        Return ColumnNumber
    End Function
End Class
