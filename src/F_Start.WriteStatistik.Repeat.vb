' Writes a short block of average values for one T_ERFASSUNGSART type code into the open Excel
' sheet. WriteStatistik runs one or two aggregate SQL queries over HAB and the tables joined to
' it, then divides the resulting sums into per-piece averages. Every query is built from the class
' strings strJoin and strWhere, so these must describe the current selection before the call.
' Results come back as a DataSet from sql.Execute. Output goes to objExcel starting after the
' shared row counter Zeile, which the method advances, so successive calls stack their blocks
' downward in the order they are made.
Imports HolzlisteNG.Erg
Imports Microsoft.VisualBasic.FileIO
Imports Excel = Microsoft.Office.Interop.Excel
Imports System.Runtime.InteropServices

Partial Public Class F_Start
    Inherits Form

#Region "Statistik"
    ''' <summary>
    ''' DSArt picks both the TYP code that rows must map to in the WHERE clause and which averages
    ''' are written. A value outside 1 to 7 matches no Case, so nothing is queried and Zeile stays
    ''' unchanged.
    ''' </summary>
    Private Sub WriteStatistik(ByVal DSArt As Integer)
        Dim ds As DataSet
        Dim strSelect As String
        Dim gLaenge As Double, GStk As Double, GLendKup As Double = 0.0, GKub As Double = 0.0, Gstkmitfolge As Double
        Dim GRM As Double, GATro As Double, GLenMitMittenKub As Double

        ' Every branch uses the same FROM and JOIN chain and differs only in the selected sums and
        ' the code compared at the end of the WHERE clause. A change to the joins therefore has to
        ' be repeated in each branch.
        Select Case DSArt

            Case 1		     ' Hölzer Einzelstück 
                gLaenge = 0.0 : GStk = 0.0 : GKub = 0.0 : GLenMitMittenKub = 0.0
                ' GLAENGE weights each length by its piece count but counts a row with STK of 0, 1
                ' or NULL once. For example, a row with LAENGE 4 and STK 2 plus a row with LAENGE
                ' 5 and STK 0 give 4*2 + 5*1 = 13. GStkMitFolge adds IST_FSTUCK from the
                ' left-joined T_KLST to STK, and ISNULL turns a missing T_KLST row into 0.
                strSelect = "SELECT ISNULL(SUM(LAENGE * case when stk > 1 then stk else 1 end),0) AS GLAENGE, ISNULL(SUM(STK),0) AS GSTK, 
                            SUM(LAENGE) as GLENDKUB,
                            ISNULL(SUM(KUBATUR),0) AS GKUB,SUM(STK + ISNULL(T_KLST.IST_FSTUCK,0)) as GStkMitFolge " & vbCr
                strSelect &= "From HAB  " & vbCr
                strSelect &= "inner join HAB_KOPF On HAB.ID_HAB_KOPF = HAB_KOPF.ID " & vbCr
                strSelect &= "INNER JOIN T_ERFASSUNGSART ON T_ERFASSUNGSART.ID = HAB.ID_T_ERFASSUNGSART " & vbCr
                strSelect &= "left join POLTER On POLTER.ID = HAB.ID_POLTER " & vbCr
                strSelect &= "left join HAB_LOS_KOPF on HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF " & vbCr
                strSelect &= "left join T_KLST On T_KLST.ID = HAB.ID_T_KLST  " & vbCr
                ' strJoin is inserted verbatim after the fixed joins, so it must be empty or a
                ' complete JOIN clause that ends in whitespace.
                strSelect &= strJoin
                ' strWhere is pasted in as raw SQL text and ANDed with the type test. It must
                ' therefore be a full condition on its own, or the statement will not parse.
                strSelect &= "WHERE " & strWhere & " AND " & vbCr
                ' The CASE maps TYP text to a code: EINZEL 1, SCHICHT 2, GEWICHT 4, SUMMEN 5,
                ' MANTEL 6 and HOEHEN 7. Any other TYP, including NULL, falls to the ELSE branch
                ' and gets 5. The string result is compared with an integer, so SQL Server
                ' converts it implicitly.
                strSelect &= "case when T_ERFASSUNGSART.TYP = 'EINZEL' then '1' when T_ERFASSUNGSART.TYP = 'SCHICHT' then '2' when T_ERFASSUNGSART.TYP = 'GEWICHT' then '4'  " & vbCr
                strSelect &= "     When T_ERFASSUNGSART.TYP = 'SUMMEN' then '5' when T_ERFASSUNGSART.TYP = 'MANTEL' then '6' when T_ERFASSUNGSART.TYP = 'HOEHEN' then '7'  else '5' end  = 1  " & vbCr
                ds = sql.Execute(strSelect)

                ' An aggregate without GROUP BY returns exactly one row, even when nothing
                ' matches. The ISNULL wrappers then turn empty sums into 0; the two sums without
                ' one are read as 0 here.
                If ds.Tables(0).Rows.Count > 0 Then
                    gLaenge = ds.Tables(0).Rows(0).Item("GLAENGE")
                    ' IIf evaluates both arguments, which is harmless here because Item returns
                    ' DBNull rather than throwing. The explicit check is needed because assigning
                    ' DBNull directly to a Double raises an InvalidCastException.
                    GLendKup = IIf(IsDBNull(ds.Tables(0).Rows(0).Item("GLENDKUB")), 0, ds.Tables(0).Rows(0).Item("GLENDKUB"))
                    GStk = ds.Tables(0).Rows(0).Item("GSTK")
                    GKub = ds.Tables(0).Rows(0).Item("GKUB")
                    ' Gstkmitfolge is the divisor for the average length and the volume per piece
                    ' below. With STK 3 and IST_FSTUCK 1 on a single row, it is 4 while GStk stays
                    ' 3.
                    Gstkmitfolge = IIf(IsDBNull(ds.Tables(0).Rows(0).Item("GStkMitFolge")), 0, ds.Tables(0).Rows(0).Item("GStkMitFolge"))
                End If

                ' This query uses the same joins and filter as the previous one, so its sum of
                ' LAENGE times KUBATUR covers exactly the same HAB rows.
                strSelect = "Select isnull(SUM(LAENGE*KUBATUR),0) As GLENKUB  " & vbCr
                strSelect &= "From HAB  " & vbCr
                strSelect &= "inner join HAB_KOPF On HAB.ID_HAB_KOPF = HAB_KOPF.ID " & vbCr
                strSelect &= "INNER JOIN T_ERFASSUNGSART ON T_ERFASSUNGSART.ID = HAB.ID_T_ERFASSUNGSART " & vbCr
                strSelect &= "left join POLTER On POLTER.ID = HAB.ID_POLTER " & vbCr
                strSelect &= "left join HAB_LOS_KOPF on HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF " & vbCr
                strSelect &= "left join T_KLST On T_KLST.ID = HAB.ID_T_KLST  " & vbCr
                strSelect &= strJoin
                strSelect &= "WHERE " & strWhere & " AND " & vbCr
                strSelect &= "case when T_ERFASSUNGSART.TYP = 'EINZEL' then '1' when T_ERFASSUNGSART.TYP = 'SCHICHT' then '2' when T_ERFASSUNGSART.TYP = 'GEWICHT' then '4'  " & vbCr
                strSelect &= "     When T_ERFASSUNGSART.TYP = 'SUMMEN' then '5' when T_ERFASSUNGSART.TYP = 'MANTEL' then '6' when T_ERFASSUNGSART.TYP = 'HOEHEN' then '7'  else '5' end  = 1  " & vbCr
                ds = sql.Execute(strSelect)
                If ds.Tables(0).Rows.Count > 0 Then
                    GLenMitMittenKub = ds.Tables(0).Rows(0).Item("GLENKUB")
                End If

                ' The row is written only when pieces exist, which keeps an empty selection from
                ' producing a label with no value. The division itself uses Gstkmitfolge.
                If GStk > 0 Then
                    Zeile += 1
                    ' Str puts a leading space before positive numbers, so Trim is needed to build
                    ' an address such as "A12" instead of "A 12". Zeile is incremented before
                    ' writing, so each block starts one row below the previous position.
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(2767) & " (m):"
                    objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                    ' Using the numbers above, 13 / 3 rounds to 4.33, and the "0.0" format
                    ' displays it as 4.3.
                    objExcel.Range("D" & Trim(Str(Zeile))).Value = Math.Round(gLaenge / Gstkmitfolge, 2)
                    objExcel.Range("D" & Trim(Str(Zeile))).NumberFormat = "0.0"
                End If

                ' The formula treats the total volume as a single cylinder of total length gLaenge
                ' and solves V = π d² L / 4 for d. The gLaenge > 0 test prevents a division by
                ' zero.
                If gLaenge > 0 Then
                    Zeile += 1
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(1976) & " (cm):"
                    objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                    ' For example, GKub 1.0 and gLaenge 50 give sqrt(4 / 157.08) = 0.1596 m.
                    ' Multiplying by 100 gives 15.96 cm, which the "0" format shows as 16.
                    objExcel.Range("D" & Trim(Str(Zeile))).Value = Math.Round(Math.Sqrt(4 * GKub / (gLaenge * 3.1416)) * 100, 2)
                    objExcel.Range("D" & Trim(Str(Zeile))).NumberFormat = "0"
                End If

                If GStk > 0 Then
                    Zeile += 1
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(2105) & " (" & LoadString(1042) & "/" & LoadString(1041) & "):"
                    objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                    ' AnzNachk and strFormat come from the class, so the rounding and the
                    ' displayed decimals follow whatever precision the rest of the report uses.
                    objExcel.Range("D" & Trim(Str(Zeile))).Value = Math.Round(GKub / Gstkmitfolge, AnzNachk)
                    objExcel.Range("D" & Trim(Str(Zeile))).NumberFormat = strFormat
                End If
                ' This extra increment leaves one empty row under the block, separating it from
                ' whatever is written next. Every branch does the same.
                Zeile += 1
            ' Codes 2 and 7 share one query through the IN (2,7) test, so SCHICHT and HOEHEN rows
            ' are summed together into a single average.
            Case 2, 7
                GRM = 0.0 : GStk = 0.0
                strSelect = "SELECT ISNULL(SUM(MENGE_RM),0) AS GRM, ISNULL(SUM(STK),0) as GSTK " & vbCr
                strSelect &= "From HAB  " & vbCr
                strSelect &= "inner join HAB_KOPF On HAB.ID_HAB_KOPF = HAB_KOPF.ID " & vbCr
                strSelect &= "INNER JOIN T_ERFASSUNGSART ON T_ERFASSUNGSART.ID = HAB.ID_T_ERFASSUNGSART " & vbCr
                strSelect &= "left join POLTER On POLTER.ID = HAB.ID_POLTER " & vbCr
                strSelect &= "left join HAB_LOS_KOPF on HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF " & vbCr
                strSelect &= "left join T_KLST On T_KLST.ID = HAB.ID_T_KLST  " & vbCr
                strSelect &= strJoin
                strSelect &= "WHERE " & strWhere & " AND " & vbCr
                strSelect &= "case when T_ERFASSUNGSART.TYP = 'EINZEL' then '1' when T_ERFASSUNGSART.TYP = 'SCHICHT' then '2' when T_ERFASSUNGSART.TYP = 'GEWICHT' then '4'  " & vbCr
                strSelect &= "     When T_ERFASSUNGSART.TYP = 'SUMMEN' then '5' when T_ERFASSUNGSART.TYP = 'MANTEL' then '6' when T_ERFASSUNGSART.TYP = 'HOEHEN' then '7'  else '5' end  in (2,7)  " & vbCr
                ds = sql.Execute(strSelect)
                If ds.Tables(0).Rows.Count > 0 Then
                    GStk = ds.Tables(0).Rows(0).Item("GSTK")
                    GRM = ds.Tables(0).Rows(0).Item("GRM")
                End If
                If GStk > 0 Then
                    Zeile += 1
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(575) & " (" & LoadString(910) & "/" & LoadString(1041) & "):"
                    objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                    ' MENGE_RM is averaged over STK. For example, GRM 45 over GStk 20 gives 2.25.
                    objExcel.Range("D" & Trim(Str(Zeile))).Value = Math.Round(GRM / GStk, 2)
                    objExcel.Range("D" & Trim(Str(Zeile))).NumberFormat = "0.000"
                End If
                Zeile += 1
            Case 3 ' Derbholz / 100 Stk
                GKub = 0.0 : GStk = 0.0
                strSelect = "SELECT ISNULL(SUM(KUBATUR),0) AS GKUB, ISNULL(SUM(STK),0) as GSTK " & vbCr
                strSelect &= "From HAB  " & vbCr
                strSelect &= "inner join HAB_KOPF On HAB.ID_HAB_KOPF = HAB_KOPF.ID " & vbCr
                strSelect &= "INNER JOIN T_ERFASSUNGSART ON T_ERFASSUNGSART.ID = HAB.ID_T_ERFASSUNGSART " & vbCr
                strSelect &= "left join POLTER On POLTER.ID = HAB.ID_POLTER " & vbCr
                strSelect &= "left join HAB_LOS_KOPF on HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF " & vbCr
                strSelect &= "left join T_KLST On T_KLST.ID = HAB.ID_T_KLST  " & vbCr
                strSelect &= strJoin
                strSelect &= "WHERE " & strWhere & " AND " & vbCr
                strSelect &= "case when T_ERFASSUNGSART.TYP = 'EINZEL' then '1' when T_ERFASSUNGSART.TYP = 'SCHICHT' then '2' when T_ERFASSUNGSART.TYP = 'GEWICHT' then '4'  " & vbCr
                strSelect &= "     When T_ERFASSUNGSART.TYP = 'SUMMEN' then '5' when T_ERFASSUNGSART.TYP = 'MANTEL' then '6' when T_ERFASSUNGSART.TYP = 'HOEHEN' then '7'  else '5' end  = 3  " & vbCr
                ds = sql.Execute(strSelect)
                If ds.Tables(0).Rows.Count > 0 Then
                    GKub = ds.Tables(0).Rows(0).Item("GKUB")
                    GStk = ds.Tables(0).Rows(0).Item("GSTK")
                End If
                If GStk > 0 Then
                    Zeile += 1
                    ' The label and the value express volume per 100 pieces rather than per piece.
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(2105) & " (" & LoadString(1042) & "/100" & LoadString(1041) & "):"
                    objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                    ' For example, GKub 12.5 with GStk 250 gives 12.5 * 100 / 250 = 5, rounded to
                    ' AnzNachk places.
                    objExcel.Range("D" & Trim(Str(Zeile))).Value = Math.Round(GKub * 100 / GStk, AnzNachk)
                    objExcel.Range("D" & Trim(Str(Zeile))).NumberFormat = strFormat
                End If
                Zeile += 1
            Case 4 'ATRO
                GKub = 0.0 : GATro = 0.0
                strSelect = "SELECT ISNULL(SUM(MENGE_ATTO),0) AS GATRO, ISNULL(SUM(STK),0) as GSTK " & vbCr
                strSelect &= "From HAB  " & vbCr
                strSelect &= "inner join HAB_KOPF On HAB.ID_HAB_KOPF = HAB_KOPF.ID " & vbCr
                strSelect &= "INNER JOIN T_ERFASSUNGSART ON T_ERFASSUNGSART.ID = HAB.ID_T_ERFASSUNGSART " & vbCr
                strSelect &= "left join POLTER On POLTER.ID = HAB.ID_POLTER " & vbCr
                strSelect &= "left join HAB_LOS_KOPF on HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF " & vbCr
                strSelect &= "left join T_KLST On T_KLST.ID = HAB.ID_T_KLST  " & vbCr
                strSelect &= strJoin
                strSelect &= "WHERE " & strWhere & " AND " & vbCr
                strSelect &= "case when T_ERFASSUNGSART.TYP = 'EINZEL' then '1' when T_ERFASSUNGSART.TYP = 'SCHICHT' then '2' when T_ERFASSUNGSART.TYP = 'GEWICHT' then '4'  " & vbCr
                ' The code 4 comes only from TYP GEWICHT in the CASE mapping.
                strSelect &= "     When T_ERFASSUNGSART.TYP = 'SUMMEN' then '5' when T_ERFASSUNGSART.TYP = 'MANTEL' then '6' when T_ERFASSUNGSART.TYP = 'HOEHEN' then '7'  else '5' end  = 4  " & vbCr
                ds = sql.Execute(strSelect)
                If ds.Tables(0).Rows.Count > 0 Then
                    GATro = ds.Tables(0).Rows(0).Item("GATRO")
                    GStk = ds.Tables(0).Rows(0).Item("GSTK")
                End If
                ' Two rows are written here: first the plain MENGE_ATTO total, then that total
                ' divided by the piece count. Both use the "0.000" format.
                If GStk > 0 Then
                    Zeile += 1
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(912)
                    objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                    objExcel.Range("D" & Trim(Str(Zeile))).Value = GATro
                    objExcel.Range("D" & Trim(Str(Zeile))).NumberFormat = "0.000"
                    Zeile += 1
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(912) & " (" & LoadString(912) & "/" & LoadString(1041) & "):"
                    objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                    ' For example, GATro 7.5 over GStk 3 gives 2.5.
                    objExcel.Range("D" & Trim(Str(Zeile))).Value = Math.Round(GATro / GStk, 2)
                    objExcel.Range("D" & Trim(Str(Zeile))).NumberFormat = "0.000"
                End If
                Zeile += 1
            ' Besides SUMMEN rows, this branch also receives every row whose TYP is not one of the
            ' listed values, because the CASE defaults to 5.
            Case 5
                gLaenge = 0.0 : GStk = 0.0 : GKub = 0.0 : GLenMitMittenKub = 0.0
                ' Unlike code 1, GLAENGE here multiplies LAENGE by STK without clamping, so a row
                ' with STK 0 adds no length.
                strSelect = "SELECT ISNULL(SUM(LAENGE*STK),0) AS GLAENGE, ISNULL(SUM(STK),0) AS GSTK, ISNULL(SUM(KUBATUR),0) AS GKUB, ISNULL(SUM(LAENGE*KUBATUR),0) AS GLENKUB  " & vbCr
                strSelect &= "From HAB  " & vbCr
                strSelect &= "inner join HAB_KOPF On HAB.ID_HAB_KOPF = HAB_KOPF.ID " & vbCr
                strSelect &= "INNER JOIN T_ERFASSUNGSART ON T_ERFASSUNGSART.ID = HAB.ID_T_ERFASSUNGSART " & vbCr
                strSelect &= "left join POLTER On POLTER.ID = HAB.ID_POLTER " & vbCr
                strSelect &= "left join HAB_LOS_KOPF on HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF " & vbCr
                strSelect &= "left join T_KLST On T_KLST.ID = HAB.ID_T_KLST  " & vbCr
                strSelect &= strJoin
                strSelect &= "WHERE " & strWhere & " AND " & vbCr
                strSelect &= "case when T_ERFASSUNGSART.TYP = 'EINZEL' then '1' when T_ERFASSUNGSART.TYP = 'SCHICHT' then '2' when T_ERFASSUNGSART.TYP = 'GEWICHT' then '4'  " & vbCr
                strSelect &= "     When T_ERFASSUNGSART.TYP = 'SUMMEN' then '5' when T_ERFASSUNGSART.TYP = 'MANTEL' then '6' when T_ERFASSUNGSART.TYP = 'HOEHEN' then '7'  else '5' end  = 5  " & vbCr
                ds = sql.Execute(strSelect)
                If ds.Tables(0).Rows.Count > 0 Then
                    gLaenge = ds.Tables(0).Rows(0).Item("GLAENGE")
                    GStk = ds.Tables(0).Rows(0).Item("GSTK")
                    GKub = ds.Tables(0).Rows(0).Item("GKUB")
                    GLenMitMittenKub = ds.Tables(0).Rows(0).Item("GLENKUB")
                End If
                ' Only the volume per piece is written for this code. Both the numerator and the
                ' divisor come from the same query.
                If GStk > 0 Then
                    Zeile += 1
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(2105) & " (" & LoadString(1042) & "/" & LoadString(1041) & "):"
                    objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                    objExcel.Range("D" & Trim(Str(Zeile))).Value = Math.Round(GKub / GStk, AnzNachk)
                    objExcel.Range("D" & Trim(Str(Zeile))).NumberFormat = strFormat
                End If
                Zeile += 1
            Case 6 ' mit Rinde ergänzt 1.1.0.12
                GKub = 0.0 : GStk = 0.0
                strSelect = "SELECT ISNULL(SUM(KUBATUR),0) AS GKUB, ISNULL(SUM(STK),0) as GSTK " & vbCr
                strSelect &= "From HAB  " & vbCr
                strSelect &= "inner join HAB_KOPF On HAB.ID_HAB_KOPF = HAB_KOPF.ID " & vbCr
                strSelect &= "INNER JOIN T_ERFASSUNGSART ON T_ERFASSUNGSART.ID = HAB.ID_T_ERFASSUNGSART " & vbCr
                strSelect &= "left join POLTER On POLTER.ID = HAB.ID_POLTER " & vbCr
                strSelect &= "left join HAB_LOS_KOPF on HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF " & vbCr
                strSelect &= "left join T_KLST On T_KLST.ID = HAB.ID_T_KLST  " & vbCr
                strSelect &= strJoin
                strSelect &= "WHERE " & strWhere & " AND " & vbCr
                ' The code 6 comes only from TYP MANTEL in the CASE mapping.
                strSelect &= "case when T_ERFASSUNGSART.TYP = 'EINZEL' then '1' when T_ERFASSUNGSART.TYP = 'SCHICHT' then '2' when T_ERFASSUNGSART.TYP = 'GEWICHT' then '4'  " & vbCr
                strSelect &= "     When T_ERFASSUNGSART.TYP = 'SUMMEN' then '5' when T_ERFASSUNGSART.TYP = 'MANTEL' then '6' when T_ERFASSUNGSART.TYP = 'HOEHEN' then '7'  else '5' end  = 6  " & vbCr
                ds = sql.Execute(strSelect)
                If ds.Tables(0).Rows.Count > 0 Then
                    GKub = ds.Tables(0).Rows(0).Item("GKUB")
                    GStk = ds.Tables(0).Rows(0).Item("GSTK")
                End If
                If GStk > 0 Then
                    Zeile += 1
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(2105) & " (" & LoadString(1042) & "/" & LoadString(1041) & "):"
                    objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                    ' The average is rounded to AnzNachk places and displayed with strFormat,
                    ' matching the formatting used for codes 1 and 5.
                    objExcel.Range("D" & Trim(Str(Zeile))).Value = Math.Round(GKub / GStk, AnzNachk)
                    objExcel.Range("D" & Trim(Str(Zeile))).NumberFormat = strFormat
                End If
                Zeile += 1
        End Select


    End Sub

#End Region

End Class
