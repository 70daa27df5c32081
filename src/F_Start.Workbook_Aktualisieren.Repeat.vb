Imports Microsoft.Office.Interop

Partial Public Class F_Start
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rebuilds the Holzliste sheet for the current filter. It hands the connection and filter to
    ''' the workbook's macros, clears the old body, and writes header, single and condensed tables,
    ''' either per lot or in one pass. It then sets the page layout and optionally prints and saves.
    ''' It reads and changes form-level state such as strWhere, LosStr, Zeile, AnzLose and
    ''' lLosweise, and strWhere ends as it was after the lot setup.
    ''' </summary>
    Sub Workbook_Aktualisieren(strBelegNummer As String)
        Dim I As Integer
        Dim strWhere2 As String
        Dim lKopfKopie As Boolean
        Dim strBelegart As String
        Dim strConnectionString As String
        strWhere2 = strWhere
        strBelegart = param.BELEGART()
        strConnectionString = param.SQL_ConnectionString()

        'Tabelle aktualisieren
        objExcel.Worksheets("Holzliste").Activate()
        ' A LosStr that is empty or holds just two quotes means no lot selection. Lot mode is
        ' switched off, and only the Listenart condition, when set, narrows the filter.
        If LosStr = "''" Or LosStr = "" Then
            LosStr = ""
            AnzLose = 0
            lLosweise = 0
            If Not Listenart = "" Then
                strWhere = strWhere & " AND HAB.ID_T_HABART = " & Listenart
            End If
        End If
        Try
            ' Only HAB, an empty type and the five document types set the workbook's globals; any
            ' other type goes straight to WriteKundeKopf. HAB passes strListe, while the document
            ' types pass strBelegNummer.
            Select Case UCase(strBelegart)
                Case "", "HAB"
                    Try
                        ' If the five-argument call with access level and user ID throws, it is
                        ' repeated with only the connection string, the filter and the list name.
                        objExcel.Run("DieseArbeitsmappe.SetGlobalVariables", strConnectionString, strWhere, strListe, param.AccessLevel(), param.ID_USER())
                    Catch ex As Exception
                        objExcel.Run("DieseArbeitsmappe.SetGlobalVariables", strConnectionString, strWhere, strListe)
                    End Try
                Case "RECHNUNG", "ANGEBOT", "BEREITSTELLUNG", "BEREITSTELLUNG_HINTERGRUND", "POLTER"
                    Try
                        objExcel.Run("DieseArbeitsmappe.SetGlobalVariables", strConnectionString, strWhere, strBelegNummer, param.AccessLevel(), param.ID_USER())
                    Catch ex As Exception
                        objExcel.Run("DieseArbeitsmappe.SetGlobalVariables", strConnectionString, strWhere, strBelegNummer)
                    End Try
            End Select

            ' Any exception from these macros is only shown in a message box, and the build
            ' carries on from the current Zeile.
            objExcel.Run("DieseArbeitsmappe.WriteKundeKopf")
        Catch ex As Exception
            MsgBox(LoadString(2747) & " " & LoadString(3503) & " " & LoadString(205) & ": " & vbCr & ex.Message, MsgBoxStyle.OkOnly)
        End Try
        Zeile = Zeile + 1

        'Überschrift steht in Zeile 1
        If Len(strBelegart) = 0 Then
            objExcel.Range("A" + Trim(Str(StartZeile)) + ": Z10000").Select()
        Else
            objExcel.Range("A" + Trim(Str(Zeile)) + ": Z10000").Select()
        End If

        objExcel.Selection.Delete(Shift:=Excel.XlDirection.xlUp)

        'Zeilenumbruch nach jedem Los
        'Los-Kopf schreiben
        If lLosweise And AnzLose > 0 Then
            ' The loop runs AnzLose times, so AnzLose must not exceed the comma-separated entries
            ' in LosStr. Each entry goes into the SQL verbatim and must already be a valid
            ' literal.
            aLose = Split(LosStr, ",")
            strWhere2 = strWhere
            ' lKopfKopie is True only on the first pass, so the header block is copied from the
            ' second lot on.
            lKopfKopie = True
            For I = 0 To AnzLose - 1
                ' strWhere2 is joined to "AND" without a space, so the filter must end in
                ' whitespace for the SQL to parse.
                strWhere = strWhere2 + "AND isnull(HAB_LOS_KOPF.LOSNR,'')=" + (aLose(I))
                lbStatus.Text = "Los " + (aLose(I)) + " Kopf ..."
                Me.Refresh()
                If lKopfKopie = False Then
                    ' Zero bounds fall back to the rows above StartZeile.
                    If KopfKopieStart = 0 Then KopfKopieStart = 1
                    If KopfKopieEnd = 0 Then KopfKopieEnd = StartZeile - 1

                    objExcel.Rows(KopfKopieStart & ":" & KopfKopieEnd).Select()
                    objExcel.Selection.Copy()

                    objExcel.Range("A" & Zeile).Select()

                    objExcel.ActiveSheet.Paste()
                    ' Zeile advances by the span minus one. With bounds 1 and 6, six rows are
                    ' pasted at Zeile but Zeile grows by 5, so WriteKopf starts on the last pasted
                    ' row.
                    Zeile = Zeile + (KopfKopieEnd - KopfKopieStart)
                End If
                lKopfKopie = False
                WriteKopf()
                ' ZeileStartTab marks the first row after the lot header and is the upper bound of
                ' the width step below.
                ZeileStartTab = Zeile

                ' lZuerstVerdichtet only swaps the order of the two tables; each is still written
                ' only when its own flag is set.
                If lZuerstVerdichtet Then
                    lbStatus.Text = "Los " + (aLose(I)) + " verdichtet ..."
                    Me.Refresh()
                    If lVerdichtet Then WriteVerdichtet()
                    lbStatus.Text = "Los " + (aLose(I)) + " einzeln ..."
                    Me.Refresh()
                    If lEinzeln Then WriteEinzeln()
                Else
                    lbStatus.Text = "Los " + (aLose(I)) + " einzeln ..."
                    Me.Refresh()
                    If lEinzeln Then WriteEinzeln()
                    lbStatus.Text = "Los " + (aLose(I)) + " verdichtet ..."
                    Me.Refresh()
                    If lVerdichtet Then WriteVerdichtet()
                End If

                objExcel.Range("A" & Trim(Str(ZeileStartTab)) & ":J" & Trim(Str(Zeile - 1))).Select()

                ' Setting ColumnWidth on this selection changes the whole of columns A to J,
                ' whatever rows are selected.
                objExcel.Selection.ColumnWidth = SpaltenBreite
                Zeile = Zeile + 1
                objExcel.Range("A" + Trim(Str(Zeile))).Select()

                ' A manual break above row Zeile, after one blank row, starts the next lot on a
                ' new page; Zeile then moves past that row.
                objExcel.ActiveSheet.Rows(Trim(Str(Zeile))).PageBreak = Microsoft.Office.Interop.Excel.XlPageBreak.xlPageBreakManual
                Zeile = Zeile + 1
            Next
            If AnzLose > 0 And lGesamt Then
                ' The total covers every lot at once through an IN list built from the same
                ' literals.
                strWhere = strWhere2 + " AND isnull(HAB_LOS_KOPF.LOSNR,'')in(" + Join(aLose, ",") + ")"
                lbStatus.Text = "Gesamt Kopf ..."
                Me.Refresh()
                ' Rows 1 to StartZeile - 1 are pasted as the header. With StartZeile 8, seven rows
                ' are pasted and Zeile advances by 7 to the first row below them, which takes the
                ' title.
                objExcel.Rows("1:" & StartZeile - 1).Select()
                objExcel.Selection.Copy()

                objExcel.Range("A" & Zeile).Select()

                objExcel.ActiveSheet.Paste()

                Zeile = Zeile + StartZeile - 1

                objExcel.Range("A" & Trim(Str(Zeile))).Value = "Gesamtverdichtung " & LoadString(432) & " " & strListe
                objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                objExcel.Range("A" & Trim(Str(Zeile))).Font.Size = 14
                Zeile = Zeile + 1
                ZeileStartTab = Zeile
                lbStatus.Text = "Gesamt verdichtet ..."
                Me.Refresh()
                WriteVerdichtet()

                objExcel.Range("A" & Trim(Str(ZeileStartTab)) & ":J" & Trim(Str(Zeile - 1))).Select()

                objExcel.Selection.ColumnWidth = SpaltenBreite

                For I = 0 To UBound(FEinzeln)
                    If FEinzeln(I).Breite > 0 Then
                        ' Chr(78) is "N", so field 0 sizes column N, field 1 column O, and so on.
                        ' Only indexes up to 12 give a single letter, ending at Z. Fields with
                        ' width 0 keep the width set above.
                        objExcel.Range(Chr(77 + I + 1) & Trim(Str(ZeileStartTab - 1)) & ":" & Chr(77 + I + 1) & Trim(Str(Zeile - 1))).Select()
                        objExcel.Selection.ColumnWidth = FEinzeln(I).Breite
                    End If
                Next

                objExcel.ActiveSheet.Rows(Trim(Str(Zeile))).PageBreak = Microsoft.Office.Interop.Excel.XlPageBreak.xlPageBreakManual
            End If

            ' WriteKubGes runs before the restore, so it still sees the lot filter.
            If lKubGesamt = True Then WriteKubGes()
            strWhere = strWhere2

        Else
            ' This copy is taken after any Listenart condition, so the restore below keeps that
            ' condition.
            strWhere2 = strWhere
            If Len(LosStr) > 0 Then
                ' Without lot mode, an explicit LosStr still restricts the one combined table to
                ' those lots.
                strWhere = strWhere2 + " AND isnull(HAB_LOS_KOPF.LOSNR,'') in (" + LosStr & ") "
            End If
            lbStatus.Text = "Kopf ..."
            Me.Refresh()
            WriteKopf()
            ZeileStartTab = Zeile

            If lZuerstVerdichtet Then
                lbStatus.Text = LoadString(1802) & "..."
                Me.Refresh()
                If lVerdichtet Then WriteVerdichtet()
                lbStatus.Text = LoadString(733) & "..."
                Me.Refresh()
                If lEinzeln Then WriteEinzeln()
            Else
                lbStatus.Text = LoadString(733) & "..."
                Me.Refresh()
                If lEinzeln Then WriteEinzeln()
                lbStatus.Text = LoadString(1802) & "..."
                Me.Refresh()
                If lVerdichtet Then WriteVerdichtet()
            End If

            objExcel.Range("A" & Trim(Str(ZeileStartTab)) & ":J" & Trim(Str(Zeile - 1))).Select()
            objExcel.Selection.ColumnWidth = SpaltenBreite

            For I = 0 To UBound(FEinzeln)
                If FEinzeln(I).Breite > 0 Then
                    objExcel.Range(Chr(77 + I + 1) & Trim(Str(ZeileStartTab - 1)) & ":" & Chr(77 + I + 1) & Trim(Str(Zeile - 1))).Select()
                    objExcel.Selection.ColumnWidth = FEinzeln(I).Breite
                End If
            Next

            If lKubGesamt = True Then WriteKubGes()
            strWhere = strWhere2
        End If

        lbStatus.Text = LoadString(1224)
        Me.Refresh()

        Select Case UCase(strBelegart)
            Case "RECHNUNG", "ANGEBOT", "BEREITSTELLUNG", "BEREITSTELLUNG_HINTERGRUND", "POLTER"
                ' The document total is built only when the list view holds more than one item and
                ' its last item is selected.
                If listView1.Items.Count > 1 AndAlso listView1.Items.Item(listView1.Items.Count - 1).Selected = True Then
                    strWhere2 = strWhere
                    ' InStr is 1-based, so cutting at its result minus one keeps the text before
                    ' "AND HAB_KOPF.". For "X=1 AND HAB_KOPF.ID=5", InStr gives 5 and the
                    ' Substring keeps "X=1 ". The filter must contain that text; with no match
                    ' InStr returns 0 and Substring throws.
                    strWhere = strWhere2.Substring(0, InStr(strWhere2, "AND HAB_KOPF.") - 1)

                    If lGesamt = True Then
                        'Gesamtliste
                        lbStatus.Text = LoadString(335)
                        Me.Refresh()
                        objExcel.Rows("1:" & StartZeile - 1).Select()
                        objExcel.Selection.Copy()

                        objExcel.Range("A" & Zeile).Select()

                        objExcel.ActiveSheet.Paste()

                        Zeile = Zeile + StartZeile - 1

                        objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(1802) & " " & strBelegNummer
                        objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                        objExcel.Range("A" & Trim(Str(Zeile))).Font.Size = 14
                        Zeile = Zeile + 1
                        ZeileStartTab = Zeile
                        lbStatus.Text = LoadString(1802) & "..."
                        Me.Refresh()
                        WriteVerdichtet()

                        objExcel.Range("A" & Trim(Str(ZeileStartTab)) & ":J" & Trim(Str(Zeile - 1))).Select()
                        objExcel.Selection.ColumnWidth = SpaltenBreite

                        For I = 0 To UBound(FEinzeln)
                            If FEinzeln(I).Breite > 0 Then
                                objExcel.Range(Chr(77 + I + 1) & Trim(Str(ZeileStartTab - 1)) & ":" & Chr(77 + I + 1) & Trim(Str(Zeile - 1))).Select()
                                objExcel.Selection.ColumnWidth = FEinzeln(I).Breite
                            End If
                        Next
                    End If

                    If lKubGesamt = True Then WriteKubGes()
                    strWhere = strWhere2
                End If
        End Select

        If lKopfFuss = 2 Then
            objExcel.ActiveSheet.PageSetup.PrintArea = ""
            With objExcel.ActiveSheet.PageSetup
                .LeftHeader = ""
                .CenterHeader = ""
                .RightHeader = ""

                ' This Select compares param.BELEGART() without UCase. Only exact upper-case HAB,
                ' an empty type or BEREITSTELLUNG get their own footer, and anything else gets the
                ' generic one.
                Select Case param.BELEGART()
                    Case "HAB", ""
                        .LeftFooter = LoadString(432) & " " & strListe
                    Case "BEREITSTELLUNG"
                        .LeftFooter = LoadString(1842) & " " & strBelegNummer
                    Case Else
                        .LeftFooter = LoadString(2215) & " " & strBelegNummer
                End Select

                .CenterFooter = Format(Now(), "dd.MM.yyyy")
                ' &P and &N are Excel codes for the current page and the page count.
                .RightFooter = "Seite &P/&N"
                .Zoom = nZoom
            End With
        End If

        ' WriteKopfFuss runs for every lKopfFuss value, after the sheet setup above, and is
        ' followed by SetDotFields.
        objExcel.Run("DieseArbeitsmappe.WriteKopfFuss", lKopfFuss, nZoom)
        objExcel.Run("DieseArbeitsmappe.SetDotFields")

        lbStatus.Text = "Fertig!"
        Me.Refresh()
        '--- Automatischer Ausdruck und Speichern
        If lSofortDruck Then
            objExcel.ActiveWindow.SelectedSheets.PrintOut(Copies:=1,
            Collate:=True)
        End If
        objExcel.Range("A1").Select()

        If strParamSpeicherpfad <> "" Then
            objExcel.Application.DisplayAlerts = False
            ' The path is joined directly to the name, so strParamSpeicherpfad must end with a
            ' separator. With strParamBereitstellungsmeldung "17" and strParamListe "A", the file
            ' is "17_A.xlsx". Alerts are off, so an existing file is overwritten without a prompt.
            objExcel.ActiveWorkbook.SaveAs(strParamSpeicherpfad + strParamBereitstellungsmeldung + "_" + strParamListe + ".xlsx", FileFormat:=objExcel.xlOpenXMLWorkbook,
                                               CreateBackup:=False)
            objExcel.Application.DisplayAlerts = True
        End If
    End Sub

End Class
