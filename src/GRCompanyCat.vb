' Wraps an inner generic data object (mData) as a COM-visible object: navigation, editing and most
' properties are forwarded to it, while validation, saving, aggregation and several metadata
' attributes are handled here. Assigning SAFConnect must come first, because that setter creates
' mData, points it back at this object and builds its field layout through InitFields; every other
' member dereferences mData. Update fills DXCode, stamps TS, clears a system flag and refuses the
' write on a uniqueness conflict. IsValid and a refused Update leave their message in
' mErrorDescription, which Attributes(OBJECTATTRMESSAGE) returns. Option Compare Text makes string
' tests such as Select Case name ignore case.
Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
''' <summary>
''' ClassInterfaceType.None with ISAFObject as the default interface means COM clients see only
''' ISAFObject, so the Private members below are reachable only through that interface.
''' </summary>
<System.Runtime.InteropServices.ProgId("GRCompanyCat_NET.GRCompanyCat"), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject)), System.Runtime.InteropServices.ComVisible(True)> Public Class GRCompanyCat
    Implements ISAFObject

    ''' <summary>
    ''' Assigned through SAFConnect; its Parent supplies translations, ad hoc queries (InitObject)
    ''' and new parameter objects, and it answers audit and user-option lookups.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Created once, on the first SAFConnect assignment; every data operation in this class goes
    ''' through it.
    ''' </summary>
    Private mData As ISAFObject
    ''' <summary>
    ''' Only stored and returned by the Parent property; nothing else in this class reads it.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Returned through Attributes(OBJECTATTRMESSAGE); set by IsValid and by a refused Update.
    ''' </summary>
    Private mErrorDescription As String = ""


    ''' <summary>
    ''' Checks run in a fixed order and stop at the first failure: inner validity, then EOF, then a
    ''' non-empty Code, then the category-name clash query. A failure stores its message in
    ''' mErrorDescription before returning False.
    ''' </summary>
    Private ReadOnly Property IsValid() As Boolean Implements ISAFObject.IsValid
        Get
            If Not mData.IsValid Then
                ' Copies the inner object's message so that Attributes(OBJECTATTRMESSAGE) on this
                ' object reports the same text.
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.OBJECTATTRMESSAGE)
                Return False
            End If

            ' At EOF there is no current record, so the field checks below are skipped and the
            ' object counts as valid.
            If mData.EOF Then
                Return True
            End If

            ' OrElse short-circuits, so CStr is never applied to DBNull, which would throw an
            ' InvalidCastException.
            If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                ' The two translated texts are joined with no separator between them.
                mErrorDescription = mSAFConnect.Parent.Translate("Code") & mSAFConnect.Parent.Translate("Err_MustHaveAValue")
                Return False
            End If

            Dim rsTemp As ISAFObject
            ' Strips the last three characters of SAFType: "GRCompanyCat" (12 chars) becomes
            ' "GRCompany", giving the names GRCompanyCatRel, GRCompanyCat, IDGRCompany and
            ' IDGRCompanyCat in the query.
            Dim SAFName As String = Left(SAFType, Len(SAFType) - 3)
            ' A blank or whitespace-only Category skips the clash query entirely.
            If Trim(CStr(mData.Field("Category"))) <> "" Then
                ' Returns a row when some company related to this category's ID is related to more
                ' than one stored category whose name equals the edited Category. Quotes in the
                ' name are doubled before being embedded in the SQL; the ID is concatenated as is.
                ' Example: if company 12 is in category 5 and in two categories stored as
                ' "Retail", then editing category 5 to "Retail" makes the group (12, Retail) count
                ' 2, so a row comes back.
                rsTemp = mSAFConnect.Parent.InitObject("select top 1 A.ID" & SAFName & ", B.Category" + vbCrLf + _
                            "from " & SAFName & "CatRel A with (nolock) inner join " & SAFName & "Cat B with (nolock) on A.ID" & SAFName & "Cat=B.ID" + vbCrLf + _
                            "where B.Category=N'" & Replace(Trim(CStr(mData.Field("Category"))), "'", "''") & "'" + vbCrLf + _
                            "      and A.ID" & SAFName & " in (select ID" & SAFName & " from " & SAFName & "CatRel where ID" & SAFName & "Cat=" & CStr(mData.Field("ID")) + _
                            ")" + vbCrLf + _
                            "group by A.ID" & SAFName & ", B.Category" + vbCrLf + _
                            "having Count(*)>1")
                ' Any returned row means a clash, so validation fails with the combined category
                ' messages.
                If Not rsTemp.EOF Then
                    ' Unlike the Code message, the two translated texts here are joined with a
                    ' space.
                    mErrorDescription = mSAFConnect.Parent.Translate("Err_CatName") + " " + mSAFConnect.Parent.Translate("Err_CatRel")
                    rsTemp = Nothing
                    Return False
                End If
                rsTemp = Nothing
            End If

            Return True
        End Get
    End Property


    ''' <summary>
    ''' Each sub-parameter under "ID" names a record to aggregate, and AggrRec receives the full
    ''' Params as well. The function returns True only when every call succeeds; otherwise it leaves
    ''' its Object result unassigned.
    ''' </summary>
    Public Function AggregateRecords(ByRef Params As ISAFParams) As Object
        Dim AllAggregated As Boolean = True
        ' A single failure does not stop the loop, so the remaining IDs are still processed.
        For Each param As ISAFParams In ParamsObject(Params, "ID")
            Dim TargetID As Integer = ParamsValue(param, "")
            ' The Integer is used as a Boolean, so an ID of 0 is skipped and does not count as a
            ' failure.
            If TargetID Then
                If Not AggrRec(mData, TargetID, Params) Then
                    AllAggregated = False
                End If
            End If
        Next


        ' The log entry is written only after complete success, and only when the audit setting
        ' for this type is LOGADVANCED.
        If AllAggregated Then
            '  Write to Log if RegisterType is Advanced and the SAFType is registered
            If mSAFConnect.GetAudit(0, "REGISTER", SAFType) = LogTypeEnum.LOGADVANCED Then
                ' Val maps TargetID to a number before it enters the SQL: "42" becomes WHERE
                ' ID=42, while a non-numeric value becomes WHERE ID=0, which simply finds no
                ' record to log.
                Dim rsTemp As ISAFObject = mSAFConnect.Parent.InitObject("SELECT Code FROM " & SAFType & " WHERE ID=" & CStr(Val(CStr(ParamsValue(Params, "TargetID")))))
                ' The log is written only when a record with that ID exists, and its Code goes
                ' into the entry.
                If Not rsTemp.EOF Then mSAFConnect.WriteLog(LogActionEnum.LOGREGISTER, SAFType, ParamsValue(Params, "TargetID"), SAFType & " Aggregated/Updated", rsTemp.Field("Code"))
                rsTemp = Nothing
            End If
            AggregateRecords = True
        End If
    End Function
    ''' <summary>
    ''' Because params is ByRef, a parameter object created here is handed back to the caller.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        '  If we don't receive Params, we will try to create the Correct Object
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            ' A non-zero pID is stored under "ID" with the sub-key "1"; when pID is 0, the new
            ' params stays empty.
            If pID Then ParamsValue(params, "ID", "1") = pID
        End If
        ' Only "AggregateRecords" is handled locally, and the match ignores case. Every other name
        ' is forwarded to mData with params, but without pID.
        Select Case name
            Case "AggregateRecords"
                Return AggregateRecords(params)
            Case Else
                Return mData.Execute(name, params)
        End Select

    End Function


    ''' <summary>
    ''' The inner field list is cleared before the fields are added, so calling this again rebuilds
    ''' the same layout instead of duplicating it. The index types set here correspond to the
    ''' indexes reported by Attributes(OBJECTATTRCLUSTERKEY).
    ''' </summary>
    Private Sub InitFields()
        Dim lFields As ISAFFields
        Dim lField As ISAFField

        '  Get SAFFields from mData and clear it 
        lFields = mData.Fields
        lFields.Clear()
        '  Add the basic fields

        '  ID
        lField = lFields.newField
        ' This field is the row identifier and primary key. IsValid and the GRCOMPANYCATREL link
        ' both rely on it.
        With lField
            .Name = "ID"
            .FType = SAFDataType.ftLong
            .Attributes(ISAFFieldAttributeEnum.ISROWIDFIELD) = True
            .Attributes(ISAFFieldAttributeEnum.ISSYSTEMFIELD) = True
            .IndexType = IndexTypeEnum.SAF_INDEX_PRIMARY
        End With
        lFields.Add(lField)

        '  SYS_FLAGS
        lField = lFields.newField
        ' Update clears one bit of these flags on every save.
        With lField
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.ftInteger
            .Attributes(ISAFFieldAttributeEnum.ISSYSTEMFIELD) = True
        End With
        lFields.Add(lField)

        '  RECORD_STATE
        lField = lFields.newField
        With lField
            .Name = "RECORD_STATE"
            .FType = SAFDataType.ftChar
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.HASDEFAULT) = True
        End With
        lFields.Add(lField)

        '  TS
        lField = lFields.newField
        With lField
            ' Update overwrites this field with Now() on every save attempt.
            .Name = "TS"
            .FType = SAFDataType.ftDateTime
            .Attributes(ISAFFieldAttributeEnum.ISSYSTEMFIELD) = True
        End With
        lFields.Add(lField)

        '  NAME
        lField = lFields.newField
        With lField
            .Name = "NAME"
            .FType = SAFDataType.ftChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.MANDATORY) = True
            .Attributes(ISAFFieldAttributeEnum.HASDEFAULT) = True
            .IndexType = IndexTypeEnum.Indexed
        End With
        lFields.Add(lField)

        '  MESSAGE
        lField = lFields.newField
        With lField
            .Name = "MESSAGE"
            .FType = SAFDataType.ftText
            .Attributes(ISAFFieldAttributeEnum.HASDEFAULT) = True
        End With
        lFields.Add(lField)

        '  DXCODE
        lField = lFields.newField
        ' Update fills this field when it is empty and can copy Code into it. It carries a
        ' secondary index that Attributes reports as unique.
        With lField
            .Name = "DXCODE"
            .FType = SAFDataType.ftChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.MANDATORY) = True
            .Attributes(ISAFFieldAttributeEnum.HASDEFAULT) = True
            .IndexType = IndexTypeEnum.SAF_INDEX_SECONDARY
        End With
        lFields.Add(lField)

        '  CODE
        lField = lFields.newField
        With lField
            .Name = "CODE"
            .FType = SAFDataType.ftChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.MANDATORY) = True
            .Attributes(ISAFFieldAttributeEnum.HASDEFAULT) = True
            .IndexType = IndexTypeEnum.SAF_INDEX_SECONDARY
        End With
        lFields.Add(lField)

        '  CATEGORY
        lField = lFields.newField
        With lField
            .Name = "CATEGORY"
            .FType = SAFDataType.ftChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.MANDATORY) = True
            .Attributes(ISAFFieldAttributeEnum.HASDEFAULT) = True
        End With
        lFields.Add(lField)

        '  GRCOMPANYCATREL
        lField = lFields.newField
        ' A linked collection of GRCOMPANYCATREL rows. Its link property pairs their
        ' IDGRCOMPANYCAT with this record's ID, so the query selects the rows that belong to the
        ' current category.
        With lField
            .Name = "GRCOMPANYCATREL"
            .FType = SAFDataType.ftLinked
            .LinkObject = "GRCOMPANYCATREL"
            .LinkAttributes = 8195
            .LinkQuery = "IDGRCOMPANYCAT=<?>"
            With .LinkProperty
                .Name = "IDGRCOMPANYCAT"
                .Value = "ID"
            End With
        End With
        lFields.Add(lField)


        '  Set the default query
        mData.Query = "SELECT * FROM GRCOMPANYCAT"
    End Sub


    ''' <summary>
    ''' Besides the interface, this name drives the table names in IsValid, the audit lookup and log
    ''' entries, and the Code lookup in AggregateRecords.
    ''' </summary>
    Private ReadOnly Property SAFType() As String Implements ISAFObject.SAFType
        Get
            Return ("GRCompanyCat")
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return (mData.Init)
    End Function

    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        ISAFObject_AddNew = (mData.AddNew)
    End Function

    ''' <summary>
    ''' DXCode is settled before CheckUniqueFields runs, so a generated or copied value is checked
    ''' for uniqueness as well.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim strUnique As String
        If CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = GetDXCode(mData)
        ElseIf CBool(mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0)) Then
            mData.Field("DXCode") = mData.Field("Code")
        End If
        mData.Field("TS") = Now()
        ' x And (x Xor F) clears only the bits of F and keeps all the others. For example, with
        ' flags 0110 and F = 0100, Xor gives 0010 and And gives 0010; if the bit was already
        ' clear, the result is unchanged.
        mData.Field("SYS_FLAGS") = CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor SAFSysFlagEnum.SAFSysDirtyRegister)


        ' On a uniqueness conflict the edit is cancelled and edit mode is cleared. The message is
        ' stored on mData and in mErrorDescription, and False is returned without writing.
        strUnique = CheckUniqueFields(mData)
        If strUnique <> "" Then
            ' The pending edit, including the TS and flag changes made above, is discarded before
            ' the edit-mode and message attributes are set.
            ISAFObject_CancelUpdate()
            mData.Attributes(ISAFObjectAttributeEnum.OBJECTATTRINEDITION) = False
            mData.Attributes(ISAFObjectAttributeEnum.OBJECTATTRMESSAGE) = strUnique
            mErrorDescription = strUnique
            Return (False)
        Else
            ISAFObject_Update = mData.Update
        End If

    End Function


    ''' <summary>
    ''' Update also calls this method to undo the edit when a uniqueness check fails.
    ''' </summary>
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return (mData.CancelUpdate)
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return (mData.Delete)
    End Function

    ''' <summary>
    ''' The offset and the optional starting bookmark are passed on unchanged.
    ''' </summary>
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        Return (mData.Move(off, start))
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return (mData.FirstRec)

    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return (mData.LastRec)
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return (mData.PrevRec)
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return (mData.NextRec)
    End Function

    Private ReadOnly Property Count() As Integer Implements ISAFObject.Count
        Get
            Return (mData.Count)
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return (mData.Requery(memberQuery, deep, localQuery))
    End Function

    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFNEXT) As Boolean Implements ISAFObject.Find
        Return (mData.Find(vFind, direction))
    End Function

    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return (mData.ChangeStructure(newFields))
    End Function

    Private ReadOnly Property LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return (mData.LinkProperty)
        End Get
    End Property

    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return (mData.GetRows(rows, start, fields, includeBookmarks))
    End Function

    Private ReadOnly Property Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            Return (mData.Fields)
        End Get
    End Property

    ''' <summary>
    ''' The getter passes any name, even a dotted one, straight to mData; only the setter splits
    ''' dotted names.
    ''' </summary>
    Private Property Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return (mData.Field(pIndex))
        End Get
        Set(ByVal Value As Object)
            ' Object values other than strings are assigned directly, even when the name contains
            ' a dot.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            Else
                ' A dotted name sets a subfield of a linked field. For
                ' "GRCOMPANYCATREL.IDGRCOMPANY", the dot is at position 16, so Left gives
                ' "GRCOMPANYCATREL" and Mid from 17 gives "IDGRCOMPANY". Binary compare is spelled
                ' out because InStr would otherwise follow Option Compare Text.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    ' The flag is set on mData before the linked object is written through.
                    mData.Attributes(ISAFObjectAttributeEnum.ISSIMPLELINKEDFIELD) = True
                    Dim pos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary) 'Position of "." to get the name of field and subfield
                    Dim Obj As ISAFObject = mData.Field(Left(pIndex, pos - 1))
                    Obj.Field(Mid(pIndex, pos + 1)) = Value
                Else
                    mData.Field(pIndex) = Value
                End If
            End If
        End Set
    End Property

    Private Property Order() As String Implements ISAFObject.Order
        Get
            Return (mData.Order)
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Private Property Filter() As String Implements ISAFObject.Filter
        Get
            Return (mData.Filter)
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Private Property Query() As String Implements ISAFObject.Query
        Get
            Return (mData.Query)
        End Get
        Set(ByVal Value As String)
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property BOF() As Boolean Implements ISAFObject.BOF
        Get
            Return (mData.BOF)
        End Get
    End Property

    Private ReadOnly Property EOF() As Boolean Implements ISAFObject.EOF
        Get
            Return (mData.EOF)
        End Get
    End Property

    Private Property Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return (mData.Bookmark)
        End Get
        Set(ByVal Value As Object)
            mData.Bookmark = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter answers the cluster key, mirror links, message, integrity, delete-edition and
    ''' log-mode attributes locally and forwards every other attribute to mData. The setter always
    ''' writes to mData, so writing one of the locally answered attributes does not change what the
    ''' getter returns for it.
    ''' </summary>
    Private Property Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            '  Only the Mirror Object knows how to answer these questions
            Select Case index
                Case ISAFObjectAttributeEnum.OBJECTATTRCLUSTERKEY
                    ' Index description: ID is both clustered and primary, NAME has a plain index,
                    ' and DXCODE and CODE each have a unique index. These match the index types
                    ' set in InitFields.
                    Dim RetParams As ISAFParams = mSAFConnect.Parent.newISAFParams()
                    ParamsValue(RetParams, "Clustered") = "ID"
                    ParamsValue(RetParams, "Primary") = "ID"
                    ParamsValue(RetParams, "I_GRCompanyCat_NAME", "Field_1") = "NAME"
                    ParamsValue(RetParams, "U_GRCompanyCat_DXCODE", "Unique") = True
                    ParamsValue(RetParams, "U_GRCompanyCat_DXCODE", "Field_1") = "DXCODE"
                    ParamsValue(RetParams, "U_GRCompanyCat_CODE", "Unique") = True
                    ParamsValue(RetParams, "U_GRCompanyCat_CODE", "Field_1") = "CODE"
                    Return (RetParams)
                Case ISAFObjectAttributeEnum.OBJECTATTRMIRRORLINKS
                    ' Twelve rows of (object, linking field, False). VPInvoicesMadeOut and
                    ' VPSettlements each appear twice, once for IDGRCOMPANYCAT and once for
                    ' IDRECEIVERCAT.
                    Dim Links(11, 2) As Object
                    Links(0, 0) = "GRCompanyCatRel" : Links(0, 1) = "IDGRCOMPANYCAT" : Links(0, 2) = False
                    Links(1, 0) = "BPBalance" : Links(1, 1) = "IDGRCOMPANYCAT" : Links(1, 2) = False
                    Links(2, 0) = "BPDaybook" : Links(2, 1) = "IDGRCOMPANYCAT" : Links(2, 2) = False
                    Links(3, 0) = "BPFlow" : Links(3, 1) = "IDGRCOMPANYCAT" : Links(3, 2) = False
                    Links(4, 0) = "BPGLedger" : Links(4, 1) = "IDGRCOMPANYCAT" : Links(4, 2) = False
                    Links(5, 0) = "VPBalanceDebt" : Links(5, 1) = "IDGRCOMPANYCAT" : Links(5, 2) = False
                    Links(6, 0) = "VPIBalance" : Links(6, 1) = "IDGRCOMPANYCAT" : Links(6, 2) = False
                    Links(7, 0) = "VPInvoicesMadeOut" : Links(7, 1) = "IDGRCOMPANYCAT" : Links(7, 2) = False
                    Links(8, 0) = "VPInvoicesMadeOut" : Links(8, 1) = "IDRECEIVERCAT" : Links(8, 2) = False
                    Links(9, 0) = "VPFlow" : Links(9, 1) = "IDGRCOMPANYCAT" : Links(9, 2) = False
                    Links(10, 0) = "VPSettlements" : Links(10, 1) = "IDGRCOMPANYCAT" : Links(10, 2) = False
                    Links(11, 0) = "VPSettlements" : Links(11, 1) = "IDRECEIVERCAT" : Links(11, 2) = False
                    Return (Links)
                Case ISAFObjectAttributeEnum.OBJECTATTRMESSAGE
                    ' Returns the last message stored by IsValid or by a refused Update, not the
                    ' inner object's message.
                    Return (mErrorDescription)
                Case ISAFObjectAttributeEnum.OBJECTATTRINTEGRITY
                    Return False
                Case ISAFObjectAttributeEnum.OBJECTATTRDELETEEDITION
                    Return False
                Case ISAFObjectAttributeEnum.OBJECTATTRLOGMODE
                    Return 65
                Case Else
                    Return (mData.Attributes(index))
            End Select
        End Get
        Set(ByVal Value As Object)
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.Attributes(index) = Value
            End If
        End Set
    End Property

    Private Property Tag() As Object Implements ISAFObject.Tag
        Get
            Return (mData.Tag)
        End Get
        Set(ByVal Value As Object)
            mData.Tag = Value
        End Set
    End Property

    ''' <summary>
    ''' Only the first assignment creates mData. Later assignments replace mSAFConnect but leave
    ''' mData with the connection it was given at creation.
    ''' </summary>
    Private Property SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return (mSAFConnect)
        End Get
        Set(ByVal Value As ISAFConnect)
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl()
                ' mData.Parent is set before its connection and before InitFields, so the inner
                ' object already refers back to this wrapper while its fields are being built.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stores and returns the value only; nothing in this class reads mParent otherwise.
    ''' </summary>
    Private Property Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Parent = mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

End Class
