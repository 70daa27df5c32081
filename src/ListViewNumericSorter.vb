''' <summary>
''' Sorts ListView rows by one column compared as text, using the current culture.
''' </summary>
Public Class ListViewStringSort
    Implements IComparer

    Private mSortColumn As Integer
    Private mSortOrder As SortOrder

    ''' <summary>
    ''' constructor
    ''' </summary>
    ''' <param name="sortColumn"></param>
    ''' <param name="ssortOrder"></param>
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

        ' Compare with string method
        If mSortColumn = 0 Then
            ' Numbers in text sort by characters, so "10" comes before "9".
            compareResult = listviewX.Text.CompareTo(listviewY.Text)
        Else
            ' Both rows need a subitem at mSortColumn, or SubItems throws.
            compareResult = listviewX.SubItems(mSortColumn).Text.CompareTo(listviewY.SubItems(mSortColumn).Text)
        End If

        ' Decide whether to compare above or below
        If (mSortOrder = SortOrder.Descending) Then
            compareResult = -compareResult
        End If

        ' Return value: less than 0 (x before y), 0 (x = y), greater than 0 (x after y)
        Return compareResult

    End Function
End Class

''' <summary>
''' Sorts ListView rows by one column read as decimal numbers.
''' </summary>
Public Class ListViewNumericSort
    Implements IComparer

    Private mSortColumn As Integer
    Private mSortOrder As SortOrder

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


        ' Compare as numbers
        If mSortColumn = 0 Then
            ' CDec reads the text with the current culture's separators. Empty or non-numeric text
            ' throws and aborts the sort. Here "9" comes before "10".
            compareResult = Decimal.Compare(CDec(listviewX.Text), CDec(listviewY.Text))
        Else
            compareResult = Decimal.Compare(CDec(listviewX.SubItems(mSortColumn).Text), CDec(listviewY.SubItems(mSortColumn).Text))
        End If

        ' Decide whether to compare above or below
        If (mSortOrder = SortOrder.Descending) Then
            compareResult = -compareResult
        End If

        ' Return value: less than 0 (x before y), 0 (x = y), greater than 0 (x after y)
        Return compareResult

    End Function
End Class

''' <summary>
''' Sorts ListView rows by one column read as dates.
''' </summary>
Public Class ListViewDateSort
    Implements IComparer

    Private mSortColumn As Integer
    Private mSortOrder As SortOrder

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
            ' CDate reads the text with the current culture. Empty or unreadable text throws and
            ' aborts the sort.
            compareResult = Date.Compare(CDate(listviewX.Text), CDate(listviewY.Text))
        Else
            compareResult = Date.Compare(CDate(listviewX.SubItems(mSortColumn).Text), CDate(listviewY.SubItems(mSortColumn).Text))
        End If

        ' Decide whether to compare above or below
        If (mSortOrder = SortOrder.Descending) Then
            compareResult = -compareResult
        End If

        ' Return value: less than 0 (x before y), 0 (x = y), greater than 0 (x after y)
        Return compareResult

    End Function
End Class
