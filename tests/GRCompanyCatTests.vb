Imports Mellaria.SAF.SAFTypeLibNET

Public Class GRCompanyCatTests

  <Fact>
  Public Sub ACategoryNameThatALinkedCompanyHoldsTwiceIsRefused()
    Using host As New Host()
      host.Save("GRCompanyCat", "Code", "K10", "Category", "Retail")
      host.Save("GRCompanyCat", "Code", "K11", "Category", "Wholesale")
      host.Save("GRCompanyCat", "Code", "K12", "Category", "Retail")
      host.Connect.Run("INSERT INTO GRCompanyCatRel (IDGRCompany, IDGRCompanyCat) VALUES (1, 1), (1, 2)")
      Dim category As ISAFObject = host.Load("GRCompanyCat", "Code='K11'")
      category.Field("Category") = "Retail"
      Assert.False(category.Update())
      Assert.Equal("A company already has a category of this name. Each category of a company must have its own name.", Host.ErrorText(category))
      Assert.Equal("Wholesale", CStr(host.Value("SELECT Category FROM GRCompanyCat WHERE Code='K11'")))
      category.Field("Category") = "Export"
      Assert.True(category.Update())
      Assert.Equal("Export", CStr(host.Value("SELECT Category FROM GRCompanyCat WHERE Code='K11'")))
    End Using
  End Sub

  <Fact>
  Public Sub MergeLogsOnlyAtTheAdvancedAuditLevel()
    Using host As New Host()
      For Each code As String In {"K1", "K2", "K3"}
        host.Save("GRCompanyCat", "Code", code)
      Next
      host.Connect.Run("INSERT INTO GRCompanyCatRel (IDGRCompany, IDGRCompanyCat) VALUES (1, 2)")
      Assert.True(CBool(host.Run("GRCompanyCat", "AggregateRecords", "ID", New Integer() {2}, "TargetID", 1)))
      Assert.Equal(1L, CLng(host.Value("SELECT IDGRCompanyCat FROM GRCompanyCatRel")))
      Assert.Equal(0L, CLng(host.Value("SELECT COUNT(*) FROM SAFLog")))
      host.Connect.Run("INSERT INTO SAFAudit (AuditKind, SAFType, AuditLevel) VALUES ('REGISTER', 'GRCompanyCat', 4)")
      Assert.True(CBool(host.Run("GRCompanyCat", "AggregateRecords", "ID", New Integer() {3}, "TargetID", 1)))
      Assert.Equal("K1", CStr(host.Value("SELECT group_concat(Code) FROM GRCompanyCat")))
      Assert.Equal("K1", CStr(host.Value("SELECT Code FROM SAFLog WHERE SAFType='GRCompanyCat'")))
    End Using
  End Sub

End Class
