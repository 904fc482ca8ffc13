''' <summary>
''' Summary description for SortWrapper.
''' </summary>
Public Class SortWrapper
    ''' <summary>
    ''' Pairs a ListView row with the index of the subitem whose text serves as its sort key.
    ''' </summary>
    Friend sortItem As ListViewItem
    Friend sortColumn As Integer

    Sub New(ByVal Item As ListViewItem, ByVal iColumn As Integer)
        sortItem = Item
        sortColumn = iColumn
    End Sub

    ReadOnly Property Text() As String
        Get
            Return sortItem.SubItems(sortColumn).Text
        End Get
    End Property

    Class SortComparer
        Implements IComparer
        Private ascending As Boolean

        Sub New(ByVal asc As Boolean)
            ascending = asc

        End Sub

        Function Compare(ByVal x As Object, ByVal y As Object) As Integer _
            Implements IComparer.Compare
            ' The list being sorted must hold only SortWrapper objects, or DirectCast throws
            ' InvalidCastException.
            Dim le As SortWrapper = DirectCast(x, SortWrapper)
            Dim textX As String = le.sortItem.SubItems(le.sortColumn).Text
            Dim ri As SortWrapper = DirectCast(y, SortWrapper)
            Dim textY As String = ri.sortItem.SubItems(ri.sortColumn).Text
            ' Compares the texts with culture-aware string ordering, so "10" sorts before "9".
            ' Multiplying by -1 reverses the order: "a" versus "b" gives a negative result, which
            ' descending makes positive, putting "b" first.
            Return textX.CompareTo(textY) * IIf(ascending, 1, -1)
        End Function 'IComparer.Compare
    End Class 'SortWrapper.SortComparer
End Class 'SortWrapper
