Imports System.Reflection
Imports Excel_Interface.Exceptions

''' <summary>
''' A cell is a name and a value, but the value is being pushed to a property that is defined by the name. It is possible that there is no property name to push the value, in which case it is still possible to get the values the hardway
''' if there is no name available. The value in these cases will be an offset from the beginning of the complex interface in some way shape or form.
''' This object use is to hold a value from an imported row that is going to a property the value of the property name is the cell value, the method name is the assumed way to push the value
''' from the row to the property. These method names are already defined. The point of grouping is just to be able to compare, load and set a collection of these objects that are defined in a warehouse.
''' The definition of what method and value goes into loading a wholly formed object instance. 
''' The definition is parsed from a string the string is the value by itself. Name is not needed because the properties of an object are the names, they are normally in camel case while the string is in
''' capital letters words separated with underscores. 
''' </summary>
''' <remarks></remarks>
Public Class ImportObjectValue
#Region " Public Properties "
  ''' <summary>
  ''' At design time the value just supllies the method name, at the time the source object is passed in it will contain the actual value for that method name
  ''' </summary>
  ''' <value></value>
  ''' <returns>Value in the defined property name for the property defined in this class</returns>
  ''' <remarks></remarks>
  ReadOnly Property Value() As Object
    Get
      Return value_
    End Get
  End Property

  Property ColumnIndex() As Integer
    Get
      Return columnIndex_
    End Get
    ' allows it to be offset to a different value
    Set(ByVal value As Integer)
      columnIndex_ = value
    End Set
  End Property

  ReadOnly Property SetSucceeded() As Boolean
    Get
      Return setSucceeded_
    End Get
  End Property

  ''' <summary>
  ''' Determines if property information is available for this objectValue
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Overridable ReadOnly Property HasPropertyInfo() As Boolean
    Get
      HasPropertyInfo = True
      If propertyInfo_ Is Nothing Then HasPropertyInfo = False
    End Get
  End Property

  ''' <summary>
  ''' Determines if this objectValue holds a value that is not nothing and not an empty string
  ''' </summary>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Overridable ReadOnly Property HasValue() As Boolean
    Get
      ' False for Nothing or a zero-length string. A non-string value is converted with CStr, so
      ' a numeric 0 counts as a value.
      HasValue = True
      If Not value_ Is Nothing Then
        If CStr(value_) IsNot Nothing Then
          If CStr(value_).Length = 0 Then
            HasValue = False
          End If
        End If
      Else
        HasValue = False
      End If
    End Get
  End Property

#End Region

#Region " Public Methods "
  ''' <summary>
  ''' Does nothing when range is Nothing, and value_ keeps its old content. An empty cell still
  ''' yields a Range, so value_ becomes Nothing without an error. The exception is thrown only
  ''' when Item itself fails.
  ''' </summary>
  Overridable Sub LoadFromImportRow(ByVal row As Integer, ByVal range As Microsoft.Office.Interop.Excel.Range)
    Dim val As Microsoft.Office.Interop.Excel.Range
    Dim ex As Exception

    If Not range Is Nothing Then
      val = Nothing

      Try
        Try
          val = range.Item(row, columnIndex_)
        Catch ex
          generalExcelFunctions.NAR(val)
          ' Cleared after each NAR call so the Finally block does not pass the same reference
          ' again.
          val = Nothing
        End Try

        If Not val Is Nothing Then
          value_ = val.Value
          generalExcelFunctions.NAR(val)
          val = Nothing
        Else
          ' columnIndex_ is an integer and is the one based offset from where the processing started.
          Throw New ImportExcelFileException(String.Format("No cell found or contents are nothing at [{0},{1}]([row,column]) in the {2} sheet.", row, columnIndex_, range.Worksheet.Name), range.Worksheet.Name, row, columnIndex_)
        End If
      Finally
        If Not val Is Nothing Then
          generalExcelFunctions.NAR(val)
          val = Nothing
        End If
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Writes this value into the object's property through SetValue, then clears the dirty flag
  ''' that SetValue raised.
  ''' </summary>
  Overridable Sub LoadFromImportObject(ByVal objectThatHasProperty As Object)
    internalLoadFromImportObject(Me, objectThatHasProperty)
    isDirty_ = False
  End Sub

  ''' <summary>
  ''' provided to give the derived classes for CellKeyInteral value to implement by passing itself in as the object(valueSource)
  ''' </summary>
  ''' <param name="importObjectValueToLoadInto"></param>
  ''' <remarks></remarks>
  Protected Sub internalLoadFromImportObject(ByVal importObjectValueToLoadInto As ImportObjectValue, ByVal objectThatHasProperty As Object)
    SetValue(importObjectValueToLoadInto, objectThatHasProperty)
    ' SetValue raises isDirty_ on the instance it runs on. This line clears it on the target
    ' value as well.
    importObjectValueToLoadInto.isDirty_ = False
  End Sub

  ''' <summary>
  ''' The variable isDifferent holds the result to return: True means the property value differs from
  ''' value_. When both are Nothing, the result is no difference.
  ''' </summary>
  Overridable Function IsValueDifferent(ByVal objectThatHasProperty As Object) As Boolean
    Dim derivedSetting As Object
    Dim isDifferent As Boolean = True

    derivedSetting = GetValue(objectThatHasProperty)

    If Not derivedSetting Is Nothing Then
      If derivedSetting.Equals(value_) Then
        isDifferent = False
      End If
    Else
      If Not value_ Is Nothing Then
        If value_.Equals(derivedSetting) Then
          isDifferent = False
        End If
      End If
    End If

    If isDifferent Then
      If TypeOf (derivedSetting) Is String Or derivedSetting Is Nothing Then
        If (CStr(derivedSetting) Is String.Empty Or derivedSetting Is Nothing) And (CStr(value_) Is String.Empty Or value_ Is Nothing) Then
          isDifferent = False
        End If
      End If
    End If

    Return isDifferent
  End Function

  ''' <summary>
  ''' Does nothing when the object, the property info, or a same-named property on the runtime
  ''' type is missing.
  ''' </summary>
  Overridable Sub SetValue(ByVal objectThatHasProperty As Object, ByVal val As String)
    Dim propInfo As System.Reflection.PropertyInfo
    Dim indexArray() As Object
    If Not objectThatHasProperty Is Nothing And Not propertyInfo_ Is Nothing Then
      propInfo = objectThatHasProperty.GetType.GetProperty(propertyInfo_.Name)
      If Not propInfo Is Nothing Then
        ReDim indexArray(-1)
        propInfo.SetValue(objectThatHasProperty, val, indexArray)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Gets the value from the object that has the property, the value of the property in which the value is known by this class for it's property as a nameValue
  ''' </summary>
  ''' <param name="objectThatHasProperty">the object that has the associated value of the property this class's method name is set to</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Overridable Function GetValue(ByVal objectThatHasProperty As Object) As Object
    ' Returns Nothing when the object is Nothing, or its runtime type lacks the property or its
    ' getter. Throws when this value has no property info or no getter. The getter invoked comes
    ' from propertyInfo_; the runtime-type lookup only checks that the property exists.
    Dim propInfo As System.Reflection.PropertyInfo = Nothing
    Dim methodInfo As System.Reflection.MethodInfo = Nothing
    Dim derivedValue As Object = Nothing

    If Not objectThatHasProperty Is Nothing Then
      If Not propertyInfo_ Is Nothing Then
        methodInfo = propertyInfo_.GetGetMethod
        If Not methodInfo Is Nothing Then
          ' The method is the default get method use it to get the propInfo senderObject
          propInfo = objectThatHasProperty.GetType.GetProperty(propertyInfo_.Name)
          If Not propInfo Is Nothing Then
            If Not propInfo.GetGetMethod Is Nothing Then
              derivedValue = methodInfo.Invoke(objectThatHasProperty, New Object() {})
            End If
          End If
        Else
          Throw New ImportExcelFileException(String.Format("GetProperty does not exist in the propertyInfo supplied. Identifying information available is Column Index: {0} and Value: {1} and Method Name For PropertyInfo: {2}", Me.columnIndex_, Me.value_, Me.propertyInfo_.Name))
        End If
      Else
        Throw New ImportExcelFileException(String.Format("Internal propertyInfo_ variable is not set. Only Identifying information available is Column Index: {0} and Value: {1}", Me.columnIndex_, Me.value_))
      End If
    End If

    Return derivedValue
  End Function

  ''' <summary>
  ''' setSucceeded_ is cleared first, so a throwing setter leaves it False. On success, the new
  ''' value is also copied into this instance and marked dirty.
  ''' </summary>
  Overridable Sub SetValue(ByVal newValue As ImportObjectValue, ByVal objectThatHasPropertyToUpdate As Object)
    Dim setMethod As System.Reflection.MethodInfo

    setSucceeded_ = False
    If Not propertyInfo_ Is Nothing Then
      setMethod = propertyInfo_.GetSetMethod
      If Not setMethod Is Nothing Then
        setMethod.Invoke(objectThatHasPropertyToUpdate, New Object() {newValue.value_})
        value_ = newValue.value_
        setSucceeded_ = True
        isDirty_ = True

      Else
        Throw New ImportExcelFileException(String.Format("setProperty does not exist in the propertyInfo supplied. Identifying information available is Column Index: {0} and Value: {1} and Method Name For PropertyInfo: {2}", Me.columnIndex_, Me.value_, Me.propertyInfo_.Name))
      End If
    Else
      Throw New ImportExcelFileException(String.Format("Internal propertyInfo_ variable is not set. Only Identifying information available is Column Index: {0} and Value: {1}", Me.columnIndex_, Me.value_))
    End If
  End Sub

  ''' <summary>
  ''' Writes value_ into the object and leaves the value clean, not dirty.
  ''' </summary>
  Overridable Sub SetValue(ByVal objectThatHasPropertyToUpdate As Object)
    LoadFromImportObject(objectThatHasPropertyToUpdate)
  End Sub

  ''' <summary>
  ''' Once dirty, it stays dirty until a load clears it. The comparison runs only while clean.
  ''' </summary>
  Overridable Function IsDirty(ByVal valueObjectToCompareTo As ImportObjectValue, ByVal objectThatHasPropertyToGetValueFrom As Object) As Boolean
    If Not isDirty_ Then
      isDirty_ = _isDirty(valueObjectToCompareTo, objectThatHasPropertyToGetValueFrom)
    End If

    Return isDirty_
  End Function

  ''' <summary>
  ''' Provided so descendent of this class can set the derivedValue of the implemented key value sets without getting into to catch 22 of only being able to do this if you own the impelmetation of the objectValue
  ''' </summary>
  ''' <param name="newValue"></param>
  ''' <remarks></remarks>
  Protected Sub internalSetValue(ByVal importValueObjectToSet As ImportObjectValue, ByVal newValue As Object)
    ' Sets another instance's value without touching its dirty or success flags.
    importValueObjectToSet.value_ = newValue
  End Sub
