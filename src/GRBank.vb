' Models a bank record type for the SAF object framework. It wraps a generic inner ISAFObject
' (mData) taken from the connection and forwards almost every call to it. It adds the field
' layout, a required Code check, DXCode filling, timestamping and uniqueness checks on Update, a
' guard against deleting banks that still have accounts, and a record-aggregation action.
' SAFConnect must be assigned before any other member is used, because that assignment creates
' mData and builds its fields. Errors are kept in mErrorDescription and read back through
' Attributes. Option Compare Text makes string comparisons and Select Case matching here
' case-insensitive.
Option Compare Text
Option Explicit On
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions


''' <summary>
''' Exposes only ISAFObject to COM, with no generated class interface, under a ProgId so the
''' framework can create the object by name.
''' </summary>
<ComDefaultInterface(GetType(ISAFObject)), ClassInterface(ClassInterfaceType.None), ComVisible(True), ProgId("GRBank_NET.GRBank")>
Public Class GRBank
  Implements ISAFObject
  ''' <summary>
  ''' Connection to the framework, assigned through the SAFConnect property. It supplies
  ''' translation, audit settings, user options, logging and ad-hoc queries.
  ''' </summary>
  Private mSAFConnect As ISAFConnect
  ''' <summary>
  ''' Inner object that holds the records and does the real work. It is created on the first
  ''' SAFConnect assignment and stays Nothing until then.
  ''' </summary>
  Private mData As ISAFObject
  Private mParent As ISAFObject
  ''' <summary>
  ''' Last validation or uniqueness error, returned by Attributes(SAF_ATTR_ERROR_DESCRIPTION). It
  ''' keeps its text until a later failure overwrites it.
  ''' </summary>
  Private mErrorDescription As String = ""
  '------------------------------------------------------
  '
  '------------------------------------------------------
  Private Sub OnDelete()
    ' Counts GRBankAccount rows whose IDGRBANK equals the current ID, with the ID concatenated
    ' straight into the SQL. A count of 3 raises an error and 0 returns quietly, so Delete only
    ' reaches mData.Delete when no accounts point at this bank.
    Dim myRecordset As ISAFObject
    myRecordset = mSAFConnect.Parent.InitObject("SELECT COUNT(*) AS C FROM GRBankAccount WHERE IDGRBank=" & mData.Field("ID"), "", "", "", SAFRecordSetType.SAF_RS_FORWARDONLY)
    If myRecordset.Field("C") > 0 Then
      myRecordset = Nothing
      ' Clears any earlier error state so only the Source and Description set next go out with the
      ' raised error.
      Err.Clear()
      Err.Source = "SAFServer"
      ' The message starts with a line break, then the translated object name, " - ", the
      ' translated linked-document text and a period.
      Err.Description = vbCrLf & mSAFConnect.Parent.Translate("GRBankAccount", SAFLanguageEnum.SAFDefaultLanguage, SAFLanguageEnum.SAFServerLanguage) & " - " & mSAFConnect.Parent.Translate("Err_ExistsLinkedDoc", SAFLanguageEnum.SAFDefaultLanguage, SAFLanguageEnum.SAFServerLanguage) & "."
      ' Raising ends the sub at once, so the release on the following line is skipped on this path
      ' and the error propagates out of Delete.
      Err.Raise(&H80040264)
    End If
    myRecordset = Nothing
  End Sub
  '------------------------------------------------------
  'Ενημέρωση του Αντικειμένου
  '------------------------------------------------------
  Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
    Get
      ' The inner object's own checks run first. Its error text is copied locally so Attributes
      ' reports it even though that property answers from mErrorDescription.
      If Not mData.IsValid Then
        mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.SAF_ATTR_ERROR_DESCRIPTION)
        ISAFObject_IsValid = False
        Exit Property
      End If
      ' With no current record there is nothing to check, so the object counts as valid.
      If mData.EOF Then
        ISAFObject_IsValid = True
        Exit Property
      End If
      'Υποχρεωτικά πεδία
      If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
        ' The two translations are joined with no separator between them. The property then
        ' reports invalid, leaving the message for Attributes.
        mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.SAFDefaultLanguage, SAFLanguageEnum.SAFServerLanguage) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAFDefaultLanguage, SAFLanguageEnum.SAFServerLanguage)
        ISAFObject_IsValid = False
        Exit Property
      End If
      ISAFObject_IsValid = True
    End Get
  End Property
  '------------------------------------------------------
  '
  '------------------------------------------------------
  Function AggregateRecords(ByRef Params As ISAFParams) As Object
    Dim myID As Integer
    Dim myRecordset As ISAFObject
    Dim allAggregated As Boolean = True
    Dim tmpParams As ISAFParams
    ' Preset to Nothing so that the early exit after a failed aggregation returns Nothing rather
    ' than False.
    AggregateRecords = Nothing
    For Each tmpParams In ParamsObject(Params, "ID")
      myID = ParamsValue(tmpParams, "")
      ' An ID that converts to 0 counts as False, so zero entries are skipped and do not count as
      ' failures.
      If myID Then
        If Not AggrRec(mData, myID, Params) Then
          allAggregated = False
        End If
      End If
    Next
    ' Reached after every ID has been tried. A single failure anywhere suppresses both the log and
    ' the True result.
    If Not allAggregated Then Exit Function
    ' The log is written only when the audit level for REGISTER on this type is AllOperations.
    If mSAFConnect.GetAudit(0, "REGISTER", ISAFObject_SAFType, 0, SAFSysAuditLevel.AllOperations) = SAFSysAuditLevel.AllOperations Then
      ' SAFType doubles as the table name. The TargetID parameter selects the row whose Code goes
      ' into the log entry.
      myRecordset = mSAFConnect.Parent.InitObject("SELECT Code FROM " & ISAFObject_SAFType & " WHERE ID=" & CInt(ParamsValue(Params, "TargetID")), "", "", "", SAFRecordSetType.SAF_RS_STATIC)
      If Not myRecordset.EOF Then
        ' If the target row does not exist, nothing is logged, but the function still returns
        ' True.
        mSAFConnect.WriteLog(LogActionEnum.A_UpdateObject, ISAFObject_SAFType, ParamsValue(Params, "TargetID"), ISAFObject_SAFType & " Aggregated/Updated", myRecordset.Field("Code"), 0)
      End If
      myRecordset = Nothing
    End If
    AggregateRecords = True
  End Function
    '------------------------------------------------------
  '
  '------------------------------------------------------
  Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
    ' With no params supplied, a fresh set is created. A nonzero pID is stored as ID entry "1", so
    ' AggregateRecords sees it as its only ID. Because params is ByRef, the caller gets the
    ' created object back. For example, Execute("AggregateRecords", Nothing, 42) aggregates record
    ' 42.
    If params Is Nothing Then
      params = mSAFConnect.Parent.newISAFParams()
      If pID <> 0 Then ParamsValue(params, "ID", "1") = pID
    End If
    ' Only AggregateRecords is handled here; every other action name passes to the inner object
    ' with the same params.
    Select Case name
      Case "AggregateRecords" : Return AggregateRecords(params)
    End Select
    Return mData.Execute(name, params, 0)
  End Function
  '------------------------------------------------------
  '
  '------------------------------------------------------
  Private Sub InitFields()
    ' Rebuilds the inner object's field list from scratch and then sets its base query. It runs
    ' once, right after mData is created in the SAFConnect setter.
    Dim tmpField As ISAFField, tmpFields As ISAFFields

    tmpFields = mData.Fields
    tmpFields.Clear()

    ' Each field follows the same pattern: newField creates it, the With block configures it, and
    ' Add appends it to the list.
    tmpField = tmpFields.newField
    With tmpField
      ' Serial primary key marked not-null and no-update. It is the value referenced by
      ' GRBankAccount and by the GRBANKACCOUNT link below.
      .Name = "ID"
      .FType = SAFDataType.SAF_TYPE_SERIAL
      .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_NOT_NULL) = True
      .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_NO_UPDATE) = True
      .IndexType = IndexTypeEnum.SAF_INDEX_PRIMARY
    End With
    tmpFields.Add(tmpField)

    tmpField = tmpFields.newField
    With tmpField
      ' Not updatable through the field, yet Update rewrites it with let_Field to clear a flag
      ' bit.
      .Name = "SYS_FLAGS"
      .FType = SAFDataType.SAF_TYPE_INT
      .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_NO_UPDATE) = True
    End With
    tmpFields.Add(tmpField)

    tmpField = tmpFields.newField
    With tmpField
      .Name = "RECORD_STATE"
      .FType = SAFDataType.SAF_TYPE_CHAR
      .Size = 1
      .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_TRANSLATE) = True
    End With
    tmpFields.Add(tmpField)

    tmpField = tmpFields.newField
    With tmpField
      ' Stamped with Now() on every Update.
      .Name = "TS"
      .FType = SAFDataType.SAF_TYPE_DATETIME
      .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_NO_UPDATE) = True
    End With
    tmpFields.Add(tmpField)

    tmpField = tmpFields.newField
    With tmpField
      .Name = "SAFINDEX"
      .FType = SAFDataType.SAF_TYPE_CHAR
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_SEARCHABLE) = True
      .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_NO_UPDATE) = True
    End With
    tmpFields.Add(tmpField)

    tmpField = tmpFields.newField
    With tmpField
      .Name = "NAME"
      .FType = SAFDataType.SAF_TYPE_CHAR
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_SEARCHABLE) = True
      .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_TRANSLATE) = True
    End With
    tmpFields.Add(tmpField)

    tmpField = tmpFields.newField
    With tmpField
      .Name = "LOCATIONADDR"
      .FType = SAFDataType.SAF_TYPE_CHAR
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_SEARCHABLE) = True
      .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_TRANSLATE) = True
    End With
    tmpFields.Add(tmpField)

    tmpField = tmpFields.newField
    With tmpField
      ' Secondary index. The create parameters in Attributes also declare it unique, and Update
      ' fills it when empty.
      .Name = "DXCODE"
      .FType = SAFDataType.SAF_TYPE_CHAR
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_SEARCHABLE) = True
      .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_TRANSLATE) = True
      .IndexType = IndexTypeEnum.SAF_INDEX_SECONDARY
    End With
    tmpFields.Add(tmpField)

    tmpField = tmpFields.newField
    With tmpField
      .Name = "CORRESPACCOUNT"
      .FType = SAFDataType.SAF_TYPE_CHAR
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_SEARCHABLE) = True
      .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_TRANSLATE) = True
    End With
    tmpFields.Add(tmpField)

    tmpField = tmpFields.newField
    With tmpField
      ' Secondary index, declared unique in the create parameters. IsValid requires it to be
      ' non-empty.
      .Name = "CODE"
      .FType = SAFDataType.SAF_TYPE_CHAR
      .Size = 127
      .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_SEARCHABLE) = True
      .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_TRANSLATE) = True
      .IndexType = IndexTypeEnum.SAF_INDEX_SECONDARY
    End With
    tmpFields.Add(tmpField)

    tmpField = tmpFields.newField
    With tmpField
      ' Private, non-updatable key that the GRDEPARTMENT link below matches against.
      .Name = "IDGRDEPARTMENT"
      .FType = SAFDataType.SAF_TYPE_SERIAL
      .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_NO_UPDATE) = True
      .Attributes(ISAFFieldAttributeEnum.SAF_ATTR_PRIVATE) = True
    End With
    tmpFields.Add(tmpField)

    tmpField = tmpFields.newField
    With tmpField
      ' Child-object field whose LinkProperty pairs the linked object's IDGRBANK with this
      ' record's ID. That is the same column OnDelete counts before allowing a delete.
      .Name = "GRBANKACCOUNT"
      .FType = SAFDataType.SAF_TYPE_OBJECT
      .LinkObject = "GRBANKACCOUNT"
      .LinkAttributes = LinkAttributeEnum.SAF_LINK_ATTR_MASTER Or LinkAttributeEnum.SAF_LINK_ATTR_MASTERSAVE
      .LinkQuery = "IDGRBANK=<?>"
      With .LinkProperty
        .Name = "IDGRBANK"
        .Value = "ID"
      End With
    End With
    tmpFields.Add(tmpField)

    tmpField = tmpFields.newField
    With tmpField
      ' Link in the opposite direction: the linked object's ID is matched to this record's
      ' IDGRDEPARTMENT.
      .Name = "GRDEPARTMENT"
      .FType = SAFDataType.SAF_TYPE_OBJECT
      .LinkObject = "GRDEPARTMENT"
      .LinkAttributes = LinkAttributeEnum.SAF_LINK_ATTR_UPDATERELATION
      .LinkQuery = "ID=<?>"
      With .LinkProperty
        .Name = "ID"
        .Value = "IDGRDEPARTMENT"
      End With
    End With
    tmpFields.Add(tmpField)

    ' Base query with no ORDER BY. Setting the Query property later replaces it.
    mData.Query = "SELECT * FROM GRBANK"
  End Sub
  '------------------------------------------------------
  'Όνομα Αντικειμένου
  '------------------------------------------------------
  Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
    Get
      'Το όνομα πρέπει να είναι αυτό που δηλώνεται στον Πίνακα ClassNames!!!!
      ISAFObject_SAFType = "GRBank"
    End Get
  End Property
  '------------------------------------------------------
  'Αρχικό Query του Αντικειμένου συμπεριλαμβανομένου και
  'του ORDER BY
  '------------------------------------------------------
  Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
    ' Forwarded unchanged; the query and fields must already be in place from InitFields.
    ISAFObject_Init = mData.Init
  End Function
  '-----------------------------------------------------
  'Εισαγωγή Εγγραφής ΣΤΗ ΜΝΗΜΗ και ΠΡΟΕΠΙΛΟΓΗ
  '-----------------------------------------------------
  Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
    ISAFObject_AddNew = mData.AddNew()
  End Function
  '------------------------------------------------------
  'Ενημέρωση Εγγραφής
  '------------------------------------------------------
  Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update

    ' The steps run in order on purpose: DXCode and the system columns are set before the
    ' uniqueness check, so the generated DXCode is checked too.
    Dim myErrors As String

    'DXCode
    If CStr(mData.Field("DXCode")) = "" Then
      ' An empty DXCode is generated by GetDXCode from the current record before anything is
      ' saved.
      mData.Field("DXCode") = GetDXCode(mData, "")
    Else
      ' A non-empty DXCode is overwritten with Code only when the UpdateRegisterXML user option is
      ' on; the option defaults to False.
      If CBool(mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False)) Then
        mData.Field("DXCode") = mData.Field("Code")
      End If
    End If

    mData.Field("TS") = Now()
    ' Computes x And (x Xor F), where F is SAFSysDirtyRegister. If F's bit is set in x, the Xor
    ' removes it and the And keeps the rest. If it is not set, the Xor adds it and the And drops
    ' it again, so x is unchanged. Either way only that one bit ends up cleared.
    mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor SAFSysFlagEnum.SAFSysDirtyRegister))

    'Έλεγχος αν υπάρχουν πεδία που είναι UNIQUE και τα δεδομένα τους υπάρχουν ήδη στο αντικείμενο
    myErrors = CheckUniqueFields(mData)
    ' On a duplicate, CancelUpdate is called on the pending edit and the inner object is marked
    ' invalid with the message. The message is also stored locally, and False is returned without
    ' saving.
    If myErrors <> "" Then
      ISAFObject_CancelUpdate()
      mData.Attributes(ISAFObjectAttributeEnum.SAF_ATTR_VALID) = False
      mData.Attributes(ISAFObjectAttributeEnum.SAF_ATTR_ERROR_DESCRIPTION) = myErrors
      mErrorDescription = myErrors
      Return False
    End If

    ' Reached only when CheckUniqueFields returned no errors.
    ISAFObject_Update = mData.Update()
  End Function
  '------------------------------------------------------
  'Αναίρεση Αλλαγής Εγγραφής
  '------------------------------------------------------
  Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
    ISAFObject_CancelUpdate = mData.CancelUpdate
  End Function
  '------------------------------------------------------
  'Διαγραφή Εγγραφής
  '------------------------------------------------------
  Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
    ' Must come first: when accounts still reference this bank, OnDelete raises and mData.Delete
    ' never runs.
    OnDelete()
    ISAFObject_Delete = mData.Delete()
  End Function
  '------------------------------------------------------
  'Μετακίνηση των εγγραφών του αντικειμένου
  '------------------------------------------------------
  Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
    ' Forwarded unchanged; an omitted start reaches the inner object as Nothing.
    ISAFObject_Move = mData.Move(off, start)
  End Function
  '------------------------------------------------------
  'Μετακίνηση στην πρώτη εγγραφή
  '------------------------------------------------------
  Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
    ISAFObject_FirstRec = mData.FirstRec()
  End Function
  '------------------------------------------------------
  'Μετακίνηση στην Τελευταία Εγγραφή
  '------------------------------------------------------
  Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
    ISAFObject_LastRec = mData.LastRec()
  End Function
  '------------------------------------------------------
  'Μετακίνηση στην προηγούμενη Εγγραφή
  '------------------------------------------------------
  Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
    ISAFObject_PrevRec = mData.PrevRec()
  End Function
  '------------------------------------------------------
  'Μετακίνηση στην Επόμενη Εγγραφή
  '------------------------------------------------------
  Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
    ISAFObject_NextRec = mData.NextRec()
  End Function
  '------------------------------------------------------
  'Επιστρέφει των αριθμό των εγγραφών του Αντικειμένου
  '------------------------------------------------------
  Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
    Get
      ISAFObject_Count = mData.Count()
    End Get
  End Property
  '------------------------------------------------------
  'Requery του Αντικειμένου
  '------------------------------------------------------
  Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
    ' All three flags are passed through with their defaults, so any member or deep requery
    ' behavior comes from the inner object.
    ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
  End Function
  '------------------------------------------------------
  'Αναζήτηση συγκεκριμένης εγγραφής
  '------------------------------------------------------
  Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAF_DIR_NEXT) As Boolean Implements ISAFObject.Find
    ISAFObject_Find = mData.Find(vFind, direction)
  End Function
  '------------------------------------------------------
  'Αλλαγή της Δομής του Αντικειμένου, για να μπορούν στο
  'Fields να εμφανίζονται διαφορετικά πεδία
  '------------------------------------------------------
  Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
    ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
  End Function
  '------------------------------------------------------
  'Επιστρέφει το Link Property
  '------------------------------------------------------
  Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
    Get
      ISAFObject_LinkProperty = mData.LinkProperty()
    End Get
  End Property
  '------------------------------------------------------
  'Επιστρέφει τα Rows που ικανοποιούν τα κριτήρια
  '------------------------------------------------------
  Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
    ' The default of -1 rows and the other options are passed through as given.
    ISAFObject_GetRows = mData.GetRows(rows, start, fields, includeBookmarks)
  End Function
  '------------------------------------------------------
  'Επιστρέφει στο Αντικείμενο στο οποίο αναφέρεται το Property
  '------------------------------------------------------
  Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
    Get
      ISAFObject_Fields = mData.Fields()
    End Get
  End Property
  '------------------------------------------------------
  'Επιστρέφει τιμή στο αντίστοιχο Πεδίο
  '------------------------------------------------------
  Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
    Get
      ISAFObject_Field = mData.Field(pIndex)
    End Get
    Set(ByVal Value As Object)
      ' Objects other than strings are assigned by reference through Field. Strings and scalar
      ' values go through let_Field, or through the dotted path below.
      If IsReference(Value) AndAlso Not TypeOf Value Is String Then
        mData.Field(pIndex) = Value
      Else
        ' A dotted name is split at its first dot into a field of this object, which must hold an
        ' ISAFObject, and a field inside that object. For "GRDEPARTMENT.NAME", dotPos is 13, so
        ' Left gives "GRDEPARTMENT" and Mid from 14 gives "NAME". Anything after the first dot is
        ' passed on whole.
        If InStr(1, pIndex, ".") > 0 Then
          ' Three attribute flags, combined with Or, are set to True on the inner object before
          ' the nested assignment. Nothing here resets them afterwards.
          mData.let_Attributes(ISAFObjectAttributeEnum.SAF_ATTR_HIDDEN_DATA Or ISAFObjectAttributeEnum.SAF_ATTR_CONVERT_VALUE Or ISAFObjectAttributeEnum.SAF_ATTR_CHECK_VALUE, True)
          Dim dotPos As Integer
          dotPos = InStr(1, pIndex, ".")
          Dim obj As ISAFObject
          obj = mData.Field(Left(pIndex, dotPos - 1))
          obj.Field(Mid(pIndex, dotPos + 1)) = Value
        Else
          mData.let_Field(pIndex, Value)
        End If
      End If
    End Set
  End Property
  '------------------------------------------------------
  'Ορίζει το Order
  '------------------------------------------------------
  Private Property ISAFObject_Order() As String Implements ISAFObject.Order
    Get
      ISAFObject_Order = mData.Order()
    End Get
    Set(ByVal Value As String)
      mData.Order = Value
    End Set
  End Property
  '------------------------------------------------------
  'Ορίζει το Filter
  '------------------------------------------------------
  Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
    Get
      ISAFObject_Filter = mData.Filter()
    End Get
    Set(ByVal Value As String)
      mData.Filter = Value
    End Set
  End Property
  '------------------------------------------------------
  'Ορίζει το Query
  '------------------------------------------------------
  Private Property ISAFObject_Query() As String Implements ISAFObject.Query
    Get
      ISAFObject_Query = mData.Query()
    End Get
    Set(ByVal Value As String)
      ' Replaces the base query set by InitFields.
      mData.Query = Value
    End Set
  End Property
  '------------------------------------------------------
  'Επιστρέφει την κατάσταση του Αντικειμένου σε σχέση με την αρχή του RecordSet
  '------------------------------------------------------
  Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
    Get
      ISAFObject_BOF = mData.BOF()
    End Get
  End Property
  '------------------------------------------------------
  'Επιστρέφει την κατάσταση του Αντικειμένου σε σχέση με το τέλος του RecordSet
  '------------------------------------------------------
  Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
    Get
      ISAFObject_EOF = mData.EOF()
    End Get
  End Property
  '------------------------------------------------------
  'Προσδιορισμός του Bookmark
  '------------------------------------------------------
  Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
    Get
      ISAFObject_Bookmark = mData.Bookmark
    End Get
    Set(ByVal Value As Object)
      mData.Bookmark = Value
    End Set
  End Property
  '------------------------------------------------------
  'Ορισμός Attributes του object
  '------------------------------------------------------
  Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
    Get
      Dim params As ISAFParams
      ' A few attributes are answered here; every other index is passed to the inner object.
      Select Case index
        Case ISAFObjectAttributeEnum.SAF_ATTR_CREATE_PARAMS
          ' Index definitions: the clustered and primary index are both on ID, and there are two
          ' single-field unique indexes, on DXCODE and on CODE.
          params = mSAFConnect.Parent.newISAFParams()
          'Ορισμός του Clustered Index
          ParamsValue(params, "Clustered") = "ID"
          'Ορισμός του Primary Index
          ParamsValue(params, "Primary") = "ID"
          ParamsValue(params, "U_GRBank_DXCODE", "Unique") = True
          ParamsValue(params, "U_GRBank_DXCODE", "Field_1") = "DXCODE"

          ParamsValue(params, "U_GRBank_CODE", "Unique") = True
          ParamsValue(params, "U_GRBank_CODE", "Field_1") = "CODE"
          Return params
        Case ISAFObjectAttributeEnum.SAF_ATTR_LINKINFO
          ' Upper bounds 4 and 2 give five rows of three entries each: the linked type, its column
          ' that references this bank, and a Boolean. WRPerson appears three times, once for each
          ' of its three bank columns.
          Dim links(4, 2) As Object
          links(0, 0) = "GRBankAccount"
          links(0, 1) = "IDGRBANK"
          links(0, 2) = False
          links(1, 0) = "WRPerson"
          links(1, 1) = "IDGRBANK"
          links(1, 2) = True
          links(2, 0) = "WRPerson"
          links(2, 1) = "IDGRBANK2"
          links(2, 2) = True
          links(3, 0) = "WRPerson"
          links(3, 1) = "IDGRBANK3"
          links(3, 2) = True
          links(4, 0) = "WPReportRow"
          links(4, 1) = "IDGRBANK"
          links(4, 2) = False
          Return links
        Case ISAFObjectAttributeEnum.SAF_ATTR_ERROR_DESCRIPTION
          ' Returns the local message rather than the inner object's, so errors from IsValid and
          ' Update are the ones reported.
          Return mErrorDescription
        Case ISAFObjectAttributeEnum.SAF_ATTR_CACHE
          ' Cache, EOF and version are fixed answers that override whatever the inner object would
          ' report.
          Return False
        Case ISAFObjectAttributeEnum.SAF_ATTR_EOF
          Return True
        Case ISAFObjectAttributeEnum.SAF_ATTR_VERSION
          Return 2
        Case Else
          Return mData.Attributes(index)
      End Select
    End Get
    Set(ByVal Value As Object)
      ' Same split as the Field setter: objects by reference, strings and scalars through
      ' let_Attributes.
      If IsReference(Value) AndAlso Not TypeOf Value Is String Then
        mData.Attributes(index) = Value
      Else
        mData.let_Attributes(index, Value)
      End If
    End Set
  End Property
  '------------------------------------------------------
  'Ορισμός Tag του Αντικειμένου για χρήση από τον Programmer
  '------------------------------------------------------
  Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
    Get
      ' Tag is stored on the inner object, so it is lost if mData is never created.
      ISAFObject_Tag = mData.Tag
    End Get
    Set(ByVal Value As Object)
      mData.Tag = Value
    End Set
  End Property
  '------------------------------------------------------
  'Ορισμός του Property στο οποίο αναφέρεται το Αντικείμενο
  '------------------------------------------------------
  Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
    Get
      ISAFObject_SAFConnect = mSAFConnect
    End Get
    Set(ByVal Value As ISAFConnect)
      ' The first assignment creates the inner object, points its Parent back at this wrapper,
      ' hands it the connection and builds the fields. Later assignments only replace mSAFConnect;
      ' mData keeps the connection it was first given.
      mSAFConnect = Value
      If mData Is Nothing Then
        mData = mSAFConnect.GetISAFObjectImpl()
        ' Lets the inner object refer back to this wrapper, so its calls reach GRBank rather than
        ' the generic implementation.
        mData.Parent = Me
        mData.SAFConnect = mSAFConnect
        InitFields()
      End If
    End Set
  End Property
  '------------------------------------------------------
  'Ορισμός του Αντικειμένου που είναι το Parent του object
  '------------------------------------------------------
  Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
    Get
      ' Returns the value stored by the setter. Nothing else in the class reads it.
      ISAFObject_Parent = mParent
    End Get
    Set(ByVal Value As ISAFObject)
      ' Only stored here; it is not passed to the inner object, whose Parent stays set to this
      ' wrapper.
      mParent = Value
    End Set
  End Property
End Class
