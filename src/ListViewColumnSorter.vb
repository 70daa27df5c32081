''' <summary>
''' Sorts ListView rows by one column read as dates. Text that CDate cannot read throws and stops
''' the sort.
''' </summary>
Public Class ListViewColumnSorter
    Implements IComparer

    Private mSortColumn As Integer
    Private mSortOrder As SortOrder

    ''' <summary>
    ''' Inside this class, SortOrder means this nested enum.
    ''' </summary>
    Enum SortOrder
        Ascending
        Descending
    End Enum
    ''' <summary>
    ''' constructor
    ''' </summary>
    ''' <param name="sortColumn"></param>
    ''' <param name="sortOrder"></param>
    Public Sub New(ByVal sortColumn As Integer, ByVal sortOrder As SortOrder)
        ' Set the column to sort by
        mSortColumn = sortColumn
        ' Set the sort order
        mSortOrder = sortOrder
    End Sub

    ''' <summary>
    ''' Compares x and y, returns -1 if x is less than y.
    ''' </summary>
    ''' <param name="x">Sort object1</param>
    ''' <param name="y">Sort object2</param>
    ''' <returns>comparison results</returns>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        Dim compareResult As Integer
        Dim listviewX As ListViewItem
        Dim listviewY As ListViewItem

        ' Cast the type to ListViewItem
        listviewX = CType(x, ListViewItem)
        listviewY = CType(y, ListViewItem)

        ' Compare as dates
        If mSortColumn = 0 Then
            ' Column 0 is the item's own Text. Other columns need that many subitems on both rows.
            compareResult = Date.Compare(CDate(listviewX.Text), CDate(listviewY.Text))
        Else
            compareResult = Date.Compare(CDate(listviewX.SubItems(mSortColumn).Text), CDate(listviewY.SubItems(mSortColumn).Text))
        End If

        ' Decide whether to compare above or below
        If (mSortOrder = SortOrder.Descending) Then
            ' Only Descending reverses the order. Any other value keeps it ascending.
            compareResult = -compareResult
        End If

        ' Return value: less than 0 (x before y), 0 (x = y), greater than 0 (x after y)
        Return compareResult

    End Function
End Class
