Imports Mellaria.SAF.SAFTypeLibNET

Public Class GRCompanyTests

  <Fact>
  Public Sub SaveFillsAnEmptyExportCode()
    Using host As New Host()
      Assert.Equal("C1", CStr(host.Save("GRCompany", "Code", "C1").Field("ExportCode")))
      Assert.Equal("E2", CStr(host.Save("GRCompany", "Code", "C2", "ExportCode", "E2").Field("ExportCode")))
    End Using
  End Sub

  <Fact>
  Public Sub AfterASaveGeneratedBankAccountCodesTakeTheCompanyDXCode()
    Using host As New Host()
      host.Save("GRCompany", "Code", "C1", "DXCode", "D1")
      host.Save("GRBankAccount", "BankAccNo", "EE1", "Name", "Main", "IDGRCompany", 1, "IDGRBank", 1)
      host.Save("GRBankAccount", "BankAccNo", "EE2", "Name", "Side", "IDGRCompany", 1, "IDGRBank", 1, "Code", "MINE", "DXCode", "MINE2")
      host.Connect.Run("UPDATE GRBankAccount SET Code='1_EE1', DXCode='' WHERE ID=1")
      Dim company As ISAFObject = host.Load("GRCompany", "ID=1")
      company.Field("Name") = "Renamed"
      Assert.True(company.Update())
      Assert.Equal("MainD1 MainD1,MINE MINE2", CStr(host.Value("SELECT group_concat(C) FROM (SELECT Code || ' ' || DXCode AS C FROM GRBankAccount ORDER BY ID)")))
      host.SetOption("DXCode", "GRBankAccount", "BankAccNo")
      host.Connect.Run("UPDATE GRBankAccount SET Code='' WHERE ID=1")
      Assert.True(CBool(host.Run(company, "AfterUpdate")))
      Assert.Equal("EE1D1", CStr(host.Value("SELECT Code FROM GRBankAccount WHERE ID=1")))
    End Using
  End Sub

  <Fact>
  Public Sub MergeMovesEveryLinkThatExistsAndLogsIt()
    Using host As New Host()
      host.Save("GRCompany", "Code", "C1")
      host.Save("GRCompany", "Code", "C2")
      host.Save("GRCompany", "Code", "C3", "IDFIRST", 2)
      host.Save("GRBankAccount", "BankAccNo", "EE1", "IDGRCompany", 2, "IDAccountHolder", 2, "IDGRBank", 1)
      host.Save("GRCompContPerson", "Code", "P1", "SurName", "X", "IDGRCompany", 2)
      host.Connect.Run("INSERT INTO GRCompanyCatRel (IDGRCompany, IDGRCompanyCat) VALUES (2, 1)")
      Assert.True(CBool(host.Run("GRCompany", "AggregateRecords", "ID", New Integer() {2}, "TargetID", 1)))
      Assert.Equal("1 1 1 1 1", CStr(host.Value("SELECT A.IDGRCompany || ' ' || A.IDAccountHolder || ' ' || P.IDGRCompany || ' ' || R.IDGRCompany || ' ' || C.IDFIRST FROM GRBankAccount A, GRCompContPerson P, GRCompanyCatRel R, GRCompany C WHERE C.Code='C3'")))
      Assert.Equal("C1,C3", CStr(host.Value("SELECT group_concat(Code) FROM (SELECT Code FROM GRCompany ORDER BY ID)")))
      Assert.Equal("C1", CStr(host.Value("SELECT Code FROM SAFLog WHERE SAFType='GRCompany'")))
    End Using
  End Sub

  <Fact>
  Public Sub UpdateViewCreatesQCompanyBalance()
    Using host As New Host()
      host.Save("GRCompany", "Code", "C1")
      host.Save("GRCompany", "Code", "C2")
      host.Connect.Run("INSERT INTO GDocument (ID, RefType, IDPartner, TotalAmountBase) VALUES (100, 'SDInvoice', 1, 100), (101, 'PDInvoice', 1, 50), (102, 'SDInvoice', 1, 40)")
      host.Connect.Run("UPDATE GDocument SET DocState='F' WHERE ID=102; INSERT INTO Q_Payment (IDSourceDoc, AmountBase) VALUES (100, 30)")
      host.Run("GRCompany", "UpdateTableStruc", "Action", "Update_View")
      Assert.Equal("C1 70.0 50.0 20.0,C2 0 0 0", CStr(host.Value("SELECT group_concat(B) FROM (SELECT Code || ' ' || DebitAmount || ' ' || CreditAmount || ' ' || Balance AS B FROM Q_CompanyBalance ORDER BY ID)")))
    End Using
  End Sub

  <Theory>
  <InlineData(41000, "Update_View", 1)>
  <InlineData(41000, "Update_Table", 0)>
  <InlineData(0, "Update_View", 0)>
  <InlineData(41646, "Update_View", 0)>
  Public Sub EInvoicePresentIsSetBelow41646OnUpdateView(ByVal lastStrucChange As Integer, ByVal action As String, ByVal expected As Integer)
    Using host As New Host()
      host.Save("GRCompany", "Code", "C1", "EInvoicePresent", False)
      host.SetOption("Database", "LastStrucChange", lastStrucChange)
      host.Run("GRCompany", "UpdateTableStruc", "Action", action)
      Assert.Equal(CLng(expected), CLng(host.Value("SELECT EInvoicePresent FROM GRCompany")))
    End Using
  End Sub

  ''' <summary>Records what a command tells the user.</summary>
  Private Class RecordingCallback
    Implements ISAFCallback
    Public ReadOnly Said As New List(Of String)

    Public Function Notify(ByVal id As Integer, ByVal kind As enuSAFNotifies, ByVal text As String, ByVal value As Object) As Boolean Implements ISAFCallback.Notify
      Said.Add(kind.ToString() & " " & Convert.ToString(value))
      Return True
    End Function

    Public Function MsgBox(ByVal id As Integer, ByVal text As String, ByVal style As SAFMsgBoxStyle, ByVal title As String, ByVal helpFile As String, ByVal helpContext As Integer) As Integer Implements ISAFCallback.MsgBox
      Said.Add(text)
      Return 1
    End Function
  End Class

  ''' <summary>Company 1 (debt account 7) with open sales invoice 100 of 100 and voucher 200 with one open incoming row.</summary>
  Private Shared Sub AddDocuments(ByVal host As Host, ByVal rowAmount As Double, ByVal rowAccount As Integer, Optional ByVal rowAmountRef As Double = 0)
    host.Save("GRCompany", "Code", "C1", "IDDebtAccount", 7)
    host.Connect.Run("INSERT INTO GDocument (ID, RefType, DocName, IDPartner, TotalAmount, IDGRCurrency, DocDate, SourceDocNo) VALUES (100, 'SDInvoice', 'SDInvoice', 1, 100, 1, '2026-01-01', 'INV1'), (200, 'VDVoucher', 'VDVoucher', 1, 0, 1, '2026-01-02', 'V1')")
    host.Connect.Run("INSERT INTO VDVoucherRow (IDVDVoucher, IDSourceDoc, Amount, AmountBase, AmountRef, IDBRAccount) VALUES (200, 200, @p0, @p0, @p1, @p2)", rowAmount, rowAmountRef, rowAccount)
  End Sub

  Private Shared Function Join(ByVal host As Host, ByVal ParamArray ids() As Integer) As List(Of String)
    Dim callback As New RecordingCallback()
    Assert.True(CBool(host.Run("GRCompany", "JoinDocuments", "ID", ids, "CallBack", callback)))
    Return callback.Said
  End Function

  Private Shared Function VoucherRows(ByVal host As Host) As String
    Return CStr(host.Value("SELECT group_concat(R) FROM (SELECT IDSourceDoc || ':' || Amount || '/' || DocAmount || '/' || AmountRef AS R FROM VDVoucherRow ORDER BY ID)"))
  End Function

  <Fact>
  Public Sub JoinDocumentsJoinsAPrepaymentWithTheOpenInvoice()
    Using host As New Host()
      AddDocuments(host, 60, 7)
      host.Save("GRCompany", "Code", "C2")
      Assert.Equal({"SAFNotifyBeginProcess 2", "SAFNotifyNextStep ", "SAFNotifyNextStep ", "Prepayments joined for 1 companies: 1 sales invoices, 1 prepayments."}, Join(host, 1, 2))
      Assert.Equal("100:60.0/60.0/0.0", VoucherRows(host))
      Assert.Equal("INV1,V1", CStr(host.Value("SELECT group_concat(Code) FROM (SELECT Code FROM SAFLog ORDER BY ID)")))
    End Using
  End Sub

  <Fact>
  Public Sub JoinDocumentsReducesALargerPrepayment()
    Using host As New Host()
      AddDocuments(host, 150, 7)
      Join(host, 1)
      Assert.Equal("200:50.0/50.0/0.0,100:100.0/100.0/0.0", VoucherRows(host))
    End Using
  End Sub

  <Fact>
  Public Sub JoinDocumentsPassesOverRowsOnAnotherAccount()
    Using host As New Host()
      AddDocuments(host, 60, 8)
      Assert.Equal("No prepayments were joined.", Join(host, 1).Last())
      Assert.Equal("200:60.0/0.0/0.0", VoucherRows(host))
    End Using
  End Sub

  <Fact>
  Public Sub JoinDocumentsUsesEstonianSingularForms()
    Using host As New Host(SAFLanguageEnum.SAFLanguageEstonian)
      AddDocuments(host, 60, 7)
      Assert.Equal("Ettemaksud seotud 1 kliendil: 1 müügiarve ja 1 ettemaks.", Join(host, 1).Last())
    End Using
  End Sub

  <Fact>
  Public Sub JoinDocumentsFillsRefAmountsWithTheCurrentRate()
    Using host As New Host()
      AddDocuments(host, 60, 7, 100)
      host.SetOption("GRCurrency", "RefCurrency", 2)
      host.Connect.Run("INSERT INTO GRCurrencyRate (IDGRCurrency, RateDate, Rate) VALUES (2, '2026-01-01', 4), (2, @p0, 2), (2, '2999-01-01', 8)", Today)
      Join(host, 1)
      Assert.Equal("100:60.0/60.0/30.0", VoucherRows(host))
    End Using
  End Sub

End Class
