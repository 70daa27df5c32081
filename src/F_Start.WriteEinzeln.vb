' Writes one Excel list of HAB records, one sheet row per record, at the running row counter
' Zeile. It builds a query from the sort choice in EinzSort, the shared strJoin and strWhere, and
' the extra columns in FEinzeln, then walks the result rows in order. Rows are grouped by the
' record type DSART. Each change of type closes the previous group by formatting its rows, then
' writes a caption and a column header through WriteUeberschrift, which returns the first column
' used for the extra fields. Waldort and polter headers are written whenever those values change
' from one row to the next. MANTEL rows trigger follow-up queries for measured detail and totals,
' and HOEHEN rows can print their lengths and heights in a grid.
Partial Public Class F_Start
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Depends on form-level state set before the call: objExcel must point at an open sheet, Zeile
    ''' must hold the next free row, and FEinzeln, strJoin, strWhere, strFormat and the flags
    ''' lPolterKoordinaten, lLosweise, lHöhen and lStammbemerkungNichtDrucken must be set. Zeile is
    ''' advanced past everything written, so later writers on the same sheet continue below this
    ''' list.
    ''' </summary>
    Private Sub WriteEinzeln()
        ' ds1 holds the main list. ds2 holds the measured MANTEL detail for one record, ds3 the
        ' HOEHEN header for one record, and ds4 the front or back heights for that record.
        Dim ds1, ds2, ds3, ds4 As New DataSet
        Dim s, strSql, strSort As String
        Dim i, iCC, iDSArt, iDSArtAlt As Integer
        Dim strPolt, strLos As String
        Dim lWaldort As Long
        Dim strKoord1, strKoord2 As String
        Dim dKubaEp, dStkEsum As Double
        ' Last MANTEL ID whose measured block has been written. It starts at 0, the value the
        ' query gives to records without a MANTEL, so only a real MANTEL ID opens a new block.
        Dim lAlteMantelID As Long

        Dim dKuba, dStk As Double

        Dim lMantel As Long

        ' Stays 0 until the first WriteUeberschrift call returns a column, so extra-column writes
        ' always use the offset of the header currently shown.
        Dim iStartSpalte As Short = 0
        Dim j As Integer
        ' iHoehenSpalte and iHoehenNr drive the height grid further down; both are reset to 1
        ' before the front list and again before the back list.
        Dim iHoehenSpalte, iHoehenNr As Integer

        'Einzelstammliste
        strSort = ""
        ' Grouping below only compares each row with the one before it, so the ORDER BY decides
        ' how often the type, waldort, polter and MANTEL headers repeat. For example, if the sort
        ' mixes two types, a new caption and header are written at every switch. If EinzSort
        ' matches no case, strSort stays empty and the rows come back in whatever order the
        ' database returns them.
        Select Case EinzSort
            Case SortWoEing
                strSort = "ORDER BY  HAB_KOPF.NAME, HAB.ID_T_WALDORT, HAB.ID, POLTER.NUMMER"
            Case SortWoListeLosStm
                strSort = "ORDER BY HAB_KOPF.NAME, HAB.ID_T_WALDORT, HAB_LOS_KOPF.LOSNR, HAB.NUMMER, " _
                          & "HAB.ID, POLTER.NUMMER"
            Case SortListeLosWaldort
                strSort = "ORDER BY HAB_KOPF.NAME, HAB_LOS_KOPF.LOSNR, HAB.ID_T_WALDORT, HAB.NUMMER, HAB.ID, " _
                          & "POLTER.NUMMER "
            Case SortEing
                strSort = "ORDER BY HAB_KOPF.NAME, HAB.ID, POLTER.NUMMER "
            Case SortSortiment
                strSort = "ORDER BY HAB_KOPF.NAME, HAB.ID_T_HABART, HAB_LOS_KOPF.LOSNR, HAB.NUMMER, HAB.ID, " _
                          & "POLTER.NUMMER"
            Case SortStammNummer
                strSort = "ORDER BY HAB_KOPF.NAME, HAB.NUMMER, HAB.ID, POLTER.NUMMER"
            Case SortLosPolterStammnummer
                strSort = "ORDER BY HAB_LOS_KOPF.LOSNR, POLTER.NUMMER, T_ERFASSUNGSART.LDNR, HAB.NUMMER, HAB.ID"
            Case SortPolterLosStammnummer
                strSort = "ORDER BY  POLTER.NUMMER, HAB_LOS_KOPF.LOSNR, T_ERFASSUNGSART.LDNR, HAB.NUMMER, HAB.ID"
                '9.9.2010 Sortierung nach Polternummer, los
        End Select

        'Einzelstammliste
        strSql = "SELECT HAB.ID as ID_LOG, case when T_ERFASSUNGSART.TYP = 'EINZEL' then '1' when T_ERFASSUNGSART.TYP = 'SCHICHT' then '2'  " & vbCr
        strSql = strSql & vbTab & "When T_ERFASSUNGSART.TYP = 'GEWICHT' then '4' when T_ERFASSUNGSART.TYP = 'SUMMEN' then '5'  " & vbCr
        strSql = strSql & vbTab & "when T_ERFASSUNGSART.TYP = 'MANTEL' then '6' when T_ERFASSUNGSART.TYP = 'HOEHEN' then '7'  else '5' end as DSART,  " & vbCr
        ' ISNULL maps a missing polter to '0'. That value matches the starting strPolt, and the
        ' polter checks below skip it, so records without a polter never get a polter header.
        strSql = strSql & vbTab & "HAB_LOS_KOPF.LOSNR As LOS, HAB.BEMERKUNG As EINZELSTAMMBEMERKUNG, ISNULL(POLTER.NUMMER,'0') as POLTNR, " & vbCr
        strSql = strSql & vbTab & "GEO_POSITION.GEO.STX as COORDINATE1, GEO_POSITION.GEO.STY as COORDINATE2, " & vbCr
        ' KLST becomes 3 when IST_FSTUCK is set, otherwise 2 when IST_KSTUCK is set, and 1
        ' otherwise. In the case 1, 5 layout, 2 prefixes the number in column B with "K" and 3
        ' with "F".
        strSql = strSql & vbTab & "HAB.NUMMER As BLNR, Case When ISNULL(T_KLST.IST_FSTUCK,0) = 1 Then 3 When ISNULL(T_KLST.IST_KSTUCK,0) = 1 Then 2 Else 1 End As KLST, " & vbCr
        strSql = strSql & vbTab & "T_HOLZART.KURZ as HA, T_HOLZSORTE.KURZ as HS, T_GKL.KURZ as GKL, T_STKL.KURZ as STKL, HAB.LAENGE, " & vbCr
        strSql = strSql & vbTab & "HAB_HOEHEN_KOPF.LANG_V As STAPELLANGE,  HAB_HOEHEN_KOPF.REDFAKTOR As KORREKTUR, HAB.DM As DURCH, HAB.STK,  " & vbCr
        ' UFAKT_STK is the constant 1, so the case 3 layout always shows a factor of 1 next to the
        ' piece count.
        strSql = strSql & vbTab & "HAB.MENGE, HAB.KUBATUR, HAB.UFAKT_RM, HAB.UFAKT_SRM, 1 UFAKT_STK, HAB.UFAKT_ATTO as UFAKT_ATO, HAB.MENGE_RM as KUBRM, " & vbCr
        ' GEWICHT_LUTRO and IS_SRM are forced to 0 when T_ME has no value, so the Boolean tests in
        ' cases 2 and 4 and the header call never meet a DBNull.
        strSql = strSql & vbTab & "HAB.MENGE_LUTRO As KUBLUTO, hab.UFAKT_LUTRO As UFAKT_LUT, ISNULL(T_ME.LUTRO,0) GEWICHT_LUTRO, T_ME.KURZ As EINHEIT, ISNULL(T_ME.SRM,0) as IS_SRM, " & vbCr
        ' ID_MANTEL becomes 0 for records without a MANTEL. That value is the starting
        ' lAlteMantelID, and the CInt/CLng conversions below rely on it never being null.
        strSql = strSql & vbTab & "HAB.MENGE_ATTO as KUBATRO, HAB.ID_T_WALDORT as ID_WALDORT, ISNULL(HAB.HAB_MANTEL_ID,0) AS ID_MANTEL, '' as KKLASSE, " & vbCr
        ' Rows of type MANTEL get a NULL bark marker here. They are written through the case 6
        ' layout, which has no bark column.
        strSql = strSql & vbTab & " Case When T_ERFASSUNGSART.TYP = 'MANTEL' THEN NULL ELSE T_RINDENKENNZ.KURZ END AS ENTRINDUNG, " & vbCr
        strSql = strSql & vbTab & "T_ERFASSUNGSART.LANG AS LISTENART,  " & vbCr
        ' Turns the flag into the unit printed after RINDE_WERT in column L: 1 gives '%', 0 gives
        ' 'cm', and anything else, including NULL, gives an empty unit.
        strSql = strSql & vbTab & "CASE WHEN HAB.RINDE_PROZENT = 1 THEN '%' WHEN  HAB.RINDE_PROZENT = 0 THEN 'cm' ELSE '' END AS RINDEPROZENT, " & vbCr
        strSql = strSql & vbTab & "HAB.RINDE_WERT " & vbCr

        ' Appends one SELECT column per configured extra field. The alias is the field name itself
        ' in brackets, so the write loop can read the value back by the same string. For example,
        ' T_WALDORT.NAME becomes ", T_WALDORT.NAME As [T_WALDORT.NAME]".
        For i = 0 To UBound(FEinzeln)
            Select Case FEinzeln(i).Feldname
                Case "HAB.HAB"
                    'ok nichts
                Case "HAB.XXX"
                    strSql = strSql & ", Case When DSART = 6 Then NULL Else " & FEinzeln(i).Feldname & " End As [" & FEinzeln(i).Feldname & "]"
                Case ""
                    'nichts
                Case "HAB.DATUM"
                    ' CONVERT style 104 renders the date as dd.mm.yyyy text, so Excel receives a
                    ' fixed string instead of a date value it would reformat.
                    strSql = strSql & ",  " & "convert(nvarchar(10)," & FEinzeln(i).Feldname & ",104)" & " As [" & FEinzeln(i).Feldname & "]"
                Case Else
                    strSql = strSql & ", " & FEinzeln(i).Feldname & " As [" & FEinzeln(i).Feldname & "]"
            End Select
        Next

        strSql = strSql & "FROM HAB " & vbCr
        strSql = strSql & "INNER JOIN HAB_KOPF On HAB_KOPF.ID = HAB.ID_HAB_KOPF " & vbCr
        strSql = strSql & "INNER JOIN T_ERFASSUNGSART On T_ERFASSUNGSART.ID = HAB.ID_T_ERFASSUNGSART " & vbCr
        ' LEFT JOINs keep a record in the list even when a lookup such as the lot, bark marker,
        ' polter or wood species is missing; only the HAB_KOPF and T_ERFASSUNGSART joins are
        ' required.
        strSql = strSql & "LEFT JOIN HAB_LOS_KOPF On HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF " & vbCr
        strSql = strSql & "LEFT JOIN T_KLST On T_KLST.ID = HAB.ID_T_KLST " & vbCr
        strSql = strSql & "LEFT JOIN T_RINDENKENNZ On T_RINDENKENNZ.ID = HAB.ID_T_RINDENKENNZ " & vbCr
        strSql = strSql & "Left Join HAB_HOEHEN_HAB on HAB.ID = HAB_HOEHEN_HAB.ID_HAB " & vbCr
        strSql = strSql & "Left Join HAB_HOEHEN_KOPF On HAB_HOEHEN_KOPF.ID = HAB_HOEHEN_HAB.ID_HAB_HOEHEN_KOPF " & vbCr
        strSql = strSql & "LEFT JOIN POLTER On POLTER.ID = HAB.ID_POLTER " & vbCr
        strSql = strSql & "LEFT JOIN GEO_POSITION On GEO_POSITION.ID = POLTER.ID_GEO_POSITION " & vbCr
        strSql = strSql & "LEFT JOIN T_HOLZART On T_HOLZART.ID = HAB.ID_T_HOLZART " & vbCr
        strSql = strSql & "LEFT JOIN T_HOLZSORTE On T_HOLZSORTE.ID = HAB.ID_T_HOLZSORTE " & vbCr
        strSql = strSql & "LEFT JOIN T_GKL On T_GKL.ID = HAB.ID_T_GKL " & vbCr
        strSql = strSql & "LEFT JOIN T_STKL On T_STKL.ID = HAB.ID_T_STKL " & vbCr
        strSql = strSql & "LEFT JOIN T_ME On T_ME.ID = HAB.ID_T_ME  " & vbCr
        strSql = strSql & "Left Join T_KALAMITAET on T_KALAMITAET.ID = HAB.ID_T_KALAMITAET " & vbCr
        strSql = strSql & "Left Join T_NA on T_NA.ID = HAB.ID_T_NA " & vbCr
        strSql = strSql & "Left Join T_WALDORT on T_WALDORT.ID = HAB.ID_T_WALDORT " & vbCr

        ' HAB_ZUSATZ and the five aliased T_RELTABLE joins make their columns available to
        ' FEinzeln field names such as T_RELTABLE3.KURZ, even though the fixed SELECT does not use
        ' them.
        strSql = strSql & "Left Join HAB_ZUSATZ on HAB_ZUSATZ.ID_HAB = HAB.ID " & vbCr
        strSql = strSql & "Left Join T_RELTABLE as T_RELTABLE1 on T_RELTABLE1.ID = HAB_ZUSATZ.ID_T_RELTABLE1 " & vbCr
        strSql = strSql & "Left Join T_RELTABLE as T_RELTABLE2 on T_RELTABLE2.ID = HAB_ZUSATZ.ID_T_RELTABLE2 " & vbCr
        strSql = strSql & "Left Join T_RELTABLE as T_RELTABLE3 on T_RELTABLE3.ID = HAB_ZUSATZ.ID_T_RELTABLE3 " & vbCr
        strSql = strSql & "Left Join T_RELTABLE as T_RELTABLE4 on T_RELTABLE4.ID = HAB_ZUSATZ.ID_T_RELTABLE4 " & vbCr
        strSql = strSql & "Left Join T_RELTABLE as T_RELTABLE5 on T_RELTABLE5.ID = HAB_ZUSATZ.ID_T_RELTABLE5 " & vbCr

        ' strJoin comes after every built-in join, so its own joins can refer to any table alias
        ' above. strWhere and the chosen ORDER BY close the statement.
        strSql = strSql & strJoin
        strSql = strSql & "WHERE " & strWhere & " " & strSort

        ' Only Tables(0) of the result is used; every later read goes through
        ' ds1.Tables(0).Rows(i).
        ds1 = sql.Execute(strSql)

        ' GruppenStartZeile holds the first row of the current group's block. The per-group number
        ' formats are applied from this row down to Zeile - 1.
        Dim GruppenStartZeile As Double

        ' The row cursor i, the group state and the last written waldort, polter, lot and
        ' coordinates all start empty, so the first data row writes every header that applies to
        ' it.
        GruppenStartZeile = Zeile
        iDSArtAlt = 0
        lWaldort = 0
        strPolt = "0"
        strLos = ""
        strKoord1 = ""
        strKoord2 = ""

        i = 0

        Do While i <= (ds1.Tables(0).Rows.Count - 1)
            ' DSART always comes back as "1" to "7" from the CASE in the query. So it never equals
            ' the starting iDSArtAlt of 0, and the first row always opens a group.
            iDSArt = CInt(ds1.Tables(0).Rows(i).Item("DSART") & "")

            'Wenn sich was ändert
            If iDSArt <> iDSArtAlt Then
                'Den alten Header ergänzen
                Select Case iDSArtAlt
                    ' This closes the previous group by formatting its rows from GruppenStartZeile to
                    ' Zeile - 1. On the first row iDSArtAlt is 0, so no case matches and only the
                    ' new header is written.
                    Case 1, 5 'Einzmmm
                        ' Trim(Str(...)) is needed because Str puts a leading space in front of
                        ' positive numbers. Without it the address would read "G 12" instead of
                        ' "G12".
                        objExcel.Range("G" & Trim(Str(GruppenStartZeile)) & ":G" & Trim(Str(Zeile - 1))).Select()
                        'schonend, vielleicht bn' versteckt
                        objExcel.Selection.NumberFormat = "0.0"
                        objExcel.Range("J" & Trim(Str(GruppenStartZeile)) & ":J" & Trim(Str(Zeile - 1))).Select()
                        objExcel.Selection.NumberFormat = strFormat
                        objExcel.Range("B" & Trim(Str(GruppenStartZeile)) & ":B" & Trim(Str(Zeile - 1))).Select()
                        objExcel.Selection.HorizontalAlignment = Microsoft.Office.Interop.Excel.Constants.xlRight
                    Case 2 'Kalam
                        objExcel.Range("F" & Trim(Str(GruppenStartZeile)) & ":F" & Trim(Str(Zeile - 1))).Select()
                        'm (min-max)
                        objExcel.Selection.NumberFormat = "0.0"

                        objExcel.Range("G" & Trim(Str(GruppenStartZeile)) & ":G" & Trim(Str(Zeile - 1))).Select()
                        '3Rm
                        objExcel.Selection.NumberFormat = "0.000"

                        objExcel.Range("I" & Trim(Str(GruppenStartZeile)) & ":I" & Trim(Str(Zeile - 1))).Select()
                        'srm
                        objExcel.Selection.NumberFormat = "0.000"

                        objExcel.Range("J" & Trim(Str(GruppenStartZeile)) & ":J" & Trim(Str(Zeile - 1))).Select()
                        objExcel.Selection.NumberFormat = strFormat
                    Case 3 '  Kallam urrm
                        objExcel.Range("G" & Trim(Str(GruppenStartZeile)) & ":I" & Trim(Str(Zeile - 1))).Select()
                        objExcel.Selection.NumberFormat = "0.00"

                        objExcel.Range("I" & Trim(Str(GruppenStartZeile)) & ":I" & Trim(Str(Zeile - 1))).Select()
                        objExcel.Selection.NumberFormat = strFormat

                    Case 4 ' gewicht
                        objExcel.Range("G" & Trim(Str(GruppenStartZeile)) & ":I" & Trim(Str(Zeile - 1))).Select()
                        objExcel.Selection.NumberFormat = "0.000"

                        objExcel.Range("I" & Trim(Str(GruppenStartZeile)) & ":I" & Trim(Str(Zeile - 1))).Select()
                        objExcel.Selection.NumberFormat = strFormat

                    Case 6
                        objExcel.Range("J" & Trim(Str(GruppenStartZeile)) & ":J" & Trim(Str(Zeile - 1))).Select()
                        objExcel.Selection.NumberFormat = strFormat

                    Case 7
                        ' F:H gets two decimals, then column H, which holds KUBATUR in the case 7
                        ' layout, gets strFormat.
                        objExcel.Range("F" & Trim(Str(GruppenStartZeile)) & ":H" & Trim(Str(Zeile - 1))).Select()
                        objExcel.Selection.NumberFormat = "0.00"
                        objExcel.Range("H" & Trim(Str(GruppenStartZeile)) & ":H" & Trim(Str(Zeile - 1))).Select()
                        objExcel.Selection.NumberFormat = strFormat
                End Select

                ' The formats for the extra columns are applied only to the single row Zeile.
                ' Their columns are offset by iStartSpalte, the value returned by the last
                ' WriteUeberschrift call.
                For iCC = 0 To UBound(FEinzeln)
                    If FEinzeln(iCC).Form <> "" Then
                        objExcel.ActiveSheet.cells(Zeile, iStartSpalte + iCC).Select()
                        objExcel.Selection.NumberFormat = FEinzeln(iCC).Form
                    End If
                Next

                ' Leaves one empty row before the caption. The caption combines the text from
                ' LoadString(483) with the LISTENART name of the first row of the new group.
                Zeile += 1
                s = "A" & Trim(Str(Zeile))
                objExcel.Range(s).Value = LoadString(483) & ": " & ds1.Tables(0).Rows(i).Item("LISTENART") & ""

                ' Read here so the header choice below can tell whether a MANTEL group starts with
                ' a MANTEL ID that has not been written yet.
                lMantel = CInt(ds1.Tables(0).Rows(i).Item("ID_MANTEL").ToString)

                objExcel.Range(s).Font.Bold = True
                iDSArtAlt = iDSArt

                ' For the first MANTEL group the header of type 8 is written here. That is why
                ' case 6 writes its own caption and type-8 header only when lAlteMantelID is
                ' already non-zero. Every other group gets the header for its own type, with the
                ' LUTRO flag from the row.
                If lMantel <> lAlteMantelID And iDSArt = 6 Then
                    iStartSpalte = WriteUeberschrift(8, False, ds1.Tables(0).Rows(i).Item("einheit"))
                Else
                    iStartSpalte = WriteUeberschrift(iDSArt, ds1.Tables(0).Rows(i).Item("GEWICHT_LUTRO"), ds1.Tables(0).Rows(i).Item("einheit"))
                End If

                ' Marks where the formatting range of the new group begins; the next type change
                ' or the final Select Case formats from here down to Zeile - 1.
                GruppenStartZeile = Zeile - 1

            End If

            'den waldort nach oben schreiben
            If ds1.Tables(0).Rows(i).Item("ID_WALDORT") & "" <> "" _
                AndAlso (ds1.Tables(0).Rows(i).Item("ID_WALDORT") & "" > 0 _
                         And ds1.Tables(0).Rows(i).Item("ID_WALDORT") & "" <> lWaldort) Then
                ' Written only when ID_WALDORT is non-empty, above 0 and different from the last
                ' one written. The string is converted to a number for both comparisons. For
                ' example, IDs 12, 12, 15 in a row give one header before the first row and one
                ' before the third.
                WriteWaldort(ds1.Tables(0).Rows(i).Item("ID_WALDORT") & "")
                ' Stores the ID as a number, so the next row compares against it numerically and
                ' not as text.
                lWaldort = ds1.Tables(0).Rows(i).Item("ID_WALDORT") & ""
            End If

            'Den Polternummern Kopf schreiben
            If lPolterKoordinaten = True AndAlso (ds1.Tables(0).Rows(i).Item("POLTNR") <> "0" _
             And (ds1.Tables(0).Rows(i).Item("POLTNR") <> strPolt _
             Or (strLos <> ds1.Tables(0).Rows(i).Item("LOS") & "" _
             And lLosweise = True) _
             Or (ds1.Tables(0).Rows(i).Item("COORDINATE1") & "" <> "" _
             And ds1.Tables(0).Rows(i).Item("COORDINATE1") & "" <> strKoord1) _
             Or (ds1.Tables(0).Rows(i).Item("COORDINATE2") & "" <> "" _
             And ds1.Tables(0).Rows(i).Item("COORDINATE2") & "" <> strKoord2))) Then

                WritePolter(ds1.Tables(0).Rows(i).Item("POLTNR") & "", ds1.Tables(0).Rows(i).Item("ID_LOG"))
                'schreiben
                strPolt = ds1.Tables(0).Rows(i).Item("POLTNR") & ""
                strLos = ds1.Tables(0).Rows(i).Item("LOS") & ""
                strKoord1 = ds1.Tables(0).Rows(i).Item("COORDINATE1") & ""
                strKoord2 = ds1.Tables(0).Rows(i).Item("COORDINATE2") & ""
            End If


            Select Case iDSArt

                    'Einzelstamm
                Case 1, 5
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("LOS") & ""
                    objExcel.Range("B" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("BLNR") & ""
                    ' KLST arrives as a string and is compared with the integer cases through
                    ' implicit conversion: "2" prefixes column B with K, "3" with F, and "1"
                    ' leaves the number unchanged.
                    Select Case ds1.Tables(0).Rows(i).Item("KLST") & ""
                        Case 2
                            objExcel.Range("B" & Trim(Str(Zeile))).Value = "K" & objExcel.Range("B" & Trim(Str(Zeile))).Value
                        Case 3
                            objExcel.Range("B" & Trim(Str(Zeile))).Value = "F" & objExcel.Range("B" & Trim(Str(Zeile))).Value
                    End Select
                    objExcel.Range("C" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("HA") & ""
                    objExcel.Range("D" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("HS") & ""
                    objExcel.Range("E" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("GKL") & ""
                    objExcel.Range("F" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("STKL") & ""
                    ' The "@" text format keeps the STKL code exactly as written, instead of
                    ' letting Excel read it as a number.
                    objExcel.Range("F" & Trim(Str(Zeile))).NumberFormat = "@"
                    objExcel.Range("G" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("LAENGE")
                    objExcel.Range("G" & Trim(Str(Zeile))).NumberFormat = "0.0"
                    objExcel.Range("H" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("DURCH")
                    objExcel.Range("I" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("STK")
                    objExcel.Range("J" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("KUBATUR")
                    objExcel.Range("K" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("ENTRINDUNG") & ""
                    ' Column L joins the bark value and its unit with a space, for example
                    ' RINDE_WERT 2 with RINDEPROZENT '%' gives "2 %". An empty RINDE_WERT leaves
                    ' the cell blank even when a unit is present.
                    objExcel.Range("L" & Trim(Str(Zeile))).Value = _
                        IIf(ds1.Tables(0).Rows(i).Item("RINDE_WERT") & "" = "", "", _
                        ds1.Tables(0).Rows(i).Item("RINDE_WERT") & " " & ds1.Tables(0).Rows(i).Item("RINDEPROZENT") & "")

                Case 2
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("LOS")
                    objExcel.Range("B" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("STK") & ""
                    objExcel.Range("C" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("HA") & ""
                    objExcel.Range("D" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("HS") & ""
                    objExcel.Range("E" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("GKL") & ""
                    objExcel.Range("F" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("LAENGE")
                    objExcel.Range("F" & Trim(Str(Zeile))).NumberFormat = "0.0"
                    objExcel.Range("G" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("MENGE")
                    objExcel.Range("H" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("EINHEIT") & ""
                    ' IS_SRM comes from ISNULL(T_ME.SRM,0) and is used as a Boolean: a non-zero
                    ' value shows UFAKT_SRM in column I, otherwise UFAKT_RM.
                    If ds1.Tables(0).Rows(i).Item("IS_SRM") Then
                        objExcel.Range("I" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("UFAKT_SRM")
                    Else
                        objExcel.Range("I" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("UFAKT_RM")
                    End If
                    objExcel.Range("J" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("KUBATUR")

                Case 3
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("LOS") & ""
                    objExcel.Range("B" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("BLNR") & ""
                    objExcel.Range("C" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("HA") & ""
                    objExcel.Range("D" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("HS") & ""
                    objExcel.Range("E" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("GKL") & ""
                    objExcel.Range("F" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("STKL") & ""
                    objExcel.Range("F" & Trim(Str(Zeile))).NumberFormat = "@"
                    objExcel.Range("G" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("STK")
                    objExcel.Range("H" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("UFAKT_STK")
                    objExcel.Range("I" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("KUBATUR")

                Case 4
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("LOS") & ""
                    objExcel.Range("B" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("BLNR") & ""
                    objExcel.Range("C" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("HA") & ""
                    objExcel.Range("D" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("HS") & ""
                    objExcel.Range("E" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("GKL") & ""
                    objExcel.Range("F" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("STKL") & ""
                    objExcel.Range("F" & Trim(Str(Zeile))).NumberFormat = "@"

                    ' GEWICHT_LUTRO is 0 when T_ME has no value, so the ATRO volume and factor are
                    ' the default. Only a true LUTRO flag switches G and H to the LUTRO values.
                    If Not ds1.Tables(0).Rows(i).Item("GEWICHT_LUTRO") Then
                        'Atro
                        objExcel.Range("G" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("KUBATRO")
                        objExcel.Range("H" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("UFAKT_ATO")
                    Else
                        objExcel.Range("G" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("KUBLUTO")
                        objExcel.Range("H" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("UFAKT_LUT")
                    End If
                    objExcel.Range("I" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("KUBATUR")

                Case 6
                    ' Compared with lAlteMantelID to decide whether this record starts a new
                    ' MANTEL. A new MANTEL writes its measured block and the extrapolation caption
                    ' before this row's own values.
                    lMantel = CLng(ds1.Tables(0).Rows(i).Item("ID_MANTEL"))
                    If lMantel <> lAlteMantelID Then
                        ' The first MANTEL already got its caption and type-8 header at the group
                        ' change. Only later MANTELs in the same group need their own caption,
                        ' built from LoadString(1040) and LoadString(1801), plus a fresh header.
                        If lAlteMantelID <> 0 Then

                            Zeile = Zeile + 1
                            s = "A" & Trim(Str(Zeile))
                            objExcel.Range(s).Value = LoadString(1040) & " " & LoadString(1801)
                            objExcel.Range(s).Font.Bold = True
                            iStartSpalte = WriteUeberschrift(8, False, ds1.Tables(0).Rows(i).Item("einheit"))
                        End If

                        strSql = "SELECT HAB_LOS_KOPF.LOSNR as LOS, HAB.NUMMER as BLNR, " & vbCr
                        strSql = strSql & " T_HOLZART.KURZ As HA, T_HOLZSORTE.KURZ As HS, T_GKL.KURZ As GKL, T_STKL.KURZ As STKL, HAB_MANTEL.LAENGE, " _
                                  & vbCr
                        strSql = strSql & " " & vbTab & "HAB_MANTEL.DM As DURCH, HAB_MANTEL.STK as STUCK, HAB_MANTEL.KUBATUR, T_RINDENKENNZ.KURZ ENTRINDUNG, " _
                                  & vbCr
                        strSql = strSql & " " & vbTab & "CASE T_RINDENKENNZ.RINDE_PROZENT WHEN 1 THEN '%' WHEN 0 THEN 'cm' ELSE '' END AS RINDEPROZENT, " _
                                  & vbCr
                        strSql = strSql & " " & vbTab & "HAB_MANTEL.RINDE_WERT  " & vbCr
                        strSql = strSql & "FROM HAB "
                        strSql = strSql & "inner join HAB_MANTEL on HAB_MANTEL.MANTEL_ID = HAB.HAB_MANTEL_ID "
                        strSql = strSql & "INNER JOIN HAB_KOPF On HAB_KOPF.ID = HAB.ID_HAB_KOPF "
                        strSql = strSql & "INNER JOIN T_ERFASSUNGSART On T_ERFASSUNGSART.ID = HAB.ID_T_ERFASSUNGSART "
                        strSql = strSql & "LEFT JOIN HAB_LOS_KOPF On HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF "
                        strSql = strSql & "LEFT JOIN T_RINDENKENNZ On T_RINDENKENNZ.ID = HAB_MANTEL.ID_T_RINDENKENNZ "
                        strSql = strSql & "LEFT JOIN POLTER On POLTER.ID = HAB.ID_POLTER "
                        strSql = strSql & "LEFT JOIN GEO_POSITION On GEO_POSITION.ID = POLTER.ID_GEO_POSITION "
                        strSql = strSql & "LEFT JOIN T_HOLZART On T_HOLZART.ID = HAB_MANTEL.ID_T_HOLZART "
                        strSql = strSql & "LEFT JOIN T_HOLZSORTE On T_HOLZSORTE.ID = HAB_MANTEL.ID_T_HOLZSORTE "
                        strSql = strSql & "LEFT JOIN T_GKL On T_GKL.ID = HAB_MANTEL.ID_T_GKL "
                        strSql = strSql & "LEFT JOIN T_STKL On T_STKL.ID = HAB_MANTEL.ID_T_STKL "
                        strSql = strSql & "LEFT JOIN T_ME On T_ME.ID = HAB.ID_T_ME  "
                        ' Limits the detail to this single HAB record and its MANTEL ID. The inner
                        ' join to HAB_MANTEL on MANTEL_ID returns one ds2 row per measured item of
                        ' that MANTEL.
                        strSql = strSql & "WHERE  HAB.HAB_MANTEL_ID = " & ds1.Tables(0).Rows(i).Item("ID_MANTEL") & " And HAB.ID = " & ds1.Tables(0).Rows(i).Item("ID_LOG")
                        ds2 = sql.Execute(strSql)

                        ' Each measured item is written on its own row in the same A to L layout
                        ' as single records. Its volume and pieces are summed into dKuba and dStk
                        ' for the total row. When ds2 is empty, only a zero total row is written.
                        For j = 0 To ds2.Tables(0).Rows.Count - 1
                            objExcel.Range("A" & Trim(Str(Zeile))).Value = ds2.Tables(0).Rows(j).Item("LOS") & ""
                            objExcel.Range("B" & Trim(Str(Zeile))).Value = ds2.Tables(0).Rows(j).Item("BLNR") & ""
                            objExcel.Range("C" & Trim(Str(Zeile))).Value = ds2.Tables(0).Rows(j).Item("HA") & ""
                            objExcel.Range("D" & Trim(Str(Zeile))).Value = ds2.Tables(0).Rows(j).Item("HS") & ""
                            objExcel.Range("E" & Trim(Str(Zeile))).Value = ds2.Tables(0).Rows(j).Item("GKL") & ""
                            objExcel.Range("F" & Trim(Str(Zeile))).Value = ds2.Tables(0).Rows(j).Item("STKL") & ""
                            objExcel.Range("F" & Trim(Str(Zeile))).NumberFormat = "@"
                            objExcel.Range("G" & Trim(Str(Zeile))).Value = ds2.Tables(0).Rows(j).Item("LAENGE")
                            objExcel.Range("G" & Trim(Str(Zeile))).NumberFormat = "0.0"
                            objExcel.Range("H" & Trim(Str(Zeile))).Value = ds2.Tables(0).Rows(j).Item("DURCH")
                            objExcel.Range("I" & Trim(Str(Zeile))).Value = ds2.Tables(0).Rows(j).Item("STUCK")
                            objExcel.Range("J" & Trim(Str(Zeile))).Value = ds2.Tables(0).Rows(j).Item("KUBATUR")
                            objExcel.Range("K" & Trim(Str(Zeile))).Value = ds2.Tables(0).Rows(j).Item("ENTRINDUNG") & ""
                            objExcel.Range("L" & Trim(Str(Zeile))).Value = _
                                IIf(ds2.Tables(0).Rows(j).Item("RINDE_WERT") & "" = "", "", _
                                ds2.Tables(0).Rows(j).Item("RINDE_WERT") & " " & ds2.Tables(0).Rows(j).Item("RINDEPROZENT") & "")
                            dKuba += ds2.Tables(0).Rows(j).Item("KUBATUR")
                            dStk += ds2.Tables(0).Rows(j).Item("STUCK")
                            Zeile = Zeile + 1
                        Next

                        objExcel.Range("A" & Trim(Str(Zeile))).Value = "Gesamt"
                        objExcel.Range("I" & Trim(Str(Zeile))).Value = dStk
                        objExcel.Range("J" & Trim(Str(Zeile))).Value = dKuba
                        objExcel.Range("A" & Trim(Str(Zeile)) & ": J" & Trim(Str(Zeile))).Font.Bold = True
                        WriteStrichOben("A" & Trim(Str(Zeile)) & ":J" & Trim(Str(Zeile)))
                        Zeile = Zeile + 1

                        ' From here on this MANTEL counts as written, so the following rows with
                        ' the same ID skip the whole block and only add their own values.
                        lAlteMantelID = lMantel
                        Zeile = Zeile + 1

                        objExcel.Range("A" & Trim(Str(Zeile))).Value = "Mantelvermessung (Hochrechnung)"
                        objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                        ' The extrapolation section gets the regular type-6 header, and the new
                        ' iStartSpalte also moves the extra columns of the following rows.
                        iStartSpalte = WriteUeberschrift(iDSArt, False, ds1.Tables(0).Rows(i).Item("einheit"))
                        ' Both pairs of sums are cleared so the next MANTEL starts from zero. The
                        ' dKuba and dStk values were already printed, while dKubaEp and dStkEsum
                        ' collect this MANTEL's extrapolation rows from here on.
                        dKuba = 0
                        dStk = 0
                        dStkEsum = 0
                        dKubaEp = 0
                        ' Resetting strPolt to "0" forces the polter check just below to repeat
                        ' the polter header under the extrapolation caption. The general check
                        ' above had already recorded this polter before the measured block.
                        strPolt = "0"
                    End If

                    'Polter
                    If lPolterKoordinaten = True AndAlso (ds1.Tables(0).Rows(i).Item("POLTNR") & "" <> "0" _
                     And (ds1.Tables(0).Rows(i).Item("POLTNR") & "" <> strPolt _
                     Or (strLos <> ds1.Tables(0).Rows(i).Item("LOS") & "" _
                     And lLosweise = True) _
                     Or (ds1.Tables(0).Rows(i).Item("COORDINATE1") & "" <> "" _
                     And ds1.Tables(0).Rows(i).Item("COORDINATE1") & "" <> strKoord1) _
                     Or (ds1.Tables(0).Rows(i).Item("COORDINATE2") & "" <> "" _
                     And ds1.Tables(0).Rows(i).Item("COORDINATE2") & "" <> strKoord2))) Then

                        WritePolter(ds1.Tables(0).Rows(i).Item("POLTNR") & "", ds1.Tables(0).Rows(i).Item("ID_LOG"))
                        'schreiben
                        strPolt = ds1.Tables(0).Rows(i).Item("POLTNR") & ""
                        strLos = ds1.Tables(0).Rows(i).Item("LOS") & ""
                        strKoord1 = ds1.Tables(0).Rows(i).Item("COORDINATE1") & ""
                        strKoord2 = ds1.Tables(0).Rows(i).Item("COORDINATE2") & ""
                    End If

                    objExcel.Range("A" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("LOS") & ""
                    objExcel.Range("B" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("BLNR") & ""
                    objExcel.Range("C" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("HA") & ""
                    objExcel.Range("D" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("HS") & ""
                    objExcel.Range("E" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("GKL") & ""
                    objExcel.Range("F" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("STKL") & ""
                    objExcel.Range("F" & Trim(Str(Zeile))).NumberFormat = "@"
                    objExcel.Range("G" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("STK")
                    ' In the case 6 layout column H holds KUBATUR, which is why the group-closing
                    ' format for type 6 (column J) does not cover it and the cell is formatted
                    ' here.
                    objExcel.Range("H" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("KUBATUR")
                    'kubatur nach oben addieren
                    objExcel.Range("H" & Trim(Str(Zeile)) & ":H" & Trim(Str(Zeile))).Select()
                    objExcel.Selection.NumberFormat = strFormat
                    ' The sum is taken first; the `& ""` turns it into a string, which is then
                    ' converted back to Double for the assignment.
                    dKubaEp = dKubaEp + ds1.Tables(0).Rows(i).Item("KUBATUR") & ""
                    ' Same string round-trip as the volume sum above, here adding STK to the
                    ' piece-count total.
                    dStkEsum = dStkEsum + ds1.Tables(0).Rows(i).Item("STK") & ""

                Case 7
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("LOS") & ""
                    objExcel.Range("B" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("STK") & ""
                    objExcel.Range("C" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("HA") & ""
                    objExcel.Range("D" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("HS") & ""
                    objExcel.Range("E" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("GKL") & ""
                    objExcel.Range("F" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("KUBRM")
                    objExcel.Range("G" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("UFAKT_RM")
                    objExcel.Range("H" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("KUBATUR")
                    objExcel.Range("I" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("KORREKTUR")
                    objExcel.Range("J" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("LAENGE")
                    objExcel.Range("J" & Trim(Str(Zeile))).NumberFormat = "0.0"


            End Select

            For j = 0 To UBound(FEinzeln)
                ' Empty field names are skipped here just as the SELECT loop skips them, so only
                ' aliased columns are read.
                If FEinzeln(j).Feldname <> "" Then
                    ' Extra columns are read back by the same string used as the alias in the
                    ' SELECT. Their columns start at iStartSpalte, the offset returned by the current
                    ' header.
                    objExcel.ActiveSheet.cells(Zeile, iStartSpalte + j) = ds1.Tables(0).Rows(i).Item(FEinzeln(j).Feldname)
                End If
            Next

            ' A non-empty record remark is printed on an extra row below the record unless
            ' lStammbemerkungNichtDrucken is set. Column B repeats the record number and column C
            ' holds the label from LoadString(2257) and the text.
            If ds1.Tables(0).Rows(i).Item("EINZELSTAMMBEMERKUNG") & "" <> "" And lStammbemerkungNichtDrucken = False Then

                Zeile = Zeile + 1
                objExcel.Range("B" & Trim(Str(Zeile))).Value = ds1.Tables(0).Rows(i).Item("BLNR") & ""
                'schreiben
                objExcel.Range("C" & Trim(Str(Zeile))).Value = LoadString(2257) & ": " & ds1.Tables(0).Rows(i).Item("EINZELSTAMMBEMERKUNG") & ""
            End If

            'die Höhen
            If iDSArt = 7 And lHöhen Then
                If ds1.Tables(0).Rows(i).Item("STAPELLANGE") & "" <> "" Then
                    'Höhen nochmal einzeln ausgeben
                    strSql = "SELECT  HAB_HOEHEN_KOPF.LANG_V, HAB_HOEHEN_KOPF.LANG_A_V, HAB_HOEHEN_KOPF.LANG_B_V, " & vbCr
                    strSql = strSql & "                        HAB_HOEHEN_KOPF.LANG_H, HAB_HOEHEN_KOPF.LANG_A_H, HAB_HOEHEN_KOPF.LANG_B_H, " & vbCr
                    strSql = strSql & "                        HAB_HOEHEN_KOPF.LANG_B_H, HAB_HOEHEN_KOPF.LANG_B_H, HOEHE_B_V, HOEHE_B_H, HAB_HOEHEN_KOPF.VOL_C  " & vbCr
                    strSql = strSql & "FROM HAB " & vbCr
                    strSql = strSql & "INNER JOIN HAB_KOPF On HAB_KOPF.ID = HAB.ID_HAB_KOPF " & vbCr
                    strSql = strSql & "Left Join HAB_HOEHEN_HAB on HAB.ID = HAB_HOEHEN_HAB.ID_HAB "
                    strSql = strSql & "Left Join HAB_HOEHEN_KOPF On HAB_HOEHEN_KOPF.ID = HAB_HOEHEN_HAB.ID_HAB_HOEHEN_KOPF "
                    strSql = strSql & "INNER JOIN T_ERFASSUNGSART On T_ERFASSUNGSART.ID = HAB.ID_T_ERFASSUNGSART " & vbCr
                    strSql = strSql & "LEFT JOIN HAB_LOS_KOPF On HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF " & vbCr
                    strSql = strSql & "LEFT JOIN POLTER On POLTER.ID = HAB.ID_POLTER " & vbCr
                    strSql = strSql & "LEFT JOIN GEO_POSITION On GEO_POSITION.ID = POLTER.ID_GEO_POSITION " & vbCr
                    strSql = strSql & "LEFT JOIN T_ME On T_ME.ID = HAB.ID_T_ME  " & vbCr
                    strSql = strSql & "WHERE HAB.ID = " & ds1.Tables(0).Rows(i).Item("ID_LOG")
                    ' ds3 is only read at Rows(0). Its fields decide which of the front, back and
                    ' VOL_C sections are printed.
                    ds3 = sql.Execute(strSql)
                    If ds3.Tables(0).Rows.Count > 0 Then
                        Zeile = Zeile + 1

                        ' The front section appears only when LANG_A_V has a value. Labels go in
                        ' row Zeile and values in row Zeile + 1, in columns 2, 4, 6 and 8, each
                        ' value followed by "m".
                        If ds3.Tables(0).Rows(0).Item("LANG_A_V") & "" <> "" Then

                            'höhen vorne
                            objExcel.Range("B" & Trim(Str(Zeile))).Value = "Vermessung vorne:  "
                            objExcel.Range("B" & Trim(Str(Zeile))).Font.Bold = True
                            Zeile = Zeile + 1
                            objExcel.Cells(Zeile, 2) = "Länge gesamt"
                            objExcel.Cells(Zeile + 1, 2) = "" & ds3.Tables(0).Rows(0).Item("LANG_V") & "m"
                            objExcel.Cells(Zeile, 4) = "Länge Teil A"
                            objExcel.Cells(Zeile + 1, 4) = "" & ds3.Tables(0).Rows(0).Item("LANG_A_V") & "m"

                            If ds3.Tables(0).Rows(0).Item("LANG_B_V") & "" <> "" Then
                                objExcel.Cells(Zeile, 6) = "Länge Teil B"
                                objExcel.Cells(Zeile + 1, 6) = "" & ds3.Tables(0).Rows(0).Item("LANG_B_V") & "m"
                            End If
                            If ds3.Tables(0).Rows(0).Item("HOEHE_B_V") & "" <> "" Then
                                objExcel.Cells(Zeile, 8) = "Höhe Teil B"
                                objExcel.Cells(Zeile + 1, 8) = "" & ds3.Tables(0).Rows(0).Item("HOEHE_B_V") & "m"
                            End If
                            ' Skips past the label and value rows just written, so the heights
                            ' list starts below them.
                            Zeile = Zeile + 2
                            ' iHoehenSpalte is the column slot from 1 to 9, and iHoehenNr is the
                            ' 1-based height number that also indexes ds4.
                            iHoehenSpalte = 1
                            iHoehenNr = 1


                            'vorne:
                            strSql = "SELECT  HAB_HOEHEN.HEIGHT " & vbCr
                            strSql = strSql & "    " & vbCr
                            strSql = strSql & "   " & vbCr
                            strSql = strSql & "FROM HAB " & vbCr
                            strSql = strSql & "INNER JOIN HAB_KOPF On HAB_KOPF.ID = HAB.ID_HAB_KOPF " & vbCr
                            strSql = strSql & "Left Join HAB_HOEHEN_HAB on HAB.ID = HAB_HOEHEN_HAB.ID_HAB "
                            strSql = strSql & "Left Join HAB_HOEHEN_KOPF On HAB_HOEHEN_KOPF.ID = HAB_HOEHEN_HAB.ID_HAB_HOEHEN_KOPF "
                            strSql = strSql & "INNER JOIN HAB_HOEHEN On HAB_HOEHEN.ID_HAB_HOEHEN_KOPF = HAB_HOEHEN_KOPF.ID " & vbCr
                            strSql = strSql & "INNER JOIN T_ERFASSUNGSART On T_ERFASSUNGSART.ID = HAB.ID_T_ERFASSUNGSART " & vbCr
                            strSql = strSql & "LEFT JOIN HAB_LOS_KOPF On HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF " & vbCr
                            strSql = strSql & "LEFT JOIN POLTER On POLTER.ID = HAB.ID_POLTER " & vbCr
                            strSql = strSql & "LEFT JOIN GEO_POSITION On GEO_POSITION.ID = POLTER.ID_GEO_POSITION " & vbCr
                            strSql = strSql & "LEFT JOIN T_ME On T_ME.ID = HAB.ID_T_ME  " & vbCr
                            ' ist_hinten = 0 selects the front heights of this one record. The
                            ' back section runs the same query with 1.
                            strSql = strSql & "WHERE HAB_HOEHEN.ist_hinten = 0 And HAB.ID = " & ds1.Tables(0).Rows(i).Item("ID_LOG")
                            ds4 = sql.Execute(strSql)

                            If ds4.Tables(0).Rows.Count > 0 Then
                                objExcel.Range("B" & Trim(Str(Zeile))).Value = "Höhen Teil A vorne:      "
                                objExcel.Range("B" & Trim(Str(Zeile))).Font.Bold = True
                                Zeile = Zeile + 1
                                Do While iHoehenNr <= ds4.Tables(0).Rows.Count
                                    ' The leading apostrophe makes Excel store the height number
                                    ' as text. Each number sits above its value in the row below.
                                    objExcel.Cells(Zeile, iHoehenSpalte + 1) = "'" & iHoehenNr
                                    objExcel.Cells(Zeile + 1, iHoehenSpalte + 1) = ds4.Tables(0).Rows(iHoehenNr - 1).Item("HEIGHT") & "m"
                                    iHoehenSpalte += 1
                                    iHoehenNr += 1
                                    ' Fills columns 2 to 10, then wraps two rows down. For
                                    ' example, 12 heights put numbers 1 to 9 in columns 2 to 10
                                    ' and numbers 10 to 12 in columns 2 to 4 two rows lower.
                                    If iHoehenSpalte > 9 Then
                                        iHoehenSpalte = 1
                                        Zeile = Zeile + 2
                                    End If
                                Loop
                                ' Moves past the last number and value pair.
                                Zeile = Zeile + 2

                            End If
                        End If

                        ' The back section mirrors the front one, using the _H columns and
                        ' ist_hinten = 1. iHoehenNr restarts at 1, so the back heights are
                        ' numbered from 1 again.
                        If ds3.Tables(0).Rows(0).Item("LANG_A_H") & "" <> "" Then

                            'höhen hinten
                            objExcel.Range("B" & Trim(Str(Zeile))).Value = "Vermessung hinten:"
                            objExcel.Range("B" & Trim(Str(Zeile))).Font.Bold = True
                            Zeile = Zeile + 1
                            objExcel.Cells(Zeile, 2) = "Länge gesamt"
                            objExcel.Cells(Zeile + 1, 2) = "" & ds3.Tables(0).Rows(0).Item("LANG_H") & "m"
                            objExcel.Cells(Zeile, 4) = "Länge Teil A"
                            objExcel.Cells(Zeile + 1, 4) = "" & ds3.Tables(0).Rows(0).Item("LANG_A_H") & "m"

                            If ds3.Tables(0).Rows(0).Item("LANG_B_H") & "" <> "" Then
                                objExcel.Cells(Zeile, 6) = "Länge Teil B"
                                objExcel.Cells(Zeile + 1, 6) = "" & ds3.Tables(0).Rows(0).Item("LANG_B_H") & "m"
                            End If
                            If ds3.Tables(0).Rows(0).Item("HOEHE_B_H") & "" <> "" Then
                                objExcel.Cells(Zeile, 8) = "Höhe Teil B"
                                objExcel.Cells(Zeile + 1, 8) = "" & ds3.Tables(0).Rows(0).Item("HOEHE_B_H") & "m"
                            End If
                            Zeile = Zeile + 2
                            iHoehenSpalte = 1
                            iHoehenNr = 1


                            'hinten:
                            strSql = "SELECT  HAB_HOEHEN.HEIGHT " & vbCr
                            strSql = strSql & "    " & vbCr
                            strSql = strSql & "   " & vbCr
                            strSql = strSql & "FROM HAB " & vbCr
                            strSql = strSql & "INNER JOIN HAB_KOPF On HAB_KOPF.ID = HAB.ID_HAB_KOPF " & vbCr
                            strSql = strSql & "Left Join HAB_HOEHEN_HAB on HAB.ID = HAB_HOEHEN_HAB.ID_HAB "
                            strSql = strSql & "Left Join HAB_HOEHEN_KOPF On HAB_HOEHEN_KOPF.ID = HAB_HOEHEN_HAB.ID_HAB_HOEHEN_KOPF "
                            strSql = strSql & "INNER JOIN HAB_HOEHEN On HAB_HOEHEN.ID_HAB_HOEHEN_KOPF = HAB_HOEHEN_KOPF.ID " & vbCr
                            strSql = strSql & "INNER JOIN T_ERFASSUNGSART On T_ERFASSUNGSART.ID = HAB.ID_T_ERFASSUNGSART " & vbCr
                            strSql = strSql & "LEFT JOIN HAB_LOS_KOPF On HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF " & vbCr
                            strSql = strSql & "LEFT JOIN POLTER On POLTER.ID = HAB.ID_POLTER " & vbCr
                            strSql = strSql & "LEFT JOIN GEO_POSITION On GEO_POSITION.ID = POLTER.ID_GEO_POSITION " & vbCr
                            strSql = strSql & "LEFT JOIN T_ME On T_ME.ID = HAB.ID_T_ME  " & vbCr
                            strSql = strSql & "WHERE HAB_HOEHEN.ist_hinten = 1 AND HAB.ID = " & ds1.Tables(0).Rows(i).Item("ID_LOG")
                            ds4 = sql.Execute(strSql)
                            If ds4.Tables(0).Rows.Count > 0 Then
                                objExcel.Range("B" & Trim(Str(Zeile))).Value = "Höhen Teil A hinten:"
                                objExcel.Range("B" & Trim(Str(Zeile))).Font.Bold = True
                                Zeile = Zeile + 1
                                Do While iHoehenNr <= ds4.Tables(0).Rows.Count
                                    objExcel.Cells(Zeile, iHoehenSpalte + 1) = "'" & iHoehenNr
                                    objExcel.Cells(Zeile + 1, iHoehenSpalte + 1) = ds4.Tables(0).Rows(iHoehenNr - 1).Item("HEIGHT") & "m"
                                    iHoehenSpalte += 1
                                    iHoehenNr += 1
                                    If iHoehenSpalte > 9 Then
                                        iHoehenSpalte = 1
                                        Zeile = Zeile + 2
                                    End If
                                Loop
                                Zeile = Zeile + 2

                            End If
                        End If


                        ' A VOL_C value is printed under its caption with " Rm" appended, for
                        ' example 3.5 becomes "3.5 Rm".
                        If ds3.Tables(0).Rows(0).Item("VOL_C") & "" <> "" Then
                            'anzeigen
                            '(optional: Unterlagen Teil C in Fm), also hier schreiben
                            objExcel.Range("B" & Trim(Str(Zeile))).Value = "Unterlagen Teil C:"
                            objExcel.Range("B" & Trim(Str(Zeile))).Font.Bold = True
                            Zeile = Zeile + 1
                            objExcel.Range("B" & Trim(Str(Zeile))).Value = ds3.Tables(0).Rows(0).Item("VOL_C") & " Rm"
                            Zeile = Zeile + 1
                        End If

                        ' Leaves spacing after the height detail before the next record.
                        Zeile = Zeile + 2
                    End If

                End If

            End If

            ' Peeks at the next row's MANTEL ID and then restores i, so the main loop still
            ' advances normally. After the last row, -1 stands in for "no next MANTEL" and forces
            ' the totals unless the stored ID is itself -1.
            If iDSArt = 6 Then
                i += 1
                If i < ds1.Tables(0).Rows.Count Then
                    ' The string is converted to Long. A row without a MANTEL gives 0, which also
                    ' differs from the current ID and so ends the MANTEL's extrapolation block.
                    lMantel = ds1.Tables(0).Rows(i).Item("ID_MANTEL") & ""
                    i = i - 1
                Else
                    lMantel = -1
                    i = i - 1
                End If

                ' This writes the extrapolation totals for the shell that just ended. G gets
                ' dStkEsum, which sums the piece counts (STK), and H gets dKubaEp, which sums the
                ' volumes (KUBATUR).
                If lMantel <> lAlteMantelID Then
                    ' The extrapolation total goes one row below the last MANTEL record and is
                    ' formatted with strFormat in H and bold from A to H. The extra Zeile step
                    ' afterwards leaves a gap before whatever follows.
                    Zeile = Zeile + 1
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = "Gesamt"
                    objExcel.Range("G" & Trim(Str(Zeile))).Value = dStkEsum
                    objExcel.Range("H" & Trim(Str(Zeile))).Value = dKubaEp
                    objExcel.Range("H" & Trim(Str(Zeile)) & ":H" & Trim(Str(Zeile))).Select()
                    objExcel.Selection.NumberFormat = strFormat
                    objExcel.Range("A" & Trim(Str(Zeile)) & ":H" & Trim(Str(Zeile))).Font.Bold = True
                    WriteStrichOben("A" & Trim(Str(Zeile)) & ":H" & Trim(Str(Zeile)))
                    Zeile = Zeile + 1
                End If
            End If

            ' Moves to the next record and the next sheet row. Every section above leaves Zeile on
            ' the row it last wrote, so this step keeps records from overwriting each other.
            i = i + 1
            Zeile = Zeile + 1
        Loop

        ' The loop closes a group only when the next type begins, so the last group is formatted
        ' here with the same rules. With no result rows iDSArtAlt is still 0 and nothing is
        ' formatted.
        Select Case iDSArtAlt
            Case 1, 5 'Einzmmm
                objExcel.Range("G" & Trim(Str(GruppenStartZeile)) & ":G" & Trim(Str(Zeile - 1))).Select()
                'schonend, vielleicht bn' versteckt
                objExcel.Selection.NumberFormat = "0.0"
                objExcel.Range("J" & Trim(Str(GruppenStartZeile)) & ":J" & Trim(Str(Zeile - 1))).Select()
                objExcel.Selection.NumberFormat = strFormat
                objExcel.Range("B" & Trim(Str(GruppenStartZeile)) & ":B" & Trim(Str(Zeile - 1))).Select()
                objExcel.Selection.HorizontalAlignment = Microsoft.Office.Interop.Excel.Constants.xlRight
            Case 2 'Kalam
                objExcel.Range("F" & Trim(Str(GruppenStartZeile)) & ":F" & Trim(Str(Zeile - 1))).Select()
                'm (min-max)
                objExcel.Selection.NumberFormat = "0.0"

                objExcel.Range("G" & Trim(Str(GruppenStartZeile)) & ":G" & Trim(Str(Zeile - 1))).Select()
                '3Rm
                objExcel.Selection.NumberFormat = "0.000"

                objExcel.Range("I" & Trim(Str(GruppenStartZeile)) & ":I" & Trim(Str(Zeile - 1))).Select()
                'srm
                objExcel.Selection.NumberFormat = "0.000"

                objExcel.Range("J" & Trim(Str(GruppenStartZeile)) & ":J" & Trim(Str(Zeile - 1))).Select()
                objExcel.Selection.NumberFormat = strFormat
            Case 3 '  Kallam urrm
                objExcel.Range("G" & Trim(Str(GruppenStartZeile)) & ":I" & Trim(Str(Zeile - 1))).Select()
                objExcel.Selection.NumberFormat = "0.00"

                objExcel.Range("I" & Trim(Str(GruppenStartZeile)) & ":I" & Trim(Str(Zeile - 1))).Select()
                objExcel.Selection.NumberFormat = strFormat
            Case 4 'Gewicht
                objExcel.Range("G" & Trim(Str(GruppenStartZeile)) & ":I" & Trim(Str(Zeile - 1))).Select()
                objExcel.Selection.NumberFormat = "0.000"

                objExcel.Range("I" & Trim(Str(GruppenStartZeile)) & ":I" & Trim(Str(Zeile - 1))).Select()
                objExcel.Selection.NumberFormat = strFormat

            Case 6
                objExcel.Range("J" & Trim(Str(GruppenStartZeile)) & ":J" & Trim(Str(Zeile - 1))).Select()
                objExcel.Selection.NumberFormat = strFormat
            Case 7
                objExcel.Range("F" & Trim(Str(GruppenStartZeile)) & ":H" & Trim(Str(Zeile - 1))).Select()
                objExcel.Selection.NumberFormat = "0.00"
                objExcel.Range("H" & Trim(Str(GruppenStartZeile)) & ":H" & Trim(Str(Zeile - 1))).Select()
                objExcel.Selection.NumberFormat = strFormat
        End Select


        ' Applies the extra-column formats to the row after the last record, just as the loop does
        ' before each new caption.
        For iCC = 0 To UBound(FEinzeln)
            If FEinzeln(iCC).Form <> "" Then
                objExcel.ActiveSheet.cells(Zeile, iStartSpalte + iCC).Select()
                objExcel.Selection.NumberFormat = FEinzeln(iCC).Form
            End If
        Next


        ' Chr(75) is "K", so this selects from K to the column UBound(FEinzeln) - 1 letters
        ' further. For example, UBound 3 selects K:M, and those columns are auto-fitted.
        objExcel.Columns("K:" & Chr(75 + UBound(FEinzeln) - 1)).Select()
        objExcel.Range("K85").Activate()
        objExcel.Selection.Columns.AutoFit()

    End Sub

End Class
