' Writes header information into an Excel sheet one row at a time, with every writer advancing the
' shared row counter Zeile after each row it fills, so calls must run in sequence against the same
' objExcel. WriteKopfField builds a grouped query over HAB and its lookup tables, filtered by the
' form-level strJoin and strWhere. FindKopf applies the same layout to a query the caller
' supplies. Both either join all values into one row or stack them one per row, with a bold label
' in A and values in D. WriteWaldort and WriteAnschriftBeleg write location and address lines into
' column A.
Partial Public Class F_Start
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Feld is a raw SQL column expression that is placed into both SELECT and GROUP BY, so each
    ''' distinct value comes back once. lUntereinander chooses the stacked layout. bLeereKopfzeilen
    ''' makes the label appear even when no value is found.
    ''' </summary>
    Private Sub WriteKopfField(Feld As String, strID As Long, lUntereinander As Boolean, Optional strZusatz As String = "", Optional bLeereKopfzeilen As Boolean = False)
        Dim sqlStr As String
        Dim strKopf As String
        Dim objKopf As DataSet
        Dim strAllreadyInserted As String
        Dim lFirst As Boolean
        Dim strOrderBy As String = " "
        Dim stradd As String = ""

        ' When Feld mentions LOS, LOSNR is selected and grouped too, and rows are ordered by lot
        ' first. For example, Feld "HAB_LOS_KOPF.X" gives "SELECT HAB_LOS_KOPF.X,
        ' HAB_LOS_KOPF.LOSNR … ORDER BY HAB_LOS_KOPF.LOSNR, HAB_LOS_KOPF.X". Only column 0 is read
        ' later, so LOSNR affects grouping and order, not the output.
        If InStr(Feld, "LOS") > 0 Then
            stradd = ", HAB_LOS_KOPF.LOSNR"
            strOrderBy = " ORDER BY HAB_LOS_KOPF.LOSNR, " & Feld
        Else
            stradd = ""
            strOrderBy = ""
        End If
        ' Each lookup table is joined twice, once from HAB_KOPF_DEF and once under a _LOS alias
        ' from HAB_LOS_KOPF, so Feld can name either level. The literal keeps its line breaks, so
        ' the "--" only disables that one join line. WHERE is always emitted, so strWhere must
        ' hold a condition.
        sqlStr = "Select " & Feld & stradd & " from HAB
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
            group by " & Feld & stradd & strOrderBy

        If Not lUntereinander Then
            strAllreadyInserted = ""
            ' Query failures are caught through Err. The user sees the field name and error text,
            ' and the method exits before touching the sheet or Zeile.
            On Error Resume Next
            objKopf = sql.Execute(sqlStr)     '** DataSet über SQL-Prozedure erzeugen
            If Err.Number <> 0 Then
                MsgBox("Fehler beim Laden des Kopffeldes " & Feld & "." & vbCrLf & Err.Description)
                On Error GoTo 0
                Exit Sub
            End If


            ' In this mode all values go comma-joined into one D cell, with one bold label in A.
            ' strZusatz is appended to the label only here.
            For Each objData As DataRow In objKopf.Tables(0).Rows

                ' Every row contributes its value plus a comma, and empty or null values
                ' contribute only the comma. For example, rows "A", "", "B" build "A,,B,", which
                ' becomes "A,,B" below. Two empty rows build ",," and end as ",".
                strAllreadyInserted = strAllreadyInserted & IIf(String.IsNullOrEmpty(objData(0).ToString()), "", objData(0).ToString()) & ","
            Next

            ' Trim strips spaces only. The following check removes at most one trailing comma.
            strAllreadyInserted = Trim(strAllreadyInserted)
            If strAllreadyInserted <> "" Then
                If Mid(strAllreadyInserted, Len(strAllreadyInserted), 1) = "," Then
                    strAllreadyInserted = Mid(strAllreadyInserted, 1, Len(strAllreadyInserted) - 1)
                End If
            End If

            ' Column D is set to text format "@" before the value is written, so Excel stores the
            ' joined string as typed instead of converting it to a number or date. Exactly one row
            ' is used.
            If strAllreadyInserted <> "" Or bLeereKopfzeilen Then
                objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(strID) & strZusatz
                objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                objExcel.Range("D" & Trim(Str(Zeile))).NumberFormat = "@"
                objExcel.Range("D" & Trim(Str(Zeile))).Value = strAllreadyInserted
                Zeile = Zeile + 1
            End If

        Else
            On Error Resume Next
            objKopf = sql.Execute(sqlStr)     '** DataSet über SQL-Prozedure erzeugen
            If Err.Number <> 0 Then
                MsgBox("Fehler beim Laden des Kopffeldes " & Feld & "." & vbCrLf & Err.Description)
                On Error GoTo 0
                Exit Sub
            End If

            ' lFirst puts the label only beside the first written value. Later values fill D on
            ' the rows below, with A left blank.
            lFirst = True

            For Each objData As DataRow In objKopf.Tables(0).Rows
                strKopf = IIf(String.IsNullOrEmpty(objData(0).ToString()), "", objData(0).ToString())

                ' Empty values are skipped unless bLeereKopfzeilen is set. In that case they still
                ' take a row with an empty D cell.
                If strKopf <> "" Or bLeereKopfzeilen Then
                    If lFirst Then
                        objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(strID)
                        objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                        lFirst = False
                    End If
                    objExcel.Range("D" & Trim(Str(Zeile))).NumberFormat = "@"
                    objExcel.Range("D" & Trim(Str(Zeile))).Value = strKopf
                    Zeile = Zeile + 1
                End If
            Next
            ' With bLeereKopfzeilen, one more label-only row is always added after the loop. For
            ' example, values "X" and "Y" give label+X, then Y, then a lone label row.
            If bLeereKopfzeilen Then
                objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(strID)
                objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                Zeile = Zeile + 1
            End If

        End If

    End Sub
    ''' <summary>
    ''' FindKopf uses the same two layouts as WriteKopfField but runs the caller's query as given
    ''' and reads only its first column. There is no error trap here, so a failing Execute
    ''' propagates to the caller. strZusatz is used only in the joined layout.
    ''' </summary>
    Private Sub FindKopf(Feld As String, Sqlstr As String, strID As Long, lUntereinander As Boolean, Optional strZusatz As String = "", Optional bLeereKopfzeilen As Boolean = False)
        Dim strKopf As String
        Dim objKopf As DataSet
        Dim strAllreadyInserted As String
        Dim lFirst As Boolean

        If Not lUntereinander Then
            strAllreadyInserted = ""
            objKopf = sql.Execute(Sqlstr)     '** DataSet über SQL-Prozedure erzeugen

            For Each objData As DataRow In objKopf.Tables(0).Rows
                strAllreadyInserted = strAllreadyInserted & IIf(String.IsNullOrEmpty(objData(0).ToString()), "", objData(0).ToString()) & ","
            Next

            strAllreadyInserted = Trim(strAllreadyInserted)
            If strAllreadyInserted <> "" Then
                If Mid(strAllreadyInserted, Len(strAllreadyInserted), 1) = "," Then
                    strAllreadyInserted = Mid(strAllreadyInserted, 1, Len(strAllreadyInserted) - 1)
                End If
            End If

            If strAllreadyInserted <> "" Or bLeereKopfzeilen Then
                objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(strID) & strZusatz
                objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                objExcel.Range("D" & Trim(Str(Zeile))).NumberFormat = "@"
                objExcel.Range("D" & Trim(Str(Zeile))).Value = strAllreadyInserted
                Zeile = Zeile + 1
            End If

        Else
            objKopf = sql.Execute(Sqlstr)     '** DataSet über SQL-Prozedure erzeugen

            lFirst = True

            For Each objData As DataRow In objKopf.Tables(0).Rows
                strKopf = IIf(String.IsNullOrEmpty(objData(0).ToString()), "", objData(0).ToString())

                If strKopf <> "" Or bLeereKopfzeilen Then
                    If lFirst Then
                        objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(strID)
                        objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                        lFirst = False
                    End If
                    objExcel.Range("D" & Trim(Str(Zeile))).NumberFormat = "@"
                    objExcel.Range("D" & Trim(Str(Zeile))).Value = strKopf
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
    ''' WriteWaldort writes one bold line per matching T_WALDORT row for the given ID. An ID of zero
    ''' or less writes nothing.
    ''' </summary>
    Private Sub WriteWaldort(Id As Long)
        Dim strKopf As String
        Dim sqlStr As String
        Dim objKopf As DataSet
        Dim i As Integer

        If Id > 0 Then
            sqlStr = "SELECT WO_KURZ, WO_LANG FROM T_WALDORT WHERE ID = " & Trim(Str(Id))
            objKopf = sql.Execute(sqlStr)

            For i = 0 To objKopf.Tables(0).Rows.Count - 1
                ' The two suppression flags select the text. With neither set, the result is "kurz
                ' lang" with two spaces. With only the long part suppressed, it is the short name;
                ' with only the short part suppressed, it is the long name. With both set, the
                ' text is empty.
                If l_WO_LANG_nicht_drucken Then
                    If l_WO_KURZ_nicht_drucken Then
                        strKopf = ""
                    Else
                        strKopf = objKopf.Tables(0).Rows(i).Item("wo_kurz")
                    End If
                Else
                    If l_WO_KURZ_nicht_drucken Then
                        strKopf = objKopf.Tables(0).Rows(i).Item("Wo_lang")
                    Else
                        strKopf = objKopf.Tables(0).Rows(i).Item("wo_kurz") & "  " & objKopf.Tables(0).Rows(i).Item("Wo_lang")
                    End If
                End If
                ' The label from LoadString(950), a colon and the text share column A, unlike the
                ' header fields, which put values in D.
                If strKopf <> "" Then
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(950) & ":  " & strKopf
                    objExcel.Range("A" & Trim(Str(Zeile))).Font.Bold = True
                    Zeile = Zeile + 1
                End If
            Next
        End If

    End Sub
    ''' <summary>
    ''' The parameters are untyped. strID_Beleg is concatenated straight into the WHERE clause, so
    ''' it must be numeric ID text. TOP 1 limits the output to at most one address.
    ''' </summary>
    Private Sub WriteAnschriftBeleg(strBelegart, strID_Beleg)
        Dim strKopf As String = ""
        Dim sqlStr As String
        Dim objKopf As DataSet
        Dim i As Integer

        ' In SQL Server a NULL part plus ' ' stays NULL, so ISNULL drops missing parts together
        ' with their space. For example, ANREDE "Herr", VORNAME NULL and NAME "X" give "Herr X".
        sqlStr = " select TOP 1 FIRMA, ISNULL(ADR.ANREDE + ' ','') + " &
                "ISNULL(ADR.VORNAME + ' ','') + " &
                "ISNULL(ADR.NAME,'') as NAME,  " &
                "ADR.STRASSE, " &
                "ISNULL(ADR.PLZ + ' ', '') + " &
                "ISNULL(ADR.ORT,'') as ORT " &
                "from ADR "

        ' "" and "HOLZ" use the category-1 address from HAB_RECH_DATA for a HAB_KOPF ID, and
        ' "POLTER" does the same for a POLTER ID. "RECHNUNG", "ANGEBOT" and both "BEREITSTELLUNG"
        ' variants use the customer address stored on their head record.
        Select Case strBelegart
            Case "", "HOLZ"
                strKopf = " INNER Join HAB_RECH_DATA on HAB_RECH_DATA.ID_ADR = ADR.ID AND HAB_RECH_DATA.ID_T_KAT_ADRESS = 1 " &
                    "INNER JOIN HAB ON HAB_RECH_DATA.ID_HAB = HAB.ID " &
                    "inner join HAB_KOPF on HAB_KOPF.ID = HAB.ID_HAB_KOPF " &
                    "where HAB_KOPF.ID = " & strID_Beleg

            Case "RECHNUNG"
                strKopf = " INNER Join RECH_KOPF On ADR.ID = RECH_KOPF.ID_ADR_KU " &
                        "where RECH_KOPF.ID = " & strID_Beleg

            Case "ANGEBOT"
                strKopf = " INNER Join ANGEBOT_KOPF On ADR.ID = ANGEBOT_KOPF.ID_ADR_KU " &
                        "where ANGEBOT_KOPF.ID = " & strID_Beleg

            Case "BEREITSTELLUNG", "BEREITSTELLUNG_HINTERGRUND"
                strKopf = " INNER Join BM_KOPF On ADR.ID = BM_KOPF.ID_ADR_KU " &
                        "where BM_KOPF.ID = " & strID_Beleg

            Case "POLTER"
                strKopf = " INNER Join HAB_RECH_DATA on HAB_RECH_DATA.ID_ADR = ADR.ID AND HAB_RECH_DATA.ID_T_KAT_ADRESS = 1 " &
                          "INNER JOIN HAB ON HAB_RECH_DATA.ID_HAB = HAB.ID " &
                          "inner join POLTER P on P.ID = HAB.ID_POLTER where P.ID = " & strID_Beleg

        End Select
        sqlStr = sqlStr + strKopf

        objKopf = sql.Execute(sqlStr)

        ' Appending "" turns DBNull into an empty string for the test. Each non-empty part gets
        ' its own row in A, and empty parts take no row.
        For i = 0 To objKopf.Tables(0).Rows.Count - 1

            If objKopf.Tables(0).Rows(i).Item("FIRMA") & "" <> "" Then
                ' CR LF pairs are removed from FIRMA so a multi-line company name fits in one
                ' cell.
                objExcel.Range("A" & Trim(Str(Zeile))).Value = objKopf.Tables(0).Rows(i).Item("FIRMA").ToString().Replace(vbCrLf, "") & ""
                Zeile = Zeile + 1
            End If

            If objKopf.Tables(0).Rows(i).Item("NAME") & "" <> "" Then
                objExcel.Range("A" & Trim(Str(Zeile))).Value = objKopf.Tables(0).Rows(i).Item("NAME") & ""
                Zeile = Zeile + 1
            End If

            If objKopf.Tables(0).Rows(i).Item("STRASSE") & "" <> "" Then
                objExcel.Range("A" & Trim(Str(Zeile))).Value = objKopf.Tables(0).Rows(i).Item("STRASSE") & ""
                Zeile = Zeile + 1
            End If

            If objKopf.Tables(0).Rows(i).Item("ORT") & "" <> "" Then
                objExcel.Range("A" & Trim(Str(Zeile))).Value = objKopf.Tables(0).Rows(i).Item("ORT") & ""
                Zeile = Zeile + 1
            End If

        Next

    End Sub

End Class
