Imports Mellaria.SAF.SAFTypeLibNET

Public Class GRBankTests

  <Fact>
  Public Sub SaveFillsDXCodeTimestampAndClearsTheDirtyBit()
    Using host As New Host()
      ' The first bank takes DXCode OTHER. A second bank with code OTHER then gets OTHER_1, as
      ' GetDXCode's suffix loop gives when OTHER is already taken.
      host.Save("GRBank", "Code", "B1", "DXCode", "OTHER")
      Dim bank As ISAFObject = host.Save("GRBank", "Code", "OTHER", "SYS_FLAGS", 300)
      Assert.Equal("OTHER_1", CStr(bank.Field("DXCode")))
      ' 300 is 256 + 44. Saving clears the 256 bit (SAFSysDirtyRegister) and keeps the other bits,
      ' which leaves 44.
      Assert.Equal(44L, CLng(host.Value("SELECT SYS_FLAGS FROM GRBank WHERE Code='OTHER'")))
      Assert.True(Math.Abs((CDate(bank.Field("TS")) - Now).TotalMinutes) < 1)
      ' A DXCode given on save is kept as it stands.
      Assert.Equal("keep", CStr(host.Save("GRBank", "Code", "B3", "DXCode", "keep").Field("DXCode")))
    End Using
  End Sub

  <Fact>
  Public Sub UpdateRegisterXMLMakesAFilledDXCodeTheCode()
    Using host As New Host()
      ' When user 0 has UpdateRegisterXML set to 1 under GDocument, a filled DXCode (X1) is
      ' replaced by the bank's code (B1).
      host.Connect.Run("INSERT INTO SAFUserOption (IDUser, Category, Name, OptValue) VALUES (0, 'GDocument', 'UpdateRegisterXML', '1')")
      Assert.Equal("B1", CStr(host.Save("GRBank", "Code", "B1", "DXCode", "X1").Field("DXCode")))
    End Using
  End Sub

  ''' <summary>
  ''' CODE and DXCODE are each unique. The message has CheckUniqueFields' form: the field name as
  ''' the index lists it, the value in quotes, then "already exists."
  ''' </summary>
  <Theory>
  <InlineData("CODE", "B1")>
  <InlineData("DXCODE", "D1")>
  Public Sub SaveRefusesACodeOrDXCodeThatAnotherBankHas(ByVal field As String, ByVal value As String)
    Using host As New Host()
      host.Save("GRBank", "Code", "B1", "DXCode", "D1")
      Dim bank As ISAFObject = host.NewObject("GRBank")
      bank.AddNew()
      ' Setting field last, after the B2 and D2 values, makes exactly one of Code and DXCode clash
      ' with bank B1. The result is a single message with no line break.
      Host.SetFields(bank, {"Code", "B2", "DXCode", "D2", field, value})
      Assert.False(bank.Update())
      ' The refusal text is found both in the error attribute and through ErrorText, and no second
      ' row is written.
      Assert.Equal(field & " '" & value & "' already exists.", CStr(bank.Attributes(ISAFObjectAttributeEnum.SAF_ATTR_ERROR_DESCRIPTION)))
      Assert.Equal(field & " '" & value & "' already exists.", Host.ErrorText(bank))
      Assert.Equal(1L, CLng(host.Value("SELECT COUNT(*) FROM GRBank")))
    End Using
  End Sub

  <Fact>
  Public Sub ValidateRequiresCode()
    Using host As New Host()
      Dim bank As ISAFObject = host.NewObject("GRBank")
      bank.AddNew()
      ' Only Name is filled, so the save fails on the missing code.
      bank.Field("Name") = "NoCode"
      Assert.False(bank.Update())
      Assert.Equal("Code must have a value", Host.ErrorText(bank))
    End Using
  End Sub

  <Fact>
  Public Sub DeleteIsRefusedWhileAccountsPointAtTheBank()
    Using host As New Host()
      host.Save("GRBank", "Code", "B1")
      host.Save("GRBank", "Code", "B2")
      host.Save("GRBankAccount", "BankAccNo", "EE1", "IDGRBank", 1)
      Dim linked As ISAFObject = host.Load("GRBank", "ID=1")
      ' Bank 1 has an account pointing at it, so its delete throws. The message starts with a line
      ' break and names Bank accounts. Bank 2 has no accounts, deletes and returns True.
      Dim raised As Exception = Assert.ThrowsAny(Of Exception)(Function() linked.Delete())
      Assert.Equal(vbCrLf & "Bank accounts - there are records linked to this one.", raised.Message)
      Assert.True(host.Load("GRBank", "ID=2").Delete())
      Assert.Equal("B1", CStr(host.Value("SELECT group_concat(Code) FROM GRBank")))
    End Using
  End Sub

  <Fact>
  Public Sub MergeMovesAccountsToTheTargetAndLogsIt()
    Using host As New Host()
      For Each code As String In {"B1", "B2", "B3"}
        host.Save("GRBank", "Code", code)
      Next
      host.Save("GRBankAccount", "BankAccNo", "EE1", "IDGRBank", 2)
      host.Save("GRBankAccount", "BankAccNo", "EE2", "IDGRBank", 3)
      ' A REGISTER audit level of 4 for GRBank lets the merge write its log. The test below shows
      ' that level 1 writes none.
      host.Connect.Run("INSERT INTO SAFAudit (AuditKind, SAFType, AuditLevel) VALUES ('REGISTER', 'GRBank', 4)")
      ' Both sources, 2 and 3, merge into 1. Their accounts move to bank 1 and only B1 is left.
      ' The log text is the type name, "Aggregated/Updated", then the target's code.
      Assert.True(CBool(host.Run("GRBank", "AggregateRecords", "ID", New Integer() {2, 3}, "TargetID", 1)))
      Assert.Equal("B1", CStr(host.Value("SELECT group_concat(Code) FROM GRBank")))
      Assert.Equal(2L, CLng(host.Value("SELECT COUNT(*) FROM GRBankAccount WHERE IDGRBank=1")))
      Assert.Equal("GRBank Aggregated/Updated B1", CStr(host.Value("SELECT Description || ' ' || Code FROM SAFLog WHERE SAFType='GRBank' AND RecordID=1")))
    End Using
  End Sub

  <Fact>
  Public Sub MergeWithAFailingIDGivesNothingAndNoLog()
    Using host As New Host()
      host.Save("GRBank", "Code", "B1")
      host.Save("GRBank", "Code", "B2")
      ' A TargetID equal to the source (2) or naming no row (9) gives Nothing. AggrRec turns down
      ' both cases before it changes anything, so no bank is deleted and no log is written.
      Assert.Null(host.Run("GRBank", "AggregateRecords", "ID", New Integer() {2}, "TargetID", 2))
      Assert.Null(host.Run("GRBank", "AggregateRecords", "ID", New Integer() {2}, "TargetID", 9))
      Assert.Equal(2L, CLng(host.Value("SELECT COUNT(*) FROM GRBank")))
      Assert.Equal(0L, CLng(host.Value("SELECT COUNT(*) FROM SAFLog")))
    End Using
  End Sub

  <Fact>
  Public Sub MergeBelowTheFullAuditLevelWritesNoLog()
    Using host As New Host()
      host.Save("GRBank", "Code", "B1")
      host.Save("GRBank", "Code", "B2")
      host.Connect.Run("INSERT INTO SAFAudit (AuditKind, SAFType, AuditLevel) VALUES ('REGISTER', 'GRBank', 1)")
      Assert.True(CBool(host.Run("GRBank", "AggregateRecords", "ID", New Integer() {2}, "TargetID", 1)))
      Assert.Equal(0L, CLng(host.Value("SELECT COUNT(*) FROM SAFLog")))
    End Using
  End Sub

End Class
