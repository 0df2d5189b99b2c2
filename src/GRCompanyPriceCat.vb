' Wraps a generic data object obtained from the connection and exposes it through ISAFObject as
' the GRCompanyPriceCat record type. Setting SAFConnect first creates that inner object, makes
' this class its parent and defines the table's columns and links through InitFields. Every other
' member then forwards to the inner object, so SAFConnect must be assigned before anything else is
' used. Only a few members add behaviour of their own: IsValid requires a Code, and Update fills
' DXCode, stamps TS, clears the dirty-register flag and refuses duplicates. Attributes answers
' index, link and error queries itself, and mErrorDescription is shared between IsValid, Update
' and the Attributes getter.
Option Compare Text
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.ServFunctions
''' <summary>
''' Registered for COM under this ProgId with no class interface of its own, so COM clients see
''' ISAFObject as the default interface.
''' </summary>
<ProgId("GRCompanyPriceCat_NET.GRCompanyPriceCat"), _
ComVisible(True), _
ClassInterface(ClassInterfaceType.None), _
ComDefaultInterface(GetType(ISAFObject))> _
Public Class GRCompanyPriceCat
    Implements ISAFObject

    ''' <summary>
    ''' Connection received through SAFConnect. Its Parent supplies new params collections and
    ''' translations, and Update reads a user option from it.
    ''' </summary>
    Private mSAFConnect As ISAFConnect
    ''' <summary>
    ''' Inner object that holds the fields, query, cursor and pending edits. It is created on the
    ''' first SAFConnect assignment and is not replaced by later assignments.
    ''' </summary>
    Private mData As ISAFObject

    ''' <summary>
    ''' Stored and returned by the Parent property; no other member here reads it.
    ''' </summary>
    Private mParent As ISAFObject
    ''' <summary>
    ''' Message from the most recent failed IsValid or Update. It is not cleared on success, so it
    ''' can still hold an older message.
    ''' </summary>
    Private mErrorDescription As String = ""

    Private ReadOnly Property IsValid As Boolean Implements ISAFObject.IsValid
        Get
            ' A failure reported by the inner object takes precedence, and its own message is
            ' copied so that callers reading kSAFAttErrorDescription from this class see it.
            If Not mData.IsValid Then
                mErrorDescription = mData.Attributes(ISAFObjectAttributeEnum.kSAFAttErrorDescription)
                Return False
            End If
            ' With no current record there is nothing to check, so an empty or exhausted set
            ' counts as valid.
            If mData.EOF Then Return True
            ' A null Code and an empty Code fail alike. IsDBNull is tested first because CStr
            ' cannot convert DBNull, and OrElse keeps CStr from running on a null.
            If IsDBNull(mData.Field("Code")) OrElse CStr(mData.Field("Code")) = "" Then
                ' The message is the translated word for Code followed directly by the translated
                ' must-have-a-value text, with no separator added here.
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.kSAFLanguageDicType, SAFLanguageEnum.kSAFLanguageDicScope) & mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.kSAFLanguageDicType, SAFLanguageEnum.kSAFLanguageDicScope)
                Return False
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' No command is handled here; every name goes to the inner object together with params. pID
    ''' only matters when params arrives as Nothing.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements ISAFObject.Execute
        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams
            ' An ID of 0 is never placed in params. The ID is added only when the caller passed no
            ' params, and because params is ByRef the caller receives the created collection.
            If pID <> 0 Then ParamsValue(params, "ID", "1") = pID
        End If
        ' Case labels compare under Option Compare Text, so names would match regardless of case.
        ' Only Case Else exists, so each name is forwarded.
        Select Case name
            Case Else
                Return mData.Execute(name, params)
        End Select

    End Function

    ''' <summary>
    ''' Rebuilds the field list from scratch; clearing first keeps a repeated call from duplicating
    ''' fields. Scalar columns are defined first, then the object-valued link fields, and the base
    ''' query is set last.
    ''' </summary>
    Private Sub InitFields()
        With mData.Fields
            .Clear()

            Dim field As ISAFField
            field = .newField
            With field
                .Name = "ID"
                .FType = SAFDataType.kSAFInteger
                ' ID is the clustered primary key. The kSAFAttClusteredField attribute reports the
                ' same choice, so the two must be kept in step.
                .Attributes(ISAFFieldAttributeEnum.kSAFAttFieldClustered) = True
                .Attributes(ISAFFieldAttributeEnum.kSAFAttFieldUniqueIndex) = True
                .IndexType = IndexTypeEnum.kSAFIndPrimary
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "SYS_FLAGS"
                .FType = SAFDataType.kSAFLong
                .Attributes(ISAFFieldAttributeEnum.kSAFAttFieldUniqueIndex) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "RECORD_STATE"
                .FType = SAFDataType.KSAFChar
                .Size = 1
                .Attributes(ISAFFieldAttributeEnum.kSAFAttFieldSysField) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "TS"
                .FType = SAFDataType.KSAFDateTime
                .Attributes(ISAFFieldAttributeEnum.kSAFAttFieldUniqueIndex) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "PRICECUT"
                .FType = SAFDataType.KSAFCurrency
                .Attributes(ISAFFieldAttributeEnum.kSAFAttFieldSysField) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "NAME"
                .FType = SAFDataType.KSAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.kSAFAttFieldIsLabel) = True
                .Attributes(ISAFFieldAttributeEnum.kSAFAttFieldSysField) = True
                ' The secondary index on NAME matches the I_GRCompanyPriceCat_NAME entry built in
                ' Attributes.
                .IndexType = IndexTypeEnum.kSAFIndSecondary
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "DXCODE"
                .FType = SAFDataType.KSAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.kSAFAttFieldIsLabel) = True
                .Attributes(ISAFFieldAttributeEnum.kSAFAttFieldSysField) = True
                ' DXCODE and CODE both use cascade unique indexes, matching the U_ entries marked
                ' Unique in Attributes. Update relies on CheckUniqueFields to reject duplicates
                ' before saving.
                .IndexType = IndexTypeEnum.kSAFIndCascadeUniqueIndex
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "CREDITLIMIT"
                .FType = SAFDataType.KSAFCurrency
                .Attributes(ISAFFieldAttributeEnum.kSAFAttFieldSysField) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "CODE"
                .FType = SAFDataType.KSAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.kSAFAttFieldIsLabel) = True
                .Attributes(ISAFFieldAttributeEnum.kSAFAttFieldSysField) = True
                .IndexType = IndexTypeEnum.kSAFIndCascadeUniqueIndex
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "CATEGORY"
                .FType = SAFDataType.KSAFChar
                .Size = 127
                .Attributes(ISAFFieldAttributeEnum.kSAFAttFieldIsLabel) = True
                .Attributes(ISAFFieldAttributeEnum.kSAFAttFieldSysField) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDGRTERMPAYMENT"
                .FType = SAFDataType.kSAFInteger
                .Attributes(ISAFFieldAttributeEnum.kSAFAttFieldUniqueIndex) = True
                ' Each of the three foreign-key IDs carries the update attribute and is the value
                ' source for one of the parameter-query links defined below.
                .Attributes(ISAFFieldAttributeEnum.kSAFAttFieldUpdate) = True
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDGRPRICELIST"
                .FType = SAFDataType.kSAFInteger
                .Attributes(ISAFFieldAttributeEnum.kSAFAttFieldUniqueIndex) = True
                .Attributes(ISAFFieldAttributeEnum.kSAFAttFieldUpdate) = True
                .IndexType = IndexTypeEnum.kSAFIndSecondary
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "IDBASEPRICELIST"
                .FType = SAFDataType.kSAFInteger
                .Attributes(ISAFFieldAttributeEnum.kSAFAttFieldUniqueIndex) = True
                .Attributes(ISAFFieldAttributeEnum.kSAFAttFieldUpdate) = True
            End With
            .Add(field)


            field = .newField
            With field
                ' Links to GRCOMPANY rows whose IDGRCOMPANYPRICECAT matches this record. The
                ' LinkProperty pairs that column with ID to fill the <?> in LinkQuery. The link is
                ' mandatory, and the same pair appears in the first row of kSAFAttUniqueIndexes.
                .Name = "GRCOMPANY"
                .FType = SAFDataType.kSAFObject
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.kSAFLinkAttTypeMandatory
                .LinkQuery = "IDGRCOMPANYPRICECAT=<?>"
                With .LinkProperty
                    .Name = "IDGRCOMPANYPRICECAT"
                    .Value = "ID"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                ' A second, separate mandatory link into the same GRCOMPANY object, this time
                ' through IDGRCOMPANYPRICECATP. It matches the second row of kSAFAttUniqueIndexes.
                .Name = "PCATPCOMPANY"
                .FType = SAFDataType.kSAFObject
                .LinkObject = "GRCOMPANY"
                .LinkAttributes = LinkAttributeEnum.kSAFLinkAttTypeMandatory
                .LinkQuery = "IDGRCOMPANYPRICECATP=<?>"
                With .LinkProperty
                    .Name = "IDGRCOMPANYPRICECATP"
                    .Value = "ID"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "GRTERMPAYMENT"
                .FType = SAFDataType.kSAFObject
                .LinkObject = "GRTERMPAYMENT"
                ' Here the direction is reversed: the linked object's ID is taken from this
                ' record's IDGRTERMPAYMENT. The link is a parameter query rather than a mandatory
                ' one.
                .LinkAttributes = LinkAttributeEnum.kSAFLinkAttParamQuery
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRTERMPAYMENT"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "GRPRICECATREL"
                .FType = SAFDataType.kSAFObject
                .LinkObject = "GRPRICECATREL"
                ' The mandatory flag is combined with a further raw flag value. Like GRCOMPANY,
                ' the link follows IDGRCOMPANYPRICECAT, but its row in kSAFAttUniqueIndexes
                ' carries False.
                .LinkAttributes = LinkAttributeEnum.kSAFLinkAttTypeMandatory Or CType(3, LinkAttributeEnum)
                .LinkQuery = "IDGRCOMPANYPRICECAT=<?>"
                With .LinkProperty
                    .Name = "IDGRCOMPANYPRICECAT"
                    .Value = "ID"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                ' GRPRICELIST and BASEPRICELIST both point at the GRPRICELIST object. They differ
                ' only in the column that feeds <?>: IDGRPRICELIST here and IDBASEPRICELIST below.
                .Name = "GRPRICELIST"
                .FType = SAFDataType.kSAFObject
                .LinkObject = "GRPRICELIST"
                .LinkAttributes = LinkAttributeEnum.kSAFLinkAttParamQuery
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDGRPRICELIST"
                End With
            End With
            .Add(field)

            field = .newField
            With field
                .Name = "BASEPRICELIST"
                .FType = SAFDataType.kSAFObject
                .LinkObject = "GRPRICELIST"
                .LinkAttributes = LinkAttributeEnum.kSAFLinkAttParamQuery
                .LinkQuery = "ID=<?>"
                With .LinkProperty
                    .Name = "ID"
                    .Value = "IDBASEPRICELIST"
                End With
            End With
            .Add(field)

        End With
        ' The base query reads every column of the table. Assigning the Query property later
        ' replaces it.
        mData.Query = "SELECT * FROM GRCOMPANYPRICECAT"
    End Sub
#Region "ISAFObject Property"
    Private ReadOnly Property ISAFObject_SAFType As String Implements ISAFObject.SAFType
        Get
            ' Fixed type name, independent of the data held.
            Return "GRCompanyPriceCat"
        End Get
    End Property

    ''' <summary>
    ''' Init and AddNew forward unchanged, because the fields were already defined by InitFields
    ''' when SAFConnect was set.
    ''' </summary>
    Public Function ISAFObject_Init() As Boolean Implements ISAFObject.Init
        Return mData.Init
    End Function

    Public Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew

        ISAFObject_AddNew = mData.AddNew
    End Function


    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        ' An empty DXCode is generated from the current record by GetDXCode. An existing value is
        ' kept unless the user option below says to copy Code over it.
        If CStr(mData.Field("DXCode")) = "" Then
            mData.Field("DXCode") = GetDXCode(mData, "")
        Else
            ' The GDocument/UpdateRegisterXML user option decides whether DXCode follows Code on
            ' each save. It is only consulted when DXCode already has a value, so a freshly
            ' generated DXCode is never overwritten in the same call.
            If CBool(mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False)) Then
                mData.Field("DXCode") = mData.Field("Code")
            End If
        End If
        ' TS is set from local time on every save attempt, before the uniqueness check.
        mData.Field("TS") = Now()
        ' Clears only the dirty-register bit D, computing x And (x Xor D). If D is set in x, x Xor
        ' D drops it and the And keeps every other bit of x. If D is clear, x Xor D adds D, but
        ' the And with x removes it again, so x is unchanged.
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor SAFSysFlagEnum.SAFSysDirtyRegister))
        ' CheckUniqueFields returns an empty string when no conflict is found; otherwise it
        ' returns the message to report.
        Dim lError As String = CheckUniqueFields(mData)
        If lError <> "" Then
            ' On a duplicate the pending edit is cancelled, which also discards the DXCode, TS and
            ' SYS_FLAGS changes above. The message is stored on mData and in mErrorDescription, and
            ' False is returned without calling mData.Update.
            ISAFObject_CancelUpdate()
            ' Progress notification on the inner object is switched off before the error text is
            ' stored.
            mData.Attributes(ISAFObjectAttributeEnum.kSAFAttNotifyProgress) = False
            mData.Attributes(ISAFObjectAttributeEnum.kSAFAttErrorDescription) = lError
            mErrorDescription = lError
            Return False
        End If
        ' Reached only when no duplicate was found; the result of the inner save is returned as
        ' is.
        Return mData.Update
    End Function

    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function


    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        ' Deletion forwards directly; no validation is done here.
        Return mData.Delete

    End Function

    Public Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ' Cursor movement, counting, requery, find, structure changes and row fetching all pass
        ' straight to the inner object with their arguments unchanged.
        Return mData.Move(off, start)
    End Function

    Private Function ISAFObject_FirstRec() As Boolean Implements ISAFObject.FirstRec
        Return mData.FirstRec
    End Function

    Private Function ISAFObject_LastRec() As Boolean Implements ISAFObject.LastRec
        Return mData.LastRec
    End Function

    Private Function ISAFObject_PrevRec() As Boolean Implements ISAFObject.PrevRec
        Return mData.PrevRec
    End Function

    Private Function ISAFObject_NextRec() As Boolean Implements ISAFObject.NextRec
        Return mData.NextRec
    End Function

    Private ReadOnly Property ISAFObject_Count As Integer Implements ISAFObject.Count
        Get
            Return mData.Count
        End Get
    End Property

    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function

    Public Function ISAFObject_Find(vFind As String, Optional direction As SAFFindDirectionEnum = SAFFindDirectionEnum.kSAFFindFirst) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function

    Public Function ISAFObject_ChangeStructure(newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function

    Public ReadOnly Property ISAFObject_LinkProperty As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    Public Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        ' The defaults (-1 rows, no start, no field list) are passed through, so their meaning is
        ' decided by the inner object.
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields As ISAFFields Implements ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields()
        End Get
    End Property

    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal value As Object)
            ' Objects other than strings are assigned by reference through the property setter.
            ' Strings and value types are assigned by value, either with let_Field or along the
            ' dotted path.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Field(pIndex) = value
            Else
                ' A name containing a dot addresses a field of a linked child object. For
                ' "GRTERMPAYMENT.NAME", dotPos is 14, objName is "GRTERMPAYMENT" and Field is
                ' "NAME". Only the first dot splits, so "A.B.C" gives objName "A" and Field "B.C".
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    ' The use-parent-connection attribute is set on the inner object before the
                    ' child is fetched and is not reset afterwards.
                    mData.let_Attributes(ISAFObjectAttributeEnum.kSAFAttObjUseParentConnect, True)
                    Dim dotPos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                    Dim objName As String = Left(pIndex, dotPos - 1)
                    Dim Field As String = Mid(pIndex, dotPos + 1)
                    ' Reading the link field yields the child object, and the value is then
                    ' assigned on the child by field name.
                    Dim childObject As ISAFObject = mData.Field(objName)
                    childObject.Field(Field) = value
                Else
                    mData.let_Field(pIndex, value)
                End If
            End If
        End Set
    End Property

    Public Property ISAFObject_Order As String Implements ISAFObject.Order
        Get
            ' Order, Filter, Query, Bookmark and Tag live on the inner object only; this class
            ' keeps no copy.
            ISAFObject_Order = mData.Order
        End Get
        Set(ByVal Value As String)
            mData.Order = Value
        End Set
    End Property

    Public Property ISAFObject_Filter As String Implements ISAFObject.Filter
        Get
            ISAFObject_Filter = mData.Filter
        End Get
        Set(ByVal Value As String)
            mData.Filter = Value
        End Set
    End Property

    Public Property ISAFObject_Query As String Implements ISAFObject.Query
        Get
            Return mData.Query
        End Get
        Set(ByVal Value As String)
            ' Assigning here overrides the SELECT set in InitFields.
            mData.Query = Value
        End Set
    End Property

    Private ReadOnly Property ISAFObject_BOF As Boolean Implements ISAFObject.BOF
        Get
            ISAFObject_BOF = mData.BOF
        End Get
    End Property

    Private ReadOnly Property ISAFObject_EOF As Boolean Implements ISAFObject.EOF
        Get
            ISAFObject_EOF = mData.EOF
        End Get
    End Property

    Public Property ISAFObject_BookMark() As Object Implements ISAFObject.Bookmark
        Get
            ISAFObject_BookMark = mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' A few attributes are answered here. All others go to the inner object, for both get
            ' and set.
            Select Case index
                ' A fresh params collection is built on each call, describing the clustered,
                ' primary, secondary and unique indexes. Its entries mirror the IndexType and
                ' attributes set in InitFields, so a change to one needs the same change to the
                ' other.
                Case ISAFObjectAttributeEnum.kSAFAttClusteredField
                    Dim lParams As ISAFParams
                    lParams = mSAFConnect.Parent.newISAFParams

                    'Llenar la coleccion de parametros
                    ParamsValue(lParams, "Clustered") = "ID"

                    ' Lista de las llaves primarias del objeto.
                    ParamsValue(lParams, "Primary") = "ID"

                    ' I_GRCompanyPriceCat_NAME Vector con los campos asociados al Indice.
                    ParamsValue(lParams, "I_GRCompanyPriceCat_NAME", "Field_1") = "NAME"

                    ' U_GRCompanyPriceCat_DXCODE Define el campo DXCODE que no se debe duplicar
                    ' dentro del objeto.
                    ParamsValue(lParams, "U_GRCompanyPriceCat_DXCODE", "Unique") = True

                    ' U_GRCompanyPriceCat_DXCODE Vector con los campos asociados al Indice.
                    ParamsValue(lParams, "U_GRCompanyPriceCat_DXCODE", "Field_1") = "DXCODE"

                    ' U_GRCompanyPriceCat_CODE Define el campo CODE que no se debe duplicar
                    ' dentro del objeto.
                    ParamsValue(lParams, "U_GRCompanyPriceCat_CODE", "Unique") = True

                    ' U_GRCompanyPriceCat_CODE Vector con los campos asociados al Indice.
                    ParamsValue(lParams, "U_GRCompanyPriceCat_CODE", "Field_1") = "CODE"

                    ' I_GRCompanyPriceCat_IDGRPRICELIST Vector con los campos asociados al Indice.
                    ParamsValue(lParams, "I_GRCompanyPriceCat_IDGRPRICELIST", "Field_1") = "IDGRPRICELIST"

                    Return lParams
                Case ISAFObjectAttributeEnum.kSAFAttUniqueIndexes
                    ' Bounds of 2 give a 3 by 3 array in which each row holds a linked object
                    ' name, its linking column and a flag. The rows match the three mandatory link
                    ' fields GRCOMPANY, PCATPCOMPANY and GRPRICECATREL.
                    Dim lLinks(2, 2) As Object
                    lLinks(0, 0) = "GRCompany"
                    lLinks(0, 1) = "IDGRCOMPANYPRICECAT"
                    lLinks(0, 2) = True
                    lLinks(1, 0) = "GRCompany"
                    lLinks(1, 1) = "IDGRCOMPANYPRICECATP"
                    lLinks(1, 2) = True
                    lLinks(2, 0) = "GRPriceCatRel"
                    lLinks(2, 1) = "IDGRCOMPANYPRICECAT"
                    lLinks(2, 2) = False
                    Return lLinks
                Case ISAFObjectAttributeEnum.kSAFAttErrorDescription
                    ' Returns the message of the last failed IsValid or Update.
                    Return mErrorDescription
                ' The group and Sys2XML answers are fixed at False, whatever the inner object
                ' holds.
                Case ISAFObjectAttributeEnum.kSAFAttGroupObject
                    Return False
                Case ISAFObjectAttributeEnum.kSAFAttSys2XMLData
                    Return False
                Case ISAFObjectAttributeEnum.kSAFAttErrorID
                    ' A fixed error ID is returned, whatever the last error was.
                    Return 3009
                Case Else
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal value As Object)
            ' Uses the same split as the Field setter: non-string objects by reference, everything
            ' else by value. Setting kSAFAttErrorDescription here reaches only the inner object,
            ' while the getter returns mErrorDescription.
            If IsReference(value) AndAlso Not TypeOf value Is String Then
                mData.Attributes(index) = value
            Else
                mData.let_Attributes(index, value)
            End If
        End Set
    End Property

    Public Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            ' Tag is kept on the inner object.
            ISAFObject_Tag = mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property
#End Region


#Region "Events Interface Implementation"

#End Region

#Region "Public Functions"

    Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal Value As ISAFConnect)
            ' The first assignment builds the inner object, sets this instance as its Parent,
            ' gives it the same connection and defines its fields. Later assignments only replace
            ' mSAFConnect, which IsValid, Execute and Update then use, while the inner object
            ' keeps the connection it received first.
            mSAFConnect = Value
            If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect
                InitFields()
            End If
        End Set
    End Property

    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            ' This is the parent of the wrapper itself and is separate from mData.Parent, which
            ' SAFConnect sets to this instance.
            Return mParent
        End Get
        Set(ByVal Value As ISAFObject)
            mParent = Value
        End Set
    End Property

#End Region

End Class
