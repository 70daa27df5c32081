#Region "Imports"

Imports System.Data.OleDb
Imports System.IO.Ports
Imports System.Text.RegularExpressions

#End Region

Partial Public Class F_Start
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writes the header rows for one pile into the sheet at row Zeile and moves Zeile past each
    ''' row it writes. It reads strJoin, strWhere, strFirma and objExcel from the form. ID_Log is
    ''' pasted into the SQL text unchanged.
    ''' </summary>
    Private Sub WritePolter_bis_20210428(strPolter As String, ID_Log As String)

        Dim strSQL As String
        Dim sqlData As DataSet
        Dim strWert As String
        Dim strCoord1 As String = ""
        Dim strCoord2 As String = ""
        Dim strGMS1 As String = ""
        Dim strGMS2 As String = ""
        Dim strNord As String = ""
        Dim strOst As String = ""
        Dim strAbfuhr As String = ""
        Dim strLagerplatz As String = ""
        Dim strBemerkung As String = ""
        Dim strNLPolterID As String = ""

        ' The query sums volume and pieces per group. LOS and LAENGE give one value when minimum
        ' and maximum agree, and a range otherwise. For example, lots 3 and 7 give "3-7", and
        ' lengths 4 and 6 give "4 bis 6". These minimum and maximum values are compared as text.
        strSQL = "SELECT ISNULL(SUM(HAB.KUBATUR),0) KUB, ISNULL(SUM(HAB.STK),0) STK, HAB_KOPF.NAME as LISTE, 
            CASE WHEN max(ISNULL(HAB_LOS_KOPF.LOSNR,'')) = min(ISNULL(HAB_LOS_KOPF.LOSNR,'')) then max(ISNULL(HAB_LOS_KOPF.LOSNR,'')) else  min(ISNULL(HAB_LOS_KOPF.LOSNR,'')) + '-' + max(ISNULL(HAB_LOS_KOPF.LOSNR,'')) end  AS LOS, 
            T_ABFUHRSTATUS.LANG ABFUHR_LANG, POLTER.LAGERPLATZ, POLTER.BEMERKUNG, GEO_POSITION.GEO.STX as COORDINATE1, GEO_POSITION.GEO.STY as COORDINATE2,  CASE WHEN MAX(cast(HAB.LAENGE as nvarchar(15))) =  MIN(cast(HAB.LAENGE as nvarchar(15))) THEN MAX(cast(HAB.LAENGE as nvarchar(15))) ELSE MIN(cast(HAB.LAENGE as nvarchar(15))) + ' bis ' + MAX(cast(HAB.LAENGE as nvarchar(15))) end as LAENGE, POLTER.NL_POLTER_ID " & vbCr
        strSQL += "FROM HAB "
        strSQL += "INNER JOIN HAB_KOPF On HAB_KOPF.ID = HAB.ID_HAB_KOPF "
        strSQL += "LEFT JOIN HAB_LOS_KOPF On HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF "
        strSQL += "LEFT JOIN POLTER On POLTER.ID = HAB.ID_POLTER "
        strSQL += "LEFT JOIN T_ABFUHRSTATUS on POLTER.ID_T_ABFUHRSTATUS = T_ABFUHRSTATUS.ID "
        strSQL += "LEFT JOIN GEO_POSITION On GEO_POSITION.ID = POLTER.ID_GEO_POSITION "
        strSQL += strJoin
        ' The subquery finds the pile that holds record ID_Log. strWhere is applied both inside
        ' and outside the subquery, so it may only name tables joined in both places: HAB,
        ' HAB_LOS_KOPF, POLTER and those in strJoin.
        strSQL += " WHERE POLTER.ID IN "
        strSQL += "(SELECT HAB.ID_POLTER FROM HAB LEFT JOIN HAB_LOS_KOPF On HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF LEFT JOIN POLTER On POLTER.ID = HAB.ID_POLTER "
        strSQL += strJoin & " WHERE HAB.ID = " & ID_Log & " And " & strWhere & ") AND " & strWhere
        strSQL += " GROUP BY HAB_KOPF.NAME, T_ABFUHRSTATUS.LANG , POLTER.LAGERPLATZ, POLTER.BEMERKUNG, GEO_POSITION.GEO.STX, GEO_POSITION.GEO.STY, POLTER.NL_POLTER_ID "

        sqlData = sql.Execute(strSQL)

        Dim KUBATUR As Double
        Dim Anzahl As Long

        ' Only the first result row is read. If there is no row, KUBATUR and Anzahl stay 0, and
        ' the header shows "( 0 Stk 0 Fm )".
        If sqlData.Tables(0).Rows.Count > 0 Then

            KUBATUR = sqlData.Tables(0).Rows(0).Item("KUB")
            Anzahl = sqlData.Tables(0).Rows(0).Item("stk")

            strNLPolterID = sqlData.Tables(0).Rows(0).Item("NL_POLTER_ID") & ""

            ' COORDINATE2 (STY) is labelled north and COORDINATE1 (STX) east. Appending "" turns
            ' DBNull into an empty string. The shown text is cut to 9 characters, and a nonempty
            ' GetGMS result is added in parentheses.
            strCoord1 = IIf(sqlData.Tables(0).Rows(0).Item("COORDINATE2") & "" <> "", "Nord: " & Strings.Left(sqlData.Tables(0).Rows(0).Item("COORDINATE2") & "", 9) & " ", "")
            strGMS1 = GetGMS(sqlData.Tables(0).Rows(0).Item("COORDINATE2") & "")
            ' Decimal commas become dots, because these values are placed in the link URL below.
            strNord = Replace(sqlData.Tables(0).Rows(0).Item("COORDINATE2") & "", ",", ".")
            strOst = Replace(sqlData.Tables(0).Rows(0).Item("COORDINATE1") & "", ",", ".")
            If strGMS1 <> "" Then strCoord1 = strCoord1 & "(" & strGMS1 & ") "
            strCoord2 = IIf(sqlData.Tables(0).Rows(0).Item("COORDINATE1") & "" <> "", "Ost: " & Strings.Left(sqlData.Tables(0).Rows(0).Item("COORDINATE1") & "", 9) & " ", "")
            strGMS2 = GetGMS(sqlData.Tables(0).Rows(0).Item("COORDINATE1") & "")
            If strGMS2 <> "" Then strCoord2 = strCoord2 & "(" & strGMS2 & ") "
            strAbfuhr = IIf(sqlData.Tables(0).Rows(0).Item("ABFUHR_LANG") & "" <> "", "Abfuhr: " & sqlData.Tables(0).Rows(0).Item("ABFUHR_LANG") & " ", "")
            strLagerplatz = IIf(sqlData.Tables(0).Rows(0).Item("LAGERPLATZ") & "" <> "", "Lagerplatz: " & sqlData.Tables(0).Rows(0).Item("LAGERPLATZ") & " ", "")
            strBemerkung = IIf(sqlData.Tables(0).Rows(0).Item("BEMERKUNG") & "" <> "", "Bemerkung: " & sqlData.Tables(0).Rows(0).Item("BEMERKUNG") & "", "")
        End If

        ' The external pile ID is added to the header only when it is present, with its label from
        ' LoadString(2259).
        If strNLPolterID <> "" Then
            strNLPolterID = ", " & LoadString(2259) & ": " & strNLPolterID
        End If


        ' Str puts a leading space before positive numbers. Trim removes it, so the address reads
        ' "A12".
        objExcel.Range("A" & Trim(Str(Zeile))).Value = "PoltNr.:  " & strPolter & strNLPolterID & " ( " & Anzahl & " Stk " & KUBATUR & " Fm ) " & strCoord1 & strCoord2
        objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
        Zeile = Zeile + 1
        strWert = strAbfuhr & strLagerplatz & strBemerkung
        ' The second row is written only when at least one of removal status, storage place or
        ' remark is present. Otherwise Zeile stays where it is.
        If strWert <> "" Then
            objExcel.Range("A" & Trim(Str(Zeile))).Value = strWert
            objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
            Zeile = Zeile + 1
        End If

        ' A map link row is added only for strFirma "ALF". The link is anchored to the selected
        ' cell, so it goes onto the active sheet.
        If strFirma = "ALF" Then
            strWert = "http://geoportal.bayern.de/bayernatlas/?X=" & strNord & "&Y=" & strOst & "&zoom=10&lang=de&topic=ba&bgLayer=atkis&catalogNodes=122&crosshair=marker"
            objExcel.Range("A" & Trim(Str(Zeile))).Select()
            objExcel.ActiveSheet.Hyperlinks.Add(Anchor:=objExcel.Selection, Address:=strWert, TextToDisplay:="Link zu Bayeratlas ...")
            Zeile = Zeile + 1
        End If

    End Sub

End Class
