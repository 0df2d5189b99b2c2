Public Class GRCompanyPriceCatTests

  <Fact>
  Public Sub EveryCommandReachesTheRecordObject()
    Using host As New Host()
      host.Save("GRCompanyPriceCat", "Code", "PC1")
      host.Save("GRCompanyPriceCat", "Code", "PC2")
      Assert.Null(host.Run("GRCompanyPriceCat", "AggregateRecords", "ID", New Integer() {2}, "TargetID", 1))
      Assert.Equal(2L, CLng(host.Value("SELECT COUNT(*) FROM GRCompanyPriceCat")))
    End Using
  End Sub

End Class
