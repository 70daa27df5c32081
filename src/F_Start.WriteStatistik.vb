' Appends one block of averages to an Excel sheet for the records of a single capture type picked
' by DSArt. Each branch builds an aggregate SQL query over HAB and its joined tables, adds the
' form-level strJoin and strWhere, and keeps only rows whose T_ERFASSUNGSART.TYP maps to the
' wanted code. It reads the single result row through sql.Execute. It then writes label/value
' pairs into columns A and D at the shared row counter Zeile, which it advances as it goes. Before
' the call, objExcel, Zeile, strJoin, strWhere, AnzNachk and strFormat must already hold what the
' caller wants.
Imports VB = Microsoft.VisualBasic
Partial Public Class F_Start
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' DSArt picks the branch: 1, 2 or 7 (handled together), 3, 4, 5 and 6. The branch's query
    ''' keeps only records whose mapped TYP code equals DSArt, or, for 2 and 7, is either one.
    ''' </summary>
    Private Sub WriteStatistik(ByVal DSArt As Integer)

        ' DS is reused, so in case 1 the second query's result replaces the first one.
        Dim DS As DataSet
        Dim strSQL As String

        Dim dblLaenge As Double
        Dim dblLenkub As Double
        Dim dblGesStk As Double
        Dim dblGesRm As Double
        Dim dblGesKub As Double
        Dim dblGesAtro As Double
        ' Piece count that also adds IST_FSTUCK from the joined T_KLST row. It is the divisor for
        ' the case 1 averages.
        Dim dblGStkMitFolge As Double

        ' There is no Case Else, so any other DSArt writes nothing and leaves Zeile unchanged.
        Select Case DSArt

            Case 1

                'Einzel
                dblLaenge = 0
                dblGesStk = 0
                dblGesKub = 0

                ' GLAENGE weights each length by its piece count, and a count of 0 or 1 counts as
                ' one piece. Rows (LAENGE 4, STK 3) and (5, 0) give 12 + 5 = 17. In GStkMitFolge a
                ' missing T_KLST row adds 0, but a null STK drops that row from the sum.
                strSQL = "SELECT ISNULL(SUM(LAENGE * case when stk > 1 then stk else 1 end),0) AS GLAENGE, ISNULL(SUM(STK),0) AS GSTK, " & vbCrLf &
                            "SUM(LAENGE) as GLENDKUB," & vbCrLf &
                            "ISNULL(SUM(KUBATUR),0) AS GKUB,SUM(STK + ISNULL(T_KLST.IST_FSTUCK,0)) as GStkMitFolge " & vbLf

                ' The fixed joins are the same in every branch: HAB_KOPF and T_ERFASSUNGSART are
                ' inner joins, and POLTER, HAB_LOS_KOPF and T_KLST are left joins, so records
                ' without those rows still count.
                strSQL = strSQL & "From HAB  " & vbLf
                strSQL = strSQL & "inner join HAB_KOPF On HAB.ID_HAB_KOPF = HAB_KOPF.ID " & vbLf
                strSQL = strSQL & "INNER JOIN T_ERFASSUNGSART ON T_ERFASSUNGSART.ID = HAB.ID_T_ERFASSUNGSART " & vbLf
                strSQL = strSQL & "left join POLTER On POLTER.ID = HAB.ID_POLTER " & vbLf
                strSQL = strSQL & "left join HAB_LOS_KOPF on HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF " & vbLf
                strSQL = strSQL & "left join T_KLST On T_KLST.ID = HAB.ID_T_KLST  " & vbLf
                ' strJoin and strWhere are pasted in as raw SQL. strWhere has to be a complete
                ' condition, because the text goes straight into "WHERE … AND".
                strSQL = strSQL & strJoin
                strSQL = strSQL & "WHERE " & strWhere & " AND " & vbLf
                ' Maps the type names to codes as strings; SQL Server converts them to compare
                ' with the integer literal. A TYP not listed falls to '5', so such records are
                ' counted by case 5, not here.
                strSQL = strSQL & "case when T_ERFASSUNGSART.TYP = 'EINZEL' then '1' when T_ERFASSUNGSART.TYP = 'SCHICHT' then '2' when T_ERFASSUNGSART.TYP = 'GEWICHT' then '4' " & vbLf
                strSQL = strSQL & "     When T_ERFASSUNGSART.TYP = 'SUMMEN' then '5' when T_ERFASSUNGSART.TYP = 'MANTEL' then '6' when T_ERFASSUNGSART.TYP = 'HOEHEN' then '7'  else '5' end  = 1  " & vbLf

                DS = sql.Execute(strSQL)

                ' An aggregate without GROUP BY returns one row even when nothing matches. The
                ' ISNULL wrappers then turn the empty sums into 0; the two sums without one are
                ' read as 0 here.
                If DS.Tables(0).Rows.Count > 0 Then
                    dblLaenge = DS.Tables(0).Rows(0)("GLAENGE")
                    ' GLENDKUB has no ISNULL, so a null sum is turned into 0 here. IIf evaluates
                    ' both branches, which only works because both merely read the same column.
                    dblLenkub = IIf(IsDBNull(DS.Tables(0).Rows(0)("GLENDKUB")), 0, DS.Tables(0).Rows(0)("GLENDKUB"))
                    dblGesStk = DS.Tables(0).Rows(0)("GSTK")
                    dblGesKub = DS.Tables(0).Rows(0)("GKUB")
                    dblGStkMitFolge = IIf(IsDBNull(DS.Tables(0).Rows(0)("GStkMitFolge")), 0, DS.Tables(0).Rows(0)("GStkMitFolge"))
                End If

                ' Second query over the same joins and filter, summing length times volume per
                ' row. Its result replaces dblLenkub from the first query.
                strSQL = "Select isnull(SUM(LAENGE*KUBATUR),0) As GLENKUB  " & vbLf

                strSQL = strSQL & "From HAB  " & vbLf
                strSQL = strSQL & "inner join HAB_KOPF On HAB.ID_HAB_KOPF = HAB_KOPF.ID " & vbLf
                strSQL = strSQL & "INNER JOIN T_ERFASSUNGSART ON T_ERFASSUNGSART.ID = HAB.ID_T_ERFASSUNGSART " & vbLf
                strSQL = strSQL & "left join POLTER On POLTER.ID = HAB.ID_POLTER " & vbLf
                strSQL = strSQL & "left join HAB_LOS_KOPF on HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF " & vbLf
                strSQL = strSQL & "left join T_KLST On T_KLST.ID = HAB.ID_T_KLST  " & vbLf
                strSQL = strSQL & strJoin
                strSQL = strSQL & "WHERE " & strWhere & " AND " & vbLf
                strSQL = strSQL & "case when T_ERFASSUNGSART.TYP = 'EINZEL' then '1' when T_ERFASSUNGSART.TYP = 'SCHICHT' then '2' when T_ERFASSUNGSART.TYP = 'GEWICHT' then '4' " & vbLf
                strSQL = strSQL & "     When T_ERFASSUNGSART.TYP = 'SUMMEN' then '5' when T_ERFASSUNGSART.TYP = 'MANTEL' then '6' when T_ERFASSUNGSART.TYP = 'HOEHEN' then '7'  else '5' end  = 1  " & vbLf

                DS = sql.Execute(strSQL)

                If DS.Tables(0).Rows.Count > 0 Then
                    dblLenkub = DS.Tables(0).Rows(0)("GLENKUB")
                End If

                ' Average length: dblLaenge over the count including IST_FSTUCK. With GLAENGE 17
                ' and GStkMitFolge 5 the cell gets 3.4. It is rounded to two places but shown with
                ' one.
                If dblGesStk > 0 Then
                    Zeile = Zeile + 1
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(2767) & " (m):"
                    objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                    objExcel.Range("D" & Trim(Str(Zeile))).Value = System.Math.Round(dblLaenge / dblGStkMitFolge, 2)
                    objExcel.Range("D" & Trim(Str(Zeile))).NumberFormat = "0.0"
                End If
                ' Only written when there is a total length, so the square root below never
                ' divides by zero length.
                If dblLaenge > 0 Then
                    Zeile = Zeile + 1
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(1976) & " (cm):"
                    objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                    ' Mean diameter from the cylinder formula V = π·d²·L/4, solved as d =
                    ' √(4V/(πL)). The factor 100 turns the metre result into centimetres, matching
                    ' the labels. With V 0.5 and L 10: 2 / 31.416 = 0.06366, the root is 0.2523,
                    ' and the cell shows 25.
                    objExcel.Range("D" & Trim(Str(Zeile))).Value = System.Math.Round(System.Math.Sqrt(((4 * dblGesKub) / (dblLaenge * 3.1416))) * 100, 2)
                    objExcel.Range("D" & Trim(Str(Zeile))).NumberFormat = "0"
                End If
                If dblGesStk > 0 Then
                    Zeile = Zeile + 1
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(2105) & " (" & LoadString(1042) & "/" & LoadString(1041) & "):"
                    objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                    ' Volume per piece, again divided by the count including IST_FSTUCK. 2.4 over
                    ' 8 gives 0.3, rounded to AnzNachk places and shown in strFormat.
                    objExcel.Range("D" & Trim(Str(Zeile))).Value = System.Math.Round(dblGesKub / dblGStkMitFolge, AnzNachk)
                    objExcel.Range("D" & Trim(Str(Zeile))).NumberFormat = strFormat
                End If
                ' Moves the counter past the block, so anything written next that increments first
                ' starts one row further down.
                Zeile = Zeile + 1

            Case 2, 7

                'Schicht
                dblGesRm = 0
                dblGesStk = 0

                ' Sums the stacked measure MENGE_RM and the pieces for codes 2 and 7 together, so
                ' both types share one figure.
                strSQL = "SELECT ISNULL(SUM(MENGE_RM),0) AS GRM, ISNULL(SUM(STK),0) as GSTK " & vbLf
                strSQL = strSQL & "From HAB  " & vbLf
                strSQL = strSQL & "inner join HAB_KOPF On HAB.ID_HAB_KOPF = HAB_KOPF.ID " & vbLf
                strSQL = strSQL & "INNER JOIN T_ERFASSUNGSART ON T_ERFASSUNGSART.ID = HAB.ID_T_ERFASSUNGSART " & vbLf
                strSQL = strSQL & "left join POLTER On POLTER.ID = HAB.ID_POLTER " & vbLf
                strSQL = strSQL & "left join HAB_LOS_KOPF on HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF " & vbLf
                strSQL = strSQL & "left join T_KLST On T_KLST.ID = HAB.ID_T_KLST  " & vbLf

                strSQL = strSQL & strJoin

                strSQL = strSQL & "WHERE " & strWhere & " AND " & vbLf
                strSQL = strSQL & "case when T_ERFASSUNGSART.TYP = 'EINZEL' then '1' when T_ERFASSUNGSART.TYP = 'SCHICHT' then '2' when T_ERFASSUNGSART.TYP = 'GEWICHT' then '4' " & vbLf
                strSQL = strSQL & "     When T_ERFASSUNGSART.TYP = 'SUMMEN' then '5' when T_ERFASSUNGSART.TYP = 'MANTEL' then '6' when T_ERFASSUNGSART.TYP = 'HOEHEN' then '7'  else '5' end  in (2,7)  " & vbLf

                DS = sql.Execute(strSQL)

                If DS.Tables(0).Rows.Count > 0 Then
                    dblGesStk = DS.Tables(0).Rows(0)("GSTK")
                    dblGesRm = DS.Tables(0).Rows(0)("GRM")
                End If
                ' The guard keeps the division below from running on a zero piece count.
                If dblGesStk > 0 Then
                    Zeile = Zeile + 1
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(575) & " (" & LoadString(910) & "/" & LoadString(1041) & "):"
                    objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                    ' Stacked measure per piece, e.g. 30 over 12 pieces gives 2.5.
                    objExcel.Range("D" & Trim(Str(Zeile))).Value = System.Math.Round(dblGesRm / dblGesStk, 2)
                    objExcel.Range("D" & Trim(Str(Zeile))).NumberFormat = "0.000"
                End If
                Zeile = Zeile + 1

            Case 3

                'Apri
                dblGesStk = 0
                dblGesKub = 0

                ' Case 3 sums volume and pieces for records whose mapped code is 3.
                strSQL = "SELECT ISNULL(SUM(KUBATUR),0) AS GKUB, ISNULL(SUM(STK),0) as GSTK " & vbLf
                strSQL = strSQL & "From HAB  " & vbLf
                strSQL = strSQL & "inner join HAB_KOPF On HAB.ID_HAB_KOPF = HAB_KOPF.ID " & vbLf
                strSQL = strSQL & "INNER JOIN T_ERFASSUNGSART ON T_ERFASSUNGSART.ID = HAB.ID_T_ERFASSUNGSART " & vbLf
                strSQL = strSQL & "left join POLTER On POLTER.ID = HAB.ID_POLTER " & vbLf
                strSQL = strSQL & "left join HAB_LOS_KOPF on HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF " & vbLf
                strSQL = strSQL & "left join T_KLST On T_KLST.ID = HAB.ID_T_KLST  " & vbLf

                strSQL = strSQL & strJoin

                strSQL = strSQL & "WHERE " & strWhere & " AND " & vbLf
                strSQL = strSQL & "case when T_ERFASSUNGSART.TYP = 'EINZEL' then '1' when T_ERFASSUNGSART.TYP = 'SCHICHT' then '2' when T_ERFASSUNGSART.TYP = 'GEWICHT' then '4' " & vbLf
                strSQL = strSQL & "     When T_ERFASSUNGSART.TYP = 'SUMMEN' then '5' when T_ERFASSUNGSART.TYP = 'MANTEL' then '6' when T_ERFASSUNGSART.TYP = 'HOEHEN' then '7'  else '5' end  = 3  " & vbLf

                DS = sql.Execute(strSQL)

                If DS.Tables(0).Rows.Count > 0 Then
                    dblGesKub = DS.Tables(0).Rows(0)("GKUB")
                    dblGesStk = DS.Tables(0).Rows(0)("GSTK")
                End If
                If dblGesStk > 0 Then
                    Zeile = Zeile + 1
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(2105) & " (" & LoadString(1042) & "/100" & LoadString(1041) & "):"
                    objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                    ' Volume per 100 pieces: 1.5 over 60 pieces gives 1.5 × 100 / 60 = 2.5,
                    ' rounded to AnzNachk places.
                    objExcel.Range("D" & Trim(Str(Zeile))).Value = System.Math.Round((dblGesKub * 100 / dblGesStk), AnzNachk)
                    objExcel.Range("D" & Trim(Str(Zeile))).NumberFormat = strFormat
                End If
                Zeile = Zeile + 1

            Case 4

                'Atro
                dblGesKub = 0
                dblGesAtro = 0

                ' Sums MENGE_ATTO as GATRO, together with the piece count, for code 4 records.
                strSQL = "SELECT ISNULL(SUM(MENGE_ATTO),0) AS GATRO, ISNULL(SUM(STK),0) as GSTK " & vbLf
                strSQL = strSQL & "From HAB  " & vbLf
                strSQL = strSQL & "inner join HAB_KOPF On HAB.ID_HAB_KOPF = HAB_KOPF.ID " & vbLf
                strSQL = strSQL & "INNER JOIN T_ERFASSUNGSART ON T_ERFASSUNGSART.ID = HAB.ID_T_ERFASSUNGSART " & vbLf
                strSQL = strSQL & "left join POLTER On POLTER.ID = HAB.ID_POLTER " & vbLf
                strSQL = strSQL & "left join HAB_LOS_KOPF on HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF " & vbLf
                strSQL = strSQL & "left join T_KLST On T_KLST.ID = HAB.ID_T_KLST  " & vbLf

                strSQL = strSQL & strJoin

                strSQL = strSQL & "WHERE " & strWhere & " AND " & vbLf
                strSQL = strSQL & "case when T_ERFASSUNGSART.TYP = 'EINZEL' then '1' when T_ERFASSUNGSART.TYP = 'SCHICHT' then '2' when T_ERFASSUNGSART.TYP = 'GEWICHT' then '4' " & vbLf
                strSQL = strSQL & "     When T_ERFASSUNGSART.TYP = 'SUMMEN' then '5' when T_ERFASSUNGSART.TYP = 'MANTEL' then '6' when T_ERFASSUNGSART.TYP = 'HOEHEN' then '7'  else '5' end  = 4  " & vbLf

                DS = sql.Execute(strSQL)

                If DS.Tables(0).Rows.Count > 0 Then
                    dblGesAtro = DS.Tables(0).Rows(0)("GATRO")
                    dblGesStk = DS.Tables(0).Rows(0)("GSTK")
                End If
                ' Two rows are written under one guard: the plain GATRO total, then the total per
                ' piece.
                If dblGesStk > 0 Then
                    Zeile = Zeile + 1
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(912)
                    objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                    ' The total goes in unrounded; only the format limits what is shown to three
                    ' decimals.
                    objExcel.Range("D" & Trim(Str(Zeile))).Value = dblGesAtro
                    objExcel.Range("D" & Trim(Str(Zeile))).NumberFormat = "0.000"
                    Zeile = Zeile + 1
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(912) & " (" & LoadString(912) & "/" & LoadString(1041) & "):"
                    objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                    ' Per-piece figure: 12 over 40 pieces gives 0.3.
                    objExcel.Range("D" & Trim(Str(Zeile))).Value = System.Math.Round(dblGesAtro / dblGesStk, 2)
                    objExcel.Range("D" & Trim(Str(Zeile))).NumberFormat = "0.000"
                End If
                Zeile = Zeile + 1

            Case 5

                'Los
                dblLaenge = 0
                dblGesStk = 0
                dblGesKub = 0
                ' All four sums are reset so that a query with no rows leaves zeros, not earlier
                ' values.
                dblLenkub = 0

                ' Code 5 also covers every TYP missing from the mapping. GLAENGE here multiplies
                ' by STK directly, without the ≤1 rule used in case 1.
                strSQL = "SELECT ISNULL(SUM(LAENGE*STK),0) AS GLAENGE, ISNULL(SUM(STK),0) AS GSTK, ISNULL(SUM(KUBATUR),0) AS GKUB, ISNULL(SUM(LAENGE*KUBATUR),0) AS GLENKUB  " & vbLf
                strSQL = strSQL & "From HAB  " & vbLf
                strSQL = strSQL & "inner join HAB_KOPF On HAB.ID_HAB_KOPF = HAB_KOPF.ID " & vbLf
                strSQL = strSQL & "INNER JOIN T_ERFASSUNGSART ON T_ERFASSUNGSART.ID = HAB.ID_T_ERFASSUNGSART " & vbLf
                strSQL = strSQL & "left join POLTER On POLTER.ID = HAB.ID_POLTER " & vbLf
                strSQL = strSQL & "left join HAB_LOS_KOPF on HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF " & vbLf
                strSQL = strSQL & "left join T_KLST On T_KLST.ID = HAB.ID_T_KLST  " & vbLf

                strSQL = strSQL & strJoin

                strSQL = strSQL & "WHERE " & strWhere & " AND " & vbLf
                strSQL = strSQL & "case when T_ERFASSUNGSART.TYP = 'EINZEL' then '1' when T_ERFASSUNGSART.TYP = 'SCHICHT' then '2' when T_ERFASSUNGSART.TYP = 'GEWICHT' then '4' " & vbLf
                strSQL = strSQL & "     When T_ERFASSUNGSART.TYP = 'SUMMEN' then '5' when T_ERFASSUNGSART.TYP = 'MANTEL' then '6' when T_ERFASSUNGSART.TYP = 'HOEHEN' then '7'  else '5' end  = 5  " & vbLf

                DS = sql.Execute(strSQL)

                If DS.Tables(0).Rows.Count > 0 Then
                    dblLaenge = DS.Tables(0).Rows(0)("GLAENGE")
                    dblGesStk = DS.Tables(0).Rows(0)("GSTK")
                    dblGesKub = DS.Tables(0).Rows(0)("GKUB")
                    dblLenkub = DS.Tables(0).Rows(0)("GLENKUB")
                End If
                ' Of the four sums, only GKUB and GSTK feed the sheet; length and
                ' length-times-volume stay in the locals.
                If dblGesStk > 0 Then
                    Zeile = Zeile + 1
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(2105) & " (" & LoadString(1042) & "/" & LoadString(1041) & "):"
                    objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                    ' Volume per piece over the plain piece count: 3.6 over 12 gives 0.3.
                    objExcel.Range("D" & Trim(Str(Zeile))).Value = System.Math.Round((dblGesKub / dblGesStk), AnzNachk)
                    objExcel.Range("D" & Trim(Str(Zeile))).NumberFormat = strFormat
                End If
                Zeile = Zeile + 1

            Case 6

                'ktoHöhe
                dblGesKub = 0
                dblGesStk = 0

                ' Same two sums as case 3, but for records whose mapped code is 6.
                strSQL = "SELECT ISNULL(SUM(KUBATUR),0) AS GKUB, ISNULL(SUM(STK),0) as GSTK " & vbLf
                strSQL = strSQL & "From HAB  " & vbLf
                strSQL = strSQL & "inner join HAB_KOPF On HAB.ID_HAB_KOPF = HAB_KOPF.ID " & vbLf
                strSQL = strSQL & "INNER JOIN T_ERFASSUNGSART ON T_ERFASSUNGSART.ID = HAB.ID_T_ERFASSUNGSART " & vbLf
                strSQL = strSQL & "left join POLTER On POLTER.ID = HAB.ID_POLTER " & vbLf
                strSQL = strSQL & "left join HAB_LOS_KOPF on HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF " & vbLf
                strSQL = strSQL & "left join T_KLST On T_KLST.ID = HAB.ID_T_KLST  " & vbLf

                strSQL = strSQL & strJoin

                strSQL = strSQL & "WHERE " & strWhere & " AND " & vbLf
                strSQL = strSQL & "case when T_ERFASSUNGSART.TYP = 'EINZEL' then '1' when T_ERFASSUNGSART.TYP = 'SCHICHT' then '2' when T_ERFASSUNGSART.TYP = 'GEWICHT' then '4' " & vbLf
                strSQL = strSQL & "     When T_ERFASSUNGSART.TYP = 'SUMMEN' then '5' when T_ERFASSUNGSART.TYP = 'MANTEL' then '6' when T_ERFASSUNGSART.TYP = 'HOEHEN' then '7'  else '5' end  = 6  " & vbLf

                DS = sql.Execute(strSQL)

                If DS.Tables(0).Rows.Count > 0 Then
                    dblGesKub = DS.Tables(0).Rows(0)("GKUB")
                    dblGesStk = DS.Tables(0).Rows(0)("GSTK")
                End If
                If dblGesStk > 0 Then
                    Zeile = Zeile + 1
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(2105) & " (" & LoadString(1042) & "/" & LoadString(1041) & "):"
                    objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                    ' Per piece, not per 100 as in case 3: 2.0 over 4 pieces gives 0.5.
                    objExcel.Range("D" & Trim(Str(Zeile))).Value = System.Math.Round((dblGesKub / dblGesStk), AnzNachk)
                    objExcel.Range("D" & Trim(Str(Zeile))).NumberFormat = strFormat
                End If
                ' Same trailing step as the other branches, keeping one spare row after the block.
                Zeile = Zeile + 1

        End Select


    End Sub

End Class
