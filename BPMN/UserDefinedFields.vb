Namespace udf
    ''' <summary>
    ''' A user-defined field. In the universe-wide definitions it is a column: id and
    ''' propertyName (the header). On an element it is an instance sharing the definition's id
    ''' and holding the element's propertyValue.
    ''' </summary>
    Public Class userDefiniedField
        Public Property id As String
        Public Property propertyName As String
        Public Property propertyValue As String
    End Class

    ''' <summary>
    ''' A 0-based list of user-defined fields, looked up by position or by id. Its order is the
    ''' column order of the fields.
    ''' </summary>
    Public Class userDefinedFieldCollection
        Private ReadOnly fields_ As New List(Of userDefiniedField)

        Public ReadOnly Property count As Integer
            Get
                Return fields_.Count
            End Get
        End Property

        Public Function retrieveFromIndex(ByVal index As Integer) As userDefiniedField
            Return fields_(index)
        End Function

        ''' <summary>
        ''' The field with exactly this id, or Nothing.
        ''' </summary>
        Public Function retrieveFromId(ByVal id As String) As userDefiniedField
            Return fields_.Find(Function(f) f.id = id)
        End Function

        ''' <summary>
        ''' Adds an empty field with this id and name, unless the id is already there.
        ''' </summary>
        Public Sub addNewPropertyWithName(ByVal id As String, ByVal propertyName As String)
            If retrieveFromId(id) Is Nothing Then fields_.Add(New userDefiniedField With {.id = id, .propertyName = propertyName})
        End Sub
    End Class

    ''' <summary>
    ''' The universe-wide field definitions, one list per kind of element.
    ''' </summary>
    Public Class availableUserDefinedFields
        ''' <summary>
        ''' Fields of tasks and subprocesses.
        ''' </summary>
        Public ReadOnly Property udfTask As New userDefinedFieldCollection
        Public ReadOnly Property udfGateway As New userDefinedFieldCollection
        ''' <summary>
        ''' Fields of start, intermediate and end events.
        ''' </summary>
        Public ReadOnly Property udfEvent As New userDefinedFieldCollection
        Public ReadOnly Property udfDataObject As New userDefinedFieldCollection
        Public ReadOnly Property udfProcess As New userDefinedFieldCollection
        Public ReadOnly Property udfProcessGroup As New userDefinedFieldCollection
    End Class
End Namespace
