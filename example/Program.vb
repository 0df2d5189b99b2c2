' The host's part: opens the stand-in connection, loads a business object by type name as the host
' does by ProgId, and drives it through ISAFObject from the command line.
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

Module Program

  ''' <summary>
  ''' The six business types that "setup" prepares; the nested loops in Run send all three actions
  ''' to each of them.
  ''' </summary>
  Private ReadOnly Types() As String = {"GRBank", "GRBankAccount", "GRCompContPerson", "GRCompany", "GRCompanyCat", "GRCompanyPriceCat"}

  ''' <summary>Prints each Notify and MsgBox of a command.</summary>
  Private Class ConsoleCallback
    Implements ISAFCallback

    ''' <summary>
    ''' Writes each notification to the console and returns True for every kind of notification.
    ''' </summary>
    Public Function Notify(ByVal id As Integer, ByVal kind As enuSAFNotifies, ByVal text As String, ByVal value As Object) As Boolean Implements ISAFCallback.Notify
      Console.WriteLine("notify: " & kind.ToString() & " " & text & " " & Convert.ToString(value))
      Return True
    End Function

    ''' <summary>
    ''' Answers every message box with 1, whatever its style, so a command never waits for console
    ''' input.
    ''' </summary>
    Public Function MsgBox(ByVal id As Integer, ByVal text As String, ByVal style As SAFMsgBoxStyle, ByVal title As String, ByVal helpFile As String, ByVal helpContext As Integer) As Integer Implements ISAFCallback.MsgBox
      Console.WriteLine("msgbox: " & text)
      Return 1
    End Function
  End Class

  ''' <summary>
  ''' Exit codes are 0 for success, 1 for any error, refusal or Nothing result, and 2 for bad usage.
  ''' The database path comes from SAF_DB (default saf.db). SAF_LANGUAGE is matched to the enum
  ''' ignoring case, and an unknown name throws from Enum.Parse before the Try starts.
  ''' </summary>
  Function Main(ByVal args() As String) As Integer
    Dim language As String = Environment.GetEnvironmentVariable("SAF_LANGUAGE")
    Using connect As New SAFConnection(If(Environment.GetEnvironmentVariable("SAF_DB"), "saf.db"),
                                       If(String.IsNullOrEmpty(language), SAFLanguageEnum.SAFDefaultLanguage, [Enum].Parse(Of SAFLanguageEnum)(language, True)))
      ' Any exception from Run is printed here and turns into exit code 1. The Using block still
      ' disposes the connection.
      Try
        Return Run(connect, args)
      Catch ex As Exception
        Console.WriteLine("error: " & ex.Message.Trim())
        Return 1
      End Try
    End Using
  End Function

  Private Function Run(ByVal connect As SAFConnection, ByVal args() As String) As Integer
    ' The action loop is the outer one, so every type gets Update_Table before any type gets
    ' Update_StoredProcs, and Update_View comes last. That makes 3 × 6 = 18 Execute calls, each on
    ' a new object with fresh params.
    If args.Length = 1 AndAlso args(0) = "setup" Then
      For Each action As String In {"Update_Table", "Update_StoredProcs", "Update_View"}
        For Each safType As String In Types
          Dim params As ISAFParams = connect.Parent.newISAFParams()
          ParamsValue(params, "Action") = action
          connect.Parent.NewObject(safType).Execute("UpdateTableStruc", params)
        Next
      Next
      Console.WriteLine("setup done: " & String.Join(", ", Types))
      Return 0
    End If
    If args.Length < 2 Then
      Console.WriteLine("usage: setup | <Type> list [filter] | <Type> new F=v ... | <Type> edit <ID> F=v ... | <Type> delete <ID> | <Type> run <Command> K=v ...")
      Return 2
    End If
    Dim obj As ISAFObject = connect.Parent.NewObject(args(0))
    Select Case args(1)
      Case "list"
        ' The optional third argument is used unchanged as the Filter; an empty string applies no
        ' filter. Init must run after the Filter is set and before the loop reads EOF.
        obj.Filter = If(args.Length > 2, args(2), "")
        obj.Init()
        While Not obj.EOF
          PrintRecord(obj)
          obj.NextRec()
        End While
        Return 0
      Case "new"
        obj.AddNew()
        Return Save(obj, args.Skip(2))
      Case "edit", "delete"
        ' CInt keeps the filter numeric: "GRBank edit 5 NAME=x" gives Filter "ID=5". A non-numeric
        ' or missing ID throws and is reported by Main.
        obj.Filter = "ID=" & CInt(args(2))
        obj.Init()
        If obj.EOF Then Throw New ArgumentException(args(0) & " " & args(2) & " not found")
        ' Field assignments for edit start at args(3), but for new they start at args(2).
        If args(1) = "edit" Then Return Save(obj, args.Skip(3))
        If Not obj.Delete() Then Return Refused(obj)
        Console.WriteLine("deleted " & args(0) & " " & args(2))
        Return 0
      Case "run"
        Dim params As ISAFParams = connect.Parent.newISAFParams()
        For Each pair As String In args.Skip(3)
          ' Splitting into at most two parts keeps any later "=" in the value, so "Note=a=b" sets
          ' Note to "a=b".
          Dim parts() As String = pair.Split("="c, 2)
          ' A list such as ID=3,7,9 is stored under ID with the sub-keys "1", "2" and "3", one
          ' value per key, kept as strings.
          If parts(0) = "ID" Then
            Dim ids() As String = parts(1).Split(","c)
            For i As Integer = 0 To ids.Length - 1
              ParamsValue(params, "ID", CStr(i + 1)) = ids(i)
            Next
          Else
            ParamsValue(params, parts(0)) = parts(1)
          End If
        Next
        ParamsValue(params, "CallBack") = New ConsoleCallback()
        Dim result As Object = obj.Execute(args(2), params)
        Console.WriteLine("result: " & If(result Is Nothing, "Nothing", Convert.ToString(result)))
        ' Only a Nothing result counts as failure. A False result still prints "result: False" and
        ' exits with 0.
        Return If(result Is Nothing, 1, 0)
    End Select
    ' Reached only for an unknown verb, because every Case above returns.
    Throw New ArgumentException("unknown command " & args(1))
  End Function

  ''' <summary>
  ''' Each F=v assigns the value to the field as a string, and the object converts it. Nothing is
  ''' saved until Update runs. On success the saved record is printed.
  ''' </summary>
  Private Function Save(ByVal obj As ISAFObject, ByVal assignments As IEnumerable(Of String)) As Integer
    For Each pair As String In assignments
      Dim parts() As String = pair.Split("="c, 2)
      obj.Field(parts(0)) = parts(1)
    Next
    If Not obj.Update() Then Return Refused(obj)
    PrintRecord(obj)
    Return 0
  End Function

  ''' <summary>
  ''' Prints the object's error description and returns exit code 1 for a refused Update or Delete.
  ''' </summary>
  Private Function Refused(ByVal obj As ISAFObject) As Integer
    Dim valid As Boolean = obj.IsValid ' refreshes the object's own error description
    Console.WriteLine("error: " & CStr(obj.Attributes(ISAFObjectAttributeEnum.SAF_ATTR_ERROR_DESCRIPTION)))
    Return 1
  End Function

  Private Sub PrintRecord(ByVal obj As ISAFObject)
    Dim values As New List(Of String)
    For Each field As ISAFField In obj.Fields
      ' Linked-object fields are skipped. The invariant culture makes numbers and dates print the
      ' same on every locale, as in "ID=1 CODE=B1".
      If field.FType <> SAFDataType.SAFOBJECT Then values.Add(field.Name & "=" & Convert.ToString(obj.Field(field.Name), Globalization.CultureInfo.InvariantCulture))
    Next
    Console.WriteLine(String.Join(" ", values))
  End Sub

End Module