#End Region

#Region " Protected/Private Methods "

  ''' <summary>
  ''' Compares valueToCompare's value with the property read through this instance's property
  ''' info. Two Nothing values count as not dirty.
  ''' </summary>
  Private Function _isDirty(ByVal valueToCompare As ImportObjectValue, ByVal objectThatHasPropertyToGetValueFrom As Object) As Boolean
    Dim dirty As Boolean = False
    Dim propertyValue As Object = GetValue(objectThatHasPropertyToGetValueFrom)

    If Not valueToCompare.value_ Is Nothing Then ' If known value is not nothing
      dirty = Not valueToCompare.value_.Equals(propertyValue)
    ElseIf (valueToCompare.value_ Is Nothing And Not propertyValue Is Nothing) Then
      dirty = Not propertyValue.Equals(valueToCompare.value_)
    End If

    Return dirty
  End Function
#End Region

#Region " Private Part of shared Instance "
  ''' <summary>
  ''' Set or gets the value for what is contained in the property defined by the propertyName in the ParentObject
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private value_ As Object
#End Region

#Region " Private Instance Variables "
  ''' <summary>
  ''' Set at design time when the value specifies the property name that the value should be pushed to from the excel incase is not heading or anything to analyze
  ''' </summary>
  ''' <remarks></remarks>
  Private columnIndex_ As Integer
  Private propertyInfo_ As PropertyInfo
  Private setSucceeded_ As Boolean = False
  ' resets to false every time it is loaded and turned to true only after a setValue succeedes
  Private isDirty_ As Boolean = False

