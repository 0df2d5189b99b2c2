' Runs one GRBank object through saving, requerying, walking, finding, filtering, sorting and
' deleting. It then follows links from GRBankAccount and GRBank, and checks that a row without a
' Code is refused.
Imports Mellaria.SAF.SAFTypeLibNET

''' <summary>The host stand-in as GRBank, loaded by NewObject, drives it.</summary>
Public Class RecordObjectTests

  <Fact>
  Public Sub GRBankWalksTheRecordObject()
    Using host As New Host()
      Assert.Equal(2L, CLng(host.Value("SELECT COUNT(*) FROM sqlite_master WHERE type='index' AND tbl_name='GRBank' AND name IN ('U_GRBank_CODE', 'U_GRBank_DXCODE') AND sql LIKE 'CREATE UNIQUE%'")))
      Dim bank As ISAFObject = host.Save("GRBank", "Code", "B1", "Name", "First")
      bank.Requery()
      Assert.Equal("First", CStr(bank.Field("Name")))
      host.Save("GRBank", "Code", "B3", "Name", "Third")
      host.Save("GRBank", "Code", "B2", "Name", "Second")

      bank.Requery()
      Assert.Equal(3, bank.Count)
      Dim codes As New List(Of String)
      bank.FirstRec()
      While Not bank.EOF
        codes.Add(CStr(bank.Field("Code")))
        bank.NextRec()
      End While
      ' With no Order set, the rows come back in the order they were saved, not sorted by code.
      Assert.Equal({"B1", "B3", "B2"}, codes)
      bank.FirstRec()
      Assert.True(bank.Find("CODE='B2'"))
      Assert.Equal("Second", CStr(bank.Field("Name")))
      Dim rows As Object(,) = CType(bank.GetRows(-1, 0, New String() {"CODE", "NAME"}), Object(,))
      ' Index 1 on both axes is the second saved row, B3, and the NAME column, so the check holds
      ' whichever axis holds the rows.
      Assert.Equal("Third", CStr(rows(1, 1)))
      bank.Filter = "CODE<>'B1'"
      bank.Order = "CODE"
      bank.Requery()
      Assert.Equal(2, bank.Count)
      Assert.Equal("B2", CStr(bank.Field("Code")))
      bank.LastRec()
      Assert.Equal("B3", CStr(bank.Field("Code")))

      ' IDGRBank 1 relies on the first saved bank, B1, having been given ID 1.
      Dim account As ISAFObject = host.Save("GRBankAccount", "BankAccNo", "EE1", "IDGRBank", 1)
      account.Field("GRBANK.Name") = "Renamed"
      Assert.Equal("Renamed", CStr(CType(account.Field("GRBANK"), ISAFObject).Field("Name")))
      Dim department As ISAFObject = CType(bank.Field("GRDEPARTMENT"), ISAFObject)
      Assert.True(department.EOF)

      Dim empty As ISAFObject = host.NewObject("GRBank")
      empty.AddNew()
      empty.Field("Name") = "NoCode"
      Assert.False(empty.Update())
      Assert.Equal(0L, CLng(host.Value("SELECT COUNT(*) FROM GRBank WHERE Name='NoCode'")))

      ' The filter and the CODE order are still set, so the first row is B2, and B2 is the row
      ' deleted.
      bank.FirstRec()
      Assert.True(bank.Delete())
      Assert.Equal(0L, CLng(host.Value("SELECT COUNT(*) FROM GRBank WHERE Code='B2'")))
    End Using
  End Sub

End Class
