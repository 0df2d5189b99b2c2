' Stand-in for the host framework's server functions (the host is not to be had), written from
' what the business objects ask of them: params, unique checks, codes, merging, numbers and dates.
Imports System.Globalization
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.SAFTypeLibNET

Namespace ServFunctions

  Public Module SAFServFunctions

    Private Function Node(ByVal params As ISAFParams, ByVal create As Boolean, ByVal ParamArray keys() As String) As SAFParams
      Dim current As SAFParams = DirectCast(params, SAFParams)
      For Each key As String In keys
        If current IsNot Nothing AndAlso key <> "" Then current = current.Child(key, create)
      Next
      Return current
    End Function

    ''' <summary>The value at params/key/subKey ("" or none is the node itself); setting creates the path.</summary>
    Public Property ParamsValue(ByVal params As ISAFParams, Optional ByVal key As String = "", Optional ByVal subKey As String = "") As Object
      Get
        Dim found As SAFParams = Node(params, False, key, subKey)
        Return If(found Is Nothing, Nothing, found.Value)
      End Get
      Set(ByVal value As Object)
        Node(params, True, key, subKey).Value = value
      End Set
    End Property

    ''' <summary>The node params/key, whose children For Each walks; empty when missing.</summary>
    Public Function ParamsObject(ByVal params As ISAFParams, ByVal key As String) As ISAFParams
      Return If(Node(params, False, key), New SAFParams())
    End Function

    Public Function ParamsCount(ByVal params As ISAFParams, Optional ByVal key As String = "") As Integer
      Dim found As SAFParams = Node(params, False, key)
      Return If(found Is Nothing, 0, found.Count)
    End Function

    ''' <summary>The fields Field_1..n of an index definition.</summary>
    Friend Function IndexFields(ByVal indexes As ISAFParams, ByVal index As String) As List(Of String)
      Dim names As New List(Of String)
      While ParamsValue(indexes, index, "Field_" & (names.Count + 1)) IsNot Nothing
        names.Add(CStr(ParamsValue(indexes, index, "Field_" & (names.Count + 1))))
      End While
      Return names
    End Function

    Private Function Connection(ByVal obj As ISAFObject) As SAFConnection
      Return DirectCast(obj.SAFConnect, SAFConnection)
    End Function

    Private Function CurrentID(ByVal obj As ISAFObject) As Integer
      Return CInt(If(obj.Field("ID"), 0))
    End Function

    ''' <summary>"" when no unique index of the object's definitions is broken, else a line naming each field and value that another row holds.</summary>
    Public Function CheckUniqueFields(ByVal obj As ISAFObject) As String
      Dim indexes As SAFParams = TryCast(obj.Parent.Attributes(ISAFObjectAttributeEnum.SAF_ATTR_CREATE_PARAMS), SAFParams)
      Dim messages As New List(Of String)
      For Each index As String In indexes.Names
        If Not CBool(If(ParamsValue(indexes, index, "Unique"), False)) Then Continue For
        Dim names As List(Of String) = IndexFields(indexes, index)
        Dim values As List(Of Object) = names.Select(Function(name) obj.Field(name)).ToList()
        If values.Any(Function(value) value Is Nothing OrElse CStr(value) = "") Then Continue For
        Dim sql As String = "SELECT COUNT(*) FROM " & obj.SAFType & " WHERE " & String.Join(" AND ", names.Select(Function(name, i) name & "=@p" & i)) & " AND ID<>@p" & names.Count
        values.Add(CurrentID(obj))
        If CLng(Connection(obj).Scalar(sql, values.ToArray())) > 0 Then
          messages.Add(String.Join(", ", names.Select(Function(name, i) name & " '" & CStr(values(i)) & "'")) & " already exists.")
        End If
      Next
      Return String.Join(vbCrLf, messages)
    End Function

    ''' <summary>The seed, else the record's Code, made unique in the table's DXCODE by a suffix _1, _2...</summary>
    Public Function GetDXCode(ByVal obj As ISAFObject, Optional ByVal seed As String = "") As String
      Dim code As String = If(String.IsNullOrEmpty(seed), CStr(obj.Field("Code")), seed)
      Dim candidate As String = code
      Dim suffix As Integer = 0
      While CLng(Connection(obj).Scalar("SELECT COUNT(*) FROM " & obj.SAFType & " WHERE DXCODE=@p0 AND ID<>@p1", candidate, CurrentID(obj))) > 0
        suffix += 1
        candidate = code & "_" & suffix
      End While
      Return candidate
    End Function

    ''' <summary>
    ''' Points every (table, column) of the object's link list that exists at params' TargetID
    ''' instead of sourceID, then deletes row sourceID, in one transaction. False, with nothing
    ''' changed, when TargetID is missing, not a row, or sourceID itself.
    ''' </summary>
    Public Function AggrRec(ByVal obj As ISAFObject, ByVal sourceID As Integer, ByVal params As ISAFParams) As Boolean
      Dim connect As SAFConnection = Connection(obj)
      Dim target As Object = ParamsValue(params, "TargetID")
      If Not IsNumeric(target) OrElse CInt(target) = sourceID Then Return False
      Dim targetID As Integer = CInt(target)
      If connect.Scalar("SELECT ID FROM " & obj.SAFType & " WHERE ID=@p0", targetID) Is Nothing Then Return False
      Dim links As Object(,) = CType(obj.Parent.Attributes(ISAFObjectAttributeEnum.SAF_ATTR_LINKINFO), Object(,))
      Return connect.InTransaction(
        Function()
          For i As Integer = 0 To links.GetUpperBound(0)
            If connect.Columns(CStr(links(i, 0))).Contains(CStr(links(i, 1))) Then
              connect.Run("UPDATE " & CStr(links(i, 0)) & " SET " & CStr(links(i, 1)) & "=@p0 WHERE " & CStr(links(i, 1)) & "=@p1", targetID, sourceID)
            End If
          Next
          connect.Run("DELETE FROM " & obj.SAFType & " WHERE ID=@p0", sourceID)
          Return True
        End Function)
    End Function

    ''' <summary>The text form the record object stores dates in, quoted as a SQL literal when asked.</summary>
    Public Function SQLDate(ByVal value As Date, Optional ByVal withTime As Boolean = True, Optional ByVal quoted As Boolean = True) As String
      Dim text As String = value.ToString(If(withTime, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd"), CultureInfo.InvariantCulture)
      Return If(quoted, "'" & text & "'", text)
    End Function

    Public Function SQLDouble(ByVal value As Double) As String
      Return value.ToString(CultureInfo.InvariantCulture)
    End Function

    Public Function Round(ByVal value As Double, Optional ByVal digits As Integer = 0) As Double
      Return Math.Round(value, digits, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>amount times rate (divided, when reverse); for Ref also divided by refRate (times, when reverse), 0 without one.</summary>
    Public Function ConvertWithRates(ByVal amount As Double, ByVal rate As Double, ByVal refRate As Double, ByVal toRef As Boolean, ByVal reverse As Boolean) As Double
      Dim value As Double = If(reverse, amount / rate, amount * rate)
      If Not toRef Then Return value
      If refRate = 0 Then Return 0
      Return If(reverse, value * refRate, value / refRate)
    End Function

    ''' <summary>The latest rate of the currency on or before the date; 0 when there is none.</summary>
    Public Function CurRate(ByVal connect As ISAFConnect, ByVal currencyID As Integer, ByVal rateDate As Date) As Double
      Dim rate As Object = DirectCast(connect, SAFConnection).Scalar("SELECT Rate FROM GRCurrencyRate WHERE IDGRCurrency=@p0 AND RateDate<=@p1 ORDER BY RateDate DESC LIMIT 1", currencyID, rateDate)
      Return If(rate Is Nothing, 0, CDbl(rate))
    End Function

  End Module

End Namespace
