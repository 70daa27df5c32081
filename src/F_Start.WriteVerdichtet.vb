' Writes the condensed section of an Excel report. One SQL query sums the HAB records per
' recording type, wood type, wood grade, class and unit, and the result rows are written in
' blocks, one block per DSART code. The loop walks the rows in query order. When the DSART code
' changes, it closes the previous block with a total row, percentage formulas and number formats,
' then writes the next block's heading. Codes 1 and 3–6 use one column layout with WriteZsRund,
' and codes 2 and 7 another with WriteZsSchicht. The form-level running sums (Zs…), the last
' written names (Val…) and the output row Zeile are reset and advanced here.
Imports Microsoft.Office.Interop

Partial Public Class F_Start
    Inherits Form

    ''' <summary>
    ''' Needs objExcel to point at the target sheet, Zeile at the last used row, and strWhere and
    ''' strJoin already built. Afterwards Zeile is one row past the last total row.
    ''' </summary>
    Private Sub WriteVerdichtet()
        Dim strRange As String
        Dim strBez1 As String = ""
        Dim strBez2 As String = ""

        Dim ds As DataSet
        ' Row just above the current block's body. The percentage formulas start one row below it,
        ' and the number formats start at it.
        Dim BlockStartZeile As Double
        ' DSART code of the block being written. It is 0 before the first row, so the first group
        ' change closes no block.
        Dim intLast As Integer
        ' Per-row quotient DMSZ / KUB, reset to 0 for every row so that a skipped division leaves
        ' nothing behind.
        Dim DMSZ As Double
        Dim strSQL As String

        '...Überschrift für verdichtete Mindestmaßzahl
        Zeile = Zeile + 2
        ' Str$ puts a leading blank before positive numbers, and Trim$ removes it, so row 20 gives
        ' the address "A20" and not "A 20".
        strRange = "A" & Trim$(Str$(Zeile))
        objExcel.Range(strRange).Value = LoadString(1802)
        objExcel.Range(strRange).Font.Bold = True
        Zeile = Zeile + 1

        '...Holzsortenbezeichnung
        '...Einstellung, ob KURZ oder LANG
        If lHolzsorteLangBeiVerdichtung = True Then
            ' The chosen column expression goes into SELECT, GROUP BY and ORDER BY alike. All
            ' three must use the same expression, or the grouped query is rejected.
            strBez1 = "T_HOLZSORTE.LANG"
        Else
            strBez1 = "T_HOLZSORTE.KURZ"
        End If
        '...Holzartbezeichnung
        '...Einstellung ob KURZ oder LANG bei Verdichtung
        If lHolzArtLangBeiVerdichtung = True Then
            strBez2 = "T_HOLZART.LANG"
        Else
            strBez2 = "T_HOLZART.KURZ"
        End If

        '...Select zusammenbauen
        '...leere Spalten für alpha-Schlüssel mit angefügt
        strSQL = "SELECT case when T_ERFASSUNGSART.TYP = 'EINZEL' then '1' when T_ERFASSUNGSART.TYP = 'SCHICHT' then '2' when T_ERFASSUNGSART.TYP = 'GEWICHT' then '4' "
        ' Maps the recording type to the text code DSART: EINZEL 1, SCHICHT 2, GEWICHT 4, SUMMEN
        ' 5, MANTEL 6, HOEHEN 7, and any other type also 5.
        strSQL &= vbTab & "when T_ERFASSUNGSART.TYP = 'SUMMEN' then '5' when T_ERFASSUNGSART.TYP = 'MANTEL' then '6' when T_ERFASSUNGSART.TYP = 'HOEHEN' then '7' " &
                " else '5' end as DSART, "
        strSQL &= " T_ERFASSUNGSART.LANG AS DSART_NAME, "
        strSQL = strSQL & " " & strBez2 & " HA, " & strBez1 & " HS, T_GKL.KURZ as GKL, T_STKL.KURZ STKL, T_ME.KURZ MENGENEINHEIT, "
        ' ISNULL turns empty stück and m³ sums into 0, so SUMSTK and KUB always hold numbers. RM
        ' and MENGE are not wrapped and can come back NULL.
        strSQL &= " ISNULL(SUM(HAB.STK),0) AS SUMSTK, ISNULL(SUM(HAB.KUBATUR),0) AS KUB, "
        strSQL &= "SUM(HAB.MENGE_RM) AS RM, SUM(HAB.MENGE) as MENGE, 0 AS DMSZ "
        strSQL &= "FROM HAB "
        strSQL &= "INNER JOIN HAB_KOPF ON HAB_KOPF.ID = HAB.ID_HAB_KOPF "
        strSQL &= "INNER JOIN T_ERFASSUNGSART ON T_ERFASSUNGSART.ID = HAB.ID_T_ERFASSUNGSART "
        strSQL &= "LEFT JOIN HAB_LOS_KOPF ON HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF "
        strSQL &= "LEFT JOIN POLTER ON POLTER.ID = HAB.ID_POLTER "
        strSQL &= "LEFT JOIN T_HOLZART ON T_HOLZART.ID = HAB.ID_T_HOLZART "
        strSQL &= "LEFT JOIN T_HOLZSORTE ON T_HOLZSORTE.ID = HAB.ID_T_HOLZSORTE "
        strSQL &= "LEFT JOIN T_GKL ON T_GKL.ID = HAB.ID_T_GKL "
        strSQL &= "LEFT JOIN T_STKL ON T_STKL.ID = HAB.ID_T_STKL "
        ' The two trailing blanks separate this join from strJoin. "WHERE " follows strJoin with
        ' no blank, so strJoin must be empty or end in whitespace.
        strSQL &= "LEFT JOIN T_ME on T_ME.ID = HAB.ID_T_ME  "
        '...JOINS anhängen
        strSQL &= strJoin
        ' strWhere is the whole filter condition and must be a nonempty SQL condition; "WHERE "
        ' with nothing after it breaks the query.
        strSQL = strSQL & "WHERE " & strWhere & " "
        ' Grouping on HAB.ID_T_ME keeps two units with the same short name in separate rows. Every
        ' non-aggregated SELECT expression must appear here.
        strSQL = strSQL & "GROUP BY T_ERFASSUNGSART.TYP, T_ERFASSUNGSART.LANG, " & strBez2 & ", " & strBez1 & ", T_GKL.KURZ, T_STKL.KURZ, HAB.ID_T_ME, T_ME.KURZ "
        ' Sorting by the TYP text puts the blocks in alphabetical order: EINZEL, GEWICHT, HOEHEN,
        ' MANTEL, SCHICHT, SUMMEN, which is codes 1, 4, 7, 6, 2, 5. Two types mapped to code 5
        ' that sort next to each other end up in one block under the first type's name.
        strSQL = strSQL & "ORDER BY T_ERFASSUNGSART.TYP, T_ERFASSUNGSART.LANG, " & strBez2 & ", " & strBez1 & ", T_GKL.KURZ, T_STKL.KURZ, HAB.ID_T_ME, T_ME.KURZ "
        ' Only the first table of the returned DataSet is read below.
        ds = sql.Execute(strSQL)

        ' Form-level subtotals. The loop feeds the K fields from KUB, the M fields from DMSZ, the
        ' S fields from SUMSTK and the R fields from MENGE.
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

        ' Block totals for the total row. They hold stück, m³, quantity and the DMSZ sum of the
        ' current block only.
        Dim gestk As Double = 0
        Dim gkub As Double = 0
        Dim gmenge As Double = 0
        Dim gdmsz As Double = 0

        ' Trimmed wood type, grade and class of the last written row. They are empty at the start
        ' of every block.
        ValHa = ""
        ValHs = ""
        ValGkl = ""

        Dim lZeile As Long
        BlockStartZeile = Zeile
        intLast = 0
        ' Stays True until the block's first data row is written, and is passed to the subtotal
        ' helpers.
        Dim lFirst As Boolean = True

        Dim k As Integer = 0
        ' k is incremented only in the Else branch. A group change does not consume its row, so
        ' the next pass sees DSART equal to intLast and writes that same row into the new block.
        Do While k <= ds.Tables(0).Rows.Count - 1

            ' DSART is text and intLast an integer. The comparison converts implicitly, so "4"
            ' against 4 counts as equal.
            If ds.Tables(0).Rows(k).Item("DSART").ToString <> intLast Then

                ' The block being closed is chosen by intLast, not by the new row. On the first
                ' row intLast is 0, so no case matches.
                Select Case intLast
                    Case 1, 3 To 6
                        ' Passes the first row of the next block together with True, while the
                        ' running sums still hold the block being closed.
                        Call WriteZsRund(ds.Tables(0).Rows(k), lFirst, True)

                        '...Überschrift, Gesamt
                        objExcel.Range("A" & Trim$(Str$(Zeile))).Value = "Gesamt"
                        '...Gesamt Stück in G
                        objExcel.Range("G" & Trim$(Str$(Zeile))).Value = gestk
                        '...Gesamt m³ aufaddieren in H
                        objExcel.Range("H" & Trim$(Str$(Zeile))).Value = gkub

                        '...Prozentberechnung
                        If lProzent = True Then

                            objExcel.Range("A" & Trim$(Str$(Zeile)) & ":" & "I" & Trim$(Str$(Zeile))).Font.Bold = True
                            strRange = "A" & Trim$(Str$(Zeile)) & ":" & "I" & Trim$(Str$(Zeile))
                            If lDMSZ = True Then
                                objExcel.Range("A" & Trim$(Str$(Zeile)) & ":" & "J" & Trim$(Str$(Zeile))).Font.Bold = True
                                strRange = "A" & Trim$(Str$(Zeile)) & ":" & "J" & Trim$(Str$(Zeile))
                                If gkub <> 0 Then
                                    ' Weighted average over the block. For DMSZ sums 50 and 30
                                    ' with KUB 10 and 5, 80 / 15 gives about 5.33. A zero m³ total
                                    ' leaves the cell empty.
                                    objExcel.Range("J" & Trim$(Str$(Zeile))).Value = gdmsz / gkub
                                End If
                            End If
                        Else

                            ' Without the percentage column the DMSZ average moves one column left
                            ' into I.
                            If lDMSZ Then
                                objExcel.Range("A" & Trim$(Str$(Zeile)) & ":" & "I" & Trim$(Str$(Zeile))).Font.Bold = True
                                strRange = "A" & Trim$(Str$(Zeile)) & ":" & "I" & Trim$(Str$(Zeile))
                                If gkub <> 0 Then
                                    objExcel.Range("I" & Trim$(Str$(Zeile))).Value = gdmsz / gkub
                                End If
                            Else

                                ' Neither option is set, so the total row ends at column H.
                                objExcel.Range("A" & Trim$(Str$(Zeile)) & ":" & "H" & Trim$(Str$(Zeile))).Font.Bold = True
                                strRange = "A" & Trim$(Str$(Zeile)) & ":" & "H" & Trim$(Str$(Zeile))
                            End If
                        End If
                        '...Striche oben und unten um Gesamt
                        Call WriteStrichObenUnten(strRange)

                        '...Prozentangaben schreiben
                        'Prozentangabe für m³ im HolzArt und HolzSorten-Block

                        If lProzent = True Then
                            ' nimmt die Mengeneinheit und teilt sie durch den Gesamtwert
                            For lZeile = (BlockStartZeile + 1) To Zeile
                                ' Each row's m³ is divided by the total row's m³. For
                                ' BlockStartZeile 10 and a total in row 14, I11 holds "=H11/ H14",
                                ' and so on through I14, which shows 100%. If H14 is 0, Excel
                                ' shows a division error.
                                objExcel.Range("I" & Trim$(Str$(lZeile))).Formula = "=" & "H" & Trim$(Str$(lZeile)) & "/ H" & Trim$(Str$(Zeile))
                                objExcel.Range("I" & Trim$(Str$(lZeile))).NumberFormat = "0.0%"

                            Next
                        End If
                        ' Zeile moves past the total row, so the format ranges below use Zeile - 1
                        ' to include it.
                        Zeile = Zeile + 1
                        '...Formate
                        If lProzent = True And lDMSZ = True Then
                            ' Formatting goes through Select and Selection, which moves the user's
                            ' selection in Excel as a side effect.
                            objExcel.Range("J" & Trim$(Str$(BlockStartZeile)) & ":J" & Trim$(Str$(Zeile - 1))).Select()
                            objExcel.Selection.NumberFormat = "0.00"
                        End If
                        If lProzent = False And lDMSZ = True Then
                            objExcel.Range("I" & Trim$(Str$(BlockStartZeile)) & ":I" & Trim$(Str$(Zeile - 1))).Select()
                            objExcel.Selection.NumberFormat = "0.00"
                        End If
                        objExcel.Range("H" & Trim$(Str$(BlockStartZeile)) & ":H" & Trim$(Str$(Zeile - 1))).Select()
                        ' strFormat is set elsewhere. It applies to the m³ column from the block
                        ' start through the total row.
                        objExcel.Selection.NumberFormat = strFormat

                    Case 2, 7
                        ' Closes a block of codes 2 or 7. Its total row has no DMSZ average, even
                        ' when lDMSZ is set.
                        Call WriteZsSchicht(ds.Tables(0).Rows(k), lFirst, True)

                        '...Überschrift, Gesamt
                        objExcel.Range("A" & Trim$(Str$(Zeile))).Value = "Gesamt"
                        '...Anzahl Stück aufaddieren und Stange/Stück hinschreiben
                        objExcel.Range("D" & Trim$(Str$(Zeile)) & ":E" & Trim$(Str$(Zeile))).Merge()
                        ' D and E are merged so that the stück text fits. The number is
                        ' concatenated, not written as a numeric value.
                        objExcel.Range("D" & Trim$(Str$(Zeile))).Value = "Stück: " & gestk
                        '...Gesamtmeter aufaddieren
                        objExcel.Range("F" & Trim$(Str$(Zeile))).Value = gmenge
                        '...Gesamt m³ aufaddieren in H
                        objExcel.Range("H" & Trim$(Str$(Zeile))).Value = gkub

                        '...Prozentberechnung
                        If lProzent Then

                            ' Only the bold range and the border range depend on the options here;
                            ' no value goes into J or I.
                            objExcel.Range("A" & Trim$(Str$(Zeile)) & ":" & "I" & Trim$(Str$(Zeile))).Font.Bold = True
                            strRange = "A" & Trim$(Str$(Zeile)) & ":" & "I" & Trim$(Str$(Zeile))
                            If lDMSZ Then
                                objExcel.Range("A" & Trim$(Str$(Zeile)) & ":" & "J" & Trim$(Str$(Zeile))).Font.Bold = True
                                strRange = "A" & Trim$(Str$(Zeile)) & ":" & "J" & Trim$(Str$(Zeile))
                            End If
                        Else

                            If lDMSZ = True Then
                                objExcel.Range("A" & Trim$(Str$(Zeile)) & ":" & "I" & Trim$(Str$(Zeile))).Font.Bold = True
                                strRange = "A" & Trim$(Str$(Zeile)) & ":" & "I" & Trim$(Str$(Zeile))
                            Else

                                objExcel.Range("A" & Trim$(Str$(Zeile)) & ":" & "H" & Trim$(Str$(Zeile))).Font.Bold = True
                                strRange = "A" & Trim$(Str$(Zeile)) & ":" & "H" & Trim$(Str$(Zeile))
                            End If
                        End If
                        '...Striche oben und unten um Gesamt
                        Call WriteStrichObenUnten(strRange)

                        '...Prozentangaben schreiben
                        'Prozentangabe für m³ im HolzArt und HolzSorten-Block

                        If lProzent = True Then
                            ' nimmt die Mengeneinheit und teilt sie durch den Gesamtwert
                            For lZeile = (BlockStartZeile + 1) To Zeile
                                objExcel.Range("I" & Trim$(Str$(lZeile))).Formula = "=" & "H" & Trim$(Str$(lZeile)) & "/ H" & Trim$(Str$(Zeile))
                                objExcel.Range("I" & Trim$(Str$(lZeile))).NumberFormat = "0.0%"

                            Next
                        End If
                        Zeile = Zeile + 1
                        '...Formate
                        objExcel.Range("G" & Trim$(Str$(BlockStartZeile)) & ":H" & Trim$(Str$(Zeile - 1))).Select()
                        ' G:H first gets three decimals, then H is overwritten with strFormat.
                        ' Reversing these two steps would change H's format.
                        objExcel.Selection.NumberFormat = "0.000"
                        objExcel.Range("H" & Trim$(Str$(BlockStartZeile)) & ":H" & Trim$(Str$(Zeile - 1))).Select()
                        objExcel.Selection.NumberFormat = strFormat
                End Select
                If lStatistik Then
                    ' Receives the code of the block just closed. On the first row intLast is
                    ' still 0 at this point.
                    Call WriteStatistik(intLast)
                End If
                ' Leaves one empty row between blocks before the new block's name.
                Zeile = Zeile + 1

                objExcel.Range("A" & Trim$(Str$(Zeile))).Value = ds.Tables(0).Rows(k).Item("DSART_NAME")
                objExcel.Range("A" & Trim$(Str$(Zeile))).Font.Bold = True
                ' Converts the text code to the integer field. From now on, rows with this code go
                ' to the Else branch.
                intLast = ds.Tables(0).Rows(k).Item("DSART")
                '...Überschriften Verdichtung schreiben
                Call WriteUebVerd(ds.Tables(0).Rows(k).Item("DSART"))
                ' BlockStartZeile is one row above the current Zeile. Percentage formulas start at
                ' BlockStartZeile + 1 and the format ranges start at BlockStartZeile; both run to
                ' the block's total row.
                BlockStartZeile = Zeile - 1
                ' Clears every subtotal so that the new block starts from zero.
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
                gestk = 0
                gkub = 0
                gmenge = 0

                ValHa = ""
                ValHs = ""
                ValGkl = ""
                gestk = 0
                gkub = 0
                gmenge = 0
                gdmsz = 0
                ' Marks the new block as having no written data row yet.
                lFirst = True

            Else
                '...Walzenrundholz
                Select Case ds.Tables(0).Rows(k).Item("DSART")
                    ' Same codes as the closing Case 1, 3 To 6. WriteZsRund runs before this row
                    ' is added to the Zs and Val fields, so at that call they still reflect
                    ' earlier rows.
                    Case 1, 3, 4, 5, 6

                        '...Zwischensummen aufaddieren
                        Call WriteZsRund(ds.Tables(0).Rows(k), lFirst, False)

                        '...Holzart, HS und GKL füllen

                        If String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("HA").ToString) = False Then
                            ' A DBNull field gives an empty string from ToString, so missing names
                            ' leave the cell blank.
                            objExcel.Range("A" & Trim$(Str$(Zeile))).Value = ds.Tables(0).Rows(k).Item("HA")
                        End If
                        If String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("HS").ToString) = False Then
                            objExcel.Range("C" & Trim$(Str$(Zeile))).Value = ds.Tables(0).Rows(k).Item("HS")
                        End If
                        If String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("GKL").ToString) = False Then
                            objExcel.Range("E" & Trim$(Str$(Zeile))).Value = ds.Tables(0).Rows(k).Item("GKL")
                        End If
                        If String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("STKL").ToString) = False Then
                            ' In this layout F holds the class and G the stück count.
                            objExcel.Range("F" & Trim$(Str$(Zeile))).Value = ds.Tables(0).Rows(k).Item("STKL")
                            ' Sets the class cells to the text format.
                            objExcel.Range("F" & Trim$(Str$(Zeile))).NumberFormat = "@"
                        End If
                        '...Anzahl aufaddieren
                        If String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("SUMSTK").ToString) = False Then
                            ' SUMSTK comes from ISNULL, so this cell gets at least 0.
                            objExcel.Range("G" & Trim$(Str$(Zeile))).Value = ds.Tables(0).Rows(k).Item("SUMSTK")
                        End If
                        '...m³ aufaddieren in H
                        If String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("KUB").ToString) = False Then
                            objExcel.Range("H" & Trim$(Str$(Zeile))).Value = ds.Tables(0).Rows(k).Item("KUB")
                        End If

                        '...Durchmesserzahlen
                        If lDMSZ = True Then
                            'interne Variable zur Berechnung
                            DMSZ = 0
                            'falls Übergabe im DB NULL, dann Umwandlung zu 0
                            If String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("KUB").ToString) = False And String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("DMSZ").ToString) = False Then
                                ' The KUB <> 0 test avoids dividing by zero. In that case DMSZ
                                ' stays 0.
                                If ds.Tables(0).Rows(k).Item("KUB") <> 0 Then
                                    DMSZ = (ds.Tables(0).Rows(k).Item("DMSZ")) / ds.Tables(0).Rows(k).Item("KUB")
                                End If
                            End If

                            '...zu 1. Leiste
                            If lProzent = True Then
                                If DMSZ > 0 Then
                                    ' Only positive quotients are written, so 0 leaves the J cell
                                    ' empty.
                                    objExcel.Range("J" & Trim$(Str$(Zeile))).Value = DMSZ
                                End If
                            Else
                                'zu 2. Leiste
                                If DMSZ > 0 Then
                                    ' Same rule for the layout without the percentage column,
                                    ' where DMSZ sits in I.
                                    objExcel.Range("I" & Trim$(Str$(Zeile))).Value = DMSZ
                                End If
                            End If
                        End If

                        '...Zwischensummen aufaddieren
                        ZsKHa = ZsKHa + (IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("KUB").ToString) = True, 0, CDbl(ds.Tables(0).Rows(k).Item("KUB"))))
                        ' IIf evaluates both branches, so CDbl runs even when the test is True.
                        ' That works only because KUB and SUMSTK come through ISNULL and DMSZ is a
                        ' constant in the query.
                        ZsKHs = ZsKHs + (IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("KUB").ToString) = True, 0, CDbl(ds.Tables(0).Rows(k).Item("KUB"))))
                        ZsKGkl = ZsKGkl + (IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("KUB").ToString) = True, 0, CDbl(ds.Tables(0).Rows(k).Item("KUB"))))
                        ZsMHa = ZsMHa + (IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("DMSZ").ToString) = True, 0, CDbl(ds.Tables(0).Rows(k).Item("DMSZ"))))
                        ZsMHs = ZsMHs + (IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("DMSZ").ToString) = True, 0, CDbl(ds.Tables(0).Rows(k).Item("DMSZ"))))
                        ZsMGkl = ZsMGkl + (IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("DMSZ").ToString) = True, 0, CDbl(ds.Tables(0).Rows(k).Item("DMSZ"))))
                        ' The stück subtotals for type, grade and class all get the same amount
                        ' from each row.
                        ZsSHa += CDbl(IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("SUMSTK").ToString) = True, 0, ds.Tables(0).Rows(k).Item("SUMSTK")))
                        ZsSHs += CDbl(IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("SUMSTK").ToString) = True, 0, ds.Tables(0).Rows(k).Item("SUMSTK")))
                        ZsSGkl += CDbl(IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("SUMSTK").ToString) = True, 0, ds.Tables(0).Rows(k).Item("SUMSTK")))

                        '...Gesamtsummen aufaddieren
                        ValHa = IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("HA").ToString) = True, "", Trim$(ds.Tables(0).Rows(k).Item("HA") & ""))
                        ' Records this row's names for the next subtotal check; an empty field
                        ' gives "".
                        ValHs = IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("HS").ToString) = True, "", Trim$(ds.Tables(0).Rows(k).Item("HS") & ""))
                        ValGkl = IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("GKL").ToString) = True, "", Trim$(ds.Tables(0).Rows(k).Item("GKL") & ""))
                        ' Block totals for the total row. The m³ total gkub is also the divisor of
                        ' the DMSZ average.
                        gestk = gestk + (IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("SUMSTK").ToString) = True, 0, ds.Tables(0).Rows(k).Item("SUMSTK")))
                        gkub = gkub + (IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("KUB").ToString) = True, 0, ds.Tables(0).Rows(k).Item("KUB")))
                        gdmsz = gdmsz + (IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("DMSZ").ToString) = True, 0, ds.Tables(0).Rows(k).Item("DMSZ")))
                        ' From here on the helpers see that the block already has a data row.
                        lFirst = False

                    Case 2, 7
                        ' Runs before this row's values reach the sums, as in the other layout.
                        Call WriteZsSchicht(ds.Tables(0).Rows(k), lFirst, False)

                        '...Holzart, HS und GKL füllen
                        If String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("HA").ToString) = False Then
                            objExcel.Range("A" & Trim$(Str$(Zeile))).Value = ds.Tables(0).Rows(k).Item("HA")
                        End If
                        If String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("HS").ToString) = False Then
                            objExcel.Range("C" & Trim$(Str$(Zeile))).Value = ds.Tables(0).Rows(k).Item("HS")
                        End If
                        If String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("GKL").ToString) = False Then
                            objExcel.Range("E" & Trim$(Str$(Zeile))).Value = ds.Tables(0).Rows(k).Item("GKL")
                        End If
                        If String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("MENGE").ToString) = False Then
                            ' In this layout F holds the summed quantity and G the unit text,
                            ' instead of class and stück.
                            objExcel.Range("F" & Trim$(Str$(Zeile))).Value = ds.Tables(0).Rows(k).Item("MENGE")
                        End If
                        If String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("MENGENEINHEIT").ToString) = False Then
                            objExcel.Range("G" & Trim$(Str$(Zeile))).Value = ds.Tables(0).Rows(k).Item("MENGENEINHEIT")
                        End If
                        '...m³ füllen in H
                        If String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("KUB").ToString) = False Then
                            objExcel.Range("H" & Trim$(Str$(Zeile))).Value = ds.Tables(0).Rows(k).Item("KUB")
                        End If

                        '...Durchmesserzahlen
                        If lDMSZ = True Then
                            DMSZ = 0
                            'falls Übergabe im DB NULL, dann Umwandlung zu 0
                            If String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("KUB").ToString) = False And String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("DMSZ").ToString) = False Then
                                If ds.Tables(0).Rows(k).Item("KUB") <> 0 Then
                                    DMSZ = (ds.Tables(0).Rows(k).Item("DMSZ")) / ds.Tables(0).Rows(k).Item("KUB")
                                End If
                            End If

                            '...zu 1. Leiste
                            If lProzent = True Then
                                If DMSZ > 0 Then
                                    objExcel.Range("J" & Trim$(Str$(Zeile))).Value = DMSZ
                                End If
                            Else
                                'zu 2. Leiste
                                If DMSZ > 0 Then
                                    objExcel.Range("I" & Trim$(Str$(Zeile))).Value = DMSZ
                                End If
                            End If
                        End If

                        '...Zwischensummen aufaddieren
                        ZsKHa = ZsKHa + (IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("KUB").ToString) = True, 0, ds.Tables(0).Rows(k).Item("KUB")))
                        ' Codes 2 and 7 keep no class (Gkl) subtotals but add the quantity into
                        ' ZsRHa and ZsRHs.
                        ZsKHs = ZsKHs + (IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("KUB").ToString) = True, 0, ds.Tables(0).Rows(k).Item("KUB")))
                        ZsMHa = ZsMHa + (IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("DMSZ").ToString) = True, 0, ds.Tables(0).Rows(k).Item("DMSZ")))
                        ZsMHs = ZsMHs + (IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("DMSZ").ToString) = True, 0, ds.Tables(0).Rows(k).Item("DMSZ")))
                        ZsRHa = ZsRHa + (IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("MENGE").ToString) = True, 0, ds.Tables(0).Rows(k).Item("MENGE")))
                        ' A NULL MENGE sum makes the test True, so 0 is added; the DBNull branch
                        ' is never added.
                        ZsRHs = ZsRHs + (IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("MENGE").ToString) = True, 0, ds.Tables(0).Rows(k).Item("MENGE")))
                        ZsSHa = ZsSHa + (IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("SUMSTK").ToString) = True, 0, ds.Tables(0).Rows(k).Item("SUMSTK")))
                        ZsSHs = ZsSHs + (IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("SUMSTK").ToString) = True, 0, ds.Tables(0).Rows(k).Item("SUMSTK")))

                        '...Gesamtsummen aufaddieren
                        ValHa = IIf(ds.Tables(0).Rows(k).Item("HA") Is Nothing = True, "", Trim$(ds.Tables(0).Rows(k).Item("HA").ToString))
                        ' DBNull.Value is not Nothing, but its ToString is empty, so a NULL name
                        ' still gives "". ValGkl is not updated in this layout.
                        ValHs = IIf(ds.Tables(0).Rows(k).Item("HS") Is Nothing = True, "", Trim$(ds.Tables(0).Rows(k).Item("HS").ToString))

                        gkub = gkub + (IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("KUB").ToString) = True, 0, ds.Tables(0).Rows(k).Item("KUB")))
                        ' Quantity total shown in column F of this layout's total row.
                        gmenge = gmenge + (IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("MENGE").ToString) = True, 0, ds.Tables(0).Rows(k).Item("MENGE")))
                        gestk = gestk + (IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("SUMSTK").ToString) = True, 0, ds.Tables(0).Rows(k).Item("SUMSTK")))

                        gdmsz = gdmsz + (IIf(String.IsNullOrEmpty(ds.Tables(0).Rows(k).Item("DMSZ").ToString) = True, 0, ds.Tables(0).Rows(k).Item("DMSZ")))
                        lFirst = False

                End Select
                ' Zeile and k advance only after a row is written, which keeps one sheet row per
                ' query row.
                Zeile = Zeile + 1
                k = k + 1
            End If
        Loop

        ' Closes the last block. For an empty result intLast is still 0, no case runs, and
        ' Rows.Count - 1 is never used as an index.
        Select Case intLast
            Case 1, 3 To 6
                ' Passes the last query row, because no next block exists.
                Call WriteZsRund(ds.Tables(0).Rows(ds.Tables(0).Rows.Count - 1), lFirst, True)

                '...Überschrift, Gesamt
                objExcel.Range("A" & Trim$(Str$(Zeile))).Value = LoadString(2233)
                '...Gesamt Stück in G
                objExcel.Range("G" & Trim$(Str$(Zeile))).Value = gestk
                '...Gesamt m³ aufaddieren in H
                objExcel.Range("H" & Trim$(Str$(Zeile))).Value = gkub

                '...Prozentberechnung
                If lProzent = True Then

                    ' Same column layout rules as the in-loop closing of this block type.
                    objExcel.Range("A" & Trim$(Str$(Zeile)) & ":" & "I" & Trim$(Str$(Zeile))).Font.Bold = True
                    strRange = "A" & Trim$(Str$(Zeile)) & ":" & "I" & Trim$(Str$(Zeile))
                    If lDMSZ = True Then
                        objExcel.Range("A" & Trim$(Str$(Zeile)) & ":" & "J" & Trim$(Str$(Zeile))).Font.Bold = True
                        strRange = "A" & Trim$(Str$(Zeile)) & ":" & "J" & Trim$(Str$(Zeile))
                    End If
                Else

                    If lDMSZ = True Then
                        objExcel.Range("A" & Trim$(Str$(Zeile)) & ":" & "I" & Trim$(Str$(Zeile))).Font.Bold = True
                        strRange = "A" & Trim$(Str$(Zeile)) & ":" & "I" & Trim$(Str$(Zeile))
                    Else

                        objExcel.Range("A" & Trim$(Str$(Zeile)) & ":" & "H" & Trim$(Str$(Zeile))).Font.Bold = True
                        strRange = "A" & Trim$(Str$(Zeile)) & ":" & "H" & Trim$(Str$(Zeile))
                    End If
                End If
                '...Striche oben und unten um Gesamt
                Call WriteStrichObenUnten(strRange)

                '...Prozentangaben schreiben
                'Prozentangabe für m³ im HolzArt und HolzSorten-Block

                If lProzent = True Then
                    ' nimmt die Mengeneinheit und teilt sie durch den Gesamtwert
                    For lZeile = (BlockStartZeile + 1) To Zeile
                        objExcel.Range("I" & Trim$(Str$(lZeile))).Formula = "=" & "H" & Trim$(Str$(lZeile)) & "/ H" & Trim$(Str$(Zeile))
                        objExcel.Range("I" & Trim$(Str$(lZeile))).NumberFormat = "0.0%"

                    Next


                    '...Formatierung DMSZ %
                    If lDMSZ = True Then
                        '...Zelle formatieren
                        objExcel.Range("J" & Trim$(Str$(Zeile))).NumberFormat = "0.00"
                        ' Here J gets its format before the DMSZ average value.
                        If gkub <> 0 Then
                            objExcel.Range("J" & Trim$(Str$(Zeile))).Value = gdmsz / gkub
                        End If
                    End If

                Else

                    '...Formatierung DMSZ
                    If lDMSZ Then
                        '...Zelle formatieren
                        objExcel.Range("I" & Trim$(Str$(Zeile))).NumberFormat = "0.00"
                        If gkub <> 0 Then
                            objExcel.Range("I" & Trim$(Str$(Zeile))).Value = gdmsz / gkub
                        End If
                    End If
                End If
                Zeile = Zeile + 1

                '...Formate
                objExcel.Range("H" & Trim$(Str$(BlockStartZeile)) & ":H" & Trim$(Str$(Zeile - 1))).Select()
                ' Sets H first, then the DMSZ column, so the order differs from the in-loop
                ' closing without changing the result.
                objExcel.Selection.NumberFormat = strFormat

                ' Both options set: DMSZ sits in J.
                If lProzent = True And lDMSZ = True Then
                    objExcel.Range("J" & Trim$(Str$(BlockStartZeile)) & ":J" & Trim$(Str$(Zeile - 1))).Select()
                    objExcel.Selection.NumberFormat = "0.00"
                End If
                ' Only lDMSZ set: DMSZ sits in I.
                If lProzent = False And lDMSZ = True Then
                    objExcel.Range("I" & Trim$(Str$(BlockStartZeile)) & ":I" & Trim$(Str$(Zeile - 1))).Select()
                    objExcel.Selection.NumberFormat = "0.00"
                End If

            Case 2, 7
                ' Closes a final block of codes 2 or 7.
                Call WriteZsSchicht(ds.Tables(0).Rows(ds.Tables(0).Rows.Count - 1), lFirst, True)

                '...Überschrift, Gesamt
                objExcel.Range("A" & Trim$(Str$(Zeile))).Value = LoadString(2233)
                '...Anzahl Stück aufaddieren und Stange/Stück hinschreiben
                If gestk > 0 Then
                    ' Unlike the in-loop closing, D and E are not merged here, and nothing is
                    ' written when the stück total is 0.
                    objExcel.Range("D" & Trim$(Str$(Zeile))).Value = LoadString(949) & " " & gestk & "Stück "
                End If
                '...Gesamtmeter aufaddieren
                objExcel.Range("F" & Trim$(Str$(Zeile))).Value = gmenge
                '...Gesamt m³ aufaddieren in H
                objExcel.Range("H" & Trim$(Str$(Zeile))).Value = gkub

                '...Prozentberechnung
                If lProzent = True Then

                    ' This total row never extends to J, even when lDMSZ is set.
                    objExcel.Range("A" & Trim$(Str$(Zeile)) & ":" & "I" & Trim$(Str$(Zeile))).Font.Bold = True
                    strRange = "A" & Trim$(Str$(Zeile)) & ":" & "I" & Trim$(Str$(Zeile))
                Else

                    objExcel.Range("A" & Trim$(Str$(Zeile)) & ":" & "H" & Trim$(Str$(Zeile))).Font.Bold = True
                    strRange = "A" & Trim$(Str$(Zeile)) & ":" & "H" & Trim$(Str$(Zeile))
                End If
                '...Striche oben und unten um Gesamt
                Call WriteStrichObenUnten(strRange)

                '...Prozentangaben schreiben
                'Prozentangabe für m³ im HolzArt und HolzSorten-Block
                If lProzent = True Then
                    ' nimmt die Mengeneinheit und teilt sie durch den Gesamtwert
                    For lZeile = (BlockStartZeile + 1) To Zeile
                        objExcel.Range("I" & Trim$(Str$(lZeile))).Formula = "=" & "H" & Trim$(Str$(lZeile)) & "/ H" & Trim$(Str$(Zeile))
                        objExcel.Range("I" & Trim$(Str$(lZeile))).NumberFormat = "0.0%"

                    Next
                End If
                Zeile = Zeile + 1

                '...Formate
                objExcel.Range("G" & Trim$(Str$(BlockStartZeile)) & ":H" & Trim$(Str$(Zeile - 1))).Select()
                ' Same order as in the loop: G:H get three decimals, then H takes strFormat.
                objExcel.Selection.NumberFormat = "0.000"
                objExcel.Range("H" & Trim$(Str$(BlockStartZeile)) & ":H" & Trim$(Str$(Zeile - 1))).Select()
                objExcel.Selection.NumberFormat = strFormat
        End Select

        If lStatistik Then
            ' The last block also gets its statistics. For an empty result WriteStatistik receives
            ' 0.
            Call WriteStatistik(intLast)
        End If
    End Sub

End Class
