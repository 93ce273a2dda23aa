''' <summary>
''' A worksheet as SelectWorkSheet lists it: shown and sorted by Name, keeping its 1-based Index.
''' </summary>
Public Class ListBoxItem
    Implements IComparable

    Public ReadOnly Name As String
    Public ReadOnly Index As Integer

    Public Sub New(ByVal fName As String, ByVal fIndex As Integer)
        Name = fName
        Index = fIndex
    End Sub

    Public Overrides Function ToString() As String
        Return Name
    End Function

    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        Return String.Compare(Name, CType(obj, ListBoxItem).Name)
    End Function

End Class
