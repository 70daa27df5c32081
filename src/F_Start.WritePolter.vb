' Writes report blocks into an Excel sheet through objExcel and advances the shared row counter
' Zeile after each row it fills. WritePolter runs one grouped query for the pile that holds a
' given HAB record, narrowed by the shared strJoin and strWhere text. It then writes a bold
' header, the coordinates and the pile attributes, packed into lines of limited length. GetGMS
' turns a decimal coordinate into degree, minute and second text for that header.
' WriteWaldbesitzer writes one merged row per address of a category, built from a comma-separated
' field list. Both writers need objExcel, Zeile, strJoin and strWhere set up before they are
' called.
Imports VB = Microsoft.VisualBasic
Imports System.Drawing.Printing
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports System.Windows

Partial Public Class F_Start
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' ID_Log is placed straight into the SQL text as a HAB.ID value. The query sums every matching
    ''' HAB row of the pile that this record belongs to, not just that one record.
    ''' </summary>
    Private Sub WritePolter(strPolter As String, ID_Log As String)

        Dim strSql As String
        Dim dsSql As DataSet
        Dim PKs As String
        Dim strCoord1 As String = ""
        Dim strCoord2 As String = ""
        Dim strGms1 As String = ""
        Dim strGms2 As String = ""
        Dim strNord As String = ""
        Dim strOst As String = ""
        ' Starts with one slot, and each attribute fills the last slot and then grows the array by
        ' one. After the six attributes a seventh, unfilled slot remains, and the loop adds
        ' nothing for it.
        Dim arrPKs(0) As String
        ' KUB and STK stay 0 when the query finds no row, so the header then reads "( 0 Stk 0 Fm
        ' )" and has no coordinates.
        Dim KUB As Double
        Dim STK As Long

        'Polter-Informationen 
        'Löschung: AND HAB_KOPF.ID_T_KAT_MODUL not in(2) das Modul abrollware soll jetzt zugelassen sein
        strSql = "SELECT ISNULL(SUM(HAB.KUBATUR),0) KUB, ISNULL(SUM(HAB.STK),0) STK, HAB_KOPF.NAME as " & _
                "LISTE, " & vbCrLf & "            "


        ' When every lot number is the same, LOS holds that one value. Otherwise it holds
        ' "min-max" with the values compared as text, so lots 12 and 15 give "12-15".
        strSql = strSql & "CASE WHEN max(ISNULL(HAB_LOS_KOPF.LOSNR,'')) = min(ISNULL(HAB_LOS_KOPF.LOSNR,'')) then max(ISNULL(HAB_LOS_KOPF.LOSNR,'')) else " & _
            " min(ISNULL(HAB_LOS_KOPF.LOSNR,'')) + '-' + max(ISNULL(HAB_LOS_KOPF.LOSNR,'')) end  AS LOS, " & vbCrLf & "            "

        ' LAENGE follows the same rule with " bis " as the joiner, for example "4 bis 5". The
        ' lengths are cast to nvarchar, so min and max are also taken as text.
        strSql = strSql & "CASE WHEN POLTER.IST_HOLZSCHUTZ = 1 then 'Ja' else '' end as IST_HOLZSCHUTZ, " & _
            "T_ABFUHRSTATUS.LANG ABFUHR_LANG,T_WEGEZUSTAND.LANG WEGEZUSTAND_LANG, " & _
            "POLTER.LAGERPLATZ, POLTER.BEMERKUNG, " & _
            "GEO_POSITION.GEO.STX as COORDINATE1, GEO_POSITION.GEO.STY as COORDINATE2, " & _
                 " CASE WHEN MAX(cast(HAB.LAENGE as nvarchar(15))) =  MIN(cast(HAB.LAENGE as nvarchar(15))) THEN MAX(cast(HAB.LAENGE as nvarchar(15))) ELSE MIN(cast(HAB.LAENGE as nvarchar(15))) + ' bis ' + MAX(cast(HAB.LAENGE as nvarchar(15))) end as LAENGE, " & "POLTER.NL_POLTER_ID " & vbCr

        strSql = strSql & "FROM HAB "
        strSql = strSql & "INNER JOIN HAB_KOPF On HAB_KOPF.ID = HAB.ID_HAB_KOPF "
        strSql = strSql & "LEFT JOIN HAB_LOS_KOPF On HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF "
        strSql = strSql & "LEFT JOIN POLTER On POLTER.ID = HAB.ID_POLTER "
        strSql = strSql & "LEFT JOIN T_ABFUHRSTATUS on POLTER.ID_T_ABFUHRSTATUS = T_ABFUHRSTATUS.ID "
        strSql = strSql & "LEFT JOIN T_WEGEZUSTAND on POLTER.ID_T_WEGEZUSTAND = T_WEGEZUSTAND.ID "
        strSql = strSql & "LEFT JOIN GEO_POSITION On GEO_POSITION.ID = POLTER.ID_GEO_POSITION "
        strSql = strSql & strJoin
        strSql = strSql & " WHERE POLTER.ID IN "

        ' The subquery picks the pile IDs of record ID_Log that pass strWhere. The outer WHERE
        ' applies strWhere again, so only matching rows of those piles are summed.
        strSql = strSql & "(SELECT DISTINCT HAB.ID_POLTER FROM HAB LEFT JOIN HAB_LOS_KOPF On HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF LEFT JOIN POLTER On POLTER.ID = HAB.ID_POLTER " & strJoin & " WHERE HAB.ID = " & ID_Log & " And " & strWhere & ")"
        strSql = strSql & " AND " & strWhere

        strSql = strSql & " GROUP BY POLTER.IST_HOLZSCHUTZ, T_WEGEZUSTAND.LANG, HAB_KOPF.NAME, T_ABFUHRSTATUS.LANG , POLTER.LAGERPLATZ, POLTER.BEMERKUNG, GEO_POSITION.GEO.STX, GEO_POSITION.GEO.STY, POLTER.NL_POLTER_ID "

        dsSql = sql.Execute(strSql)

        ' HAB_KOPF.NAME is in the GROUP BY, so a pile spread over several lists gives several
        ' rows. Only the first row is read.
        If dsSql.Tables(0).Rows.Count > 0 Then

            KUB = dsSql.Tables(0).Rows(0).Item("KUB")
            ' DataTable column lookup falls back to a case-insensitive match, so "stk" finds the
            ' STK column.
            STK = dsSql.Tables(0).Rows(0).Item("stk")
            ' COORDINATE2 (the GEO.STY value) is shown as Nord and cut to 9 characters, so
            ' "48.12345678" becomes "Nord: 48.123456 ".
            strCoord1 = IIf(dsSql.Tables(0).Rows(0).Item("COORDINATE2") & "" <> "", "Nord: " & VB.Left(dsSql.Tables(0).Rows(0).Item("COORDINATE2") & "", 9) & " ", "")
            strGms1 = GetGMS(dsSql.Tables(0).Rows(0).Item("COORDINATE2") & "")
            ' The map link takes the bare numbers with a decimal point.
            strNord = Replace(dsSql.Tables(0).Rows(0).Item("COORDINATE2") & "", ",", ".")
            strOst = Replace(dsSql.Tables(0).Rows(0).Item("COORDINATE1") & "", ",", ".")

            If strGms1 <> "" Then
                strCoord1 = strCoord1 & "(" & strGms1 & ") "
            End If

            strCoord2 = IIf(dsSql.Tables(0).Rows(0).Item("COORDINATE1") & "" <> "", "Ost: " & VB.Left(dsSql.Tables(0).Rows(0).Item("COORDINATE1") & "", 9) & " ", "")
            strGms2 = GetGMS(dsSql.Tables(0).Rows(0).Item("COORDINATE1") & "")

            If strGms2 <> "" Then
                strCoord2 = strCoord2 & "(" & strGms2 & ") "
            End If


            ' Each entry stays empty unless its value is non-empty and its PK_ switch is on. When
            ' both hold, the entry is the label from LoadString plus the value and a trailing
            ' space.
            arrPKs(UBound(arrPKs)) = IIf(dsSql.Tables(0).Rows(0).Item("NL_POLTER_ID") & "" <> "" And PK_PID, LoadString(2259) & ": " & dsSql.Tables(0).Rows(0).Item("NL_POLTER_ID") & " ", "") ' "NL-PolterID: "
            ReDim Preserve arrPKs(UBound(arrPKs) + 1)
            arrPKs(UBound(arrPKs)) = IIf(dsSql.Tables(0).Rows(0).Item("WEGEZUSTAND_LANG") & "" <> "" And PK_Wegezustand, LoadString(2077) & ": " & dsSql.Tables(0).Rows(0).Item("WEGEZUSTAND_LANG") & " ", "")
            ReDim Preserve arrPKs(UBound(arrPKs) + 1)
            arrPKs(UBound(arrPKs)) = IIf(dsSql.Tables(0).Rows(0).Item("LAGERPLATZ") & "" <> "" And PK_Lagerplatz, LoadString(1375) & ": " & dsSql.Tables(0).Rows(0).Item("LAGERPLATZ") & " ", "")
            ReDim Preserve arrPKs(UBound(arrPKs) + 1)
            arrPKs(UBound(arrPKs)) = IIf(dsSql.Tables(0).Rows(0).Item("ABFUHR_LANG") & "" <> "" And PK_Abfuhrstatus, LoadString(479) & ": " & dsSql.Tables(0).Rows(0).Item("ABFUHR_LANG") & " ", "")
            ReDim Preserve arrPKs(UBound(arrPKs) + 1)
            ' The query returns IST_HOLZSCHUTZ only as 'Ja' or '', so this entry appears only for
            ' piles with the flag set to 1.
            arrPKs(UBound(arrPKs)) = IIf(dsSql.Tables(0).Rows(0).Item("IST_HOLZSCHUTZ") & "" <> "" And PK_Holzschutz, LoadString(2102) & ": " & dsSql.Tables(0).Rows(0).Item("IST_HOLZSCHUTZ") & " ", "") 'Holzschutz
            ReDim Preserve arrPKs(UBound(arrPKs) + 1)
            arrPKs(UBound(arrPKs)) = IIf(dsSql.Tables(0).Rows(0).Item("BEMERKUNG") & "" <> "" And PK_Bemerkung, LoadString(2258) & ": " & dsSql.Tables(0).Rows(0).Item("BEMERKUNG") & " ", "") 'Bemerkung
            ReDim Preserve arrPKs(UBound(arrPKs) + 1)

        End If

        ' When lPolterKoordinatenNeueZeile is set, the coordinates leave the header and go on the
        ' next row instead.
        objExcel.Range("A" & VB.Trim(Str(Zeile))).Value = "PoltNr.:  " & strPolter & " ( " & STK & " Stk " & KUB & " Fm ) " & IIf(lPolterKoordinatenNeueZeile, "", strCoord1 & strCoord2)
        objExcel.Range("A" & VB.Trim(Str(Zeile))).Font.Bold = True

        Zeile = Zeile + 1
        If lPolterKoordinatenNeueZeile Then
            objExcel.Range("A" & VB.Trim(Str(Zeile))).Value = strCoord1 & strCoord2
            Zeile = Zeile + 1
        End If
        PKs = ""


        Dim i As Int16
        'Kopfdatenbereich mit Parametern füllen
        For i = 0 To UBound(arrPKs)

            ' Line breaks in remarks are turned into spaces so each cell gets a single line of
            ' text.
            arrPKs(i) = Replace(Replace(arrPKs(i), vbCrLf, " "), vbCr, " ") & ""

            ' Entries are packed greedily. For example, a 60-character line plus a 40-character
            ' entry gives 100, which reaches 95, so the 60 characters are written and the 40 start
            ' a new line. An entry longer than 95 characters is still written whole, because the
            ' length check also requires PKs to be non-empty.
            If Len(PKs & arrPKs(i)) >= 95 And Len(PKs) > 0 Then

                objExcel.Range("A" & VB.Trim(Str(Zeile))).Value = PKs
                objExcel.Range("A" & VB.Trim(Str(Zeile))).Font.Bold = True

                Zeile = Zeile + 1
                PKs = arrPKs(i)
            Else
                PKs = PKs & arrPKs(i)
            End If
        Next

        ' Writes the last partly filled line. When every entry was empty, no row is used.
        If PKs <> "" Then
            objExcel.Range("A" & VB.Trim(Str(Zeile))).Value = PKs
            objExcel.Range("A" & VB.Trim(Str(Zeile))).Font.Bold = True
            Zeile = Zeile + 1
        End If

        ' X takes the northing and Y the easting, with the commas already turned into points. Both
        ' are empty when the query returned no row.
        If strFirma = "MIBELIX" Then
            PKs = "http://geoportal.bayern.de/bayernatlas/?X=" & strNord & "&Y=" & strOst & "&zoom=10&lang=de&topic=ba&bgLayer=atkis&catalogNodes=122&crosshair=marker"
            objExcel.Range("A" & VB.Trim(Str(Zeile))).Select()
            objExcel.ActiveSheet.Hyperlinks.Add(Anchor:=objExcel.Selection, Address:=PKs, TextToDisplay:="Link zu Bayeratlas ...")
            Zeile = Zeile + 1
        End If


    End Sub


    Private Function GetGMS(strCoord As String) As String

        Dim C1 As Double
        Dim Grad As Short
        Dim Rest1 As Double
        Dim Min As Short
        Dim Sek As Double

        Try

            ' The string is converted to Double for the comparisons. Empty or non-numeric text
            ' makes the conversion throw, and the Catch returns "". Values outside -100 to 100
            ' also return "".
            If strCoord > -100 And strCoord < 100 Then

                C1 = strCoord


                ' Fix truncates toward zero. For 48.5125 this gives Grad 48 and Rest1 = 0.5125 ×
                ' 60 = 30.75, then Min 30 and Sek 45, so the result is "48° 30' 45''".
                Grad = Fix(C1)
                ' Math.Abs keeps the minutes and seconds positive for negative input, so only Grad
                ' carries the sign.
                Rest1 = Math.Abs(C1 - Grad) * 60

                Min = Int(Rest1)
                Sek = (Rest1 - Min) * 60
                GetGMS = Grad & "° " & Min & "' " & Math.Round(Sek, 2) & "''"

            Else
                GetGMS = ""
            End If

        Catch ex As Exception
            GetGMS = ""
        End Try

    End Function

    ''' <summary>
    ''' Spalte is the start column letter of each written row. Rows are merged from that column
    ''' through column L. When iMitoderOhneVertrag is 2, a contract line is added where a contract
    ''' number exists.
    ''' </summary>
    Private Sub WriteWaldbesitzer(Num As Integer, Fields As String, Spalte As String, iMitoderOhneVertrag As Int16)

        Dim strSql As String
        Dim dsSql As DataSet
        Dim strvalue As String
        Dim cData As String
        Dim i As Integer, m As Integer
        Dim arrFields() As String

        ' DISTINCT includes the contract number, so one address linked to two contracts gives two
        ' rows.
        strSql = "SELECT DISTINCT ADR.NUMMER, ADR.FIRMA, ADR.KURZBEZEICHNUNG, ADR.VORNAME, ADR.NAME, ADR.STRASSE, ADR.PLZ, ADR.ORT, VERTRAG_KOPF.NUMMER as VERTRAG_NUMMER " & _
            vbCrLf & "                "
        strSql = strSql & "FROM ADR "
        strSql = strSql & " INNER JOIN HAB_RECH_DATA ON ADR.ID = HAB_RECH_DATA.ID_ADR "
        strSql = strSql & " LEFT JOIN VERTRAG_KOPF ON VERTRAG_KOPF.ID = HAB_RECH_DATA.ID_VERTRAG_KOPF "
        strSql = strSql & " INNER JOIN HAB ON HAB_RECH_DATA.ID_HAB = HAB.ID INNER JOIN HAB_KOPF ON HAB_KOPF.ID = HAB.ID_HAB_KOPF "
        strSql = strSql & " left join HAB_LOS_KOPF on HAB.ID_LOS_KOPF = HAB_LOS_KOPF.ID LEFT JOIN POLTER ON POLTER.ID = HAB.ID_POLTER "
        strSql = strSql & strJoin
        strSql = strSql & " WHERE HAB_RECH_DATA.ID_T_KAT_ADRESS = " & Num & " And " & strWhere
        strSql = strSql & " And HAB_RECH_DATA.ID_ADR Is Not NULL ORDER BY KURZBEZEICHNUNG"

        dsSql = sql.Execute(strSql)

        arrFields = Split(Fields, ",")

        For i = 0 To dsSql.Tables(0).Rows.Count - 1
            cData = ""
            For m = LBound(arrFields) To UBound(arrFields)
                strvalue = ""

                ' An empty field name adds a comma. For example, "VORNAME,NAME,,PLZ,ORT" builds
                ' "Hans Muster, 12345 Ort".
                If Trim(UCase(arrFields(m))) = "" Then
                    cData = cData & ","
                Else

                    For j As Integer = 0 To dsSql.Tables(0).Columns.Count - 1

                        ' Field names are matched to the query columns trimmed and
                        ' case-insensitively. A name that matches no column adds nothing.
                        If UCase(dsSql.Tables(0).Columns(j).ColumnName) = Trim(UCase(arrFields(m))) Then

                            If UCase(dsSql.Tables(0).Columns(j).ColumnName) = "KNr.:" Then
                                cData = IIf(cData = "", "Nummer: " & dsSql.Tables(0).Rows(i).Item(j).ToString, cData & " Nummer: " & dsSql.Tables(0).Rows(i).Item(j).ToString)
                                Exit For
                            End If

                            ' When NAME is empty, KURZBEZEICHNUNG is written in its place.
                            If UCase(dsSql.Tables(0).Columns(j).ColumnName) = "NAME" And (dsSql.Tables(0).Rows(i).Item(j).ToString & "") = "" Then

                                cData = IIf(cData = "", dsSql.Tables(0).Rows(i).Item("KURZBEZEICHNUNG").ToString & "", cData & " " & dsSql.Tables(0).Rows(i).Item("KURZBEZEICHNUNG").ToString)
                                Exit For
                            End If

                            cData = IIf(cData = "", dsSql.Tables(0).Rows(i).Item(j).ToString & "", cData & " " & dsSql.Tables(0).Rows(i).Item(j).ToString)
                            Exit For

                        End If
                    Next

                End If
            Next

            cData = Trim(cData)
            ' Removes a comma left at the end, for example by an empty last entry in Fields.
            If Len(cData) > 0 And VB.Right(cData, 1) = "," Then cData = VB.Left(cData, Len(cData) - 1)

            objExcel.Range(Spalte & VB.Trim(Str(Zeile))).Select()
            objExcel.Selection.value = cData

            objExcel.Range(Spalte & VB.Trim(Str(Zeile)) & ":L" & VB.Trim(Str(Zeile))).Select()
            objExcel.Selection.MergeCells = True

            ' Text longer than 75 characters is wrapped, and the row gets a height of 25.5.
            If Len(cData) > 75 Then
                objExcel.Selection.RowHeight = 25.5
                objExcel.Selection.WrapText = True
            End If


            objExcel.Range(Spalte & VB.Trim(Str(Zeile))).VerticalAlignment = Microsoft.Office.Interop.Excel.Constants.xlTop
            objExcel.Range(Spalte & VB.Trim(Str(Zeile))).HorizontalAlignment = Microsoft.Office.Interop.Excel.Constants.xlLeft

            Zeile = Zeile + 1

            'Vertragsnummer
            If iMitoderOhneVertrag = 2 Then

                ' The contract line goes on its own row in Spalte without merging, and it adds an
                ' extra Zeile step.
                If (dsSql.Tables(0).Rows(i).Item("VERTRAG_NUMMER").ToString & "") <> "" Then
                    objExcel.Range(Spalte & VB.Trim(Str(Zeile))).Select()
                    objExcel.Selection.value = LoadString(602) & ": " & dsSql.Tables(0).Rows(i).Item("VERTRAG_NUMMER").ToString & ""
                    Zeile = Zeile + 1
                End If

            End If

        Next

    End Sub

End Class
