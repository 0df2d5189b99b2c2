' Saves one row for each type and checks what Update adds: DXCode copied from Code, a current
' timestamp, and a stored flags value of 4 for the 260 given. Two later saves are refused and
' leave the table at one row.
Imports Mellaria.SAF.SAFTypeLibNET

''' <summary>The save and validate rules that GRCompanyCat, GRCompanyPriceCat and GRCompany share with GRBank.</summary>
Public Class SaveRulesTests

  <Theory>
  <InlineData("GRCompanyCat")>
  <InlineData("GRCompanyPriceCat")>
  <InlineData("GRCompany")>
  Public Sub SaveFillsDXCodeTimestampFlagsAndChecksUniqueFields(ByVal safType As String)
    Using host As New Host()
      Dim first As ISAFObject = host.Save(safType, "Code", "K1", "SYS_FLAGS", 260)
      Assert.Equal("K1", CStr(first.Field("DXCode")))
      Assert.True(Math.Abs((CDate(first.Field("TS")) - Now).TotalMinutes) < 1)
      Assert.Equal(4L, CLng(host.Value("SELECT SYS_FLAGS FROM " & safType)))

      Dim duplicate As ISAFObject = host.NewObject(safType)
      duplicate.AddNew()
      ' DXCode gets a new value so that only the Code clashes; the raw attribute and ErrorText
      ' must both read the same message.
      Host.SetFields(duplicate, {"Code", "K1", "DXCode", "K2"})
      Assert.False(duplicate.Update())
      Assert.Equal("CODE 'K1' already exists.", CStr(duplicate.Attributes(ISAFObjectAttributeEnum.SAF_ATTR_ERROR_DESCRIPTION)))
      Assert.Equal("CODE 'K1' already exists.", Host.ErrorText(duplicate))

      Dim noCode As ISAFObject = host.NewObject(safType)
      noCode.AddNew()
      Assert.False(noCode.Update())
      Assert.Equal("Code must have a value", Host.ErrorText(noCode))
      Assert.Equal(1L, CLng(host.Value("SELECT COUNT(*) FROM " & safType)))
    End Using
  End Sub

End Class
