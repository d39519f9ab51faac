' Helpers for driving Excel through COM interop: print page setup, shutting Excel down with or
' without first saving a copy, and releasing COM references. They also write an array of values
' across one row of a range. Child objects such as sheets and workbooks are released through NAR
' before the application quits and is released itself.
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Interop
Imports System.IO.Path
Imports System.IO

Public Module generalExcelFunctions
    Public Property CancelButtonTest As Boolean = False
    Public Sub changePageSetup(ByVal workSheet As Microsoft.Office.Interop.Excel.Worksheet)
        Dim PS As PageSetup = workSheet.PageSetup
        With PS
            ' Landscape, one page wide and up to 999 pages tall; Zoom must be False for Excel to
            ' apply the FitToPages settings.
            .Orientation = XlPageOrientation.xlLandscape
            .FitToPagesWide = 1
            .FitToPagesTall = 999
            .Zoom = False
            ' Margins are in points: 54 is three quarters of an inch and 36 half an inch.
            .BottomMargin = 54
            .TopMargin = 54
            .LeftMargin = 36
            .RightMargin = 36
            .HeaderMargin = 36
            .FooterMargin = 36
            ' Header and footer codes: &A is the sheet name, &F the file name, &P of &N the page
            ' number of the total, and &D &T the print date and time.
            .centerheader = "&A"
            .LeftFooter = "&F"
            .CenterFooter = "&P of &N"
            .RightFooter = "&D &T"
            .PrintTitleRows = "$1:$1"
            .PrintGridlines = True
        End With
        NAR(PS)
    End Sub

    Public Sub quit_Excel(ByVal app As Microsoft.Office.Interop.Excel.Application, ByVal books As Microsoft.Office.Interop.Excel.Workbooks, _
                                 ByVal book As Microsoft.Office.Interop.Excel.Workbook, ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet)


        ' Errors here are ignored so the shutdown always goes on to release and quit.
        Try : app.Application.IgnoreRemoteRequests = False : Catch ex As Exception : End Try
        NAR(sheet)
        If Not book Is Nothing Then book.Close(False)
        NAR(book)
        NAR(books)
        app.Quit()
        NAR(app)
    End Sub
    ''' <summary>
    ''' Same shutdown, but a copy is saved to filename first. If the direct save fails, the copy
    ''' goes to the temp folder under the same name and is moved to filename. An error there
    ''' closes the workbook and quits Excel as the overload above does, then propagates.
    ''' </summary>
    Public Sub quit_Excel(ByVal filename As String, ByVal app As Microsoft.Office.Interop.Excel.Application, ByVal books As Microsoft.Office.Interop.Excel.Workbooks, _
                                 ByVal book As Microsoft.Office.Interop.Excel.Workbook, ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet)

        Try : app.Application.IgnoreRemoteRequests = False : Catch ex As Exception : End Try
        NAR(sheet)
        Try
            book.SaveCopyAs(filename)
        Catch ex As Exception
            Try
                ' Takes the text after the last backslash, so "C:\out\stats.xls" gives "stats.xls"
                ' in the temp folder; with no backslash, LastIndexOf gives -1 and the whole name
                ' is used.
                Dim name As String = filename.Substring(filename.LastIndexOf("\") + 1)
                Dim temppath As String = System.IO.Path.GetTempPath()
                Dim tempname As String = temppath & name
                book.SaveCopyAs(tempname)
                If System.IO.File.Exists(tempname) Then
                    ' File.Move throws if filename already exists, which sends control to the
                    ' catch below.
                    File.Move(tempname, filename)
                End If
            Catch ex2 As Exception
                quit_Excel(app, books, book, sheet)
                Throw ex2
            End Try
        End Try
        book.Close(False)
        NAR(book)
        NAR(books)
        app.Quit()
        NAR(app)
    End Sub


    ''' <summary>
    ''' ReleaseComObject followed by FinalReleaseComObject brings the wrapper's reference count to
    ''' zero. Errors, such as for an object that is not a COM object, are swallowed. Clearing o
    ''' affects only this parameter, and each call forces a garbage collection.
    ''' </summary>
    Public Sub NAR(ByVal o As Object)
        Try
            System.Runtime.InteropServices.Marshal.ReleaseComObject(o)
            System.Runtime.InteropServices.Marshal.FinalReleaseComObject(o)
        Catch ex As Exception
        Finally
            o = Nothing
            GC.Collect()
        End Try
    End Sub
    ''' <summary>
    ''' Works in place: each element is converted with CType to String and written back. Strings
    ''' longer than 910 characters become empty, and other values are stored back in their string
    ''' form.
    ''' </summary>
    Public Sub removeTheBigStrings(ByVal objectItem() As Object)
        Dim stringItem As String
        Dim i As Integer
        For i = 0 To objectItem.Length - 1
            stringItem = CType(objectItem(i), String)

            If stringItem IsNot Nothing AndAlso stringItem.Length > 910 Then
                stringItem = ""
            End If
            objectItem.SetValue(stringItem, i)

        Next
    End Sub
    ''' <summary>
    ''' Stops at the first string longer than 910 characters, so the result is only ever 0 or 1.
    ''' </summary>
    Public Function containsObjectToBigStrings(ByVal objectItem() As Object) As Integer
        Dim stringItem As String
        Dim numberOfLargeStrings As Integer = 0
        Dim i As Integer
        For i = 0 To objectItem.Length - 1
            stringItem = CType(objectItem(i), String)
            If stringItem IsNot Nothing AndAlso stringItem.Length > 910 Then
                numberOfLargeStrings += 1
                Exit For
            End If
        Next

        containsObjectToBigStrings = numberOfLargeStrings

    End Function

    Public Sub storeArrayIntoRange(ByVal range As Excel.Range, ByVal objectItems() As Object)
        Dim stringItem As String
        Dim i As Integer

        For i = 0 To objectItems.Length - 1
            stringItem = CType(objectItems(i), String)
            If stringItem IsNot Nothing AndAlso (stringItem.StartsWith("=") Or stringItem.StartsWith("-") Or stringItem.StartsWith("@")) Then
                objectItems.SetValue("'" + objectItems.GetValue(i), i) ' prefix with single quote to keep excel from adjusting the string

            End If
        Next

        ' When any string is too long, the row is first written with those cells blanked, and each
        ' long string is then written into its own cell. Otherwise the array goes in with one
        ' assignment.
        If containsObjectToBigStrings(objectItems) > 0 Then

            Dim tempObjectContainer(objectItems.Length - 1) As Object

            For i = 0 To objectItems.Length - 1
                tempObjectContainer(i) = objectItems(i)
            Next

            removeTheBigStrings(tempObjectContainer)
            ' Resize(1, n) turns the range into one row of n cells from its top-left cell, so 3
            ' items starting at A1 fill A1:C1.
            Dim tempRange As Excel.Range = range.Resize(1, tempObjectContainer.Length)
            tempRange.Value = tempObjectContainer
            NAR(tempRange)
            Dim parentRange As Excel.Range = range.Columns()

            Dim tempCell As Excel.Range
            For i = 0 To objectItems.Length - 1
                stringItem = CType(objectItems(i), String)
                If stringItem IsNot Nothing AndAlso stringItem.Length > 910 Then
                    ' Item is 1-based, so element i goes to column i + 1 of the range, the same
                    ' cell the row write used.
                    tempCell = CType(parentRange.Item(i + 1), Excel.Range)
                    If (stringItem.StartsWith("-") Or stringItem.StartsWith("=") Or stringItem.StartsWith("@")) Then
                        tempCell.Value = " " + objectItems.GetValue(i)
                    Else : tempCell.Value = objectItems.GetValue(i)
                    End If


                    NAR(tempCell)

                End If
            Next
            NAR(parentRange)
        Else

            Dim tempRange As Excel.Range = range.Resize(1, objectItems.Length)
            tempRange.Value = objectItems
            NAR(tempRange)

        End If


    End Sub
End Module
