' Builds each of the six types on a fresh in-memory host and checks what the object reports
' straight away: its type name, an ID field, the index list from the create params, the link info
' and one fixed attribute per type. It then drops the table and rebuilds it through the object's
' own UpdateTableStruc command.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

''' <summary>What every object answers once the host has set SAFConnect, and what it passes on.</summary>
Public Class LayoutTests

  <Theory>
  <InlineData("GRBank", 5, "SAF_ATTR_VERSION", 2)>
  <InlineData("GRBankAccount", 8, "SAFCOMPONENTVERSION", 5)>
  <InlineData("GRCompContPerson", 12, "NodeType", SAFNodeTypeEnum.nodeTypeTeam)>
  <InlineData("GRCompany", 101, "SAFObjectMinSafVersion", 33)>
  <InlineData("GRCompanyCat", 12, "OBJECTATTRLOGMODE", 65)>
  <InlineData("GRCompanyPriceCat", 3, "kSAFAttErrorID", 3009)>
  Public Sub SettingSAFConnectDefinesFieldsIndexesAndLinks(ByVal safType As String, ByVal links As Integer, ByVal attribute As String, ByVal fixedValue As Integer)
    Using host As New Host()
      Dim obj As ISAFObject = host.NewObject(safType)
      Assert.Equal(safType, obj.SAFType)
      Assert.Contains(obj.Fields.Cast(Of ISAFField)(), Function(field) field.Name = "ID")
      Dim indexes As ISAFParams = CType(obj.Attributes(ISAFObjectAttributeEnum.SAF_ATTR_CREATE_PARAMS), ISAFParams)
      Assert.Equal("ID", CStr(ParamsValue(indexes, "Primary")))
      Assert.True(CBool(ParamsValue(indexes, "U_" & safType & "_DXCODE", "Unique")))
      Dim linkList As Object(,) = CType(obj.Attributes(ISAFObjectAttributeEnum.SAF_ATTR_LINKINFO), Object(,))
      ' The link info is a two-dimensional array with one row per link, so its upper bound is one
      ' less than the count; for GRBank, 5 links give an upper bound of 4.
      Assert.Equal(links - 1, linkList.GetUpperBound(0))
      Assert.Equal("", CStr(obj.Attributes(ISAFObjectAttributeEnum.SAF_ATTR_ERROR_DESCRIPTION)))
      ' The attribute is named by the text of its enum member and parsed at run time, so each data
      ' row can check a different one.
      Assert.Equal(fixedValue, CInt(obj.Attributes([Enum].Parse(Of ISAFObjectAttributeEnum)(attribute))))

      host.Connect.Run("DROP TABLE " & safType)
      host.Run(obj, "UpdateTableStruc", "Action", "Update_Table")
      Assert.Equal(1L, CLng(host.Value("SELECT COUNT(*) FROM sqlite_master WHERE type='table' AND name=@p0", safType)))
      Assert.Null(obj.Execute("NoSuchCommand"))
    End Using
  End Sub

End Class
