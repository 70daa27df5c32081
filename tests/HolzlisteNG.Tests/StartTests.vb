Imports System.Reflection

''' <summary>The start, the filters, lots and piles, the sort, "?" and closing, through the form.</summary>
Public Class StartTests
    ''' <summary>
    ''' The first column of each list view row in display order, joined by ", ".
    ''' </summary>
    Private Shared Function Names(form As Form) As String
        Return String.Join(", ", Ctl(Of ListView)(form, "listView1").Items.Cast(Of ListViewItem).Select(Function(i) i.Text))
    End Function

    Private Shared Function Lots(form As Form) As String
        Return String.Join(", ", Ctl(Of ListBox)(form, "lstLos").Items.Cast(Of Object))
    End Function

    ''' <summary>
    ''' A blank connection, the first field, must give exactly one message naming the connection and
    ''' close the form; a disposed or merely hidden form both count as closed.
    ''' </summary>
    Public Sub BadLineNamesTheFieldAndEndsTheForm()
        Dim form = Open("| |" & IniPath & "|1|1||")
        Check(Messages.Count = 1 AndAlso Messages(0).StartsWith("Fehler: Parameter Verbindung ist falsch"), "the message naming the connection, got " & String.Join("/", Messages))
        Check(form.IsDisposed OrElse Not form.Visible, "the form is closed")
        ' A blank settings path, the second field, must produce the settings path message instead.
        Open("|" & Conn & "| |1|1||")
        Check(Messages(0).StartsWith("Fehler: Parameter WFP ini-Pfad ist falsch"), "the message naming the settings path")
    End Sub

    ''' <summary>
    ''' Lists are expected newest number first. The lot box shows the lots of the row selected at
    ''' start, and the header line comes from the settings file named in the start line.
    ''' </summary>
    Public Sub StartFillsListsListTypesLotsAndCaptions()
        Dim form = Open(DemoLine())
        Equal("HL 104 Gemeindewald, HL 103 Mühlberg, HL 102 Eichhalde, HL 101 Hirschgraben", Names(form))
        Equal("Verkauf, Einkauf, Selbstwerbung", String.Join(", ", Ctl(Of ComboBox)(form, "cmbListenart").Items.Cast(Of Object)))
        Equal("401, 402", Lots(form))
        Equal("Ausdruck", Ctl(Of Button)(form, "btnAusdruck").Text)
        Check(form.Text.StartsWith("Holzliste Version "), "the title with the version, got " & form.Text)
        Equal("Forstbetrieb Demo", form.strHeaderLine1, "the template's ini.headerline1 from the settings file")
        Equal(0, Messages.Count, "messages")
        form.Close()
    End Sub

    ''' <summary>
    ''' Each picker or combo change reloads the list by itself. Widening dtVon to 400 days back
    ''' brings in HL 105, and narrowing dtBis to 300 days back leaves only it. Then, with dtBis back
    ''' at today, type Einkauf leaves HL 102.
    ''' </summary>
    Public Sub DateAndListTypeFiltersReloadTheLists()
        Dim form = Open(DemoLine())
        Ctl(Of DateTimePicker)(form, "dtVon").Value = Today.AddDays(-400)
        Equal("HL 105 Altbestand, HL 104 Gemeindewald, HL 103 Mühlberg, HL 102 Eichhalde, HL 101 Hirschgraben", Names(form), "the old list within the wider range")
        Ctl(Of DateTimePicker)(form, "dtBis").Value = Today.AddDays(-300)
        Equal("HL 105 Altbestand", Names(form))
        Ctl(Of DateTimePicker)(form, "dtBis").Value = Today
        Ctl(Of ComboBox)(form, "cmbListenart").SelectedItem = "Einkauf"
        Equal("HL 102 Eichhalde", Names(form))
        form.Close()
    End Sub

    ''' <summary>
    ''' Row 0 is selected at start, so it is deselected first. Row 3 is HL 101 in the newest-first
    ''' order, giving lots 101 to 103, and optPolter switches the box to piles.
    ''' </summary>
    Public Sub SelectingAListOrPilesRefillsTheLotBox()
        Dim form = Open(DemoLine())
        Dim view = Ctl(Of ListView)(form, "listView1")
        view.Items(0).Selected = False
        view.Items(3).Selected = True
        Equal("101, 102, 103", Lots(form))
        Ctl(Of RadioButton)(form, "optPolter").Checked = True
        Equal("P-101, P-102", Lots(form))
        form.Close()
        ' A document's piles are those of its own logs: offer 21 holds only HL 101's logs on P-102.
        Dim offer = Open(DemoLine(belegart:="ANGEBOT", id:="21"))
        For Each item As ListViewItem In Ctl(Of ListView)(offer, "listView1").Items
            item.Selected = item.Text.StartsWith("HL 101")
        Next
        Ctl(Of RadioButton)(offer, "optPolter").Checked = True
        Equal("P-102", Lots(offer))
        offer.Close()
    End Sub

    ''' <summary>
    ''' Instance must hand back an open connection even after the one it returned before was closed.
    ''' </summary>
    Public Sub AClosedConnectionIsOpenedAgain()
        Dim db As New SQL
        SetLine(FieldOf(db, "param"), DemoLine())
        db.Instance().Close()
        Equal(ConnectionState.Open, db.Instance().State)
    End Sub

    ''' <summary>
    ''' OnColumnClick is protected, so it is invoked by reflection to raise ColumnClick as a header
    ''' click would. A second click on the same column 1 must reverse the order.
    ''' </summary>
    Public Sub ColumnClickSortsAndAgainTheOtherWayRound()
        Dim form = Open(DemoLine())
        Dim view = Ctl(Of ListView)(form, "listView1")
        Dim click = GetType(ListView).GetMethod("OnColumnClick", BindingFlags.NonPublic Or BindingFlags.Instance)
        click.Invoke(view, {New ColumnClickEventArgs(1)})
        Equal("HL 103 Mühlberg, HL 102 Eichhalde, HL 101 Hirschgraben, HL 104 Gemeindewald", Names(form))
        click.Invoke(view, {New ColumnClickEventArgs(1)})
        Equal("HL 104 Gemeindewald, HL 101 Hirschgraben, HL 102 Eichhalde, HL 103 Mühlberg", Names(form))
        form.Close()
    End Sub

    ''' <summary>
    ''' The message appears only after the click's events are processed, so events are pumped, then
    ''' a pause, then pumped again. The expected text is "Parameter:", a carriage return, "DB: " and
    ''' the start line without its outer pipes.
    ''' </summary>
    Public Sub QuestionMarkShowsTheStartLine()
        Dim form = Open(DemoLine())
        Ctl(Of Button)(form, "btnParamInfo").PerformClick()
        Application.DoEvents()
        Threading.Thread.Sleep(300)
        Application.DoEvents()
        Equal("Parameter:" & Chr(13) & "DB: " & DemoLine().Trim("|"c), Messages.LastOrDefault())
        form.Close()
    End Sub

    ''' <summary>
    ''' One workbook is open after the start, and the close button must both dispose the form and
    ''' close that workbook.
    ''' </summary>
    Public Sub CloseClosesTheFormTheWorkbookAndExcel()
        Dim form = Open(DemoLine())
        Dim xl = Excel(form)
        Equal(1, xl.Workbooks.Count)
        Ctl(Of Button)(form, "btnSchliessen").PerformClick()
        Check(form.IsDisposed, "the form is closed")
        Equal(0, xl.Workbooks.Count, "open workbooks")
    End Sub

    ''' <summary>
    ''' Level "2" yields "2,4" and "1" yields "1,2,3,4", while "0" yields just "0". An empty,
    ''' non-numeric or unknown level yields "".
    ''' </summary>
    Public Sub AccessLevelCollectsTheLevelsBelow()
        Dim form = Open(DemoLine())
        Equal("2,4", form.GetAccessLevel("2"))
        Equal("1,2,3,4", form.GetAccessLevel("1"))
        Equal("", form.GetAccessLevel(""))
        Equal("0", form.GetAccessLevel("0"))
        Equal("", form.GetAccessLevel("x"))
        Equal("", form.GetAccessLevel("99"))
        form.Close()
    End Sub

    ''' <summary>
    ''' User 1 maps to "DE"; an unknown user, 0 or non-numeric id gives "".
    ''' </summary>
    Public Sub LanguageOfTheUser()
        Dim form = Open(DemoLine())
        Equal("DE", form.GetLanguageUsers("1"))
        Equal("", form.GetLanguageUsers("0"))
        Equal("", form.GetLanguageUsers("99"))
        Equal("", form.GetLanguageUsers("x"))
        form.Close()
    End Sub

    ''' <summary>
    ''' LoadWfpIni is private, so reflection reaches it. Keys match regardless of case, the last
    ''' matching line wins ("zweite"), a line with no key before "=" is ignored, and a missing key
    ''' reads as "".
    ''' </summary>
    Public Sub SettingsFileLastLineWinsAndMissingKeyIsEmpty()
        Dim file = IO.Path.GetTempFileName()
        IO.File.WriteAllLines(file, {"[Kopf]", "headerline1 = erste", "=ohne Schlüssel", "HEADERLINE1=zweite"})
        Dim read = GetType(F_Start).GetMethod("LoadWfpIni", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim form As New F_Start
        Equal("zweite", read.Invoke(form, {"Headerline1", file}))
        Equal("", read.Invoke(form, {"Headerline2", file}))
    End Sub
End Class
