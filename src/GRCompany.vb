' Wraps a generic inner record object behind the ISAFObject interface for company records, passing
' navigation, fields and persistence to it while adding company rules and operations. SAFConnect
' must be assigned first: that creates the inner object, links it back to this wrapper and builds
' the field and link schema through InitFields. Execute sends the operation names AfterUpdate,
' AggregateRecords, JoinDocuments and UpdateTableStruc to local methods and hands any other name
' to the inner object. JoinDocuments calls JoinCompanyPayments for each nonzero company ID, and
' the two exchange counts through the shared params object. Option Compare Text makes the =
' comparisons and Select Case tests here case-insensitive, operation names included.
Option Compare Text

Imports Mellaria.SAF.SAFTypeLibNET

Imports Mellaria.SAF.SAFParamsTypeLib


''' <summary>
''' These COM interop attributes work together. ClassInterfaceType.None means COM clients get no
''' generated class interface and see ISAFObject as the default interface. The ProgId lets
''' late-bound callers create the class by that string name.
''' </summary>
<System.Runtime.InteropServices.ComDefaultInterface(GetType(ISAFObject)), System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.None), System.Runtime.InteropServices.ProgId("GRCompany_NET.GRCompany"), System.Runtime.InteropServices.ComVisible(True)> _
Public Class GRCompany
    Implements Mellaria.SAF.SAFTypeLibNET.ISAFObject

    ''' <summary>
    ''' Set through the SAFConnect property. It supplies options, user options, audit settings, SQL
    ''' execution, logging and, through its Parent, object creation and translation to the methods
    ''' below.
    ''' </summary>
    Dim mSAFConnect As ISAFConnect

    ''' <summary>
    ''' Created from the connection the first time SAFConnect is set. Nearly every ISAFObject member
    ''' passes through to it, so it stays Nothing, and those members cannot work, until SAFConnect
    ''' has been assigned.
    ''' </summary>
    Dim mData As ISAFObject
    ''' <summary>
    ''' Stored and returned by the Parent property; no other member of the class reads it.
    ''' </summary>
    Dim mParent As ISAFObject

    'To set object error
    Private mErrorDescription As String = ""


    ''' <summary>
    ''' Checks run in a fixed order: the inner object's own field checks, then a pass when there is
    ''' no current record, then the company Code check. On failure the message is left in
    ''' mErrorDescription, which the Attributes getter returns for SAFObjectErrorDescription.
    ''' </summary>
    Private ReadOnly Property ISAFObject_IsValid() As Boolean Implements ISAFObject.IsValid
        Get


            'Check field value
            If Not mData.IsValid Then
                ' The inner message is copied because the Attributes getter answers
                ' SAFObjectErrorDescription from mErrorDescription, not from the inner object.
                mErrorDescription = CStr(mData.Attributes(ISAFObjectAttributeEnum.SAFObjectErrorDescription))
                Return False
            End If

            'Allow delete record
            If mData.EOF Then
                ' With no current record there is no Code to test, so validation succeeds at once.
                Return True
            End If

            ' IsDBNull is tested first and OrElse stops there, because CStr on DBNull throws. A
            ' Code made only of spaces is not equal to the empty string, so it passes.
            If (IsDBNull(mData.Field("Code")) OrElse (CStr(mData.Field("Code")) = "")) Then
                ' The translated field label and the translated error text are joined with no
                ' separator, so any space between them has to come from the translation strings.
                mErrorDescription = mSAFConnect.Parent.Translate("Code", SAFLanguageEnum.SAFErrorMessagesLanguage, SAFLanguageEnum.SAFUserLanguage) + mSAFConnect.Parent.Translate("Err_MustHaveAValue", SAFLanguageEnum.SAFErrorMessagesLanguage, SAFLanguageEnum.SAFUserLanguage)
                Return False
            End If

            ' Reaching this point means the inner checks passed and Code holds text; no other
            ' company field is tested here.
            Return True


        End Get
    End Property



    'Method added for updating client or contractor bank account code after updating company DXCode or Code
    '--------------------------------------------------------------------------------------------------------------------------------------------------
    Public Function AfterUpdate(ByRef Params As ISAFParams)
        ' Refreshes the codes of this company's bank accounts after a save. An account's Code or
        ' DXCode is rewritten when it is empty or still has the generated form ID_BankAccNo. The
        ' new value is the content of the account field named by the DXCode option for
        ' GRBankAccount (Name is passed as that call's default), followed by the company's DXCode.
        ' Example: account ID 7, BankAccNo AB12, Code 7_AB12, option value Name, account Name
        ' Main, company DXCode C01 gives Code MainC01. Returns True on success.
        Dim lSQLCode As String
        Dim lObj As ISAFObject

        ' Any runtime error, such as converting a DBNull field to String, jumps to ErrHandler.
        ' That skips the remaining accounts and leaves the return value as Nothing. UPDATE
        ' statements already run are not undone here.
        On Error GoTo ErrHandler

        ' Only accounts whose IDGRCompany equals the current company's ID are loaded, so the
        ' company record must already have its ID.
        lObj = mSAFConnect.Parent.InitObject("GRBankAccount", "", "IDGRCompany=" & CStr(mData.Field("ID")), "", SAFRecordSetType.SAFAddRowSet)

        While Not lObj.EOF
            ' Under Option Compare Text this test ignores case, so 7_ab12 also counts as the
            ' generated form. Codes typed in any other form are left alone.
            If (CType(lObj.Field("Code"), String) = (CType(lObj.Field("ID"), String) & "_" & CType(lObj.Field("BankAccNo"), String))) Or (CType(lObj.Field("Code"), String) = "") Then
                ' The option returns a field name, not a code. It picks which column of the
                ' account record becomes the prefix.
                lSQLCode = CType(lObj.Field(CType(mSAFConnect.GetOption(0, "DXCode", "GRBankAccount", "Name", False), String)), String)
                ' The company part is read in SQL as C.DXCode through the join on A.IDGRCompany.
                ' It is therefore the value stored in the database when the statement runs, which
                ' is why this work follows the company update. Single quotes in the prefix are
                ' doubled so the value stays inside the N'...' literal.
                mSAFConnect.ExecuteSQL("UPDATE A " & _
                " SET Code=N'" & Replace(lSQLCode, "'", "''") & "'+C.DXCode" & _
                " from GRBankAccount A, GRCompany C" & _
                " WHERE A.ID=" & CType(lObj.Field("ID"), String) & _
                " AND C.ID=A.IDGRCompany", SQLExecuteEnum.SQLExecuteNoOutput)
            End If
            ' DXCode is tested separately, so one pass can rewrite Code, DXCode, both or neither.
            ' Both tests read the values loaded into lObj before either UPDATE ran, so the first
            ' rewrite does not change the outcome of the second test.
            If (CType(lObj.Field("DXCode"), String) = (CType(lObj.Field("ID"), String) & "_" & CType(lObj.Field("BankAccNo"), String))) Or (CType(lObj.Field("DXCode"), String) = "") Then
                lSQLCode = CType(lObj.Field(CType(mSAFConnect.GetOption(0, "DXCode", "GRBankAccount", "Name", False), String)), String)
                mSAFConnect.ExecuteSQL("UPDATE A " & _
                " SET DXCode=N'" & Replace(lSQLCode, "'", "''") & "'+C.DXCode" & _
                " from GRBankAccount A, GRCompany C" & _
                " WHERE A.ID=" & CType(lObj.Field("ID"), String) & _
                " AND C.ID=A.IDGRCompany", SQLExecuteEnum.SQLExecuteNoOutput)
            End If

            ' Moves the account cursor on. The loop ends at EOF, so a company without accounts
            ' does nothing and still returns True.
            lObj.NextRec()

        End While

        lObj = Nothing

        AfterUpdate = True
        Exit Function

' No statement follows the label, so the error path ends the function with its default value
' instead of True.
ErrHandler:
    End Function


    ''' <summary>
    ''' Merges records into a target. Each nonzero ID entry in Params is handed, with the inner
    ''' object, to AggrRec. A failed merge marks the run as failed but does not stop the loop. An
    ''' audit entry is written and True returned only when every call succeeded; otherwise the
    ''' return value stays Nothing. With no ID entries at all the run counts as successful.
    ''' </summary>
    Public Function AggregateRecords(ByRef Params As ISAFParams)
        Dim lTargetID As Integer
        Dim lTargetObj As ISAFObject
        Dim lOK As Boolean
        Dim myParams As ISAFParams

        lOK = True

        ' ParamsObject enumerates the sub-entries stored under ID. Each sub-entry keeps its value
        ' under the empty key, which the next line reads.
        For Each myParams In ServFunctions.SAFServFunctions.ParamsObject(Params, "ID")
            ' CInt throws on a non-numeric entry. Zero entries are skipped and do not affect the
            ' result.
            lTargetID = CInt(ServFunctions.SAFServFunctions.ParamsValue(myParams, ""))
            If lTargetID <> 0 Then
                ' The whole Params object, not the sub-entry, is passed on, so AggrRec also sees
                ' TargetID and any other settings the caller supplied.
                If Not ServFunctions.SAFServFunctions.AggrRec(mData, lTargetID, Params) Then lOK = False
            End If

        Next

        ' If any merge failed, no audit line is written, even for the merges that succeeded.
        If lOK Then
            '-----------------------------------------------------------------------------------
            If mSAFConnect.GetAudit(0, "REGISTER", ISAFObject_SAFType, 0, SAFAuditEnum.SAFAuditFull) = SAFAuditEnum.SAFAuditFull Then
                ' The log needs the audit level for REGISTER on this type to be SAFAuditFull. The
                ' target's Code is read by a snapshot query on the table named by SAFType, which
                ' is GRCompany. TargetID is converted to Integer before it goes into the SQL, so a
                ' non-numeric value throws instead of reaching the query.
                lTargetObj = mSAFConnect.Parent.InitObject("SELECT Code FROM " & ISAFObject_SAFType & " WHERE ID=" & CType(CType(ServFunctions.SAFServFunctions.ParamsValue(Params, "TargetID"), Integer), String), "", "", "", SAFRecordSetType.SAFSnapshot)
                ' If the target row is not found, no log entry is written.
                If Not lTargetObj.EOF Then
                    ' The entry records an update on TargetID, with fixed text built from the type
                    ' name and the target's Code as the document reference.
                    mSAFConnect.WriteLog(LogActionEnum.SAFLogUpdate, ISAFObject_SAFType, CType(ServFunctions.SAFServFunctions.ParamsValue(Params, "TargetID"), Integer), ISAFObject_SAFType & " Aggregated/Updated", CType(lTargetObj.Field("Code"), String), 0)
                End If

                lTargetObj = Nothing
            End If
            '-----------------------------------------------------------------------------------

            AggregateRecords = True

        End If

    End Function

    ''' <summary>
    ''' Runs when the table structure is updated. For the Update_View action it rebuilds the
    ''' Q_CompanyBalance view and, depending on the LastStrucChange option, sets EInvoicePresent on
    ''' every company row. Whatever the action, it then passes the same params to the inner object's
    ''' UpdateTableStruc. No return value is assigned.
    ''' </summary>
    Public Function UpdateTableStruc(ByRef pParams As ISAFParams)
        Dim lLastStrucChange As Integer
        Dim lParams As ISAFParams

        ' The option is read once, before any other work. A value of 0 switches off the
        ' EInvoicePresent step below.
        lLastStrucChange = CType(mSAFConnect.GetOption(0, "Database", "LastStrucChange", 0, False), Integer)


        ' The comparison ignores case, so update_view also triggers the rebuild.
        If CType(ServFunctions.SAFServFunctions.ParamsValue(pParams, "Action"), String) = "Update_View" Then
            ' A fresh params object carries only Name and Select to CreateView, so no entries from
            ' pParams reach the view definition.
            lParams = mSAFConnect.Parent.newISAFParams
            ServFunctions.SAFServFunctions.ParamsValue(lParams, "Name") = "Q_CompanyBalance"
            ' For each company the view sums open amounts in base currency. Debit comes from sales
            ' invoices and outgoing voucher rows, credit from purchase invoices and incoming
            ' voucher rows, each reduced by matching Q_Payment amounts. Documents in state F and
            ' VDBalanceDoc vouchers are skipped, and only voucher rows whose source is their own
            ' voucher count. The left join and isnull keep companies without documents at zero.
            ' Example: a sales invoice of 100 with one payment of 30 gives DebitAmount 70; an
            ' unpaid purchase invoice of 50 gives CreditAmount 50; Balance is 20.
            ServFunctions.SAFServFunctions.ParamsValue(lParams, "Select") = "select C.ID, C.Code, C.Name" & vbCrLf & _
                                vbTab & ", sum(isnull(B.DA,0)) as DebitAmount, sum(isnull(B.CA,0)) as CreditAmount, sum(isnull(B.DA,0))-sum(isnull(B.CA,0)) as Balance" & vbCrLf & _
                                "from GRCompany C" & vbCrLf & _
                                vbTab & "left join (select A.IDPartner, sum(A.TotalAmountBase)-isnull(sum(B.AmountBase),0) as DA, 0 as CA" & vbCrLf & _
                                vbTab & vbTab & vbTab & "from SDInvoice A left join Q_Payment B on A.ID=B.IDSourceDoc" & vbCrLf & _
                                vbTab & vbTab & vbTab & "where A.DocState<>N'F'" & vbCrLf & _
                                vbTab & vbTab & vbTab & "group by A.IDPartner" & vbCrLf & _
                                vbTab & vbTab & vbTab & "union all select A.IDPartner, 0, sum(A.TotalAmountBase)-isnull(sum(B.AmountBase),0)" & vbCrLf & _
                                vbTab & vbTab & vbTab & "from PDInvoice A left join Q_Payment B on A.ID=B.IDSourceDoc" & vbCrLf & _
                                vbTab & vbTab & vbTab & "where A.DocState<>N'F'" & vbCrLf & _
                                vbTab & vbTab & vbTab & "group by A.IDPartner" & vbCrLf & _
                                vbTab & vbTab & vbTab & "union all select A.IDPartner, sum(R.AmountBase)-isnull(sum(B.AmountBase),0), 0" & vbCrLf & _
                                vbTab & vbTab & vbTab & "from VDVoucher A inner join VDVoucherRow R on A.ID=R.IDVDVoucher" & vbCrLf & _
                                vbTab & vbTab & vbTab & vbTab & "left join Q_Payment B on A.ID=B.IDSourceDoc" & vbCrLf & _
                                vbTab & vbTab & vbTab & "where R.IDVDVoucher=R.IDSourceDoc and A.DocState<>N'F' and A.DocName<>N'VDBalanceDoc' and A.IsOutgo<>0" & vbCrLf & _
                                vbTab & vbTab & vbTab & "group by A.IDPartner" & vbCrLf & _
                                vbTab & vbTab & vbTab & "union all select A.IDPartner, 0, sum(R.AmountBase)-isnull(sum(B.AmountBase),0)" & vbCrLf & _
                                vbTab & vbTab & vbTab & "from VDVoucher A inner join VDVoucherRow R on A.ID=R.IDVDVoucher" & vbCrLf & _
                                vbTab & vbTab & vbTab & vbTab & "left join Q_Payment B on A.ID=B.IDSourceDoc" & vbCrLf & _
                                vbTab & vbTab & vbTab & "where R.IDVDVoucher=R.IDSourceDoc and A.DocState<>N'F' and A.DocName<>N'VDBalanceDoc' and A.IsOutgo=0" & vbCrLf & _
                                vbTab & vbTab & vbTab & "group by A.IDPartner) B on C.ID=B.IDPartner" & vbCrLf & _
                                "group by C.ID, C.Code, C.Name"
            ' The view is handed to the connection's CreateView operation, which receives only the
            ' name and the SELECT text.
            mSAFConnect.Execute("CreateView", lParams)
            lParams = Nothing
        End If

        ' Not binds only to (lLastStrucChange = 0). The step therefore runs when the option is non-zero
        ' and below 41646, and only for the Update_View action.
        If Not (lLastStrucChange = 0) And (lLastStrucChange < 41646) Then
            If CType(ServFunctions.SAFServFunctions.ParamsValue(pParams, "Action"), String) = "Update_View" Then
                ' Sets EInvoicePresent on every company row, in line with the True default the
                ' field gets in InitFields. The statement runs with the SQLExecuteNoTransaction
                ' flag.
                mSAFConnect.ExecuteSQL("update GRCompany set EInvoicePresent=1", SQLExecuteEnum.SQLExecuteNoTransaction)
            End If
        End If

        ' Runs last, whatever the action, so the inner object's generic structure update sees the
        ' view already rebuilt.
        mData.Execute("UpdateTableStruc", pParams, 0)
    End Function

    ''' <summary>
    ''' Joins open prepayment and credit rows with sales invoices for each company ID in pParams,
    ''' reporting progress and a summary through an optional callback. Each company is handled by
    ''' JoinCompanyPayments, which returns that company's counts in pParams. The counts are added to
    ''' the totals only when the company had an invoice or voucher counted. A False result stops the
    ''' loop with an error message. The method returns True whenever it runs to the end.
    ''' </summary>
    Public Function JoinDocuments(ByRef pParams As ISAFParams)

        ' Stays Nothing when pParams has no CallBack entry. Every later use of the callback checks
        ' for that, so joining also works without any user interface.
        Dim lCallBack As ISAFCallback
        Dim lCount As Integer
        Dim lCompID As Integer
        Dim lInvCount As Integer
        Dim lVouCount As Integer
        Dim lJoinCount As Integer = 0
        Dim lNote As String
        Dim myParams As ISAFParams

        If pParams.Exists("CallBack") Then
            lCallBack = ServFunctions.SAFServFunctions.ParamsValue(pParams, "CallBack")
            ' The start notification gives the number of ID entries as the total step count. That
            ' number includes zero entries, which are skipped later and report no step.
            lCallBack.Notify(55, enuSAFNotifies.SAFNotifyBeginProcess, "", ServFunctions.SAFServFunctions.ParamsCount(pParams, "ID"))
        End If

        For Each myParams In ServFunctions.SAFServFunctions.ParamsObject(pParams, "ID")
            lCompID = CInt(ServFunctions.SAFServFunctions.ParamsValue(myParams, ""))
            If Not (lCompID = 0) Then
                ' ReturnID is overwritten for each company, so after the loop it holds the last
                ' company processed. The same pParams goes into JoinCompanyPayments, which writes
                ' its counts there.
                ServFunctions.SAFServFunctions.ParamsValue(pParams, "ReturnID") = lCompID
                ' After the call pParams holds only this company's counts, because
                ' JoinCompanyPayments resets them to zero at its start.
                If Not JoinCompanyPayments(pParams, lCompID) Then

                    ' The appended detail is whatever the ErrText entry of pParams holds at this
                    ' moment.
                    If lCallBack IsNot Nothing Then lCallBack.MsgBox(55, _
                    mSAFConnect.Parent.Translate("Err_JoinPrepayments", SAFLanguageEnum.SAFErrorMessagesLanguage, SAFLanguageEnum.SAFUserLanguage) & " " & CType(ServFunctions.SAFServFunctions.ParamsValue(pParams, "ErrText"), String), SAFMsgBoxStyle.SAFMbOK, "", "", 0)
                    ' Leaving here skips the remaining companies. The totals gathered so far are
                    ' still reported below.
                    Exit For
                Else
                    ' A company with nothing counted does not raise lCount. Example: company A
                    ' reports 2 invoices, 1 voucher and 3 joins, company B reports zeros; the
                    ' result is lCount 1, lInvCount 2, lVouCount 1 and lJoinCount 3.
                    If (CInt(ServFunctions.SAFServFunctions.ParamsValue(pParams, "Invoice Count")) > 0) Or (CInt(ServFunctions.SAFServFunctions.ParamsValue(pParams, "Voucher Count")) > 0) Then
                        lInvCount = lInvCount + CInt(ServFunctions.SAFServFunctions.ParamsValue(pParams, "Invoice Count"))
                        lVouCount = lVouCount + CInt(ServFunctions.SAFServFunctions.ParamsValue(pParams, "Voucher Count"))
                        lJoinCount = lJoinCount + CInt(ServFunctions.SAFServFunctions.ParamsValue(pParams, "Join Document Count"))
                        lCount += 1
                    End If
                    ' The return value of the next-step notification decides whether to go on.
                    ' False ends the loop after the current company, whose SQL has already run.
                    If (Not lCallBack Is Nothing) Then
                        If Not lCallBack.Notify(55, enuSAFNotifies.SAFNotifyNextStep, "", Nothing) Then
                            Exit For
                        End If
                    End If
                End If
            End If
        Next


        If lCallBack IsNot Nothing Then
            ' The summary is chosen by the number of joins, not by counted invoices. A run that
            ' visited invoices without inserting any row therefore shows the no-prepayments
            ' message.
            If lJoinCount = 0 Then
                lCallBack.MsgBox(55, mSAFConnect.Parent.Translate("Err_NoPrepayments", SAFLanguageEnum.SAFErrorMessagesLanguage, SAFLanguageEnum.SAFUserLanguage), SAFMsgBoxStyle.SAFMbOK, "", "", 0)
            Else
                ' The translated template has placeholders %1, %2 and %3 for companies, invoices
                ' and vouchers, replaced one after another. With totals 1, 2 and 1 they become
                ' those digits.
                lNote = Replace(Replace(Replace(mSAFConnect.Parent.Translate("Mes_PrepaymentsJoined", SAFLanguageEnum.SAFErrorMessagesLanguage, SAFLanguageEnum.SAFUserLanguage), _
                    "%1", CStr(lCount)), "%2", CStr(lInvCount)), "%3", CStr(lVouCount))

                ' In an Estonian session, two word forms in the message are replaced by other
                ' forms when the invoice count or the voucher count is exactly one. The first
                ' pattern only matches with a space on each side.
                If CInt(mSAFConnect.Attributes(ISAFConnectAttributeEnum.SAFConnectLanguage)) = SAFLanguageEnum.SAFLanguageEstonian Then
                    If lInvCount = 1 Then lNote = Replace(lNote, " müügiarvet ", " müügiarve ")
                    If lVouCount = 1 Then lNote = Replace(lNote, " ettemaksu", " ettemaks")
                End If

                lCallBack.MsgBox(55, lNote, SAFMsgBoxStyle.SAFMbOK, "", "", 0)
            End If
        End If

        lCallBack = Nothing
        JoinDocuments = True

    End Function

    ''' <summary>
    ''' Joins one partner's open incoming voucher rows to its open sales invoices, oldest first by
    ''' date and number. Two forward-only cursors move together. For each invoice, rows with the
    ''' same IDBRAccount are used up one by one; each produces an inserted VDVoucherRow pointing
    ''' from the voucher to the invoice, and the source row is then reduced or deleted. When the row
    ''' cursor leaves a voucher, that voucher's AfterUpdate runs. Audit entries are written for
    ''' vouchers and visited invoices when auditing is full. Counts go back through pParams, and
    ''' lResult is returned.
    ''' </summary>
    Private Function JoinCompanyPayments(ByRef pParams As ISAFParams, ByVal pID As Integer) As Boolean
        Dim lVoucherRows As ISAFObject
        Dim lVoucherRowsQuery As String
        Dim lIDVDVoucher As Integer
        Dim lDocName As String
        Dim lInvoices As ISAFObject
        Dim lInvoiceRemainder As Decimal
        Dim lNetRemainder As Decimal
        Dim lApproxDiff As Decimal
        Dim lApproxDiffBase As Decimal
        Dim lApproxDiffRef As Decimal
        Dim lAmount As Decimal
        Dim lAmountBase As Decimal
        Dim lAmountRef As Decimal
        Dim lPAmountTmp As Decimal
        Dim lPAmount As Decimal
        Dim lPAmountRef As Decimal
        Dim lNetAmountTmp As Decimal
        Dim lNetAmount As Decimal
        Dim lNetAmountRef As Decimal
        Dim lVoucherAmount As Decimal
        Dim lVoucherAmountRef As Decimal
        Dim lRemainderAmount As Decimal
        Dim lPayRows As String
        Dim lVoucherObj As ISAFObject
        Dim lParams As ISAFParams
        Dim lExchangeRate As Double
        Dim lExchangeRateRef As Double
        Dim lExchangeRateInvoice As Double
        Dim lBaseCurrencyID As Integer

        Dim lInvoiceCount As Integer
        Dim lVoucherCount As Integer
        Dim lJoinCount As Integer = 0
        Dim lInvoiceNotes As String = ""
        Dim lVoucherNotes As String = ""
        Dim lInvoiceNo As String = ""
        Dim lVoucherNo As String = ""
        Dim lResult As Boolean = True

        'Counts of this company only
        ServFunctions.SAFServFunctions.ParamsValue(pParams, "Invoice Count") = 0
        ' All three counts are reset first, so the early exits to CleanUp leave zeros for
        ' JoinDocuments instead of the previous company's figures.
        ServFunctions.SAFServFunctions.ParamsValue(pParams, "Voucher Count") = 0
        ServFunctions.SAFServFunctions.ParamsValue(pParams, "Join Document Count") = 0

        ' The RefCurrency option gives the reference currency ID. When it is 0, the Ref amounts,
        ' Ref differences and Ref rate below all end up zero.
        lBaseCurrencyID = CType(mSAFConnect.GetOption(0, "GRCurrency", "RefCurrency", 0, False), Integer)

        ' Selects the partner's incoming rows that belong to their own voucher (IDVDVoucher equals
        ' IDSourceDoc), in uncertified vouchers that are not in state F and are not VDBalanceDoc.
        ' Amounts are reduced by outgoing rows on other vouchers that name this voucher as source,
        ' and only rows with a positive result are kept. Example: a row of 100, with an outgoing
        ' row of 40 elsewhere sourcing its voucher, appears with Amount 60. IDBRAccount falls back
        ' to the partner's IDDebtAccount.
        lVoucherRowsQuery = "SELECT A.ID, (A.Amount - isnull(VBR.Amount, 0)) AS Amount, A.ApproxDifference" & vbCrLf & _
                vbTab & ", (A.AmountBase - isnull(VBR.AmountBase, 0)) AS AmountBase, A.ApproxDifferenceBase" & vbCrLf & _
                vbTab & ", (A.AmountRef - isnull(VBR.AmountRef, 0)) AS AmountRef, A.ApproxDifferenceRef" & vbCrLf & _
                vbTab & ", B.ID as IDVDVoucher, B.DocName, B.IDGRCurrency, B.ExchangeRate, B.ExchangeRateRef, B.SourceDocNo, isnull(C.Code,'') as cur, isnull(A.IDBRAccount,P.IDDebtAccount) AS IDBRAccount" & vbCrLf & _
                "FROM dbo.VDVoucherRow A INNER JOIN dbo.GDocument B ON A.IDVDVoucher=B.ID" & vbCrLf & _
                vbTab & "LEFT JOIN dbo.GRCurrency C ON B.IDGRCurrency=C.ID" & vbCrLf & _
                vbTab & "LEFT JOIN dbo.GRCompany P ON B.IDPartner = P.ID " & _
                "   LEFT JOIN (SELECT R.IDSOURCEDOC, SUM(R.AMOUNT) AS AMOUNT, SUM(R.AMOUNTBASE) AS AMOUNTBASE, SUM(R.AMOUNTREF) AS AMOUNTREF" & vbCrLf & _
                vbTab & vbTab & "FROM dbo.VDVoucherRow R" & vbCrLf & _
                vbTab & vbTab & vbTab & "INNER JOIN dbo.VDVoucher V ON R.IDSOURCEDOC = V.ID" & vbCrLf & _
                vbTab & vbTab & "WHERE R.IDSOURCEDOC <> R.IDVDVOUCHER AND R.ISOUTGO = 1" & vbCrLf & _
                vbTab & vbTab & "GROUP BY R.IDSOURCEDOC) VBR ON VBR.IDSOURCEDOC = A.IDVDVOUCHER " & vbCrLf & _
                "WHERE (A.Amount - isnull(VBR.Amount, 0)) > 0 AND A.IDVDVoucher=A.IDSourceDoc AND A.IsOutGo=0 AND B.DocName<>'VDBalanceDoc' " & vbCrLf & _
                vbTab & "AND B.DocState<>'F' AND B.IsCertified=0 AND B.IDPartner=" & CType(pID, String) & vbCrLf & _
                "ORDER BY B.DocDate, B.SourceDocNo"


        ' Opened as a dynaset. The cursor below only ever moves forward through it.
        lVoucherRows = mSAFConnect.Parent.InitObject(lVoucherRowsQuery, "", "", "", SAFRecordSetType.SAFDynaset)

        ' Without open voucher rows nothing can be joined, and the counts stay at zero.
        If lVoucherRows.EOF() Then
            GoTo CleanUp
        End If

        'Check that invoice with positive amount/remainder exists
        lInvoices = mSAFConnect.Parent.InitObject("SELECT A.ID, A.SourceDocNo, A.DocDate, A.TotalAmount" & vbCrLf & _
                    vbTab & ", A.TotalAmount-(SELECT isnull(Sum(X.DocAmount), 0) FROM VDVoucherRow X WHERE X.IDSourceDoc=A.ID) as Remainder" & vbCrLf & _
                    vbTab & ", A.IDGRCurrency, isnull(A.IDBRAccount, C.IDDebtAccount) AS IDBRAccount, A.IDBRAccount as InvoiceAccountID, A.RefType, A.ExchangeRate, A.ExchangeRateRef, A.IDGRCompany, A.IDGRDepartment, A.IDDRStore, A.IDGRProject, A.IDWorker" & vbCrLf & _
                    vbTab & ", A.IDGARegister1, A.IDGARegister2, A.IDGARegister3, A.IDGARegister4, A.IDGARegister5, A.IDGBRegister1, A.IDGBRegister2, A.IDGBRegister3, A.IDGBRegister4, A.IDGBRegister5" & vbCrLf & _
                    "FROM dbo.GDocument A " & vbCrLf & _
                    vbTab & "LEFT JOIN dbo.GRCompany C ON A.IDPartner = C.ID WHERE A.RefType='SDInvoice' AND (A.DocState <> 'F' OR A.DocState Is Null)" & vbCrLf & _
                    vbTab & "AND A.IDPartner=" & CType(pID, String) & vbCrLf & _
                    vbTab & "AND ((A.TotalAmount-(SELECT isnull(sum(X.DocAmount), 0) FROM VDVoucherRow X WHERE X.IDSourceDoc=A.ID))>0" & vbCrLf & _
                    vbTab & vbTab & "OR (A.TotalAmount < 0 AND Not Exists (SELECT * FROM VDVoucherRow Z WHERE Z.IDSourceDoc = A.ID)))" & vbCrLf & _
                    "ORDER BY A.DocDate, A.SourceDocNo", "", "", "", SAFRecordSetType.SAFDynaset)

        ' The invoice query returns this partner's sales invoices not in state F. Remainder is
        ' TotalAmount minus the DocAmount of all voucher rows pointing at the invoice. An invoice
        ' qualifies with a positive remainder, or with a negative total and no such rows.
        ' IDBRAccount falls back to the partner's debt account for matching, while
        ' InvoiceAccountID keeps the invoice's own, possibly null, account for the inserted row.
        ' With no qualifying invoice there is nothing to join.
        If lInvoices.EOF() Then
            GoTo CleanUp
        End If

        ' The current voucher's ID and DocName are kept so that a change of voucher between rows
        ' can be detected and the right document object created for its AfterUpdate.
        lIDVDVoucher = CType(lVoucherRows.Field("IDVDVoucher"), Integer)
        lDocName = CType(lVoucherRows.Field("DocName"), String)

        'Prepayments or credit notes
        lAmount = CType(lVoucherRows.Field("Amount"), Decimal)
        ' Loads the current row's working balances in voucher, base and reference currency. They
        ' are reduced as amounts are allocated, and are later written back or used to decide
        ' whether the row is deleted.
        lApproxDiff = CType(lVoucherRows.Field("ApproxDifference"), Decimal)
        lAmountBase = CType(lVoucherRows.Field("AmountBase"), Decimal)
        lApproxDiffBase = CType(lVoucherRows.Field("ApproxDifferenceBase"), Decimal)
        If lBaseCurrencyID = 0 Then
            lAmountRef = 0
            lApproxDiffRef = 0
        Else
            lAmountRef = CType(lVoucherRows.Field("AmountRef"), Decimal)
            lApproxDiffRef = CType(lVoucherRows.Field("ApproxDifferenceRef"), Decimal)
        End If

        'Invoices
        While Not lInvoices.EOF()

            'Cycle by company invoices

            lInvoiceRemainder = CType(lInvoices.Field("Remainder"), Decimal)
            ' The invoice number is kept for the text of the log notes.
            lInvoiceNo = CType(lInvoices.Field("SourceDocNo"), String)

            ' The inner loop stops when the rows run out or the invoice remainder is exactly zero.
            ' In the mixed-currency case the rounding step further down is what brings small
            ' leftovers to zero.
            While Not (lVoucherRows.EOF() Or (lInvoiceRemainder = 0))

                'Cycle by company prepayments/credit notes

                lNetRemainder = lInvoiceRemainder

                ' A row whose IDBRAccount differs from the invoice's is passed over unchanged. The
                ' cursor only moves forward, so that row is not offered again to later invoices in
                ' this call.
                If CType(lVoucherRows.Field("IDBRAccount"), Integer) <> CType(lInvoices.Field("IDBRAccount"), Integer) Then
                    ' Moving to the next row also reloads the working balances so they describe
                    ' the new current row.
                    lVoucherRows.NextRec()
                    lAmount = CType(lVoucherRows.Field("Amount"), Decimal)
                    lApproxDiff = CType(lVoucherRows.Field("ApproxDifference"), Decimal)
                    lAmountBase = CType(lVoucherRows.Field("AmountBase"), Decimal)
                    lApproxDiffBase = CType(lVoucherRows.Field("ApproxDifferenceBase"), Decimal)
                    If lBaseCurrencyID = 0 Then
                        lAmountRef = 0
                        lApproxDiffRef = 0
                    Else
                        lAmountRef = CType(lVoucherRows.Field("AmountRef"), Decimal)
                        lApproxDiffRef = CType(lVoucherRows.Field("ApproxDifferenceRef"), Decimal)
                    End If
                Else
                    ' A zero voucher rate is treated as 1, which also keeps the divisions by
                    ' lExchangeRate in the mixed-currency branch away from zero.
                    lExchangeRate = CType(lVoucherRows.Field("ExchangeRate"), Double)
                    If lExchangeRate = 0 Then lExchangeRate = 1
                    ' Without a reference currency the Ref rate is 0. Otherwise the voucher's own
                    ' Ref rate is used, or today's rate for the reference currency from CurRate
                    ' when the voucher has none.
                    If lBaseCurrencyID = 0 Then
                        lExchangeRateRef = 0
                    Else
                        lExchangeRateRef = CType(lVoucherRows.Field("ExchangeRateRef"), Double)
                        If lExchangeRateRef = 0 Then
                            lExchangeRateRef = ServFunctions.SAFServFunctions.CurRate(mSAFConnect, lBaseCurrencyID, Today)
                        End If
                    End If
                    ' The invoice rate is read only when the two currencies differ, and only that
                    ' case uses it; otherwise the variable keeps its earlier value.
                    If CType(lVoucherRows.Field("IDGRCurrency"), Integer) <> CType(lInvoices.Field("IDGRCurrency"), Integer) Then
                        lExchangeRateInvoice = CType(lInvoices.Field("ExchangeRate"), Double)
                    End If
                    ' Zero becomes 1 for the same reason as with the voucher rate.
                    If lExchangeRateInvoice = 0 Then lExchangeRateInvoice = 1


                    ' Equal currencies: allocation works directly on the invoice remainder, first
                    ' against the ApproxDifference balance, then against Amount. Example:
                    ' remainder 100, ApproxDiff 5 and Amount 60 give parts of 5 and 60, leaving 35
                    ' for the next row. With Amount 120 instead, the net part is 95 and the
                    ' invoice is covered.
                    If CType(lVoucherRows.Field("IDGRCurrency"), Integer) = CType(lInvoices.Field("IDGRCurrency"), Integer) Then
                        ' The voucher-level totals are the whole remainder converted with the
                        ' voucher's rates. In each paired conversion call the fourth argument is
                        ' False for the base figure and True for the reference figure.
                        lVoucherAmount = CType(ServFunctions.SAFServFunctions.Round(ServFunctions.SAFServFunctions.ConvertWithRates(lInvoiceRemainder, lExchangeRate, lExchangeRateRef, False, False), 2), Decimal)

                        lVoucherAmountRef = CType(ServFunctions.SAFServFunctions.Round(ServFunctions.SAFServFunctions.ConvertWithRates(lInvoiceRemainder, lExchangeRate, lExchangeRateRef, True, False), 2), Decimal)

                        ' Takes the smaller of the remaining difference balance and the invoice
                        ' remainder.
                        lPAmountTmp = If(lApproxDiff > lInvoiceRemainder, lInvoiceRemainder, lApproxDiff)
                        lPAmount = CType(ServFunctions.SAFServFunctions.Round(ServFunctions.SAFServFunctions.ConvertWithRates(lPAmountTmp, lExchangeRate, lExchangeRateRef, False, False), 2), Decimal)
                        lPAmountRef = CType(ServFunctions.SAFServFunctions.Round(ServFunctions.SAFServFunctions.ConvertWithRates(lPAmountTmp, lExchangeRate, lExchangeRateRef, True, False), 2), Decimal)
                        lInvoiceRemainder = lInvoiceRemainder - lPAmountTmp

                        ' The net part is capped by the remainder left after the difference part
                        ' was taken.
                        lNetAmountTmp = If(lAmount > lInvoiceRemainder, lInvoiceRemainder, lAmount)
                        lNetAmount = CType(ServFunctions.SAFServFunctions.Round(ServFunctions.SAFServFunctions.ConvertWithRates(lNetAmountTmp, lExchangeRate, lExchangeRateRef, False, False), 2), Decimal)
                        lNetAmountRef = CType(ServFunctions.SAFServFunctions.Round(ServFunctions.SAFServFunctions.ConvertWithRates(lNetAmountTmp, lExchangeRate, lExchangeRateRef, True, False), 2), Decimal)
                        lInvoiceRemainder = lInvoiceRemainder - lNetAmountTmp
                    Else
                        ' Different currencies: the parts stay in voucher currency, and the
                        ' invoice remainder is converted into it using the invoice rate over the
                        ' voucher rate. The voucher-level totals use the invoice's own rates
                        ' instead.
                        lVoucherAmount = CType(ServFunctions.SAFServFunctions.Round(ServFunctions.SAFServFunctions.ConvertWithRates(lInvoiceRemainder, CType(lInvoices.Field("ExchangeRate"), Double), CType(lInvoices.Field("ExchangeRateRef"), Double), False, False), 2), Decimal)
                        If lBaseCurrencyID = 0 Then
                            lVoucherAmountRef = 0
                        Else
                            lVoucherAmountRef = CType(ServFunctions.SAFServFunctions.Round(ServFunctions.SAFServFunctions.ConvertWithRates(lInvoiceRemainder, CType(lInvoices.Field("ExchangeRate"), Double), CType(lInvoices.Field("ExchangeRateRef"), Double), True, False), 2), Decimal)
                        End If
                        ' Example: remainder 100 in invoice currency, invoice rate 1 and voucher
                        ' rate 2 give a cap of 50 in voucher currency. Each part is rounded to two
                        ' decimals before it is deducted.
                        lPAmountTmp = CType(ServFunctions.SAFServFunctions.Round(If(lApproxDiff > lInvoiceRemainder * lExchangeRateInvoice / lExchangeRate, lInvoiceRemainder * lExchangeRateInvoice / lExchangeRate, lApproxDiff), 2), Decimal)
                        lPAmount = CType(ServFunctions.SAFServFunctions.Round(ServFunctions.SAFServFunctions.ConvertWithRates(lPAmountTmp, lExchangeRate, lExchangeRateRef, False, False), 2), Decimal)
                        lPAmountRef = CType(ServFunctions.SAFServFunctions.Round(ServFunctions.SAFServFunctions.ConvertWithRates(lPAmountTmp, lExchangeRate, lExchangeRateRef, True, False), 2), Decimal)
                        ' The deduction converts back to invoice currency. A part of 30 at invoice
                        ' rate 1 and voucher rate 2 removes 30 / 1 * 2 = 60 from a remainder of
                        ' 100, leaving 40.
                        lInvoiceRemainder = lInvoiceRemainder - lPAmountTmp / lExchangeRateInvoice * lExchangeRate

                        ' The net part follows the same pattern, using the remainder left after
                        ' the difference part.
                        lNetAmountTmp = CType(ServFunctions.SAFServFunctions.Round(If(lAmount > lInvoiceRemainder * lExchangeRateInvoice / lExchangeRate, lInvoiceRemainder * lExchangeRateInvoice / lExchangeRate, lAmount), 2), Decimal)
                        lNetAmount = CType(ServFunctions.SAFServFunctions.Round(ServFunctions.SAFServFunctions.ConvertWithRates(lNetAmountTmp, lExchangeRate, lExchangeRateRef, False, False), 2), Decimal)
                        lNetAmountRef = CType(ServFunctions.SAFServFunctions.Round(ServFunctions.SAFServFunctions.ConvertWithRates(lNetAmountTmp, lExchangeRate, lExchangeRateRef, True, False), 2), Decimal)
                        lInvoiceRemainder = lInvoiceRemainder - lNetAmountTmp / lExchangeRateInvoice * lExchangeRate

                    End If

                    ' The row's voucher-currency balances shrink by what was allocated; these
                    ' balances later decide between deleting and updating the row.
                    lApproxDiff = lApproxDiff - lPAmountTmp
                    lAmount = lAmount - lNetAmountTmp
                    If lBaseCurrencyID = 0 Then
                        lVoucherAmountRef = 0
                    End If
                    ' Base parts are capped by the row's remaining base balances so those balances
                    ' never go below zero. For example, a converted 5.01 against 5.00 remaining
                    ' becomes 5.00.
                    lPAmount = If(lApproxDiffBase > lPAmount, lPAmount, lApproxDiffBase)
                    lNetAmount = If(lAmountBase > lNetAmount, lNetAmount, lAmountBase)
                    lVoucherAmount = lVoucherAmount - lPAmount - lNetAmount
                    lApproxDiffBase -= lPAmount
                    lAmountBase = lAmountBase - lNetAmount
                    ' Without a reference currency all Ref figures are set to zero. Otherwise they
                    ' are capped and deducted in the same way as the base figures.
                    If lBaseCurrencyID = 0 Then
                        lPAmountRef = 0
                        lNetAmountRef = 0
                        lVoucherAmountRef = 0
                        lApproxDiffRef = 0
                        lAmountRef = 0
                    Else
                        lPAmountRef = If(lApproxDiffRef > lPAmountRef, lPAmountRef, lApproxDiffRef)
                        lNetAmountRef = If(lAmountRef > lNetAmountRef, lNetAmountRef, lAmountRef)
                        lVoucherAmountRef = lVoucherAmountRef - lPAmountRef - lNetAmountRef
                        lApproxDiffRef = lApproxDiffRef - lPAmountRef
                        lAmountRef = lAmountRef - lNetAmountRef
                    End If

                    ' lRemainderAmount becomes the DocAmount of the inserted row, the amount taken
                    ' off the invoice, in invoice currency. With equal currencies it is the sum of
                    ' the two allocated parts.
                    If CType(lVoucherRows.Field("IDGRCurrency"), Integer) = CType(lInvoices.Field("IDGRCurrency"), Integer) Then
                        lRemainderAmount = lNetAmountTmp + lPAmountTmp
                    Else
                        ' With different currencies it is the base parts divided by the invoice
                        ' rate. If that is within 0.08 of the remainder before this step, the
                        ' remainder itself is used, and a leftover below 0.08 is set to zero.
                        ' Example: remainder 100.00 and computed 99.95 give DocAmount 100.00; the
                        ' 0.05 leftover becomes 0, which ends the inner loop.
                        lRemainderAmount = ((lNetAmount + lPAmount) / lExchangeRateInvoice)
                        If (CDbl(Math.Abs(lNetRemainder - lRemainderAmount)) < 0.08) Then
                            lRemainderAmount = lNetRemainder
                            If (CDbl(Math.Abs(lInvoiceRemainder)) < 0.08) Then
                                lInvoiceRemainder = 0
                            End If
                        End If
                        ' Once the base balance is used up, the voucher-currency balance is zeroed
                        ' as well, so rounding leftovers do not keep the row from being deleted.
                        If lApproxDiffBase = 0 Then lApproxDiff = 0
                        If lAmountBase = 0 Then lAmount = 0
                    End If

                    ' With the RegistersFromSourceDoc user option, the dimension columns of the
                    ' new row take the invoice's values, with 0 written as NULL. Otherwise the
                    ' column names themselves go into the SELECT, so the values are copied from
                    ' the source voucher row.
                    If CBool(mSAFConnect.GetUserOption(mSAFConnect.UserID, "VDVoucher", "RegistersFromSourceDoc", 0, False)) Then
                        lPayRows = If(CType(lInvoices.Field("IDGRCompany"), Integer) = 0, "NULL", CType(lInvoices.Field("IDGRCompany"), String)) & ", " & _
                                    If(CType(lInvoices.Field("IDGRDepartment"), Integer) = 0, "NULL", CType(lInvoices.Field("IDGRDepartment"), String)) & ", " & _
                                    If(CType(lInvoices.Field("IDDRStore"), Integer) = 0, "NULL", CType(lInvoices.Field("IDDRStore"), String)) & ", " & _
                                    If(CType(lInvoices.Field("IDGRProject"), Integer) = 0, "NULL", CType(lInvoices.Field("IDGRProject"), String)) & ", " & _
                                    If(CType(lInvoices.Field("IDWorker"), Integer) = 0, "NULL", CType(lInvoices.Field("IDWorker"), String)) & ", "
                        ' These values must stay in the same order as the column list of the
                        ' INSERT below.
                        lPayRows = lPayRows & _
                                    If(CType(lInvoices.Field("IDGARegister1"), Integer) = 0, "NULL", CType(lInvoices.Field("IDGARegister1"), String)) & ", " & _
                                    If(CType(lInvoices.Field("IDGARegister2"), Integer) = 0, "NULL", CType(lInvoices.Field("IDGARegister2"), String)) & ", " & _
                                    If(CType(lInvoices.Field("IDGARegister3"), Integer) = 0, "NULL", CType(lInvoices.Field("IDGARegister3"), String)) & ", " & _
                                    If(CType(lInvoices.Field("IDGARegister4"), Integer) = 0, "NULL", CType(lInvoices.Field("IDGARegister4"), String)) & ", " & _
                                    If(CType(lInvoices.Field("IDGARegister5"), Integer) = 0, "NULL", CType(lInvoices.Field("IDGARegister5"), String)) & ", " & _
                                    If(CType(lInvoices.Field("IDGBRegister1"), Integer) = 0, "NULL", CType(lInvoices.Field("IDGBRegister1"), String)) & ", " & _
                                    If(CType(lInvoices.Field("IDGBRegister2"), Integer) = 0, "NULL", CType(lInvoices.Field("IDGBRegister2"), String)) & ", " & _
                                    If(CType(lInvoices.Field("IDGBRegister3"), Integer) = 0, "NULL", CType(lInvoices.Field("IDGBRegister3"), String)) & ", " & _
                                    If(CType(lInvoices.Field("IDGBRegister4"), Integer) = 0, "NULL", CType(lInvoices.Field("IDGBRegister4"), String)) & ", " & _
                                    If(CType(lInvoices.Field("IDGBRegister5"), Integer) = 0, "NULL", CType(lInvoices.Field("IDGBRegister5"), String))
                    Else
                        lPayRows = "IDGRCompany, IDGRDepartment, IDDRStore, IDGRProject, IDWorker, IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1" & _
                            ", IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5"
                    End If

                    ' The INSERT copies the source row, chosen by its ID, to keep IDVDVoucher and
                    ' IDGRArticle. It sets IDSourceDoc to the invoice, writes the allocated parts
                    ' and DocAmount rounded to two decimals, and uses the invoice's own account or
                    ' Null. Because IDSourceDoc then differs from IDVDVoucher, the new row falls
                    ' outside the voucher-row filter, and its DocAmount lowers the invoice
                    ' remainder the next time the invoice query runs.
                    lVoucherRowsQuery = "INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc" & vbCrLf & _
                    vbTab & ", Amount, AmountBase, AmountRef" & vbCrLf & _
                    vbTab & ", ApproxDifference, ApproxDifferenceBase, ApproxDifferenceRef" & vbCrLf & _
                    vbTab & ", DocAmount" & vbCrLf & _
                    vbTab & ", IDBRAccount, IDGRArticle, IDGRCompany, IDGRDepartment, IDDRStore, IDGRProject, IDWorker, IDGARegister1, IDGARegister2, IDGARegister3, IDGARegister4, IDGARegister5, IDGBRegister1, IDGBRegister2, IDGBRegister3, IDGBRegister4, IDGBRegister5)" & vbCrLf & _
                    "SELECT IDVDVoucher, " & CStr(lInvoices.Field("ID")) & vbCrLf & _
                    vbTab & ", " & ServFunctions.SAFServFunctions.SQLDouble(ServFunctions.SAFServFunctions.Round(lNetAmountTmp, 2)) & ", " & ServFunctions.SAFServFunctions.SQLDouble(ServFunctions.SAFServFunctions.Round(lNetAmount, 2)) & ", " & ServFunctions.SAFServFunctions.SQLDouble(ServFunctions.SAFServFunctions.Round(lNetAmountRef, 2)) & vbCrLf & _
                    vbTab & ", " & ServFunctions.SAFServFunctions.SQLDouble(ServFunctions.SAFServFunctions.Round(lPAmountTmp, 2)) & ", " & ServFunctions.SAFServFunctions.SQLDouble(ServFunctions.SAFServFunctions.Round(lPAmount, 2)) & ", " & ServFunctions.SAFServFunctions.SQLDouble(ServFunctions.SAFServFunctions.Round(lPAmountRef, 2)) & vbCrLf & _
                    vbTab & ", " & ServFunctions.SAFServFunctions.SQLDouble(ServFunctions.SAFServFunctions.Round(lRemainderAmount, 2)) & vbCrLf & _
                    vbTab & ", " & If(CInt(lInvoices.Field("InvoiceAccountID")) = 0, "Null", CType(lInvoices.Field("InvoiceAccountID"), String)) & ", IDGRArticle, " & lPayRows & vbCrLf & _
                    "FROM VDVoucherRow " & vbCrLf & _
                    "WHERE ID = " & CStr(lVoucherRows.Field("ID"))

                    mSAFConnect.ExecuteSQL(lVoucherRowsQuery, SQLExecuteEnum.SQLExecuteWithoutRegister)
                    ' Each inserted row counts as one join and is reported as Join Document Count.
                    lJoinCount += 1

                    ' Read before the cursor moves, so when the voucher changes this still holds
                    ' the finished voucher's number for its log entry.
                    lVoucherNo = CType(lVoucherRows.Field("SourceDocNo"), String)
                    ' Invoice notes collect one line per join for the current invoice, voucher
                    ' notes one per join for the current voucher. Both record the net part with
                    ' the voucher's currency code, which is empty when the voucher has no
                    ' currency.
                    lInvoiceNotes = lInvoiceNotes & If(Len(lInvoiceNotes) = 0, "", vbCrLf) & "Invoice " & lInvoiceNo & " joined with prepayment on voucher " & lVoucherNo & ", amount:" & CStr(lNetAmountTmp) & " " & CType(lVoucherRows.Field("cur"), String)

                    lVoucherNotes = lVoucherNotes & If(Len(lVoucherNotes) = 0, "", vbCrLf) & "Invoice " & lInvoiceNo & " joined with prepayment on voucher " & lVoucherNo & ", amount:" & CStr(lNetAmountTmp) & " " & CType(lVoucherRows.Field("cur"), String)

                    ' A row with no Amount left is deleted. Otherwise the invoice took less than
                    ' the row held, so the row keeps the rest and the inner loop ends with the
                    ' cursor still on it for the next invoice.
                    If lAmount = 0 Then
                        mSAFConnect.ExecuteSQL("DELETE FROM VDVoucherRow WHERE ID = " & CType(lVoucherRows.Field("ID"), String), SQLExecuteEnum.SQLExecuteNoOutput)
                    Else
                        ' The remaining row's DocAmount is its new Amount minus its stored PAmount
                        ' column, worked out by the database.
                        lVoucherRowsQuery = "UPDATE VDVoucherRow " & vbCrLf & _
                        "SET Amount=" & ServFunctions.SAFServFunctions.SQLDouble(ServFunctions.SAFServFunctions.Round(lAmount, 2)) & ", AmountBase=" & ServFunctions.SAFServFunctions.SQLDouble(ServFunctions.SAFServFunctions.Round(lAmountBase, 2)) & ", AmountRef=" & ServFunctions.SAFServFunctions.SQLDouble(ServFunctions.SAFServFunctions.Round(lAmountRef, 2)) & vbCrLf & _
                        vbTab & ", ApproxDifference=" & ServFunctions.SAFServFunctions.SQLDouble(ServFunctions.SAFServFunctions.Round(lApproxDiff, 2)) & ", ApproxDifferenceBase=" & ServFunctions.SAFServFunctions.SQLDouble(ServFunctions.SAFServFunctions.Round(lApproxDiffBase, 2)) & ", ApproxDifferenceRef=" & ServFunctions.SAFServFunctions.SQLDouble(ServFunctions.SAFServFunctions.Round(lApproxDiffRef, 2)) & vbCrLf & _
                        vbTab & ", DocAmount=" & ServFunctions.SAFServFunctions.SQLDouble(ServFunctions.SAFServFunctions.Round(lAmount, 2)) & " - PAmount" & vbCrLf & _
                        "WHERE ID = " & CType(lVoucherRows.Field("ID"), String)

                        mSAFConnect.ExecuteSQL(lVoucherRowsQuery, SQLExecuteEnum.SQLExecuteWithoutRegister)

                        'Transaction is joined
                        Exit While
                    End If

                    ' After a deletion the cursor moves on; the balances are reloaded below only
                    ' if a row remains.
                    lVoucherRows.NextRec()

                    ' At EOF nothing is reloaded, the inner loop ends, and the outer loop stops at
                    ' its own EOF check further down.
                    If Not lVoucherRows.EOF() Then

                        lAmount = CType(lVoucherRows.Field("Amount"), Decimal)
                        lApproxDiff = CType(lVoucherRows.Field("ApproxDifference"), Decimal)
                        lAmountBase = CType(lVoucherRows.Field("AmountBase"), Decimal)
                        lApproxDiffBase = CType(lVoucherRows.Field("ApproxDifferenceBase"), Decimal)

                        If lBaseCurrencyID = 0 Then
                            lAmountRef = 0
                            lApproxDiffRef = 0
                        Else
                            lAmountRef = CType(lVoucherRows.Field("AmountRef"), Decimal)
                            lApproxDiffRef = CType(lVoucherRows.Field("ApproxDifferenceRef"), Decimal)
                        End If

                        ' A row from another voucher means the previous voucher is finished. Its
                        ' AfterUpdate runs with its ID and the CalcApproxRateDiffOnJoinDoc user
                        ' option, an audit entry is written if auditing is full, and the notes and
                        ' the tracked voucher switch to the new one.
                        If lIDVDVoucher <> CType(lVoucherRows.Field("IDVDVoucher"), Integer) Then
                            lVoucherCount += 1
                            ' The document object type is taken from the first six characters of
                            ' the finished voucher's DocName.
                            lVoucherObj = mSAFConnect.Parent.NewObject(Left(lDocName, 6))

                            lParams = mSAFConnect.Parent.newISAFParams()
                            ' The ID goes under sub-key 1, the same layout Execute uses when it
                            ' builds params from an ID.
                            ServFunctions.SAFServFunctions.ParamsValue(lParams, "ID", "1") = lIDVDVoucher

                            'get calculate rate difference flag from user option
                            ServFunctions.SAFServFunctions.ParamsValue(lParams, "CalcApproxRateDiff") = mSAFConnect.GetUserOption(mSAFConnect.UserID, "VDVoucher", "CalcApproxRateDiffOnJoinDoc", 1, False)

                            lVoucherObj.Execute("AfterUpdate", lParams, 0)

                            ' The date argument of the log entry is today's date as an OLE
                            ' Automation day number.
                            If mSAFConnect.GetAudit(mSAFConnect.UserID, "DOCUMENT", lVoucherObj.SAFType, 0, SAFAuditEnum.SAFAuditFull) = SAFAuditEnum.SAFAuditFull Then
                                mSAFConnect.WriteLog(LogActionEnum.SAFLogUpdate, lVoucherObj.SAFType, lIDVDVoucher, lVoucherNotes, lVoucherNo, CInt(Today.ToOADate()))
                            End If

                            lVoucherObj = Nothing
                            lParams = Nothing

                            ' Notes start afresh for the new voucher, so each voucher's log holds
                            ' only its own joins.
                            lVoucherNotes = ""
                            lIDVDVoucher = CType(lVoucherRows.Field("IDVDVoucher"), Integer)
                            lDocName = CType(lVoucherRows.Field("DocName"), String)

                        End If
                    End If
                End If

            End While

            ' Each invoice the outer loop reaches is counted and logged, even when no row matched
            ' its account.
            lInvoiceCount += 1

            ' The object is created from the invoice's RefType only to obtain its SAFType for the
            ' audit check and the log.
            lVoucherObj = mSAFConnect.Parent.NewObject(CType(lInvoices.Field("RefType"), String))
            If mSAFConnect.GetAudit(mSAFConnect.UserID, "DOCUMENT", lVoucherObj.SAFType, 0, SAFAuditEnum.SAFAuditFull) = SAFAuditEnum.SAFAuditFull Then
                mSAFConnect.WriteLog(LogActionEnum.SAFLogUpdate, lVoucherObj.SAFType, CType(lInvoices.Field("ID"), Integer), lInvoiceNotes, lInvoiceNo, CInt(Today.ToOADate()))
            End If
            lVoucherObj = Nothing
            lParams = Nothing


            ' Once the rows are used up, the remaining invoices are left alone. Otherwise the next
            ' invoice is taken and its notes start afresh.
            If lVoucherRows.EOF Then
                Exit While
            Else
                lInvoices.NextRec()
                lInvoiceNotes = ""

            End If

        End While
        ' The voucher the cursor was last on is finished here in the same way as at a voucher
        ' change inside the loop; the two blocks have to stay in step.
        lVoucherCount += 1
        lVoucherObj = mSAFConnect.Parent.NewObject(Left(lDocName, 6))
        lParams = mSAFConnect.Parent.newISAFParams()
        ServFunctions.SAFServFunctions.ParamsValue(lParams, "ID", "1") = lIDVDVoucher
        ServFunctions.SAFServFunctions.ParamsValue(lParams, "CalcApproxRateDiff") = mSAFConnect.GetUserOption(mSAFConnect.UserID, "VDVoucher", "CalcApproxRateDiffOnJoinDoc", 1, False)
        lVoucherObj.Execute("AfterUpdate", lParams, 0)
        If mSAFConnect.GetAudit(mSAFConnect.UserID, "DOCUMENT", lVoucherObj.SAFType, 0, SAFAuditEnum.SAFAuditFull) = SAFAuditEnum.SAFAuditFull Then
            mSAFConnect.WriteLog(LogActionEnum.SAFLogUpdate, lVoucherObj.SAFType, lIDVDVoucher, lVoucherNotes, lVoucherNo, CInt(Today.ToOADate()))
        End If
        lVoucherObj = Nothing
        lParams = Nothing

        lInvoices = Nothing

        ' The totals are written back only on this path; the early exits keep the zeros set at the
        ' start.
        ServFunctions.SAFServFunctions.ParamsValue(pParams, "Invoice Count") = lInvoiceCount
        ServFunctions.SAFServFunctions.ParamsValue(pParams, "Voucher Count") = lVoucherCount
        ServFunctions.SAFServFunctions.ParamsValue(pParams, "Join Document Count") = lJoinCount

CleanUp:
        Return lResult
    End Function

    ''' <summary>
    ''' Runs a named operation. When no params object is given, a new one is built, holding the ID
    ''' under sub-key 1 if pID is nonzero. Because params is ByRef, the caller's variable receives
    ''' that new object. Names are matched without regard to case under Option Compare Text.
    ''' </summary>
    Private Function ISAFObject_Execute(ByVal name As String, Optional ByRef params As ISAFParams = Nothing, Optional pID As Integer = 0) As Object Implements ISAFObject.Execute

        If params Is Nothing Then
            params = mSAFConnect.Parent.newISAFParams()
            If pID <> 0 Then ServFunctions.SAFServFunctions.ParamsValue(params, "ID", "1") = pID
        End If

        Select Case name
            Case "AfterUpdate" : Return AfterUpdate(params)
            Case "AggregateRecords" : Return AggregateRecords(params)
            Case "JoinDocuments" : Return JoinDocuments(params)
            Case "UpdateTableStruc" : Return UpdateTableStruc(params)
            Case Else
                ' Any other name goes to the inner object with pID 0, since an ID given by the
                ' caller is already inside params.
                Return mData.Execute(name, params, 0)
        End Select

    End Function

    ''' <summary>
    ''' Builds the company schema on the inner object: scalar columns first, then dataset fields
    ''' that link related objects, and finally the base query. It is called once, from the
    ''' SAFConnect setter, after the inner object exists.
    ''' </summary>
    Private Sub InitFields()
        Dim fields As ISAFFields
        Dim newField As ISAFField

        fields = mData.Fields
        ' Clearing first makes the schema exactly what is added below.
        fields.Clear()


        ' ID is the primary key. Its primary index matches the Clustered and Primary entries in
        ' the default params of the Attributes getter.
        newField = fields.newField
        With newField
            .Name = "ID"
            .FType = SAFDataType.SAFDTLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldPrimaryKey) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSavedInDB) = True
            .IndexType = IndexTypeEnum.SAFIndexPrimary

        End With
        fields.Add(newField)

        ' SYS_FLAGS holds bit flags; Update clears the dirty-register bit before each save.
        newField = fields.newField
        With newField
            .Name = "SYS_FLAGS"
            .FType = SAFDataType.SAFDTInteger
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSavedInDB) = True
        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "RECORD_STATE"
            .FType = SAFDataType.SAFDTChar
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "ACTIVE"
            .FType = SAFDataType.SAFDTChar
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "CATEGORY"
            .FType = SAFDataType.SAFDTChar
            .Size = 10
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "CHANNELID"
            .FType = SAFDataType.SAFDTChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNoGridVisible) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        ' CODE gets a unique index, matching U_GRCompany_CODE in the default params. IsValid also
        ' requires it to be non-empty.
        newField = fields.newField
        With newField
            .Name = "CODE"
            .FType = SAFDataType.SAFDTChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNoGridVisible) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .IndexType = IndexTypeEnum.SAFIndexUnique

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "COUNTRY"
            .FType = SAFDataType.SAFDTChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNoGridVisible) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "CREDITLIMIT"
            .FType = SAFDataType.SAFDTDouble
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "DELIVERYADDR"
            .FType = SAFDataType.SAFDTChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNoGridVisible) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "DELIVERYLOCATION"
            .FType = SAFDataType.SAFDTChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNoGridVisible) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "DIRECTDEBIT"
            .FType = SAFDataType.SAFDTBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "DISABLEEINVOICEDEBTS"
            .FType = SAFDataType.SAFDTBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "DISABLEKMDINF"
            .FType = SAFDataType.SAFDTBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        ' DXCODE is unique as well. Update generates it when it is empty, and the bank account
        ' codes built in AfterUpdate end with it.
        newField = fields.newField
        With newField
            .Name = "DXCODE"
            .FType = SAFDataType.SAFDTChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNoGridVisible) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .IndexType = IndexTypeEnum.SAFIndexUnique

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "E_MAIL"
            .FType = SAFDataType.SAFDTChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNoGridVisible) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "EAKCHANNELID"
            .FType = SAFDataType.SAFDTChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNoGridVisible) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "EINVOICECONTRACT"
            .FType = SAFDataType.SAFDTBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        ' The True default matches the UpdateTableStruc step that sets the column to 1 on existing
        ' rows.
        newField = fields.newField
        With newField
            .Name = "EINVOICEPRESENT"
            .FType = SAFDataType.SAFDTBoolean
            .DefaultValue = "True"
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "EMAILEDTS"
            .FType = SAFDataType.SAFDTDateTime
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "EXPORTCODE"
            .FType = SAFDataType.SAFDTChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNoGridVisible) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "FACTORING"
            .FType = SAFDataType.SAFDTBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "FAX"
            .FType = SAFDataType.SAFDTChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNoGridVisible) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "INREGIONFLOW"
            .FType = SAFDataType.SAFDTChar
            .Size = 1
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "INVOICEE_MAIL"
            .FType = SAFDataType.SAFDTChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNoGridVisible) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IR_CREDITORDEBT"
            .FType = SAFDataType.SAFDTDouble
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IR_FINANCELABEL"
            .FType = SAFDataType.SAFDTBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IR_FINANCERATING"
            .FType = SAFDataType.SAFDTVariant
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IR_STATUS"
            .FType = SAFDataType.SAFDTChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNoGridVisible) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IR_TAXDEBT"
            .FType = SAFDataType.SAFDTDouble
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "LEGALADDR"
            .FType = SAFDataType.SAFDTChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNoGridVisible) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "LEGALCITY"
            .FType = SAFDataType.SAFDTChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNoGridVisible) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "LOCATIONADDR"
            .FType = SAFDataType.SAFDTChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNoGridVisible) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "LOCATIONCITY"
            .FType = SAFDataType.SAFDTChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNoGridVisible) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "MAILINGEINVOICE"
            .FType = SAFDataType.SAFDTBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "MESSAGE"
            .FType = SAFDataType.SAFDTChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNoGridVisible) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        ' The control indexes on NAME, REGNO and the foreign keys line up with the I_GRCompany_
        ' entries in the default params.
        newField = fields.newField
        With newField
            .Name = "NAME"
            .FType = SAFDataType.SAFDTChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNoGridVisible) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .IndexType = IndexTypeEnum.SAFIndexControl

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "NOTCREATEINVOICE"
            .FType = SAFDataType.SAFDTBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "NOTMAILDOCUMENTS"
            .FType = SAFDataType.SAFDTBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "PAYMENTBALANCECODE"
            .FType = SAFDataType.SAFDTLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "PAYMENTCOST"
            .FType = SAFDataType.SAFDTChar
            .Size = 3
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "PENALTYPERCENT"
            .FType = SAFDataType.SAFDTVariant
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "PHONE"
            .FType = SAFDataType.SAFDTChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNoGridVisible) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "PRICECUT"
            .FType = SAFDataType.SAFDTVariant
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "PRICECUTP"
            .FType = SAFDataType.SAFDTVariant
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "PRICELIST"
            .FType = SAFDataType.SAFDTChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNoGridVisible) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "REFERENCENO"
            .FType = SAFDataType.SAFDTChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNoGridVisible) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "REFERENCENOREQ"
            .FType = SAFDataType.SAFDTBoolean
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "REFERENCENOS"
            .FType = SAFDataType.SAFDTChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNoGridVisible) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "REGNO"
            .FType = SAFDataType.SAFDTChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNoGridVisible) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True
            .IndexType = IndexTypeEnum.SAFIndexControl

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "SAFINDEX"
            .FType = SAFDataType.SAFDTChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNoGridVisible) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "TAXOFFICECODE"
            .FType = SAFDataType.SAFDTChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNoGridVisible) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        ' Update stamps TS with the current time.
        newField = fields.newField
        With newField
            .Name = "TS"
            .FType = SAFDataType.SAFDTDateTime
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSavedInDB) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "UNITPRICEACCURACY"
            .FType = SAFDataType.SAFDTLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "WWWADDR"
            .FType = SAFDataType.SAFDTChar
            .Size = 127
            .Attributes(ISAFFieldAttributeEnum.SAFFieldNoGridVisible) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSystem) = True

        End With
        fields.Add(newField)

        ' The ID foreign-key columns from here on are saved in the database and marked required.
        ' The dataset fields further down use them to load linked records.
        newField = fields.newField
        With newField
            .Name = "IDGRCURRENCY"
            .FType = SAFDataType.SAFDTLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSavedInDB) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldRequired) = True

        End With
        fields.Add(newField)

        ' IDDEBTACCOUNT is also the fallback account for voucher rows and invoices in
        ' JoinCompanyPayments.
        newField = fields.newField
        With newField
            .Name = "IDDEBTACCOUNT"
            .FType = SAFDataType.SAFDTLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSavedInDB) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldRequired) = True
            .IndexType = IndexTypeEnum.SAFIndexControl

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDPURCHASEACCOUNT"
            .FType = SAFDataType.SAFDTLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSavedInDB) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldRequired) = True
            .IndexType = IndexTypeEnum.SAFIndexControl

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDPADVANCEACCOUNT"
            .FType = SAFDataType.SAFDTLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSavedInDB) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldRequired) = True
            .IndexType = IndexTypeEnum.SAFIndexControl

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDSADVANCEACCOUNT"
            .FType = SAFDataType.SAFDTLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSavedInDB) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldRequired) = True
            .IndexType = IndexTypeEnum.SAFIndexControl

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDGRTERMPAYMENT"
            .FType = SAFDataType.SAFDTLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSavedInDB) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldRequired) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDGRTERMDELIVERY"
            .FType = SAFDataType.SAFDTLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSavedInDB) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldRequired) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDGRTERMPAYMENTP"
            .FType = SAFDataType.SAFDTLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSavedInDB) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldRequired) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDGRTERMDELIVERYP"
            .FType = SAFDataType.SAFDTLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSavedInDB) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldRequired) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDSALESMANAGER"
            .FType = SAFDataType.SAFDTLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSavedInDB) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldRequired) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDPURCHASINGAGENT"
            .FType = SAFDataType.SAFDTLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSavedInDB) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldRequired) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDGRTAX"
            .FType = SAFDataType.SAFDTLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSavedInDB) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldRequired) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDGRPRICELIST"
            .FType = SAFDataType.SAFDTLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSavedInDB) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldRequired) = True
            .IndexType = IndexTypeEnum.SAFIndexControl

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDGRPRICELISTP"
            .FType = SAFDataType.SAFDTLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSavedInDB) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldRequired) = True
            .IndexType = IndexTypeEnum.SAFIndexControl

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDGRPRICELISTC"
            .FType = SAFDataType.SAFDTLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSavedInDB) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldRequired) = True
            .IndexType = IndexTypeEnum.SAFIndexControl

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDGRCOMPANYPRICECAT"
            .FType = SAFDataType.SAFDTLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSavedInDB) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldRequired) = True
            .IndexType = IndexTypeEnum.SAFIndexControl

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDGRCOMPANYPRICECATP"
            .FType = SAFDataType.SAFDTLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSavedInDB) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldRequired) = True
            .IndexType = IndexTypeEnum.SAFIndexControl

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDFIRST"
            .FType = SAFDataType.SAFDTLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSavedInDB) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldRequired) = True
            .IndexType = IndexTypeEnum.SAFIndexControl

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDSETTLCOMPANY"
            .FType = SAFDataType.SAFDTLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSavedInDB) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldRequired) = True
            .IndexType = IndexTypeEnum.SAFIndexControl

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDDRINTRTRANSPORT"
            .FType = SAFDataType.SAFDTLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSavedInDB) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldRequired) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDDRINTRCUSTOMSPROC"
            .FType = SAFDataType.SAFDTLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSavedInDB) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldRequired) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDDRINTRTERMDELIVERY"
            .FType = SAFDataType.SAFDTLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSavedInDB) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldRequired) = True

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDGRCLASS"
            .FType = SAFDataType.SAFDTLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSavedInDB) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldRequired) = True
            .IndexType = IndexTypeEnum.SAFIndexControl

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "IDOWNERBACC"
            .FType = SAFDataType.SAFDTLong
            .Attributes(ISAFFieldAttributeEnum.SAFFieldSavedInDB) = True
            .Attributes(ISAFFieldAttributeEnum.SAFFieldRequired) = True

        End With
        fields.Add(newField)

        ' Child collections use the LinkQuery IDGRCOMPANY=<?>. The LinkProperty names the child
        ' column and the field of this record that supplies the value, and the SaveWithParent and
        ' SaveAndClear attributes are set on these links.
        newField = fields.newField
        With newField
            .Name = "GRCOMPANYCATREL"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "GRCOMPANYCATREL"
            .LinkAttributes = LinkAttributeEnum.SAFLinkSaveWithParent + LinkAttributeEnum.SAFLinkSaveAndClear
            .LinkQuery = "IDGRCOMPANY=<?>"

            With .LinkProperty
                .Name = "IDGRCOMPANY"
                .Value = "ID"

            End With

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "GRCOMPCONTPERSON"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "GRCOMPCONTPERSON"
            .LinkAttributes = LinkAttributeEnum.SAFLinkSaveWithParent + LinkAttributeEnum.SAFLinkSaveAndClear
            .LinkQuery = "IDGRCOMPANY=<?>"

            With .LinkProperty
                .Name = "IDGRCOMPANY"
                .Value = "ID"

            End With

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "GRCOMMENT"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "GRCOMMENT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkSaveWithParent + LinkAttributeEnum.SAFLinkSaveAndClear
            .LinkQuery = "IDGRCOMPANY=<?>"

            With .LinkProperty
                .Name = "IDGRCOMPANY"
                .Value = "ID"

            End With

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "GRBANKACCOUNT"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "GRBANKACCOUNT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkSaveWithParent + LinkAttributeEnum.SAFLinkSaveAndClear
            .LinkQuery = "IDGRCOMPANY=<?>"

            With .LinkProperty
                .Name = "IDGRCOMPANY"
                .Value = "ID"

            End With

        End With
        fields.Add(newField)

        ' Single related records are loaded by ID=<?> with LinkOneToOneByID, taking the value from
        ' the matching ID column of this record.
        newField = fields.newField
        With newField
            .Name = "GRCURRENCY"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "GRCURRENCY"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOneByID
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCURRENCY"

            End With

        End With
        fields.Add(newField)

        ' Several account fields link to the same BRACCOUNT object and differ only in which ID
        ' column feeds the query.
        newField = fields.newField
        With newField
            .Name = "DEBTACCOUNT"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOneByID
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDDEBTACCOUNT"

            End With

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "PURCHASEACCOUNT"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOneByID
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDPURCHASEACCOUNT"

            End With

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "PADVANCEACCOUNT"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOneByID

            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDPADVANCEACCOUNT"

            End With

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "SADVANCEACCOUNT"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "BRACCOUNT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOneByID

            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDSADVANCEACCOUNT"

            End With

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "GRCOMPDELIVERYADDR"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "GRCOMPDELIVERYADDR"
            .LinkAttributes = LinkAttributeEnum.SAFLinkSaveWithParent + LinkAttributeEnum.SAFLinkSaveAndClear
            .LinkQuery = "IDGRCOMPANY=<?>"

            With .LinkProperty
                .Name = "IDGRCOMPANY"
                .Value = "ID"

            End With

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "GRTERMPAYMENT"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "GRTERMPAYMENT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOneByID

            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTERMPAYMENT"

            End With

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "GRTERMDELIVERY"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "GRTERMDELIVERY"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOneByID

            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTERMDELIVERY"

            End With

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "GRTERMPAYMENTP"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "GRTERMPAYMENT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOneByID

            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTERMPAYMENTP"

            End With

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "GRTERMDELIVERYP"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "GRTERMDELIVERY"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOneByID

            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTERMDELIVERYP"

            End With

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "SALESMANAGER"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOneByID

            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDSALESMANAGER"

            End With

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "PURCHASINGAGENT"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "EREMPLOYEE"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOneByID

            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDPURCHASINGAGENT"

            End With

        End With
        fields.Add(newField)

        ' GRPROJECT is a one-to-many link by parent ID, without the save-with-parent attributes.
        newField = fields.newField
        With newField
            .Name = "GRPROJECT"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "GRPROJECT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToNByParentID
            .LinkQuery = "IDGRCOMPANY=<?>"

            With .LinkProperty
                .Name = "IDGRCOMPANY"
                .Value = "ID"

            End With

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "GRTAX"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "GRTAX"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOneByID

            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRTAX"

            End With

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "GRCOMPREPORT"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "GRCOMPREPORT"
            ' GRCOMPREPORT combines the save attributes with SAFLinkOneToN.
            .LinkAttributes = LinkAttributeEnum.SAFLinkSaveWithParent + LinkAttributeEnum.SAFLinkSaveAndClear + LinkAttributeEnum.SAFLinkOneToN
            .LinkQuery = "IDGRCOMPANY=<?>"

            With .LinkProperty
                .Name = "IDGRCOMPANY"
                .Value = "ID"

            End With

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "GRPRICELIST"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "GRPRICELIST"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOneByID

            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRPRICELIST"

            End With

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "GRPRICELISTP"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "GRPRICELIST"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOneByID

            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRPRICELISTP"

            End With

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "GRPRICELISTC"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "GRPRICELIST"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOneByID

            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRPRICELISTC"

            End With

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "GRCOMPANYPRICECAT"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "GRCOMPANYPRICECAT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOneByID

            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPANYPRICECAT"

            End With

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "GRCOMPANYPRICECATP"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "GRCOMPANYPRICECAT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOneByID

            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCOMPANYPRICECATP"

            End With

        End With
        fields.Add(newField)

        ' NEXT and FIRST link companies to each other through IDFIRST. NEXT lists the companies
        ' whose IDFIRST is this ID; FIRST loads the company this record points to.
        newField = fields.newField
        With newField
            .Name = "NEXT"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToNByParentID
            .LinkQuery = "IDFIRST=<?>"

            With .LinkProperty
                .Name = "IDFIRST"
                .Value = "ID"

            End With

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "FIRST"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOneByID
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDFIRST"

            End With

        End With
        fields.Add(newField)

        ' SETTLCCOMPANY and SETTLCOMPANY form the same kind of pair over IDSETTLCOMPANY.
        newField = fields.newField
        With newField
            .Name = "SETTLCCOMPANY"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToNByParentID
            .LinkQuery = "IDSETTLCOMPANY=<?>"

            With .LinkProperty
                .Name = "IDSETTLCOMPANY"
                .Value = "ID"

            End With

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "SETTLCOMPANY"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "GRCOMPANY"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOneByID
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDSETTLCOMPANY"

            End With

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "DRINTRTRANSPORT"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "DRINTRTRANSPORT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOneByID
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRINTRTRANSPORT"

            End With

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "DRINTRCUSTOMSPROC"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "DRINTRCUSTOMSPROC"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOneByID
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRINTRCUSTOMSPROC"

            End With

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "GRCPRICELCOMPANY"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "GRCPRICELCOMPANY"
            .LinkAttributes = LinkAttributeEnum.SAFLinkSaveWithParent + LinkAttributeEnum.SAFLinkSaveAndClear
            .LinkQuery = "IDGRCOMPANY=<?>"

            With .LinkProperty
                .Name = "IDGRCOMPANY"
                .Value = "ID"

            End With

        End With
        fields.Add(newField)

        ' Three links reach GDOCUMENT through different columns: IDOWNER, IDPARTNER and
        ' IDGRCOMPANY.
        newField = fields.newField
        With newField
            .Name = "OWNERGDOC"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "GDOCUMENT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToNByParentID
            .LinkQuery = "IDOWNER=<?>"

            With .LinkProperty
                .Name = "IDOWNER"
                .Value = "ID"

            End With

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "PARTNERGDOC"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "GDOCUMENT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToNByParentID
            .LinkQuery = "IDPARTNER=<?>"

            With .LinkProperty
                .Name = "IDPARTNER"
                .Value = "ID"

            End With

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "GDOCUMENT"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "GDOCUMENT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToNByParentID

            .LinkQuery = "IDGRCOMPANY=<?>"

            With .LinkProperty
                .Name = "IDGRCOMPANY"
                .Value = "ID"

            End With

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "DRINTRTERMDELIVERY"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "DRINTRTERMDELIVERY"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOneByID

            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDDRINTRTERMDELIVERY"

            End With

        End With
        fields.Add(newField)

        ' Contracts are linked by owner and by partner, in the same way as documents.
        newField = fields.newField
        With newField
            .Name = "OWNERCONTRACT"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "GDCONTRACT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToNByParentID
            .LinkQuery = "IDOWNER=<?>"

            With .LinkProperty
                .Name = "IDOWNER"
                .Value = "ID"

            End With

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "PARTNERCONTRACT"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "GDCONTRACT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToNByParentID

            .LinkQuery = "IDPARTNER=<?>"

            With .LinkProperty
                .Name = "IDPARTNER"
                .Value = "ID"

            End With

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "GRCLASS"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "GRCLASS"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOneByID
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDGRCLASS"

            End With

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "SAFBTRANSACTION"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "SAFBTRANSACTION"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToNByParentID

            .LinkQuery = "IDGRCOMPANY=<?>"

            With .LinkProperty
                .Name = "IDGRCOMPANY"
                .Value = "ID"

            End With

        End With
        fields.Add(newField)

        newField = fields.newField
        With newField
            .Name = "OWNERBACC"
            .FType = SAFDataType.SAFDTDataSet
            .LinkObject = "GRBANKACCOUNT"
            .LinkAttributes = LinkAttributeEnum.SAFLinkOneToOneByID
            .LinkQuery = "ID=<?>"

            With .LinkProperty
                .Name = "ID"
                .Value = "IDOWNERBACC"

            End With

        End With
        fields.Add(newField)


        ' The base query reads every column of GRCOMPANY.
        mData.Query = "SELECT * FROM GRCOMPANY"

    End Sub


    ''' <summary>
    ''' This type name also serves as the table name in the SQL built by AggregateRecords.
    ''' </summary>
    Private ReadOnly Property ISAFObject_SAFType() As String Implements ISAFObject.SAFType
        Get
            ISAFObject_SAFType = "GRCompany"
        End Get
    End Property

    Private Function ISAFObject_Init() As Boolean Implements ISAFObject.Init

        Return mData.Init()

    End Function

    ''' <summary>
    ''' The new record is not given a Code here, and IsValid rejects an empty Code.
    ''' </summary>
    Private Function ISAFObject_AddNew() As Boolean Implements ISAFObject.AddNew
        Return mData.AddNew()

    End Function

    ''' <summary>
    ''' Prepares the record and saves it. A missing DXCode or ExportCode is generated, TS is
    ''' stamped, a flag bit is cleared, and unique fields are checked before the inner Update runs.
    ''' The SYS_FLAGS expression x And (x Xor b) clears only bit b: with x = 0110 and b = 0010, x
    ''' Xor b is 0100, and x And 0100 is 0100. A failed unique check cancels the pending edit and
    ''' returns False with the message stored.
    ''' </summary>
    Private Function ISAFObject_Update() As Boolean Implements ISAFObject.Update
        Dim lCheck As String

        'Set value with OnUpdate - Use system attributes
        If (CType(mData.Field("DXCode"), String) = "") Then
            ' An empty DXCode is generated by GetDXCode from the inner object.
            mData.Field("DXCode") = ServFunctions.SAFServFunctions.GetDXCode(mData, "")
        Else
            ' With the UpdateRegisterXML option on, a non-empty DXCode is overwritten by Code on
            ' every save.
            If CBool(mSAFConnect.GetUserOption(0, "GDocument", "UpdateRegisterXML", 0, False)) Then
                mData.Field("DXCode") = mData.Field("Code")
            End If
        End If


        mData.Field("TS") = Now

        'Clear document state flag
        mData.let_Field("SYS_FLAGS", CInt(mData.Field("SYS_FLAGS")) And (CInt(mData.Field("SYS_FLAGS")) Xor SAFSysFlagEnum.SAFSysDirtyRegister))

        ' An empty ExportCode is filled in the same way as DXCode.
        If CType(mData.Field("ExportCode"), String) = "" Then mData.Field("ExportCode") = ServFunctions.SAFServFunctions.GetDXCode(mData, "")

        'Test unique fields        
        lCheck = ServFunctions.SAFServFunctions.CheckUniqueFields(mData)
        ' An empty result means no unique-field conflict, and the inner Update then decides the
        ' final result.
        If (lCheck = "") Then
            Return mData.Update()
        Else
            ' The pending edit is cancelled before the error details are recorded.
            ISAFObject_CancelUpdate()


            ' The inner error code is set to False next to the description.
            mData.Attributes(ISAFObjectAttributeEnum.SAFObjectErrorCode) = False
            ' The text is stored on the inner object, for IsValid to copy, and in mErrorDescription,
            ' which this object's Attributes getter answers for SAFObjectErrorDescription.
            mData.Attributes(ISAFObjectAttributeEnum.SAFObjectErrorDescription) = lCheck
            mErrorDescription = lCheck
            Return False

        End If

    End Function

    ''' <summary>
    ''' Also called by Update when the unique check fails.
    ''' </summary>
    Private Function ISAFObject_CancelUpdate() As Boolean Implements ISAFObject.CancelUpdate
        Return mData.CancelUpdate()
    End Function

    Private Function ISAFObject_Delete() As Boolean Implements ISAFObject.Delete
        Return mData.Delete()
    End Function
    '----------------------------------------------------------------------------------------
    Private Function ISAFObject_Move(ByVal off As Integer, Optional ByVal start As Object = Nothing) As Boolean Implements ISAFObject.Move
        ' Move and the navigation members below pass straight through, so the current record
        ' position is held only by the inner object.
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
            Return mData.Count
        End Get
    End Property
    '----------------------------------------------------------------------------------------
    Private Function ISAFObject_Requery(Optional ByVal memberQuery As Boolean = True, Optional ByVal deep As Boolean = False, Optional ByVal localQuery As Boolean = False) As Boolean Implements ISAFObject.Requery
        Return mData.Requery(memberQuery, deep, localQuery)
    End Function
    Private Function ISAFObject_Find(ByVal vFind As String, Optional ByVal direction As SAFFindDirectionEnum = SAFFindDirectionEnum.SAFFindNext) As Boolean Implements ISAFObject.Find
        Return mData.Find(vFind, direction)
    End Function
    Private Function ISAFObject_ChangeStructure(ByVal newFields As ISAFFields) As Boolean Implements ISAFObject.ChangeStructure
        Return mData.ChangeStructure(newFields)
    End Function
    '----------------------------------------------------------------------------------------
    Private ReadOnly Property ISAFObject_LinkProperty() As ISAFProperty Implements ISAFObject.LinkProperty
        Get
            Return mData.LinkProperty
        End Get
    End Property

    ''' <summary>
    ''' Rows come from the inner object, with every argument passed unchanged.
    ''' </summary>
    Private Function ISAFObject_GetRows(Optional ByVal rows As Integer = -1, Optional ByVal start As Object = Nothing, Optional ByVal fields As Object = Nothing, Optional ByVal includeBookmarks As Boolean = True) As Object Implements ISAFObject.GetRows
        Return mData.GetRows(rows, start, fields, includeBookmarks)
    End Function
    '----------------------------------------------------------------------------------------
    Private ReadOnly Property ISAFObject_Fields() As ISAFFields Implements ISAFObject.Fields
        Get
            ' Returns the collection that InitFields filled.
            Return mData.Fields
        End Get
    End Property
    '----------------------------------------------------------------------------------------
    Private Property ISAFObject_Field(ByVal pIndex As String) As Object Implements ISAFObject.Field
        Get
            Return mData.Field(pIndex)
        End Get
        Set(ByVal Value As Object)
            ' Object references other than strings are assigned by reference. IsReference is also
            ' True for strings, so they are excluded here and take the value path below.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Field(pIndex) = Value
            Else
                ' A dotted name such as GRCURRENCY.Code is split at the first dot. The part before
                ' it names a member dataset field, and the rest, including any further dots, is
                ' set on that member. The search uses binary comparison despite Option Compare
                ' Text.
                If InStr(1, pIndex, ".", CompareMethod.Binary) > 0 Then
                    Dim lMember As ISAFObject

                    ' The TransPath attribute is switched on before the member is fetched.
                    mData.let_Attributes(ISAFObjectAttributeEnum.SAFObjectTransPath, True)
                    Dim lDotPos As Integer = InStr(1, pIndex, ".", CompareMethod.Binary)
                    lMember = mData.Field(Left(pIndex, lDotPos - 1))
                    ' The part before the dot must name a dataset field, because its value is used
                    ' as an ISAFObject.
                    lMember.Field(Mid(pIndex, lDotPos + 1)) = Value
                Else
                    ' Plain names are set by value through let_Field.
                    mData.let_Field(pIndex, Value)

                End If
            End If
        End Set
    End Property

    '----------------------------------------------------------------------------------------
    Private Property ISAFObject_Order() As String Implements ISAFObject.Order
        Get
            ' Order, Filter and Query read and write the inner object's values; Query starts as
            ' the statement set in InitFields.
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
    '----------------------------------------------------------------------------------------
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
    '----------------------------------------------------------------------------------------
    Private Property ISAFObject_Bookmark() As Object Implements ISAFObject.Bookmark
        Get
            Return mData.Bookmark
        End Get
        Set(ByVal value As Object)
            mData.Bookmark = value
        End Set
    End Property

    '----------------------------------------------------------------------------------------
    'Attributes
    '----------------------------------------------------------------------------------------
    Private Property ISAFObject_Attributes(ByVal index As ISAFObjectAttributeEnum) As Object Implements ISAFObject.Attributes
        Get
            ' A few attributes are answered here, and all the others come from the inner object.
            Select Case index
                ' Default params describe the table's keys and indexes: ID as the clustered
                ' primary key, unique indexes on CODE and DXCODE, and single-field indexes named
                ' I_GRCompany_ plus the column. A new params object is built on each read.
                Case ISAFObjectAttributeEnum.SAFObjectDefaultParams
                    'Default params
                    Dim params As ISAFParams

                    params = mSAFConnect.Parent.newISAFParams()

                    '-----------------------------------
                    'Primary and unique keys
                    ServFunctions.SAFServFunctions.ParamsValue(params, "Clustered") = "ID"
                    ServFunctions.SAFServFunctions.ParamsValue(params, "Primary") = "ID"

                    'Code - Unique
                    ServFunctions.SAFServFunctions.ParamsValue(params, "U_GRCompany_CODE", "Unique") = True
                    ' Each index entry keeps its settings under the index name, with Field_1 as
                    ' its first and only column.
                    ServFunctions.SAFServFunctions.ParamsValue(params, "U_GRCompany_CODE", "Field_1") = "CODE"
                    'DXCODE - Unique
                    ServFunctions.SAFServFunctions.ParamsValue(params, "U_GRCompany_DXCODE", "Unique") = True
                    ServFunctions.SAFServFunctions.ParamsValue(params, "U_GRCompany_DXCODE", "Field_1") = "DXCODE"

                    'Name - Index
                    ServFunctions.SAFServFunctions.ParamsValue(params, "I_GRCompany_NAME", "Field_1") = "NAME"
                    'Regno - Index
                    ServFunctions.SAFServFunctions.ParamsValue(params, "I_GRCompany_REGNO", "Field_1") = "REGNO"
                    'IDDebtAccount - Index
                    ServFunctions.SAFServFunctions.ParamsValue(params, "I_GRCompany_IDDEBTACCOUNT", "Field_1") = "IDDEBTACCOUNT"

                    'IDPurchaseAccount - Index
                    ServFunctions.SAFServFunctions.ParamsValue(params, "I_GRCompany_IDPURCHASEACCOUNT", "Field_1") = "IDPURCHASEACCOUNT"

                    'IDPAdvanceAccount - Index
                    ServFunctions.SAFServFunctions.ParamsValue(params, "I_GRCompany_IDPADVANCEACCOUNT", "Field_1") = "IDPADVANCEACCOUNT"

                    'IDSAdvanceAccount - Index
                    ServFunctions.SAFServFunctions.ParamsValue(params, "I_GRCompany_IDSADVANCEACCOUNT", "Field_1") = "IDSADVANCEACCOUNT"

                    'IDGRPriceList - Index
                    ServFunctions.SAFServFunctions.ParamsValue(params, "I_GRCompany_IDGRPRICELIST", "Field_1") = "IDGRPRICELIST"

                    'IDGRPriceListP - Index
                    ServFunctions.SAFServFunctions.ParamsValue(params, "I_GRCompany_IDGRPRICELISTP", "Field_1") = "IDGRPRICELISTP"

                    'IDGRPriceListC - Index
                    ServFunctions.SAFServFunctions.ParamsValue(params, "I_GRCompany_IDGRPRICELISTC", "Field_1") = "IDGRPRICELISTC"

                    'IDGRCompanyPriceCat - Index
                    ServFunctions.SAFServFunctions.ParamsValue(params, "I_GRCompany_IDGRCOMPANYPRICECAT", "Field_1") = "IDGRCOMPANYPRICECAT"

                    'IDGRCompanyPriceCatP - Index
                    ServFunctions.SAFServFunctions.ParamsValue(params, "I_GRCompany_IDGRCOMPANYPRICECATP", "Field_1") = "IDGRCOMPANYPRICECATP"

                    'IDFirst - Index
                    ServFunctions.SAFServFunctions.ParamsValue(params, "I_GRCompany_IDFIRST", "Field_1") = "IDFIRST"

                    'IDSettlCompany - Index
                    ServFunctions.SAFServFunctions.ParamsValue(params, "I_GRCompany_IDSETTLCOMPANY", "Field_1") = "IDSETTLCOMPANY"
                    'IDGRClass - Index
                    ServFunctions.SAFServFunctions.ParamsValue(params, "I_GRCompany_IDGRCLASS", "Field_1") = "IDGRCLASS"


                    '-----------------------------------
                    Return params

                ' Returns a two-dimensional array of referencing objects. Each row holds an object
                ' type, the column in that type that refers to a company, and a Boolean flag. The
                ' bounds are inclusive, so NoOfLinks 100 gives 101 rows, all filled; adding an
                ' entry requires raising the constant.
                Case ISAFObjectAttributeEnum.SAFObjectMembers
                    'SAF Objects
                    Const NoOfLinks = 100
                    Dim Members(NoOfLinks, 2) As Object

                    Members(0, 0) = "GRCompanyCatRel"
                    Members(0, 1) = "IDGRCOMPANY"
                    Members(0, 2) = False
                    Members(1, 0) = "GRCompContPerson"
                    Members(1, 1) = "IDGRCOMPANY"
                    Members(1, 2) = False
                    Members(2, 0) = "GRComment"
                    Members(2, 1) = "IDGRCOMPANY"
                    Members(2, 2) = False
                    Members(3, 0) = "GRBankAccount"
                    Members(3, 1) = "IDGRCOMPANY"
                    Members(3, 2) = False
                    ' Some types appear once for each referring column; GRBankAccount refers both
                    ' by IDGRCOMPANY and by IDACCOUNTHOLDER.
                    Members(4, 0) = "GRBankAccount"
                    Members(4, 1) = "IDACCOUNTHOLDER"
                    Members(4, 2) = True
                    Members(5, 0) = "GRCompDeliveryAddr"
                    Members(5, 1) = "IDGRCOMPANY"
                    Members(5, 2) = False
                    Members(6, 0) = "GRProject"
                    Members(6, 1) = "IDGRCOMPANY"
                    Members(6, 2) = True
                    Members(7, 0) = "GRTax"
                    Members(7, 1) = "IDTAXPAYER"
                    Members(7, 2) = True
                    Members(8, 0) = "GRCompReport"
                    Members(8, 1) = "IDGRCOMPANY"
                    Members(8, 2) = False
                    ' GRCompany refers to itself through IDFIRST and IDSETTLCOMPANY, the same
                    ' columns as the NEXT and SETTLCCOMPANY links.
                    Members(9, 0) = "GRCompany"
                    Members(9, 1) = "IDFIRST"
                    Members(9, 2) = True
                    Members(10, 0) = "GRCompany"
                    Members(10, 1) = "IDSETTLCOMPANY"
                    Members(10, 2) = True
                    Members(11, 0) = "GRArticle"
                    Members(11, 1) = "IDGRCOMPANY"
                    Members(11, 2) = True
                    Members(12, 0) = "GRCPriceLCompany"
                    Members(12, 1) = "IDGRCOMPANY"
                    Members(12, 2) = False
                    Members(13, 0) = "CADocRow"
                    Members(13, 1) = "IDGRCOMPANY"
                    Members(13, 2) = True
                    Members(14, 0) = "CPReportRow"
                    Members(14, 1) = "IDGRCOMPANY"
                    Members(14, 2) = False
                    Members(15, 0) = "GDDraftRow"
                    Members(15, 1) = "IDGRCOMPANY"
                    Members(15, 2) = True
                    Members(16, 0) = "GUDocumentRow"
                    Members(16, 1) = "IDGRCOMPANY"
                    Members(16, 2) = True
                    Members(17, 0) = "GDocument"
                    Members(17, 1) = "IDOWNER"
                    Members(17, 2) = True
                    Members(18, 0) = "GDocument"
                    Members(18, 1) = "IDPARTNER"
                    Members(18, 2) = True
                    Members(19, 0) = "GDocument"
                    Members(19, 1) = "IDGRCOMPANY"
                    Members(19, 2) = True
                    ' Booking rows are listed twice, once for the D company column and once for
                    ' the C company column.
                    Members(20, 0) = "BBookingRow"
                    Members(20, 1) = "IDD_GRCOMPANY"
                    Members(20, 2) = True
                    Members(21, 0) = "BBookingRow"
                    Members(21, 1) = "IDC_GRCOMPANY"
                    Members(21, 2) = True
                    Members(22, 0) = "BDBookingORow"
                    Members(22, 1) = "IDD_GRCOMPANY"
                    Members(22, 2) = True
                    Members(23, 0) = "BDBookingORow"
                    Members(23, 1) = "IDC_GRCOMPANY"
                    Members(23, 2) = True
                    Members(24, 0) = "BTBookingRow"
                    Members(24, 1) = "IDD_GRCOMPANY"
                    Members(24, 2) = False
                    Members(25, 0) = "BTBookingRow"
                    Members(25, 1) = "IDC_GRCOMPANY"
                    Members(25, 2) = False
                    Members(26, 0) = "BPBookingRow"
                    Members(26, 1) = "IDD_GRCOMPANY"
                    Members(26, 2) = False
                    Members(27, 0) = "BPBookingRow"
                    Members(27, 1) = "IDC_GRCOMPANY"
                    Members(27, 2) = False
                    Members(28, 0) = "BQClosingRelation"
                    Members(28, 1) = "IDGRCOMPANY"
                    Members(28, 2) = True
                    Members(29, 0) = "BQClosingRelationRow"
                    Members(29, 1) = "IDGRCOMPANY"
                    Members(29, 2) = True
                    Members(30, 0) = "BPBalanceRow"
                    Members(30, 1) = "IDGRCOMPANY"
                    Members(30, 2) = False
                    Members(31, 0) = "BPDaybookRow"
                    Members(31, 1) = "IDD_GRCOMPANY"
                    Members(31, 2) = False
                    Members(32, 0) = "BPDaybookRow"
                    Members(32, 1) = "IDC_GRCOMPANY"
                    Members(32, 2) = False
                    Members(33, 0) = "BPFlowRow"
                    Members(33, 1) = "IDGRCOMPANY"
                    Members(33, 2) = False
                    Members(34, 0) = "BPGLedgerRow"
                    Members(34, 1) = "IDCORRESPGRCOMPANY"
                    Members(34, 2) = False
                    Members(35, 0) = "BPGLedgerRow"
                    Members(35, 1) = "IDGRCOMPANY"
                    Members(35, 2) = False
                    Members(36, 0) = "VDVoucherAddEntry"
                    Members(36, 1) = "IDD_GRCOMPANY"
                    Members(36, 2) = True
                    Members(37, 0) = "VDVoucherAddEntry"
                    Members(37, 1) = "IDC_GRCOMPANY"
                    Members(37, 2) = True
                    Members(38, 0) = "VDVoucherRow"
                    Members(38, 1) = "IDGRCOMPANY"
                    Members(38, 2) = True
                    Members(39, 0) = "VPBalanceDoc"
                    Members(39, 1) = "IDGRCOMPANY"
                    Members(39, 2) = False
                    Members(40, 0) = "VPBalanceVoucher"
                    Members(40, 1) = "IDGRCOMPANY"
                    Members(40, 2) = False
                    Members(41, 0) = "VPIBalanceRow"
                    Members(41, 1) = "IDGRCOMPANY"
                    Members(41, 2) = False
                    Members(42, 0) = "VPIBalanceDoc"
                    Members(42, 1) = "IDGRCOMPANY"
                    Members(42, 2) = False
                    Members(43, 0) = "VPIMadeOutDoc"
                    Members(43, 1) = "IDGRCOMPANY"
                    Members(43, 2) = False
                    Members(44, 0) = "VPIMadeOutVoucher"
                    Members(44, 1) = "IDGRCOMPANY"
                    Members(44, 2) = False
                    Members(45, 0) = "VPFlowRow"
                    Members(45, 1) = "IDGRCOMPANY"
                    Members(45, 2) = False
                    Members(46, 0) = "VPSettlVoucher"
                    Members(46, 1) = "IDGRCOMPANY"
                    Members(46, 2) = False
                    Members(47, 0) = "VPSettlDoc"
                    Members(47, 1) = "IDGRCOMPANY"
                    Members(47, 2) = False
                    Members(48, 0) = "VPTelebankRow"
                    Members(48, 1) = "IDGRCOMPANY"
                    Members(48, 2) = False
                    Members(49, 0) = "PDInvoiceRow"
                    Members(49, 1) = "IDGRCOMPANY"
                    Members(49, 2) = True
                    Members(50, 0) = "PDOrderRow"
                    Members(50, 1) = "IDGRCOMPANY"
                    Members(50, 2) = True
                    Members(51, 0) = "SDInvoiceRow"
                    Members(51, 1) = "IDGRCOMPANY"
                    Members(51, 2) = True
                    Members(52, 0) = "SDOrderRow"
                    Members(52, 1) = "IDGRCOMPANY"
                    Members(52, 2) = True
                    Members(53, 0) = "SPShipment"
                    Members(53, 1) = "IDGRCOMPANY"
                    Members(53, 2) = False
                    Members(54, 0) = "SDSupplyRow"
                    Members(54, 1) = "IDGRCOMPANY"
                    Members(54, 2) = True
                    Members(55, 0) = "GDContract"
                    Members(55, 1) = "IDGRCOMPANY"
                    Members(55, 2) = True
                    Members(56, 0) = "GDContract"
                    Members(56, 1) = "IDOWNER"
                    Members(56, 2) = True
                    Members(57, 0) = "GDContract"
                    Members(57, 1) = "IDPARTNER"
                    Members(57, 2) = True
                    Members(58, 0) = "GPCReportRow"
                    Members(58, 1) = "IDGRCOMPANY"
                    Members(58, 2) = False
                    Members(59, 0) = "DDStoreDRow"
                    Members(59, 1) = "IDGRCOMPANY"
                    Members(59, 2) = True
                    Members(60, 0) = "DPAMovementAmount"
                    Members(60, 1) = "IDGRCOMPANY"
                    Members(60, 2) = False
                    Members(61, 0) = "SAFUser"
                    Members(61, 1) = "IDPARTNER"
                    Members(61, 2) = True
                    Members(62, 0) = "WRPayAccount"
                    Members(62, 1) = "IDGRCOMPANY"
                    Members(62, 2) = True
                    Members(63, 0) = "WRPayHoldback"
                    Members(63, 1) = "IDGRCOMPANY"
                    Members(63, 2) = True
                    Members(64, 0) = "WRPerson"
                    Members(64, 1) = "IDGRCOMPANY"
                    Members(64, 2) = True
                    Members(65, 0) = "WRPersonAccount"
                    Members(65, 1) = "IDGRCOMPANY"
                    Members(65, 2) = True
                    Members(66, 0) = "WRPersonHoldback"
                    Members(66, 1) = "IDGRCOMPANY"
                    Members(66, 2) = True
                    Members(67, 0) = "WDocumentRow"
                    Members(67, 1) = "IDGRCOMPANY"
                    Members(67, 2) = True
                    Members(68, 0) = "WQReportRow"
                    Members(68, 1) = "IDGRCOMPANY"
                    Members(68, 2) = False
                    Members(69, 0) = "WPStatementRow"
                    Members(69, 1) = "IDGRCOMPANY"
                    Members(69, 2) = False
                    Members(70, 0) = "WPPersonRows"
                    Members(70, 1) = "IDGRCOMPANY"
                    Members(70, 2) = False
                    Members(71, 0) = "WPPayrollTaxRow"
                    Members(71, 1) = "IDGRCOMPANY"
                    Members(71, 2) = False
                    Members(72, 0) = "WPTaxRetINF11Row"
                    Members(72, 1) = "IDGRCOMPANY"
                    Members(72, 2) = False
                    Members(73, 0) = "WPTaxRetINF1Row_09"
                    Members(73, 1) = "IDGRCOMPANY"
                    Members(73, 2) = False
                    Members(74, 0) = "WPTaxReturnINF1"
                    Members(74, 1) = "IDGRCOMPANY"
                    Members(74, 2) = False
                    Members(75, 0) = "WPTaxReturnL3"
                    Members(75, 1) = "IDGRCOMPANY"
                    Members(75, 2) = False
                    Members(76, 0) = "WPReportRow"
                    Members(76, 1) = "IDGRCOMPANY"
                    Members(76, 2) = False
                    Members(77, 0) = "WRScheduleDoc"
                    Members(77, 1) = "IDGRCOMPANY"
                    Members(77, 2) = True
                    Members(78, 0) = "WRScheduleRecRow"
                    Members(78, 1) = "IDGRCOMPANY"
                    Members(78, 2) = True
                    Members(79, 0) = "WRShiftRow"
                    Members(79, 1) = "IDGRCOMPANY"
                    Members(79, 2) = True
                    Members(80, 0) = "DRStore"
                    Members(80, 1) = "IDGRCOMPANY"
                    Members(80, 2) = True
                    Members(81, 0) = "VPIKMDInf"
                    Members(81, 1) = "IDGRCOMPANY"
                    Members(81, 2) = False
                    Members(82, 0) = "WRTSDL3_2_15"
                    Members(82, 1) = "IDGRCOMPANY"
                    Members(82, 2) = True
                    Members(83, 0) = "WRTSDL3_3_15"
                    Members(83, 1) = "IDGRCOMPANY"
                    Members(83, 2) = True
                    Members(84, 0) = "WRTSDL6_200_15"
                    Members(84, 1) = "IDGRCOMPANY"
                    Members(84, 2) = True
                    Members(85, 0) = "WRTSDL7_100_15"
                    Members(85, 1) = "IDGRCOMPANY"
                    Members(85, 2) = True
                    Members(86, 0) = "WRTSDL7_200_15"
                    Members(86, 1) = "IDGRCOMPANY"
                    Members(86, 2) = True
                    Members(87, 0) = "WRTSDL7_400_15"
                    Members(87, 1) = "IDGRCOMPANY"
                    Members(87, 2) = True
                    Members(88, 0) = "WRTSDL7_500_15"
                    Members(88, 1) = "IDGRCOMPANY"
                    Members(88, 2) = True
                    Members(89, 0) = "WPTSDL3_2_15"
                    Members(89, 1) = "IDGRCOMPANY"
                    Members(89, 2) = False
                    Members(90, 0) = "WPTSDL3_3_15"
                    Members(90, 1) = "IDGRCOMPANY"
                    Members(90, 2) = False
                    Members(91, 0) = "WPTSDL6_200_15"
                    Members(91, 1) = "IDGRCOMPANY"
                    Members(91, 2) = False
                    Members(92, 0) = "WPTSDL7_100_15"
                    Members(92, 1) = "IDGRCOMPANY"
                    Members(92, 2) = False
                    Members(93, 0) = "WPTSDL7_200_15"
                    Members(93, 1) = "IDGRCOMPANY"
                    Members(93, 2) = False
                    Members(94, 0) = "GRArtCompletion"
                    Members(94, 1) = "IDGRCOMPANY"
                    Members(94, 2) = True
                    Members(95, 0) = "GRArtCompletionRow"
                    Members(95, 1) = "IDGRCOMPANY"
                    Members(95, 2) = True
                    Members(96, 0) = "SAFBTransaction"
                    Members(96, 1) = "IDGRCOMPANY"
                    Members(96, 2) = False
                    Members(97, 0) = "WRPersonINFEducation"
                    Members(97, 1) = "IDGRCOMPANY"
                    Members(97, 2) = True
                    Members(98, 0) = "WPINF14Education"
                    Members(98, 1) = "IDGRCOMPANY"
                    Members(98, 2) = False
                    Members(99, 0) = "GRObjectCatRel"
                    Members(99, 1) = "IDGRCOMPANY"
                    Members(99, 2) = True
                    ' The last row uses index 100, the upper bound, so the array has no spare row.
                    Members(100, 0) = "WRTSDL3_4"
                    Members(100, 1) = "IDGRCOMPANY"
                    Members(100, 2) = True

                    '-----------------------------------
                    Return Members
                    '-----------------------------------   

                Case ISAFObjectAttributeEnum.SAFObjectErrorDescription : Return mErrorDescription                                       'SAFObjectErrorDescription
                ' Audit, Changed and MinSafVersion return fixed values that do not depend on the
                ' current record.
                Case ISAFObjectAttributeEnum.SAFObjectAudit : Return False                                                                   'SAFObjectAudit
                Case ISAFObjectAttributeEnum.SAFObjectChanged : Return True                                                                   'SAFObjectIsChanged
                Case ISAFObjectAttributeEnum.SAFObjectMinSafVersion : Return 33                                                                'SAFObjectMinimalSAFVersion
                Case Else
                    '-----------------------------------   
                    Return mData.Attributes(index)
            End Select
        End Get
        Set(ByVal Value As Object)
            ' This uses the same reference/value split as the Field setter.
            If IsReference(Value) AndAlso Not TypeOf Value Is String Then
                mData.Attributes(index) = Value
            Else
                mData.let_Attributes(index, Value)
            End If
        End Set
    End Property
    '----------------------------------------------------------------------------------------
    'TAG
    '----------------------------------------------------------------------------------------
    Private Property ISAFObject_Tag() As Object Implements ISAFObject.Tag
        Get
            Return mData.Tag
        End Get
        Set(ByVal value As Object)
            mData.Tag = value
        End Set
    End Property
    '----------------------------------------------------------------------------------------
    'SAFCon
    '----------------------------------------------------------------------------------------
    Private Property ISAFObject_SAFConnect() As ISAFConnect Implements ISAFObject.SAFConnect
        Get
            Return mSAFConnect
        End Get
        Set(ByVal value As ISAFConnect)
            ' The connection is replaced on every assignment, but the inner object is created only
            ' on the first one. Later assignments do not change the connection the inner object
            ' was given.
            mSAFConnect = value
            If (mData Is Nothing) Then
                ' The inner implementation is supplied by the connection.
                mData = mSAFConnect.GetISAFObjectImpl()
                ' Parent is pointed at this wrapper and the connection is passed on before
                ' InitFields builds the schema on the new inner object.
                mData.Parent = Me
                mData.SAFConnect = mSAFConnect

                'Initialize Fields
                InitFields()

            End If
        End Set
    End Property
    '----------------------------------------------------------------------------------------
    Private Property ISAFObject_Parent() As ISAFObject Implements ISAFObject.Parent
        Get
            Return mParent
        End Get
        Set(ByVal value As ISAFObject)
            mParent = value
        End Set
    End Property

End Class
