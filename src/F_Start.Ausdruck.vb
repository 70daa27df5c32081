' Prints lists and documents from this form into Excel. The print button branches on
' param.BELEGART: an empty type or "HAB" goes to AusdruckStartListenausdruck, while the RECHNUNG,
' ANGEBOT, BEREITSTELLUNG(_HINTERGRUND) and POLTER types go to AusdruckStartBelegausdruck. That
' routine walks every listView1 entry, builds a join and filter for it, and writes its block into
' the shared objExcel sheet, moving the shared row counter Zeile forward. Afterwards, depending on
' the type, it exports the sheet to a temporary PDF or saves the workbook as a temporary xlsx, and
' then passes the file to a database-saving routine. Smaller helpers read ini keys, read the
' templates folder from OPTIONEN, size listView columns and copy the list into a new Excel
' workbook.
Imports Microsoft.Office.Interop

Imports System.IO

Partial Public Class F_Start
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns the value for IniCode from a key=value file, or "" if the key is absent. The key is
    ''' compared case-insensitively because both sides are upper-cased and trimmed. The loop never
    ''' stops early, so when a key repeats, its last occurrence wins. File.ReadLines throws if the
    ''' file is missing, and nothing here catches that.
    ''' </summary>
    Private Function LoadWfpIni(ByVal IniCode As String, ByVal strIniPath As String) As String

        Dim strValue As String
        Dim strResult As String
        Dim Mark As Integer
        Dim Found As Boolean
        Dim strFullPath As String
        ' An empty path means the file winforstpro.ini in the application's startup folder.
        If strIniPath = "" Then
            strFullPath = Application.StartupPath() & "\" & "winforstpro.ini"
        Else
            strFullPath = strIniPath
        End If
        Found = False

        strValue = ""
        strResult = ""
        IniCode = UCase(Trim(IniCode))

        For Each strLine As String In File.ReadLines(strFullPath, System.Text.Encoding.Default)

            ' Only the first "=" splits a line, so "A = b=c" gives key "A" and value "b=c".
            Mark = InStr(1, strLine, "=", CompareMethod.Text)
            ' Mark > 1 needs at least one character before "=", so lines with no "=" and lines
            ' starting with "=" are skipped.
            If Mark > 1 Then
                Dim parsed_key As String
                parsed_key = Trim(UCase(Strings.Left(strLine, Mark - 1)))
                strValue = Trim(Strings.Right(strLine, Len(strLine) - Mark))
                If parsed_key = IniCode Then
                    strResult = strValue
                    Found = True
                End If
            End If
        Next

        If Not Found Then
            strResult = ""
        End If

        Return strResult
    End Function

    ''' <summary>
    ''' Reads the templates folder from the OPTIONEN row PFAD_TEMPLATES and guarantees a trailing
    ''' backslash, so that file names can be appended directly. If several rows match, the last one
    ''' wins. A result with no rows returns "".
    ''' </summary>
    Private Function GetTemplatesPath() As String
        Dim Ergebnis As String = ""

        '---------------------------------------------
        '-- Pfad fuer template Datei
        '---------------------------------------------
        Dim strSql0 As String = "select TEXT_VALUE from OPTIONEN " &
                                "where PROPERTY_NAME like 'PFAD_TEMPLATES' "


        Dim ds0 As DataSet
        ds0 = sql.Execute(strSql0)


        If ds0.Tables.Count > 0 Then
            For Each row1 As DataRow In ds0.Tables(0).Rows
                Ergebnis = row1(0).ToString()
            Next
            ' The empty check guards Substring, which would throw on a zero-length string.
            If Ergebnis <> "" Then
                ' For example, "Vorlagen" becomes "Vorlagen\", while "Vorlagen\" stays unchanged.
                If Ergebnis.Substring(Ergebnis.Length() - 1, 1) <> "\" Then
                    Ergebnis = Ergebnis + "\"
                End If
            End If

        Else
            MsgBox(LoadString(2009) & " " & LoadString(655) & " " & LoadString(1110))
            Ergebnis = ""
        End If

        GetTemplatesPath = Ergebnis
    End Function

    Private Sub btnSchliessen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSchliessen.Click

        Me.Close()

    End Sub


    Private Sub SpaltenbreiteSetzen()
        Dim Spalte As Integer
        ' In a WinForms ListView, width -2 auto-sizes each column. The third and fourth columns
        ' (indices 2 and 3) are also right-aligned.
        For Spalte = 0 To listView1.Columns.Count - 1                                            ' Spaltenbreite der Listview automatisch anpasssen
            listView1.Columns(Spalte).Width = -2
            If Spalte = 2 Or Spalte = 3 Then
                listView1.Columns(Spalte).TextAlign = HorizontalAlignment.Right
            End If
        Next

    End Sub

    ''' <summary>
    ''' Copies the header and rows of listView1 into the first sheet of a new, late-bound Excel
    ''' workbook. All cells are filled in one assignment of a 2-D array through Range.Resize,
    ''' instead of writing cell by cell.
    ''' </summary>
    Private Sub btnExcel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'Liste anzeigen in Excel

        Dim excel As Object = CreateObject("Excel.Application")
        Cursor.Current = Cursors.WaitCursor

        excel.Visible = False

        excel.Workbooks.add


        ' Tabellenblatt auswählen
        Dim sheet As Object = excel.Sheets(1)
        ' Inhalt in Tabellenblatt übertragen
        Dim Daten(listView1.Items.Count, listView1.Columns.Count) As Object
        Dim j, i As Integer


        ' Row 0 of Daten holds the column headers, written on the first pass only, and list item i
        ' goes to row i+1. For example, 3 items and 4 columns fill a 4-by-4 block starting at A1.
        For i = 0 To listView1.Items.Count - 1
            If i = 0 Then
                For j = 0 To listView1.Columns.Count - 1

                    Daten(i, j) = listView1.Columns(j).Text

                Next
            End If

            For j = 0 To listView1.Columns.Count - 1
                If j = 0 Then
                    Daten(i + 1, j) = listView1.Items(i).Text
                Else
                    ' Column 0 is the item's own text and the later columns come from SubItems(j),
                    ' so every item needs as many subitems as listView1 has columns.
                    Daten(i + 1, j) = listView1.Items(i).SubItems(j).Text
                End If
            Next
        Next
        sheet.Range("A1").Resize(listView1.Items.Count + 1, listView1.Columns.Count).Value = Daten
        Cursor.Current = Cursors.Default
        MessageBox.Show(LoadString(159) & " " & LoadString(3910), "WinforstProNG", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)

        ' For the two background types the workbook stays hidden. All other types make Excel
        ' visible only after the completion message.
        If UCase(param.BELEGART()) = "BEREITSTELLUNG_HINTERGRUND" Or UCase(param.BELEGART()) = "POLTER" Then
            excel.Visible = False
        Else
            excel.Visible = True
        End If

    End Sub

    Private Sub listView1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles listView1.SelectedIndexChanged
        'Losnummer laden
        LoadLos()

        ' Ticks cbEmail only when the selected entry's sixth column (SubItems(5)) is not empty and
        ' lMailSenden is set. Otherwise it unticks cbEmail, and it does nothing when no entry is
        ' selected.
        If listView1.SelectedItems.Count > 0 Then
            If (listView1.SelectedItems(0).SubItems(5).Text <> "") And lMailSenden Then
                cbEmail.Checked = True
            Else
                cbEmail.Checked = False
            End If

        End If

    End Sub

    Private Sub cmbListenart_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        LoadListview1()

    End Sub

    Private Sub optPolter_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optPolter.CheckedChanged
        LoadLos()
    End Sub

    Private Sub lblEinstellungen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblEinstellungen.Click

    End Sub

    Private Sub lblSortiertNach_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblSortiertNach.Click

    End Sub

    Private Sub RadWoEing_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadWoEing.CheckedChanged

    End Sub

    Private Sub RadWoListeLosStm_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadWoListeLosStm.CheckedChanged

    End Sub

    Private Sub btnAusdruck_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAusdruck.Click
        ' Any BELEGART value not listed here starts no printout, but the window-state step below
        ' still runs.
        Select Case param.BELEGART()

            Case "", "HAB"
                AusdruckStartListenausdruck()
            Case "RECHNUNG", "ANGEBOT", "BEREITSTELLUNG", "BEREITSTELLUNG_HINTERGRUND", "POLTER"
                AusdruckStartBelegausdruck()
        End Select

        ' The window is set to minimized and then to normal, except for the two background types,
        ' whose workbook is saved and closed by AusdruckStartBelegausdruck.
        If param.BELEGART() <> "BEREITSTELLUNG_HINTERGRUND" And param.BELEGART() <> "POLTER" Then
            objExcel.WindowState = Excel.XlWindowState.xlMinimized
            objExcel.WindowState = Excel.XlWindowState.xlNormal
        End If

    End Sub

    ''' <summary>
    ''' Builds one document block per listView1 entry in the shared objExcel sheet. It starts at
    ''' StartZeile, writes the address and the document number, then for each entry sets strJoin and
    ''' strWhere and calls Workbook_Aktualisieren. Finally it stores the output according to
    ''' BELEGART.
    ''' </summary>
    Private Sub AusdruckStartBelegausdruck()

        Dim i As Integer
        Dim i2 As Integer
        Dim idKopf As String = param.ID_Beleg_Kopf()
        Dim belegart As String = param.BELEGART()
        Dim belegnummer As String = GetBelegnummer()
        Me.Text = belegart & " " & belegnummer & String.Format(" Version {0}.{1}.{2}.{3}", My.Application.Info.Version.Major.ToString, My.Application.Info.Version.Minor,
                                  My.Application.Info.Version.Build, My.Application.Info.Version.Revision)

        Dim strWhere As String

        strListe = ""

        strWhere = ""


        ' Überprüfen, ob eine Excel-Instanz vorhanden ist und ob Excel gestartet ist
        If objExcel.Application.Workbooks.Count = 0 Then
            InitGlobalVariables()
        End If
        Zeile = StartZeile


        WriteAnschriftBeleg(belegart, idKopf)
        Zeile = Zeile + 1

        If belegnummer <> "" Then

            ' The number cell is formatted as text ("@") before its value is written, so Excel
            ' keeps the number as typed.
            objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(2215) 'Belegnummer
            objExcel.Range("D" & Trim(Str(Zeile))).NumberFormat = "@"

            objExcel.Range("D" & Trim(Str(Zeile))).Value = belegnummer
            objExcel.Range("A" & Trim(Str(Zeile)) & ":D" & Trim(Str(Zeile))).Font.Bold = True

            objExcel.Range("A" & Trim(Str(Zeile)) & ":D" & Trim(Str(Zeile))).Font.Size = 14

            Zeile = Zeile + 1
        End If
        ' Screen updating stays off for the whole loop and is switched back on after it.
        objExcel.Application.ScreenUpdating = False
        ' Ansicht umstellen
        objExcel.ActiveWindow.View = Excel.XlWindowView.xlPageBreakPreview

        objExcel.ActiveSheet.ResetAllPageBreaks()

        objExcel.ActiveWindow.View = Excel.XlWindowView.xlNormalView

        For i = 0 To listView1.Items.Count - 1
            strListe = listView1.Items(i).Text
            listView1.Items(i).Selected = True

            ' These checks run in order, so if several options were checked, the last matching one
            ' would set EinzSort.
            If RadWoEing.Checked = True Then 'Einzelsortierung
                EinzSort = SortWoEing
            End If
            If RadWoListeLosStm.Checked = True Then 'Einzelsortierung
                EinzSort = SortWoListeLosStm
            End If
            If RadListeLosWaldort.Checked = True Then 'Einzelsortierung
                EinzSort = SortListeLosWaldort
            End If
            If RadEing.Checked = True Then 'Einzelsortierung
                EinzSort = SortEing
            End If
            If RadSortiment.Checked = True Then 'Einzelsortierung
                EinzSort = SortSortiment
            End If

            If RadStammNummer.Checked = True Then 'Einzelsortierung
                EinzSort = SortStammNummer
            End If

            If RadLosPolterStammnummer.Checked = True Then 'Einzelsortierung
                EinzSort = SortLosPolterStammnummer
            End If

            If RadPolterLosStammnummer.Checked = True Then 'Einzelsortierung
                EinzSort = SortPolterLosStammnummer
            End If

            Select Case param.BELEGART()

                Case "", "HAB"
                    'ist schon oben
                Case "RECHNUNG"

                    strJoin = " INNER JOIN RECH_HOLZ_HAB on HAB.ID = RECH_HOLZ_HAB.ID_HAB "
                    ' Single quotes in the list name are doubled so that the name stays inside its
                    ' SQL string literal, for example O'B becomes O''B.
                    strWhere = " RECH_HOLZ_HAB.ID_RECH_KOPF = " & idKopf & " AND HAB_KOPF.NAME = '" & strListe.Replace("'", "''") & "' "

                Case "ANGEBOT"

                    strJoin = " INNER JOIN ANGEBOT_HOLZ_HAB on HAB.ID = ANGEBOT_HOLZ_HAB.ID_HAB "
                    strWhere = " ANGEBOT_HOLZ_HAB.ID_ANGEBOT_KOPF = " & idKopf & " AND HAB_KOPF.NAME = '" & strListe.Replace("'", "''") & "' "

                Case "BEREITSTELLUNG", "BEREITSTELLUNG_HINTERGRUND"

                    strJoin = " INNER JOIN BM_HAB on HAB.ID = BM_HAB.ID_HAB "
                    strWhere = " BM_HAB.ID_BM_KOPF = " & idKopf & " AND HAB_KOPF.NAME = '" & strListe.Replace("'", "''") & "' "

                Case "POLTER"

                    strJoin = " INNER JOIN POLTER P on HAB.ID_POLTER = P.ID "
                    strWhere = " P.ID = " & idKopf & " AND HAB_KOPF.NAME = '" & strListe.Replace("'", "''") & "' "

            End Select

            LosStr = ""
            If optLos.Checked Then
                AnzLose = 0
                If LosStr = "''" Then LosStr = " "
                LosStr = ""
                AnzLose = 0
                ' Builds a quoted, comma-separated list of the lstLos items. For items A and O'B
                ' the loop gives "'A','O''B'," and the trailing comma is then removed, with
                ' AnzLose = 2.
                For i2 = 1 To lstLos.Items.Count
                    LosStr = LosStr & "'" & lstLos.Items(i2 - 1).ToString.Replace("'", "''") & "',"
                    AnzLose = AnzLose + 1
                Next
                If Len(LosStr) > 0 And Strings.Right(LosStr, 1) = "," Then
                    LosStr = Strings.Left(LosStr, Len(LosStr) - 1)
                End If
            Else
                LosStr = ""
            End If

            ' The local strWhere shadows the form member, so the filter is copied to Me.strWhere
            ' explicitly.
            Me.strWhere = strWhere

            ' CInt of a Boolean gives -1 for True and 0 for False, so these flags are -1 or 0, not
            ' 1.
            lLosweise = CInt(cbLosweise.Checked)
            lSofortDruck = 0

            lEinzeln = CInt(cbEinzeln.Checked)
            lVerdichtet = CInt(cbVerdichtet.Checked)
            If strListe <> "" Then
                ' From the second entry on, the header rows KopfKopieStart to KopfKopieEnd are
                ' pasted at Zeile before the block. When both are 0, they default to row 1 through
                ' StartZeile-1.
                If i > 0 Then
                    If KopfKopieStart = 0 Then KopfKopieStart = 1
                    If KopfKopieEnd = 0 Then KopfKopieEnd = StartZeile - 1

                    objExcel.Rows(KopfKopieStart & ":" & KopfKopieEnd).Select()
                    objExcel.Selection.Copy()
                    objExcel.Range("A" & Zeile).Select()
                    objExcel.ActiveSheet.Paste()
                    ' Zeile moves forward by End minus Start, so pasting rows 1 to 7 moves it
                    ' forward by 6.
                    Zeile = Zeile + (KopfKopieEnd - KopfKopieStart)
                End If
                Workbook_Aktualisieren(belegnummer)
                ' Two rows are left as a gap after each entry's block.
                Zeile = Zeile + 2
            End If


        Next
        objExcel.Application.ScreenUpdating = True

        'PDF abspeichern

        If lSpeicherePDFInDatenbank = 1 Then
            If param.BELEGART() = "RECHNUNG" Then
                SaveDocumentPDFRechnung(belegnummer, belegart)
            End If
        End If
        If param.BELEGART() = "BEREITSTELLUNG_HINTERGRUND" Then
            SaveDocumentXLSXBereitstellung(belegnummer, belegart)
        End If
        If param.BELEGART() = "POLTER" Then
            SaveDocumentXLSXPolter(belegnummer, belegart)
        End If

    End Sub

    ''' <summary>
    ''' Exports the active sheet, not the whole workbook, as a PDF in the temp folder and then
    ''' passes it to SavePDFtoDB.
    ''' </summary>
    Private Sub SaveDocumentPDFRechnung(ByVal strBelegnummer As String, ByVal strBelegart As String)

        Dim strPath As String = System.IO.Path.GetTempPath
        Dim strFile As String

        ' Slashes are removed from the number so it can be used as a file name, for example R/17
        ' becomes LFS_R17.PDF.
        strFile = "LFS_" & strBelegnummer.Replace("/", "") & ".PDF"

        Try

            objExcel.ActiveSheet.ExportAsFixedFormat(Type:=Excel.XlFixedFormatType.xlTypePDF,
                                      Filename:=strPath & strFile,
                                      Quality:=Excel.XlFixedFormatQuality.xlQualityStandard,
                                      IncludeDocProperties:=True,
                                      IgnorePrintAreas:=False,
                                      OpenAfterPublish:=False)
        Catch ex As Exception
            ' When the export fails, the user sees the error text and the database step is
            ' skipped.
            MsgBox(LoadString(204) & " " & LoadString(814) & " " & LoadString(9) & ": " & ex.Message)
            Exit Sub

        End Try

        ' This step runs only after a successful export.
        Select Case strBelegart
            Case "RECHNUNG"
                'PDF-Beleg in die Datenbank speichern
                Call SavePDFtoDB(strPath, strFile)
        End Select


    End Sub

    ''' <summary>
    ''' Saves the active workbook as an xlsx in the temp folder, closes Workbook and passes the file
    ''' to SaveXLSXtoDBBereitstellung.
    ''' </summary>
    Private Sub SaveDocumentXLSXBereitstellung(ByVal strBelegnummer As String, ByVal strBelegart As String)

        Dim strPath As String = System.IO.Path.GetTempPath
        Dim strFile As String

        strFile = "LFS_" & strBelegnummer.Replace("/", "") & ".xlsx"

        Try

            ' With alerts off, Excel uses its default responses, so SaveAs replaces an existing
            ' temporary file with the same name without asking. The sixth argument turns off the
            ' backup copy.
            objExcel.Application.DisplayAlerts = False
            objExcel.ActiveWorkbook.SaveAs(strPath & strFile, Microsoft.Office.Interop.Excel.XlFileFormat.xlOpenXMLWorkbook, Type.Missing,
                  Type.Missing, Type.Missing, False, Microsoft.Office.Interop.Excel.XlSaveAsAccessMode.xlNoChange, Type.Missing,
                  Type.Missing, Type.Missing, Type.Missing, Type.Missing)
            ' Closing with False discards changes without another save prompt; if SaveAs throws,
            ' this line is skipped and the Catch resets the alerts.
            Workbook.Close(False)
            objExcel.Application.DisplayAlerts = True

        Catch ex As Exception
            MsgBox(LoadString(204) & " " & LoadString(814) & " " & LoadString(9) & ": " & ex.Message)
            objExcel.Application.DisplayAlerts = True
            Exit Sub

        End Try

        Select Case strBelegart
            Case "BEREITSTELLUNG_HINTERGRUND"
                Call SaveXLSXtoDBBereitstellung(strPath, strFile)
        End Select

    End Sub

    ''' <summary>
    ''' Does the same as SaveDocumentXLSXBereitstellung, except that the file goes to
    ''' SaveXLSXtoDBPolter and only for BELEGART "POLTER".
    ''' </summary>
    Private Sub SaveDocumentXLSXPolter(ByVal strBelegnummer As String, ByVal strBelegart As String)

        Dim strPath As String = System.IO.Path.GetTempPath
        Dim strFile As String

        strFile = "LFS_" & strBelegnummer.Replace("/", "") & ".xlsx"

        Try

            objExcel.Application.DisplayAlerts = False
            objExcel.ActiveWorkbook.SaveAs(strPath & strFile, Microsoft.Office.Interop.Excel.XlFileFormat.xlOpenXMLWorkbook, Type.Missing,
                  Type.Missing, Type.Missing, False, Microsoft.Office.Interop.Excel.XlSaveAsAccessMode.xlNoChange, Type.Missing,
                  Type.Missing, Type.Missing, Type.Missing, Type.Missing)
            ' Closing with False discards changes without another save prompt; if SaveAs throws,
            ' this line is skipped and the Catch resets the alerts.
            Workbook.Close(False)
            objExcel.Application.DisplayAlerts = True

        Catch ex As Exception
            ' Alerts are switched back on before leaving, so a failed save does not leave Excel
            ' silent.
            MsgBox(LoadString(204) & " " & LoadString(814) & " " & LoadString(9) & ": " & ex.Message)
            objExcel.Application.DisplayAlerts = True
            Exit Sub

        End Try

        Select Case strBelegart
            Case "POLTER"
                Call SaveXLSXtoDBPolter(strPath, strFile)
        End Select

    End Sub

End Class
