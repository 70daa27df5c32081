Imports System.Reflection

''' <summary>Ausdruck prints the selected list into the Holzliste template, and the rules it rests on.</summary>
Public Class PrintTests
    ''' <summary>Opens the form, picks the list type and list, lets setup pick lots, piles or flags, and clicks Ausdruck (no mail).</summary>
    Private Shared Function Print(list As String, Optional setup As Action(Of F_Start) = Nothing, Optional listType As String = "Verkauf") As F_Start
        ' A plain DemoLine carries no document type, so the form opens in list mode.
        Dim form = Open(DemoLine())
        Ctl(Of ComboBox)(form, "cmbListenart").SelectedItem = listType
        For Each item As ListViewItem In Ctl(Of ListView)(form, "listView1").Items
            ' StartsWith lets callers name a list by its prefix, such as "HL 101".
            item.Selected = item.Text.StartsWith(list)
        Next
        ' setup runs after the list is selected and before the click, so its radio buttons, lots
        ' and flags apply to this print.
        If setup IsNot Nothing Then setup(form)
        ' The e-mail box is cleared so that Ausdruck only prints.
        Ctl(Of CheckBox)(form, "cbEmail").Checked = False
        Ctl(Of Button)(form, "btnAusdruck").PerformClick()
        ' Messages holds the text of every message box the harness closed. An empty join means the
        ' print raised none.
        Equal("", String.Join("/", Messages), "messages")
        Return form
    End Function

    Private Shared Sub SelectLots(form As F_Start, ParamArray lots As String())
        Dim box = Ctl(Of ListBox)(form, "lstLos")
        ' Items are added by value, so each string must equal an entry in lstLos, which holds lots
        ' or piles depending on the mode.
        For Each lot In lots : box.SelectedItems.Add(lot) : Next
    End Sub

    Private Shared Function Cell(form As F_Start, column As String, row As Integer) As Object
        Return Excel(form).Range(column & row).Value
    End Function

    ''' <summary>The first printed row whose cell in the column shows the text, 0 when none does.</summary>
    Private Shared Function RowOf(form As F_Start, column As String, text As String, Optional after As Integer = 0) As Integer
        ' The scan runs from after + 1 up to the form's Zeile. Passing an earlier match as after
        ' finds the next occurrence below it.
        For row = after + 1 To CInt(form.Zeile)
            If CStr(Cell(form, column, row)) = text Then Return row
        Next
        Return 0
    End Function

    ''' <summary>The stem numbers of the single-stem rows (a lot number in A), in sheet order.</summary>
    Private Shared Function Stems(form As F_Start) As String
        Dim numbers As New List(Of String)
        For row = 1 To CInt(form.Zeile)
            ' A row counts as a stem row only when A is numeric (the lot) and B is not empty,
            ' which excludes header and total rows.
            If IsNumeric(Cell(form, "A", row)) AndAlso CStr(Cell(form, "B", row)) <> "" Then numbers.Add(CStr(Cell(form, "B", row)))
        Next
        Return String.Join(" ", numbers)
    End Function

    Private Shared Function Total(form As F_Start, label As String) As Object
        ' Totals are read from column E of the row whose column A holds the label.
        Return Cell(form, "E", RowOf(form, "A", label))
    End Function

    Public Sub AusdruckWritesHeaderStemsCondensedListAndTotals()
        Dim form = Print("HL 101")
        Equal("Liste", Cell(form, "A", 9))
        Equal("HL 101 Hirschgraben", Cell(form, "D", 9))
        Equal("101,102,103", Cell(form, "D", RowOf(form, "A", "Los")))
        Dim stem = RowOf(form, "B", "1")
        ' The string lists column letters in sheet order. Column B is left out because it holds
        ' the stem number used to find the row.
        Equal("101|FI|L|B|2b|18|31|1|1,359|mR|2,00 cm", String.Join("|", "ACDEFGHIJKL".Select(Function(c) CStr(Cell(form, c, stem)))), "stem 1")
        ' Searching from the "Verdichtet" header picks the Tanne row of the condensed list rather
        ' than any earlier one.
        Dim condensed = RowOf(form, "A", "Tanne", RowOf(form, "A", "Verdichtet"))
        Equal("Tanne|L|B|3b|1|3,022", String.Join("|", "ACEFGH".Select(Function(c) CStr(Cell(form, c, condensed)))), "condensed Tanne")
        Dim roundTotal = RowOf(form, "A", "Gesamt")
        Equal(9.0, Cell(form, "G", roundTotal), "round wood pieces")
        ' Sums are rounded to three decimals before comparing, so floating-point residue does not
        ' fail the check.
        Equal(11.838, Math.Round(CDbl(Cell(form, "H", roundTotal)), 3), "round wood Fm")
        Equal(53.038, Math.Round(CDbl(Total(form, "Gesamtkubatur (Fm)")), 3))
        Equal(9.0, Total(form, "Gesamtstück (STK)"))
        Equal(40.0, Total(form, "GesamtSchüttraummeter (SRm)"))
        Equal("Liste HL 101 Hirschgraben", Excel(form).ActiveSheet.PageSetup.LeftFooter, "footer")
        form.Close()
    End Sub

    Public Sub EachOfTheEightSortOrdersOrdersTheStems()
        Dim expected As New Dictionary(Of String, String) From {
            {"RadWoEing", "1 2 3 K4 F5 6 12 7 11"}, {"RadWoListeLosStm", "1 2 3 12 K4 F5 6 11 7"},
            {"RadListeLosWaldort", "1 2 3 11 12 K4 F5 6 7"}, {"RadEing", "1 2 3 K4 F5 6 7 11 12"},
            {"RadSortiment", "1 11 2 3 12 K4 F5 6 7"}, {"RadStammNummer", "1 11 12 2 3 K4 F5 6 7"},
            {"RadLosPolterStammnummer", "1 2 3 11 K4 F5 6 12 7"}, {"RadPolterLosStammnummer", "1 2 3 K4 F5 6 11 12 7"}}
        ' Condensing is switched off so that only stem rows are printed.
        Dim form = Print("HL 101", Sub(f) Ctl(Of CheckBox)(f, "cbVerdichtet").Checked = False)
        ' The same form is reused: each pass checks one radio button, prints again and reads the
        ' stem order up to the form's current Zeile.
        For Each sort In expected
            Ctl(Of RadioButton)(form, sort.Key).Checked = True
            Ctl(Of Button)(form, "btnAusdruck").PerformClick()
            Equal(sort.Value, Stems(form), sort.Key)
        Next
        form.Close()
    End Sub

    Public Sub LosweiseWithTwoLotsPrintsEachLotThenTheOverallTotal()
        ' A print in Polter mode first: it must not switch the overall total off for the next prints.
        Dim form = Print("HL 101", Sub(f) Ctl(Of RadioButton)(f, "optPolter").Checked = True)
        Ctl(Of RadioButton)(form, "optLos").Checked = True
        ' Leaving out lot 102 drops four of the nine stems. Pieces fall from 9 to 5 and round-wood
        ' Fm from 11.838 to 8.832.
        SelectLots(form, "101", "103")
        Ctl(Of CheckBox)(form, "cbLosweise").Checked = True
        Ctl(Of Button)(form, "btnAusdruck").PerformClick()
        ' Each row is located on its own, then the three positions are checked in order.
        Dim lot1 = RowOf(form, "D", "101"), lot2 = RowOf(form, "D", "103"), overall = RowOf(form, "A", "Gesamtverdichtung Liste HL 101 Hirschgraben")
        Check(lot1 > 0 AndAlso lot2 > lot1 AndAlso overall > lot2, "each lot under its own header, then the overall total")
        Equal("Los Los", Cell(form, "A", lot1) & " " & Cell(form, "A", lot2))
        Equal("1 2 3 11 7", Stems(form), "stems of lots 101 and 103")
        ' Searching after the overall header skips the per-lot "Gesamt" rows above it.
        Dim roundTotal = RowOf(form, "A", "Gesamt", overall)
        Equal(5.0, Cell(form, "G", roundTotal), "pieces of both lots")
        Equal(8.832, Math.Round(CDbl(Cell(form, "H", roundTotal)), 3), "Fm of both lots")
        ' 53.038 − 50.032 = 3.006, the same drop as round wood (11.838 − 8.832). The remaining
        ' 41.2 Fm is the same as in the full print.
        Equal(50.032, Math.Round(CDbl(Total(form, "Gesamtkubatur (Fm)")), 3))
        form.Close()
    End Sub

    Public Sub StackedWoodWithoutQuantityAndTotalsInAnotherLanguage()
        ' With MENGE set to NULL, the SRm total must still be 40. The Finally restores the value
        ' 40.0 so other tests see the original data.
        Query("UPDATE HAB SET MENGE = NULL WHERE ID = 10")
        Try
            Dim form = Print("HL 101")
            Equal(40.0, Total(form, "GesamtSchüttraummeter (SRm)"), "a stacked group whose quantity is empty")
            form.Close()
        Finally
            Query("UPDATE HAB SET MENGE = 40.0 WHERE ID = 10")
        End Try
        ' Any language other than "DE" takes the total labels from the strings.
        Dim other = Print("HL 101", Sub(f) f.strLANGUAGE = "de")
        Equal(36.0, Total(other, "Rm"), "the Raummeter total under its own label")
        other.Close()
    End Sub

    Public Sub PolterModePrintsOnlyTheSelectedPiles()
        ' In Polter mode the lot list box offers piles, so "P-101" is selected there.
        Dim form = Print("HL 101", Sub(f)
                                       Ctl(Of RadioButton)(f, "optPolter").Checked = True
                                       SelectLots(f, "P-101")
                                   End Sub)
        Equal("1 2 3 K4 F5 6", Stems(form))
        Equal("101,102", Cell(form, "D", RowOf(form, "A", "Los")))
        ' RowOf returns 0 when the label is not printed at all.
        Equal(0, RowOf(form, "A", "Erfassungsart: Schichtholz"), "the stacked wood lies on P-102")
        Equal(7.053, Math.Round(CDbl(Total(form, "Gesamtkubatur (Fm)")), 3))
        form.Close()
    End Sub

    Public Sub ListTypePrintsOnlyStemsOfThatType()
        ' The Einkauf list type filters the stems, leaving only 7 and 8.
        Dim form = Print("HL 102", listType:="Einkauf")
        Equal("HL 102 Eichhalde", Cell(form, "D", 9))
        Equal("7 8", Stems(form))
        Equal(1.909, Math.Round(CDbl(Total(form, "Gesamtkubatur (Fm)")), 3))
        form.Close()
    End Sub

    Public Sub ZuerstVerdichtetPutsTheCondensedListBeforeTheStems()
        Dim form = Print("HL 104")
        Check(RowOf(form, "A", "Verdichtet") > RowOf(form, "A", "Erfassungsart: Höhenvermessung"), "by default the stems come first")
        ' The flag is set directly on the form, and the same form prints again.
        form.lZuerstVerdichtet = 1
        Ctl(Of Button)(form, "btnAusdruck").PerformClick()
        Dim condensed = RowOf(form, "A", "Verdichtet")
        Check(condensed > 0 AndAlso condensed < RowOf(form, "A", "Erfassungsart: Höhenvermessung"), "condensed list first")
        form.Close()
    End Sub

    Public Sub SettingsSetFlagsNumbersAndExtraPrintFields()
        ' The form is built without being shown. FEinzeln starts with one element, since its upper
        ' bound is 0.
        Dim form As New F_Start With {.FEinzeln = New TypeEinzeln(0) {}}
        ' SaveInGblVar is private, so it is called through reflection with a key and a value.
        Dim save = Sub(key As String, value As String) GetType(F_Start).GetMethod("SaveInGblVar", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {key, value})
        save("HK_LISTENDATUM", "1")
        save("LPOLTERKOORDINATEN", "1")
        ' The later "01" overwrites the earlier "1". Only the exact text "1" sets a flag, so the
        ' coordinates flag ends false.
        save("LPOLTERKOORDINATEN", "01")
        save("HK_PORJEKT", "1")
        Check(form.HK_ListenDatum AndAlso Not form.lPolterKoordinaten AndAlso form.HK_Projekt, "only ""1"" sets a flag")
        ' "12 Zeilen" yields 12 from its leading digits, and "viel" yields 0.
        save("STARTZEILE", "12 Zeilen")
        save("NZOOM", "viel")
        save("EINZSORT", "7")
        save("LZUERSTVERDICHTET", "1")
        Equal("12 0 7 1", String.Join(" ", form.StartZeile, form.nZoom, form.EinzSort, form.lZuerstVerdichtet))
        save("T_NA.KURZ", "Nutzung")
        save("HAB_ZUSATZ.FREITEXT1", "Text")
        save("T_NA.KURZ", "wieder")
        ' The array ends with four elements: each field in call order, with the repeated T_NA.KURZ
        ' added again rather than replaced, then an empty element last.
        Equal("T_NA.KURZ=Nutzung HAB_ZUSATZ.FREITEXT1=Text T_NA.KURZ=wieder =", String.Join(" ", form.FEinzeln.Select(Function(f) f.Feldname & "=" & f.Ueber)))
    End Sub
End Class
