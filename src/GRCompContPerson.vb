' Implements a COM-visible contact-person record object that wraps an inner ISAFObject and
' forwards most interface members to it. Assigning SAFConnect creates the inner object once,
' points its Parent back at this wrapper, and defines the field schema and base query through
' InitFields. Until that assignment mData is Nothing, so nearly every other member depends on it
' running first. IsValid, Update, Execute and Attributes add contact-person rules, custom actions
' and fixed attribute values before deferring to the inner object. Option Compare Text makes the
' "" checks, the Select Case name matching and the Action test case-insensitive.
Option Compare Text

Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFTypeLibNET

<ComDefaultInterface(GetType(Mellaria.SAF.SAFTypeLibNET.ISAFObject)), _
 ComVisible(True), _
 ProgId("GRCompContPerson_NET.GRCompContPerson"), _
 ClassInterface(ClassInterfaceType.None)> Public Class GRCompContPerson
    Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject

    Private mSAFConnect As ISAFConnect
    Private mData As ISAFObject
    Private mParent As ISAFObject
    ''' <summary>
    ''' Holds the message built by the last failing IsValid check. Attributes(Validation) returns
    ''' it, so callers read it after IsValid returns False.
    ''' </summary>
    Private mErrorDescription As String

    ''' <summary>
    ''' Only clears the message here; the inner object is not created until SAFConnect is assigned.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        mErrorDescription = ""
    End Sub

#Region "ISAFObject Implementation"

