' Writes the header block of an Excel report through objExcel, using the shared row counter Zeile
' as the write position. The block is a title row, the optional HAB_KOPF fields, the distinct
' LOSNR values with the optional HAB_LOS_KOPF fields, and then one address block per address
' category. Each optional field is gated by an HK_ or LK_ flag and handed to WriteKopfField as an
' SQL column expression plus a label string ID. The lot query reuses strJoin and strWhere, so both
' must be set before WriteKopf runs. LoadString and LoadAdressKategorieName fetch display texts by
' ID through sql.Execute.
Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Class F_Start
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The order of the sections is the order they appear on the sheet, because every step writes
    ''' at Zeile and moves it forward. Zeile must already point at the first free row when this is
    ''' called.
    ''' </summary>
    Private Sub WriteKopf()

        'Kopfzeile
        objExcel.Range("A" & Trim(Str(Zeile))).Select()
        ' Cell addresses are built as column letter plus Trim(Str(Zeile)). Str adds a leading
        ' space for positive numbers, so Zeile = 5 gives " 5", which Trim turns into "5", and the
        ' address becomes "A5".
        objExcel.Selection.Value = LoadString(432)
        ' The text format is set before the value is assigned, so Excel stores strListe as text.
        ' Without it, Excel would convert a value that looks numeric or like a date.
        objExcel.Range("D" & Trim(Str(Zeile))).NumberFormat = "@"
        objExcel.Range("D" & Trim(Str(Zeile))).Value = strListe
        ' The title styling covers columns A to D, so both the label in A and strListe in D are
        ' bold 14-point.
        objExcel.Range("A" & Trim(Str(Zeile)) & ":D" & Trim(Str(Zeile))).Font.Bold = True
        objExcel.Range("A" & Trim(Str(Zeile)) & ":D" & Trim(Str(Zeile))).Font.Size = 14
        ' Advancing by two leaves one empty row between the title and the first field.
        Zeile += 2

        'Listendaten

        If HK_ListenDatum Then WriteKopfField("FORMAT(HAB_KOPF.DATUM_HAB,'dd.MM.yyyy')", 434, False, "", lLeereKopfzeilen)
        If HK_DÜDatum Then WriteKopfField("FORMAT(HAB_KOPF.DATUM_DU,'dd.MM.yyyy')", 433, False, "", lLeereKopfzeilen)
        If HK_lFWJ Then WriteKopfField("T_FWJ.LANG", 331, False, "", lLeereKopfzeilen)
        If HK_Bemerkung_intern Then WriteKopfField("HAB_KOPF.BEMERKUNG_INTERN", 435, False, "", lLeereKopfzeilen)
        If HK_OrgEinheit Then WriteKopfField("ACL.LANG", 6, False, "", lLeereKopfzeilen)
        If HK_Waldbesitzer Then WriteKopfField("ADR_WB.KURZBEZEICHNUNG", 519, False, "", lLeereKopfzeilen)
        If HK_Bemerkung Then WriteKopfField("HAB_KOPF_DEF.BEMERKUNG", 2255, False, "", lLeereKopfzeilen)
        If HK_Zugangasart Then WriteKopfField("T_ZUGANGSART.LANG", 447, False, "", lLeereKopfzeilen)
        If HK_LieferartVerkauf Then WriteKopfField("T_LIEFERART_VK.LANG", 451, False, "", lLeereKopfzeilen)
        If HK_LieferartEinkauf Then WriteKopfField("T_LIEFERART_EK.LANG", 455, False, "", lLeereKopfzeilen)
        If HK_Einschlagsart Then WriteKopfField("T_EINSCHLAGSART.LANG", 459, False, "", lLeereKopfzeilen)
        If HK_Rückeart Then WriteKopfField("T_RUECKEART.LANG", 463, False, "", lLeereKopfzeilen)
        If HK_Abfuhr Then WriteKopfField("T_ABFUHR.LANG", 467, False, "", lLeereKopfzeilen)
        If HK_Lagerort Then WriteKopfField("HAB_KOPF_DEF.LAGERORT", 521, False, "", lLeereKopfzeilen)
        If HK_Projekt Then WriteKopfField("T_PROJEKT.LANG", 471, False, "", lLeereKopfzeilen)
        If HK_Objekt Then WriteKopfField("T_OBJEKT.LANG", 475, False, "", lLeereKopfzeilen)
        If HK_AbfuhrOrtName Then WriteKopfField("HAB_KOPF_DEF.ABFRACHTUNGS_ORT", 2181, False, "", lLeereKopfzeilen)
        If HK_Reltable1 Then WriteKopfField("RT1.LANG", 522, False, "", lLeereKopfzeilen)
        If HK_Reltable2 Then WriteKopfField("RT2.LANG", 523, False, "", lLeereKopfzeilen)
        If HK_Reltable3 Then WriteKopfField("RT3.LANG", 524, False, "", lLeereKopfzeilen)
        If HK_Reltable4 Then WriteKopfField("RT4.LANG", 525, False, "", lLeereKopfzeilen)
        If HK_Reltable5 Then WriteKopfField("RT5.LANG", 526, False, "", lLeereKopfzeilen)
        ' The free date columns are formatted as dd.MM.yyyy inside the SQL expression, so the
        ' value already arrives as text in that pattern.
        If HK_Freidatum1 Then WriteKopfField("FORMAT(HAB_KOPF_DEF.FREIDATUM1,'dd.MM.yyyy')", 527, False, "", lLeereKopfzeilen)
        If HK_Freidatum2 Then WriteKopfField("FORMAT(HAB_KOPF_DEF.FREIDATUM2,'dd.MM.yyyy')", 528, False, "", lLeereKopfzeilen)
        If HK_Freidatum3 Then WriteKopfField("FORMAT(HAB_KOPF_DEF.FREIDATUM3,'dd.MM.yyyy')", 529, False, "", lLeereKopfzeilen)
        If HK_Freidatum4 Then WriteKopfField("FORMAT(HAB_KOPF_DEF.FREIDATUM4,'dd.MM.yyyy')", 530, False, "", lLeereKopfzeilen)
        If HK_Freidatum5 Then WriteKopfField("FORMAT(HAB_KOPF_DEF.FREIDATUM5,'dd.MM.yyyy')", 531, False, "", lLeereKopfzeilen)
        If HK_Freitext1 Then WriteKopfField("HAB_KOPF_DEF.FREITEXT1", 532, False, "", lLeereKopfzeilen)
        If HK_Freitext2 Then WriteKopfField("HAB_KOPF_DEF.FREITEXT2", 533, False, "", lLeereKopfzeilen)
        If HK_Freitext3 Then WriteKopfField("HAB_KOPF_DEF.FREITEXT3", 534, False, "", lLeereKopfzeilen)
        If HK_Freitext4 Then WriteKopfField("HAB_KOPF_DEF.FREITEXT4", 535, False, "", lLeereKopfzeilen)
        If HK_Freitext5 Then WriteKopfField("HAB_KOPF_DEF.FREITEXT5", 536, False, "", lLeereKopfzeilen)
        If HK_Freinum1 Then WriteKopfField("HAB_KOPF_DEF.FREINUM1", 537, False, "", lLeereKopfzeilen)
        If HK_Freinum2 Then WriteKopfField("HAB_KOPF_DEF.FREINUM2", 538, False, "", lLeereKopfzeilen)
        If HK_Freinum3 Then WriteKopfField("HAB_KOPF_DEF.FREINUM3", 539, False, "", lLeereKopfzeilen)
        If HK_Freinum4 Then WriteKopfField("HAB_KOPF_DEF.FREINUM4", 540, False, "", lLeereKopfzeilen)
        If HK_Freinum5 Then WriteKopfField("HAB_KOPF_DEF.FREINUM5", 541, False, "", lLeereKopfzeilen)

        'Losdaten
        Zeile += 1
        ' This styles the row at the current Zeile, which is where FindKopf is called next. The
        ' row after the HAB_KOPF fields is skipped first as a spacer.
        objExcel.Range("A" & Trim(Str(Zeile)) & ":D" & Trim(Str(Zeile))).Font.Bold = True
        objExcel.Range("A" & Trim(Str(Zeile)) & ":D" & Trim(Str(Zeile))).Font.Size = 12

        Dim Where As String
        ' DISTINCT together with ORDER BY yields each LOSNR once, in ascending order. The HAB_KOPF
        ' and POLTER joins plus strJoin make the same tables available to strWhere as elsewhere in
        ' the report. POLTER is a LEFT JOIN, so HAB rows without a POLTER still count.
        Where = "select DISTINCT HAB_LOS_KOPF.LOSNR from HAB inner join HAB_LOS_KOPF on HAB.ID_LOS_KOPF = HAB_LOS_KOPF.ID INNER JOIN HAB_KOPF on HAB.ID_HAB_KOPF = HAB_KOPF.ID LEFT JOIN POLTER ON POLTER.ID = HAB.ID_POLTER " & strJoin & " WHERE " & strWhere & " ORDER BY HAB_LOS_KOPF.LOSNR"

        ' Label 566 is used for the LOSNR list. The query string replaces the plain column
        ' expression that WriteKopfField receives.
        FindKopf("LOSNR", Where, 566, False, "", lLeereKopfzeilen)
        ' This leaves one row of space before the HAB_LOS_KOPF fields.
        Zeile += 1

        ' The HAB_LOS_KOPF fields reuse the label IDs of their HAB_KOPF counterparts: 447 is used
        ' for both T_ZUGANGSART and T_ZUGANGSART_LOS, and 527 to 541 for the free fields. Only the
        ' table aliases and the LK_ flags differ.
        If LK_LosDatum Then WriteKopfField("FORMAT(HAB_LOS_KOPF.DATUM_LOS,'dd.MM.yyyy')", 1373, False, "", lLeereKopfzeilen)
        If LK_Bemerkung Then WriteKopfField("HAB_LOS_KOPF.BEMERKUNG", 2255, False, "", lLeereKopfzeilen)
        If LK_Zugangasart Then WriteKopfField("T_ZUGANGSART_LOS.LANG", 447, False, "", lLeereKopfzeilen)
        If LK_LieferartVerkauf Then WriteKopfField("T_LIEFERART_VK_LOS.LANG", 451, False, "", lLeereKopfzeilen)
        If LK_LieferartEinkauf Then WriteKopfField("T_LIEFERART_EK_LOS.LANG", 455, False, "", lLeereKopfzeilen)
        If LK_Einschlagsart Then WriteKopfField("T_EINSCHLAGSART_LOS.LANG", 459, False, "", lLeereKopfzeilen)
        If LK_Rückeart Then WriteKopfField("T_RUECKEART_LOS.LANG", 463, False, "", lLeereKopfzeilen)
        If LK_Abfuhr Then WriteKopfField("T_ABFUHR_LOS.LANG", 467, False, "", lLeereKopfzeilen)
        If LK_Lagerort Then WriteKopfField("HAB_LOS_KOPF.LAGERORT", 521, False, "", lLeereKopfzeilen)
        If LK_Projekt Then WriteKopfField("T_PROJEKT_LOS.LANG", 471, False, "", lLeereKopfzeilen)
        If LK_Objekt Then WriteKopfField("T_OBJEKT_LOS.LANG", 475, False, "", lLeereKopfzeilen)
        If LK_AbfuhrOrtName Then WriteKopfField("HAB_LOS_KOPF.ABFRACHTUNGS_ORT", 2181, False, "", lLeereKopfzeilen)
        If LK_Reltable1 Then WriteKopfField("RT1_LOS.LANG", 522, False, "", lLeereKopfzeilen)
        If LK_Reltable2 Then WriteKopfField("RT2_LOS.LANG", 523, False, "", lLeereKopfzeilen)
        If LK_Reltable3 Then WriteKopfField("RT3_LOS.LANG", 524, False, "", lLeereKopfzeilen)
        If LK_Reltable4 Then WriteKopfField("RT4_LOS.LANG", 525, False, "", lLeereKopfzeilen)
        If LK_Reltable5 Then WriteKopfField("RT5_LOS.LANG", 526, False, "", lLeereKopfzeilen)
        If LK_Freidatum1 Then WriteKopfField("FORMAT(HAB_LOS_KOPF.FREIDATUM1,'dd.MM.yyyy')", 527, False, "", lLeereKopfzeilen)
        If LK_Freidatum2 Then WriteKopfField("FORMAT(HAB_LOS_KOPF.FREIDATUM2,'dd.MM.yyyy')", 528, False, "", lLeereKopfzeilen)
        If LK_Freidatum3 Then WriteKopfField("FORMAT(HAB_LOS_KOPF.FREIDATUM3,'dd.MM.yyyy')", 529, False, "", lLeereKopfzeilen)
        If LK_Freidatum4 Then WriteKopfField("FORMAT(HAB_LOS_KOPF.FREIDATUM4,'dd.MM.yyyy')", 530, False, "", lLeereKopfzeilen)
        If LK_Freidatum5 Then WriteKopfField("FORMAT(HAB_LOS_KOPF.FREIDATUM5,'dd.MM.yyyy')", 531, False, "", lLeereKopfzeilen)
        If LK_Freitext1 Then WriteKopfField("HAB_LOS_KOPF.FREITEXT1", 532, False, "", lLeereKopfzeilen)
        If LK_Freitext2 Then WriteKopfField("HAB_LOS_KOPF.FREITEXT2", 533, False, "", lLeereKopfzeilen)
        If LK_Freitext3 Then WriteKopfField("HAB_LOS_KOPF.FREITEXT3", 534, False, "", lLeereKopfzeilen)
        If LK_Freitext4 Then WriteKopfField("HAB_LOS_KOPF.FREITEXT4", 535, False, "", lLeereKopfzeilen)
        If LK_Freitext5 Then WriteKopfField("HAB_LOS_KOPF.FREITEXT5", 536, False, "", lLeereKopfzeilen)
        If LK_Freinum1 Then WriteKopfField("HAB_LOS_KOPF.FREINUM1", 537, False, "", lLeereKopfzeilen)
        If LK_Freinum2 Then WriteKopfField("HAB_LOS_KOPF.FREINUM2", 538, False, "", lLeereKopfzeilen)
        If LK_Freinum3 Then WriteKopfField("HAB_LOS_KOPF.FREINUM3", 539, False, "", lLeereKopfzeilen)
        If LK_Freinum4 Then WriteKopfField("HAB_LOS_KOPF.FREINUM4", 540, False, "", lLeereKopfzeilen)
        If LK_Freinum5 Then WriteKopfField("HAB_LOS_KOPF.FREINUM5", 541, False, "", lLeereKopfzeilen)

        'Waldbesitzer
        Dim I As Integer
        Dim lOldZeile As Integer
        ' Slots 1 to 20 of lAdresse are checked. Only slots with a value above 0 are written, and
        ' that value is passed on to WriteWaldbesitzer.
        For I = 1 To 20
            If lAdresse(I) > 0 Then
                ' The row where this category starts is remembered, so the label can go there even
                ' after the address has moved Zeile down.
                lOldZeile = Zeile
                ' lAdressformat chooses which address columns are passed, and in what order.
                ' Column lists that contain ",," are passed through unchanged.
                Select Case lAdressformat
                    Case "1"
                        WriteWaldbesitzer(I, "NUMMER,, NAME, VORNAME,, PLZ, ORT,, STRASSE", "D", lAdresse(I))
                    Case "0"
                        WriteWaldbesitzer(I, "NAME, VORNAME,, STRASSE,, PLZ, ORT", "D", lAdresse(I))
                    Case "2"
                        WriteWaldbesitzer(I, "NUMMER,, NAME, VORNAME,, STRASSE,, PLZ, ORT", "D", lAdresse(I))
                    Case "3"
                        WriteWaldbesitzer(I, "KURZBEZEICHNUNG", "D", lAdresse(I))
                    Case "4"
                        WriteWaldbesitzer(I, "KURZBEZEICHNUNG, VORNAME, NAME, STRASSE, PLZ, ORT", "D", lAdresse(I))
                    Case "5"
                        WriteWaldbesitzer(I, "KURZBEZEICHNUNG, STRASSE, PLZ, ORT", "D", lAdresse(I))
                    Case "6"
                        WriteWaldbesitzer(I, "FIRMA, STRASSE, PLZ, ORT", "D", lAdresse(I))
                    Case "7"
                        WriteWaldbesitzer(I, "VORNAME, NAME, STRASSE, PLZ, ORT", "D", lAdresse(I))
                    Case "8"
                        WriteWaldbesitzer(I, "VORNAME, NAME, PLZ, ORT", "D", lAdresse(I))
                    ' An unknown format falls back to the same column list as "0".
                    Case Else
                        WriteWaldbesitzer(I, "NAME, VORNAME,, STRASSE,, PLZ, ORT", "D", lAdresse(I))
                End Select
                'Adresskategorien
                If lOldZeile <> Zeile Or lLeereKopfzeilen Then
                    ' The label is written if the address produced rows or lLeereKopfzeilen is
                    ' set. If no rows were written but empty lines are wanted, Zeile advances by
                    ' one so the category label still gets its own row instead of being
                    ' overwritten by the next category.
                    If lOldZeile = Zeile And lLeereKopfzeilen Then Zeile += 1
                    ' The category name goes into column A of the first row of its block. Top
                    ' alignment keeps it next to the first address line when the block spans
                    ' several rows.
                    objExcel.Range("A" & Trim(Str(lOldZeile))).Value = LoadAdressKategorieName(I)
                    objExcel.Range("A" & Trim(Str(lOldZeile))).VerticalAlignment = Excel.Constants.xlTop
                    objExcel.Range("A" & Trim(Str(lOldZeile))).HorizontalAlignment = Excel.Constants.xlLeft
                    objExcel.Range("A" & Trim(Str(lOldZeile))).Font.Bold = True
                    lOldZeile = Zeile
                End If
            End If
        Next I
        ' This leaves one row of space after the last address block.
        Zeile += 1

    End Sub

    ''' <summary>
    ''' The function has no As clause, so it returns Object. Callers receive either the looked-up
    ''' text or "".
    ''' </summary>
    Public Function LoadString(ByVal Id As Long)
        Dim Where As String
        ' isnull picks the first non-null text in this order: string_cust_LV_, then string_cust_,
        ' then string_fix_, each suffixed with strLANGUAGE. For Id 432 the WHERE part reads "ID =
        ' 432", because Trim removes the leading space that Str adds.
        Where = "Select isnull(string_cust_LV_" & strLANGUAGE & ",isnull(string_cust_" & strLANGUAGE & ", string_fix_" & strLANGUAGE & ")) from strings where ID = " & Trim(Str(Id))
        Dim ds As DataSet
        ds = sql.Execute(Where)
        ' The result is preset to "", so a Nothing result, a result with no tables or an ID with
        ' no row all yield an empty string.
        LoadString = ""
        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                Dim dRow As DataRow
                ' If the query returns several rows, the last row read wins.
                For Each dRow In ds.Tables(0).Rows
                    LoadString = dRow(0).ToString()
                Next
            End If
        End If
    End Function
    Public Function LoadAdressKategorieName(ByVal Id As Long)
        Dim Where As String
        ' isnull turns a NULL LANG into '', so an existing row with no name writes an empty cell.
        Where = "Select isnull(LANG,'') as LANG from T_KAT_ADRESS where ID = " & Trim(Str(Id))
        Dim ds As DataSet
        ds = sql.Execute(Where)
        LoadAdressKategorieName = ""
        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                Dim dRow As DataRow
                For Each dRow In ds.Tables(0).Rows
                    ' As in LoadString, the last row read wins, and "" remains when no row
                    ' matches.
                    LoadAdressKategorieName = If(dRow(0).ToString(), "")
                Next
            End If
        End If
    End Function

End Class