#End Region

#Region " Constructor "
  Public Sub New(ByVal columnIndex As Integer, ByVal propertyInfo As PropertyInfo)
    columnIndex_ = columnIndex
    propertyInfo_ = propertyInfo
  End Sub

  ''' <summary>
  ''' A Nothing argument copies nothing, so every field keeps its default.
  ''' </summary>
  Public Sub New(ByVal objectToCopy As ImportObjectValue)
    If Not objectToCopy Is Nothing Then
      With objectToCopy
        columnIndex_ = .columnIndex_
        isDirty_ = .isDirty_
        propertyInfo_ = .propertyInfo_
        setSucceeded_ = .setSucceeded_
        value_ = .value_
      End With
    End If
  End Sub
#End Region

End Class

Public Class ImportObjectValueSetKey
  Inherits ImportObjectValue

  Private isValid_ As Boolean = False

#Region " Public Properties "
  ''' <summary>
  ''' Hides the base Value and returns the cell as text. A numeric cell such as 12 reads as "12".
  ''' </summary>
  ReadOnly Overloads Property Value() As String
    Get
      Return CStr(MyBase.Value)
    End Get
  End Property

  ReadOnly Property IsValid() As Boolean
    Get
      Return isValid_
    End Get
  End Property
#End Region

#Region " Public Methods "
  ''' <summary>
  ''' Reset before loading, so a throwing load leaves the key invalid. Only a non-empty string
  ''' cell makes it valid; a numeric cell stays invalid even though Value reads it as text.
  ''' </summary>
  Overrides Sub LoadFromImportRow(ByVal row As Integer, ByVal range As Microsoft.Office.Interop.Excel.Range)
    isValid_ = False
    MyBase.LoadFromImportRow(row, range)
    If TypeOf (MyBase.Value) Is String Then
      If CStr(MyBase.Value) <> String.Empty Then
        isValid_ = True
      End If
    End If
  End Sub

#End Region

#Region " Constructor "
  Public Sub New(ByVal columnIndex As Integer, ByVal propertyInfo As Reflection.PropertyInfo)
    MyBase.New(columnIndex, propertyInfo)
  End Sub

#End Region

End Class
