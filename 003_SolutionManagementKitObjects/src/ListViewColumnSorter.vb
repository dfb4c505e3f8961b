Namespace Global.Solution_Management_Kit_Generic
    ''' <summary>
    ''' Sorts the items of a ListView by the text of the sort column, the first one, ascending.
    ''' </summary>
    Public Class ListViewColumnSorter
        Implements IComparer

        Private pSortColumn As Integer = 0

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Return String.Compare(CType(x, ListViewItem).SubItems(pSortColumn).Text, CType(y, ListViewItem).SubItems(pSortColumn).Text, StringComparison.CurrentCulture)
        End Function
    End Class
End Namespace
