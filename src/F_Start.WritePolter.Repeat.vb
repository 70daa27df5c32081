' Writes pile summaries and owner address lines for a timber list into the Excel sheet held in
' objExcel. WritePolter sums volume and piece count for the pile that holds one HAB row. It also
' gathers the lot and length ranges and the pile details, formats coordinates through GetGMS, and
' writes a bold header row and word-wrapped detail rows. WriteWaldbesitzer writes one merged row
' per address of a category, built from a caller-chosen field list. Both methods add the
' form-level strJoin and strWhere fragments to their SQL and move the shared Zeile row cursor past
' every row they write, so callers read Zeile afterwards to continue.
Imports Microsoft.Office.Interop
Imports HolzlisteNG.clsKonstanten

Partial Public Class F_Start
    Inherits System.Windows.Forms.Form


Private Sub WritePolter(ByVal strPolter As String, ByVal ID_Log As String)

    Dim strBemerkung As String = ""
    Dim strKoordinateUNau1 As String = ""
    Dim strKoordinateUNau2 As String = ""
    Dim strKoordinate_N As String = ""
    Dim strKoordinate_O As String = ""
    Dim strNord As String = ""
    Dim strOst As String = ""
    Dim strLagerplatz As String = ""
    Dim strAbfuhrstatus As String = ""
    Dim strWegezustand As String = ""
    Dim strPolterID As String = ""
    Dim strHolzschutz As String = ""
    Dim arr() As String
    Dim strUmbruch As String = ""

    ' arr starts with one unset element at index 0; the loop below turns it into an empty string,
    ' so it adds nothing to the joined text.
    ReDim arr(0)

    Dim strSQL As String
    ' LOS and LAENGE collapse to a single value when MIN equals MAX, otherwise they show a range,
    ' e.g. lengths 4 and 5 give "4 bis 5"; the protection flag 1 becomes "ja".
    strSQL = "SELECT ISNULL(SUM(HAB.KUBATUR),0) KUB, ISNULL(SUM(HAB.STK),0) STK, " _
     & "HAB_KOPF.NAME as LISTE, " _
     & "CASE WHEN max(ISNULL(HAB_LOS_KOPF.LOSNR,'')) = min(ISNULL(HAB_LOS_KOPF.LOSNR,'')) then max(ISNULL(HAB_LOS_KOPF.LOSNR,'')) else  min(ISNULL(HAB_LOS_KOPF.LOSNR,'')) + '-' + max(ISNULL(HAB_LOS_KOPF.LOSNR,'')) end  AS LOS, " _
     & "CASE WHEN POLTER.IST_HOLZSCHUTZ = 1 then 'ja' else '' end as IST_HOLZSCHUTZ, " _
     & "T_ABFUHRSTATUS.LANG ABFUHR_LANG,T_WEGEZUSTAND.LANG WEGEZUSTAND_LANG, " _
     & "POLTER.LAGERPLATZ, POLTER.BEMERKUNG, GEO_POSITION.GEO.STX as COORDINATE1, GEO_POSITION.GEO.STY as COORDINATE2, " _
     & " CASE WHEN MAX(cast(HAB.LAENGE as nvarchar(15))) =  MIN(cast(HAB.LAENGE as nvarchar(15))) THEN MAX(cast(HAB.LAENGE as nvarchar(15))) ELSE MIN(cast(HAB.LAENGE as nvarchar(15))) + ' bis ' + MAX(cast(HAB.LAENGE as nvarchar(15))) end as LAENGE, " _
     & "POLTER.NL_POLTER_ID " & vbCr _
     & "FROM HAB " _
     & "INNER JOIN HAB_KOPF On HAB_KOPF.ID = HAB.ID_HAB_KOPF " _
     & "LEFT JOIN HAB_LOS_KOPF On HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF " _
     & "LEFT JOIN POLTER On POLTER.ID = HAB.ID_POLTER " _
     & "LEFT JOIN T_ABFUHRSTATUS on POLTER.ID_T_ABFUHRSTATUS = T_ABFUHRSTATUS.ID " _
     & "LEFT JOIN T_WEGEZUSTAND on POLTER.ID_T_WEGEZUSTAND = T_WEGEZUSTAND.ID " _
     & "LEFT JOIN GEO_POSITION On GEO_POSITION.ID = POLTER.ID_GEO_POSITION "

    strSQL = strSQL & strJoin
    ' The subquery finds the pile containing HAB row ID_Log and strWhere is applied inside and
    ' outside, so only filtered rows of that pile are summed; Val turns a non-numeric ID into 0,
    ' and the invariant culture keeps a decimal point.
    strSQL = strSQL & " WHERE POLTER.ID IN (" _
     & "SELECT DISTINCT HAB.ID_POLTER " _
     & "FROM HAB " _
     & "LEFT JOIN HAB_LOS_KOPF On HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF " _
     & "LEFT JOIN POLTER On POLTER.ID = HAB.ID_POLTER " _
     & strJoin _
     & " WHERE HAB.ID = " & Val(ID_Log).ToString(Globalization.CultureInfo.InvariantCulture) & " And " & strWhere & ") AND " & strWhere

    strSQL = strSQL & " GROUP BY POLTER.IST_HOLZSCHUTZ, T_WEGEZUSTAND.LANG, " _
     & "HAB_KOPF.NAME, " _
     & "T_ABFUHRSTATUS.LANG , POLTER.LAGERPLATZ, POLTER.BEMERKUNG, " _
     & "GEO_POSITION.GEO.STX, GEO_POSITION.GEO.STY, POLTER.NL_POLTER_ID "

    Dim ds As Data.DataSet = sql.Execute(strSQL)
    Dim KUB As Double
    Dim STK As Long

    ' Only the first row is read although grouping by list name can yield several; with no rows
    ' KUB and STK stay 0, arr keeps only its empty element, and the header is still written.
    If ds.Tables(0).Rows.Count > 0 Then
        KUB = ds.Tables(0).Rows(0).Item("KUB")
        STK = ds.Tables(0).Rows(0).Item("stk")
        Dim strLISTE As String = ds.Tables(0).Rows(0).Item("liste") & ""
        Dim strLOS As String = ds.Tables(0).Rows(0).Item("LOS") & ""
        Dim strLAENGE As String = ds.Tables(0).Rows(0).Item("LAENGE") & ""

        ' Coordinate text is cut to 9 characters, e.g. "48.123456789" becomes "48.123456"; the STY
        ' column is labelled north and STX east.
        strKoordinateUNau1 = IIf(ds.Tables(0).Rows(0).Item("COORDINATE2") & "" <> "", "Nord: " & Strings.Left(ds.Tables(0).Rows(0).Item("COORDINATE2") & "", 9) & " ", "")
        strKoordinate_N = GetGMS(ds.Tables(0).Rows(0).Item("COORDINATE2") & "")
        ' Decimal commas become points so the numbers can go into the link query string built
        ' further down.
        strNord = Replace(ds.Tables(0).Rows(0).Item("COORDINATE2") & "", ",", ".")
        strOst = Replace(ds.Tables(0).Rows(0).Item("COORDINATE1") & "", ",", ".")
        If strKoordinate_N <> "" Then
            strKoordinateUNau1 = strKoordinateUNau1 & "(" & strKoordinate_N & ") "
        End If
        strKoordinateUNau2 = IIf(ds.Tables(0).Rows(0).Item("COORDINATE1") & "" <> "", "Ost: " & Strings.Left(ds.Tables(0).Rows(0).Item("COORDINATE1") & "", 9) & " ", "")
        strKoordinate_O = GetGMS(ds.Tables(0).Rows(0).Item("COORDINATE1") & "")
        If strKoordinate_O <> "" Then
            strKoordinateUNau2 = strKoordinateUNau2 & "(" & strKoordinate_O & ") "
        End If
        ReDim Preserve arr(UBound(arr) + 1)
        ' Each detail element is filled only when its value is non-empty and its PK_ switch is on;
        ' every filled element ends with a space so concatenated items stay separated.
        arr(UBound(arr)) = IIf(ds.Tables(0).Rows(0).Item("NL_POLTER_ID") & "" <> "" And PK_PID, LoadString(2259) & ": " & ds.Tables(0).Rows(0).Item("NL_POLTER_ID") & " ", "")

        ReDim Preserve arr(UBound(arr) + 1)
        arr(UBound(arr)) = IIf(ds.Tables(0).Rows(0).Item("WEGEZUSTAND_LANG") & "" <> "" And PK_Wegezustand, LoadString(2077) & ": " & ds.Tables(0).Rows(0).Item("WEGEZUSTAND_LANG") & " ", "")

        ReDim Preserve arr(UBound(arr) + 1)
        arr(UBound(arr)) = IIf(ds.Tables(0).Rows(0).Item("LAGERPLATZ") & "" <> "" And PK_Lagerplatz, LoadString(1375) & ": " & ds.Tables(0).Rows(0).Item("LAGERPLATZ") & " ", "")

        ReDim Preserve arr(UBound(arr) + 1)
        arr(UBound(arr)) = IIf(ds.Tables(0).Rows(0).Item("ABFUHR_LANG") & "" <> "" And PK_Abfuhrstatus, LoadString(479) & ": " & ds.Tables(0).Rows(0).Item("ABFUHR_LANG") & " ", "")

        ReDim Preserve arr(UBound(arr) + 1)
        arr(UBound(arr)) = IIf(ds.Tables(0).Rows(0).Item("IST_HOLZSCHUTZ") & "" <> "" And PK_Holzschutz, LoadString(2102) & ": " & ds.Tables(0).Rows(0).Item("IST_HOLZSCHUTZ") & " ", "")

        ReDim Preserve arr(UBound(arr) + 1)
        arr(UBound(arr)) = IIf(ds.Tables(0).Rows(0).Item("BEMERKUNG") & "" <> "" And PK_Bemerkung, LoadString(2258) & ": " & ds.Tables(0).Rows(0).Item("BEMERKUNG") & " ", "")

        ReDim Preserve arr(UBound(arr) + 1)
    End If

    ' KUB and STK are joined in the current culture, e.g. pile "12" with 30 pieces and 15.5 m³
    ' gives "PoltNr.:  12 ( 30 Stk 15.5 Fm ) " followed by the coordinates unless they get their
    ' own row.
    objExcel.Range("A" & Trim(Str(Zeile)), mvarMissing).Value = _
        "PoltNr.: " & " " & strPolter _
        & " ( " & STK & " Stk " & KUB & " Fm ) " & IIf(lPolterKoordinatenNeueZeile, "", strKoordinateUNau1 & strKoordinateUNau2)
    objExcel.Range("A" & Trim$(Str(Zeile)), mvarMissing).Font.Bold = True

    Zeile = Zeile + 1

    ' With the new-row switch set, the coordinates get their own unbolded row, which the header
    ' then leaves out.
    If lPolterKoordinatenNeueZeile Then
        objExcel.Range("A" & Trim(Str(Zeile)), mvarMissing).Value = strKoordinateUNau1 & strKoordinateUNau2
        Zeile = Zeile + 1
    End If

    ' Elements are packed into lines below 95 characters: with 60 buffered and a 40-character
    ' element, 100 ≥ 95 flushes the 60 as a bold row and starts a new buffer with the 40. One
    ' element over 95 is never split. Line breaks become spaces.
    For i As Short = 0 To UBound(arr)
        arr(i) = Replace(Replace(arr(i), vbCrLf, " "), vbCr, " ") & ""
        If Len(strUmbruch & arr(i)) >= 95 And Len(strUmbruch) > 0 Then
            objExcel.Range("A" & Trim(Str(Zeile)), mvarMissing).Value = strUmbruch
            objExcel.Range("A" & Trim(Str(Zeile)), mvarMissing).Font.Bold = True

            Zeile = Zeile + 1
            strUmbruch = arr(i)
        Else
            strUmbruch = strUmbruch & arr(i)
        End If
    Next

    ' Flushes the last partial line; if every element was empty no detail row is written.
    If strUmbruch <> "" Then
        objExcel.Range("A" & Trim(Str(Zeile)), mvarMissing).Value = strUmbruch
        objExcel.Range("A" & Trim(Str(Zeile)), mvarMissing).Font.Bold = True
        Zeile = Zeile + 1
    End If
    ' For this one strFirma value a hyperlink row is added; Hyperlinks.Add anchors on the current
    ' Selection, so the Select call before it is required.
    If strFirma = "MIBELIX" Then
        ' The link takes the bare north and east numbers, with a decimal point.
        strUmbruch = "http://geoportal.bayern.de/bayernatlas/?X=" & strNord & "&Y=" & strOst & "&zoom=10&lang=de&topic=ba&bgLayer=atkis&catalogNodes=122&crosshair=marker"
        objExcel.Range("A" & Trim(Str(Zeile)), mvarMissing).Select()

        objExcel.ActiveSheet.Hyperlinks.Add(Anchor:=objExcel.Selection _
                , Address:=strUmbruch, TextToDisplay:="Link zu Bayeratlas ...")

        Zeile = Zeile + 1
    End If
