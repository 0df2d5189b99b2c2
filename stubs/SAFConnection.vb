' Stand-in for the host framework's connection (the host is not to be had): a SQLite database
' that speaks enough of the code's SQL Server dialect, the options, audit levels, log and dictionary.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions.SAFServFunctions

Namespace SAFTypeLibNET

  Public Class SAFConnection
    Implements ISAFConnect, IDisposable

    Private ReadOnly mDb As SqliteConnection
    Private ReadOnly mLanguage As SAFLanguageEnum
    Private ReadOnly mServer As SAFServer
    Private mTransaction As SqliteTransaction

    ''' <summary>Opens the SQLite file at path (":memory:" for a private one) and creates the host's tables.</summary>
    Public Sub New(ByVal path As String, Optional ByVal language As SAFLanguageEnum = SAFLanguageEnum.SAFDefaultLanguage)
      mLanguage = language
      mServer = New SAFServer(Me)
      mDb = New SqliteConnection("Data Source=" & path)
      mDb.Open()
      mDb.CreateFunction(Of String, Integer, String)("left", Function(text, length) If(text Is Nothing, Nothing, text.Substring(0, Math.Min(Math.Max(length, 0), text.Length))))
      Using reader As New StreamReader(GetType(SAFConnection).Assembly.GetManifestResourceStream("host.sql"))
        Run(reader.ReadToEnd())
      End Using
    End Sub

    ''' <summary>The one mapping of the code's T-SQL to SQLite that every statement passes.</summary>
    Public Shared Function MapSQL(ByVal sql As String) As String
      Dim text As String = Regex.Replace(sql, "\bN'", "'")
      text = Regex.Replace(text, "\bisnull\s*\(", "ifnull(", RegexOptions.IgnoreCase)
      text = Regex.Replace(text, "\s+with\s*\(\s*nolock\s*\)", "", RegexOptions.IgnoreCase)
      text = Regex.Replace(text, "\bdbo\.", "", RegexOptions.IgnoreCase)
      Dim top As Match = Regex.Match(text, "^\s*select\s+top\s+(\d+)\s+(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
      If top.Success Then text = "select " & top.Groups(2).Value & " limit " & top.Groups(1).Value
      Dim update As Match = Regex.Match(text, "^\s*update\s+(\w+)\s+set\s+(.*?)\s+from\s+(\w+)\s+\1\s*,\s*(\w+)\s+(\w+)\s+(where\s.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
      If update.Success Then
        text = "UPDATE " & update.Groups(3).Value & " AS " & update.Groups(1).Value & " SET " & update.Groups(2).Value.Replace("+", "||") &
          " FROM " & update.Groups(4).Value & " AS " & update.Groups(5).Value & " " & update.Groups(6).Value
      End If
      Return text
    End Function

    Private Function Command(ByVal sql As String, ByVal values() As Object) As SqliteCommand
      Dim cmd As SqliteCommand = mDb.CreateCommand()
      cmd.CommandText = MapSQL(sql)
      cmd.Transaction = mTransaction
      For i As Integer = 0 To values.Length - 1
        Dim value As Object = values(i)
        If TypeOf value Is Date Then value = SQLDate(CDate(value), True, False)
        If TypeOf value Is Boolean Then value = If(CBool(value), 1, 0)
        If TypeOf value Is Decimal Then value = CDbl(value)
        cmd.Parameters.AddWithValue("@p" & i, If(value, DBNull.Value))
      Next
      Return cmd
    End Function

    Public Function Run(ByVal sql As String, ParamArray values() As Object) As Integer
      Using cmd As SqliteCommand = Command(sql, values)
        Return cmd.ExecuteNonQuery()
      End Using
    End Function

    Public Function Scalar(ByVal sql As String, ParamArray values() As Object) As Object
      Using cmd As SqliteCommand = Command(sql, values)
        Dim value As Object = cmd.ExecuteScalar()
        Return If(IsDBNull(value), Nothing, value)
      End Using
    End Function

    ''' <summary>Every row of the result, each a name-to-value map that ignores case; NULL is Nothing.</summary>
    Public Function Query(ByVal sql As String, ParamArray values() As Object) As List(Of Dictionary(Of String, Object))
      Dim rows As New List(Of Dictionary(Of String, Object))
      Using cmd As SqliteCommand = Command(sql, values), reader As SqliteDataReader = cmd.ExecuteReader()
        While reader.Read()
          Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
          For i As Integer = 0 To reader.FieldCount - 1
            row(reader.GetName(i)) = If(reader.IsDBNull(i), Nothing, reader.GetValue(i))
          Next
          rows.Add(row)
        End While
      End Using
      Return rows
    End Function

    ''' <summary>The column names of a table or view; empty when there is none.</summary>
    Friend Function Columns(ByVal table As String) As HashSet(Of String)
      Return New HashSet(Of String)(Query("SELECT name FROM pragma_table_info(@p0)", table).Select(Function(row) CStr(row("name"))), StringComparer.OrdinalIgnoreCase)
    End Function

    ''' <summary>Runs work in one transaction: committed when it returns True, else rolled back.</summary>
    Friend Function InTransaction(ByVal work As Func(Of Boolean)) As Boolean
      mTransaction = mDb.BeginTransaction()
      Try
        Dim done As Boolean = work()
        If done Then mTransaction.Commit() Else mTransaction.Rollback()
        Return done
      Catch
        mTransaction.Rollback()
        Throw
      Finally
        mTransaction.Dispose()
        mTransaction = Nothing
      End Try
    End Function

    Public ReadOnly Property Parent() As ISAFServer Implements ISAFConnect.Parent
      Get
        Return mServer
      End Get
    End Property

    Public Function GetISAFObjectImpl() As ISAFObject Implements ISAFConnect.GetISAFObjectImpl
      Return New SAFRecordObject(Me, "")
    End Function

    Public Function GetOption(ByVal userID As Integer, ByVal category As String, ByVal name As String, Optional ByVal defaultValue As Object = Nothing, Optional ByVal refresh As Boolean = False) As Object Implements ISAFConnect.GetOption
      Dim rows = Query("SELECT OptValue FROM SAFOption WHERE Category=@p0 AND Name=@p1", category, name)
      Return If(rows.Count = 0, defaultValue, rows(0)("OptValue"))
    End Function

    Public Function GetUserOption(ByVal userID As Integer, ByVal category As String, ByVal name As String, Optional ByVal defaultValue As Object = Nothing, Optional ByVal refresh As Boolean = False) As Object Implements ISAFConnect.GetUserOption
      Dim rows = Query("SELECT OptValue FROM SAFUserOption WHERE IDUser=@p0 AND Category=@p1 AND Name=@p2", userID, category, name)
      Return If(rows.Count = 0, defaultValue, rows(0)("OptValue"))
    End Function

    Public Function GetAudit(ByVal userID As Integer, ByVal kind As String, ByVal safType As String, Optional ByVal recordID As Integer = 0, Optional ByVal defaultLevel As Integer = 0) As Integer Implements ISAFConnect.GetAudit
      Dim rows = Query("SELECT AuditLevel FROM SAFAudit WHERE AuditKind=@p0 AND SAFType=@p1", kind, safType)
      Return If(rows.Count = 0, defaultLevel, CInt(rows(0)("AuditLevel")))
    End Function

    Public Sub WriteLog(ByVal action As LogActionEnum, ByVal safType As String, ByVal recordID As Object, ByVal description As String, ByVal code As String, Optional ByVal logDate As Integer = 0) Implements ISAFConnect.WriteLog
      Run("INSERT INTO SAFLog (LogAction, SAFType, RecordID, Description, Code, LogDate, UserID) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
              CInt(action), safType, recordID, description, code, If(logDate = 0, Now, Date.FromOADate(logDate)), UserID)
    End Sub

    Public Sub ExecuteSQL(ByVal sql As String, Optional ByVal mode As SQLExecuteEnum = SQLExecuteEnum.SQLEXECUTE) Implements ISAFConnect.ExecuteSQL
      Try
        Run(sql)
      Catch ex As SqliteException When mode = SQLExecuteEnum.SQLEXECUTESILENT
      End Try
    End Sub

    ''' <summary>"CreateView" drops the view named by Name and creates it from Select; other names do nothing.</summary>
    Public Function Execute(ByVal name As String, ByVal params As ISAFParams) As Object Implements ISAFConnect.Execute
      If name <> "CreateView" Then Return Nothing
      Run("DROP VIEW IF EXISTS " & CStr(ParamsValue(params, "Name")))
      Run("CREATE VIEW " & CStr(ParamsValue(params, "Name")) & " AS " & MapSQL(CStr(ParamsValue(params, "Select"))))
      Return True
    End Function

    Public ReadOnly Property Attributes(ByVal index As ISAFConnectAttributeEnum) As Object Implements ISAFConnect.Attributes
      Get
        If index = ISAFConnectAttributeEnum.SAFConnectLanguage Then Return mLanguage
        Return Nothing
      End Get
    End Property

    Public ReadOnly Property UserID() As Integer Implements ISAFConnect.UserID
      Get
        Return 0
      End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
      mDb.Dispose()
    End Sub
  End Class

End Namespace
