Partial Public Class F_Start
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fills the form's list view with wood lists for the current document type and fills the lot
    ''' box with the lots or piles of the selected list. LoadListview1 builds one query per document
    ''' type, runs it through mSql and stores each list's HAB_KOPF ID in the item Tag. LoadLos reads
    ''' that Tag from the selected item to query its lot or pile numbers. LoadCbListenart fills the
    ''' list-type combo, whose text LoadListview1 and LoadLos use as a filter. LoadLos also sets
    ''' strJoin, which WriteKubGes appends to its joins, so totals use the join from the last
    ''' LoadLos call. SortMyListView keeps its last column and order between calls.
    ''' </summary>
    Private mSql As SQL


    ''' <summary>
    ''' Rebuilds listView1 from scratch on every call, so each reload drops any earlier selection
    ''' and sort.
    ''' </summary>
    Private Sub LoadListview1()
        Dim daten As New DataSet
        Dim strSQL As String = ""
        ' Holds the raw access-level ID from the parameters, which is widened below into a list of
        ' acl IDs.
        Dim strRights As String = param.AccessLevel
        Dim strID As String = param.ID_Beleg_Kopf()
        Dim strBelegart As String = param.BELEGART()

        Dim I As Integer
        I = 0

        ' For an ID whose matching acl rows are 3 and 7, this gives "3,7" and the filter becomes "
        ' AND HAB_KOPF.ID_ACL IN (3,7) ". When the parameter is "" or "0" the result is "" or "0";
        ' "" leaves the filter out.
        strRights = GetAccessLevel(strRights)

        ' While bIsStarting is set, nothing is loaded, so the date and list-type handlers that
        ' call this method have no effect then.
        If Not bIsStarting Then
            Dim item As ListViewItem
            Dim subitem As ListViewItem.ListViewSubItem

            Windows.Forms.Cursor.Current = Cursors.WaitCursor

            ' The type is upper-cased here, so lower-case parameter values still match these
            ' cases.
            Select Case UCase(strBelegart)
                Case "HAB", ""
                    ' "HAB" uses 1 = 1 and lists every date, while "" filters on the two date
                    ' pickers. Style 104 reads the picker text as dd.mm.yyyy. A list with no
                    ' DATUM_HAB counts as dated yesterday, so it shows only when the range
                    ' includes yesterday. The list-type, access and ID filters apply only in this
                    ' case. Each TOP 1 subquery takes one address of category type WALDB per list,
                    ' with no ORDER BY deciding which.
                    strSQL = "select HAB_KOPF.ID as ID_HAB_KOPF, " &
                        "HAB_KOPF.NAME Liste, " &
                        "FORMAT(HAB_KOPF.DATUM_HAB,'dd.MM.yyyy') Datum, " &
                        " SUM(HAB.STK) [Stück], " &
                        "SUM(HAB.KUBATUR) Kubatur,  " & vbCr &
                        "(select top 1 ADR.KURZBEZEICHNUNG from HAB_RECH_DATA HRD inner join HAB H on HRD.ID_HAB = H.ID " & vbCr &
                        "       inner join HAB_KOPF HK on HK.ID = H.ID_HAB_KOPF inner join ADR on ADR.ID = HRD.ID_ADR WHERE HK.ID = HAB_KOPF.ID And HRD.ID_T_KAT_ADRESS IN  " & vbCr &
                        "       (SELECT ID FROM T_KAT_ADRESS WHERE TYP Like 'WALDB')) as Waldbesitzer, " & vbCr &
                        "(select top 1 ADR.EMAIL from HAB_RECH_DATA HRD inner join HAB H on HRD.ID_HAB = H.ID " & vbCr &
                        "       inner join HAB_KOPF HK on HK.ID = H.ID_HAB_KOPF inner join ADR on ADR.ID = HRD.ID_ADR WHERE HK.ID = HAB_KOPF.ID And HRD.ID_T_KAT_ADRESS IN  " & vbCr &
                        "       (SELECT ID FROM T_KAT_ADRESS WHERE TYP Like 'WALDB')) as [EMail WB] " & vbCr &
                        " From HAB_KOPF inner Join HAB On HAB.ID_HAB_KOPF = HAB_KOPF.ID " & vbCr &
                        " left Join T_HABART On T_HABART.ID = HAB.ID_T_HABART " & vbCr &
                        " where " & vbCr &
                        IIf(strBelegart = "HAB", " 1 = 1 ", " CONVERT(date,ISNULL(HAB_KOPF.DATUM_HAB, DATEADD(dd,-1,GETDATE())),104) between CONVERT(date,'" & dtVon.Text & "',104) and CONVERT(date,'" & dtBis.Text & "',104) ") & vbCr &
                        IIf(cmbListenart.Text <> "", " AND T_HABART.LANG = '" & Replace(cmbListenart.Text, "'", "''") & "' ", "") & vbCr &
                        IIf(strRights <> "", " AND HAB_KOPF.ID_ACL IN (" & strRights & ") ", "") & vbCr &
                        IIf(strID <> "", " AND HAB_KOPF.ID = (" & strID & ") ", "") & vbCr &
                        " Group By HAB_KOPF.ID, HAB_KOPF.NAME, HAB_KOPF.DATUM_HAB " & vbCr &
                        " ORDER  BY HAB_KOPF.NAME desc "
                ' Lists only those lists whose HAB rows are linked to invoice head strID through
                ' RECH_HOLZ_HAB. No date, list-type or access filter applies.
                Case "RECHNUNG"
                    strSQL = "select HAB_KOPF.ID as ID_HAB_KOPF, HAB_KOPF.NAME Liste, " &
                            "FORMAT(HAB_KOPF.DATUM_HAB,'dd.MM.yyyy') Datum, " &
                            " SUM(HAB.STK) [Stück], " &
                            "SUM(HAB.KUBATUR) Kubatur,  " & vbCr &
                            "(select top 1 ADR.KURZBEZEICHNUNG from HAB_RECH_DATA HRD inner join HAB H on HRD.ID_HAB = H.ID " & vbCr &
                            "       inner join HAB_KOPF HK on HK.ID = H.ID_HAB_KOPF inner join ADR on ADR.ID = HRD.ID_ADR WHERE HK.ID = HAB_KOPF.ID And HRD.ID_T_KAT_ADRESS IN  " & vbCr &
                            "       (SELECT ID FROM T_KAT_ADRESS WHERE TYP Like 'WALDB')) as Waldbesitzer, " & vbCr &
                            "(select top 1 ADR.EMAIL from HAB_RECH_DATA HRD inner join HAB H on HRD.ID_HAB = H.ID " & vbCr &
                            "       inner join HAB_KOPF HK on HK.ID = H.ID_HAB_KOPF inner join ADR on ADR.ID = HRD.ID_ADR WHERE HK.ID = HAB_KOPF.ID And HRD.ID_T_KAT_ADRESS IN  " & vbCr &
                            "       (SELECT ID FROM T_KAT_ADRESS WHERE TYP Like 'WALDB')) as [EMail WB] " & vbCr &
                            " From HAB_KOPF inner Join HAB On HAB.ID_HAB_KOPF = HAB_KOPF.ID " & vbCr &
                            " left Join T_HABART On T_HABART.ID = HAB.ID_T_HABART " & vbCr &
                            " inner join RECH_HOLZ_HAB On HAB.ID = RECH_HOLZ_HAB.ID_HAB " & vbCr &
                            " WHERE RECH_HOLZ_HAB.ID_RECH_KOPF = " & strID & vbCr &
                            " Group By HAB_KOPF.ID, HAB_KOPF.NAME, HAB_KOPF.DATUM_HAB " & vbCr &
                            " ORDER  BY HAB_KOPF.NAME desc "
                ' Both provision types select lists linked to provision head strID through BM_HAB
                ' and BM_KOPF. The output columns are the same as in the other cases.
                Case "BEREITSTELLUNG", "BEREITSTELLUNG_HINTERGRUND"
                    strSQL = "select HAB_KOPF.ID as ID_HAB_KOPF, HAB_KOPF.NAME Liste, " &
                            "FORMAT(HAB_KOPF.DATUM_HAB,'dd.MM.yyyy') Datum, " &
                            " SUM(HAB.STK) [Stück], " &
                            "SUM(HAB.KUBATUR) Kubatur,  " & vbCr &
                            "(select top 1 ADR.KURZBEZEICHNUNG from HAB_RECH_DATA HRD inner join HAB H on HRD.ID_HAB = H.ID " & vbCr &
                            "       inner join HAB_KOPF HK on HK.ID = H.ID_HAB_KOPF inner join ADR on ADR.ID = HRD.ID_ADR WHERE HK.ID = HAB_KOPF.ID And HRD.ID_T_KAT_ADRESS IN  " & vbCr &
                            "       (SELECT ID FROM T_KAT_ADRESS WHERE TYP Like 'WALDB')) as Waldbesitzer, " & vbCr &
                            "(select top 1 ADR.EMAIL from HAB_RECH_DATA HRD inner join HAB H on HRD.ID_HAB = H.ID " & vbCr &
                            "       inner join HAB_KOPF HK on HK.ID = H.ID_HAB_KOPF inner join ADR on ADR.ID = HRD.ID_ADR WHERE HK.ID = HAB_KOPF.ID And HRD.ID_T_KAT_ADRESS IN  " & vbCr &
                            "       (SELECT ID FROM T_KAT_ADRESS WHERE TYP Like 'WALDB')) as [EMail WB] " & vbCr &
                            " From HAB_KOPF inner Join HAB On HAB.ID_HAB_KOPF = HAB_KOPF.ID " & vbCr &
                            " left Join T_HABART On T_HABART.ID = HAB.ID_T_HABART " & vbCr &
                            " inner join BM_HAB On HAB.ID = BM_HAB.ID_HAB " & vbCr &
                            " inner join BM_KOPF On BM_KOPF.ID = BM_HAB.ID_BM_KOPF " & vbCr &
                            " WHERE BM_KOPF.ID = " & strID & vbCr &
                            " Group By HAB_KOPF.ID, HAB_KOPF.NAME, HAB_KOPF.DATUM_HAB " & vbCr &
                            " ORDER  BY HAB_KOPF.NAME desc "

                ' Selects lists linked to offer head strID through ANGEBOT_HOLZ_HAB.
                Case "ANGEBOT"
                    strSQL = "select HAB_KOPF.ID as ID_HAB_KOPF, HAB_KOPF.NAME Liste, " &
                            "FORMAT(HAB_KOPF.DATUM_HAB,'dd.MM.yyyy') Datum, " &
                            " SUM(HAB.STK) [Stück], " &
                            "SUM(HAB.KUBATUR) Kubatur,  " & vbCr &
                            "(select top 1 ADR.KURZBEZEICHNUNG from HAB_RECH_DATA HRD inner join HAB H on HRD.ID_HAB = H.ID " & vbCr &
                            "       inner join HAB_KOPF HK on HK.ID = H.ID_HAB_KOPF inner join ADR on ADR.ID = HRD.ID_ADR WHERE HK.ID = HAB_KOPF.ID And HRD.ID_T_KAT_ADRESS IN  " & vbCr &
                            "       (SELECT ID FROM T_KAT_ADRESS WHERE TYP Like 'WALDB')) as Waldbesitzer, " & vbCr &
                            "(select top 1 ADR.EMAIL from HAB_RECH_DATA HRD inner join HAB H on HRD.ID_HAB = H.ID " & vbCr &
                            "       inner join HAB_KOPF HK on HK.ID = H.ID_HAB_KOPF inner join ADR on ADR.ID = HRD.ID_ADR WHERE HK.ID = HAB_KOPF.ID And HRD.ID_T_KAT_ADRESS IN  " & vbCr &
                            "       (SELECT ID FROM T_KAT_ADRESS WHERE TYP Like 'WALDB')) as [EMail WB] " & vbCr &
                            " From HAB_KOPF inner Join HAB On HAB.ID_HAB_KOPF = HAB_KOPF.ID " & vbCr &
                            " left Join T_HABART On T_HABART.ID = HAB.ID_T_HABART " & vbCr &
                            " inner join ANGEBOT_HOLZ_HAB On HAB.ID = ANGEBOT_HOLZ_HAB.ID_HAB " & vbCr &
                            " WHERE ANGEBOT_HOLZ_HAB.ID_ANGEBOT_KOPF = " & strID & vbCr &
                            " Group By HAB_KOPF.ID, HAB_KOPF.NAME, HAB_KOPF.DATUM_HAB " & vbCr &
                            " ORDER  BY HAB_KOPF.NAME desc "
                ' Selects lists whose HAB rows lie on pile strID.
                Case "POLTER"
                    strSQL = "select HAB_KOPF.ID as ID_HAB_KOPF, HAB_KOPF.NAME Liste, " &
                            "FORMAT(HAB_KOPF.DATUM_HAB,'dd.MM.yyyy') Datum, " &
                            " SUM(HAB.STK) [Stück], " &
                            "SUM(HAB.KUBATUR) Kubatur,  " & vbCr &
                            "(select top 1 ADR.KURZBEZEICHNUNG from HAB_RECH_DATA HRD inner join HAB H on HRD.ID_HAB = H.ID " & vbCr &
                            "       inner join HAB_KOPF HK on HK.ID = H.ID_HAB_KOPF inner join ADR on ADR.ID = HRD.ID_ADR WHERE HK.ID = HAB_KOPF.ID And HRD.ID_T_KAT_ADRESS IN  " & vbCr &
                            "       (SELECT ID FROM T_KAT_ADRESS WHERE TYP Like 'WALDB')) as Waldbesitzer, " & vbCr &
                            "(select top 1 ADR.EMAIL from HAB_RECH_DATA HRD inner join HAB H on HRD.ID_HAB = H.ID " & vbCr &
                            "       inner join HAB_KOPF HK on HK.ID = H.ID_HAB_KOPF inner join ADR on ADR.ID = HRD.ID_ADR WHERE HK.ID = HAB_KOPF.ID And HRD.ID_T_KAT_ADRESS IN  " & vbCr &
                            "       (SELECT ID FROM T_KAT_ADRESS WHERE TYP Like 'WALDB')) as [EMail WB] " & vbCr &
                            " From HAB_KOPF inner Join HAB On HAB.ID_HAB_KOPF = HAB_KOPF.ID " & vbCr &
                            " left Join T_HABART On T_HABART.ID = HAB.ID_T_HABART " & vbCr &
                            " inner join POLTER On HAB.ID_POLTER = POLTER.ID " & vbCr &
                            " WHERE POLTER.ID = " & strID & vbCr &
                            " Group By HAB_KOPF.ID, HAB_KOPF.NAME, HAB_KOPF.DATUM_HAB " & vbCr &
                            " ORDER  BY HAB_KOPF.NAME desc "

            End Select

            daten = mSql.Execute(strSQL)

            ' Clear removes the columns as well as the items, which is why the headers are added
            ' again below.
            listView1.Clear()

            I = 0
            If daten IsNot Nothing AndAlso daten.Tables.Count > 0 Then

                ' Six headers for query columns 1 to 6. Column 0, the list ID, is not shown as a
                ' column.
                listView1.Columns.Add(LoadString(432))
                listView1.Columns.Add(LoadString(434))
                listView1.Columns.Add(LoadString(573))
                listView1.Columns.Add(LoadString(576))
                listView1.Columns.Add(LoadString(519))
                listView1.Columns.Add(LoadString(100))

                Dim col As Integer

                I = 0

                For Each row As DataRow In daten.Tables.Item(0).Rows
                    ' With Columns.Count at 6, the loop reads row(2) to row(6). The item text is
                    ' Liste, and the subitems are Datum, Stück, Kubatur, Waldbesitzer and EMail
                    ' WB. This works because the query returns one more column than the view has,
                    ' namely the ID.
                    item = New ListViewItem(row(1).ToString)

                    For col = 2 To listView1.Columns.Count
                        subitem = New ListViewItem.ListViewSubItem(item, row(col).ToString)
                        item.SubItems.Add(subitem)
                    Next

                    ' The list ID is kept in the Tag, and LoadLos reads it from the selected item.
                    item.Tag = row.Item(0).ToString
                    listView1.Items.Add(item)
                Next

                SpaltenbreiteSetzen()
            Else
                MessageBox.Show(LoadString(898), "WinforstProNG", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            listView1.FullRowSelect = True

            ' Preselects the first list so a selection exists for LoadLos.
            If listView1.Items.Count >= 1 Then
                listView1.Items(0).Selected = True
            End If

            Windows.Forms.Cursor.Current = Cursors.Default
            lbStatus.Text = LoadString(3910)
        End If
    End Sub

    ''' <summary>
    ''' Chooses a sorter for a column from the column's Tag: "Numeric", "Date" or "String". With
    ''' Resort set, the last column and order are reused and ColumnNumber is ignored.
    ''' </summary>
    Friend Sub SortMyListView(ListViewToSort As ListView, ColumnNumber As Integer, Optional Resort As Boolean = False, Optional ForceSort As Boolean = False)
        ' Static locals keep their values across calls and are shared by every list view passed
        ' in, not kept per list view.
        Static LastSortColumn As Integer = 0
        Static LastSortOrder As SortOrder = SortOrder.Ascending
        Dim NewSortOrder As New SortOrder

        If Resort Then
            NewSortOrder = LastSortOrder
            ColumnNumber = LastSortColumn
        Else
            ' Starting from column 0 ascending, a first click on column 0 gives descending, and a
            ' second click gives ascending. A click on any other column starts that column
            ' ascending.
            If LastSortColumn = ColumnNumber Then
                If LastSortOrder = SortOrder.Ascending Then
                    NewSortOrder = SortOrder.Descending
                Else
                    NewSortOrder = SortOrder.Ascending
                End If
            Else
                'This is a new column to sort by
                NewSortOrder = SortOrder.Ascending
            End If
        End If
        'Check for a tag in this column.
        'If there is no tag then we just ignore this column
        If String.IsNullOrEmpty(ListViewToSort.Columns(ColumnNumber).Tag) Then
            ' With ForceSort, an untagged column gets the tag "String" written into it. The tag
            ' stays, so later calls sort that column as text even without ForceSort.
            If Not ForceSort Then
                Exit Sub
            Else
                ListViewToSort.Columns(ColumnNumber).Tag = "String"
            End If
        End If
        'Do the sort according to tag
        Select Case ListViewToSort.Columns(ColumnNumber).Tag.ToString
            ' A tag other than these three values creates no sorter, but the last column and order
            ' are still recorded below.
            Case "Numeric"
                ListViewToSort.ListViewItemSorter =
                    New ListViewNumericSort(ColumnNumber, NewSortOrder)

            Case "Date"
                ListViewToSort.ListViewItemSorter =
                    New ListViewDateSort(ColumnNumber, NewSortOrder)

            Case "String"
                ListViewToSort.ListViewItemSorter =
                    New ListViewStringSort(ColumnNumber, NewSortOrder)
        End Select

        ' Recorded so that the next click on the same column reverses the order and Resort can
        ' repeat it.
        LastSortColumn = ColumnNumber
        LastSortOrder = NewSortOrder
        ListViewToSort.ListViewItemSorter = Nothing
    End Sub

    ''' <summary>
    ''' Fills cmbListenart with list-type names and preselects the first one.
    ''' </summary>
    Private Sub LoadCbListenart()
        Dim dsListen As New DataSet
        Dim strListenart As String = ""
        Dim strSQL As String

        ' By default every allowed list type is offered, in LDNR order.
        strSQL = "Select lang from t_habart where UNZULASSIG = 0 order by LDNR"

        If param.BELEGART = "HAB" Then
            ' For a single list only the types used by its HAB rows are offered. LDNR is in the
            ' GROUP BY so that the ORDER BY may use it.
            strSQL = "Select t_habart.lang from t_habart INNER JOIN HAB ON T_HABART.ID = HAB.ID_T_HABART where T_HABART.UNZULASSIG = 0 AND HAB.ID_HAB_KOPF = " & param.ID_Beleg_Kopf() & " group by t_habart.lang, T_HABART.LDNR order by T_HABART.LDNR"
        End If

        dsListen = mSql.Execute(strSQL)

        cmbListenart.Items.Clear()

        If dsListen IsNot Nothing AndAlso dsListen.Tables.Count > 0 Then
            For Each rows As DataRow In dsListen.Tables.Item(0).Rows
                cmbListenart.Items.Add(rows(0).ToString)
                ' Keeps the first name returned, since later rows leave a non-empty value
                ' unchanged.
                strListenart = IIf(strListenart = "", rows(0).ToString, strListenart)
            Next
        Else
            MessageBox.Show(LoadString(2009) & " " & LoadString(431), "WinforstProNG", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        ' Sets the first type, or "" when the query returned no rows, so no list-type filter
        ' applies afterwards.
        cmbListenart.Text = strListenart
    End Sub

    ''' <summary>
    ''' Fills lstLos with the lot numbers or pile numbers of the list selected in listView1,
    ''' depending on optLos.
    ''' </summary>
    Private Sub LoadLos()
        Dim strSQL As String = ""
        Dim daten As New DataSet
        Dim I As Integer
        Dim strWhere As String = ""
        Dim strID As String = param.ID_Beleg_Kopf()
        Dim strValue As String

        lstLos.Items.Clear()

        strValue = ""
        ' Den selektierten Eintrag auswerten
        For I = 0 To listView1.Items.Count - 1
            If listView1.Items(I).Selected Then
                strValue = listView1.Items(I).Tag
            End If
        Next

        ' This match is case-sensitive, unlike LoadListview1, which upper-cases the type first.
        Select Case param.BELEGART()
            Case "HAB", ""
                ' strJoin is not local, so the value set here stays for later readers such as
                ' WriteKubGes. The strWhere here is local to this method.
                strJoin = " left join t_habart on t_habart.id = hab.id_t_habart "

                If cmbListenart.Text <> "" Then
                    ' An apostrophe in the type name is doubled to keep the SQL literal intact;
                    ' for example, "O'K" becomes 'O''K'.
                    strWhere = " HAB_KOPF.ID = " & Trim(strValue) & " AND t_habart.Lang = '" & Replace(cmbListenart.Text, "'", "''") & "' "
                Else
                    strWhere = " HAB_KOPF.ID = " & Trim(strValue) & " "
                End If
            Case "RECHNUNG"
                strJoin = " INNER JOIN RECH_HOLZ_HAB on HAB.ID = RECH_HOLZ_HAB.ID_HAB "
                ' Every document case restricts to both the document head strID and the selected
                ' list, so only lots shared by the two are found.
                strWhere = " RECH_HOLZ_HAB.ID_RECH_KOPF = " & strID & " AND HAB_KOPF.ID = " & Trim(strValue) & " "
            Case "ANGEBOT"
                strJoin = " INNER JOIN ANGEBOT_HOLZ_HAB on HAB.ID = ANGEBOT_HOLZ_HAB.ID_HAB "
                strWhere = " ANGEBOT_HOLZ_HAB.ID_ANGEBOT_KOPF = " & strID & " AND HAB_KOPF.ID = " & Trim(strValue) & " "
            Case "BEREITSTELLUNG", "BEREITSTELLUNG_HINTERGRUND"
                strJoin = " INNER JOIN BM_HAB on HAB.ID = BM_HAB.ID_HAB "
                strWhere = " BM_HAB.ID_BM_KOPF = " & strID & " AND HAB_KOPF.ID = " & Trim(strValue) & " "

            Case "POLTER"
                strJoin = " INNER JOIN POLTER P ON P.ID = HAB.ID_POLTER"
                strWhere = " P.ID = " & strID & " AND HAB_KOPF.ID = " & Trim(strValue) & " "
        End Select

        ' The lot query uses the strJoin and strWhere built above. The pile query below uses
        ' neither.
        If optLos.Checked = True Then
            If strValue <> "" Then
                strSQL = "Select distinct HAB_LOS_KOPF.LOSNR As LOS " & vbCrLf &
                    "                        from HAB_LOS_KOPF inner join HAB On HAB.ID_LOS_KOPF = HAB_LOS_KOPF.ID " & vbCrLf &
                    "                        inner join HAB_KOPF On HAB_KOPF.ID = HAB.ID_HAB_KOPF " & vbCrLf &
                    "                        " & strJoin & vbCrLf &
                    "                        where " & strWhere & vbCrLf &
                    "                    ORDER BY LOSNR"
            End If
        Else
            If strValue <> "" Then
                If cmbListenart.Text <> "" Then
                    ' Filters by the selected list and, where a list type is chosen, by that type.
                    ' The document head is not used here.
                    strSQL = "select distinct Polter.nummer as POLTNR " & vbCrLf &
                        "                        from Polter inner join HAB on HAB.ID_Polter = Polter.ID " & vbCrLf &
                        "                        inner join HAB_KOPF on HAB_KOPF.ID = HAB.ID_HAB_KOPF and HAB_KOPF.ID = '" & Trim(strValue) & "' " & vbCrLf &
                        "                        inner join t_habart on t_habart.id = hab.id_t_habart AND t_habart.Lang = '" & Replace(cmbListenart.Text, "'", "''") & "' " & vbCrLf &
                        "                        ORDER BY Polter.nummer"
                Else
                    strSQL = "select distinct Polter.nummer as POLTNR " & vbCrLf &
                            "                        from Polter inner join HAB on HAB.ID_Polter = Polter.ID " & vbCrLf &
                            "                        inner join HAB_KOPF on HAB_KOPF.ID = HAB.ID_HAB_KOPF and HAB_KOPF.ID = '" & Trim(strValue) & "' " & vbCrLf &
                            "                        ORDER BY Polter.nummer"
                End If
            End If
        End If

        ' strSQL is empty only when nothing was selected, and then lstLos keeps its cleared state.
        If strSQL <> "" Then
            daten = mSql.Execute(strSQL)

            If daten IsNot Nothing AndAlso daten.Tables.Count > 0 Then
                For Each rows As DataRow In daten.Tables.Item(0).Rows
                    lstLos.Items.Add(rows(0).ToString)
                Next

                SpaltenbreiteSetzen()
            Else
                MessageBox.Show(LoadString(2009) & " " & LoadString(2623), "WinforstProNG", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
    End Sub

End Class
