' Stand-in for the host framework's params type library (the host is not to be had): a tree of
' named nodes, each with a value and ordered children; names ignore case.
Namespace SAFParamsTypeLib

  Public Interface ISAFParams
    Inherits IEnumerable
    Function Exists(ByVal key As String) As Boolean
  End Interface

  Public Class SAFParams
    Implements ISAFParams

    Private ReadOnly mChildren As New List(Of KeyValuePair(Of String, SAFParams))

    Public Property Value As Object

    ''' <summary>The child node of that name; created when missing and create is True, else Nothing.</summary>
    Public Function Child(ByVal key As String, ByVal create As Boolean) As SAFParams
      For Each pair In mChildren
        If String.Equals(pair.Key, key, StringComparison.OrdinalIgnoreCase) Then Return pair.Value
      Next
      If Not create Then Return Nothing
      Dim node As New SAFParams
      mChildren.Add(New KeyValuePair(Of String, SAFParams)(key, node))
      Return node
    End Function

    Public ReadOnly Property Count As Integer
      Get
        Return mChildren.Count
      End Get
    End Property

    Public ReadOnly Property Names As IEnumerable(Of String)
      Get
        Return mChildren.Select(Function(pair) pair.Key)
      End Get
    End Property

    Public Function Exists(ByVal key As String) As Boolean Implements ISAFParams.Exists
      Return Child(key, False) IsNot Nothing
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
      Return mChildren.Select(Function(pair) pair.Value).ToList().GetEnumerator()
    End Function
  End Class

End Namespace
