' Stand-in for the host framework's generic record object (the host is not to be had): the rows of
' one table or query in SQLite, which the business objects wrap and drive through ISAFObject.
Imports System.Globalization
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

Namespace SAFTypeLibNET

  Public Class SAFProperty
    Implements ISAFProperty
    Public Property Name As String Implements ISAFProperty.Name
    Public Property Value As Object Implements ISAFProperty.Value
  End Class

  Public Class SAFField
    Implements ISAFField
    Private ReadOnly mAttributes As New Dictionary(Of ISAFFieldAttributeEnum, Boolean)
    Public Property Name As String Implements ISAFField.Name
    Public Property FType As SAFDataType Implements ISAFField.FType
    Public Property Size As Integer Implements ISAFField.Size
    Public Property IndexType As IndexTypeEnum Implements ISAFField.IndexType
    Public Property DefaultValue As Object Implements ISAFField.DefaultValue
    Public Property LinkObject As String Implements ISAFField.LinkObject
    Public Property LinkAttributes As LinkAttributeEnum Implements ISAFField.LinkAttributes
    Public Property LinkQuery As String Implements ISAFField.LinkQuery
    Public ReadOnly Property LinkProperty As ISAFProperty = New SAFProperty() Implements ISAFField.LinkProperty

    Public Property Attributes(ByVal index As ISAFFieldAttributeEnum) As Boolean Implements ISAFField.Attributes
      Get
        Return mAttributes.ContainsKey(index) AndAlso mAttributes(index)
      End Get
      Set(ByVal value As Boolean)
        mAttributes(index) = value
      End Set
    End Property
  End Class

  Public Class SAFFields
    Implements ISAFFields
    Private ReadOnly mFields As New List(Of ISAFField)

    Public Sub Clear() Implements ISAFFields.Clear
      mFields.Clear()
    End Sub

    Public Function newField() As ISAFField Implements ISAFFields.newField
      Return New SAFField()
    End Function

    Public Sub Add(ByVal field As ISAFField) Implements ISAFFields.Add
      mFields.Add(field)
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
      Return mFields.GetEnumerator()
    End Function
  End Class

  Public Class SAFRecordObject
    Implements ISAFObject

    ''' <summary>One row: its column values (ignoring case) and the linked objects read from it.</summary>
    Private Class SAFRow
      Public Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
      Public ReadOnly Links As New Dictionary(Of String, ISAFObject)(StringComparer.OrdinalIgnoreCase)
    End Class

    Private ReadOnly mConnect As SAFConnection
    Private ReadOnly mTypeName As String
    Private ReadOnly mReadOnly As Boolean
    Private ReadOnly mAttributes As New Dictionary(Of ISAFObjectAttributeEnum, Object)
    Private ReadOnly mLinkProperty As New SAFProperty()
    Private mFields As ISAFFields = New SAFFields()
    Private mRows As New List(Of SAFRow)
    Private mPos As Integer
    Private mEditing As Boolean
    Private mIsNew As Boolean
    Private mPosBeforeNew As Integer
    Private mSaved As Dictionary(Of String, Object)

    Public Sub New(ByVal connect As SAFConnection, ByVal typeName As String, Optional ByVal isReadOnly As Boolean = False)
      mConnect = connect
      mTypeName = typeName
      mReadOnly = isReadOnly
    End Sub

    Public Property Query As String = "" Implements ISAFObject.Query
    Public Property Filter As String = "" Implements ISAFObject.Filter
    Public Property Order As String = "" Implements ISAFObject.Order
    Public Property Tag As Object Implements ISAFObject.Tag

    ''' <summary>The table: the wrapping object's type, else the type this object was made for.</summary>
    Public ReadOnly Property SAFType As String Implements ISAFObject.SAFType
      Get
        Return If(Parent Is Nothing, mTypeName, Parent.SAFType)
      End Get
    End Property

    Public Property Parent As ISAFObject Implements ISAFObject.Parent
    Public Property SAFConnect As ISAFConnect Implements ISAFObject.SAFConnect

    Public ReadOnly Property Fields As ISAFFields Implements ISAFObject.Fields
      Get
        Return mFields
      End Get
    End Property

    Public ReadOnly Property LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
      Get
        Return mLinkProperty
      End Get
    End Property

    Private Function FieldDef(ByVal name As String) As ISAFField
      For Each field As ISAFField In mFields
        If String.Equals(field.Name, name, StringComparison.OrdinalIgnoreCase) Then Return field
      Next
      Return Nothing
    End Function

    Private ReadOnly Property CurrentRow As SAFRow
      Get
        Return If(EOF OrElse BOF, Nothing, mRows(mPos))
      End Get
    End Property

    Private Function SourceSQL(ByVal withOrder As Boolean) As String
      Dim sql As String = SAFConnection.MapSQL(Query)
      If Filter <> "" Then sql = "SELECT * FROM (" & sql & ") WHERE " & Filter
      If withOrder AndAlso Order <> "" Then sql = "SELECT * FROM (" & sql & ") ORDER BY " & Order
      Return sql
    End Function

    Private Sub Load()
      Try
        mRows = mConnect.Query(SourceSQL(True)).Select(Function(values) New SAFRow With {.Values = values}).ToList()
      Catch ex As Microsoft.Data.Sqlite.SqliteException When ex.Message.Contains("no such table")
        mRows = New List(Of SAFRow)
      End Try
      mPos = 0
      mEditing = False
      mIsNew = False
    End Sub

    ''' <summary>A value as the field's type gives it; NULL is Nothing.</summary>
    Private Shared Function Typed(ByVal value As Object, ByVal field As ISAFField) As Object
      If value Is Nothing OrElse field Is Nothing Then Return value
      Select Case field.FType
        Case SAFDataType.SAF_TYPE_INT, SAFDataType.SAF_TYPE_SERIAL : Return CInt(value)
        Case SAFDataType.SAF_TYPE_CHAR, SAFDataType.ftText : Return CStr(value)
        Case SAFDataType.SAF_TYPE_DATETIME : Return If(TypeOf value Is Date, value, Date.Parse(CStr(value), CultureInfo.InvariantCulture))
        Case SAFDataType.SAFBOOLEAN : Return CBool(value)
        Case SAFDataType.SAFDTDouble : Return CDbl(value)
        Case SAFDataType.KSAFCurrency : Return CDec(value)
        Case Else : Return value
      End Select
    End Function

    Private Shared Function DefaultOf(ByVal field As ISAFField) As Object
      If field.DefaultValue IsNot Nothing Then Return Typed(field.DefaultValue, field)
      Select Case field.FType
        Case SAFDataType.SAF_TYPE_CHAR, SAFDataType.ftText : Return ""
        Case SAFDataType.SAF_TYPE_DATETIME, SAFDataType.SAFDTVariant : Return Nothing
        Case Else : Return Typed(0, field)
      End Select
    End Function

    Private Shared Function SqlLiteral(ByVal value As Object) As String
      If value Is Nothing Then Return "NULL"
      If TypeOf value Is String Then Return "'" & CStr(value).Replace("'", "''") & "'"
      If TypeOf value Is Boolean Then Return If(CBool(value), "1", "0")
      Return Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The object of a link field for the current row: its LinkQuery with &lt;?&gt; replaced, kept per row.</summary>
    Private Function LinkedObject(ByVal name As String) As ISAFObject
      Dim field As ISAFField = FieldDef(name)
      Dim row As SAFRow = CurrentRow
      Dim keyValue As Object = Nothing
      If row IsNot Nothing Then row.Values.TryGetValue(CStr(field.LinkProperty.Value), keyValue)
      Dim key As String = field.Name & "=" & SqlLiteral(keyValue)
      Dim obj As ISAFObject = Nothing
      If row IsNot Nothing AndAlso row.Links.TryGetValue(key, obj) Then Return obj
      obj = mConnect.Parent.NewObject(field.LinkObject)
      obj.Filter = field.LinkQuery.Replace("<?>", SqlLiteral(keyValue))
      obj.Init()
      If row IsNot Nothing Then row.Links(key) = obj
      Return obj
    End Function

    Public Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
      Get
        Dim dot As Integer = pIndex.IndexOf("."c)
        If dot > 0 Then Return LinkedObject(pIndex.Substring(0, dot)).Field(pIndex.Substring(dot + 1))
        Dim def As ISAFField = FieldDef(pIndex)
        If def IsNot Nothing AndAlso def.FType = SAFDataType.SAFOBJECT Then Return LinkedObject(pIndex)
        Dim value As Object = Nothing
        If CurrentRow IsNot Nothing Then CurrentRow.Values.TryGetValue(pIndex, value)
        Return Typed(value, def)
      End Get
      Set(ByVal value As Object)
        Dim dot As Integer = pIndex.IndexOf("."c)
        If dot > 0 Then
          LinkedObject(pIndex.Substring(0, dot)).Field(pIndex.Substring(dot + 1)) = value
          Return
        End If
        If CurrentRow Is Nothing Then Throw New InvalidOperationException("No current record.")
        If Not mEditing Then
          mSaved = New Dictionary(Of String, Object)(CurrentRow.Values, StringComparer.OrdinalIgnoreCase)
          mEditing = True
        End If
        CurrentRow.Values(pIndex) = Typed(value, FieldDef(pIndex))
      End Set
    End Property

    Public Function Init() As Boolean Implements ISAFObject.Init
      Load()
      Return True
    End Function

    Public Function Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
      Load()
      Return True
    End Function

    Public Function AddNew() As Boolean Implements ISAFObject.AddNew
      CancelUpdate()
      Dim row As New SAFRow()
      For Each field As ISAFField In mFields
        If field.FType <> SAFDataType.SAFOBJECT Then row.Values(field.Name) = DefaultOf(field)
      Next
      mPosBeforeNew = mPos
      mRows.Add(row)
      mPos = mRows.Count - 1
      mEditing = True
      mIsNew = True
      mAttributes.Remove(ISAFObjectAttributeEnum.SAF_ATTR_VALID)
      Return True
    End Function

    Public Function CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
      If mEditing AndAlso mIsNew Then
        mRows.RemoveAt(mPos)
        mPos = mPosBeforeNew
      ElseIf mEditing Then
        CurrentRow.Values = mSaved
      End If
      mEditing = False
      mIsNew = False
      Return True
    End Function

    ''' <summary>
    ''' Writes the pending row in a transaction, then asks the wrapping object's IsValid: invalid rolls
    ''' back and leaves the row in edit; valid commits and then runs the wrapper's AfterUpdate.
    ''' </summary>
    Public Function Update() As Boolean Implements ISAFObject.Update
      mAttributes.Remove(ISAFObjectAttributeEnum.SAF_ATTR_VALID)
      If mReadOnly OrElse CurrentRow Is Nothing Then Return False
      If Not mEditing Then Return True
      Dim row As SAFRow = CurrentRow
      Dim columns As HashSet(Of String) = mConnect.Columns(SAFType)
      Dim names As List(Of String) = row.Values.Keys.Where(Function(name) columns.Contains(name) AndAlso Not name.Equals("ID", StringComparison.OrdinalIgnoreCase)).ToList()
      Dim values As List(Of Object) = names.Select(Function(name) row.Values(name)).ToList()
      Dim oldID As Object = Nothing
      row.Values.TryGetValue("ID", oldID)
      Try
        Dim saved As Boolean = mConnect.InTransaction(
          Function()
            If mIsNew Then
              mConnect.Run("INSERT INTO " & SAFType & " (" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", names.Select(Function(name, i) "@p" & i)) & ")", values.ToArray())
              row.Values("ID") = CInt(mConnect.Scalar("SELECT last_insert_rowid()"))
            Else
              values.Add(oldID)
              mConnect.Run("UPDATE " & SAFType & " SET " & String.Join(", ", names.Select(Function(name, i) name & "=@p" & i)) & " WHERE ID=@p" & names.Count, values.ToArray())
            End If
            Return Parent Is Nothing OrElse Parent.IsValid
          End Function)
        If Not saved Then
          row.Values("ID") = oldID
          Return False
        End If
      Catch ex As Exception
        row.Values("ID") = oldID
        mAttributes(ISAFObjectAttributeEnum.SAF_ATTR_ERROR_DESCRIPTION) = ex.Message
        mAttributes(ISAFObjectAttributeEnum.SAF_ATTR_VALID) = False
        Return False
      End Try
      mEditing = False
      mIsNew = False
      If Parent IsNot Nothing Then
        Dim params As ISAFParams = New SAFParams()
        ParamsValue(params, "ID", "1") = row.Values("ID")
        Parent.Execute("AfterUpdate", params, 0)
      End If
      Return True
    End Function

    Public Function Delete() As Boolean Implements ISAFObject.Delete
      If mReadOnly OrElse CurrentRow Is Nothing Then Return False
      If mIsNew Then Return CancelUpdate()
      mConnect.Run("DELETE FROM " & SAFType & " WHERE ID=@p0", CurrentRow.Values("ID"))
      mRows.RemoveAt(mPos)
      mEditing = False
      Return True
    End Function

    Public ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
      Get
        Return Not mAttributes.ContainsKey(ISAFObjectAttributeEnum.SAF_ATTR_VALID) OrElse CBool(mAttributes(ISAFObjectAttributeEnum.SAF_ATTR_VALID))
      End Get
    End Property

    Public Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
      Get
        If mAttributes.ContainsKey(index) Then Return mAttributes(index)
        If index = ISAFObjectAttributeEnum.SAF_ATTR_VALID Then Return True
        If index = ISAFObjectAttributeEnum.SAF_ATTR_ERROR_DESCRIPTION Then Return ""
        Return Nothing
      End Get
      Set(ByVal value As Object)
        mAttributes(index) = value
      End Set
    End Property

    Private Function MoveTo(ByVal position As Integer) As Boolean
      If mEditing Then CancelUpdate()
      mPos = Math.Max(-1, Math.Min(position, mRows.Count))
      Return CurrentRow IsNot Nothing
    End Function

    Public Function FirstRec() As Boolean Implements ISAFObject.FirstRec
      Return MoveTo(0)
    End Function

    Public Function LastRec() As Boolean Implements ISAFObject.LastRec
      Return MoveTo(mRows.Count - 1)
    End Function

    Public Function NextRec() As Boolean Implements ISAFObject.NextRec
      Return MoveTo(mPos + 1)
    End Function

    Public Function PrevRec() As Boolean Implements ISAFObject.PrevRec
      Return MoveTo(mPos - 1)
    End Function

    Public Function Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
      Return MoveTo(If(start Is Nothing, mPos, CInt(start)) + off)
    End Function

    Public ReadOnly Property BOF As Boolean Implements ISAFObject.BOF
      Get
        Return mRows.Count = 0 OrElse mPos < 0
      End Get
    End Property

    Public ReadOnly Property EOF As Boolean Implements ISAFObject.EOF
      Get
        Return mRows.Count = 0 OrElse mPos >= mRows.Count
      End Get
    End Property

    Public ReadOnly Property Count As Integer Implements ISAFObject.Count
      Get
        Return mRows.Count
      End Get
    End Property

    Public Property Bookmark As Object Implements ISAFObject.Bookmark
      Get
        Return mPos
      End Get
      Set(ByVal value As Object)
        MoveTo(CInt(value))
      End Set
    End Property

    ''' <summary>Moves to the first row from the current one on that meets a criterion such as CODE='B1'.</summary>
    Public Function Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFNEXT) As Boolean Implements ISAFObject.Find
      Dim ids As New HashSet(Of Long)(mConnect.Query("SELECT ID FROM (" & SourceSQL(False) & ") WHERE " & vFind).Select(Function(row) CLng(row("ID"))))
      For i As Integer = Math.Max(mPos, 0) To mRows.Count - 1
        If ids.Contains(CLng(mRows(i).Values("ID"))) Then Return MoveTo(i)
      Next
      Return MoveTo(mRows.Count)
    End Function

    ''' <summary>The values of the given fields (all columns when none), fields by rows, from start or the current row.</summary>
    Public Function GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
      Dim names As List(Of String)
      If TypeOf fields Is String Then
        names = New List(Of String) From {CStr(fields)}
      ElseIf fields IsNot Nothing Then
        names = CType(fields, IEnumerable).Cast(Of Object)().Select(Function(name) CStr(name)).ToList()
      ElseIf mRows.Count > 0 Then
        names = mRows(0).Values.Keys.ToList()
      Else
        names = New List(Of String)
      End If
      Dim first As Integer = Math.Max(If(start Is Nothing, mPos, CInt(start)), 0)
      Dim last As Integer = If(rows < 0, mRows.Count, Math.Min(mRows.Count, first + rows)) - 1
      Dim result(names.Count - 1, Math.Max(last - first, -1)) As Object
      For r As Integer = first To last
        For f As Integer = 0 To names.Count - 1
          Dim value As Object = Nothing
          mRows(r).Values.TryGetValue(names(f), value)
          result(f, r - first) = Typed(value, FieldDef(names(f)))
        Next
      Next
      Return result
    End Function

    Public Function ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
      mFields = newFields
      Return True
    End Function

    ''' <summary>"UpdateTableStruc" creates or extends the table and its indexes; any other name gives Nothing.</summary>
    Public Function Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
      If name <> "UpdateTableStruc" Then Return Nothing
      Dim columns As HashSet(Of String) = mConnect.Columns(SAFType)
      Dim definitions As New List(Of String)
      For Each field As ISAFField In mFields
        If field.FType <> SAFDataType.SAFOBJECT AndAlso Not columns.Contains(field.Name) AndAlso Not field.Name.Equals("ID", StringComparison.OrdinalIgnoreCase) Then
          definitions.Add(field.Name & ColumnType(field))
        End If
      Next
      If columns.Count = 0 Then
        definitions.Insert(0, "ID INTEGER PRIMARY KEY AUTOINCREMENT")
        mConnect.Run("CREATE TABLE " & SAFType & " (" & String.Join(", ", definitions) & ")")
      Else
        definitions.ForEach(Sub(definition) mConnect.Run("ALTER TABLE " & SAFType & " ADD COLUMN " & definition))
      End If
      Dim indexes As SAFParams = If(Parent Is Nothing, Nothing, TryCast(Parent.Attributes(ISAFObjectAttributeEnum.SAF_ATTR_CREATE_PARAMS), SAFParams))
      If indexes Is Nothing Then Return True
      For Each index As String In indexes.Names.Where(Function(key) key.StartsWith("U_") OrElse key.StartsWith("I_"))
        Dim unique As Boolean = CBool(If(ParamsValue(indexes, index, "Unique"), False))
        mConnect.Run("CREATE " & If(unique, "UNIQUE ", "") & "INDEX IF NOT EXISTS " & index & " ON " & SAFType & " (" & String.Join(", ", IndexFields(indexes, index)) & ")")
      Next
      Return True
    End Function

    ''' <summary>The SQLite type and default of a field's column; text compares as SQL Server's default collation does.</summary>
    Private Shared Function ColumnType(ByVal field As ISAFField) As String
      Select Case field.FType
        Case SAFDataType.SAF_TYPE_CHAR, SAFDataType.ftText : Return " TEXT COLLATE NOCASE DEFAULT ''"
        Case SAFDataType.SAF_TYPE_DATETIME : Return " TEXT"
        Case SAFDataType.SAFDTVariant : Return ""
        Case SAFDataType.SAFDTDouble, SAFDataType.KSAFCurrency : Return " REAL DEFAULT " & SqlLiteral(DefaultOf(field))
        Case Else : Return " INTEGER DEFAULT " & SqlLiteral(DefaultOf(field))
      End Select
    End Function
  End Class

End Namespace