#Region "ISAFObject Methods"
    ''' <summary>
    ''' The inner object's own validation runs first, and its message is copied so callers see one
    ''' source. At EOF there is no current record, so the required-field checks are skipped and the
    ''' result is True.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.IsValid
        Get
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.Validation)
                Return False
            End If
            If mData.EOF Then Return True
            ' OrElse short-circuits, so a DBNull value is never compared with the empty string.
            ' The message joins the translated field name with the translated error text.
            If IsDBNull(mData.Field("Code")) OrElse mData.Field("Code") = "" Then
                mErrorDescription = mSAFConnect.Parent.Translate("Code", , ) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", , )
                Return False
            End If

            ' SurName is checked only after Code passes, so at most one missing-field message is
            ' reported per call.
            If IsDBNull(mData.Field("SurName")) OrElse mData.Field("SurName") = "" Then
                mErrorDescription = mSAFConnect.Parent.Translate("SurName", , ) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", , )
                Return False
            End If

            Return True
        End Get
    End Property

    ''' <summary>
    ''' Prepares the current record before delegating the write. A DXCode is assigned if absent, the
    ''' timestamp is refreshed and the dirty-register flag is cleared.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject.Update
        ' Only an empty DXCode is replaced, so existing codes stay stable across updates. A new
        ' GUID string is passed to GetDXCode on each call.
        If mData.Field("DXCode") = "" Then mData.Field("DXCode") = SAF.ServFunctions.SAFServFunctions.GetDXCode(mData, Guid.NewGuid.ToString)
        mData.Field("TS") = Now
        ' x And (x Xor f) clears flag f whatever its prior state. Taking f as 4 for illustration:
        ' flags 5 give 5 Xor 4 = 1, then 5 And 1 = 1. Flags 1 give 1 Xor 4 = 5, then 1 And 5 = 1,
        ' so the value is unchanged.
        mData.let_Field("SYS_FLAGS", Int(mData.Field("SYS_FLAGS")) And (Int(mData.Field("SYS_FLAGS")) Xor SAFSysFlagEnum.SAFSysDirtyRegister))
        ' The result is the inner Update's. The DXCode, TS and SYS_FLAGS changes above are already
        ' on the record even if this write returns False.
        Return mData.Update
    End Function
#End Region

#Region "Custom Methods"

    ''' <summary>
    ''' Runs AggrRec for every "ID" entry in Params, and a failed entry does not stop the loop. The
    ''' result is True only when every non-zero ID succeeded; otherwise it is Nothing rather than
    ''' False.
    ''' </summary>
    Public Function AggregateRecords(ByRef Params As SAFParamsTypeLib.ISAFParams)
        ' Untyped, and stays Nothing unless all aggregations succeed.
        Dim xRet
        Dim xIDGRcompCont As Integer
        Dim xSingleRec As ISAFObject
        xRet = Nothing

        Dim xRes As Boolean
        xRes = True
        For Each tmpParams In SAF.ServFunctions.SAFServFunctions.ParamsObject(Params, "ID")
            xIDGRcompCont = (SAF.ServFunctions.SAFServFunctions.ParamsValue(tmpParams))
            ' Entries whose value converts to 0 are skipped and neither pass nor fail the run.
            If xIDGRcompCont <> 0 Then
                If Not SAF.ServFunctions.SAFServFunctions.AggrRec(mData, xIDGRcompCont, Params) Then
                    xRes = False
                End If
            End If
        Next

        If xRes Then
            ' The merge is logged only when GetAudit returns LOGALLMSGS for this type.
            If mSAFConnect.GetAudit(0, "REGISTER", Me.SAFType, 0, LogTypeEnum.LOGALLMSGS) = LogTypeEnum.LOGALLMSGS Then
                Dim xTargetID As Integer
                ' If TargetID is missing or not numeric, TryParse leaves xTargetID at 0, and the
                ' lookup below then searches for ID 0.
                Integer.TryParse(Convert.ToString(SAF.ServFunctions.SAFServFunctions.ParamsValue(Params, "TargetID")), xTargetID)
                ' The lookup uses SAFType as the table name and the parsed integer as the key, and
                ' reads only Code for the log text.
                xSingleRec = mSAFConnect.Parent.InitObject("SELECT Code FROM " & Me.SAFType & " WHERE ID=" & xTargetID)
                ' The log entry is written only when the target row exists. It records the raw
                ' TargetID parameter value and that row's Code.
                If Not xSingleRec.EOF Then
                    mSAFConnect.WriteLog(LogActionEnum.logUpdate, Me.SAFType, SAF.ServFunctions.SAFServFunctions.ParamsValue(Params, "TargetID"), Me.SAFType & " Aggregated/Updated", CStr(xSingleRec.Field("Code")))
                End If
                xSingleRec = Nothing
            End If
            ' Reached whenever every aggregation succeeded, whether or not auditing wrote a log
            ' entry.
            xRet = True
        End If

        Return xRet
    End Function

    ''' <summary>
    ''' Runs a one-off DXCode backfill for databases whose stored LastStrucChange is non-zero and
    ''' below 20191220. It then always hands the call to the inner object's UpdateTableStruc, and
    ''' returns Nothing in every case.
    ''' </summary>
    Public Function UpdateTableStruc(ByRef Params As SAFParamsTypeLib.ISAFParams)
        Dim xLastStrucChange As Integer

        xLastStrucChange = mSAFConnect.GetOption(0, "Database", "LastStrucChange")
        ' A LastStrucChange of 0 skips the backfill entirely, as does any value at or above
        ' 20191220.
        If xLastStrucChange <> 0 And xLastStrucChange < 20191220 Then
            ' The backfill runs only when the Action parameter is "Update_View".
            If SAF.ServFunctions.SAFServFunctions.ParamsValue(Params, "Action") = "Update_View" Then
                ' Builds DXCode as the company's DXCode followed by SurName and FirstName. It
                ' touches only rows whose DXCode is empty or NULL, so rows that already have codes
                ' keep them.
                mSAFConnect.ExecuteSQL("UPDATE P  SET DXCode=C.DXCode+P.SurName+P.FirstName " & _
                                           "from GRCompContPerson P, GRCompany C  " & _
                                           "WHERE C.ID=P.IDGRCompany AND (P.DXCode=N'' OR P.DXCode IS NULL)", SQLExecuteEnum.SQLExecute)
            End If
        End If

        ' Runs after any backfill, so the inner structural update sees the filled DXCode values.
        mData.Execute("UpdateTableStruc", Params)

        Return Nothing
    End Function

    ''' <summary>
    ''' Dispatches named actions. When no params are passed, a fresh params object is created, and
    ''' because params is ByRef the caller receives that object.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            ' pID is stored under "ID" with sub-key "1", the same "ID" group AggregateRecords
            ' iterates. For example, Execute("AggregateRecords", , 42) aggregates record 42.
            If pID <> 0 Then SAF.ServFunctions.SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If

        ' Only AggregateRecords and UpdateTableStruc are handled here; every other name goes to
        ' the inner object with the same params.
        Select Case name
            Case "AggregateRecords" : Return AggregateRecords(params)
            Case "UpdateTableStruc" : Return UpdateTableStruc(params)
            Case Else
                Return mData.Execute(name, params)
        End Select
    End Function

