' WriteKopf builds the header block of an Excel report through objExcel, using the shared row
' counter Zeile as its write cursor. It writes a title row, then one row for each enabled HK_ flag
' through WriteKopfField, a blank row, the distinct lot numbers through FindKopf, and one row for
' each enabled LK_ flag. It then writes labelled address blocks through WriteWaldbesitzer.
' LoadString and LoadAdressKategorieName look up display texts by ID through sql.Execute. Zeile,
' strListe, strJoin, strWhere, lLeereKopfzeilen, lAdresse and lAdressformat are class state and
' must be set before WriteKopf runs.
Imports Microsoft.Office.Interop
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.Win32
Imports System.Net.Mail
Partial Public Class F_Start
    Inherits System.Windows.Forms.Form





    Private Sub WriteKopf()
        ' Str puts a leading space before positive numbers, and Trim removes it, so when Zeile is
        ' 5 the address is "A5" and not "A 5". The same pattern builds every cell address in this
        ' file.
        objExcel.Range("A" & Trim(Str(Zeile))).Select()
        objExcel.Selection.Value = LoadString(432)
        ' The "@" format turns column D into a text cell before the value is assigned, so Excel
        ' keeps strListe exactly as given instead of reading it as a number or date.
        objExcel.Range("D" & Trim(Str(Zeile))).NumberFormat = "@"
        objExcel.Range("D" & Trim(Str(Zeile))).Value = strListe
        objExcel.Range("A" & Trim(Str(Zeile)) & ":" & "D" & Trim(Str(Zeile))).Font.Bold = True
        objExcel.Range("A" & Trim(Str(Zeile)) & ":" & "D" & Trim(Str(Zeile))).Font.Size = 14
        ' Moves down two rows and leaves one blank row after the title, so a title on row 1 puts
        ' the first field on row 3.
        Zeile = Zeile + 2

        ' Each enabled flag adds one header field, given as an SQL column expression and a caption
        ' string ID. FORMAT(...,'dd.MM.yyyy') turns dates into text such as 05.03.2021 before they
        ' reach the sheet. All calls pass the same last three arguments, so lLeereKopfzeilen
        ' applies to every field alike.
        If HK_ListenDatum = True Then WriteKopfField("FORMAT(HAB_KOPF.DATUM_HAB,'dd.MM.yyyy')", 434, False, "", lLeereKopfzeilen)
        If HK_DÜDatum = True Then WriteKopfField("FORMAT(HAB_KOPF.DATUM_DU,'dd.MM.yyyy')", 433, False, "", lLeereKopfzeilen)
        If HK_lFWJ = True Then WriteKopfField("T_FWJ.LANG", 331, False, "", lLeereKopfzeilen)
        If HK_Bemerkung_intern = True Then WriteKopfField("HAB_KOPF.BEMERKUNG_INTERN", 435, False, "", lLeereKopfzeilen)
        If HK_OrgEinheit = True Then WriteKopfField("ACL.LANG", 6, False, "", lLeereKopfzeilen)
        If HK_Waldbesitzer = True Then WriteKopfField("ADR_WB.KURZBEZEICHNUNG", 519, False, "", lLeereKopfzeilen)
        If HK_Bemerkung = True Then WriteKopfField("HAB_KOPF_DEF.BEMERKUNG", 2255, False, "", lLeereKopfzeilen)
        If HK_Zugangasart = True Then WriteKopfField("T_ZUGANGSART.LANG", 447, False, "", lLeereKopfzeilen)
        If HK_LieferartVerkauf = True Then WriteKopfField("T_LIEFERART_VK.LANG", 451, False, "", lLeereKopfzeilen)
        If HK_LieferartEinkauf = True Then WriteKopfField("T_LIEFERART_EK.LANG", 455, False, "", lLeereKopfzeilen)
        If HK_Einschlagsart = True Then WriteKopfField("T_EINSCHLAGSART.LANG", 459, False, "", lLeereKopfzeilen)
        If HK_Rückeart = True Then WriteKopfField("T_RUECKEART.LANG", 463, False, "", lLeereKopfzeilen)
        If HK_Abfuhr = True Then WriteKopfField("T_ABFUHR.LANG", 467, False, "", lLeereKopfzeilen)
        If HK_Lagerort = True Then WriteKopfField("HAB_KOPF_DEF.LAGERORT", 521, False, "", lLeereKopfzeilen)
        If HK_Projekt = True Then WriteKopfField("T_PROJEKT.LANG", 471, False, "", lLeereKopfzeilen)
        If HK_Objekt = True Then WriteKopfField("T_OBJEKT.LANG", 475, False, "", lLeereKopfzeilen)
        If HK_AbfuhrOrtName = True Then WriteKopfField("HAB_KOPF_DEF.ABFRACHTUNGS_ORT", 2181, False, "", lLeereKopfzeilen)
        If HK_Reltable1 = True Then WriteKopfField("RT1.LANG", 522, False, "", lLeereKopfzeilen)
        If HK_Reltable2 = True Then WriteKopfField("RT2.LANG", 523, False, "", lLeereKopfzeilen)
        If HK_Reltable3 = True Then WriteKopfField("RT3.LANG", 524, False, "", lLeereKopfzeilen)
        If HK_Reltable4 = True Then WriteKopfField("RT4.LANG", 525, False, "", lLeereKopfzeilen)
        If HK_Reltable5 = True Then WriteKopfField("RT5.LANG", 526, False, "", lLeereKopfzeilen)

        If HK_Freidatum1 = True Then WriteKopfField("FORMAT(HAB_KOPF_DEF.FREIDATUM1,'dd.MM.yyyy')", 527, False, "", lLeereKopfzeilen)
        If HK_Freidatum2 = True Then WriteKopfField("FORMAT(HAB_KOPF_DEF.FREIDATUM2,'dd.MM.yyyy')", 528, False, "", lLeereKopfzeilen)
        If HK_Freidatum3 = True Then WriteKopfField("FORMAT(HAB_KOPF_DEF.FREIDATUM3,'dd.MM.yyyy')", 529, False, "", lLeereKopfzeilen)
        If HK_Freidatum4 = True Then WriteKopfField("FORMAT(HAB_KOPF_DEF.FREIDATUM4,'dd.MM.yyyy')", 530, False, "", lLeereKopfzeilen)
        If HK_Freidatum5 = True Then WriteKopfField("FORMAT(HAB_KOPF_DEF.FREIDATUM5,'dd.MM.yyyy')", 531, False, "", lLeereKopfzeilen)

        If HK_Freitext1 = True Then WriteKopfField("HAB_KOPF_DEF.FREITEXT1", 532, False, "", lLeereKopfzeilen)
        If HK_Freitext2 = True Then WriteKopfField("HAB_KOPF_DEF.FREITEXT2", 533, False, "", lLeereKopfzeilen)
        If HK_Freitext3 = True Then WriteKopfField("HAB_KOPF_DEF.FREITEXT3", 534, False, "", lLeereKopfzeilen)
        If HK_Freitext4 = True Then WriteKopfField("HAB_KOPF_DEF.FREITEXT4", 535, False, "", lLeereKopfzeilen)
        If HK_Freitext5 = True Then WriteKopfField("HAB_KOPF_DEF.FREITEXT5", 536, False, "", lLeereKopfzeilen)

        If HK_Freinum1 = True Then WriteKopfField("HAB_KOPF_DEF.FREINUM1", 537, False, "", lLeereKopfzeilen)
        If HK_Freinum2 = True Then WriteKopfField("HAB_KOPF_DEF.FREINUM2", 538, False, "", lLeereKopfzeilen)
        If HK_Freinum3 = True Then WriteKopfField("HAB_KOPF_DEF.FREINUM3", 539, False, "", lLeereKopfzeilen)
        If HK_Freinum4 = True Then WriteKopfField("HAB_KOPF_DEF.FREINUM4", 540, False, "", lLeereKopfzeilen)
        If HK_Freinum5 = True Then WriteKopfField("HAB_KOPF_DEF.FREINUM5", 541, False, "", lLeereKopfzeilen)

        ' Leaves a blank row between the list header fields and the lot section.
        Zeile = Zeile + 1

        ' Sets row Zeile to bold 12 pt before FindKopf runs, so anything written to that row keeps
        ' this formatting.
        objExcel.Range("A" & Trim(Str(Zeile)) & ":" & "D" & Trim(Str(Zeile))).Font.Bold = True
        objExcel.Range("A" & Trim(Str(Zeile)) & ":" & "D" & Trim(Str(Zeile))).Font.Size = 12

        ' Selects each lot number once, sorted, for the rows that match the report filter. strJoin
        ' goes after the fixed joins and strWhere after WHERE. strWhere must therefore hold a
        ' condition, or the statement ends in a bare WHERE. The LEFT JOIN keeps HAB rows that have
        ' no POLTER row.
        Dim strSQL As String = "select DISTINCT HAB_LOS_KOPF.LOSNR from HAB inner join HAB_LOS_KOPF on HAB.ID_LOS_KOPF = HAB_LOS_KOPF.ID INNER JOIN HAB_KOPF on HAB.ID_HAB_KOPF = HAB_KOPF.ID LEFT JOIN POLTER ON POLTER.ID = HAB.ID_POLTER " & strJoin & " WHERE " & strWhere & " ORDER BY HAB_LOS_KOPF.LOSNR"

        FindKopf("LOSNR", strSQL, 566, False, "", lLeereKopfzeilen)
        ' Leaves a blank row after the lot numbers.
        Zeile = Zeile + 1

        ' The lot fields reuse the caption IDs of the matching HK_ fields, for example 447 and
        ' 521, so both sections show the same labels.
        If LK_LosDatum = True Then WriteKopfField("FORMAT(HAB_LOS_KOPF.DATUM_LOS,'dd.MM.yyyy')", 1373, False, "", lLeereKopfzeilen)
        If LK_Bemerkung = True Then WriteKopfField("HAB_LOS_KOPF.BEMERKUNG", 2255, False, "", lLeereKopfzeilen)
        If LK_Zugangasart = True Then WriteKopfField("T_ZUGANGSART_LOS.LANG", 447, False, "", lLeereKopfzeilen)
        If LK_LieferartVerkauf = True Then WriteKopfField("T_LIEFERART_VK_LOS.LANG", 451, False, "", lLeereKopfzeilen)
        If LK_LieferartEinkauf = True Then WriteKopfField("T_LIEFERART_EK_LOS.LANG", 455, False, "", lLeereKopfzeilen)
        If LK_Einschlagsart = True Then WriteKopfField("T_EINSCHLAGSART_LOS.LANG", 459, False, "", lLeereKopfzeilen)
        If LK_Rückeart = True Then WriteKopfField("T_RUECKEART_LOS.LANG", 463, False, "", lLeereKopfzeilen)
        If LK_Abfuhr = True Then WriteKopfField("T_ABFUHR_LOS.LANG", 467, False, "", lLeereKopfzeilen)
        If LK_Lagerort = True Then WriteKopfField("HAB_LOS_KOPF.LAGERORT", 521, False, "", lLeereKopfzeilen)
        If LK_Projekt = True Then WriteKopfField("T_PROJEKT_LOS.LANG", 471, False, "", lLeereKopfzeilen)
        If LK_Objekt = True Then WriteKopfField("T_OBJEKT_LOS.LANG", 475, False, "", lLeereKopfzeilen)
        If LK_AbfuhrOrtName = True Then WriteKopfField("HAB_LOS_KOPF.ABFRACHTUNGS_ORT", 2181, False, "", lLeereKopfzeilen)
        If LK_Reltable1 = True Then WriteKopfField("RT1_LOS.LANG", 522, False, "", lLeereKopfzeilen)
        If LK_Reltable2 = True Then WriteKopfField("RT2_LOS.LANG", 523, False, "", lLeereKopfzeilen)
        If LK_Reltable3 = True Then WriteKopfField("RT3_LOS.LANG", 524, False, "", lLeereKopfzeilen)
        If LK_Reltable4 = True Then WriteKopfField("RT4_LOS.LANG", 525, False, "", lLeereKopfzeilen)
        If LK_Reltable5 = True Then WriteKopfField("RT5_LOS.LANG", 526, False, "", lLeereKopfzeilen)

        If LK_Freidatum1 = True Then WriteKopfField("FORMAT(HAB_LOS_KOPF.FREIDATUM1,'dd.MM.yyyy')", 527, False, "", lLeereKopfzeilen)
        If LK_Freidatum2 = True Then WriteKopfField("FORMAT(HAB_LOS_KOPF.FREIDATUM2,'dd.MM.yyyy')", 528, False, "", lLeereKopfzeilen)
        If LK_Freidatum3 = True Then WriteKopfField("FORMAT(HAB_LOS_KOPF.FREIDATUM3,'dd.MM.yyyy')", 529, False, "", lLeereKopfzeilen)
        If LK_Freidatum4 = True Then WriteKopfField("FORMAT(HAB_LOS_KOPF.FREIDATUM4,'dd.MM.yyyy')", 530, False, "", lLeereKopfzeilen)
        If LK_Freidatum5 = True Then WriteKopfField("FORMAT(HAB_LOS_KOPF.FREIDATUM5,'dd.MM.yyyy')", 531, False, "", lLeereKopfzeilen)

        If LK_Freitext1 = True Then WriteKopfField("HAB_LOS_KOPF.FREITEXT1", 532, False, "", lLeereKopfzeilen)
        If LK_Freitext2 = True Then WriteKopfField("HAB_LOS_KOPF.FREITEXT2", 533, False, "", lLeereKopfzeilen)
        If LK_Freitext3 = True Then WriteKopfField("HAB_LOS_KOPF.FREITEXT3", 534, False, "", lLeereKopfzeilen)
        If LK_Freitext4 = True Then WriteKopfField("HAB_LOS_KOPF.FREITEXT4", 535, False, "", lLeereKopfzeilen)
        If LK_Freitext5 = True Then WriteKopfField("HAB_LOS_KOPF.FREITEXT5", 536, False, "", lLeereKopfzeilen)

        If LK_Freinum1 = True Then WriteKopfField("HAB_LOS_KOPF.FREINUM1", 537, False, "", lLeereKopfzeilen)
        If LK_Freinum2 = True Then WriteKopfField("HAB_LOS_KOPF.FREINUM2", 538, False, "", lLeereKopfzeilen)
        If LK_Freinum3 = True Then WriteKopfField("HAB_LOS_KOPF.FREINUM3", 539, False, "", lLeereKopfzeilen)
        If LK_Freinum4 = True Then WriteKopfField("HAB_LOS_KOPF.FREINUM4", 540, False, "", lLeereKopfzeilen)
        If LK_Freinum5 = True Then WriteKopfField("HAB_LOS_KOPF.FREINUM5", 541, False, "", lLeereKopfzeilen)

        ' Visits address slots 1 to 20 and handles only those whose lAdresse entry is above zero.
        ' The slot index i is also the T_KAT_ADRESS ID used later for the block label.
        For i As Integer = 1 To 20
            If lAdresse(i) > 0 Then
                ' Saves the row where this block starts, so the label can go there and so the code
                ' can tell afterwards whether WriteWaldbesitzer moved Zeile.
                Dim intAddressLine As Integer = CInt(Zeile)
                ' lAdressformat is compared as text from "0" to "8". Each case passes a different
                ' column list to WriteWaldbesitzer, and any other value uses the same list as "0".
                Select Case lAdressformat
                    Case "1"
                        WriteWaldbesitzer(i, "NUMMER,, NAME, VORNAME,, PLZ, ORT,, STRASSE", "D", lAdresse(i))
                    Case "0"
                        WriteWaldbesitzer(i, "NAME, VORNAME,, STRASSE,, PLZ, ORT", "D", lAdresse(i))
                    Case "2"
                        WriteWaldbesitzer(i, "NUMMER,, NAME, VORNAME,, STRASSE,, PLZ, ORT", "D", lAdresse(i))
                    Case "3"
                        WriteWaldbesitzer(i, "KURZBEZEICHNUNG", "D", lAdresse(i))
                    Case "4"
                        WriteWaldbesitzer(i, "KURZBEZEICHNUNG, VORNAME, NAME, STRASSE, PLZ, ORT", "D", lAdresse(i))
                    Case "5"
                        WriteWaldbesitzer(i, "KURZBEZEICHNUNG, STRASSE, PLZ, ORT", "D", lAdresse(i))
                    Case "6"
                        WriteWaldbesitzer(i, "FIRMA, STRASSE, PLZ, ORT", "D", lAdresse(i))
                    Case "7"
                        WriteWaldbesitzer(i, "VORNAME, NAME, STRASSE, PLZ, ORT", "D", lAdresse(i))
                    Case "8"
                        WriteWaldbesitzer(i, "VORNAME, NAME, PLZ, ORT", "D", lAdresse(i))
                    Case Else
                        WriteWaldbesitzer(i, "NAME, VORNAME,, STRASSE,, PLZ, ORT", "D", lAdresse(i))
                End Select
                ' A label is written when the block moved Zeile, or when lLeereKopfzeilen asks for
                ' rows even when they are empty. Example: the block starts at row 10, Zeile is
                ' still 10, and lLeereKopfzeilen is True. Zeile then becomes 11, and row 10 keeps
                ' only the label. With lLeereKopfzeilen False, no label is written and the next
                ' slot reuses row 10.
                If intAddressLine <> Zeile Or lLeereKopfzeilen = True Then
                    If intAddressLine = Zeile And lLeereKopfzeilen = True Then
                        Zeile = Zeile + 1
                    End If
                    ' The label goes in column A of the block's first row, aligned top-left, so it
                    ' sits beside the first line of an address that spans several rows.
                    objExcel.Range("A" & Trim(Str(intAddressLine))).Value = LoadAdressKategorieName(i)
                    objExcel.Range("A" & Trim(Str(intAddressLine))).VerticalAlignment = Excel.Constants.xlTop
                    objExcel.Range("A" & Trim(Str(intAddressLine))).HorizontalAlignment = Excel.Constants.xlLeft
                    objExcel.Range("A" & Trim(Str(intAddressLine))).Font.Bold = True
                End If
            End If

        Next

        ' Leaves a blank row after the header, so the content that follows starts one row lower.
        Zeile = Zeile + 1

    End Sub


    ''' <summary>
    ''' The function has no return type, so it returns Object holding a String. The column suffix
    ''' comes from strLANGUAGE, or "DE" when it is Nothing. The nested isnull tries string_cust_LV_,
    ''' then string_cust_, then string_fix_. With "EN", the first non-null of string_cust_LV_EN,
    ''' string_cust_EN and string_fix_EN is returned.
    ''' </summary>
    Function LoadString(ByVal Id As Long)
        Dim strSQL As String = "Select isnull(string_cust_LV_" & If(strLANGUAGE Is Nothing, "DE", strLANGUAGE) & ",isnull(string_cust_" & If(strLANGUAGE Is Nothing, "DE", strLANGUAGE) & ", string_fix_" & If(strLANGUAGE Is Nothing, "DE", strLANGUAGE) & ")) from strings where ID = " & Trim(Str(Id))
        Dim ds As DataSet = sql.Execute(strSQL)
        ' The result stays "" when there is no DataSet, no table or no matching row.
        LoadString = ""
        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                ' If several rows match, each one overwrites the result, so the last row wins.
                For Each dr As DataRow In ds.Tables(0).Rows
                    LoadString = dr(0).ToString
                Next
            End If
        End If
    End Function

    ''' <summary>
    ''' Works like LoadString. The query maps a NULL LANG to '', and the function returns "" when no
    ''' row exists for the ID.
    ''' </summary>
    Function LoadAdressKategorieName(ByVal Id As Long)
        Dim strSQL As String = "Select isnull(LANG,'') as LANG from T_KAT_ADRESS where ID = " & Trim(Str(Id))
        Dim ds As DataSet = sql.Execute(strSQL)
        LoadAdressKategorieName = ""
        If Not ds Is Nothing Then
            If ds.Tables.Count > 0 Then
                For Each dr As DataRow In ds.Tables(0).Rows
                    LoadAdressKategorieName = dr(0).ToString
                Next
            End If
        End If
    End Function

End Class
