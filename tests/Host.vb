Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

''' <summary>A private in-memory database with the six tables made, as the example's setup makes them.</summary>
Public Class Host
  Implements IDisposable

  Public Shared ReadOnly Types() As String = {"GRBank", "GRBankAccount", "GRCompContPerson", "GRCompany", "GRCompanyCat", "GRCompanyPriceCat"}
  Public ReadOnly Connect As SAFConnection

  Public Sub New(Optional ByVal language As SAFLanguageEnum = SAFLanguageEnum.SAFDefaultLanguage)
    Connect = New SAFConnection(":memory:", language)
    For Each safType As String In Types
      Run(safType, "UpdateTableStruc", "Action", "Update_Table")
    Next
  End Sub

  Public Function NewObject(ByVal safType As String) As ISAFObject
    Return Connect.Parent.NewObject(safType)
  End Function

  ''' <summary>The object loaded with the rows that meet filter.</summary>
  Public Function Load(ByVal safType As String, ByVal filter As String) As ISAFObject
    Dim obj As ISAFObject = NewObject(safType)
    obj.Filter = filter
    obj.Init()
    Return obj
  End Function

  ''' <summary>AddNew, the fields given as name, value pairs, then Update; the object stays on the row.</summary>
  Public Function Save(ByVal safType As String, ByVal ParamArray pairs() As Object) As ISAFObject
    Dim obj As ISAFObject = NewObject(safType)
    obj.AddNew()
    SetFields(obj, pairs)
    Assert.True(obj.Update(), ErrorText(obj))
    Return obj
  End Function

  Public Shared Sub SetFields(ByVal obj As ISAFObject, ByVal pairs() As Object)
    For i As Integer = 0 To pairs.Length - 1 Step 2
      obj.Field(CStr(pairs(i))) = pairs(i + 1)
    Next
  End Sub

  ''' <summary>The error description as the host reads it: IsValid, then Attributes.</summary>
  Public Shared Function ErrorText(ByVal obj As ISAFObject) As String
    Dim valid As Boolean = obj.IsValid
    Return CStr(obj.Attributes(ISAFObjectAttributeEnum.SAF_ATTR_ERROR_DESCRIPTION))
  End Function

  ''' <summary>Execute with params given as key, value pairs; an "ID" value that is an array gives ID/1..n.</summary>
  Public Function Run(ByVal safType As String, ByVal command As String, ByVal ParamArray pairs() As Object) As Object
    Return Run(NewObject(safType), command, pairs)
  End Function

  Public Function Run(ByVal obj As ISAFObject, ByVal command As String, ByVal ParamArray pairs() As Object) As Object
    Dim params As ISAFParams = Connect.Parent.newISAFParams()
    For i As Integer = 0 To pairs.Length - 1 Step 2
      If TypeOf pairs(i + 1) Is Integer() Then
        Dim ids() As Integer = DirectCast(pairs(i + 1), Integer())
        For n As Integer = 0 To ids.Length - 1
          ParamsValue(params, CStr(pairs(i)), CStr(n + 1)) = ids(n)
        Next
      Else
        ParamsValue(params, CStr(pairs(i))) = pairs(i + 1)
      End If
    Next
    Return obj.Execute(command, params)
  End Function

  Public Function Value(ByVal sql As String, ByVal ParamArray values() As Object) As Object
    Return Connect.Scalar(sql, values)
  End Function

  Public Sub SetOption(ByVal category As String, ByVal name As String, ByVal optValue As Object)
    Connect.Run("INSERT INTO SAFOption (Category, Name, OptValue) VALUES (@p0, @p1, @p2)", category, name, optValue)
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Connect.Dispose()
  End Sub
End Class
