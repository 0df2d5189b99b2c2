' Holds the bank-account business object. It wraps a generic data object obtained from the
' connection and adds a field schema, validation, code defaults on save and three custom commands.
' The host must assign SAFConnect first: that setter creates mData, links it back to this object
' and runs InitFields, and nearly every other member simply forwards to mData. Execute handles
' AfterUpdate, AggregateRecords and UpdateTableStruc itself and passes any other command name to
' mData. IsValid leaves its message in mErrorDescription, which callers read back through
' Attributes(SAFERRORDESCRIPTION).
Option Compare Text
Option Strict Off
Option Explicit On

Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

''' <summary>
''' COM registration: with ClassInterfaceType.None, COM clients reach this class only through
''' ISAFObject, its default interface, so public methods such as AggregateRecords are reached from
''' there through Execute by name.
''' </summary>
<System.Runtime.InteropServices.ProgId("GRBankAccount_NET.GRBankAccount"), System.Runtime.InteropServices.ComDefaultInterface(GetType(SAFTypeLibNET.ISAFObject)), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), System.Runtime.InteropServices.ComVisible(True)> Public Class GRBankAccount
	'----- SAF DECLARATIONS ----------------------------------------------------------------
	Implements SAFTypeLibNET.ISAFObject
	''' <summary>
	''' Connection set through the SAFConnect property. It supplies options, SQL execution, logging,
	''' translation and new parameter objects.
	''' </summary>
	Private mSAFConnect As SAFTypeLibNET.ISAFConnect
	''' <summary>
	''' Generic implementation that does the real record work. It stays Nothing until SAFConnect is
	''' first assigned, so any member used before that fails on a null reference.
	''' </summary>
	Private mData As SAFTypeLibNET.ISAFObject
	''' <summary>
	''' Stored and returned by the Parent property only; no other member of this class reads it.
	''' </summary>
	Private mParent As SAFTypeLibNET.ISAFObject
    ''' <summary>
    ''' Last validation message. IsValid writes it and Attributes(SAFERRORDESCRIPTION) returns it.
    ''' It is never cleared, so after a successful check it still holds the previous failure's text.
    ''' </summary>
    Private mErrorDescription As String = ""
	'---------------------------------------------------------------------------------------
	
	'----- SAF CODE ------------------------------------------------------------------------
	Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements SAFTypeLibNET.ISAFObject.IsValid
		Get
            ' The checks run in a fixed order and stop at the first failure. A failure reported by
            ' the generic object comes first, and its own message is copied so callers see a
            ' single error source.
            If Not mData.IsValid Then mErrorDescription = mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFERRORDESCRIPTION) : ISAFObject_IsValid = False : Exit Property
            ' With no current record there is nothing to check, so an empty or exhausted set
            ' counts as valid.
            If mData.EOF Then ISAFObject_IsValid = True : Exit Property
            ' Null and empty string are both rejected. The message is the translated field name
            ' followed by the translated "must have a value" text, both produced by Translate with
            ' the same two language arguments.
            If IsDBNull(mData.Field("Code")) OrElse mData.Field("Code") = "" Then mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFTypeLibNET.SAFLanguageEnum.LANG2, SAFTypeLibNET.SAFLanguageEnum.LANG1) + mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFTypeLibNET.SAFLanguageEnum.LANG2, SAFTypeLibNET.SAFLanguageEnum.LANG1) : ISAFObject_IsValid = False : Exit Property
            If IsDBNull(mData.Field("BankAccNo")) OrElse mData.Field("BankAccNo") = "" Then mErrorDescription = mSAFConnect.Parent.Translate("BankAccNo", SAFTypeLibNET.SAFLanguageEnum.LANG2, SAFTypeLibNET.SAFLanguageEnum.LANG1) + mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFTypeLibNET.SAFLanguageEnum.LANG2, SAFTypeLibNET.SAFLanguageEnum.LANG1) : ISAFObject_IsValid = False : Exit Property
            ' The empty Then branch is deliberate. When the account belongs to the company named
            ' by the Owner/GRCompany option and ShowInReport is false, no bank is required. In
            ' every other case IDGRBank must be non-zero. For example, IDGRCompany = 5, Owner
            ' option = 5 and ShowInReport false passes even with IDGRBank = 0. With Option Strict
            ' Off these field comparisons are late-bound.
            If (mData.Field("IDGRCompany") = mSAFConnect.GetOption(0, "Owner", "GRCompany", 0, False)) And (Not CBool(mData.Field("ShowInReport"))) Then
            ElseIf mData.Field("IDGRBank") = 0 Then
                ' Same message pattern as the required-text checks, using the translated GRBank
                ' label.
                mErrorDescription = mSAFConnect.Parent.Translate("GRBank", SAFTypeLibNET.SAFLanguageEnum.LANG2, SAFTypeLibNET.SAFLanguageEnum.LANG1) + mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFTypeLibNET.SAFLanguageEnum.LANG2, SAFTypeLibNET.SAFLanguageEnum.LANG1) : ISAFObject_IsValid = False : Exit Property
            End If
            ' Reached only when every check above has passed.
            ISAFObject_IsValid = True
		End Get
	End Property
	
	''' <summary>
	''' Fills in defaults on the current record, bumps the owning company's timestamp, and then
	''' saves through the generic object. The save result becomes this function's result.
	''' </summary>
	Private Function ISAFObject_Update() As Boolean Implements SAFTypeLibNET.ISAFObject.Update
		With mData
            ' Number of Bank Account as Code is too long key unless enough disk space is given
			If .Field("Code") = "" Then
				' Reseeds the generator from the system timer so each run draws a different
				' sequence.
				Randomize()
				Dim RndNumber As String
				' Rnd returns a value in [0, 1), so Int(99999 * Rnd() + 1) always lies in
				' 1..99999. Format pads it to five digits: for example, Rnd = 0.0004 gives
				' Int(40.9996) = 40, then "00040", so the code becomes BankAccNo & "_00040".
				RndNumber = Format(Int((99999 * Rnd()) + 1), "00000")
				' A generated code looks like "<BankAccNo>_00040". The suffix lets records that
				' share the same BankAccNo still get different codes.
				.Field("Code") = .Field("BankAccNo") & "_" & RndNumber
			End If
			' This runs after Code has been filled, so an empty DXCode takes the newly generated
			' code rather than an empty one.
			If .Field("DXCode") = "" Then .Field("DXCode") = .Field("Code")
			' Stamps the save time on the account record itself. The statement below does the same
			' for the owning company row.
			.Field("TS") = Now()
            ' When a Bank Account is updated, update also for faster AMS record reading
            If mData.Field("IDGRCompany") <> 0 Then mSAFConnect.ExecuteSQL("UPDATE GRCompany SET TS = " & SQLDate(Now, True, True) & " WHERE ID = " & CStr(mData.Field("IDGRCompany")), SAFTypeLibNET.SQLExecuteEnum.SQLEXECUTE)
        End With
		' The function returns whatever the underlying save reports.
		ISAFObject_Update = mData.Update
	End Function
	
    ''' <summary>
    ''' Handled here, so Execute("AfterUpdate") never reaches mData. It returns Nothing and does no
    ''' work.
    ''' </summary>
    Public Function AfterUpdate(ByRef Params As SAFParamsTypeLib.ISAFParams)  ' Rev. 4.8.17 & 7.5.30
        Return Nothing
    End Function

	''' <summary>
	''' Runs AggrRec once for each non-zero ID listed under the "ID" parameter group. It logs the
	''' result only when every call succeeded and the audit level for this type is LOGALLMSGS. The
	''' result is True only on full success.
	''' </summary>
	Public Function AggregateRecords(ByRef Params As SAFParamsTypeLib.ISAFParams) ' versions 1.4.8, 4.0.0
		' Holds each ID read from the parameter list. A value of zero is skipped, not passed on.
		Dim targetID As Integer
		Dim objGRBankAccount As SAFTypeLibNET.ISAFObject
		' Starts True so that an empty ID list counts as success.
		Dim ok As Boolean = True
		Dim parTarget As SAFParamsTypeLib.ISAFParams
		' Each child of the "ID" group is one target. Execute's pID shortcut produces exactly one
		' such child, at key "1".
		For Each parTarget In ParamsObject(Params, "ID")
			targetID = ParamsValue(parTarget, "")
			If targetID <> 0 Then
				' And, not AndAlso, so AggrRec still runs for every later target after one has
				' failed. One failure still makes ok False for good.
				ok = ok And AggrRec(mData, targetID, Params)
			End If
		Next
		If ok Then
			' Logging is optional. It happens only when the audit setting for this object type,
			' read from the REGISTER category, asks for all messages.
			If mSAFConnect.GetAudit(0, "REGISTER", Me.ISAFObject_SAFType, 0, SAFTypeLibNET.LogTypeEnum.LOGALLMSGS) = SAFTypeLibNET.LogTypeEnum.LOGALLMSGS Then
				Dim targetText As String = CStr(ParamsValue(Params, "TargetID"))
				' Non-numeric input is replaced by "0" before CLng, so the SQL below always
				' receives a number. For example, "12a" becomes "0" and the lookup finds no row.
				If Not IsNumeric(targetText) Then targetText = "0"
				' Loads only the Code column of the target record, for use in the log text.
				objGRBankAccount = mSAFConnect.Parent.InitObject("SELECT Code FROM " & Me.ISAFObject_SAFType & " WHERE ID=" & CStr(CLng(targetText)), "", "", "", SAFTypeLibNET.SAFRecordSetType.SAFAggregate)
				With objGRBankAccount
					If Not .EOF Then
						' A log entry is written only when the target row exists.
						mSAFConnect.WriteLog(SAFTypeLibNET.LogActionEnum.LOGUPDATE, Me.ISAFObject_SAFType, ParamsValue(Params, "TargetID"), Me.ISAFObject_SAFType & " Aggregated/Updated", .Field("Code"), 0)
					End If
				End With
				' Releases the lookup object once the log entry is done.
				objGRBankAccount = Nothing
			End If
			' If any target failed, this assignment is skipped and the function returns its
			' default value.
			AggregateRecords = True
		End If
	End Function
	
    ' Version 7.5.25
    Public Function UpdateTableStruc(ByRef pParams As SAFParamsTypeLib.ISAFParams)
        ' Structure-change marker read from the options. A value of zero skips both conditional
        ' steps below.
        Dim LastStrucChange As Integer  'Added in Version 7.2.44
        LastStrucChange = mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0, False)
        ' Runs only when the stored marker is non-zero and below this threshold, and only for the
        ' "Update_StoredProcs" action. Option Compare Text makes the action-name comparison
        ' case-insensitive.
        If (LastStrucChange <> 0) And (LastStrucChange < 41565) Then
            If ParamsValue(pParams, "Action") = "Update_StoredProcs" Then
                ' Inserts a PrevStrucChange option row. It is a plain insert, so running this step
                ' again adds another row.
                mSAFConnect.ExecuteSQL("insert into SAFOption (Category, Name, OptValue)" & vbCrLf & "values (N'Database', N'PrevStrucChange', '41565')", SAFTypeLibNET.SQLExecuteEnum.SQLEXECUTE)
            End If
        End If
        ' A second, higher threshold. This block runs for the "Update_View" action.
        If (LastStrucChange <> 0) And (LastStrucChange < 41592) Then
            If ParamsValue(pParams, "Action") = "Update_View" Then
                ' Resets every account first, so the next statement only has to mark the rows that
                ' should be set.
                mSAFConnect.ExecuteSQL("update GRBankAccount set ForeignAccount=0", SAFTypeLibNET.SQLExecuteEnum.SQLEXECUTESILENT)
                ' Sets ForeignAccount = 1 where the first two characters of BankAccNo are not in
                ' the listed prefixes. A NULL BankAccNo makes the NOT IN test unknown in SQL, so
                ' such rows keep the 0 set above.
                mSAFConnect.ExecuteSQL("update GRBankAccount" & vbCrLf & "set ForeignAccount=1" & vbCrLf & "where not left(BankAccNo,2) in (N'AL',N'AD',N'AT',N'BE',N'BA',N'BG',N'HR',N'CY',N'CZ',N'DK',N'EE',N'FO',N'FI',N'FR',N'GE',N'DE',N'GI',N'GR',N'GL',N'HU',N'IS',N'IE',N'IT',N'LV',N'LI',N'LT',N'LU',N'MK',N'MT',N'MD',N'MC',N'ME',N'NL',N'NO',N'PL',N'PT',N'RO',N'SM',N'RS',N'SK',N'SI',N'ES',N'SE',N'CH',N'UA',N'GB')", SAFTypeLibNET.SQLExecuteEnum.SQLEXECUTE)
            End If
        End If
        ' Always runs after the conditional steps, so the generic object performs its own
        ' structure update whatever the marker value is.
        mData.Execute("UpdateTableStruc", pParams, 0)
    End Function

    ''' <summary>
    ''' Command dispatcher. Because params is ByRef, a parameter object created here is also visible
    ''' to the caller afterwards.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As SAFParamsTypeLib.ISAFParams = Nothing, Optional ByVal pID As Integer = 0) As Object Implements SAFTypeLibNET.ISAFObject.Execute
        If (params Is Nothing) Then
            ' A missing params argument is replaced by an empty set, so the handlers never receive
            ' Nothing.
            params = mSAFConnect.Parent.newISAFParams()
            If (pID <> 0) Then
                ' The shortcut ID is stored as child "1" of group "ID". For example,
                ' Execute("AggregateRecords", Nothing, 42) makes AggregateRecords process target
                ' 42.
                ParamsValue(params, "ID", "1") = pID
            End If
        End If
		' Option Compare Text makes these matches case-insensitive, so "aggregaterecords" also
		' selects the local handler.
		Select Case name
            Case "AfterUpdate" : Return AfterUpdate(params)    ' Rev. 4.8.17 & 7.5.30
            Case "AggregateRecords" : Return AggregateRecords(params) ' versions 1.4.8, 4.0.0
            Case "UpdateTableStruc" : Return UpdateTableStruc(params)      ' Version 7.5.25
		End Select
		' Reached only for names not handled above, because each Case returns.
		ISAFObject_Execute = mData.Execute(name, params, 0)
	End Function
	
	''' <summary>
	''' Rebuilds the field list from scratch. Scalar columns are defined first, then object links.
	''' Link fields that hold a single record find it by matching "ID=&lt;?&gt;" against the local
	''' ID column named in LinkProperty.Value. Collection links reverse the direction: the other
	''' table's column is matched against this record's ID.
	''' </summary>
	Private Sub InitFields()
		Dim Field As SAFTypeLibNET.ISAFField
		With mData.Fields
			' Clearing first means calling this again never duplicates definitions.
			.Clear()
			
			Field = .newField
			With Field
				.Name = "ID"
				.FType = SAFTypeLibNET.SAFDataType.SAFINTEGER
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFAUTOINCREMENT) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFSYSTEMFIELD) = True
                ' Keep the index types here consistent with the ALLINDEXES list in the Attributes
                ' getter, which describes the same indexes by name.
                .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFPRIMARY ' Rev. 7.5.39
            End With
			.Add(Field)
			
			Field = .newField
			With Field
				.Name = "SYS_FLAGS"
				.FType = SAFTypeLibNET.SAFDataType.SAFLONG
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFSYSTEMFIELD) = True
			End With
			.Add(Field)
			
			Field = .newField
			With Field
				.Name = "RECORD_STATE"
				.FType = SAFTypeLibNET.SAFDataType.SAFSTRING
				.Size = 1
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFVOLATILE) = True
			End With
			.Add(Field)
			
			Field = .newField
			With Field
				.Name = "BANKACCNO"
				.FType = SAFTypeLibNET.SAFDataType.SAFSTRING
				.Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFREQUIRED) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFVOLATILE) = True
				.IndexType = SAFTypeLibNET.IndexTypeEnum.SAFINDEX
			End With
			.Add(Field)
			
			Field = .newField
			With Field
				.Name = "BANKACCNOIN"
				.FType = SAFTypeLibNET.SAFDataType.SAFSTRING
				.Size = 35
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFVOLATILE) = True
			End With
			.Add(Field)
			
			Field = .newField
			With Field
                .Name = "CODE"
                .FType = SAFTypeLibNET.SAFDataType.SAFSTRING
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFREQUIRED) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFVOLATILE) = True
                ' The unique index on CODE is what the generated "_NNNNN" suffix in Update works
                ' with.
                .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFUNIQUE    ' Version 7.5.25
            End With
			.Add(Field)
			
			Field = .newField
			With Field
                .Name = "CONTRACTID"
                .FType = SAFTypeLibNET.SAFDataType.SAFSTRING
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFREQUIRED) = True  ' Must be unique if is not empty
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFVOLATILE) = True
            End With
			.Add(Field)
			
			Field = .newField
			With Field
                .Name = "DXCODE"
                .FType = SAFTypeLibNET.SAFDataType.SAFSTRING
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFREQUIRED) = True  ' Must be unique if is not empty
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFVOLATILE) = True
                ' DXCODE also carries a unique index. Update copies Code into it when it is empty.
                .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFUNIQUE
            End With
			.Add(Field)
			
			Field = .newField
            With Field
                .Name = "FOREIGNACCOUNT"
                .FType = SAFTypeLibNET.SAFDataType.SAFBOOLEAN
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFVOLATILE) = True
            End With
			.Add(Field)
			
			Field = .newField
            With Field
                .Name = "FOREIGNFILEFORMAT"
                .FType = SAFTypeLibNET.SAFDataType.SAFBOOLEAN
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFVOLATILE) = True
            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "IBAN"
                .FType = SAFTypeLibNET.SAFDataType.SAFSTRING
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFREQUIRED) = True  ' Must be unique if is not empty
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFVOLATILE) = True
            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "ISDEFAULT"
                .FType = SAFTypeLibNET.SAFDataType.SAFBOOLEAN
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFVOLATILE) = True
            End With
            .Add(Field)
			
			Field = .newField
			With Field
                .Name = "NAME"
                .FType = SAFTypeLibNET.SAFDataType.SAFSTRING
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFREQUIRED) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFVOLATILE) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFINDEX
            End With
			.Add(Field)
			
            Field = .newField
            With Field
                .Name = "PAYERNAME"
                .FType = SAFTypeLibNET.SAFDataType.SAFSTRING
                .Size = 127
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFREQUIRED) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFVOLATILE) = True
            End With
			.Add(Field)
			
			Field = .newField
            With Field
                .Name = "REFERENCENO"
                .FType = SAFTypeLibNET.SAFDataType.SAFSTRING
                .Size = 20
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFVOLATILE) = True
            End With
			.Add(Field)
			
			Field = .newField
			With Field
				.Name = "SHOWINREPORT"
				.FType = SAFTypeLibNET.SAFDataType.SAFBOOLEAN
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFVOLATILE) = True
			End With
			.Add(Field)
			
			Field = .newField
			With Field
				.Name = "TS"
				.FType = SAFTypeLibNET.SAFDataType.SAFDATETIME
				.Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFSYSTEMFIELD) = True
			End With
			.Add(Field)
			
			Field = .newField
			With Field
                .Name = "IDGRCOMPANY"
                .FType = SAFTypeLibNET.SAFDataType.SAFINTEGER
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFSYSTEMFIELD) = True
                ' The IDxxx columns are all marked as system and virtual fields. Each one feeds
                ' the LinkProperty of a matching object field defined further down.
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFVIRTUALFIELD) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFINDEX  ' Version 7.5.21
            End With
			.Add(Field)
			
			Field = .newField
            With Field
                .Name = "IDACCOUNTHOLDER"
                .FType = SAFTypeLibNET.SAFDataType.SAFINTEGER
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFSYSTEMFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFVIRTUALFIELD) = True
            End With
			.Add(Field)
			
			Field = .newField
            With Field
                .Name = "IDGRBANK"
                .FType = SAFTypeLibNET.SAFDataType.SAFINTEGER
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFSYSTEMFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFVIRTUALFIELD) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFINDEX    ' Version 7.5.25
            End With
			.Add(Field)
			
            Field = .newField
            With Field
                .Name = "IDGRCURRENCY"
                .FType = SAFTypeLibNET.SAFDataType.SAFINTEGER
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFSYSTEMFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFVIRTUALFIELD) = True
            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "IDBRACCOUNT"
                .FType = SAFTypeLibNET.SAFDataType.SAFINTEGER
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFSYSTEMFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFVIRTUALFIELD) = True
                .IndexType = SAFTypeLibNET.IndexTypeEnum.SAFINDEX ' Version 7.5.25
            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "IDGRDEPARTMENT"
                .FType = SAFTypeLibNET.SAFDataType.SAFINTEGER
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFSYSTEMFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFVIRTUALFIELD) = True
            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "IDGRDOCSERIESIN"
                .FType = SAFTypeLibNET.SAFDataType.SAFINTEGER
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFSYSTEMFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFVIRTUALFIELD) = True
            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "IDGRDOCSERIESOUT"
                .FType = SAFTypeLibNET.SAFDataType.SAFINTEGER
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFSYSTEMFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFVIRTUALFIELD) = True
            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "IDCORRESPONDENTBANK"
                .FType = SAFTypeLibNET.SAFDataType.SAFINTEGER
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFSYSTEMFIELD) = True
                .Attributes(SAFTypeLibNET.ISAFFieldAttributeEnum.SAFVIRTUALFIELD) = True
            End With
            .Add(Field)

            Field = .newField
			With Field
				.Name = "GRCOMPANY"
				.FType = SAFTypeLibNET.SAFDataType.SAFOBJECT
                .LinkObject = "GRCOMPANY" ' Ver. 4.6.3
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFHOLDMEMBER
				.LinkQuery = "ID=<?>"
				.LinkProperty.Name = "ID"
				' LinkProperty.Value names the local column whose value replaces <?>. For example,
				' IDGRCOMPANY = 7 loads the GRCOMPANY record matching ID=7.
				.LinkProperty.Value = "IDGRCOMPANY"
			End With
			.Add(Field)
			
			Field = .newField
			With Field
				.Name = "ACCOUNTHOLDER"
				.FType = SAFTypeLibNET.SAFDataType.SAFOBJECT
                ' Points at the same company type as GRCOMPANY but is keyed by IDACCOUNTHOLDER, so
                ' the holder can differ from the owning company.
                .LinkObject = "GRCOMPANY" ' Ver. 4.6.3  Changed in Version 7.5.25
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFHOLDMEMBER
				.LinkQuery = "ID=<?>"
				.LinkProperty.Name = "ID"
				.LinkProperty.Value = "IDACCOUNTHOLDER"
			End With
			.Add(Field)
			
			Field = .newField
            With Field
                .Name = "GRBANK"
                .FType = SAFTypeLibNET.SAFDataType.SAFOBJECT
                .LinkObject = "GRBANK" ' Ver. 4.6.3
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFHOLDMEMBER
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                .LinkProperty.Value = "IDGRBANK"
            End With
            .Add(Field)

            Field = .newField
			With Field
				.Name = "GRCURRENCY"
				.FType = SAFTypeLibNET.SAFDataType.SAFOBJECT
                .LinkObject = "GRCURRENCY"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFHOLDMEMBER
				.LinkQuery = "ID=<?>"
				.LinkProperty.Name = "ID"
				.LinkProperty.Value = "IDGRCURRENCY"
			End With
			.Add(Field)
			
            Field = .newField
            With Field
                .Name = "BRACCOUNT"
                .FType = SAFTypeLibNET.SAFDataType.SAFOBJECT
                .LinkObject = "BRACCOUNT"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFHOLDMEMBER
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                .LinkProperty.Value = "IDBRACCOUNT"
            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "GRDEPARTMENT"
                .FType = SAFTypeLibNET.SAFDataType.SAFOBJECT
                .LinkObject = "GRDEPARTMENT"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFHOLDMEMBER
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                .LinkProperty.Value = "IDGRDEPARTMENT"
            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "PARTNERBAGDOC"
                .FType = SAFTypeLibNET.SAFDataType.SAFOBJECT
                .LinkObject = "GDOCUMENT"
                ' Collection link: it loads every GDOCUMENT whose IDPARTNERBACC equals this
                ' account's ID.
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFMULTIMEMBER
                .LinkQuery = "IDPARTNERBACC=<?>"
                .LinkProperty.Name = "IDPARTNERBACC"
                .LinkProperty.Value = "ID"
            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "OWNERBAGDOC"
                .FType = SAFTypeLibNET.SAFDataType.SAFOBJECT
                .LinkObject = "GDOCUMENT"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFMULTIMEMBER
                ' Same pattern as PARTNERBAGDOC, but it matches documents through IDOWNERBACC.
                .LinkQuery = "IDOWNERBACC=<?>"
                .LinkProperty.Name = "IDOWNERBACC"
                .LinkProperty.Value = "ID"
            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "GRDOCSERIESIN"
                .FType = SAFTypeLibNET.SAFDataType.SAFOBJECT
                .LinkObject = "GRDOCSERIES"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFHOLDMEMBER
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                .LinkProperty.Value = "IDGRDOCSERIESIN"
            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "GRDOCSERIESOUT"
                .FType = SAFTypeLibNET.SAFDataType.SAFOBJECT
                .LinkObject = "GRDOCSERIES"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFHOLDMEMBER
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                .LinkProperty.Value = "IDGRDOCSERIESOUT"
            End With
            .Add(Field)

            Field = .newField
            With Field
                .Name = "CORRESPONDENTBANK"
                .FType = SAFTypeLibNET.SAFDataType.SAFOBJECT
                ' A second link to GRBANK, kept separate from GRBANK by its own ID column,
                ' IDCORRESPONDENTBANK.
                .LinkObject = "GRBANK"
                .LinkAttributes = SAFTypeLibNET.LinkAttributeEnum.SAFHOLDMEMBER
                .LinkQuery = "ID=<?>"
                .LinkProperty.Name = "ID"
                .LinkProperty.Value = "IDCORRESPONDENTBANK"
            End With
			.Add(Field)
			
		End With
		
		' The base query loads every column. Order and Filter are forwarded to mData separately.
		mData.Query = "SELECT * FROM GRBANKACCOUNT"
		
	End Sub
	
	''' <summary>
	''' Type name used in the audit lookup, in the AggregateRecords SQL and log text, and by the
	''' framework to identify this object.
	''' </summary>
	Private ReadOnly Property ISAFObject_SAFType() As String Implements SAFTypeLibNET.ISAFObject.SAFType
		Get
			ISAFObject_SAFType = "GRBankAccount"
		End Get
	End Property
	
	''' <summary>
	''' Initialization is left entirely to the generic object, whose fields were defined by
	''' InitFields when SAFConnect was set.
	''' </summary>
	Private Function ISAFObject_Init() As Boolean Implements SAFTypeLibNET.ISAFObject.Init
		ISAFObject_Init = mData.Init
		
	End Function
	
	''' <summary>
	''' Record creation, cancel and delete below pass straight through. Defaults are applied only
	''' later, in Update.
	''' </summary>
	Private Function ISAFObject_AddNew() As Boolean Implements SAFTypeLibNET.ISAFObject.AddNew
		ISAFObject_AddNew = mData.AddNew()
	End Function
	
	Private Function ISAFObject_CancelUpdate() As Boolean Implements SAFTypeLibNET.ISAFObject.CancelUpdate
		ISAFObject_CancelUpdate = mData.CancelUpdate
	End Function
	
	Private Function ISAFObject_Delete() As Boolean Implements SAFTypeLibNET.ISAFObject.Delete
		ISAFObject_Delete = mData.Delete
	End Function
	
	''' <summary>
	''' Moves the cursor by a relative offset, optionally counted from a start position, by
	''' forwarding both arguments unchanged.
	''' </summary>
	Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements SAFTypeLibNET.ISAFObject.Move
		ISAFObject_Move = mData.Move(off, start)
	End Function
	
	''' <summary>
	''' Cursor navigation and Count are passed straight through. EOF after any move is what IsValid
	''' uses to skip its checks.
	''' </summary>
	Private Function ISAFObject_FirstRec() As Boolean Implements SAFTypeLibNET.ISAFObject.FirstRec
		ISAFObject_FirstRec = mData.FirstRec
	End Function
	
	Private Function ISAFObject_LastRec() As Boolean Implements SAFTypeLibNET.ISAFObject.LastRec
		ISAFObject_LastRec = mData.LastRec
	End Function
	
	Private Function ISAFObject_PrevRec() As Boolean Implements SAFTypeLibNET.ISAFObject.PrevRec
		ISAFObject_PrevRec = mData.PrevRec
	End Function
	
	Private Function ISAFObject_NextRec() As Boolean Implements SAFTypeLibNET.ISAFObject.NextRec
		ISAFObject_NextRec = mData.NextRec
	End Function
	
	Private ReadOnly Property ISAFObject_Count() As Integer Implements SAFTypeLibNET.ISAFObject.Count
		Get
			ISAFObject_Count = mData.Count
		End Get
	End Property
	
    ''' <summary>
    ''' All three flags pass through unchanged. By default linked member objects are requeried but
    ''' not deeply.
    ''' </summary>
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements SAFTypeLibNET.ISAFObject.Requery
        ISAFObject_Requery = mData.Requery(memberQuery, deep, localQuery)
    End Function

    ''' <summary>
    ''' The search text and direction go unchanged to mData. By default the search runs forward.
    ''' </summary>
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFTypeLibNET.SAFFindDirectionEnum = SAFTypeLibNET.SAFFindDirectionEnum.SAFNEXT) As Boolean Implements SAFTypeLibNET.ISAFObject.Find
        ISAFObject_Find = mData.Find(vFind, direction)
    End Function

    ''' <summary>
    ''' Structure changes are delegated to the generic object.
    ''' </summary>
    Private Function ISAFObject_ChangeStructure(ByVal newFields As SAFTypeLibNET.ISAFFields) As Boolean Implements SAFTypeLibNET.ISAFObject.ChangeStructure
        ISAFObject_ChangeStructure = mData.ChangeStructure(newFields)
    End Function

    Private ReadOnly Property ISAFObject_LinkProperty() As SAFTypeLibNET.ISAFProperty Implements SAFTypeLibNET.ISAFObject.LinkProperty
        Get
            ISAFObject_LinkProperty = mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' The defaults ask for all rows (-1) from the current position, including bookmarks.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements SAFTypeLibNET.ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function

    Private ReadOnly Property ISAFObject_Fields() As SAFTypeLibNET.ISAFFields Implements SAFTypeLibNET.ISAFObject.Fields
        Get
            ISAFObject_Fields = mData.Fields
        End Get
    End Property

    ''' <summary>
    ''' Reading a field is a direct pass-through. Writing a field can also target a field of a
    ''' linked member through a dotted name.
    ''' </summary>
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements SAFTypeLibNET.ISAFObject.Field
		Get
			ISAFObject_Field = mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)

            ' Object values, meaning references other than strings, are always assigned to the
            ' named field as they are, even when the name contains a dot.
            If IsReference(Value) AndAlso TypeOf Value Is String = False Then
                mData.Field(pIndex) = Value
            ElseIf InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                ' Switches on load-on-demand before reading the member field, so that the linked
                ' object is fetched when it is accessed.
                mData.Attributes(SAFTypeLibNET.ISAFObjectAttributeEnum.SAFLOADONDEMAND) = True
                Dim pos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                ' The split is at the first dot only. For "GRBANK.CODE", pos = 7, so the member is
                ' "GRBANK" and the field "CODE". With "A.B.C", the member receives "B.C".
                Dim objMember As SAFTypeLibNET.ISAFObject = mData.Field(Left(pIndex, pos - 1))
                objMember.Field(Mid(pIndex, pos + 1)) = Value
            Else
                mData.Field(pIndex) = Value
            End If
		End Set
	End Property
	
    ''' <summary>
    ''' Sort order is held entirely by the generic object.
    ''' </summary>
    Private Property ISAFObject_Order() As String Implements SAFTypeLibNET.ISAFObject.Order
		Get
			ISAFObject_Order = mData.Order
		End Get
		Set(ByVal Value As String)
			mData.Order = Value
		End Set
	End Property
	
    ''' <summary>
    ''' The filter is likewise stored only in mData.
    ''' </summary>
    Private Property ISAFObject_Filter() As String Implements SAFTypeLibNET.ISAFObject.Filter
		Get
			ISAFObject_Filter = mData.Filter
		End Get
		Set(ByVal Value As String)
			mData.Filter = Value
		End Set
	End Property
	
    ''' <summary>
    ''' Replaces the SELECT set by InitFields. The new text takes effect when mData next loads.
    ''' </summary>
    Private Property ISAFObject_Query() As String Implements SAFTypeLibNET.ISAFObject.Query
		Get
			ISAFObject_Query = mData.Query
		End Get
		Set(ByVal Value As String)
			mData.Query = Value
		End Set
	End Property
	
    ''' <summary>
    ''' Cursor boundary flags come straight from mData.
    ''' </summary>
    Private ReadOnly Property ISAFObject_BOF() As Boolean Implements SAFTypeLibNET.ISAFObject.BOF
		Get
			ISAFObject_BOF = mData.BOF
		End Get
	End Property
	
    Private ReadOnly Property ISAFObject_EOF() As Boolean Implements SAFTypeLibNET.ISAFObject.EOF
		Get
			ISAFObject_EOF = mData.EOF
		End Get
	End Property
	
    ''' <summary>
    ''' Bookmarks are opaque values owned by mData. Set one only with a value previously read here.
    ''' </summary>
    Private Property ISAFObject_Bookmark() As Object Implements SAFTypeLibNET.ISAFObject.Bookmark
		Get
			ISAFObject_Bookmark = mData.Bookmark
		End Get
		Set(ByVal Value As Object)
			mData.Bookmark = Value
		End Set
	End Property
	
    ''' <summary>
    ''' A few attributes are answered here and all others go to mData. The ALLINDEXES names and
    ''' columns mirror the IndexType settings in InitFields.
    ''' </summary>
    Private Property ISAFObject_Attributes(ByVal index As SAFTypeLibNET.ISAFObjectAttributeEnum) As Object Implements SAFTypeLibNET.ISAFObject.Attributes
		Get
			Dim ParObjects As SAFParamsTypeLib.ISAFParams
			Dim Relations(,) As Object
			
			Select Case index
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFALLINDEXES
					ParObjects = mSAFConnect.Parent.newISAFParams
					ParamsValue(ParObjects, "Clustered") = "ID"
					ParamsValue(ParObjects, "Primary") = "ID"
                    ParamsValue(ParObjects, "I_GRBankAccount_BANKACCNO", "Field_1") = "BANKACCNO"
                    ParamsValue(ParObjects, "U_GRBankAccount_CODE", "Unique") = True
                    ParamsValue(ParObjects, "U_GRBankAccount_CODE", "Field_1") = "CODE"
                    ParamsValue(ParObjects, "U_GRBankAccount_DXCODE", "Unique") = True
                    ParamsValue(ParObjects, "U_GRBankAccount_DXCODE", "Field_1") = "DXCODE"
                    ParamsValue(ParObjects, "I_GRBankAccount_NAME", "Field_1") = "NAME"
                    ParamsValue(ParObjects, "I_GRBankAccount_IDGRCOMPANY", "Field_1") = "IDGRCOMPANY"
                    ParamsValue(ParObjects, "I_GRBankAccount_IDGRBANK", "Field_1") = "IDGRBANK"
                    ParamsValue(ParObjects, "I_GRBankAccount_IDBRACCOUNT", "Field_1") = "IDBRACCOUNT"
                    ISAFObject_Attributes = ParObjects
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFNEEDRELATIONSHIPS
                    ' The array has 8 rows (0..7) and 3 columns: table name, referencing column,
                    ' and a Boolean flag for each relationship.
                    Relations = New Object(7, 2) {}
                    Relations(0, 0) = "GDocument" : Relations(0, 1) = "IDPARTNERBACC" : Relations(0, 2) = True
                    Relations(1, 0) = "GDocument" : Relations(1, 1) = "IDOWNERBACC" : Relations(1, 2) = True
                    Relations(2, 0) = "SAFUser" : Relations(2, 1) = "IDGRBANKACCOUNT" : Relations(2, 2) = True
                    Relations(3, 0) = "VPPassbook" : Relations(3, 1) = "IDGRBANKACCOUNT" : Relations(3, 2) = False
                    Relations(4, 0) = "VPTelebank" : Relations(4, 1) = "IDGRBANKACCOUNT" : Relations(4, 2) = False
                    Relations(5, 0) = "VPTelebankRow" : Relations(5, 1) = "IDGRBANKACCOUNT" : Relations(5, 2) = False
                    Relations(6, 0) = "VBalanceBank" : Relations(6, 1) = "IDGRBANKACCOUNT" : Relations(6, 2) = True
                    Relations(7, 0) = "GRCompany" : Relations(7, 1) = "IDOWNERBACC" : Relations(7, 2) = True
                    ISAFObject_Attributes = Relations
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFERRORDESCRIPTION
					' Returns the message saved by the most recent failed IsValid check.
					ISAFObject_Attributes = mErrorDescription
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFMDIINTERFACE
					ISAFObject_Attributes = True
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFSHORTNAME
					ISAFObject_Attributes = False
				Case SAFTypeLibNET.ISAFObjectAttributeEnum.SAFCOMPONENTVERSION
					ISAFObject_Attributes = 5
				Case Else
					ISAFObject_Attributes = mData.Attributes(index)
			End Select
		End Get
		Set(ByVal Value As Object)
			
			' Both branches perform the same assignment, so every attribute write goes to mData.
			If IsReference(Value) AndAlso TypeOf Value Is String = False Then
				mData.Attributes(index) = Value
			Else
				mData.Attributes(index) = Value
			End If
			
		End Set
	End Property
	
	''' <summary>
	''' Tag storage is kept by mData, not by this object.
	''' </summary>
	Private Property ISAFObject_Tag() As Object Implements SAFTypeLibNET.ISAFObject.Tag
		Get
			ISAFObject_Tag = mData.Tag
		End Get
		Set(ByVal Value As Object)
			mData.Tag = Value
		End Set
	End Property
	
	''' <summary>
	''' Only the first assignment builds mData and its fields. Later assignments replace mSAFConnect
	''' but leave mData with the connection it was given first.
	''' </summary>
	Private Property ISAFObject_SAFConnect() As SAFTypeLibNET.ISAFConnect Implements SAFTypeLibNET.ISAFObject.SAFConnect
		Set(ByVal Value As SAFTypeLibNET.ISAFConnect)
			mSAFConnect = Value
			If mData Is Nothing Then
                mData = mSAFConnect.GetISAFObjectImpl
				' mData needs this object as its parent before InitFields defines the fields.
				mData.Parent = Me
				mData.SAFConnect = mSAFConnect
				InitFields
			End If
		End Set
		Get
			ISAFObject_SAFConnect = mSAFConnect
		End Get
	End Property
	
	''' <summary>
	''' Simple storage. Unlike mData's parent, this value is never set by this object itself.
	''' </summary>
	Private Property ISAFObject_Parent() As SAFTypeLibNET.ISAFObject Implements SAFTypeLibNET.ISAFObject.Parent
		Set(ByVal Value As SAFTypeLibNET.ISAFObject)
			mParent = Value
		End Set
		Get
			ISAFObject_Parent = mParent
		End Get
	End Property
	
End Class
