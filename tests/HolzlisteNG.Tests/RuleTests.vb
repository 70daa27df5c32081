''' <summary>Rules the print and the start rest on that need no database: the start line, the connection string, the list view sorters.</summary>
Public Class RuleTests
    ''' <summary>
    ''' SetLine strips the outer pipes and splits on "|". The six fields come back trimmed, in
    ''' order: connection, settings path, access level, user, document type, document head id.
    ''' GetOriginalParam keeps the untrimmed inner text.
    ''' </summary>
    Public Sub ParameterReadsTheSixFieldsAndTrimsThem()
        Dim p = NewParameter("| Data Source=x | C:\a.ini |5| 1 |RECHNUNG| 3 |")
        Equal("Data Source=x", p.SQL_ConnectionString())
        Equal("C:\a.ini", p.ini_Path())
        Equal("5", p.AccessLevel())
        Equal("1", p.ID_USER())
        Equal("RECHNUNG", p.BELEGART())
        Equal("3", p.ID_Beleg_Kopf())
        Equal(" Data Source=x | C:\a.ini |5| 1 |RECHNUNG| 3 ", p.GetOriginalParam())
        ' "|conn|" trims to the single field "conn", so every later field has to read as "" rather
        ' than fail.
        Dim shortLine = NewParameter("|conn|")
        Equal("", shortLine.ini_Path())
        Equal("", shortLine.ID_Beleg_Kopf())
    End Sub

    ''' <summary>
    ''' CheckParameter is expected to return the 1-based position of the first empty field among
    ''' connection, path and level, or 0 otherwise. A blank " " counts as empty, a missing field
    ''' counts too (3 for "|conn|a.ini"), and empty document fields or the non-numeric user "x"
    ''' still give 0.
    ''' </summary>
    Public Sub CheckParameterNamesTheFirstEmptyField()
        Equal(1, NewParameter("| |a.ini|5|1||").CheckParameter())
        Equal(2, NewParameter("|conn| |5|1||").CheckParameter())
        Equal(3, NewParameter("|conn|a.ini||1||").CheckParameter())
        Equal(3, NewParameter("|conn|a.ini").CheckParameter())
        Equal(0, NewParameter("|conn|a.ini|5|x|||").CheckParameter())
        Equal(0, NewParameter("|conn|a.ini|5|1|RECHNUNG|3|").CheckParameter())
    End Sub

    ''' <summary>
    ''' Only the connection field varies; the other fields are filler so that GetSqlconn and
    ''' GetDBName see a valid start line in the SQL object's "param" field.
    ''' </summary>
    Private Function SqlFor(conn As String) As SQL
        Dim s As New SQL
        SetLine(FieldOf(s, "param"), "|" & conn & "|a.ini|5|1||")
        Return s
    End Function

    ''' <summary>
    ''' Provider and Application Name are dropped and quotes around a value are removed. Spaces
    ''' around "=" and after ";" go, and the remaining keys keep their order before
    ''' MultipleActiveResultSets=True;Connection Timeout=0 is appended. Integrated Security=SSPI
    ''' turns into Trusted_Connection=Yes, while Integrated Security=False disappears.
    ''' </summary>
    Public Sub GetSqlconnKeepsOnlyTheConnectionKeys()
        Equal("Data Source=srv,1433;Initial Catalog=Holz;User ID=sa;Password=geheim;Persist Security Info=True;MultipleActiveResultSets=True;Connection Timeout=0",
              SqlFor("Provider=SQLOLEDB;""Data Source=srv,1433"";Initial Catalog=Holz;User ID=sa;Password = geheim ;Persist Security Info=True;Application Name=x").GetSqlconn())
        Equal("Data Source=srv;Trusted_Connection=Yes;MultipleActiveResultSets=True;Connection Timeout=0",
              SqlFor("Data Source=srv;Integrated Security=SSPI").GetSqlconn())
        Equal("Data Source=srv;Initial Catalog=Holz;User ID=sa;Password=geheim;MultipleActiveResultSets=True;Connection Timeout=0",
              SqlFor("Data Source=srv; Initial Catalog=Holz; User ID=sa; Password=geheim; Integrated Security=False").GetSqlconn(), "spaces after the semicolons, SQL login")
    End Sub

    ''' <summary>
    ''' The value of Initial Catalog, or "" when the key is absent.
    ''' </summary>
    Public Sub GetDBNameReadsTheCatalog()
        Equal("Holz", SqlFor("Data Source=srv;Initial Catalog=Holz;User ID=sa").GetDBName())
        Equal("", SqlFor("Data Source=srv;User ID=sa").GetDBName())
    End Sub

    ''' <summary>
    ''' Each text becomes column 1 of an item whose column 0 is "x", so a sorter built for column 1
    ''' compares exactly these texts; the result is them joined by spaces in sorted order.
    ''' </summary>
    Private Function Sorted(sorter As IComparer, ParamArray texts As String()) As String
        Dim items = texts.Select(Function(t) New ListViewItem({"x", t})).ToList()
        items.Sort(Function(a, b) sorter.Compare(a, b))
        Return String.Join(" ", items.Select(Function(i) i.SubItems(1).Text))
    End Function

    ''' <summary>
    ''' Numbers compare by value (9 &lt; 10 &lt; 100). Dates are read day first, so 02.01.2025 comes
    ''' before 01.02.2025. Text compares character by character, so "10" &lt; "100" &lt; "9", and
    ''' Descending reverses each order.
    ''' </summary>
    Public Sub SortersCompareNumbersDatesAndTextInBothOrders()
        Equal("9 10 100", Sorted(New ListViewNumericSort(1, SortOrder.Ascending), "10", "100", "9"))
        Equal("100 10 9", Sorted(New ListViewNumericSort(1, SortOrder.Descending), "10", "100", "9"))
        Equal("02.01.2025 01.02.2025 01.01.2026", Sorted(New ListViewDateSort(1, SortOrder.Ascending), "01.01.2026", "01.02.2025", "02.01.2025"))
        Equal("01.01.2026 01.02.2025 02.01.2025", Sorted(New ListViewDateSort(1, SortOrder.Descending), "01.01.2026", "01.02.2025", "02.01.2025"))
        Equal("10 100 9", Sorted(New ListViewStringSort(1, SortOrder.Ascending), "9", "100", "10"))
        Equal("9 100 10", Sorted(New ListViewStringSort(1, SortOrder.Descending), "9", "100", "10"))
    End Sub
End Class