End Sub

''' <summary>
''' GetGMS converts decimal degrees to degree-minute-second text: 48.1234 gives 48°, 0.1234 × 60 =
''' 7.404 → 7', 0.404 × 60 = 24.24''. Values outside −100..100 and text that CDbl rejects, such as
''' "", give "".
''' </summary>
Private Function GetGMS(ByVal strCoord As String) As String

    Try
        If CDbl(strCoord) > -100 And CDbl(strCoord) < 100 Then
            Dim dblCoord As Double = strCoord
            ' Fix truncates toward zero and the minutes use the absolute fraction, so −12.5 gives
            ' "-12° 30' 0''".
            Dim shtGrad As Short = Fix(dblCoord)
            Dim dblMinuten As Double = (Math.Abs(dblCoord - shtGrad) * 60)
            Dim shtMinuten As Short = Int(dblMinuten)
            Dim dblSekunden As Double = ((dblMinuten - shtMinuten) * 60)
            GetGMS = shtGrad & "° " & shtMinuten & "' " & Math.Round(dblSekunden, 2) & "''"
        Else
            GetGMS = ""
        End If

    Catch ex As Exception
        GetGMS = ""
    End Try
End Function

''' <summary>
''' Writes addresses of category Num, building each cell from the comma-separated column names in
''' Fields. Each row is merged from column Spalte through L. When iMitoderOhneVertrag is 2, a
''' contract number row follows.
''' </summary>
Private Sub WriteWaldbesitzer(ByVal Num As Integer, ByVal Fields As String, ByVal Spalte As String, ByVal iMitoderOhneVertrag As Short)

    Dim strSQL As String

    ' DISTINCT includes the contract number, so one address linked to two contracts yields two
    ' rows; rows come sorted by short name.
    strSQL = "SELECT DISTINCT ADR.NUMMER, ADR.FIRMA, ADR.KURZBEZEICHNUNG, ADR.VORNAME, ADR.NAME, " _
     & "ADR.STRASSE, ADR.PLZ, ADR.ORT, VERTRAG_KOPF.NUMMER as VERTRAG_NUMMER " _
     & "FROM ADR "
    strSQL = strSQL & " INNER JOIN HAB_RECH_DATA ON ADR.ID = HAB_RECH_DATA.ID_ADR "
    strSQL = strSQL & " LEFT JOIN VERTRAG_KOPF ON VERTRAG_KOPF.ID = HAB_RECH_DATA.ID_VERTRAG_KOPF "
    strSQL = strSQL & " INNER JOIN HAB ON HAB_RECH_DATA.ID_HAB = HAB.ID " _
     & "INNER JOIN HAB_KOPF ON HAB_KOPF.ID = HAB.ID_HAB_KOPF "
    strSQL = strSQL & " left join HAB_LOS_KOPF on HAB.ID_LOS_KOPF = HAB_LOS_KOPF.ID LEFT JOIN POLTER ON POLTER.ID = HAB.ID_POLTER "
    strSQL = strSQL & strJoin
    strSQL = strSQL & " WHERE HAB_RECH_DATA.ID_T_KAT_ADRESS = " & Num & " And " & strWhere
    strSQL = strSQL & " And HAB_RECH_DATA.ID_ADR Is Not NULL ORDER BY KURZBEZEICHNUNG"

    Dim ds As Data.DataSet = sql.Execute(strSQL)
    Dim intSpaltenCounter As Integer
    Dim j As Integer
    Dim strZelle As String
    Dim arrFields() As String = Split(Fields, ",")

    For i As Integer = 0 To ds.Tables(0).Rows.Count - 1

        strZelle = ""
        For j = LBound(arrFields) To UBound(arrFields)
            ' An empty entry in Fields adds a comma: "VORNAME,NAME,,PLZ,ORT" gives "Max Muster,
            ' 12345 Town".
            If Trim(UCase(arrFields(j) & "")) = "" Then
                strZelle = strZelle & ","
            Else
                ' Field names match result columns case-insensitively; names matching no column
                ' are skipped without output.
                For intSpaltenCounter = 0 To ds.Tables(0).Columns.Count - 1
                    If UCase(ds.Tables(0).Columns(intSpaltenCounter).ColumnName) = Trim(UCase(arrFields(j))) Then
                        If UCase(ds.Tables(0).Columns(intSpaltenCounter).ColumnName) = "KNr.:" Then
                            strZelle = IIf(strZelle = "", "Nummer: " & ds.Tables(0).Rows(i)(intSpaltenCounter).ToString(), strZelle & " " & "Nummer: " & ds.Tables(0).Rows(i)(intSpaltenCounter).ToString())
                        ElseIf UCase(ds.Tables(0).Columns(intSpaltenCounter).ColumnName) = "NAME" And ds.Tables(0).Rows(i)(intSpaltenCounter).ToString() & "" = "" Then
                            strZelle = IIf(strZelle = "", ds.Tables(0).Rows(i)("KURZBEZEICHNUNG").ToString() & "", strZelle & " " & ds.Tables(0).Rows(i)("KURZBEZEICHNUNG").ToString())
                        Else
                            strZelle = IIf(strZelle = "", ds.Tables(0).Rows(i)(intSpaltenCounter).ToString() & "", strZelle & " " & ds.Tables(0).Rows(i)(intSpaltenCounter).ToString())
                        End If
                        Exit For
                    End If
                Next
            End If

        Next


        strZelle = Trim(strZelle)
        ' Drops a trailing comma left when Fields ends with an empty entry.
        If Len(strZelle) > 0 And Strings.Right(strZelle, 1) = "," Then strZelle = Strings.Left(strZelle, Len(strZelle) - 1)

        objExcel.Range(Spalte & Trim(Str(Zeile)), mvarMissing).Select()
        objExcel.Selection.value = strZelle

        ' Text longer than 75 characters gets wrapping and a row height of 25.5 so the merged cell
        ' shows two lines.
        objExcel.Range(Spalte & Trim(Str(Zeile)) & ":L" & Trim(Str(Zeile)), mvarMissing).Select()
        objExcel.Selection.MergeCells = True
        If Len(strZelle) > 75 Then
            objExcel.Selection.RowHeight = 25.5
            objExcel.Selection.WrapText = True
        End If
        objExcel.Range(Spalte & Trim(Str(Zeile)), mvarMissing).VerticalAlignment = Excel.Constants.xlTop
        objExcel.Range(Spalte & Trim(Str(Zeile)), mvarMissing).HorizontalAlignment = Excel.Constants.xlLeft

        Zeile = Zeile + 1

        ' The contract row goes in column Spalte of the next row, unmerged, and only when a
        ' contract number exists.
        If iMitoderOhneVertrag = 2 Then
            If ds.Tables(0).Rows(i)("VERTRAG_NUMMER").ToString() & "" <> "" Then
                objExcel.Range(Spalte & Trim(Str(Zeile)), mvarMissing).Select()
                objExcel.Selection.value = LoadString(602) & ": " & ds.Tables(0).Rows(i)("VERTRAG_NUMMER").ToString() & ""
                Zeile = Zeile + 1
            End If
        End If

    Next

End Sub

End Class
