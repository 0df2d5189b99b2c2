' Stand-in for the host framework's server behind ISAFConnect.Parent (the host is not to be had):
' the dictionary, new params, and objects by type name or over SQL.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Mellaria.SAF.SAFParamsTypeLib

Namespace SAFTypeLibNET

  Public Class SAFServer
    Implements ISAFServer

    Private Shared sClasses As Dictionary(Of String, Type)
    Private ReadOnly mConnect As SAFConnection

    Friend Sub New(ByVal connect As SAFConnection)
      mConnect = connect
    End Sub

    ''' <summary>The text of key in the connection's language, else the key itself.</summary>
    Public Function Translate(ByVal key As String, Optional ByVal dictionary As SAFLanguageEnum = SAFLanguageEnum.SAFDefaultLanguage, Optional ByVal scope As SAFLanguageEnum = SAFLanguageEnum.SAFDefaultLanguage) As String Implements ISAFServer.Translate
      Dim text As Object = mConnect.Scalar("SELECT Text FROM SAFDictionary WHERE Language=@p0 AND Name=@p1", CInt(mConnect.Attributes(ISAFConnectAttributeEnum.SAFConnectLanguage)), key)
      Return If(text Is Nothing, key, CStr(text))
    End Function

    ''' <summary>A type name gives that object filtered and loaded; SQL gives a read-only object over its result.</summary>
    Public Function InitObject(ByVal source As String, Optional ByVal fields As String = "", Optional ByVal filter As String = "", Optional ByVal order As String = "", Optional ByVal kind As SAFRecordSetType = SAFRecordSetType.SAFDynaset) As ISAFObject Implements ISAFServer.InitObject
      Dim obj As ISAFObject
      If source.Trim().Contains(" "c) OrElse source.Contains(vbLf) Then
        obj = New SAFRecordObject(mConnect, "", True)
        obj.Query = source
      Else
        obj = NewObject(source)
        obj.Filter = filter
      End If
      obj.Init()
      Return obj
    End Function

    Public Function newISAFParams() As ISAFParams Implements ISAFServer.newISAFParams
      Return New SAFParams()
    End Function

    ''' <summary>The class whose ProgId is type_NET.type (any case) with SAFConnect set, else a generic object over the table of that name.</summary>
    Public Function NewObject(ByVal safType As String) As ISAFObject Implements ISAFServer.NewObject
      Dim found As Type = Nothing
      Dim obj As ISAFObject
      If Classes().TryGetValue(safType & "_NET." & safType, found) Then
        obj = DirectCast(Activator.CreateInstance(found), ISAFObject)
      Else
        obj = New SAFRecordObject(mConnect, safType)
        obj.Query = "SELECT * FROM " & safType
      End If
      obj.SAFConnect = mConnect
      Return obj
    End Function

    ''' <summary>The classes with a ProgId among the assemblies in the program's folder, found once.</summary>
    Private Shared Function Classes() As Dictionary(Of String, Type)
      If sClasses IsNot Nothing Then Return sClasses
      Dim found As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
      For Each file As String In Directory.GetFiles(AppContext.BaseDirectory, "*.dll")
        Dim types As Type()
        Try
          types = Assembly.LoadFrom(file).GetTypes()
        Catch ex As ReflectionTypeLoadException
          types = ex.Types
        Catch
          Continue For
        End Try
        For Each candidate As Type In types
          Dim progId As ProgIdAttribute = If(candidate Is Nothing, Nothing, candidate.GetCustomAttribute(Of ProgIdAttribute)())
          If progId IsNot Nothing AndAlso GetType(ISAFObject).IsAssignableFrom(candidate) Then found(progId.Value) = candidate
        Next
      Next
      sClasses = found
      Return found
    End Function
  End Class

End Namespace
