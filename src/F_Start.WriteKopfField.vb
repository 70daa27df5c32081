' Writes header lines into an Excel sheet. Each routine runs a SQL query through the shared sql
' object and writes labels into column A, and values into column A or D, at the shared row counter
' Zeile. Zeile advances by one for every line written. WriteKopfField builds its own query over
' HAB and its joined header, lot and lookup tables, limited by the form's strJoin and strWhere.
' FindKopf takes a ready-made query and fills the sheet the same way, while WriteWaldort and
' WriteAnschriftBeleg write a forest location line and up to four customer address lines. objExcel
' and Zeile must be set up before any call.
Imports Microsoft.Office.Interop

Partial Public Class F_Start
    Inherits System.Windows.Forms.Form


#Region "neue Kopf- und Fußfelder"

    ''' <summary>
    ''' Feld is a SQL column expression, and LoadString(strID) supplies the bold label. When
    ''' lUntereinander is False, all distinct values go comma-separated into one row. When it is
    ''' True, each value gets its own row and only the first row carries the label. bLeereKopfzeilen
    ''' writes the label even when no value is found.
    ''' </summary>
    Private Sub WriteKopfField(Feld As String, strID As Long, lUntereinander As Boolean, Optional strZusatz As String = "", Optional bLeereKopfzeilen As Boolean = False)

        'Dieser Teil liest bereits die Fussfelder zur weiteren Konvertierung von einzelnen Codes in vollen String aus

        Dim SQLSTRING As String
        Dim FeldString As String
        Dim myDataSet As DataSet
        Dim myDataRow As DataRow
        Dim Orderby As String = ""
        Dim Groupby As String = ""
        Dim bFirst As Boolean

        ' A field whose text contains LOS also selects HAB_LOS_KOPF.LOSNR, so grouping yields one
        ' row per lot and value, ordered by lot number. Only column 0, the field, is written, so
        ' the same value can appear once per lot.
        If InStr(Feld, "LOS") > 0 Then
            Groupby = ", HAB_LOS_KOPF.LOSNR"
            Orderby = " ORDER BY HAB_LOS_KOPF.LOSNR, " & Feld
        Else
            Groupby = ""
            Orderby = ""
        End If

        ' GROUP BY on the field makes the values distinct. strJoin and strWhere are form-level
        ' strings that must already hold the extra joins and the selection filter. Feld is
        ' inserted as plain text, so it must be a valid expression over these tables and aliases.
        SQLSTRING = "Select " & Feld & Groupby & " from HAB
            inner Join HAB_KOPF on HAB_KOPF.ID = HAB.ID_HAB_KOPF
            Left Join HAB_KOPF_DEF on HAB_KOPF_DEF.ID_HAB_KOPF = HAB_KOPF.ID
            Left Join HAB_LOS_KOPF on HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF
            Left Join POLTER on POLTER.ID = HAB.ID_POLTER
            --Left Join POLTER_FREE on POLTER_FREE.ID_POLTER = POLTER.ID
            Left Join HAB_ZUSATZ on HAB_ZUSATZ.ID_HAB = HAB.ID
            LEFT JOIN T_FWJ on T_FWJ.ID = HAB_KOPF.ID_T_FWJ
            left join ACL on acl.ID = HAB_KOPF.ID_ACL
            left join ADR ADR_WB on ADR_WB.ID = HAB_KOPF_DEF.ID_ADR_WB
			left join T_ZUGANGSART on T_ZUGANGSART.ID = HAB_KOPF_DEF.ID_T_ZUGANGSART
			left join T_ZUGANGSART as T_ZUGANGSART_LOS on T_ZUGANGSART_LOS.ID = HAB_LOS_KOPF.ID_T_ZUGANGSART
			left join T_LIEFERART as T_LIEFERART_EK on T_LIEFERART_EK.ID = HAB_KOPF_DEF.ID_T_LIEFERART_EK
			left join T_LIEFERART as T_LIEFERART_EK_LOS on T_LIEFERART_EK_LOS.ID = HAB_LOS_KOPF.ID_T_LIEFERART_EK
			left join T_LIEFERART as T_LIEFERART_VK on T_LIEFERART_VK.ID = HAB_KOPF_DEF.ID_T_LIEFERART_VK
			left join T_LIEFERART as T_LIEFERART_VK_LOS on T_LIEFERART_VK_LOS.ID = HAB_LOS_KOPF.ID_T_LIEFERART_VK
			left join T_EINSCHLAGSART on T_EINSCHLAGSART.ID = HAB_KOPF_DEF.ID_T_EINSCHLAGSART
			left join T_EINSCHLAGSART as T_EINSCHLAGSART_LOS on T_EINSCHLAGSART_LOS.ID = HAB_LOS_KOPF.ID_T_EINSCHLAGSART
			left join T_RUECKEART on T_RUECKEART.ID = HAB_KOPF_DEF.ID_T_RUECKEART
			left join T_RUECKEART as T_RUECKEART_LOS on T_RUECKEART_LOS.ID = HAB_LOS_KOPF.ID_T_RUECKEART
			left join T_ABFUHR on T_ABFUHR.ID = HAB_KOPF_DEF.ID_T_ABFUHR
			left join T_ABFUHR as T_ABFUHR_LOS on T_ABFUHR_LOS.ID = HAB_LOS_KOPF.ID_T_ABFUHR
			left join T_PROJEKT on T_PROJEKT.ID = HAB_KOPF_DEF.ID_T_PROJEKT
			left join T_PROJEKT as T_PROJEKT_LOS on T_PROJEKT_LOS.ID = HAB_LOS_KOPF.ID_T_PROJEKT
			left join T_OBJEKT on T_OBJEKT.ID = HAB_KOPF_DEF.ID_T_OBJEKT
			left join T_OBJEKT as T_OBJEKT_LOS on T_OBJEKT_LOS.ID = HAB_LOS_KOPF.ID_T_OBJEKT
			left join T_RELTABLE RT1 on RT1.ID = HAB_KOPF_DEF.ID_T_RELTABLE1
			left join T_RELTABLE RT1_LOS on RT1_LOS.ID = HAB_LOS_KOPF.ID_T_RELTABLE1
			left join T_RELTABLE RT2 on RT2.ID = HAB_KOPF_DEF.ID_T_RELTABLE2
			left join T_RELTABLE RT2_LOS on RT2_LOS.ID = HAB_LOS_KOPF.ID_T_RELTABLE2
			left join T_RELTABLE RT3 on RT3.ID = HAB_KOPF_DEF.ID_T_RELTABLE3
			left join T_RELTABLE RT3_LOS on RT3_LOS.ID = HAB_LOS_KOPF.ID_T_RELTABLE3
			left join T_RELTABLE RT4 on RT4.ID = HAB_KOPF_DEF.ID_T_RELTABLE4
			left join T_RELTABLE RT4_LOS on RT4_LOS.ID = HAB_LOS_KOPF.ID_T_RELTABLE4
			left join T_RELTABLE RT5 on RT5.ID = HAB_KOPF_DEF.ID_T_RELTABLE5
			left join T_RELTABLE RT5_LOS on RT5_LOS.ID = HAB_LOS_KOPF.ID_T_RELTABLE5
            " & strJoin & " WHERE " & strWhere & "
            group by " & Feld & Groupby & Orderby

        If lUntereinander = False Then
            FeldString = ""
            ' Only the query is checked: on failure a message names the field and nothing is
            ' written. After a successful query, On Error Resume Next stays in effect for the rest
            ' of the method, so a failing Excel call is skipped instead of raised.
            On Error Resume Next
            myDataSet = sql.Execute(SQLSTRING)
            If Err.Number <> 0 Then
                MsgBox("Fehler beim Laden des Kopffeldes " & Feld & "." & vbCrLf & Err.Description)
                On Error GoTo 0
                Exit Sub
            End If
            ' Each value is followed by a comma. For example, rows A and B give "A,B,", and the
            ' trailing comma is cut below to give "A,B".
            For Each myDataRow In myDataSet.Tables(0).Rows
                FeldString = FeldString & myDataRow(0).ToString & ","
            Next
            FeldString = Trim(FeldString)
            If FeldString <> "" Then
                ' A single empty row gives ",", which becomes "" here, so no line is written
                ' unless bLeereKopfzeilen is set.
                If Mid(FeldString, Len(FeldString), 1) = "," Then FeldString = Mid(FeldString, 1, Len(FeldString) - 1)
            End If
            If FeldString <> "" Or bLeereKopfzeilen Then
                ' strZusatz is added to the label only in one-line mode. The list mode ignores it.
                objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(strID) & strZusatz
                objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                ' The text format keeps Excel from converting values such as codes with leading
                ' zeros or date-like strings into numbers or dates.
                objExcel.Range("D" & Trim(Str(Zeile))).NumberFormat = "@"
                objExcel.Range("D" & Trim(Str(Zeile))).Value = FeldString
                Zeile = Zeile + 1
            End If
        Else
            On Error Resume Next
            myDataSet = sql.Execute(SQLSTRING)
            If Err.Number <> 0 Then
                MsgBox("Fehler beim Laden des Kopffeldes " & Feld & "." & vbCrLf & Err.Description)
                On Error GoTo 0
                Exit Sub
            End If
            bFirst = True
            For Each myDataRow In myDataSet.Tables(0).Rows
                FeldString = myDataRow(0).ToString
                ' Empty values are skipped row by row, so the label lands on the first non-empty
                ' value.
                If FeldString <> "" Or bLeereKopfzeilen Then
                    If bFirst = True Then
                        objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(strID)
                        objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                        bFirst = False
                    End If
                    objExcel.Range("D" & Trim(Str(Zeile))).NumberFormat = "@"
                    objExcel.Range("D" & Trim(Str(Zeile))).Value = FeldString
                    Zeile = Zeile + 1
                End If
            Next
            ' With bLeereKopfzeilen, one more label-only row is added after the loop, even when
            ' value rows were already written above it.
            If bLeereKopfzeilen Then
                objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(strID)
                objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                Zeile = Zeile + 1
            End If
        End If

    End Sub

    ''' <summary>
    ''' Uses the same output logic as WriteKopfField, but the caller passes the complete query in
    ''' Sqlstr, and only its first column is used. No On Error handling is set here, so a query
    ''' error propagates to the caller.
    ''' </summary>
    Private Sub FindKopf(Feld As String, Sqlstr As String, strID As Long, lUntereinander As Boolean, Optional strZusatz As String = "", Optional bLeereKopfzeilen As Boolean = False)

        'Dieser Teil liest bereits die Fussfelder zur weiteren Konvertierung von einzelnen Codes in vollen String aus

        Dim FeldString As String
        Dim myDataSet As DataSet
        Dim myDataRow As DataRow
        Dim bFirst As Boolean

        If lUntereinander = False Then
            FeldString = ""
            myDataSet = sql.Execute(Sqlstr)
            For Each myDataRow In myDataSet.Tables(0).Rows
                FeldString = FeldString & myDataRow(0).ToString & ","
            Next
            FeldString = Trim(FeldString)
            If FeldString <> "" Then
                If Mid(FeldString, Len(FeldString), 1) = "," Then FeldString = Mid(FeldString, 1, Len(FeldString) - 1)
            End If
            If FeldString <> "" Or bLeereKopfzeilen Then
                objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(strID) & strZusatz
                objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                objExcel.Range("D" & Trim(Str(Zeile))).NumberFormat = "@"
                objExcel.Range("D" & Trim(Str(Zeile))).Value = FeldString
                Zeile = Zeile + 1
            End If
        Else
            myDataSet = sql.Execute(Sqlstr)
            bFirst = True
            For Each myDataRow In myDataSet.Tables(0).Rows
                FeldString = myDataRow(0).ToString
                If FeldString <> "" Or bLeereKopfzeilen Then
                    If bFirst = True Then
                        objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(strID)
                        objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                        bFirst = False
                    End If
                    objExcel.Range("D" & Trim(Str(Zeile))).NumberFormat = "@"
                    objExcel.Range("D" & Trim(Str(Zeile))).Value = FeldString
                    Zeile = Zeile + 1
                End If
            Next
            If bLeereKopfzeilen Then
                objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(strID)
                objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                Zeile = Zeile + 1
            End If
        End If

    End Sub

    ''' <summary>
    ''' An Id of zero or less writes nothing. The flags l_WO_KURZ_nicht_drucken and
    ''' l_WO_LANG_nicht_drucken choose whether the short name, the long name or both appear.
    ''' </summary>
    Private Sub WriteWaldort(Id As Long)

        Dim i As Integer
        Dim SQLSTRING As String
        Dim myDatasetWO As DataSet
        Dim wo As String

        If Id > 0 Then

            SQLSTRING = "SELECT WO_KURZ, WO_LANG FROM T_WALDORT WHERE ID = " & Trim(Str(Id))
            myDatasetWO = sql.Execute(SQLSTRING)

            For i = 0 To myDatasetWO.Tables(0).Rows.Count - 1
                If l_WO_LANG_nicht_drucken = True Then
                    ' With both flags set the text stays empty, and the check below then writes no
                    ' row.
                    If l_WO_KURZ_nicht_drucken = True Then
                        wo = ""
                    Else
                        wo = myDatasetWO.Tables(0).Rows(i).Item("wo_kurz")
                    End If
                Else
                    If l_WO_KURZ_nicht_drucken = True Then
                        wo = myDatasetWO.Tables(0).Rows(i).Item("Wo_lang")
                    Else
                        ' Both parts are joined by two spaces, so short "K1" and long "Nord" give
                        ' "K1  Nord".
                        wo = myDatasetWO.Tables(0).Rows(i).Item("wo_kurz") & "  " & myDatasetWO.Tables(0).Rows(i).Item("Wo_lang")
                    End If
                End If
                If wo <> "" Then
                    ' The label and the location share one bold cell in column A, unlike the
                    ' header fields, which put their values in column D.
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(950) & ":  " & wo
                    objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                    Zeile = Zeile + 1
                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' strBelegart chooses which document table links to the address. strID_Beleg is read with Val,
    ''' so an empty or non-numeric id becomes 0.
    ''' </summary>
    Private Sub WriteAnschriftBeleg(strBelegart As Object, strID_Beleg As Object)

        'Schreibt die Kundenanschrift des jeweiligen Beleges in die Tabelle

        Dim SQLSTRING As String
        Dim sqljoin As String = ""
        Dim myDataSet As DataSet
        Dim lngID_Beleg As Long = CLng(Val(strID_Beleg & ""))

        ' NAME and ORT are built in SQL with ISNULL, so a missing part drops out together with its
        ' trailing space. For example, a NULL Anrede with Vorname and Name present gives "Vorname
        ' Name". TOP 1 limits the result to one address row.
        SQLSTRING = " select TOP 1 FIRMA, ISNULL(ADR.ANREDE + ' ','') + ISNULL(ADR.VORNAME + ' ','') + ISNULL(ADR.NAME,'') as NAME, " &
            " ADR.STRASSE, ISNULL(ADR.PLZ + ' ', '') + ISNULL(ADR.ORT,'') as ORT from ADR "

        Select Case strBelegart

            ' An empty type is treated like HOLZ. The address comes from HAB_RECH_DATA rows of
            ' category 1 that belong to any HAB row of the given HAB_KOPF.
            Case "", "HOLZ"

                sqljoin = " INNER Join HAB_RECH_DATA on HAB_RECH_DATA.ID_ADR = ADR.ID AND HAB_RECH_DATA.ID_T_KAT_ADRESS = 1" &
                                    " INNER JOIN HAB ON HAB_RECH_DATA.ID_HAB = HAB.ID" &
                                    " inner join HAB_KOPF on HAB_KOPF.ID = HAB.ID_HAB_KOPF where HAB_KOPF.ID = " & lngID_Beleg

            Case "RECHNUNG"

                sqljoin = " INNER Join RECH_KOPF On ADR.ID = RECH_KOPF.ID_ADR_KU where RECH_KOPF.ID = " & lngID_Beleg

            Case "ANGEBOT"

                sqljoin = " INNER Join ANGEBOT_KOPF On ADR.ID = ANGEBOT_KOPF.ID_ADR_KU where ANGEBOT_KOPF.ID = " & lngID_Beleg

            ' Both standing-ready variants read the customer of the same BM_KOPF record.
            Case "BEREITSTELLUNG", "BEREITSTELLUNG_HINTERGRUND"

                sqljoin = " INNER Join BM_KOPF On ADR.ID = BM_KOPF.ID_ADR_KU where BM_KOPF.ID = " & lngID_Beleg

            ' Uses the same address route as HOLZ, but reached through the polter that the HAB
            ' rows belong to.
            Case "POLTER"

                sqljoin = " INNER Join HAB_RECH_DATA on HAB_RECH_DATA.ID_ADR = ADR.ID AND HAB_RECH_DATA.ID_T_KAT_ADRESS = 1" &
                                    " INNER JOIN HAB ON HAB_RECH_DATA.ID_HAB = HAB.ID" &
                                    " inner join POLTER P on P.ID = HAB.ID_POLTER where P.ID = " & lngID_Beleg


        End Select

        ' For a type not listed above, sqljoin stays empty and the query runs with no join and no
        ' filter.
        SQLSTRING = SQLSTRING & sqljoin

        myDataSet = sql.Execute(SQLSTRING)

        For i As Integer = 0 To myDataSet.Tables(0).Rows.Count - 1

            ' Each of the four parts gets its own row only when it is non-empty, so blank parts
            ' leave no gap. FIRMA also has its CR-LF pairs removed so it stays on one line.
            If myDataSet.Tables(0).Rows(i).Item("FIRMA") & "" <> "" Then
                objExcel.Range("A" & Trim(Str(Zeile))).Value = myDataSet.Tables(0).Rows(i).Item("FIRMA").ToString.Replace(vbCrLf, "") & ""
                Zeile = Zeile + 1
            End If
            If myDataSet.Tables(0).Rows(i).Item("NAME") & "" <> "" Then
                objExcel.Range("A" & Trim(Str(Zeile))).Value = myDataSet.Tables(0).Rows(i).Item("NAME") & ""
                Zeile = Zeile + 1
            End If
            If myDataSet.Tables(0).Rows(i).Item("STRASSE") & "" <> "" Then
                objExcel.Range("A" & Trim(Str(Zeile))).Value = myDataSet.Tables(0).Rows(i).Item("STRASSE") & ""
                Zeile = Zeile + 1
            End If
            If myDataSet.Tables(0).Rows(i).Item("ORT") & "" <> "" Then
                objExcel.Range("A" & Trim(Str(Zeile))).Value = myDataSet.Tables(0).Rows(i).Item("ORT") & ""
                Zeile = Zeile + 1
            End If

        Next

    End Sub


#End Region

End Class
