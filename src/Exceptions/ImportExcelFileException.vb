Option Explicit On
Option Strict On

Namespace Exceptions

    ''' <summary>
    ''' Excel_Interface.Exceptions.ImportExcelFileException takes in inputs specifying 
    ''' the row, column, and sheet name and constructs an appropriate error
    ''' message available via the Message property.
    ''' </summary>
    Public Class ImportExcelFileException
        Inherits ApplicationException

        ''' <summary>
        ''' Placeholders are {0} row, {1} column, {2} detail text and {3} sheet name. Constructors
        ''' without a message pass an empty string for {2}, so the text ends after "cell. ".
        ''' </summary>
        Private Const ERRORMESSAGEWITHSHEETNAMEANDCELLPOSITION As String = "Error ocurred in {3} sheet at [{0},{1}]([row,col]) cell. {2}"
        ''' <summary>
        ''' Same placeholders as above without {3}, so only the row, column and detail text are
        ''' filled.
        ''' </summary>
        Private Const ERRORMESSAGEWITHNOSHEETNAMEANDCELLPOSITION As String = "Error ocurred in an unknown sheet at [{0},{1}]([row,col]) cell. {2}"

        Public Sub New()
        End Sub

        ''' <summary>
        ''' A Nothing message makes the base Exception supply its own default message text.
        ''' </summary>
        Public Sub New(ByVal innerException As Exception)
            MyBase.New(Nothing, innerException)
        End Sub

        Public Sub New(ByVal row As Integer, ByVal column As Integer)
            MyBase.New(String.Format(ERRORMESSAGEWITHNOSHEETNAMEANDCELLPOSITION, row, column, String.Empty))
        End Sub

        Public Sub New(ByVal row As Integer, ByVal column As Integer, ByVal innerException As Exception)
            MyBase.New(String.Format(ERRORMESSAGEWITHNOSHEETNAMEANDCELLPOSITION, row, column, String.Empty), innerException)
        End Sub

        Public Sub New(ByVal row As Integer, ByVal column As Integer, ByVal sheetName As String)
            MyBase.New(String.Format(ERRORMESSAGEWITHSHEETNAMEANDCELLPOSITION, row, column, String.Empty, sheetName))
        End Sub

        Public Sub New(ByVal row As Integer, ByVal column As Integer, ByVal sheetName As String, ByVal innerException As Exception)
            MyBase.New(String.Format(ERRORMESSAGEWITHSHEETNAMEANDCELLPOSITION, row, column, String.Empty, sheetName), innerException)
        End Sub

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

        ''' <summary>
        ''' The caller's message goes after the cell position, e.g. row 5, column 2 gives "...at
        ''' [5,2]([row,col]) cell. &lt;message&gt;".
        ''' </summary>
        Public Sub New(ByVal message As String, ByVal row As Integer, ByVal column As Integer)
            MyBase.New(String.Format(ERRORMESSAGEWITHNOSHEETNAMEANDCELLPOSITION, row, column, message))
        End Sub

        Public Sub New(ByVal message As String, ByVal row As Integer, ByVal column As Integer, ByVal innerException As Exception)
            MyBase.New(String.Format(ERRORMESSAGEWITHNOSHEETNAMEANDCELLPOSITION, row, column, message), innerException)
        End Sub

        ''' <summary>
        ''' The argument order (message, sheetName, row, column) differs from the format order; the
        ''' sheet name lands in {3}.
        ''' </summary>
        Public Sub New(ByVal message As String, ByVal sheetName As String, ByVal row As Integer, ByVal column As Integer)
            MyBase.New(String.Format(ERRORMESSAGEWITHSHEETNAMEANDCELLPOSITION, row, column, message, sheetName))
        End Sub

        Public Sub New(ByVal message As String, ByVal sheetName As String, ByVal row As Integer, ByVal column As Integer, ByVal innerException As Exception)
            MyBase.New(String.Format(ERRORMESSAGEWITHSHEETNAMEANDCELLPOSITION, row, column, message, sheetName), innerException)
        End Sub

    End Class

    ''' <remarks>
    ''' When any validation of an imported cell fails. This exception is then thrown.
    ''' Validation exception raised because of the failure is in excess of the row 
    ''' value set and should be properly associated with the row value set into 
    ''' which parsing was taking place when the exception was thrown.
    ''' </remarks>
    Public Class ImportValueSetValidationException
        Inherits Exception

        Private row_, col_ As Integer
        ''' <summary>
        ''' Excel_Interface.Exceptions.ImportValueSetValidationException.row_ is the row
        ''' in the excel file where the error occurred.
        ''' </summary>
        Public ReadOnly Property Row() As Integer
            Get
                Return row_
            End Get
        End Property

        ''' <summary>
        ''' Excel_Interface.Exceptions.ImportValueSetValidationException.col_ is the column
        ''' in the excel file where the error occurred.
        ''' </summary>
        Public ReadOnly Property Col() As Integer
            Get
                Return col_
            End Get
        End Property

        ''' <summary>
        ''' Only this assembly can raise it. Unlike ImportExcelFileException, row and column are
        ''' kept as properties and are not written into the message.
        ''' </summary>
        Friend Sub New(ByVal row As Integer, ByVal col As Integer, ByVal message As String)
            MyBase.New(message)
            row_ = row
            col_ = col
        End Sub

    End Class
End Namespace
