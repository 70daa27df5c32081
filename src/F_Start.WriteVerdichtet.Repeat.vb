' Writes a condensed summary block into the Excel sheet reached through objExcel, starting two
' rows below the shared row cursor Zeile and leaving Zeile past the last line written. One grouped
' SQL query over HAB is run through sql.Execute, and its rows are walked in order and split into
' blocks by the numeric DSART code derived from the capture type. Each block gets a bold heading,
' a header from WriteUebVerd, one line per result row, and a bold "Gesamt" line with rules,
' optional percent formulas and an optional DMSZ average. WriteZsRund or WriteZsSchicht is called
' before every row and before every total, and the form-level Zs* sums and Val* texts are reset
' per block and updated after each row.
Partial Public Class F_Start
    Inherits System.Windows.Forms.Form

#Region "Verdichtete Auswertung"
    ''' <summary>
    ''' Every cell address is built from the form-level Zeile at the moment of writing, so any call
    ''' made here that changes Zeile shifts every line written after it.
    ''' </summary>
    Private Sub WriteVerdichtet()

        Dim lText As String
        Dim lRow As String
        Dim lStr As String = ""
        Dim lStrHA As String = ""
        Dim lStart As Double
        Dim lVal As String
        ' Loop counter for the percent formulas, which run from the row after lStart through the
        ' total row.
        Dim lCount1 As Long

        ' Block totals: piece count, KUB volume and MENGE amount; ldmszges sums DMSZ, and
        ' lDmszZeile holds the DMSZ per KUB ratio of the current row.
        Dim lstk As Double
        Dim lrm As Double
        Dim lfm As Double
        Dim lDmszZeile As Double
        Dim ldmszges As Double

        ' Skipping two rows leaves one empty row between earlier output and the section title.
        Zeile = Zeile + 2
        lText = "A" & Trim(Str(Zeile))
        objExcel(lText).Value = LoadString(1802) ' "Verdichtete Auswertung"
        objExcel(lText).Font.Bold = True
        Zeile = Zeile + 1

        'Where-Ausdruck
        Dim lWhere = strWhere

        ' The same name expression chosen here appears in SELECT, GROUP BY and ORDER BY, so the
        ' flag must be read once and the three clauses kept equal for the grouped query to be
        ' valid.
        If lHolzsorteLangBeiVerdichtung Then
            lStr = "T_HOLZSORTE.LANG"
        Else
            lStr = "T_HOLZSORTE.KURZ"
        End If
        If lHolzArtLangBeiVerdichtung Then
            lStrHA = "T_HOLZART.LANG"
        Else
            lStrHA = "T_HOLZART.KURZ"
        End If
        ' Each capture type is mapped to a code string; any type not listed falls to '5', the same
        ' code as SUMMEN, so such rows are laid out like summed entries.
        lText = "SELECT case when T_ERFASSUNGSART.TYP = 'EINZEL' then '1' " +
                "when T_ERFASSUNGSART.TYP = 'SCHICHT' then '2' " +
                "when T_ERFASSUNGSART.TYP = 'GEWICHT' then '4' "
        lText = lText + "	when T_ERFASSUNGSART.TYP = 'SUMMEN' then '5' " +
                "when T_ERFASSUNGSART.TYP = 'MANTEL' then '6' " +
                "when T_ERFASSUNGSART.TYP = 'HOEHEN' then '7' " +
                " else '5' end as DSART, "
        lText = lText + " T_ERFASSUNGSART.LANG AS DSART_NAME, "
        lText = lText & " " & lStrHA & " HA, " & lStr & " HS, T_GKL.KURZ as GKL, T_STKL.KURZ STKL, T_ME.KURZ MENGENEINHEIT, "
        ' ISNULL turns missing piece and volume sums into 0, while RM and MENGE can still come
        ' back as NULL and are checked by the row code below.
        lText = lText + " ISNULL(SUM(HAB.STK),0) AS SUMSTK, ISNULL(SUM(HAB.KUBATUR),0) AS KUB, "
        lText = lText + "SUM(HAB.MENGE_RM) AS RM, SUM(HAB.MENGE) as MENGE, 0 AS DMSZ "

        lText = lText + "FROM HAB "
        lText = lText + "INNER JOIN HAB_KOPF ON HAB_KOPF.ID = HAB.ID_HAB_KOPF "
        lText = lText + "INNER JOIN T_ERFASSUNGSART ON T_ERFASSUNGSART.ID = HAB.ID_T_ERFASSUNGSART "
        lText = lText + "LEFT JOIN HAB_LOS_KOPF ON HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF "
        lText = lText & "LEFT JOIN POLTER ON POLTER.ID = HAB.ID_POLTER "
        lText = lText & "LEFT JOIN T_HOLZART ON T_HOLZART.ID = HAB.ID_T_HOLZART "
        lText = lText & "LEFT JOIN T_HOLZSORTE ON T_HOLZSORTE.ID = HAB.ID_T_HOLZSORTE "
        lText = lText & "LEFT JOIN T_GKL ON T_GKL.ID = HAB.ID_T_GKL "
        lText = lText & "LEFT JOIN T_STKL ON T_STKL.ID = HAB.ID_T_STKL "
        lText = lText + "LEFT JOIN T_ME on T_ME.ID = HAB.ID_T_ME  "
        ' strJoin and lWhere are appended as text; strJoin must begin with a space or a join
        ' keyword, because the preceding fragment ends with spaces before it.
        lText = lText & strJoin

        lText = lText & "WHERE " & lWhere & " "

        ' Grouping also on HAB.ID_T_ME gives separate rows for units that share a short name but
        ' differ by ID.
        lText = lText & "GROUP BY T_ERFASSUNGSART.TYP, T_ERFASSUNGSART.LANG, " & lStrHA & ", " & lStr & ", T_GKL.KURZ, T_STKL.KURZ, HAB.ID_T_ME, T_ME.KURZ "

        ' Ordering by TYP first keeps all rows of one capture type together, which the loop needs
        ' because it starts a new block whenever the DSART code differs from the previous row's.
        lText = lText & "ORDER BY T_ERFASSUNGSART.TYP, T_ERFASSUNGSART.LANG, " & lStrHA & ", " & lStr & ", T_GKL.KURZ, T_STKL.KURZ, HAB.ID_T_ME, T_ME.KURZ "

        Dim ds As DataSet
        ds = sql.Execute(lText)

        ' Subtotal fields are cleared before the first row; they are reset again at every block
        ' change.
        ZsKHa = 0
        ZsKHs = 0
        ZsKGkl = 0
        ZsMHa = 0
        ZsMHs = 0
        ZsMGkl = 0
        ZsSHa = 0
        ZsSHs = 0
        ZsSGkl = 0
        ZsRHa = 0
        ZsRHs = 0

        lstk = 0
        lrm = 0
        lfm = 0
        lDmszZeile = 0
        ldmszges = 0

        ValHa = ""
        ValHs = ""
        ValGkl = ""

        ' This start value is replaced when the first row opens its block, because every row goes
        ' through the block-change branch first.
        lStart = Zeile

        'Startart checken
        Dim lDSArt = 0
        ' True until the first data row of a block has been written; it is handed to the subtotal
        ' writers so they can tell the block's first row apart.
        Dim lNtitel As Boolean = True

        Dim lCount As Integer = 0
        ' lCount only advances in the Else branch, so a row that starts a new block is seen twice:
        ' first to close the old block and write the heading, then, now that lDSArt matches, as a
        ' data line.
        Do While lCount <= ds.Tables(0).Rows.Count - 1

            ' Late-bound comparison of the code string with the Integer lDSArt; for example "2"
            ' against 1 counts as a change, "2" against 2 does not.
            If ds.Tables(0).Rows(lCount)("DSART").ToString <> lDSArt Then
                ' Closes the block that just ended, using the layout of its code and not that of
                ' the new row.
                Select Case lDSArt
                    Case 1, 3, 4, 5, 6
                        'Finialisierung der Zwischensumme
                        Call WriteZsRund(ds.Tables(0).Rows(lCount), lNtitel, True)
                        objExcel("A" & Trim(Str(Zeile))).Value = "Gesamt"
                        objExcel("G" & Trim(Str(Zeile))).Value = lstk
                        objExcel("H" & Trim(Str(Zeile))).Value = lrm

                        If lProzent Then
                            objExcel("A" & Trim(Str(Zeile)), "I" & Trim(Str(Zeile))).Font.Bold = True
                            lRow = "A" & Trim(Str(Zeile)) & ":I" & Trim(Str(Zeile))
                            If lDMSZ Then
                                objExcel("A" & Trim(Str(Zeile)), "J" & Trim(Str(Zeile))).Font.Bold = True
                                lRow = "A" & Trim(Str(Zeile)) & ":J" & Trim(Str(Zeile))
                                ' The block's DMSZ average is the DMSZ sum over the KUB sum; the
                                ' guard leaves the cell empty when the block's volume totals 0.
                                If lrm <> 0 Then objExcel("J" & Trim(Str(Zeile))).Value = ldmszges / lrm
                            End If
                        Else
                            If lDMSZ Then
                                objExcel("A" & Trim(Str(Zeile)), "I" & Trim(Str(Zeile))).Font.Bold = True
                                lRow = "A" & Trim(Str(Zeile)) & ":I" & Trim(Str(Zeile))
                                If lrm <> 0 Then objExcel("I" & Trim(Str(Zeile))).Value = ldmszges / lrm
                            Else
                                objExcel("A" & Trim(Str(Zeile)), "H" & Trim(Str(Zeile))).Font.Bold = True
                                lRow = "A" & Trim(Str(Zeile)) & ":H" & Trim(Str(Zeile))
                            End If
                        End If
                        Call WriteStrichObenUnten(lRow)
                        If lProzent Then
                            ' Each line from the block's first data row through the total row gets
                            ' its volume divided by the total's volume, e.g. lStart 10 and Zeile
                            ' 14 give =H11/ H14 through =H14/ H14, the total line showing 100%.
                            For lCount1 = lStart + 1 To Zeile
                                lVal = "=H" & Trim(Str(lCount1)) & "/ H" & Trim(Str(Zeile))
                                objExcel("I" & Trim(Str(lCount1))).Formula = lVal
                                objExcel("I" & Trim(Str(lCount1))).NumberFormat = "0.0%"
                            Next
                        End If

                        ' Zeile moves past the total line first, so Zeile - 1 in the range formats
                        ' below points at that total line.
                        Zeile = Zeile + 1

                        If lProzent And lDMSZ Then
                            ' Number formats are set by selecting the range and then formatting
                            ' objExcel.Selection, so each Select must come just before its format
                            ' line.
                            objExcel("J" & Trim(Str(lStart)) & ":J" & Trim(Str(Zeile - 1))).Select()
                            objExcel.Selection.NumberFormat = "0.00"
                        End If
                        If lProzent = False And lDMSZ Then
                            objExcel("I" & Trim(Str(lStart)) & ":I" & Trim(Str(Zeile - 1))).Select()
                            objExcel.Selection.NumberFormat = "0.00"
                        End If
                        objExcel("H" & Trim(Str(lStart)) & ":H" & Trim(Str(Zeile - 1))).Select()
                        objExcel.Selection.NumberFormat = strFormat
                    Case 2, 7
                        Call WriteZsSchicht(ds.Tables(0).Rows(lCount), lNtitel, True)
                        objExcel("A" & Trim(Str(Zeile))).Value = "Gesamt"
                        ' D and E are merged so the piece count, written as text with a label,
                        ' spans both cells.
                        objExcel("D" & Trim(Str(Zeile)) & ":E" & Trim(Str(Zeile))).Merge()
                        objExcel("D" & Trim(Str(Zeile))).Value = "Stück: " & lstk
                        objExcel("F" & Trim(Str(Zeile))).Value = lfm
                        objExcel("H" & Trim(Str(Zeile))).Value = lrm

                        If lProzent Then
                            objExcel("A" & Trim(Str(Zeile)), "I" & Trim(Str(Zeile))).Font.Bold = True
                            lRow = "A" & Trim(Str(Zeile)) & ":I" & Trim(Str(Zeile))
                            If lDMSZ Then
                                objExcel("A" & Trim(Str(Zeile)), "J" & Trim(Str(Zeile))).Font.Bold = True
                                lRow = "A" & Trim(Str(Zeile)) & ":J" & Trim(Str(Zeile))
                            End If
                        Else
                            If lDMSZ Then
                                objExcel("A" & Trim(Str(Zeile)), "I" & Trim(Str(Zeile))).Font.Bold = True
                                lRow = "A" & Trim(Str(Zeile)) & ":I" & Trim(Str(Zeile))
                            Else
                                objExcel("A" & Trim(Str(Zeile)), "H" & Trim(Str(Zeile))).Font.Bold = True
                                lRow = "A" & Trim(Str(Zeile)) & ":H" & Trim(Str(Zeile))
                            End If
                        End If
                        Call WriteStrichObenUnten(lRow)
                        If lProzent Then
                            For lCount1 = lStart + 1 To Zeile
                                lVal = "=H" & Trim(Str(lCount1)) & "/ H" & Trim(Str(Zeile))
                                objExcel("I" & Trim(Str(lCount1))).Formula = lVal
                                objExcel("I" & Trim(Str(lCount1))).NumberFormat = "0.0%"
                            Next
                        End If
                        Zeile = Zeile + 1
                        ' G:H first gets three decimals, then H is overwritten with strFormat;
                        ' reversing the two steps would leave H with three decimals.
                        objExcel("G" & Trim(Str(lStart)) & ":H" & Trim(Str(Zeile - 1))).Select()

                        objExcel.Selection.NumberFormat = "0.000"
                        objExcel("H" & Trim(Str(lStart)) & ":H" & Trim(Str(Zeile - 1))).Select()
                        objExcel.Selection.NumberFormat = strFormat
                End Select
                ' Called before lDSArt takes the new code, so statistics are written for the block
                ' just closed; on the first row this passes 0.
                If lStatistik Then Call WriteStatistik(lDSArt)
                Zeile = Zeile + 1
                lRow = "A" & Trim(Str(Zeile))
                ' The heading of the new block is the capture type's long name from the row that
                ' triggered the change.
                objExcel(lRow).Value = ds.Tables(0).Rows(lCount)("DSART_NAME")
                objExcel(lRow).Font.Bold = True

                lDSArt = CInt(ds.Tables(0).Rows(lCount)("DSART"))

                ' The header layout is chosen by the new row's DSART code, the same value stored
                ' in lDSArt just above.
                Call WriteUebVerd(CInt(ds.Tables(0).Rows(lCount)("DSART")))

                ' lStart + 1 then equals the Zeile value right after the header, where this
                ' block's first line goes, and starts the percent formula range.
                lStart = Zeile - 1

                ' All block sums and carried names start fresh, so totals and subtotals of the new
                ' block never include rows of the previous one.
                ZsKHa = 0
                ZsKHs = 0
                ZsKGkl = 0
                ZsMHa = 0
                ZsMHs = 0
                ZsMGkl = 0
                ZsSHa = 0
                ZsSHs = 0
                ZsSGkl = 0
                ZsRHa = 0
                ZsRHs = 0

                lstk = 0
                lrm = 0
                lfm = 0
                ValHa = ""
                ValHs = ""
                ValGkl = ""

                lstk = 0
                lrm = 0
                lfm = 0
                ldmszges = 0
                lNtitel = True

            Else
                ' Cases compare the DSART string with numbers by late binding, so "1" selects Case
                ' 1.
                Select Case ds.Tables(0).Rows(lCount)("DSART")
                    Case 1, 3, 4, 5, 6
                        ' The subtotal writer runs before this row's values reach the Zs* fields,
                        ' so it only sees sums of earlier rows in the block.
                        Call WriteZsRund(ds.Tables(0).Rows(lCount), lNtitel, False)
                        ' A DBNull field gives an empty string from ToString, so NULL names,
                        ' classes and sums leave their cells blank.
                        If Not String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("HA").ToString) Then _
                                objExcel("A" & Trim(Str(Zeile))).Value = ds.Tables(0).Rows(lCount)("HA")
                        If Not String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("HS").ToString) Then _
                                objExcel("C" & Trim(Str(Zeile))).Value = ds.Tables(0).Rows(lCount)("HS")
                        If Not String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("GKL").ToString) Then _
                                objExcel("E" & Trim(Str(Zeile))).Value = ds.Tables(0).Rows(lCount)("GKL")
                        If Not String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("STKL").ToString) Then
                            objExcel("F" & Trim(Str(Zeile))).Value = ds.Tables(0).Rows(lCount)("STKL")
                            ' "@" is Excel's text format, applied to the class cell after its
                            ' value is set.
                            objExcel("F" & Trim(Str(Zeile))).NumberFormat = "@"
                        End If
                        If Not String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("SUMSTK").ToString) Then objExcel("G" & Trim(Str(Zeile))).Value = ds.Tables(0).Rows(lCount)("SUMSTK")
                        If Not String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("KUB").ToString) Then
                            objExcel("H" & Trim(Str(Zeile))).Value = ds.Tables(0).Rows(lCount)("KUB")
                        End If
                        If lDMSZ Then
                            lDmszZeile = 0
                            ' A row ratio needs both KUB and DMSZ; the test on KUB <> 0 below
                            ' guards the division, e.g. DMSZ 12 and KUB 4 give 3.
                            If Not String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("KUB").ToString) And Not String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("DMSZ").ToString) Then
                                If ds.Tables(0).Rows(lCount)("KUB") <> 0 Then
                                    lDmszZeile = ds.Tables(0).Rows(lCount)("DMSZ") / ds.Tables(0).Rows(lCount)("KUB")
                                End If
                            End If
                            If lProzent Then
                                ' Only ratios above 0 are written, so rows with no DMSZ or no
                                ' volume leave the cell empty.
                                If lDmszZeile > 0 Then
                                    objExcel("J" & Trim(Str(Zeile))).Value = lDmszZeile
                                End If
                            Else
                                If lDmszZeile > 0 Then
                                    objExcel("I" & Trim(Str(Zeile))).Value = lDmszZeile
                                End If
                            End If
                        End If

                        ' Each of KUB, DMSZ and SUMSTK is added to three running sums that are
                        ' only cleared at a block change, with NULL counted as 0.
                        ZsKHa = ZsKHa + IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("KUB").ToString), 0, CDbl(ds.Tables(0).Rows(lCount)("KUB")))
                        ZsKHs = ZsKHs + IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("KUB").ToString), 0, CDbl(ds.Tables(0).Rows(lCount)("KUB")))
                        ZsKGkl = ZsKGkl + IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("KUB").ToString), 0, CDbl(ds.Tables(0).Rows(lCount)("KUB")))
                        ZsMHa = ZsMHa + IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("DMSZ").ToString), 0, CDbl(ds.Tables(0).Rows(lCount)("DMSZ")))
                        ZsMHs = ZsMHs + IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("DMSZ").ToString), 0, CDbl(ds.Tables(0).Rows(lCount)("DMSZ")))
                        ZsMGkl = ZsMGkl + IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("DMSZ").ToString), 0, CDbl(ds.Tables(0).Rows(lCount)("DMSZ")))
                        ZsSHa = ZsSHa + IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("SUMSTK").ToString), 0, ds.Tables(0).Rows(lCount)("SUMSTK"))
                        ZsSHs = ZsSHs + IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("SUMSTK").ToString), 0, ds.Tables(0).Rows(lCount)("SUMSTK"))
                        ZsSGkl = ZsSGkl + IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("SUMSTK").ToString), 0, ds.Tables(0).Rows(lCount)("SUMSTK"))
                        ' ValHa, ValHs and ValGkl keep the trimmed names of the last written row,
                        ' for the next subtotal writer call to compare against.
                        ValHa = IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("HA").ToString), "", Trim(ds.Tables(0).Rows(lCount)("HA") & ""))
                        ValHs = IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("HS").ToString), "", Trim(ds.Tables(0).Rows(lCount)("HS") & ""))
                        ValGkl = IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("GKL").ToString), "", Trim(ds.Tables(0).Rows(lCount)("GKL") & ""))
                        ' Block totals for the "Gesamt" line; the percent formulas and DMSZ
                        ' average use lrm, the KUB sum.
                        lstk = lstk + IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("SUMSTK").ToString), 0, ds.Tables(0).Rows(lCount)("SUMSTK"))
                        lrm = lrm + IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("KUB").ToString), 0, ds.Tables(0).Rows(lCount)("KUB"))
                        ldmszges = ldmszges + IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("DMSZ").ToString), 0, ds.Tables(0).Rows(lCount)("DMSZ"))
                        ' From here on the subtotal writer is told the block already has a data
                        ' row.
                        lNtitel = False

                    Case 2, 7
                        ' Layered and height entries also show MENGE with its unit in F and G, and
                        ' carry MENGE in the R sums and in lfm.
                        Call WriteZsSchicht(ds.Tables(0).Rows(lCount), lNtitel, False)

                        If Not String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("HA").ToString) Then _
                                objExcel("A" & Trim(Str(Zeile))).Value = ds.Tables(0).Rows(lCount)("HA")
                        If Not String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("HS").ToString) Then _
                                objExcel("C" & Trim(Str(Zeile))).Value = ds.Tables(0).Rows(lCount)("HS")
                        If Not String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("GKL").ToString) Then _
                                objExcel("E" & Trim(Str(Zeile))).Value = ds.Tables(0).Rows(lCount)("GKL")
                        If Not String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("MENGE").ToString) Then _
                                objExcel("F" & Trim(Str(Zeile))).Value = ds.Tables(0).Rows(lCount)("MENGE")
                        If Not String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("MENGENEINHEIT").ToString) Then _
                                objExcel("G" & Trim(Str(Zeile))).Value = ds.Tables(0).Rows(lCount)("MENGENEINHEIT")

                        If Not String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("KUB").ToString) Then
                            objExcel("H" & Trim(Str(Zeile))).Value = ds.Tables(0).Rows(lCount)("KUB")
                        End If

                        If lDMSZ Then
                            lDmszZeile = 0
                            If Not String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("KUB").ToString) And Not String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("DMSZ").ToString) Then
                                If ds.Tables(0).Rows(lCount)("KUB") <> 0 Then
                                    lDmszZeile = ds.Tables(0).Rows(lCount)("DMSZ") / ds.Tables(0).Rows(lCount)("KUB")
                                End If
                            End If
                            If lProzent Then
                                If lDmszZeile > 0 Then
                                    objExcel("J" & Trim(Str(Zeile))).Value = lDmszZeile
                                End If
                            Else
                                If lDmszZeile > 0 Then
                                    objExcel("I" & Trim(Str(Zeile))).Value = lDmszZeile
                                End If
                            End If
                        End If

                        ZsKHa = ZsKHa + IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("KUB").ToString), 0, ds.Tables(0).Rows(lCount)("KUB"))
                        ZsKHs = ZsKHs + IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("KUB").ToString), 0, ds.Tables(0).Rows(lCount)("KUB"))
                        ZsMHa = ZsMHa + IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("DMSZ").ToString), 0, ds.Tables(0).Rows(lCount)("DMSZ"))
                        ZsMHs = ZsMHs + IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("DMSZ").ToString), 0, ds.Tables(0).Rows(lCount)("DMSZ"))
                        ZsRHa = ZsRHa + IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("MENGE").ToString), 0, ds.Tables(0).Rows(lCount)("MENGE"))
                        ZsRHs = ZsRHs + IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("MENGE").ToString), 0, ds.Tables(0).Rows(lCount)("MENGE"))
                        ZsSHa = ZsSHa + IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("SUMSTK").ToString), 0, ds.Tables(0).Rows(lCount)("SUMSTK"))
                        ZsSHs = ZsSHs + IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("SUMSTK").ToString), 0, ds.Tables(0).Rows(lCount)("SUMSTK"))
                        ValHa = IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("HA").ToString), "", Trim(ds.Tables(0).Rows(lCount)("HA").ToString))
                        ValHs = IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("HS").ToString), "", Trim(ds.Tables(0).Rows(lCount)("HS").ToString))

                        lrm = lrm + IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("KUB").ToString), 0, ds.Tables(0).Rows(lCount)("KUB"))
                        lfm = lfm + IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("MENGE").ToString), 0, ds.Tables(0).Rows(lCount)("MENGE"))
                        lstk = lstk + IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("SUMSTK").ToString), 0, ds.Tables(0).Rows(lCount)("SUMSTK"))
                        ldmszges = ldmszges + IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(lCount)("DMSZ").ToString), 0, ds.Tables(0).Rows(lCount)("DMSZ"))
                        lNtitel = False
                End Select

                ' Only a row written as data advances both the sheet row and the result row.
                Zeile = Zeile + 1
                lCount = lCount + 1
            End If

        Loop

        ' The loop only closes a block when the next one starts, so the last block is closed here;
        ' with no result rows lDSArt stays 0, no Case matches and the last-row lookups are never
        ' reached.
        Select Case lDSArt
            Case 1, 3, 4, 5, 6
                ' Row Count - 1 is the last result row, which here stands in the place of a row
                ' that starts a next block.
                Call WriteZsRund(ds.Tables(0).Rows(ds.Tables(0).Rows.Count - 1), lNtitel, True)
                objExcel("A" & Trim(Str(Zeile))).Value = LoadString(2233)  ' "Gesamt"
                objExcel("G" & Trim(Str(Zeile))).Value = lstk
                objExcel("H" & Trim(Str(Zeile))).Value = lrm
                If lProzent Then
                    objExcel("A" & Trim(Str(Zeile)), "I" & Trim(Str(Zeile))).Font.Bold = True
                    lRow = "A" & Trim(Str(Zeile)) & ":I" & Trim(Str(Zeile))
                    If lDMSZ Then
                        objExcel("A" & Trim(Str(Zeile)), "J" & Trim(Str(Zeile))).Font.Bold = True
                        lRow = "A" & Trim(Str(Zeile)) & ":J" & Trim(Str(Zeile))
                    End If
                Else
                    If lDMSZ Then
                        objExcel("A" & Trim(Str(Zeile)), "I" & Trim(Str(Zeile))).Font.Bold = True
                        lRow = "A" & Trim(Str(Zeile)) & ":I" & Trim(Str(Zeile))
                    Else
                        objExcel("A" & Trim(Str(Zeile)), "H" & Trim(Str(Zeile))).Font.Bold = True
                        lRow = "A" & Trim(Str(Zeile)) & ":H" & Trim(Str(Zeile))
                    End If
                End If
                Call WriteStrichObenUnten(lRow)
                If lProzent Then
                    For lCount1 = lStart + 1 To Zeile
                        lVal = "=H" & Trim(Str(lCount1)) & "/ H" & Trim(Str(Zeile))
                        objExcel("I" & Trim(Str(lCount1))).Formula = lVal
                        objExcel("I" & Trim(Str(lCount1))).NumberFormat = "0.0%"
                    Next
                    If lDMSZ Then
                        ' The total's DMSZ cell is formatted before the value is set, and stays
                        ' empty when the block's KUB sum is 0.
                        objExcel("J" & Trim(Str(Zeile))).NumberFormat = "0.00"
                        If lrm <> 0 Then objExcel("J" & Trim(Str(Zeile))).Value = ldmszges / lrm
                    End If
                Else
                    If lDMSZ Then
                        objExcel("I" & Trim(Str(Zeile))).NumberFormat = "0.00"
                        If lrm <> 0 Then objExcel("I" & Trim(Str(Zeile))).Value = ldmszges / lrm
                    End If
                End If
                ' Zeile is moved past the total line so the ranges below end at it.
                Zeile = Zeile + 1
                objExcel("H" & Trim(Str(lStart)) & ":H" & Trim(Str(Zeile - 1))).Select()
                objExcel.Selection.NumberFormat = strFormat

                If lProzent And lDMSZ Then
                    objExcel("J" & Trim(Str(lStart)) & ":J" & Trim(Str(Zeile - 1))).Select()
                    objExcel.Selection.NumberFormat = "0.00"
                End If
                If lProzent = False And lDMSZ Then
                    objExcel("I" & Trim(Str(lStart)) & ":I" & Trim(Str(Zeile - 1))).Select()
                    objExcel.Selection.NumberFormat = "0.00"
                End If

            Case 2, 7
                Call WriteZsSchicht(ds.Tables(0).Rows(ds.Tables(0).Rows.Count - 1), lNtitel, True)
                objExcel("A" & Trim(Str(Zeile))).Value = LoadString(2233) ' "Gesamt"
                ' The piece count is written only when the block has pieces; otherwise D stays
                ' empty.
                If lstk > 0 Then objExcel("D" & Trim(Str(Zeile))).Value = LoadString(949) & " " & lstk & "Stück "
                objExcel("F" & Trim(Str(Zeile))).Value = lfm
                objExcel("H" & Trim(Str(Zeile))).Value = lrm
                If lProzent Then
                    objExcel("A" & Trim(Str(Zeile)), "I" & Trim(Str(Zeile))).Font.Bold = True
                    lRow = "A" & Trim(Str(Zeile)) & ":I" & Trim(Str(Zeile))
                Else
                    objExcel("A" & Trim(Str(Zeile)), "H" & Trim(Str(Zeile))).Font.Bold = True
                    lRow = "A" & Trim(Str(Zeile)) & ":H" & Trim(Str(Zeile))
                End If
                Call WriteStrichObenUnten(lRow)
                If lProzent Then
                    For lCount1 = lStart + 1 To Zeile
                        lVal = "=H" & Trim(Str(lCount1)) & "/ H" & Trim(Str(Zeile))
                        objExcel("I" & Trim(Str(lCount1))).Formula = lVal
                        objExcel("I" & Trim(Str(lCount1))).NumberFormat = "0.0%"
                    Next
                End If
                ' Zeile ends one row below the last total line, which is where later output
                ' continues.
                Zeile = Zeile + 1

                ' Default Format zurückschreiben
                objExcel("G" & Trim(Str(lStart)) & ":H" & Trim(Str(Zeile - 1))).Select()
                ' H is formatted after G:H so it ends with strFormat and G keeps three decimals.
                objExcel.Selection.NumberFormat = "0.000"
                objExcel("H" & Trim(Str(lStart)) & ":H" & Trim(Str(Zeile - 1))).Select()
                objExcel.Selection.NumberFormat = strFormat

        End Select
        ' Statistics for the last block, written after its total line, in the same order as for
        ' blocks closed inside the loop.
        If lStatistik Then Call WriteStatistik(lDSArt)

    End Sub 'WriteVerdichtet

#End Region

End Class 'F_Start
