Imports System.Text.RegularExpressions
Imports Mellaria.SAF.SAFTypeLibNET

Public Class GRBankAccountTests

  ''' <summary>
  ''' The bank account number EE12 becomes the code prefix, and the code becomes the DXCode. The
  ''' save also stamps TS on the account and on the company it names.
  ''' </summary>
  <Fact>
  Public Sub SaveMakesCodeAndDXCodeAndTouchesTheCompany()
    Using host As New Host()
      host.Save("GRCompany", "Code", "C1")
      ' TS is cleared after the company is saved. A timestamp within a minute of now at the end
      ' can then only come from saving the account.
      host.Connect.Run("UPDATE GRCompany SET TS=NULL")
      Dim account As ISAFObject = host.Save("GRBankAccount", "BankAccNo", "EE12", "IDGRBank", 1, "IDGRCompany", 1)
      ' The code must be EE12, an underscore and a number from 1 to 99999, for example EE12_4. The
      ' pattern pins the prefix and InRange the number, without fixing which number is drawn.
      Dim code As Match = Regex.Match(CStr(account.Field("Code")), "^EE12_(\d+)$")
      Assert.True(code.Success, CStr(account.Field("Code")))
      Assert.InRange(CInt(code.Groups(1).Value), 1, 99999)
      Assert.Equal(CStr(account.Field("Code")), CStr(account.Field("DXCode")))
      Assert.True(Math.Abs((CDate(account.Field("TS")) - Now).TotalMinutes) < 1)
      ' The company's TS is read back through SQL as text, so it is parsed before it is compared
      ' with now.
      Assert.True(Math.Abs((Date.Parse(CStr(host.Value("SELECT TS FROM GRCompany WHERE ID=1"))) - Now).TotalMinutes) < 1)
      ' A code given by hand is kept, and DXCode takes that code, here A1.
      Assert.Equal("A1", CStr(host.Save("GRBankAccount", "BankAccNo", "EE13", "Code", "A1", "IDGRBank", 1).Field("DXCode")))
      Assert.Null(host.Run("GRBankAccount", "AfterUpdate"))
    End Using
  End Sub

  <Fact>
  Public Sub ValidateRequiresCodeBankAccNoAndBank()
    Using host As New Host()
      Dim account As ISAFObject = host.NewObject("GRBankAccount")
      account.AddNew()
      account.Field("IDGRCompany") = 5
      ' Validation reports one missing field at a time: Code, then BankAccNo, then the bank. Each
      ' step fills the field just named so that the next message comes up.
      Assert.Equal("Code must have a value", Host.ErrorText(account))
      account.Field("Code") = "A1"
      Assert.Equal("Bank account number must have a value", Host.ErrorText(account))
      account.Field("BankAccNo") = "EE1"
      Assert.Equal("Bank must have a value", Host.ErrorText(account))
      ' Update refuses while the bank is still missing, and the table stays empty.
      Assert.False(account.Update())
      Assert.Equal(0L, CLng(host.Value("SELECT COUNT(*) FROM GRBankAccount")))
    End Using
  End Sub

  <Fact>
  Public Sub AnOwnerAccountOffTheReportNeedsNoBank()
    Using host As New Host()
      ' GRCompany 5 is set as the Owner option. An account of that company kept off the report
      ' saves without a bank, while the same account shown on the report is refused with the bank
      ' message.
      host.SetOption("Owner", "GRCompany", "5")
      host.Save("GRBankAccount", "BankAccNo", "EE1", "IDGRCompany", 5, "ShowInReport", False)
      Dim shown As ISAFObject = host.NewObject("GRBankAccount")
      shown.AddNew()
      Host.SetFields(shown, {"BankAccNo", "EE2", "IDGRCompany", 5, "ShowInReport", True})
      Assert.False(shown.Update())
      Assert.Equal("Bank must have a value", Host.ErrorText(shown))
    End Using
  End Sub

  <Fact>
  Public Sub MergeMovesReferencesAndLogsIt()
    Using host As New Host()
      host.Save("GRBankAccount", "BankAccNo", "EE1", "Code", "A1", "IDGRBank", 1)
      host.Save("GRBankAccount", "BankAccNo", "EE2", "Code", "A2", "IDGRBank", 1)
      host.Save("GRCompany", "Code", "C1", "IDOWNERBACC", 2)
      ' ID lists the source rows and TargetID the row to keep. Merging 2 into 1 points the
      ' company's IDOWNERBACC at 1, deletes account 2 and logs the target's code A1.
      Assert.True(CBool(host.Run("GRBankAccount", "AggregateRecords", "ID", New Integer() {2}, "TargetID", 1)))
      Assert.Equal(1L, CLng(host.Value("SELECT IDOWNERBACC FROM GRCompany")))
      Assert.Equal("A1", CStr(host.Value("SELECT group_concat(Code) FROM GRBankAccount")))
      Assert.Equal("A1", CStr(host.Value("SELECT Code FROM SAFLog WHERE SAFType='GRBankAccount' AND RecordID=1")))
      ' A TargetID that is not a number makes the run give Nothing rather than True.
      Assert.Null(host.Run("GRBankAccount", "AggregateRecords", "ID", New Integer() {1}, "TargetID", "x"))
    End Using
  End Sub

  ''' <summary>
  ''' Only Update_StoredProcs writes PrevStrucChange, here 41565. With Update_View, LastStrucChange
  ''' 41570 or 41000 swaps both rows' ForeignAccount flags, while 0 leaves them as saved (US12=0,
  ''' DE89=1).
  ''' </summary>
  <Theory>
  <InlineData(41000, "Update_StoredProcs", "41565", "US12=0,DE89=1")>
  <InlineData(41570, "Update_View", Nothing, "US12=1,DE89=0")>
  <InlineData(41000, "Update_View", Nothing, "US12=1,DE89=0")>
  <InlineData(0, "Update_View", Nothing, "US12=0,DE89=1")>
  Public Sub StructureStepsFollowLastStrucChange(ByVal lastStrucChange As Integer, ByVal action As String, ByVal prevStrucChange As String, ByVal foreign As String)
    Using host As New Host()
      host.Save("GRBankAccount", "BankAccNo", "US12", "IDGRBank", 1)
      host.Save("GRBankAccount", "BankAccNo", "DE89", "IDGRBank", 1, "ForeignAccount", True)
      host.SetOption("Database", "LastStrucChange", lastStrucChange)
      ' The name index is dropped first, so the last assertion shows that every case builds it
      ' again.
      host.Connect.Run("DROP INDEX I_GRBankAccount_NAME")
      host.Run("GRBankAccount", "UpdateTableStruc", "Action", action)
      Assert.Equal(prevStrucChange, CStr(host.Value("SELECT OptValue FROM SAFOption WHERE Name='PrevStrucChange'")))
      Assert.Equal(foreign, CStr(host.Value("SELECT group_concat(F) FROM (SELECT BankAccNo || '=' || ForeignAccount AS F FROM GRBankAccount ORDER BY ID)")))
      Assert.Equal(1L, CLng(host.Value("SELECT COUNT(*) FROM sqlite_master WHERE name='I_GRBankAccount_NAME'")))
    End Using
  End Sub

End Class
