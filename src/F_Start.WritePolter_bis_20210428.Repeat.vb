Imports HolzlisteNG.Modul1
Imports Microsoft.Office.Interop

Partial Public Class F_Start
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writes one Polter header block into the Excel sheet at the shared row counter Zeile, and
    ''' advances Zeile past every line it writes. It runs one grouped SQL query over HAB joined to
    ''' list header, lot, Polter, removal status and geo position. The query covers the Polter that
    ''' the HAB row ID_Log belongs to, filtered by the shared strJoin and strWhere. From the first
    ''' result row it builds a bold header line with the Polter number, piece count, volume and
    ''' coordinates, then an optional bold detail line. For one strFirma value it also adds a
    ''' hyperlink row.
    ''' </summary>
    Private Sub WritePolter_bis_20210428(strPolter As String, ID_Log As String)
        Dim strSQL As String
        Dim ds As DataSet
        Dim strSum As String
        Dim strCoordinate As String = ""
        Dim strGMS As String = ""
        Dim strX As String = ""
        Dim strY As String = ""
        Dim strAbfuhr As String = ""
        Dim strLagerPlatz As String = ""
        Dim strBemerkung As String = ""
        Dim strAnsprechpartner_vorname As String = ""
        Dim strAnsprechpartner_nachname As String = ""
        Dim strSubStatement(0) As String
        Dim strPMS As String = ""

        ' When the minimum and maximum are equal, LOS and LAENGE collapse to one value; otherwise
        ' they become ranges such as "3-7" or "4 bis 6". LAENGE is compared after casting to
        ' nvarchar, so the ordering is textual: lengths 10 and 4 give "10 bis 4".
        strSQL = "SELECT ISNULL(SUM(HAB.KUBATUR),0) KUB, ISNULL(SUM(HAB.STK),0) STK, HAB_KOPF.NAME as LISTE, " & vbCrLf &
            "            CASE WHEN max(ISNULL(HAB_LOS_KOPF.LOSNR,'')) = min(ISNULL(HAB_LOS_KOPF.LOSNR,'')) then max(ISNULL(HAB_LOS_KOPF.LOSNR,'')) else  min(ISNULL(HAB_LOS_KOPF.LOSNR,'')) + '-' + max(ISNULL(HAB_LOS_KOPF.LOSNR,'')) end  AS LOS, " & vbCrLf &
            "            T_ABFUHRSTATUS.LANG ABFUHR_LANG, POLTER.LAGERPLATZ, POLTER.BEMERKUNG, GEO_POSITION.GEO.STX as COORDINATE1, GEO_POSITION.GEO.STY as COORDINATE2,  CASE WHEN MAX(cast(HAB.LAENGE as nvarchar(15))) =  MIN(cast(HAB.LAENGE as nvarchar(15))) THEN MAX(cast(HAB.LAENGE as nvarchar(15))) ELSE MIN(cast(HAB.LAENGE as nvarchar(15))) + ' bis ' + MAX(cast(HAB.LAENGE as nvarchar(15))) end as LAENGE, POLTER.NL_POLTER_ID " & vbCr
        strSQL = strSQL & "FROM HAB "
        strSQL = strSQL & "INNER JOIN HAB_KOPF On HAB_KOPF.ID = HAB.ID_HAB_KOPF "
        strSQL = strSQL & "LEFT JOIN HAB_LOS_KOPF On HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF "
        strSQL = strSQL & "LEFT JOIN POLTER On POLTER.ID = HAB.ID_POLTER "
        strSQL = strSQL & "LEFT JOIN T_ABFUHRSTATUS on POLTER.ID_T_ABFUHRSTATUS = T_ABFUHRSTATUS.ID "
        strSQL = strSQL & "LEFT JOIN GEO_POSITION On GEO_POSITION.ID = POLTER.ID_GEO_POSITION "
        ' strJoin is appended both here and inside the subquery, and strWhere is used in both
        ' places, so both shared fields must already be set and consistent before this method
        ' runs.
        strSQL = strSQL & strJoin

        strSQL = strSQL & " WHERE POLTER.ID IN "
        ' ID_Log is inserted as literal SQL text, so it must be a plain numeric id string.
        strSQL = strSQL & "(SELECT HAB.ID_POLTER FROM HAB LEFT JOIN HAB_LOS_KOPF On HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF LEFT JOIN POLTER On POLTER.ID = HAB.ID_POLTER " & strJoin & " WHERE HAB.ID = " & ID_Log & " And " & strWhere & ") AND " & strWhere
        ' The grouping can return several rows, for example one per list name, but only row 0 is
        ' read below.
        strSQL = strSQL & " GROUP BY HAB_KOPF.NAME, T_ABFUHRSTATUS.LANG , POLTER.LAGERPLATZ, POLTER.BEMERKUNG, GEO_POSITION.GEO.STX, GEO_POSITION.GEO.STY, POLTER.NL_POLTER_ID "
        ds = sql.Execute(strSQL)
        Dim kub As Double
        Dim stk As Long
        ' With no rows, kub and stk stay 0 and every text part stays empty, so a header reading "(
        ' 0 Stk 0 Fm )" is still written.
        If ds.Tables(0).Rows.Count > 0 Then
            kub = ds.Tables(0).Rows(0).Item("KUB")
            stk = ds.Tables(0).Rows(0).Item("stk")
            Dim liste As String = ds.Tables(0).Rows(0).Item("liste") & ""
            Dim los As String = ds.Tables(0).Rows(0).Item("LOS") & ""
            Dim laenge As String = ds.Tables(0).Rows(0).Item("LAENGE") & ""
            strPMS = ds.Tables(0).Rows(0).Item("NL_POLTER_ID") & ""
            ' COORDINATE2 (GEO.STY) is labelled "Nord" and COORDINATE1 (GEO.STX) "Ost". Left keeps
            ' only the first 9 characters, so "5432109.876" becomes "5432109.8". The GetGMS result
            ' is appended in parentheses only when it is non-empty.
            strX = IIf(ds.Tables(0).Rows(0).Item("COORDINATE2") & "" <> "", "Nord: " & Strings.Left(ds.Tables(0).Rows(0).Item("COORDINATE2") & "", 9) & " ", "")
            strGMS = GetGMS(ds.Tables(0).Rows(0).Item("COORDINATE2") & "")
            If strGMS <> "" Then strX = strX & "(" & strGMS & ") "
            strY = IIf(ds.Tables(0).Rows(0).Item("COORDINATE1") & "" <> "", "Ost: " & Strings.Left(ds.Tables(0).Rows(0).Item("COORDINATE1") & "", 9) & " ", "")
            strGMS = GetGMS(ds.Tables(0).Rows(0).Item("COORDINATE1") & "")
            If strGMS <> "" Then strY = strY & "(" & strGMS & ") "
            ' Each part carries its own label and a trailing space so the parts can be
            ' concatenated directly into strSum; the remark is last and has no trailing space.
            strAbfuhr = IIf(ds.Tables(0).Rows(0).Item("ABFUHR_LANG") & "" <> "", "Abfuhr: " & ds.Tables(0).Rows(0).Item("ABFUHR_LANG") & " ", "")
            strLagerPlatz = IIf(ds.Tables(0).Rows(0).Item("LAGERPLATZ") & "" <> "", "Lagerplatz: " & ds.Tables(0).Rows(0).Item("LAGERPLATZ") & " ", "")
            strBemerkung = IIf(ds.Tables(0).Rows(0).Item("BEMERKUNG") & "" <> "", "Bemerkung: " & ds.Tables(0).Rows(0).Item("BEMERKUNG") & "", "")
            ' The contact parts are always reset here, so strSum only ever holds the status,
            ' storage place and remark.
            strAnsprechpartner_vorname = ""
            strAnsprechpartner_nachname = ""
        End If
        ' The comma and the label from LoadString are added only when an id exists, so the header
        ' never shows an empty label.
        If strPMS <> "" Then strPMS = ", " & LoadString(2259) & ": " & strPMS

        objExcel.Range("A" & Trim(Str(Zeile))).Value = "PoltNr.:  " & strPolter & strPMS & " ( " & stk & " Stk " & kub & " Fm ) " & strX & strY
        objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
        Zeile = Zeile + 1
        strSum = strAbfuhr & strLagerPlatz & strBemerkung & strAnsprechpartner_vorname & strAnsprechpartner_nachname
        ' The detail line is written, and Zeile advanced, only when at least one part is present.
        If strSum <> "" Then
            objExcel.Range("A" & Trim(Str(Zeile))).Value = strSum
            objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
            Zeile = Zeile + 1
        End If

        If strFirma = "ALF" Then
            strCoordinate = "http://geoportal.bayern.de/bayernatlas/?X=" & strX & "&Y=" & strY & "&zoom=10&lang=de&topic=ba&bgLayer=atkis&catalogNodes=122&crosshair=marker"

            ' The cell is selected first because the hyperlink is anchored on objExcel.Selection.
            objExcel.Range("A" & Trim(Str(Zeile))).Select()
            objExcel.ActiveSheet.Hyperlinks.Add(Anchor:=objExcel.Selection, Address:=strCoordinate, TextToDisplay:="Link zu Bayeratlas ...")
            Zeile = Zeile + 1
        End If

    End Sub
End Class
