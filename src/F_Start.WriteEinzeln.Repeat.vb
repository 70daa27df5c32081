' Builds one SQL query over HAB and its lookup tables and writes its rows into the active Excel
' sheet through objExcel, starting at the shared row counter Zeile. The query is filtered by
' strWhere, extended by strJoin and by the FEinzeln extra columns, and sorted according to
' EinzSort. Consecutive rows with the same type code (DSART) form a block. A type change formats
' the finished block's columns and opens a new block with a bold title and a header from
' WriteUeberschrift, whose return value places the extra columns. Within a block, WriteWaldort and
' WritePolter headers are written whenever their values change, and each row is laid out for its
' type. Mantel rows and height rows run further per-record queries, and the detail rows, totals
' and height grids they produce are inserted below the row.
Imports Microsoft.Office.Interop

Partial Public Class F_Start
    Inherits Form

    ''' <summary>
    ''' Takes no arguments. It reads EinzSort, FEinzeln, strWhere, strJoin, strFormat and the flags
    ''' lPolterKoordinaten, lLosweise, lHöhen and lStammbemerkungNichtDrucken, and it moves Zeile
    ''' forward past everything it writes. All writes go through objExcel.Range, objExcel.Cells and
    ''' ActiveSheet, so they land on whichever sheet is active when this runs.
    ''' </summary>
    Private Sub WriteEinzeln()
        Dim k As String
        Dim i, ii As Integer
        ' Going by the code, XPos and Ypos hold volume sums, not positions: XPos sums KUBATUR of
        ' the listed mantel measurements, and Ypos sums KUBATUR of the extrapolated HAB rows of
        ' the current mantel group.
        Dim nbuchzahl, XPos, Ypos As Double
        Dim lArt_new, lArt As Integer
        ' lNull holds the mantel id of the last group whose measurements were listed. It starts at
        ' 0, which the code uses to recognise the first group.
        Dim lNull As Long
        Dim ds_hab As New DataSet
        Dim ds_hoehen As New DataSet
        Dim ds_hoe As New DataSet
        Dim ds_mantel As New DataSet
        Dim ds_mantel_2 As New DataSet
        Dim SQL_join As String
        ' sc_Gesamt and ic_Gesamt are piece sums: sc_Gesamt for the extrapolated rows of a mantel
        ' group, ic_Gesamt for its listed measurements.
        Dim sc_Gesamt As Double
        Dim strOrderBy As String
        ' strPolterNr, strLos, strXMerk and strYMerk remember the pile number, lot and coordinates
        ' of the last pile header written, so a header is repeated only when one of them changes.
        Dim strPolterNr, strLos, strXMerk As String, strYMerk As String
        Dim lMantel As Long
        Dim lWaldort As Long
        ' im is reused twice: as the row index of the mantel measurements and as the 1-based
        ' counter of the height grids. iSpalte is the column counter of those grids.
        Dim StartSpalte As Short, im As Integer, iSpalte As Integer
        Dim ic_Gesamt As Double




        ' Replaced by the column WriteUeberschrift returns each time a block header is written.
        ' The extra fields are placed from this column onward.
        StartSpalte = 0


        strOrderBy = ""

        ' EinzSort chooses the sort. All choices except 7 and 8 sort by HAB_KOPF.NAME first, and
        ' any other value leaves strOrderBy empty, so the database order is used. A block opens
        ' whenever DSART differs from the previous row, and no sort key is the DSART expression
        ' itself, so the sort decides how often a titled type block repeats.
        Select Case EinzSort
            Case 1
                strOrderBy = "ORDER BY " &
                    " HAB_KOPF.NAME, HAB.ID_T_WALDORT, HAB.ID, POLTER.NUMMER"
            Case 2
                strOrderBy = "ORDER BY HAB_KOPF.NAME, HAB.ID_T_WALDORT, HAB_LOS_KOPF.LOSNR, " &
                    "HAB.NUMMER, HAB.ID, POLTER.NUMMER"
            Case 3
                strOrderBy = "ORDER BY HAB_KOPF.NAME, HAB_LOS_KOPF.LOSNR, HAB.ID_T_WALDORT, " &
                    "HAB.NUMMER, HAB.ID, POLTER.NUMMER "
            Case 4
                strOrderBy = "ORDER BY HAB_KOPF.NAME, HAB.ID, POLTER.NUMMER "

            Case 5
                strOrderBy = "ORDER BY " &
                            "HAB_KOPF.NAME, HAB.ID_T_HABART, HAB_LOS_KOPF.LOSNR, HAB.NUMMER, HAB.ID, POLTER.NUMMER"
            Case 6
                strOrderBy = "ORDER BY HAB_KOPF.NAME, HAB.NUMMER, HAB.ID, POLTER.NUMMER"
            Case 7
                strOrderBy = "ORDER BY HAB_LOS_KOPF.LOSNR, POLTER.NUMMER, " &
                        "T_ERFASSUNGSART.LDNR, HAB.NUMMER, HAB.ID"
            Case 8
                strOrderBy = "ORDER BY  POLTER.NUMMER, HAB_LOS_KOPF.LOSNR, " &
                        "T_ERFASSUNGSART.LDNR, HAB.NUMMER, HAB.ID"
            Case Else

        End Select

        ' These are the fixed columns of the main query. DSART turns T_ERFASSUNGSART.TYP into the
        ' code the loop branches on: EINZEL 1, SCHICHT 2, GEWICHT 4, SUMMEN 5, MANTEL 6, HOEHEN 7,
        ' and anything else 5. ISNULL makes a missing pile POLTNR '0' and a missing mantel id 0,
        ' the values treated as none below. KLST becomes 3 for IST_FSTUCK, 2 for IST_KSTUCK, else
        ' 1. UFAKT_STK is the constant 1. The vbCr and vbTab pieces only add whitespace to the SQL
        ' text.
        SQL_join = "SELECT HAB.ID as ID_LOG, " + _
                   "case when T_ERFASSUNGSART.TYP = 'EINZEL' then '1' " + _
                   "when T_ERFASSUNGSART.TYP = 'SCHICHT' then '2'  " + vbCr + _
                   vbTab + "When T_ERFASSUNGSART.TYP = 'GEWICHT' then '4' " + _
                         "when T_ERFASSUNGSART.TYP = 'SUMMEN' then '5'  " + vbCr + _
                         vbTab + "when T_ERFASSUNGSART.TYP = 'MANTEL' then '6' " + _
                         "when T_ERFASSUNGSART.TYP = 'HOEHEN' then '7'  " + _
                   "else '5' end as DSART,  " + vbCr + _
                   vbTab + "HAB_LOS_KOPF.LOSNR As LOS, HAB.BEMERKUNG As EINZELSTAMMBEMERKUNG, " +
                           "ISNULL(POLTER.NUMMER,'0') as POLTNR, " +
                           vbCr + vbTab + "GEO_POSITION.GEO.STX as COORDINATE1, " +
                           "GEO_POSITION.GEO.STY as COORDINATE2, " + vbCr + vbTab + "HAB.NUMMER As BLNR, " +
                           "Case When ISNULL(T_KLST.IST_FSTUCK,0) = 1 Then 3 When " +
                           "ISNULL(T_KLST.IST_KSTUCK,0) = 1 Then 2 Else 1 End As KLST, " +
                           vbCr + vbTab + "T_HOLZART.KURZ as HA, T_HOLZSORTE.KURZ as HS, " +
                           "T_GKL.KURZ as GKL, " +
                           "T_STKL.KURZ as STKL, HAB.LAENGE, " + vbCr + vbTab + "HAB_HOEHEN_KOPF.LANG_V As STAPELLANGE," +
                           "  " +
                           "HAB_HOEHEN_KOPF.REDFAKTOR As KORREKTUR, " +
                           "HAB.DM As DURCH, " + "HAB.STK,  " + vbCr + vbTab + "HAB.MENGE, " +
                           "HAB.KUBATUR, HAB.UFAKT_RM, " +
                           "HAB.UFAKT_SRM, 1 UFAKT_STK, HAB.UFAKT_ATTO as UFAKT_ATO, " +
                           "HAB.MENGE_RM as KUBRM, " + vbCr + vbTab + "HAB.MENGE_LUTRO As KUBLUTO, " +
                           "hab.UFAKT_LUTRO As UFAKT_LUT, ISNULL(T_ME.LUTRO,0) GEWICHT_LUTRO," +
                           " T_ME.KURZ As EINHEIT, ISNULL(T_ME.SRM,0) as IS_SRM, " +
                           vbCr + vbTab + "HAB.MENGE_ATTO as KUBATRO, HAB.ID_T_WALDORT as ID_WALDORT, " +
                           "ISNULL" +
                           "(HAB.HAB_MANTEL_ID,0) AS ID_MANTEL" + _
                   ", '' as KKLASSE, " + vbCr + vbTab + " Case When T_ERFASSUNGSART.TYP = 'MANTEL' " +
                   "THEN NULL ELSE T_RINDENKENNZ.KURZ END AS ENTRINDUNG, " + vbCr + vbTab +
                   "T_ERFASSUNGSART.LANG AS LISTENART,  " + vbCr + _
                   vbTab + "CASE WHEN HAB.RINDE_PROZENT = 1 THEN '%' WHEN  HAB.RINDE_PROZENT = 0 " +
                   "THEN 'cm' ELSE '' END AS RINDEPROZENT, " + vbCr + vbTab + "HAB.RINDE_WERT " + vbCr


        ' Each configured extra field is added, aliased by its own field name in brackets, so the
        ' write loop can read it back under that exact name. Empty names are skipped both here and
        ' there. HAB.DATUM is converted with SQL Server style 104, which gives day.month.year text
        ' instead of a date value.
        For i = 0 To UBound(FEinzeln)
            Select Case FEinzeln(i).Feldname
                Case "HAB.HAB"
                Case "HAB.XXX"
                    ' For this field the value is replaced by NULL on rows whose DSART is 6.
                    SQL_join = SQL_join & ", Case When DSART = 6 Then NULL Else " & FEinzeln(i).Feldname & " End As [" & FEinzeln(i).Feldname & "]"
                Case Else
                    If FEinzeln(i).Feldname <> "" Then
                        If FEinzeln(i).Feldname = "HAB.DATUM" Then
                            SQL_join = SQL_join & ",  convert(nvarchar(10)," & FEinzeln(i).Feldname & ",104) As [" &
                            FEinzeln(i).Feldname &
                            "]"
                        Else
                            SQL_join = SQL_join & ", " & FEinzeln(i).Feldname & " As [" & FEinzeln(i).Feldname &
                                       "]"
                        End If

                    End If
            End Select
        Next i

        ' The SELECT list ends with vbCr, so FROM starts a new line. HAB_KOPF and T_ERFASSUNGSART
        ' are inner joins, so a HAB row without a header or a capture type is not returned. Every
        ' other table is left-joined and may yield NULL columns.
        SQL_join = SQL_join & "FROM HAB " & vbCr
        SQL_join = SQL_join & "INNER JOIN HAB_KOPF On HAB_KOPF.ID = HAB.ID_HAB_KOPF " & vbCr
        SQL_join = SQL_join & "INNER JOIN T_ERFASSUNGSART On T_ERFASSUNGSART.ID = HAB.ID_T_ERFASSUNGSART " & vbCr
        SQL_join = SQL_join & "LEFT JOIN HAB_LOS_KOPF On HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF " & vbCr
        SQL_join = SQL_join & "LEFT JOIN T_KLST On T_KLST.ID = HAB.ID_T_KLST " & vbCr
        SQL_join = SQL_join & "LEFT JOIN T_RINDENKENNZ On T_RINDENKENNZ.ID = HAB.ID_T_RINDENKENNZ " & vbCr
        ' HAB_HOEHEN_HAB links a HAB row to its HAB_HOEHEN_KOPF. STAPELLANGE and KORREKTUR come
        ' from that table and are NULL for rows without such a link; the height detail later
        ' relies on this.
        SQL_join = SQL_join &
                   "Left Join HAB_HOEHEN_HAB on HAB.ID = HAB_HOEHEN_HAB.ID_HAB " & vbCr
        SQL_join = SQL_join & "Left Join HAB_HOEHEN_KOPF On HAB_HOEHEN_KOPF.ID = " &
                   "HAB_HOEHEN_HAB.ID_HAB_HOEHEN_KOPF " & vbCr
        SQL_join = SQL_join & "LEFT JOIN POLTER On POLTER.ID = HAB.ID_POLTER " & vbCr
        ' Coordinates come through the row's POLTER and its GEO_POSITION, read with the geometry
        ' properties STX and STY. Both are NULL when there is no pile or no position.
        SQL_join = SQL_join & "LEFT JOIN GEO_POSITION On GEO_POSITION.ID = POLTER.ID_GEO_POSITION " & vbCr
        SQL_join = SQL_join & "LEFT JOIN T_HOLZART On T_HOLZART.ID = HAB.ID_T_HOLZART " & vbCr
        SQL_join = SQL_join & "LEFT JOIN T_HOLZSORTE On T_HOLZSORTE.ID = HAB.ID_T_HOLZSORTE " & vbCr
        SQL_join = SQL_join & "LEFT JOIN T_GKL On T_GKL.ID = HAB.ID_T_GKL " & vbCr
        SQL_join = SQL_join & "LEFT JOIN T_STKL On T_STKL.ID = HAB.ID_T_STKL " & vbCr
        ' T_ME supplies EINHEIT, IS_SRM and GEWICHT_LUTRO. ISNULL turns a missing flag into 0, and
        ' the type 2 and type 4 layouts branch on these flags.
        SQL_join = SQL_join & "LEFT JOIN T_ME On T_ME.ID = HAB.ID_T_ME  " & vbCr
        SQL_join = SQL_join & "Left Join T_KALAMITAET on T_KALAMITAET.ID = HAB.ID_T_KALAMITAET " & vbCr
        SQL_join = SQL_join & "Left Join T_NA on T_NA.ID = HAB.ID_T_NA " & vbCr
        SQL_join = SQL_join & "Left Join T_WALDORT on T_WALDORT.ID = HAB.ID_T_WALDORT " & vbCr
        SQL_join = SQL_join & "Left Join HAB_ZUSATZ on HAB_ZUSATZ.ID_HAB = HAB.ID " & vbCr

        ' T_RELTABLE is joined five times under separate aliases, one per reference column of
        ' HAB_ZUSATZ. This lets extra fields name each alias on its own.
        SQL_join = SQL_join &
                   "Left Join T_RELTABLE as T_RELTABLE1 on T_RELTABLE1.ID = HAB_ZUSATZ.ID_T_RELTABLE1 " & vbCr
        SQL_join = SQL_join &
                   "Left Join T_RELTABLE as T_RELTABLE2 on T_RELTABLE2.ID = HAB_ZUSATZ.ID_T_RELTABLE2 " & vbCr
        SQL_join = SQL_join &
                   "Left Join T_RELTABLE as T_RELTABLE3 on T_RELTABLE3.ID = HAB_ZUSATZ.ID_T_RELTABLE3 " & vbCr
        SQL_join = SQL_join &
                   "Left Join T_RELTABLE as T_RELTABLE4 on T_RELTABLE4.ID = HAB_ZUSATZ.ID_T_RELTABLE4 " & vbCr
        SQL_join = SQL_join &
                   "Left Join T_RELTABLE as T_RELTABLE5 on T_RELTABLE5.ID = HAB_ZUSATZ.ID_T_RELTABLE5 " & vbCr
        ' strJoin is appended unchanged after the fixed joins, the last of which ends with vbCr.
        ' WHERE is always written, so strWhere has to hold a complete condition for the statement
        ' to parse.
        SQL_join = SQL_join & strJoin

        SQL_join = SQL_join & "WHERE " & strWhere & " " & strOrderBy

        ' sql.Execute returns a DataSet. Only its first table is read from here on.
        ds_hab = sql.Execute(SQL_join)

        ' nbuchzahl is the first sheet row of the current type block. lArt starts at 0, which
        ' matches no type code, so the first row always opens a block and the first block close
        ' formats nothing. strPolterNr starts at "0", so the first row on a pile gets a pile
        ' header.
        nbuchzahl = Zeile
        lArt = 0
        lWaldort = 0
        strPolterNr = "0"
        strLos = ""
        strYMerk = ""
        strXMerk = ""
        ii = 0
        ' ii is advanced by hand rather than by a For loop. A row that opens a new block is not
        ' consumed: on the next pass lArt equals lArt_new, and the Else branch writes that same
        ' row. A row at a block start therefore passes through the loop twice.
        While ii <= ds_hab.Tables(0).Rows.Count - 1
            ' DSART arrives as a text code. & "" turns DBNull into an empty string, and VB
            ' converts the text to Integer on assignment.
            lArt_new = ds_hab.Tables(0).Rows(ii)("DSART") & ""
            If lArt_new <> lArt Then

                ' The closing formats apply to rows nbuchzahl to Zeile - 1, the rows of the type
                ' just finished. The column letters match that type's layout below. Str pads a
                ' positive number with a leading space, hence Trim: Str(15) is " 15", so nbuchzahl
                ' 15 and Zeile 21 give "G15:G20".
                Select Case lArt
                    Case 1, 5

                        objExcel.Range("G" & Trim(Str(nbuchzahl)) & ":G" & Trim(Str(Zeile - 1))).Select
                        objExcel.Selection.NumberFormat = "0.0"
                        objExcel.Range("J" & Trim(Str(nbuchzahl)) & ":J" & Trim(Str(Zeile - 1))).Select
                        objExcel.Selection.NumberFormat = strFormat
                        objExcel.Range("B" & Trim(Str(nbuchzahl)) & ":B" & Trim(Str(Zeile - 1))).Select
                        objExcel.Selection.HorizontalAlignment = Excel.Constants.xlRight
                    Case 2
                        ' Type 2 block: LAENGE gets one decimal, MENGE and the conversion factor
                        ' three decimals, and KUBATUR in J gets strFormat.
                        objExcel.Range("F" & Trim(Str(nbuchzahl)) & ":F" & Trim(Str(Zeile - 1))).Select
                        objExcel.Selection.NumberFormat = "0.0"
                        objExcel.Range("G" & Trim(Str(nbuchzahl)) & ":G" & Trim(Str(Zeile - 1))).Select
                        objExcel.Selection.NumberFormat = "0.000"
                        objExcel.Range("I" & Trim(Str(nbuchzahl)) & ":I" & Trim(Str(Zeile - 1))).Select
                        objExcel.Selection.NumberFormat = "0.000"
                        objExcel.Range("J" & Trim(Str(nbuchzahl)) & ":J" & Trim(Str(Zeile - 1))).Select
                        objExcel.Selection.NumberFormat = strFormat

                    Case 3
                        objExcel.Range("G" & Trim(Str(nbuchzahl)) & ":I" & Trim(Str(Zeile - 1))).Select
                        objExcel.Selection.NumberFormat = "0.00"
                        objExcel.Range("I" & Trim(Str(nbuchzahl)) & ":I" & Trim(Str(Zeile - 1))).Select
                        objExcel.Selection.NumberFormat = strFormat

                    Case 4
                        objExcel.Range("G" & Trim(Str(nbuchzahl)) & ":I" & Trim(Str(Zeile - 1))).Select
                        objExcel.Selection.NumberFormat = "0.000"
                        objExcel.Range("I" & Trim(Str(nbuchzahl)) & ":I" & Trim(Str(Zeile - 1))).Select
                        objExcel.Selection.NumberFormat = strFormat


                    Case 6
                        objExcel.Range("J" & Trim(Str(nbuchzahl)) & ":J" & Trim(Str(Zeile - 1))).Select
                        objExcel.Selection.NumberFormat = strFormat

                    Case 7
                        ' Type 7 block: F to H get two decimals, and KUBATUR in H is then given
                        ' strFormat.
                        objExcel.Range("F" & Trim(Str(nbuchzahl)) & ":H" & Trim(Str(Zeile - 1))).Select
                        objExcel.Selection.NumberFormat = "0.00"
                        objExcel.Range("H" & Trim(Str(nbuchzahl)) & ":H" & Trim(Str(Zeile - 1))).Select
                        objExcel.Selection.NumberFormat = strFormat

                End Select
                ' Each extra field with a Form gets that number format in row Zeile, column
                ' StartSpalte + i. StartSpalte still holds the offset of the block being closed.
                For i = 0 To UBound(FEinzeln)
                    If FEinzeln(i).Form <> "" Then
                        objExcel.ActiveSheet.cells(Zeile, StartSpalte + i).Select
                        objExcel.Selection.NumberFormat = FEinzeln(i).Form
                    End If
                Next i
                ' Leaves one empty row before the new block's title.
                Zeile = Zeile + 1

                k = "A" & Trim(Str(Zeile))
                ' The title cell holds LoadString(483), a colon and the long name of the capture
                ' type (LISTENART).
                objExcel.Range(k).Value = LoadString(483) & ": " & ds_hab.Tables(0).Rows(ii)("LISTENART") & ""
                ' The mantel id of the block's first row decides which header layout a type 6
                ' block opens with.
                lMantel = CInt(ds_hab.Tables(0).Rows(ii)("ID_MANTEL").ToString)
                objExcel.Range(k).Font.Bold = True
                lArt = lArt_new
                ' A type 6 block whose first row carries a mantel id different from lNull opens
                ' with header layout 8 and the weight flag off, the layout used for the listed
                ' measurements. Any other block gets the header for its own type, with
                ' GEWICHT_LUTRO passed as the weight flag. lNull is still 0 for the first mantel
                ' group, so any nonzero id selects layout 8 there.
                If lMantel <> lNull And lArt_new = 6 Then
                    StartSpalte = WriteUeberschrift(8, False, ds_hab.Tables(0).Rows(ii)("einheit"))
                Else
                    StartSpalte = WriteUeberschrift(lArt_new, ds_hab.Tables(0).Rows(ii)("GEWICHT_LUTRO"), ds_hab.Tables(0).Rows(ii)("einheit"))
                End If


                ' Records where the new block starts, for the closing formats at the next type
                ' change and after the loop.
                nbuchzahl = Zeile - 1


            Else
                ' A WriteWaldort header is written when the row has a positive ID_WALDORT that
                ' differs from the last one written. Rows without an id leave lWaldort unchanged,
                ' so a later row with the same id does not repeat the header.
                If (ds_hab.Tables(0).Rows(ii)("ID_WALDORT") & "") <> "" Then
                    If ds_hab.Tables(0).Rows(ii)("ID_WALDORT") & "" > 0 And (ds_hab.Tables(0).Rows(ii)("ID_WALDORT") & "") <> lWaldort Then

                        WriteWaldort(ds_hab.Tables(0).Rows(ii)("ID_WALDORT") & "")

                        lWaldort = ds_hab.Tables(0).Rows(ii)("ID_WALDORT") & ""

                    End If

                End If
                ' When pile coordinates are on, a row on a pile (POLTNR not '0') gets a new pile
                ' header if any of these hold: the pile number changes; the lot changes while
                ' lLosweise is -1, the integer form of True in VB; or a non-empty X or Y
                ' coordinate differs from the remembered one. For example, rows on pile 12, then
                ' pile 12 with new coordinates, then pile 13 produce three headers.
                If lPolterKoordinaten Then
                    If ds_hab.Tables(0).Rows(ii)("POLTNR") <> "0" And _
                    (ds_hab.Tables(0).Rows(ii)("POLTNR") <> strPolterNr _
                        Or (strLos <> ds_hab.Tables(0).Rows(ii)("LOS") & "" And lLosweise = -1) _
                        Or (ds_hab.Tables(0).Rows(ii)("COORDINATE1") & "" <> "" _
                            And ds_hab.Tables(0).Rows(ii)("COORDINATE1") & "" <> strXMerk) _
                        Or (ds_hab.Tables(0).Rows(ii)("COORDINATE2") & "" <> "" _
                            And ds_hab.Tables(0).Rows(ii)("COORDINATE2") & "" <> strYMerk)) Then
                        ' The remembered pile, lot and coordinates change only when a header is
                        ' written, so each comparison is against the last header.
                        WritePolter(ds_hab.Tables(0).Rows(ii)("POLTNR") & "", ds_hab.Tables(0).Rows(ii)("ID_LOG"))
                        strPolterNr = ds_hab.Tables(0).Rows(ii)("POLTNR") & ""
                        strLos = ds_hab.Tables(0).Rows(ii)("LOS") & ""
                        strXMerk = ds_hab.Tables(0).Rows(ii)("COORDINATE1") & ""
                        strYMerk = ds_hab.Tables(0).Rows(ii)("COORDINATE2") & ""
                    End If
                End If
                Select Case lArt
                    ' Single-stem layout in A to L: LOS, BLNR, HA, HS, GKL, STKL, LAENGE, DURCH,
                    ' STK, KUBATUR, ENTRINDUNG and the bark value.
                    Case 1, 5
                        objExcel.Range("A" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("LOS") & ""
                        objExcel.Range("B" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("BLNR") & ""
                        ' KLST adds a prefix to the block number: 2 adds "K", 3 adds "F", and 1
                        ' leaves it unchanged. For example, BLNR 17 on a row with IST_KSTUCK set
                        ' appears as K17.
                        Select Case ds_hab.Tables(0).Rows(ii)("KLST") & ""
                            Case 2
                                objExcel.Range("B" & Trim(Str(Zeile))).Value = "K" & _
                                 objExcel.Range("B" & Trim(Str(Zeile))).Value
                            Case 3
                                objExcel.Range("B" & Trim(Str(Zeile))).Value = "F" & _
                                    objExcel.Range("B" & Trim(Str(Zeile))).Value
                        End Select
                        objExcel.Range("C" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("HA") & ""
                        objExcel.Range("D" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("HS") & ""
                        objExcel.Range("E" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("GKL") & ""
                        objExcel.Range("F" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("STKL") & ""
                        objExcel.Range("F" & Trim(Str(Zeile))).NumberFormat = "@"
                        objExcel.Range("G" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("LAENGE")
                        objExcel.Range("G" & Trim(Str(Zeile))).NumberFormat = "0.0"
                        objExcel.Range("H" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("DURCH")
                        objExcel.Range("I" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("STK")
                        objExcel.Range("J" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("KUBATUR")
                        objExcel.Range("K" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("ENTRINDUNG") & ""
                        ' The bark value is followed by its unit, or the cell is left empty when
                        ' RINDE_WERT is NULL. RINDE_WERT 2 with RINDE_PROZENT 0 shows "2 cm"; with
                        ' RINDE_PROZENT 1 it shows "2 %".
                        objExcel.Range("L" & Trim(Str(Zeile))).Value = IIf(ds_hab.Tables(0).Rows(ii)("RINDE_WERT") & "" = "", "", _
                            ds_hab.Tables(0).Rows(ii)("RINDE_WERT") & " " & ds_hab.Tables(0).Rows(ii)("RINDEPROZENT") & "")

                    Case 2
                        objExcel.Range("A" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("LOS")
                        objExcel.Range("B" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("STK") & ""
                        objExcel.Range("C" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("HA") & ""
                        objExcel.Range("D" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("HS") & ""
                        objExcel.Range("E" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("GKL") & ""
                        objExcel.Range("F" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("LAENGE")
                        objExcel.Range("F" & Trim(Str(Zeile))).NumberFormat = "0.0"
                        objExcel.Range("G" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("MENGE")
                        objExcel.Range("H" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("EINHEIT") & ""
                        If CBool(ds_hab.Tables(0).Rows(ii)("IS_SRM")) = True Then
                            objExcel.Range("I" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("UFAKT_SRM")
                        Else
                            objExcel.Range("I" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("UFAKT_RM")
                        End If
                        objExcel.Range("J" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("KUBATUR")

                    ' Count layout: STK in G, UFAKT_STK (the constant 1 from the query) in H, and
                    ' KUBATUR in I.
                    Case 3
                        objExcel.Range("A" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("LOS") & ""
                        objExcel.Range("B" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("BLNR") & ""
                        objExcel.Range("C" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("HA") & ""
                        objExcel.Range("D" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("HS") & ""
                        objExcel.Range("E" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("GKL") & ""
                        objExcel.Range("F" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("STKL") & ""
                        objExcel.Range("F" & Trim(Str(Zeile))).NumberFormat = "@"
                        objExcel.Range("G" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("STK")
                        objExcel.Range("H" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("UFAKT_STK")
                        objExcel.Range("I" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("KUBATUR")

                    Case 4

                        objExcel.Range("A" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("LOS") & ""
                        objExcel.Range("B" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("BLNR") & ""
                        objExcel.Range("C" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("HA") & ""
                        objExcel.Range("D" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("HS") & ""
                        objExcel.Range("E" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("GKL") & ""
                        objExcel.Range("F" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("STKL") & ""
                        objExcel.Range("F" & Trim(Str(Zeile))).NumberFormat = "@"
                        ' GEWICHT_LUTRO is 0 when the unit has no LUTRO value. In that case the
                        ' atro quantity and factor are written; otherwise the lutro quantity and
                        ' factor.
                        If Not ds_hab.Tables(0).Rows(ii)("GEWICHT_LUTRO") Then
                            objExcel.Range("G" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("KUBATRO")
                            objExcel.Range("H" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("UFAKT_ATO")

                        Else
                            objExcel.Range("G" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("KUBLUTO")
                            objExcel.Range("H" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("UFAKT_LUT")
                        End If
                        objExcel.Range("I" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("KUBATUR")


                    ' Mantel rows: when a row's mantel id differs from lNull, that mantel's
                    ' individual measurements are listed with their own total before the
                    ' extrapolated rows. lNull then holds the id, so later rows of the same mantel
                    ' skip this part.
                    Case 6
                        '''''''''Mantellistenstämme zur Korrektur vorbereiten
                        lMantel = ds_hab.Tables(0).Rows(ii)("ID_MANTEL")
                        If lMantel <> lNull Then
                            ' This check is what the initial 0 in lNull is for. For the first
                            ' group, the layout 8 header was already written when the block
                            ' opened, so the extra subtitle and header are added only for later
                            ' groups.
                            If lNull <> 0 Then
                                Zeile = Zeile + 1


                                k = "A" & Trim(Str(Zeile))
                                ' The subtitle joins LoadString(1040) and LoadString(1801), then
                                ' the layout 8 header is written for the measurement rows.
                                objExcel.Range(k).Value = LoadString(1040) & " " & LoadString(1801)
                                objExcel.Range(k).Font.Bold = True

                                StartSpalte = WriteUeberschrift(8, False, ds_hab.Tables(0).Rows(ii)("einheit"))
                            End If

                            ' The detail query returns all HAB_MANTEL rows whose MANTEL_ID equals
                            ' the current row's mantel id, reached through the current HAB row.
                            ' Species, grade, length and bark come from HAB_MANTEL instead of HAB.
                            SQL_join = "SELECT HAB_LOS_KOPF.LOSNR as LOS, HAB.NUMMER as BLNR, " & vbCr

                            SQL_join = SQL_join & " T_HOLZART.KURZ As HA, T_HOLZSORTE.KURZ As HS, " _
                                & "T_GKL.KURZ As GKL, T_STKL.KURZ As STKL, HAB_MANTEL.LAENGE, " &
                                vbCr
                            SQL_join = SQL_join & " " & vbTab & "HAB_MANTEL.DM As DURCH, HAB_MANTEL.STK as STUCK, " +
                                                    "HAB_MANTEL.KUBATUR, T_RINDENKENNZ.KURZ ENTRINDUNG, " & vbCr

                            SQL_join = SQL_join & " " & vbTab & "CASE T_RINDENKENNZ.RINDE_PROZENT WHEN 1 THEN '%' WHEN 0 THEN " +
                                                    "'cm' ELSE '' END AS RINDEPROZENT, " & vbCr

                            SQL_join = SQL_join & " " & vbTab & "HAB_MANTEL.RINDE_WERT  " & vbCr

                            SQL_join = SQL_join & "FROM HAB "

                            SQL_join = SQL_join &
                "inner join HAB_MANTEL on " &
                "HAB_MANTEL.MANTEL_ID = HAB.HAB_MANTEL_ID "
                            SQL_join = SQL_join & "INNER JOIN HAB_KOPF On HAB_KOPF.ID = HAB.ID_HAB_KOPF "

                            SQL_join = SQL_join & "INNER JOIN T_ERFASSUNGSART On T_ERFASSUNGSART.ID = HAB.ID_T_ERFASSUNGSART "

                            SQL_join = SQL_join & "LEFT JOIN HAB_LOS_KOPF On HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF "
                            SQL_join = SQL_join & "LEFT JOIN T_RINDENKENNZ On T_RINDENKENNZ.ID = HAB_MANTEL.ID_T_RINDENKENNZ "

                            SQL_join = SQL_join & "LEFT JOIN POLTER On POLTER.ID = HAB.ID_POLTER "
                            SQL_join = SQL_join & "LEFT JOIN GEO_POSITION On GEO_POSITION.ID = POLTER.ID_GEO_POSITION "
                            SQL_join = SQL_join & "LEFT JOIN T_HOLZART On T_HOLZART.ID = HAB_MANTEL.ID_T_HOLZART "

                            SQL_join = SQL_join & "LEFT JOIN T_HOLZSORTE On T_HOLZSORTE.ID = HAB_MANTEL.ID_T_HOLZSORTE "
                            SQL_join = SQL_join & "LEFT JOIN T_GKL On T_GKL.ID = HAB_MANTEL.ID_T_GKL "

                            SQL_join = SQL_join & "LEFT JOIN T_STKL On T_STKL.ID = HAB_MANTEL.ID_T_STKL "

                            SQL_join = SQL_join & "LEFT JOIN T_ME On T_ME.ID = HAB.ID_T_ME  "

                            ' Both ids pass through CLng before concatenation, so only numbers
                            ' enter the WHERE text.
                            SQL_join = SQL_join & "WHERE  HAB.HAB_MANTEL_ID = " & CLng(ds_hab.Tables(0).Rows(ii)("ID_MANTEL")) &
                                       " And HAB.ID = " & CLng(ds_hab.Tables(0).Rows(ii)("ID_LOG"))

                            ds_mantel = sql.Execute(SQL_join)
                            ' Each measurement is written in the single-stem columns A to L. XPos
                            ' adds up KUBATUR and ic_Gesamt adds up STUCK for the total row. Zeile
                            ' advances per measurement, and an empty result writes nothing before
                            ' the total.
                            For im = 0 To ds_mantel.Tables(0).Rows.Count - 1

                                objExcel.Range("A" & Trim(Str(Zeile))).Value = ds_mantel.Tables(0).Rows(im)("LOS") & ""
                                objExcel.Range("B" & Trim(Str(Zeile))).Value = ds_mantel.Tables(0).Rows(im)("BLNR") & ""
                                objExcel.Range("C" & Trim(Str(Zeile))).Value = ds_mantel.Tables(0).Rows(im)("HA") & ""
                                objExcel.Range("D" & Trim(Str(Zeile))).Value = ds_mantel.Tables(0).Rows(im)("HS") & ""
                                objExcel.Range("E" & Trim(Str(Zeile))).Value = ds_mantel.Tables(0).Rows(im)("GKL") & ""
                                objExcel.Range("F" & Trim(Str(Zeile))).Value = ds_mantel.Tables(0).Rows(im)("STKL") & ""
                                objExcel.Range("F" & Trim(Str(Zeile))).NumberFormat = "@"
                                objExcel.Range("G" & Trim(Str(Zeile))).Value = ds_mantel.Tables(0).Rows(im)("LAENGE")
                                objExcel.Range("G" & Trim(Str(Zeile))).NumberFormat = "0.0"
                                objExcel.Range("H" & Trim(Str(Zeile))).Value = ds_mantel.Tables(0).Rows(im)("DURCH")
                                objExcel.Range("I" & Trim(Str(Zeile))).Value = ds_mantel.Tables(0).Rows(im)("STUCK")
                                objExcel.Range("J" & Trim(Str(Zeile))).Value = ds_mantel.Tables(0).Rows(im)("KUBATUR")
                                objExcel.Range("K" & Trim(Str(Zeile))).Value = ds_mantel.Tables(0).Rows(im)("ENTRINDUNG") & ""
                                objExcel.Range("L" & Trim(Str(Zeile))).Value = IIf(ds_mantel.Tables(0).Rows(im)("RINDE_WERT") & "" = "", "", _
                                    ds_mantel.Tables(0).Rows(im)("RINDE_WERT") & " " & ds_mantel.Tables(0).Rows(im)("RINDEPROZENT") & "")
                                XPos = XPos + ds_mantel.Tables(0).Rows(im)("KUBATUR")
                                ic_Gesamt = ic_Gesamt + ds_mantel.Tables(0).Rows(im)("STUCK")
                                Zeile = Zeile + 1


                            Next
                            objExcel.Range("A" & Trim(Str(Zeile))).Value = "Gesamt"
                            objExcel.Range("I" & Trim(Str(Zeile))).Value = ic_Gesamt
                            objExcel.Range("J" & Trim(Str(Zeile))).Value = XPos
                            objExcel.Range("A" & Trim(Str(Zeile)) & ": J" & Trim(Str(Zeile))).Font.Bold = True
                            WriteStrichOben("A" & Trim(Str(Zeile)) & ":J" & Trim(Str(Zeile)))
                            Zeile = Zeile + 1

                            ' Marks this mantel as listed. The look-ahead after the row compares
                            ' the next row's id with lNull to decide where the extrapolated total
                            ' goes.
                            lNull = lMantel


                            ' After an empty row come the bold "Mantelvermessung (Hochrechnung)"
                            ' title and the header for type 6; this mantel's HAB rows follow under
                            ' them.
                            Zeile = Zeile + 1

                            objExcel.Range("A" & Trim(Str(Zeile))).Value = "Mantelvermessung (Hochrechnung)"
                            objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                            StartSpalte = WriteUeberschrift(lArt_new, False, ds_hab.Tables(0).Rows(ii)("einheit"))

                            ' The sums start again for the extrapolated rows. strPolterNr is reset
                            ' to "0", so the pile check below writes the pile header again under
                            ' the new header.
                            XPos = 0
                            ic_Gesamt = 0
                            Ypos = 0
                            sc_Gesamt = 0
                            strPolterNr = "0"

                        End If
                        ' Same pile header rule as for the other types. It is repeated here so
                        ' that the reset strPolterNr takes effect after the mantel detail.
                        If lPolterKoordinaten Then
                            If ds_hab.Tables(0).Rows(ii)("POLTNR") & "" <> "0" And _
                            (ds_hab.Tables(0).Rows(ii)("POLTNR") & "" <> strPolterNr _
                                Or (strLos <> ds_hab.Tables(0).Rows(ii)("LOS") & "" And lLosweise = -1) _
                                Or (ds_hab.Tables(0).Rows(ii)("COORDINATE1") & "" <> "" _
                                    And ds_hab.Tables(0).Rows(ii)("COORDINATE1") & "" <> strXMerk) _
                                Or (ds_hab.Tables(0).Rows(ii)("COORDINATE2") & "" <> "" _
                                    And ds_hab.Tables(0).Rows(ii)("COORDINATE2") & "" <> strYMerk)) Then
                                WritePolter(ds_hab.Tables(0).Rows(ii)("POLTNR") & "", ds_hab.Tables(0).Rows(ii)("ID_LOG"))
                                strPolterNr = ds_hab.Tables(0).Rows(ii)("POLTNR") & ""
                                strLos = ds_hab.Tables(0).Rows(ii)("LOS") & ""
                                strXMerk = ds_hab.Tables(0).Rows(ii)("COORDINATE1") & ""
                                strYMerk = ds_hab.Tables(0).Rows(ii)("COORDINATE2") & ""
                            End If
                        End If
                        ' Extrapolated layout A to H: STK in G and KUBATUR in H. Ypos and
                        ' sc_Gesamt add these up for the group's total row. CDbl works on the text
                        ' value, so a NULL KUBATUR or STK raises a conversion error here.
                        objExcel.Range("A" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("LOS") & ""
                        objExcel.Range("B" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("BLNR") & ""
                        objExcel.Range("C" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("HA") & ""
                        objExcel.Range("D" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("HS") & ""
                        objExcel.Range("E" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("GKL") & ""
                        objExcel.Range("F" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("STKL") & ""
                        objExcel.Range("F" & Trim(Str(Zeile))).NumberFormat = "@"
                        objExcel.Range("G" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("STK")
                        objExcel.Range("H" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("KUBATUR")
                        objExcel.Range("H" & Trim(Str(Zeile)) & ":H" & Trim(Str(Zeile))).Select()
                        objExcel.Selection.NumberFormat = strFormat
                        Ypos = Ypos + CDbl(ds_hab.Tables(0).Rows(ii)("KUBATUR") & "")
                        sc_Gesamt = sc_Gesamt + CDbl(ds_hab.Tables(0).Rows(ii)("STK") & "")


                    Case 7
                        objExcel.Range("A" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("LOS") & ""
                        objExcel.Range("B" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("STK") & ""
                        objExcel.Range("C" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("HA") & ""
                        objExcel.Range("D" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("HS") & ""
                        objExcel.Range("E" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("GKL") & ""
                        objExcel.Range("F" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("KUBRM")
                        objExcel.Range("G" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("UFAKT_RM")
                        objExcel.Range("H" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("KUBATUR")
                        objExcel.Range("I" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("KORREKTUR")
                        objExcel.Range("J" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("LAENGE")
                        objExcel.Range("J" & Trim(Str(Zeile))).NumberFormat = "0.0"

                End Select
                ' Extra fields fill column StartSpalte + i on the same row, read under the alias
                ' the SELECT gave them. Entries with an empty name leave their column blank, so
                ' field i stays in column StartSpalte + i.
                For i = 0 To UBound(FEinzeln)
                    If FEinzeln(i).Feldname <> "" Then
                        objExcel.ActiveSheet.cells(Zeile, StartSpalte + i) = _
                              ds_hab.Tables(0).Rows(ii)(FEinzeln(i).Feldname)
                    End If
                Next i

                ' A non-empty remark gets its own row below, with BLNR in B and the
                ' LoadString(2257) label plus the text in C. It is skipped when
                ' lStammbemerkungNichtDrucken is set.
                If ds_hab.Tables(0).Rows(ii)("EINZELSTAMMBEMERKUNG") & "" <> "" And (lStammbemerkungNichtDrucken = False) Then
                    Zeile = Zeile + 1
                    objExcel.Range("B" & Trim(Str(Zeile))).Value = ds_hab.Tables(0).Rows(ii)("BLNR") & ""
                    objExcel.Range("C" & Trim(Str(Zeile))).Value = LoadString(2257) & ": " &
                                                                   ds_hab.Tables(0).Rows(ii)("EINZELSTAMMBEMERKUNG") _
                                                                    & ""
                End If

                ' For type 7 with lHöhen set, a row with a heights header (STAPELLANGE not NULL)
                ' gets a measurement detail below it. The detail has a front section and a back
                ' section, each with lengths and a numbered height grid, then the VOL_C line.
                If (lArt_new = 7 And lHöhen = True) Then
                    If ds_hab.Tables(0).Rows(ii)("STAPELLANGE") & "" <> "" Then

                        ' Header query for this HAB row; only its first result row is read.
                        ' LANG_A_V and LANG_A_H decide whether the front and back sections are
                        ' written, and VOL_C whether the part C line is.
                        SQL_join = "SELECT  HAB_HOEHEN_KOPF.LANG_V, HAB_HOEHEN_KOPF.LANG_A_V, HAB_HOEHEN_KOPF.LANG_B_V, " &
                                   vbCr
                        SQL_join = SQL_join & "                        HAB_HOEHEN_KOPF.LANG_H, HAB_HOEHEN_KOPF.LANG_A_H, " _
                                            & "HAB_HOEHEN_KOPF.LANG_B_H, " &
                                   vbCr
                        SQL_join = SQL_join & "                        HAB_HOEHEN_KOPF.LANG_B_H, " +
                                              "HAB_HOEHEN_KOPF.LANG_B_H, HOEHE_B_V, " +
                                              "HOEHE_B_H, HAB_HOEHEN_KOPF.VOL_C  " & vbCr
                        SQL_join = SQL_join & "FROM HAB " & vbCr
                        SQL_join = SQL_join & "INNER JOIN HAB_KOPF On HAB_KOPF.ID = HAB.ID_HAB_KOPF " & vbCr


                        SQL_join = SQL_join & "Left Join HAB_HOEHEN_HAB on HAB.ID = HAB_HOEHEN_HAB.ID_HAB "
                        SQL_join = SQL_join & "Left Join HAB_HOEHEN_KOPF On HAB_HOEHEN_KOPF.ID = " +
                                              "HAB_HOEHEN_HAB.ID_HAB_HOEHEN_KOPF "
                        SQL_join = SQL_join & "INNER JOIN T_ERFASSUNGSART On T_ERFASSUNGSART.ID = " &
                                              "HAB.ID_T_ERFASSUNGSART " & vbCr
                        SQL_join = SQL_join & "LEFT JOIN HAB_LOS_KOPF On HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF " & vbCr
                        SQL_join = SQL_join & "LEFT JOIN POLTER On POLTER.ID = HAB.ID_POLTER " & vbCr
                        SQL_join = SQL_join & "LEFT JOIN GEO_POSITION On GEO_POSITION.ID = " +
                                              "POLTER.ID_GEO_POSITION " & vbCr

                        SQL_join = SQL_join & "LEFT JOIN T_ME On T_ME.ID = HAB.ID_T_ME  " & vbCr
                        SQL_join = SQL_join & "WHERE HAB.ID = " & CLng(ds_hab.Tables(0).Rows(ii)("ID_LOG"))
                        ds_hoe = sql.Execute(SQL_join)
                        ' Nothing is written when the row yields no header data.
                        If ds_hoe.Tables(0).Rows.Count > 0 Then

                            Zeile = Zeile + 1

                            If ds_hoe.Tables(0).Rows(0)("LANG_A_V") & "" <> "" Then

                                objExcel.Range("B" & Trim(Str(Zeile))).Value = "Vermessung vorne:  "
                                objExcel.Range("B" & Trim(Str(Zeile))).Font.Bold = True
                                Zeile = Zeile + 1

                                ' Labels go in row Zeile and values directly below them, in
                                ' columns B, D, F and H. Each value gets "m" appended, so LANG_V
                                ' 12 shows "12m". The part B length and height pairs are written
                                ' only when present.
                                objExcel.Cells(Zeile, 2) = "Länge gesamt"

                                objExcel.Cells(Zeile + 1, 2) = "" & ds_hoe.Tables(0).Rows(0)("LANG_V") & "m"

                                objExcel.Cells(Zeile, 4) = "Länge Teil A"

                                objExcel.Cells(Zeile + 1, 4) = "" & ds_hoe.Tables(0).Rows(0)("LANG_A_V") & "m"

                                If ds_hoe.Tables(0).Rows(0)("LANG_B_V") & "" <> "" Then

                                    objExcel.Cells(Zeile, 6) = "Länge Teil B"

                                    objExcel.Cells(Zeile + 1, 6) = "" & ds_hoe.Tables(0).Rows(0)("LANG_B_V") & "m"
                                End If
                                If ds_hoe.Tables(0).Rows(0)("HOEHE_B_V") & "" <> "" Then


                                    objExcel.Cells(Zeile, 8) = "Höhe Teil B"

                                    objExcel.Cells(Zeile + 1, 8) = "" & ds_hoe.Tables(0).Rows(0)("HOEHE_B_V") & "m"

                                End If

                                ' Skips the label row and the value row.
                                Zeile = Zeile + 2
                                im = 1
                                iSpalte = 1
                                ' Front heights are the HAB_HOEHEN rows with ist_hinten = 0 for
                                ' this HAB row. They are numbered in the order the query returns
                                ' them.
                                SQL_join = "SELECT  HAB_HOEHEN.HEIGHT " & vbCr
                                SQL_join = SQL_join & "    " & vbCr
                                SQL_join = SQL_join & "   " & vbCr
                                SQL_join = SQL_join & "FROM HAB " & vbCr
                                SQL_join = SQL_join & "INNER JOIN HAB_KOPF On HAB_KOPF.ID = HAB.ID_HAB_KOPF " & vbCr
                                SQL_join = SQL_join & "Left Join HAB_HOEHEN_HAB on HAB.ID = HAB_HOEHEN_HAB.ID_HAB "
                                SQL_join = SQL_join & "Left Join HAB_HOEHEN_KOPF On HAB_HOEHEN_KOPF.ID = " + _
                                                      "HAB_HOEHEN_HAB.ID_HAB_HOEHEN_KOPF "
                                SQL_join = SQL_join & "INNER JOIN HAB_HOEHEN On HAB_HOEHEN.ID_HAB_HOEHEN_KOPF = " + _
                                                       "HAB_HOEHEN_KOPF.ID " & vbCr
                                SQL_join = SQL_join & "INNER JOIN T_ERFASSUNGSART On T_ERFASSUNGSART.ID = " _
                                                      + _
                                                   "HAB.ID_T_ERFASSUNGSART " & vbCr
                                SQL_join = SQL_join & "LEFT JOIN HAB_LOS_KOPF On HAB_LOS_KOPF.ID = " _
                                                      & _
                                                   "HAB.ID_LOS_KOPF " & vbCr
                                SQL_join = SQL_join & "LEFT JOIN POLTER On POLTER.ID = HAB.ID_POLTER " & vbCr
                                SQL_join = SQL_join & "LEFT JOIN GEO_POSITION On GEO_POSITION.ID = POLTER.ID_GEO_POSITION " _
                                                      + vbCr
                                SQL_join = SQL_join & "LEFT JOIN T_ME On T_ME.ID = HAB.ID_T_ME  " & vbCr
                                SQL_join = SQL_join & "WHERE HAB_HOEHEN.ist_hinten = 0 And HAB.ID = " _
                                                      & CLng(ds_hab.Tables(0).Rows(ii)("ID_LOG"))
                                ds_hoehen = sql.Execute(SQL_join)
                                If ds_hoehen.Tables(0).Rows.Count > 0 Then
                                    objExcel.Range("B" & Trim(Str(Zeile))).Value = "Höhen Teil A" _
                                      & " vorne:      "
                                    objExcel.Range("B" & Trim(Str(Zeile))).Font.Bold = True
                                    Zeile = Zeile + 1
                                    ' Height grid: index labels in one row and values in the row
                                    ' below, nine per band, in columns B to J (iSpalte 1 to 9 plus
                                    ' 1). The apostrophe stores the index as text. With 12
                                    ' heights, 1 to 9 fill B to J, Zeile moves on by 2, 10 to 12
                                    ' fill B to D, and Zeile then moves on by 2 more. With exactly
                                    ' 9, the wrap and the final step both add 2.
                                    While im <= ds_hoehen.Tables(0).Rows.Count
                                        objExcel.Cells(Zeile, iSpalte + 1) = "'" & CStr(im)
                                        objExcel.Cells(Zeile + 1, iSpalte + 1) = ds_hoehen.Tables(0).Rows(im - 1)("HEIGHT") & "m"
                                        iSpalte = iSpalte + 1
                                        im = im + 1
                                        If iSpalte > 9 Then
                                            iSpalte = 1
                                            Zeile = Zeile + 2
                                        End If
                                    End While

                                    Zeile = Zeile + 2

                                End If

                            End If
                            ' The back section mirrors the front one, using the _H columns and
                            ' ist_hinten = 1. It starts at the current Zeile, so when the front
                            ' section was written it follows directly below.
                            If ds_hoe.Tables(0).Rows(0)("LANG_A_H") & "" <> "" Then

                                objExcel.Range("B" & Trim(Str(Zeile))).Value = "Vermessung hinten:"
                                objExcel.Range("B" & Trim(Str(Zeile))).Font.Bold = True

                                Zeile = Zeile + 1


                                objExcel.Cells(Zeile, 2) = "Länge gesamt"

                                objExcel.Cells(Zeile + 1, 2) = "" & ds_hoe.Tables(0).Rows(0)("LANG_H") & "m"

                                objExcel.Cells(Zeile, 4) = "Länge Teil A"

                                objExcel.Cells(Zeile + 1, 4) = "" & ds_hoe.Tables(0).Rows(0)("LANG_A_H") & "m"


                                If ds_hoe.Tables(0).Rows(0)("LANG_B_H") & "" <> "" Then


                                    objExcel.Cells(Zeile, 6) = "Länge Teil B"
                                    objExcel.Cells(Zeile + 1, 6) = "" & ds_hoe.Tables(0).Rows(0)("LANG_B_H") & "m"


                                End If
                                If ds_hoe.Tables(0).Rows(0)("HOEHE_B_H") & "" <> "" Then


                                    objExcel.Cells(Zeile, 8) = "Höhe Teil B"
                                    objExcel.Cells(Zeile + 1, 8) = "" & ds_hoe.Tables(0).Rows(0)("HOEHE_B_H") & "m"


                                End If
                                Zeile = Zeile + 2
                                ' im and iSpalte restart, so the back grid is numbered from 1
                                ' again, starting in column B.
                                im = 1
                                iSpalte = 1
                                SQL_join = "SELECT  HAB_HOEHEN.HEIGHT " & vbCr
                                SQL_join = SQL_join & "    " & vbCr
                                SQL_join = SQL_join & "   " & vbCr
                                SQL_join = SQL_join & "FROM HAB " & vbCr
                                SQL_join = SQL_join & "INNER JOIN HAB_KOPF On HAB_KOPF.ID = HAB.ID_HAB_KOPF " & vbCr
                                SQL_join = SQL_join & "Left Join HAB_HOEHEN_HAB on HAB.ID = HAB_HOEHEN_HAB.ID_HAB "
                                SQL_join = SQL_join & "Left Join HAB_HOEHEN_KOPF On HAB_HOEHEN_KOPF.ID = " + _
                                                      "HAB_HOEHEN_HAB.ID_HAB_HOEHEN_KOPF "

                                SQL_join = SQL_join & "INNER JOIN HAB_HOEHEN On HAB_HOEHEN.ID_HAB_HOEHEN_KOPF = " + _
                                                       "HAB_HOEHEN_KOPF.ID " & vbCr
                                SQL_join = SQL_join & "INNER JOIN T_ERFASSUNGSART On T_ERFASSUNGSART.ID = " _
                                                      + _
                                                   "HAB.ID_T_ERFASSUNGSART " & vbCr
                                SQL_join = SQL_join & "LEFT JOIN HAB_LOS_KOPF On HAB_LOS_KOPF.ID = " _
                                                      & _
                                                   "HAB.ID_LOS_KOPF " & vbCr
                                SQL_join = SQL_join & "LEFT JOIN POLTER On POLTER.ID = HAB.ID_POLTER " & vbCr
                                SQL_join = SQL_join & "LEFT JOIN GEO_POSITION On GEO_POSITION.ID = POLTER.ID_GEO_POSITION " _
                                                      + vbCr
                                SQL_join = SQL_join & "LEFT JOIN T_ME On T_ME.ID = HAB.ID_T_ME  " & vbCr
                                ' Back heights for the same HAB row: same joins as the front
                                ' query, only ist_hinten differs.
                                SQL_join = SQL_join & "WHERE HAB_HOEHEN.ist_hinten = 1 AND HAB.ID = " _
                                                      & CLng(ds_hab.Tables(0).Rows(ii)("ID_LOG"))
                                ds_hoehen = sql.Execute(SQL_join)
                                If ds_hoehen.Tables(0).Rows.Count > 0 Then
                                    objExcel.Range("B" & Trim(Str(Zeile))).Value = "Höhen Teil A" _
                                      & " hinten:"
                                    objExcel.Range("B" & Trim(Str(Zeile))).Font.Bold = True
                                    Zeile = Zeile + 1
                                    While im <= ds_hoehen.Tables(0).Rows.Count
                                        objExcel.Cells(Zeile, iSpalte + 1) = "'" & CStr(im)
                                        objExcel.Cells(Zeile + 1, iSpalte + 1) = ds_hoehen.Tables(0).Rows(im - 1)("HEIGHT") & "m"
                                        iSpalte = iSpalte + 1
                                        im = im + 1
                                        If iSpalte > 9 Then
                                            iSpalte = 1
                                            Zeile = Zeile + 2
                                        End If
                                    End While

                                    Zeile = Zeile + 2
                                End If
                            End If
                            ' Part C: a bold title, then VOL_C with " Rm" appended on the next
                            ' row.
                            If ds_hoe.Tables(0).Rows(0)("VOL_C") & "" <> "" Then

                                objExcel.Range("B" & Trim(Str(Zeile))).Value = "Unterlagen Teil C:"
                                objExcel.Range("B" & Trim(Str(Zeile))).Font.Bold = True

                                Zeile = Zeile + 1

                                objExcel.Range("B" & Trim(Str(Zeile))).Value = ds_hoe.Tables(0).Rows(0)("VOL_C") & " Rm"
                                Zeile = Zeile + 1

                            End If

                            ' Two empty rows separate the height detail from the next record.
                            Zeile = Zeile + 2
                        Else

                        End If
                    End If

                End If

                ' After a type 6 row, the next row's mantel id is read by stepping ii forward and
                ' then back, so the row counter is unchanged. Past the last row, -1 is compared
                ' instead, which closes the group at the end of the data.
                If lArt_new = 6 Then
                    ii = ii + 1
                    If ii < ds_hab.Tables(0).Rows.Count Then
                        lMantel = ds_hab.Tables(0).Rows(ii)("ID_MANTEL") & ""

                        ii = ii - 1
                    Else
                        lMantel = -1
                        ii = ii - 1
                    End If

                    ' If the next row has another mantel id, or there is no next row, the group
                    ' closes with its total: the piece sum in G and the volume sum in H, set in
                    ' bold, with WriteStrichOben applied across A to H. For example, three rows of
                    ' mantel 5 followed by a row of mantel 9 get one total row, after the third.
                    If lMantel <> lNull Then

                        Zeile = Zeile + 1

                        objExcel.Range("A" & Trim(Str(Zeile))).Value = "Gesamt"
                        objExcel.Range("G" & Trim(Str(Zeile))).Value = sc_Gesamt
                        objExcel.Range("H" & Trim(Str(Zeile))).Value = Ypos
                        objExcel.Range("H" & Trim(Str(Zeile)) & ":H" & Trim(Str(Zeile))).Select()
                        objExcel.Selection.NumberFormat = strFormat
                        objExcel.Range("A" & Trim(Str(Zeile)) & ":H" & Trim(Str(Zeile))).Font.Bold = True
                        WriteStrichOben("A" & Trim(Str(Zeile)) & ":H" & Trim(Str(Zeile)))
                        Zeile = Zeile + 1

                    End If

                End If
                ' The row is consumed only here, in the writing branch, and Zeile moves to the
                ' next free row.
                ii = ii + 1

                Zeile = Zeile + 1

            End If
        End While
        ' The last block has no following type change, so it gets the same closing formats here,
        ' over rows nbuchzahl to Zeile - 1.
        Select Case lArt
            Case 1, 5
                objExcel.Range("G" & Trim(Str(nbuchzahl)) & ":G" & Trim(Str(Zeile - 1))).Select
                objExcel.Selection.NumberFormat = "0.0"
                objExcel.Range("J" & Trim(Str(nbuchzahl)) & ":J" & Trim(Str(Zeile - 1))).Select
                objExcel.Selection.NumberFormat = strFormat
                objExcel.Range("B" & Trim(Str(nbuchzahl)) & ":B" & Trim(Str(Zeile - 1))).Select
                objExcel.Selection.HorizontalAlignment = Excel.Constants.xlRight
            Case 2
                objExcel.Range("F" & Trim(Str(nbuchzahl)) & ":F" & Trim(Str(Zeile - 1))).Select
                objExcel.Selection.NumberFormat = "0.0"
                objExcel.Range("G" & Trim(Str(nbuchzahl)) & ":G" & Trim(Str(Zeile - 1))).Select
                objExcel.Selection.NumberFormat = "0.000"
                objExcel.Range("I" & Trim(Str(nbuchzahl)) & ":I" & Trim(Str(Zeile - 1))).Select
                objExcel.Selection.NumberFormat = "0.000"
                objExcel.Range("J" & Trim(Str(nbuchzahl)) & ":J" & Trim(Str(Zeile - 1))).Select
                objExcel.Selection.NumberFormat = strFormat
            Case 3

                objExcel.Range("G" & Trim(Str(nbuchzahl)) & ":I" & Trim(Str(Zeile - 1))).Select
                objExcel.Selection.NumberFormat = "0.00"
                objExcel.Range("I" & Trim(Str(nbuchzahl)) & ":I" & Trim(Str(Zeile - 1))).Select
                objExcel.Selection.NumberFormat = strFormat

            Case 4

                objExcel.Range("G" & Trim(Str(nbuchzahl)) & ":I" & Trim(Str(Zeile - 1))).Select
                objExcel.Selection.NumberFormat = "0.000"
                objExcel.Range("I" & Trim(Str(nbuchzahl)) & ":I" & Trim(Str(Zeile - 1))).Select
                objExcel.Selection.NumberFormat = strFormat

            Case 6
                objExcel.Range("J" & Trim(Str(nbuchzahl)) & ":J" & Trim(Str(Zeile - 1))).Select
                objExcel.Selection.NumberFormat = strFormat


            Case 7
                objExcel.Range("F" & Trim(Str(nbuchzahl)) & ":H" & Trim(Str(Zeile - 1))).Select
                objExcel.Selection.NumberFormat = "0.00"
                objExcel.Range("H" & Trim(Str(nbuchzahl)) & ":H" & Trim(Str(Zeile - 1))).Select
                objExcel.Selection.NumberFormat = strFormat

        End Select
        ' Extra-field formats are applied once more at the final row, using the StartSpalte of the
        ' last header written.
        For i = 0 To UBound(FEinzeln)
            If FEinzeln(i).Form <> "" Then
                objExcel.ActiveSheet.cells(Zeile, StartSpalte + i).Select
                objExcel.Selection.NumberFormat = FEinzeln(i).Form
            End If
        Next i
        ' Auto-fits a column range that runs from K to a letter derived from the number of extra
        ' fields. Chr(75) is "K", so UBound(FEinzeln) = 3 gives Chr(77) and the range "K:M".
        objExcel.Columns("K:" & Chr(75 + UBound(FEinzeln) - 1)).Select
        objExcel.Range("K85").Activate
        objExcel.Selection.Columns.AutoFit
    End Sub

End Class