#End Region

    ''' <summary>
    ''' Rebuilds the inner object's field list from scratch, clearing it first so a repeat call does
    ''' not duplicate fields. It ends by setting the base query. The SAFConnect setter calls it
    ''' once, right after creating the inner object.
    ''' </summary>
    Private Sub InitFields()
        Dim lField As ISAFField
        Dim lFields As ISAFFields

        lFields = mData.Fields
        lFields.Clear()

        ' ID is the clustered primary key and is marked NoUpdate. The IndexDefinition attribute
        ' describes the same key.
        lField = lFields.newField
        With lField
            .Name = "ID"
            .FType = SAFDataType.long
            .Attributes(ISAFFieldAttributeEnum.PrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.NoUpdate) = True
            .IndexType = IndexTypeEnum.Clustered
        End With
        lFields.Add(lField)

        ' SYS_FLAGS is marked NoUpdate, yet Update still rewrites it through let_Field to clear
        ' the dirty-register bit.
        lField = lFields.newField
        With lField
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.integer
            .Attributes(ISAFFieldAttributeEnum.NoUpdate) = True
        End With
        lFields.Add(lField)

        ' RECORD_STATE holds a single character.
        lField = lFields.newField
        With lField
            .Name = "RECORD_STATE"
            .FType = SAFDataType.string
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.Translation) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "CARDNO"
            .FType = SAFDataType.string
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.GlobalSearch) = True
            .Attributes(ISAFFieldAttributeEnum.Translation) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "CELLULAR"
            .FType = SAFDataType.string
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.GlobalSearch) = True
            .Attributes(ISAFFieldAttributeEnum.Translation) = True
        End With
        lFields.Add(lField)

        ' CODE is required by IsValid and gets a plain index, mirrored by I_GRCompContPerson_CODE
        ' in IndexDefinition.
        lField = lFields.newField
        With lField
            .Name = "CODE"
            .FType = SAFDataType.string
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.GlobalSearch) = True
            .Attributes(ISAFFieldAttributeEnum.Translation) = True
            .IndexType = IndexTypeEnum.Indexed
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "DESCRIPTION"
            .FType = SAFDataType.string
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.GlobalSearch) = True
            .Attributes(ISAFFieldAttributeEnum.Translation) = True
        End With
        lFields.Add(lField)

        ' DXCODE carries a unique index. Update fills it when empty, and UpdateTableStruc can
        ' backfill it for older rows.
        lField = lFields.newField
        With lField
            .Name = "DXCODE"
            .FType = SAFDataType.string
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.GlobalSearch) = True
            .Attributes(ISAFFieldAttributeEnum.Translation) = True
            .IndexType = IndexTypeEnum.Unique
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "E_MAIL"
            .FType = SAFDataType.string
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.GlobalSearch) = True
            .Attributes(ISAFFieldAttributeEnum.Translation) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "FAX"
            .FType = SAFDataType.string
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.GlobalSearch) = True
            .Attributes(ISAFFieldAttributeEnum.Translation) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "FILELINK"
            .FType = SAFDataType.string
            .Size = 255
            .Attributes(ISAFFieldAttributeEnum.Translation) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "FIRSTNAME"
            .FType = SAFDataType.string
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.GlobalSearch) = True
            .Attributes(ISAFFieldAttributeEnum.Translation) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "IDENTITYCODE"
            .FType = SAFDataType.string
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.GlobalSearch) = True
            .Attributes(ISAFFieldAttributeEnum.Translation) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "ISDEFAULT"
            .FType = SAFDataType.boolean
            .Attributes(ISAFFieldAttributeEnum.Translation) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "PHONE"
            .FType = SAFDataType.string
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.GlobalSearch) = True
            .Attributes(ISAFFieldAttributeEnum.Translation) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "POSITION"
            .FType = SAFDataType.string
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.GlobalSearch) = True
            .Attributes(ISAFFieldAttributeEnum.Translation) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "SENDADDITIONALMAIL"
            .FType = SAFDataType.boolean
            .Attributes(ISAFFieldAttributeEnum.Translation) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "SHOWINREPORT"
            .FType = SAFDataType.boolean
            .Attributes(ISAFFieldAttributeEnum.Translation) = True
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "SURNAME"
            .FType = SAFDataType.string
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.GlobalSearch) = True
            .Attributes(ISAFFieldAttributeEnum.Translation) = True
        End With
        lFields.Add(lField)

        ' TS is marked NoUpdate, but Update sets it to the current time before each write.
        lField = lFields.newField
        With lField
            .Name = "TS"
            .FType = SAFDataType.time
            .Attributes(ISAFFieldAttributeEnum.NoUpdate) = True
        End With
        lFields.Add(lField)

        ' IDGRCOMPANY is the foreign key that the GRCOMPANY link below reads through its
        ' LinkProperty. It is indexed to match I_GRCompContPerson_IDGRCOMPANY.
        lField = lFields.newField
        With lField
            .Name = "IDGRCOMPANY"
            .FType = SAFDataType.long
            .Attributes(ISAFFieldAttributeEnum.NoUpdate) = True
            .Attributes(ISAFFieldAttributeEnum.Dimension) = True
            .IndexType = IndexTypeEnum.Indexed
        End With
        lFields.Add(lField)

        ' Resolves the owning company: LinkProperty maps the linked object's ID to this record's
        ' IDGRCOMPANY value, which replaces <?> in "ID=<?>".
        lField = lFields.newField
        With lField
            .Name = "GRCOMPANY"
            .FType = SAFDataType.object
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.LinkPropertyQuery + LinkAttributeEnum.LinkQueryParam
            .LinkQuery = "ID=<?>"
            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPANY"
            End With
        End With
        lFields.Add(lField)

        ' Collection link in the opposite direction: comments whose IDGRCOMPCONTPERSON equals this
        ' record's ID. That column is the first entry in the LinkList attribute.
        lField = lFields.newField
        With lField
            .Name = "GRCOMMENT"
            .FType = SAFDataType.object
            .LinkObject = "GRCOMMENT"
            .LinkAttributes = LinkAttributeEnum.LinkCollection + LinkAttributeEnum.LinkQueryParam
            .LinkQuery = "IDGRCOMPCONTPERSON=<?>"
            With .LinkProperty
                .Name = "IDGRCOMPCONTPERSON"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        ' This and the two following fields use LinkAggregate rather than LinkCollection. Each
        ' matches the linked type's IDGRCOMPCONTPERSON to this record's ID.
        lField = lFields.newField
        With lField
            .Name = "SDORDER"
            .FType = SAFDataType.object
            .LinkObject = "SDORDER"
            .LinkAttributes = LinkAttributeEnum.LinkAggregate + LinkAttributeEnum.LinkQueryParam
            .LinkQuery = "IDGRCOMPCONTPERSON=<?>"
            With .LinkProperty
                .Name = "IDGRCOMPCONTPERSON"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "SDSUPPLY"
            .FType = SAFDataType.object
            .LinkObject = "SDSUPPLY"
            .LinkAttributes = LinkAttributeEnum.LinkAggregate + LinkAttributeEnum.LinkQueryParam
            .LinkQuery = "IDGRCOMPCONTPERSON=<?>"
            With .LinkProperty
                .Name = "IDGRCOMPCONTPERSON"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)

        lField = lFields.newField
        With lField
            .Name = "SDCONSIGNMD"
            .FType = SAFDataType.object
            .LinkObject = "SDCONSIGNMD"
            .LinkAttributes = LinkAttributeEnum.LinkAggregate + LinkAttributeEnum.LinkQueryParam
            .LinkQuery = "IDGRCOMPCONTPERSON=<?>"
            With .LinkProperty
                .Name = "IDGRCOMPCONTPERSON"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)


        ' Selects every column, so the field definitions above must match the table's columns for
        ' the inner object to map them.
        mData.Query = "SELECT * FROM GRCOMPCONTPERSON"

    End Sub
    ''' <summary>
    ''' Also serves as the table name in the AggregateRecords lookup and as the object type in its
    ''' audit check and log entry.
    ''' </summary>
    ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            SAFType = "GRCompContPerson"
        End Get
    End Property

    ''' <summary>
    ''' This method and the navigation, count, requery, find, structure and row members below
    ''' forward directly to the inner object with unchanged arguments and results.
    ''' </summary>
    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init()
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew()
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function

    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec()
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec()
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec()
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec()
    End Function

    Private ReadOnly Property ISAFObject_Count() As Integer Implements ISAFObject.Count
        Get
            Return mData.Count()
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindDown) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reads go straight to the inner object. Writes choose a reference assignment, a dotted-path
    ''' assignment on a linked object, or a plain value assignment.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Object values are assigned by reference, so this branch runs before the dotted-name
            ' check even when pIndex contains a dot.
            If IsReference(Value) Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".") > 0 Then
                ' xIgnoreDataChain is set to True on the inner object before the linked write, and
                ' this code does not set it back.
                mData.let_Attributes(ISAFObjectAttributeEnum.xIgnoreDataChain, True)
                Dim tmpPos As Integer
                tmpPos = InStr(1, pIndex, ".")
                Dim tmpObj As ISAFObject
                tmpObj = mData.Field(Left(pIndex, tmpPos - 1))
                tmpObj.Field(Mid(pIndex, tmpPos + 1)) = Value
            Else
                mData.let_Field(pIndex, Value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            Return mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property ISAFObject_Filter() As String Implements ISAFObject.Filter
        Get
            Return mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property ISAFObject_Query() As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return mData.EOF
        End Get
    End Property

    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' Some attributes are answered here and the rest come from the inner object. Writes always go
    ''' to the inner object.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            Select Case index
                ' This case has no statements, so Audit yields Nothing instead of being forwarded.
                Case ISAFObjectAttributeEnum.Audit
                ' Mirrors the IndexType settings in InitFields: clustered and primary key on ID,
                ' an index on CODE, a unique index on DXCODE and an index on IDGRCOMPANY.
                Case ISAFObjectAttributeEnum.IndexDefinition
                    Dim tmpParams As SAFParamsTypeLib.ISAFParams
                    tmpParams = mSAFConnect.Parent.newISAFParams
                    SAF.ServFunctions.SAFServFunctions.ParamsValue(tmpParams, "Clustered") = "ID"
                    SAF.ServFunctions.SAFServFunctions.ParamsValue(tmpParams, "Primary") = "ID"
                    SAF.ServFunctions.SAFServFunctions.ParamsValue(tmpParams, "I_GRCompContPerson_CODE", "Field_1") = "CODE"
                    SAF.ServFunctions.SAFServFunctions.ParamsValue(tmpParams, "U_GRCompContPerson_DXCODE", "Unique") = True
                    SAF.ServFunctions.SAFServFunctions.ParamsValue(tmpParams, "U_GRCompContPerson_DXCODE", "Field_1") = "DXCODE"
                    SAF.ServFunctions.SAFServFunctions.ParamsValue(tmpParams, "I_GRCompContPerson_IDGRCOMPANY", "Field_1") = "IDGRCOMPANY"
                    Return tmpParams
                Case ISAFObjectAttributeEnum.LinkList
                    Dim tmpLink(,)
                    ' ReDim(11, 2) gives 12 rows of 3 columns: linked type, its foreign-key
                    ' column, and a flag. GRComment is the only row with the flag False.
                    ReDim tmpLink(11, 2)
                    tmpLink(0, 0) = "GRComment" : tmpLink(0, 1) = "IDGRCOMPCONTPERSON" : tmpLink(0, 2) = False
                    tmpLink(1, 0) = "CADocument" : tmpLink(1, 1) = "IDGRCOMPCONTPERSON" : tmpLink(1, 2) = True
                    tmpLink(2, 0) = "GDDraft" : tmpLink(2, 1) = "IDGRCOMPCONTPERSON" : tmpLink(2, 2) = True
                    tmpLink(3, 0) = "GUDocument" : tmpLink(3, 1) = "IDGRCOMPCONTPERSON" : tmpLink(3, 2) = True
                    tmpLink(4, 0) = "PDInvoice" : tmpLink(4, 1) = "IDGRCOMPCONTPERSON" : tmpLink(4, 2) = True
                    tmpLink(5, 0) = "PDOrder" : tmpLink(5, 1) = "IDGRCOMPCONTPERSON" : tmpLink(5, 2) = True
                    tmpLink(6, 0) = "SDInvoice" : tmpLink(6, 1) = "IDGRCOMPCONTPERSON" : tmpLink(6, 2) = True
                    tmpLink(7, 0) = "SDOrder" : tmpLink(7, 1) = "IDGRCOMPCONTPERSON" : tmpLink(7, 2) = True
                    tmpLink(8, 0) = "SDSupply" : tmpLink(8, 1) = "IDGRCOMPCONTPERSON" : tmpLink(8, 2) = True
                    tmpLink(9, 0) = "GDContract" : tmpLink(9, 1) = "IDGRCOMPCONTPERSON" : tmpLink(9, 2) = True
                    tmpLink(10, 0) = "SDConsignmD" : tmpLink(10, 1) = "IDGRCOMPCONTPERSON" : tmpLink(10, 2) = True
                    tmpLink(11, 0) = "PDReceiptD" : tmpLink(11, 1) = "IDGRCOMPCONTPERSON" : tmpLink(11, 2) = True

                    Return tmpLink
                ' Returns the message left by the most recent failing IsValid call.
                Case ISAFObjectAttributeEnum.Validation : Return mErrorDescription
                Case ISAFObjectAttributeEnum.ShowOnReport : Return False
                ' NoInsert and NoDelete are fixed at True here, whatever the inner object holds.
                Case ISAFObjectAttributeEnum.NoInsert : Return True
                Case ISAFObjectAttributeEnum.NoDelete : Return True
                Case ISAFObjectAttributeEnum.NodeType : Return SAFNodeTypeEnum.nodeTypeTeam
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' Objects are stored by reference and other values through let_Attributes, the same
            ' split as the Field setter.
            If IsReference(Value) Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property

    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' Object construction happens here rather than in the constructor.
    ''' </summary>
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            ' Only the first assignment creates the inner object. A later assignment replaces
            ' mSAFConnect but leaves the inner object with the connection it received first.
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                ' Parent is set before InitFields runs, so the inner object refers back to this
                ' wrapper while its schema is built.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                Call InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored on this wrapper only and not passed to the inner object, whose Parent is this
    ''' wrapper.
    ''' </summary>
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

#End Region

End Class
