' Reads settings from an INI file and from the OPTIONEN table, and fills Excel from the form's
' list view through the shared Excel object objExcel. btnAusdruck_Click picks the print path from
' param.BELEGART. The document path writes the address block and document number first. It then
' loops over every list item, sets the shared join, where and lot-list fields, and calls
' Workbook_Aktualisieren for each item. For some document types the result is finally saved to the
' temp folder and handed to a database save routine.
Imports System.IO
Imports System.Text

Partial Public Class F_Start
    Inherits System.Windows.Forms.Form

    Private _sortOrder As SortOrder

    ''' <summary>
    ''' Reads every line of the file, so when a key occurs more than once the last match wins. Keys
    ''' compare upper-cased and trimmed, so "pfad" matches "PFAD = x". An empty strIniPath means
    ''' winforstpro.ini in the program folder. File.ReadLines throws if the file is missing.
    ''' </summary>
    Private Function LoadWfpIni(IniCode As String, strIniPath As String) As String
        Dim strPath As String
        Dim Line As String
        Dim Pos As Integer
        Dim rdKey As String
        Dim strValue As String
        Dim KeyFound As Boolean
        KeyFound = False
        rdKey = ""
        strValue = ""
        LoadWfpIni = ""
        IniCode = UCase(Trim(IniCode))
        If strIniPath = "" Then
            strPath = Application.StartupPath & "\winforstpro.ini"
        Else
            strPath = strIniPath
        End If
        For Each Line In IO.File.ReadLines(strPath, Encoding.Default)
            ' InStr gives the 1-based position of the first "=", or 0 if there is none; Pos > 1
            ' skips lines without "=" and lines with an empty key.
            Pos = InStr(1, Line, "=", vbTextCompare)
            If Pos > 1 Then
                rdKey = Trim(UCase(Strings.Left(Line, Pos - 1)))
                ' Takes everything after the first "=", so further "=" stay in the value: for
                ' "A=b=c", Pos is 2 and Len is 5, so Right(…, 3) gives "b=c".
                strValue = Trim(Strings.Right(Line, (Len(Line) - Pos)))
                If rdKey = IniCode Then
                    LoadWfpIni = Trim(strValue)
                    KeyFound = True
                End If
            End If
        Next
        If KeyFound = False Then
            LoadWfpIni = ""
        End If
        Return LoadWfpIni
    End Function

    ''' <summary>
    ''' Reads PFAD_TEMPLATES from OPTIONEN; if several rows come back, the last one wins. Returns an
    ''' empty string when there is no row, or when no result table comes back at all, in which case
    ''' a message is shown.
    ''' </summary>
    Private Function GetTemplatesPath() As String
        Dim PathFound As Boolean
        GetTemplatesPath = ""
        PathFound = False
        Dim strSQL As String
        Dim dtab As DataSet
        Dim rw As DataRow

        strSQL = "select TEXT_VALUE from OPTIONEN where PROPERTY_NAME like 'PFAD_TEMPLATES' "
        dtab = sql.Execute(strSQL)
        If dtab.Tables.Count > 0 Then
            For Each rw In dtab.Tables(0).Rows
                GetTemplatesPath = rw(0).ToString
            Next
            ' The empty check must come first, because Substring(Length - 1) would throw on an
            ' empty string. A path such as "C:\Vorlagen" becomes "C:\Vorlagen\".
            If Not GetTemplatesPath = "" Then
                If Not GetTemplatesPath.Substring(GetTemplatesPath.Length - 1, 1) = "\" Then
                    GetTemplatesPath = GetTemplatesPath & "\"
                End If
            End If

        Else
            MsgBox(LoadString(2009) & " " & LoadString(655) & " " & LoadString(1110))
            GetTemplatesPath = ""
            Exit Function
        End If

    End Function

    Private Sub btnSchliessen_Click(sender As Object, e As EventArgs) Handles btnSchliessen.Click
        Me.Close()
    End Sub

    Private Sub SpaltenbreiteSetzen()
        Dim i As Integer

        For i = 0 To listView1.Columns.Count - 1
            ' A width of -2 makes the ListView size each column to fit its header text.
            listView1.Columns(i).Width = -2

            Select Case i
                Case 2, 3
                    ' Only the third and fourth columns (index 2 and 3) are right-aligned; all
                    ' others keep their alignment.
                    listView1.Columns(i).TextAlign = HorizontalAlignment.Right
                Case Else
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Creates a late-bound Excel instance over COM, copies the whole list view into a 2-D array
    ''' and writes it to the sheet in one assignment instead of cell by cell.
    ''' </summary>
    Private Sub btnExcel_Click(sender As Object, e As EventArgs)
        Dim objExcel As Object
        Dim objWb As Object
        Dim objSheet As Object
        Dim i, z As Integer
        Dim str As String
        Dim neu As Double

        objExcel = CreateObject("Excel.Application")
        Cursor.Current = Cursors.WaitCursor

        i = 1
        z = 1
        str = ""
        neu = 0

        objExcel.Visible = False
        objExcel.Workbooks.add
        objWb = objExcel.Workbooks
        objSheet = objExcel.Sheets(1)

        ' Weise Daten aus dem ListView1 an die Tabelle zu
        Dim stringTable(listView1.Items.Count, listView1.Columns.Count) As Object
        Dim x As Integer
        Dim y As Integer

        For x = 0 To listView1.Items.Count - 1
            If x = 0 Then
                ' Übertrage Spaltentitel
                For y = 0 To listView1.Columns.Count - 1
                    stringTable(x, y) = listView1.Columns(y).Text
                Next
            End If

            For y = 0 To listView1.Columns.Count - 1
                If y = 0 Then
                    ' Übertrage Losnummer
                    stringTable(x + 1, y) = listView1.Items(x).Text
                Else
                    ' Übertrage restliche Spalten
                    str = listView1.Items(x).SubItems(y).Text
                    stringTable(x + 1, y) = str
                End If
            Next
        Next

        ' With 3 items and 4 columns, the range is A1 resized to 4 rows by 4 columns (A1:D4). The
        ' array's spare last column is not written.
        objSheet.Range("A1").Resize(listView1.Items.Count + 1, listView1.Columns.Count).Value = stringTable

        Cursor.Current = Cursors.Default
        MessageBox.Show(LoadString(159) & " " & LoadString(3910), "WinforstProNG", MessageBoxButtons.OK, MessageBoxIcon.Information)

        ' Excel stays hidden for the background and Polter document types and is shown for every
        ' other type.
        If UCase(param.BELEGART) = "BEREITSTELLUNG_HINTERGRUND" Or UCase(param.BELEGART) = "POLTER" Then
            objExcel.Visible = False
        Else
            objExcel.Visible = True
        End If
    End Sub

    ''' <summary>
    ''' LoadLos runs first. The e-mail box is then ticked only when the selected row's sixth column
    ''' (SubItems(5)) is not empty and lMailSenden is set, so each row must have at least six
    ''' sub-items.
    ''' </summary>
    Private Sub listView1_SelectedIndexChanged(sender As Object, e As EventArgs) Handles listView1.SelectedIndexChanged

        LoadLos()

        If listView1.SelectedItems.Count > 0 Then
            Dim strKunde As String
            strKunde = listView1.SelectedItems(0).SubItems(5).Text

            If strKunde <> "" And lMailSenden Then
                cbEmail.Checked = True
            Else
                cbEmail.Checked = False
            End If
        End If
    End Sub

    Private Sub cmbListenart_SelectedIndexChanged(sender As Object, e As EventArgs)
        LoadListview1()
    End Sub

    Private Sub optPolter_CheckedChanged(sender As Object, e As EventArgs) Handles optPolter.CheckedChanged
        LoadLos()
    End Sub

    Private Sub lblEinstellungen_Click(sender As Object, e As EventArgs) Handles lblEinstellungen.Click

    End Sub

    Private Sub lblSortiertNach_Click(sender As Object, e As EventArgs) Handles lblSortiertNach.Click

    End Sub

    Private Sub RadWoEing_CheckedChanged(sender As Object, e As EventArgs) Handles RadWoEing.CheckedChanged

    End Sub

    Private Sub RadWoListeLosStm_CheckedChanged(sender As Object, e As EventArgs) Handles RadWoListeLosStm.CheckedChanged

    End Sub

    Private Sub btnAusdruck_Click(sender As Object, e As EventArgs) Handles btnAusdruck.Click

        ' The comparison is case-sensitive, and a BELEGART not listed here prints nothing, though
        ' the window step below still runs.
        Select Case param.BELEGART
            Case "", "HAB"
                AusdruckStartListenausdruck()
            Case "RECHNUNG", "ANGEBOT", "BEREITSTELLUNG", "BEREITSTELLUNG_HINTERGRUND", "POLTER"
                AusdruckStartBelegausdruck()
        End Select

        If param.BELEGART <> "BEREITSTELLUNG_HINTERGRUND" And param.BELEGART <> "POLTER" Then
            ' Damit bleibt Excel im Vordergrund. Sonst ist es nicht sichtbar.
            objExcel.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlMinimized
            objExcel.WindowState = Microsoft.Office.Interop.Excel.XlWindowState.xlNormal
        End If
    End Sub

    ''' <summary>
    ''' Builds the document in objExcel starting at row StartZeile and advances the shared row
    ''' counter Zeile as it writes. If Excel has no open workbook, InitGlobalVariables is called
    ''' first.
    ''' </summary>
    Private Sub AusdruckStartBelegausdruck()
        Dim i As Integer
        Dim j As Integer
        Dim IDBeleg As String
        Dim ArtBeleg As String
        Dim BelegNummer As String
        Dim WhereKriterium As String

        IDBeleg = param.ID_Beleg_Kopf
        ArtBeleg = param.BELEGART
        BelegNummer = GetBelegnummer()

        Me.Text = ArtBeleg & " " & BelegNummer & String.Format(" Version {0}.{1}.{2}.{3}", My.Application.Info.Version.Major.ToString(), My.Application.Info.Version.Minor, My.Application.Info.Version.Build, My.Application.Info.Version.Revision)

        strListe = ""
        WhereKriterium = ""

        If objExcel.Application.Workbooks.Count = 0 Then
            InitGlobalVariables()
        End If
        ' Globale Variablen setzen
        Zeile = StartZeile
        WriteAnschriftBeleg(ArtBeleg, IDBeleg)
        Zeile = Zeile + 1
        If Not BelegNummer = "" Then
            ' The document-number row is written only when GetBelegnummer returned a value, and
            ' Zeile advances only in that case.
            objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(2215)
            ' The text format "@" keeps Excel from turning the document number into a number or a
            ' date.
            objExcel.Range("D" & Trim(Str(Zeile))).NumberFormat = "@"
            objExcel.Range("D" & Trim(Str(Zeile))).Value = BelegNummer
            objExcel.Range("A" & Trim(Str(Zeile)) & ":" & "D" & Trim(Str(Zeile))).Font.Bold = True
            objExcel.Range("A" & Trim(Str(Zeile)) & ":" & "D" & Trim(Str(Zeile))).Font.Size = 14
            Zeile = Zeile + 1
        End If
        objExcel.Application.ScreenUpdating = False
        ' ResetAllPageBreaks is called while the page break preview is active, then the view
        ' switches back to normal.
        objExcel.ActiveWindow.View = Microsoft.Office.Interop.Excel.XlWindowView.xlPageBreakPreview
        objExcel.ActiveSheet.ResetAllPageBreaks()
        objExcel.ActiveWindow.View = Microsoft.Office.Interop.Excel.XlWindowView.xlNormalView

        For i = 0 To listView1.Items.Count - 1
            strListe = listView1.Items(i).Text
            listView1.Items(i).Selected = True

            ' The radio buttons are checked in order, so a later checked button would override an
            ' earlier one. If none is checked, EinzSort keeps its previous value.
            If RadWoEing.Checked Then
                EinzSort = 1
            End If

            If RadWoListeLosStm.Checked Then
                EinzSort = 2
            End If

            If RadListeLosWaldort.Checked Then
                EinzSort = 3
            End If

            If RadEing.Checked Then
                EinzSort = 4
            End If

            If RadSortiment.Checked Then
                EinzSort = 5
            End If

            If RadStammNummer.Checked Then
                EinzSort = 6
            End If

            If RadLosPolterStammnummer.Checked Then
                EinzSort = 7
            End If

            If RadPolterLosStammnummer.Checked Then
                EinzSort = 8
            End If

            Select Case param.BELEGART
                Case "", "HAB"
                Case "RECHNUNG"
                    strJoin = " INNER JOIN RECH_HOLZ_HAB on HAB.ID = RECH_HOLZ_HAB.ID_HAB "
                    ' Single quotes in the list text are doubled for the SQL literal. IDBeleg is
                    ' inserted unquoted, so it must be a numeric id.
                    WhereKriterium = " RECH_HOLZ_HAB.ID_RECH_KOPF = " & IDBeleg & " AND HAB_KOPF.NAME = '" & strListe.Replace("'", "''") & "' "
                Case "ANGEBOT"
                    strJoin = " INNER JOIN ANGEBOT_HOLZ_HAB on HAB.ID = ANGEBOT_HOLZ_HAB.ID_HAB "
                    WhereKriterium = " ANGEBOT_HOLZ_HAB.ID_ANGEBOT_KOPF = " & IDBeleg & " AND HAB_KOPF.NAME = '" & strListe.Replace("'", "''") & "' "
                Case "BEREITSTELLUNG", "BEREITSTELLUNG_HINTERGRUND"
                    strJoin = " INNER JOIN BM_HAB on HAB.ID = BM_HAB.ID_HAB "
                    WhereKriterium = " BM_HAB.ID_BM_KOPF = " & IDBeleg & " AND HAB_KOPF.NAME = '" & strListe.Replace("'", "''") & "' "
                Case "POLTER"
                    strJoin = " INNER JOIN POLTER P on HAB.ID_POLTER = P.ID "
                    WhereKriterium = " P.ID = " & IDBeleg & " AND HAB_KOPF.NAME = '" & strListe.Replace("'", "''") & "' "
            End Select

            LosStr = ""

            ' Builds a quoted, comma-separated lot list; items L1 and O'K give "'L1','O''K'" with
            ' AnzLose = 2. The trailing comma is cut off, and an empty lot list leaves LosStr
            ' empty.
            If optLos.Checked Then
                AnzLose = 0
                If LosStr = "''" Then LosStr = " "
                LosStr = ""
                AnzLose = 0

                For j = 1 To lstLos.Items.Count
                    LosStr = LosStr & "'" & lstLos.Items(j - 1).ToString.Replace("'", "''") & "',"
                    AnzLose = AnzLose + 1
                Next

                If Len(LosStr) > 0 And Strings.Right(LosStr, 1) = "," Then
                    LosStr = Strings.Left(LosStr, Len(LosStr) - 1)
                End If
            Else
                LosStr = ""
            End If
            strWhere = WhereKriterium

            lLosweise = cbLosweise.Checked
            lSofortDruck = 0                    ' Wird jetzt immer als Dialog im Programm abgefragt!
            lEinzeln = cbEinzeln.Checked
            lVerdichtet = cbVerdichtet.Checked
            ' Items with empty text are skipped but still count for i, so the header copy below
            ' depends on the index and not on how many items were printed.
            If Not strListe = "" Then
                If i > 0 Then
                    If KopfKopieStart = 0 Then KopfKopieStart = 1
                    If KopfKopieEnd = 0 Then KopfKopieEnd = StartZeile - 1
                    ' For every item after the first, the header rows (default 1 to StartZeile -
                    ' 1) are pasted at Zeile. Zeile then advances by End - Start, one less than
                    ' the rows pasted: rows 1 to 8 paste 8 rows and add 7.
                    objExcel.Rows.Item(KopfKopieStart & ":" & KopfKopieEnd).Select()
                    objExcel.Selection.Copy()
                    objExcel.Range("A" & Zeile).Select()
                    objExcel.ActiveSheet.Paste()
                    Zeile = Zeile + (KopfKopieEnd - KopfKopieStart)
                End If

                ' strJoin, strWhere, LosStr, EinzSort and the option flags are all set above
                ' before this call for the current item.
                Workbook_Aktualisieren(BelegNummer)

                Zeile = Zeile + 2
            End If

        Next
        objExcel.Application.ScreenUpdating = True

        ' A PDF is stored only for RECHNUNG, and only when lSpeicherePDFInDatenbank is 1.
        If lSpeicherePDFInDatenbank = 1 Then
            If param.BELEGART = "RECHNUNG" Then SaveDocumentPDFRechnung(BelegNummer, ArtBeleg)
        End If

        ' These saves run after ScreenUpdating is restored and close the workbook afterwards, so
        ' they must stay last.
        If param.BELEGART = "BEREITSTELLUNG_HINTERGRUND" Then SaveDocumentXLSXBereitstellung(BelegNummer, ArtBeleg)
        If param.BELEGART = "POLTER" Then SaveDocumentXLSXPolter(BelegNummer, ArtBeleg)

    End Sub

    Private Sub SaveDocumentPDFRechnung(strBelegnummer As String, strBelegart As String)
        Dim Dateiname As String
        Dim Dateipfad As String

        ' The file goes to the temp folder, with slashes removed from the number; "R/17" gives
        ' "LFS_R17.PDF".
        Dateipfad = System.IO.Path.GetTempPath()
        Dateiname = "LFS_" & strBelegnummer.Replace("/", "") & ".PDF"
        Try
            objExcel.ActiveSheet.ExportAsFixedFormat(Type:=Microsoft.Office.Interop.Excel.XlFixedFormatType.xlTypePDF, Filename:=Dateipfad & Dateiname, Quality:=Microsoft.Office.Interop.Excel.XlFixedFormatQuality.xlQualityStandard, IncludeDocProperties:=True, IgnorePrintAreas:=False, OpenAfterPublish:=False)
        Catch objException As Exception
            MsgBox(LoadString(204) & " " & LoadString(814) & " " & LoadString(9) & ": " & objException.Message)
            Exit Sub
        End Try

        Select Case strBelegart
            Case "RECHNUNG"
                SavePDFtoDB(Dateipfad, Dateiname)
        End Select
    End Sub

    Private Sub SaveDocumentXLSXBereitstellung(strBelegnummer As String, strBelegart As String)
        Dim Dateiname As String
        Dim Dateipfad As String

        Dateipfad = System.IO.Path.GetTempPath()
        Dateiname = "LFS_" & strBelegnummer.Replace("/", "") & ".xlsx"
        Try
            ' Alerts are turned off so that an existing file of the same name is overwritten
            ' without a prompt. They are turned back on in both the success and the failure path.
            objExcel.Application.DisplayAlerts = False
            ' Save the active workbook under a new name 
            objExcel.ActiveWorkbook.SaveAs(Dateipfad & Dateiname, Microsoft.Office.Interop.Excel.XlFileFormat.xlOpenXMLWorkbook)
            ' The workbook is closed without saving again, because SaveAs has already written the
            ' file.
            Workbook.Close(False)
            objExcel.Application.DisplayAlerts = True

        Catch objException As Exception
            MsgBox(LoadString(204) & " " & LoadString(814) & " " & LoadString(9) & ": " & objException.Message)
            objExcel.Application.DisplayAlerts = True
            Exit Sub
        End Try

        Select Case strBelegart
            Case "BEREITSTELLUNG_HINTERGRUND"
                SaveXLSXtoDBBereitstellung(Dateipfad, Dateiname)
        End Select
    End Sub

    ''' <summary>
    ''' Uses the same steps as the Bereitstellung save, but hands the file to SaveXLSXtoDBPolter and
    ''' only does so for POLTER.
    ''' </summary>
    Private Sub SaveDocumentXLSXPolter(strBelegnummer As String, strBelegart As String)
        Dim Dateiname As String
        Dim Dateipfad As String

        Dateipfad = System.IO.Path.GetTempPath()
        Dateiname = "LFS_" & strBelegnummer.Replace("/", "") & ".xlsx"
        Try
            objExcel.Application.DisplayAlerts = False
            ' Save the active workbook under a new name 
            objExcel.ActiveWorkbook.SaveAs(Dateipfad & Dateiname, Microsoft.Office.Interop.Excel.XlFileFormat.xlOpenXMLWorkbook)
            Workbook.Close(False)
            objExcel.Application.DisplayAlerts = True

        Catch objException As Exception
            MsgBox(LoadString(204) & " " & LoadString(814) & " " & LoadString(9) & ": " & objException.Message)
            objExcel.Application.DisplayAlerts = True
            Exit Sub
        End Try

        Select Case strBelegart
            Case "POLTER"
                SaveXLSXtoDBPolter(Dateipfad, Dateiname)
        End Select
    End Sub

End Class
