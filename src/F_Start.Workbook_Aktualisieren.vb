Imports Microsoft.Office.Interop.Excel

Partial Public Class F_Start
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rebuilds the Holzliste sheet. It passes connection, filter and user data to the workbook
    ''' macros, clears the old body, and writes header, single and condensed tables per lot or in
    ''' one pass. It can add a total, then sets the page layout and prints and saves as requested.
    ''' Everything runs on form-level state such as strWhere, Zeile, LosStr and the output flags.
    ''' The column-width ranges are taken from Zeile before and after the writer calls.
    ''' </summary>
    Sub Workbook_Aktualisieren(ByVal strBelegNummer As String)
        Dim lIndex As Integer
        Dim strWhereOrg As String
        Dim lFirstLoop As Boolean
        Dim strBelegART As String

        strBelegART = param.BELEGART()

        Dim strConstring As String = param.SQL_ConnectionString()

        objExcel.Worksheets("Holzliste").Activate() '18.11.2003

        'wurde kein LosStr übergeben, wird der Default Wert
        ' aus der Excel-Mappe "DieseArbeitsmappe" entnommen

        If LosStr = "''" Or LosStr = "" Then
            ' A LosStr of just two quotes counts as empty. Lot mode is then off and AnzLose is 0,
            ' so the single-pass branch below is taken.
            LosStr = ""
            AnzLose = 0
            lLosweise = 0

            ' This condition is added before strWhereOrg is taken, so it is still in strWhere
            ' after the final restore.
            If Listenart <> "" Then
                strWhere = strWhere & " AND HAB.ID_T_HABART = " & Listenart
            End If
        End If


        '16.10.2003 Kopf mit oder ohne Belegnummer
        Try
            ' Only an empty type, HAB and the five document types call SetGlobalVariables; any
            ' other type goes straight to WriteKundeKopf.
            Select Case UCase(strBelegART)
                Case "", "HAB"
                    'Programmname | Datenbankname | Server Name
                    'HAB-Liste 28.10.2003
                    Try
                        ' If the call with access level and user ID throws, it is retried with
                        ' three arguments.
                        objExcel.Run("DieseArbeitsmappe.SetGlobalVariables", strConstring, strWhere, strListe, param.AccessLevel, param.ID_USER)
                    Catch ex As Exception
                        objExcel.Run("DieseArbeitsmappe.SetGlobalVariables", strConstring, strWhere, strListe)
                    End Try

                Case "RECHNUNG", "ANGEBOT", "BEREITSTELLUNG", "BEREITSTELLUNG_HINTERGRUND", "POLTER"
                    Try
                        'Programmname | Datenbankname | Server Name
                        objExcel.Run("DieseArbeitsmappe.SetGlobalVariables", strConstring, strWhere, strBelegNummer, param.AccessLevel, param.ID_USER) '29.10.2003
                    Catch ex As Exception
                        ' This three-argument fallback passes strListe, while the five-argument
                        ' call above passes strBelegNummer.
                        objExcel.Run("DieseArbeitsmappe.SetGlobalVariables", strConstring, strWhere, strListe)
                    End Try
            End Select
            ' WriteKundeKopf runs after the globals are set. An exception from any of these macros
            ' only shows a message, and the build continues.
            objExcel.Run("DieseArbeitsmappe.WriteKundeKopf")
        Catch x As Exception
            MsgBox(LoadString(2747) & " " & LoadString(3503) & " " & LoadString(205) & ": " & vbCr & x.Message)
        End Try

        Zeile = Zeile + 1

        ' With no document type the body is deleted from StartZeile, otherwise from the
        ' incremented Zeile. Deleting with xlUp pulls later rows up, so the range holds nothing
        ' from the last run.
        If Len(strBelegART) = 0 Then
            objExcel.Range("A" & Trim(Str(StartZeile)) & ": Z10000").Select()
        Else
            objExcel.Range("A" & Trim(Str(Zeile)) & ": Z10000").Select()
        End If

        objExcel.Selection.Delete(XlDirection.xlUp)

        ' Lot mode needs a nonzero lLosweise and at least one lot. The comparison is evaluated
        ' before And.
        If (lLosweise And (AnzLose > 0)) Then
            ' The loop runs AnzLose times over aLose, so AnzLose must not exceed the entries in
            ' LosStr. Each entry goes into the SQL verbatim as a literal.
            aLose = Split(LosStr, ",")

            strWhereOrg = strWhere
            lFirstLoop = True
            For lIndex = 0 To AnzLose - 1

                ' strWhereOrg is joined straight to "AND" without a space, so it must end in
                ' whitespace.
                strWhere = strWhereOrg & "AND isnull(HAB_LOS_KOPF.LOSNR,'')=" & aLose(lIndex)

                lbStatus.Text = LoadString(2927) & " " & aLose(lIndex) & " " & LoadString(1955) & "..."
                Me.Refresh()

                If lFirstLoop = False Then '09.11.2011 Beim ersten loop ist der Kopf schon da
                    'Die Variablen dienen zum zerlegen eines Kopfes, es liegt die Deklaration in basGlobalDecl.bas
                    If KopfKopieStart = 0 Then
                        ' Zero bounds fall back to the block above StartZeile, rows 1 to
                        ' StartZeile - 1.
                        KopfKopieStart = 1
                    End If
                    If KopfKopieEnd = 0 Then
                        KopfKopieEnd = StartZeile - 1
                    End If

                    objExcel.Rows(KopfKopieStart & ":" & KopfKopieEnd).Select()
                    objExcel.Selection.Copy()

                    objExcel.Range("A" & Zeile).Select()
                    objExcel.ActiveSheet.Paste()

                    ' Zeile moves past the pasted block. Bounds 1 and 6 paste six rows and advance
                    ' Zeile by 6, so WriteKopf starts on the first free row below.
                    Zeile = Zeile + (KopfKopieEnd - KopfKopieStart) + 1
                End If

                lFirstLoop = False

                'nur neuer Kopf 04.02.2005

                WriteKopf()     '29.10.2003

                ' ZeileStartTab is the first row after the lot header and the upper bound of the
                ' width step further down.
                ZeileStartTab = CInt(Zeile)

                ' lZuerstVerdichtet only chooses which table comes first; each is still gated by
                ' its own flag.
                If lZuerstVerdichtet Then
                    lbStatus.Text = LoadString(2927) & " " & aLose(lIndex) & " " & LoadString(910) & "..." 'Verdichtet
                    Me.Refresh()
                    If lVerdichtet Then
                        WriteVerdichtet() '03.11.2003
                    End If

                    lbStatus.Text = LoadString(2927) & " " & aLose(lIndex) & " " & LoadString(344) & "..." 'einzeln
                    Me.Refresh()
                    If lEinzeln Then

                        WriteEinzeln() '29.10.2003
                    End If

                Else
                    lbStatus.Text = LoadString(2927) & " " & aLose(lIndex) & " " & LoadString(344) & "..." 'einzeln
                    Me.Refresh()
                    If lEinzeln Then
                        WriteEinzeln() '29.10.2003
                    End If

                    lbStatus.Text = LoadString(2927) & " " & aLose(lIndex) & " " & LoadString(910) & "..." 'Verdichtet
                    Me.Refresh()
                    If lVerdichtet Then
                        WriteVerdichtet() '03.11.2003
                    End If
                End If

                'Spaltenbreite wie in Tabelle
                objExcel.Range("A" & Trim(Str(ZeileStartTab)) & ":J" & Trim(Str(Zeile - 1))).Select()
                ' ColumnWidth on the selection sets the whole of columns A to J, and the row
                ' bounds do not limit it.
                objExcel.Selection.ColumnWidth = SpaltenBreite '8.43

                'Seitenwechsel
                Zeile = Zeile + 1

                objExcel.Range("A" & Trim(Str(Zeile))).Select()

                ' The manual break sits above row Zeile, after one blank row, so the next lot
                ' starts on a new page; Zeile then moves below it.
                objExcel.ActiveSheet.Rows(Trim(Str(Zeile))).PageBreak = XlPageBreak.xlPageBreakManual

                Zeile = Zeile + 1

                'For-Ende
            Next lIndex

            'Gesamtverdichtung
            If (AnzLose > 0) And (lGesamt) Then
                ' The total uses the same lot literals joined into one IN list.
                strWhere = strWhereOrg & " AND " & "isnull(HAB_LOS_KOPF.LOSNR,'')in(" & Join(aLose, ",") & ")"

                lbStatus.Text = LoadString(432) & " " & LoadString(2006) & "..." 'Gesamt-Kopf
                Me.Refresh()

                'nur neuer Kopf 04.02.2005
                objExcel.Rows("1" & ":" & StartZeile - 1).Select()
                objExcel.Selection.Copy()

                objExcel.Range("A" & Zeile).Select()
                objExcel.ActiveSheet.Paste()

                ' Rows 1 to StartZeile - 1 are pasted as a fresh header. With StartZeile 8, Zeile
                ' advances by 7 to the first row under the paste, which takes the bold title.
                Zeile = Zeile + StartZeile - 1

                objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(2821) & " " & LoadString(432) & " " & strListe 'Gesamtverdichtung 'Kundenliste 21.10.2003
                objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                objExcel.Range("A" & Trim(Str(Zeile))).Font.Size = 14

                Zeile = Zeile + 1

                ZeileStartTab = CInt(Zeile)

                lbStatus.Text = LoadString(432) & " " & LoadString(910) & "..." 'Gesamt-Verdichtet
                Me.Refresh()
                ' Only the condensed table is written for the total, whatever lVerdichtet holds.
                WriteVerdichtet() '03.11.2003

                'Spaltenbreite wie in Tabelle
                objExcel.Range("A" & Trim(Str(ZeileStartTab)) & ":J" & Trim(Str(Zeile - 1))).Select()
                objExcel.Selection.ColumnWidth = SpaltenBreite '8.43

                For lIndex = 0 To UBound(FEinzeln)
                    If FEinzeln(lIndex).Breite > 0 Then
                        ' Asc("E") + lIndex + 1 gives "F" for field 0, then G, H and so on. Only
                        ' indexes up to 20 give a single letter, ending at Z. Fields with width 0
                        ' keep the width set above.
                        objExcel.Range(Chr(Asc("E") + lIndex + 1) & Trim(Str(ZeileStartTab - 1)) & ":" & Chr(Asc("E") + lIndex + 1) & Trim(Str(Zeile - 1))).Select()
                        objExcel.Selection.ColumnWidth = FEinzeln(lIndex).Breite
                    End If
                Next lIndex

                'Seitenwechsel
                objExcel.Worksheets("Holzliste").Select()

                ' This break ends the total's page; here Zeile is not moved past it.
                objExcel.ActiveSheet.Rows(Trim(Str(Zeile))).PageBreak = XlPageBreak.xlPageBreakManual

                'Gesamtverdichtung ENDE
            End If

            'wenn loseweise
        Else
            'wenn nicht lossweise
            strWhereOrg = strWhere
            If Len(LosStr) > 0 Then
                'ins where kommt nur dann etwas, wenn man explizit einige lose auswählt, 
                'deshalb bleibt ein Kopf und kein Loskopf
                'Die Liste in globalDecl ist nicht immer leer, deshalb kann man nicht fragen
                strWhere = strWhereOrg & " AND isnull(HAB_LOS_KOPF.LOSNR,'') in (" & LosStr & ") "
            End If

            lbStatus.Text = LoadString(2006) & "..." 'Kopf
            Me.Refresh()
            'Rundholzliste 22.11.2004
            WriteKopf() '29.10.2002

            ' One header and one combined table cover the whole filter, with the same order rule
            ' as in lot mode.
            ZeileStartTab = CInt(Zeile)
            If lZuerstVerdichtet Then
                lbStatus.Text = LoadString(1802) & "..." 'verdichtet
                Me.Refresh()
                If lVerdichtet Then
                    WriteVerdichtet() '03.11.2003
                End If

                lbStatus.Text = LoadString(733) & "..." 'Einzeln
                Me.Refresh()
                If lEinzeln Then
                    WriteEinzeln() '29.10.2003
                End If
            Else
                lbStatus.Text = LoadString(733) & "..." 'Einzeln
                Me.Refresh()
                If lEinzeln Then
                    WriteEinzeln() '29.10.2003
                End If

                lbStatus.Text = LoadString(1802) & "..." 'verdichtet
                Me.Refresh()
                If lVerdichtet Then
                    WriteVerdichtet() '03.11.2003
                End If
            End If

            'Spaltenbreite wie in Tabelle
            objExcel.Range("A" & Trim(Str(ZeileStartTab)) & ":J" & Trim(Str(Zeile - 1))).Select()
            objExcel.Selection.ColumnWidth = SpaltenBreite '8.43

            For lIndex = 0 To UBound(FEinzeln)
                If FEinzeln(lIndex).Breite > 0 Then
                    objExcel.Range(Chr(Asc("E") + lIndex + 1) & Trim(Str(ZeileStartTab - 1)) & ":" & Chr(Asc("E") + lIndex + 1) & Trim(Str(Zeile - 1))).Select()
                    objExcel.Selection.ColumnWidth = FEinzeln(lIndex).Breite
                End If
            Next lIndex

            'wenn nicht lossweise
        End If

        ' WriteKubGes runs once after either branch, while strWhere still holds the lot filter.
        If lKubGesamt Then
            WriteKubGes() '30.10.2003
        End If

        '23.10.2003 da strWhere in WriteKubGes geändert wird
        strWhere = strWhereOrg

        '18.11.2003 Statuszeile wieder auf "Fertig" setzen
        lbStatus.Text = LoadString(1224) 'Bereit
        Me.Refresh()

        'Kopf und Fuß
        'Grundsätzlich gibt es jetzt zwei Möglichkeiten
        'die erste ändern in die zweite um, also
        '0 = default-werte für die Texte
        '1 = eigener Text
        '17.07.2001 abhängig von lKopfFuss ein &Bereitstellung anhängen
        Select Case UCase(strBelegART)
            Case "RECHNUNG", "ANGEBOT", "BEREITSTELLUNG", "BEREITSTELLUNG_HINTERGRUND", "POLTER"

                '05.11.2003 nur hinterher den Kompletten bereich kopieren, wenn 
                'lGesamt auch wahr ist
                If (listView1.Items.Count > 1) AndAlso (listView1.Items(listView1.Items.Count - 1).Selected) Then
                    ' This step runs only when the list view has more than one item and its last
                    ' item is selected. strWhereOrg is reused here to hold the full filter for the
                    ' restore below.
                    strWhereOrg = strWhere

                    ' InStr is 1-based, so the Substring keeps everything before "AND HAB_KOPF.".
                    ' For "X=1 AND HAB_KOPF.ID=5", InStr gives 5 and "X=1 " remains. The filter
                    ' must contain that text; without it InStr returns 0 and Substring throws.
                    strWhere = strWhereOrg.Substring(0, InStr(strWhereOrg, "AND HAB_KOPF.") - 1)

                    ' Like the lot total, this writes only the condensed table. It goes under a
                    ' copy of rows 1 to StartZeile - 1 and is titled with the document number.
                    If lGesamt Then

                        lbStatus.Text = LoadString(335) 'Gesamt-Liste
                        Me.Refresh()

                        'nur neuer Kopf 04.02.2005
                        objExcel.Rows("1" & ":" & StartZeile - 1).Select()
                        objExcel.Selection.Copy()

                        objExcel.Range("A" & Zeile).Select()
                        objExcel.ActiveSheet.Paste()

                        Zeile = Zeile + StartZeile - 1

                        '19.05.2003 Funktion LoadString verwenden ...
                        objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(1802) & " " & strBelegNummer 'Verdichtet
                        objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                        objExcel.Range("A" & Trim(Str(Zeile))).Font.Size = 14

                        Zeile = Zeile + 1

                        ZeileStartTab = CInt(Zeile)

                        lbStatus.Text = LoadString(1802) & "..." 'verdichtet
                        Me.Refresh()
                        WriteVerdichtet() '03.11.2003

                        'Spaltenbreite wie in Tabelle
                        objExcel.Range("A" & Trim(Str(ZeileStartTab)) & ":J" & Trim(Str(Zeile - 1))).Select()
                        objExcel.Selection.ColumnWidth = SpaltenBreite '8.43

                        For lIndex = 0 To UBound(FEinzeln)
                            If FEinzeln(lIndex).Breite > 0 Then
                                objExcel.Range(Chr(Asc("E") + lIndex + 1) & Trim(Str(ZeileStartTab - 1)) & ":" & Chr(Asc("E") + lIndex + 1) & Trim(Str(Zeile - 1))).Select()
                                objExcel.Selection.ColumnWidth = FEinzeln(lIndex).Breite
                            End If
                        Next lIndex

                        'Gesamtverdichtung ENDE
                    End If

                    ' WriteKubGes still sees the shortened filter, and the full filter comes back
                    ' right after.
                    If lKubGesamt Then
                        WriteKubGes() '30.10.2003
                    End If

                    strWhere = strWhereOrg
                End If

        End Select

        ' Layout 2 clears the print area and the headers and fills the footers here; other values
        ' leave PageSetup to the workbook macro below.
        If lKopfFuss = 2 Then
            With objExcel.ActiveSheet.PageSetup
                .PrintArea = ""

                .LeftHeader = ""
                .CenterHeader = ""
                .RightHeader = ""

                ' This Select uses strBelegART as returned, without UCase, so only an exact empty,
                ' "HAB" or "BEREITSTELLUNG" gets its own footer text.
                Select Case strBelegART

                    Case "", "HAB" '28.10.2003
                        .LeftFooter = LoadString(432) & " " & strListe '14.11.2003
                    Case "BEREITSTELLUNG"
                        .LeftFooter = LoadString(1842) & " " & strBelegNummer '15.11.2003
                    Case Else
                        .LeftFooter = LoadString(2215) & " " & strBelegNummer '21.10.2003
                End Select

                .CenterFooter = Format(Now(), "dd.MM.yyyy")
                ' &P and &N are Excel codes for page number and total pages. The center footer
                ' holds today's date.
                .RightFooter = "Seite &P/&N"

                .Zoom = nZoom
            End With
        End If
        ' WriteKopfFuss gets lKopfFuss and nZoom for every layout value, after the setup above,
        ' and then SetDotFields runs.
        objExcel.Run("DieseArbeitsmappe.WriteKopfFuss", lKopfFuss, nZoom)
        objExcel.Run("DieseArbeitsmappe.SetDotFields")

        lbStatus.Text = "Fertig!"
        Me.Refresh()

        ' Any nonzero lSofortDruck prints the selected sheets with Excel's default print settings.
        If (lSofortDruck <> 0) Then
            objExcel.ActiveWindow.SelectedSheets.PrintOut() '25.10.2003
        End If
        'zurück

        objExcel.Range("A1").Select()

        '06.05.2004 Ohne Fehlermeldung überschreiben, allerdings muss man den entsprechenden
        'Verzeichnisse vorher datenmäßig anlgen mit dem Login-Programm in der Verwaltung.
        '28.09.2017 HolzlisteBereitstellung hat keine Parameter und somit (strParamSpeicherpfad = "") soll nicht speichern
        If Not strParamSpeicherpfad = "" Then
            ' The path is joined directly to the name, so strParamSpeicherpfad must end with a
            ' separator. The name is built from the document number and the list, for example
            ' "17_A.xlsx". Alerts are switched back on after the save.
            objExcel.Application.DisplayAlerts = False
            '18.01.2018 Bereitstellungsnummer im Dateinamen
            objExcel.ActiveWorkbook.SaveAs(strParamSpeicherpfad & strParamBereitstellungsmeldung & "_" & strParamListe & ".xlsx", FileFormat:=XlFileFormat.xlOpenXMLWorkbook)
            objExcel.Application.DisplayAlerts = True
        End If

    End Sub

End Class
