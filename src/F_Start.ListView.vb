Partial Public Class F_Start
    Inherits System.Windows.Forms.Form

#Region "Declarations"

#End Region

#Region "Sub: LoadListview1"
    ''' <summary>
    ''' Fills listView1 with one row per HAB_KOPF header of the current document. Each row shows the
    ''' name, the date, the summed pieces and volume, and the first WALDB address (column
    ''' Waldbesitzer) with its email. The whole load is skipped while bIsStarting is True. Which
    ''' headers appear depends on param.BELEGART and on the current text of cmbListenart, which
    ''' LoadCbListenart sets to its first entry.
    ''' </summary>
    Private Sub LoadListview1()

        Dim ds As New DataSet   ' DataSet mit unbekannter Größe
        Dim strSQL As String = ""
        Dim ACL As String = param.AccessLevel
        Dim idKopf As String = param.ID_Beleg_Kopf
        Dim BELEGART As String = param.BELEGART
        Dim i As Integer = 0


        ' The result of GetAccessLevel is pasted into an IN (...) list, so it must be either empty
        ' (no access filter) or a comma-separated list of ACL ids.
        ACL = GetAccessLevel(ACL)

        'Jetzt gehts los:
        If bIsStarting = False Then


            ' Mauszeiger ändern
            Cursor.Current = Cursors.WaitCursor

            ' Every branch selects the same seven columns in the same order: ID, name, date, piece
            ' sum, volume sum, WALDB short name, WALDB email. Only the joins and the WHERE differ.
            ' The fill loop below reads the columns by position, so this order has to stay the
            ' same in every branch. A BELEGART not listed here leaves strSQL empty.
            Select Case UCase(BELEGART)
                ' "" and "HAB" share this query, and the IIf picks the date filter only for "".
                ' With "", a header without DATUM_HAB counts as dated yesterday. Style 104 reads
                ' dtVon/dtBis as dd.mm.yyyy. The Listenart, ACL and idKopf filters exist only in
                ' this branch. Group By gives one row per header, and the sums cover only the HAB
                ' rows that pass the filters; with a Listenart chosen, only rows of that kind are
                ' summed.
                Case "", "HAB"
                    strSQL = "select HAB_KOPF.ID as ID_HAB_KOPF, HAB_KOPF.NAME Liste, " &
                        "FORMAT(HAB_KOPF.DATUM_HAB,'dd.MM.yyyy') Datum, " &
                        " SUM(HAB.STK) [Stück], SUM(HAB.KUBATUR) Kubatur,  " & vbCr &
                        "(select top 1 ADR.KURZBEZEICHNUNG from HAB_RECH_DATA HRD inner join HAB H on HRD.ID_HAB = H.ID " & vbCr &
                        "       inner join HAB_KOPF HK on HK.ID = H.ID_HAB_KOPF inner join ADR on ADR.ID = HRD.ID_ADR WHERE HK.ID = HAB_KOPF.ID And HRD.ID_T_KAT_ADRESS IN  " & vbCr &
                        "       (SELECT ID FROM T_KAT_ADRESS WHERE TYP Like 'WALDB')) as Waldbesitzer, " & vbCr &
                        "(select top 1 ADR.EMAIL from HAB_RECH_DATA HRD inner join HAB H on HRD.ID_HAB = H.ID " & vbCr &
                        "       inner join HAB_KOPF HK on HK.ID = H.ID_HAB_KOPF inner join ADR on ADR.ID = HRD.ID_ADR WHERE HK.ID = HAB_KOPF.ID And HRD.ID_T_KAT_ADRESS IN  " & vbCr &
                        "       (SELECT ID FROM T_KAT_ADRESS WHERE TYP Like 'WALDB')) as [EMail WB] " & vbCr &
                        " From HAB_KOPF " &
                        "inner Join HAB On HAB.ID_HAB_KOPF = HAB_KOPF.ID " & vbCr &
                        " left Join T_HABART On T_HABART.ID = HAB.ID_T_HABART " & vbCr &
                        " where " & vbCr &
                        IIf(BELEGART = "HAB", " 1 = 1 ", " CONVERT(date,ISNULL(HAB_KOPF.DATUM_HAB, DATEADD(dd,-1,GETDATE())),104) between CONVERT(date,'" & dtVon.Text & "',104) and CONVERT(date,'" & dtBis.Text & "',104) ") _
                        & vbCr & IIf(Me.cmbListenart.Text <> "", " AND T_HABART.LANG = '" & Me.cmbListenart.Text.Replace("'", "''") & "' ", "") & vbCr &
                        IIf(ACL <> "", " AND HAB_KOPF.ID_ACL IN (" & ACL & ") ", "") & vbCr &
                        IIf(idKopf <> "", " AND HAB_KOPF.ID = (" & idKopf & ") ", "") & vbCr &
                        " Group By HAB_KOPF.ID, HAB_KOPF.NAME, HAB_KOPF.DATUM_HAB " & vbCr &
                        " ORDER  BY HAB_KOPF.NAME desc "
                ' The inner join on RECH_HOLZ_HAB keeps only the HAB rows assigned to RECH_KOPF
                ' idKopf, so the sums count those rows and not the whole header.
                Case "RECHNUNG"
                    strSQL = "select HAB_KOPF.ID as ID_HAB_KOPF, HAB_KOPF.NAME Liste, " &
                        "FORMAT(HAB_KOPF.DATUM_HAB,'dd.MM.yyyy') Datum, " &
                        " SUM(HAB.STK) [Stück], SUM(HAB.KUBATUR) Kubatur,  " & vbCr &
                        "(select top 1 ADR.KURZBEZEICHNUNG from HAB_RECH_DATA HRD inner join HAB H on HRD.ID_HAB = H.ID " & vbCr &
                        "       inner join HAB_KOPF HK on HK.ID = H.ID_HAB_KOPF inner join ADR on ADR.ID = HRD.ID_ADR WHERE HK.ID = HAB_KOPF.ID And HRD.ID_T_KAT_ADRESS IN  " & vbCr &
                        "       (SELECT ID FROM T_KAT_ADRESS WHERE TYP Like 'WALDB')) as Waldbesitzer, " & vbCr &
                        "(select top 1 ADR.EMAIL from HAB_RECH_DATA HRD inner join HAB H on HRD.ID_HAB = H.ID " & vbCr &
                        "       inner join HAB_KOPF HK on HK.ID = H.ID_HAB_KOPF inner join ADR on ADR.ID = HRD.ID_ADR WHERE HK.ID = HAB_KOPF.ID And HRD.ID_T_KAT_ADRESS IN  " & vbCr &
                        "       (SELECT ID FROM T_KAT_ADRESS WHERE TYP Like 'WALDB')) as [EMail WB] " & vbCr &
                        " From HAB_KOPF " &
                        "inner Join HAB On HAB.ID_HAB_KOPF = HAB_KOPF.ID " & vbCr &
                        " left Join T_HABART On T_HABART.ID = HAB.ID_T_HABART " & vbCr &
                        " inner join RECH_HOLZ_HAB On HAB.ID = RECH_HOLZ_HAB.ID_HAB " & vbCr &
                        " WHERE RECH_HOLZ_HAB.ID_RECH_KOPF = " & idKopf & vbCr &
                        " Group By HAB_KOPF.ID, HAB_KOPF.NAME, HAB_KOPF.DATUM_HAB " & vbCr &
                        " ORDER  BY HAB_KOPF.NAME desc "
                ' Both BEREITSTELLUNG kinds use the same query, limited to the rows linked through
                ' BM_HAB to BM_KOPF idKopf.
                Case "BEREITSTELLUNG", "BEREITSTELLUNG_HINTERGRUND"
                    strSQL = "select HAB_KOPF.ID as ID_HAB_KOPF, HAB_KOPF.NAME Liste, " &
                        "FORMAT(HAB_KOPF.DATUM_HAB,'dd.MM.yyyy') Datum, " &
                        " SUM(HAB.STK) [Stück], SUM(HAB.KUBATUR) Kubatur,  " & vbCr &
                        "(select top 1 ADR.KURZBEZEICHNUNG from HAB_RECH_DATA HRD inner join HAB H on HRD.ID_HAB = H.ID " & vbCr &
                        "       inner join HAB_KOPF HK on HK.ID = H.ID_HAB_KOPF inner join ADR on ADR.ID = HRD.ID_ADR WHERE HK.ID = HAB_KOPF.ID And HRD.ID_T_KAT_ADRESS IN  " & vbCr &
                        "       (SELECT ID FROM T_KAT_ADRESS WHERE TYP Like 'WALDB')) as Waldbesitzer, " & vbCr &
                        "(select top 1 ADR.EMAIL from HAB_RECH_DATA HRD inner join HAB H on HRD.ID_HAB = H.ID " & vbCr &
                        "       inner join HAB_KOPF HK on HK.ID = H.ID_HAB_KOPF inner join ADR on ADR.ID = HRD.ID_ADR WHERE HK.ID = HAB_KOPF.ID And HRD.ID_T_KAT_ADRESS IN  " & vbCr &
                        "       (SELECT ID FROM T_KAT_ADRESS WHERE TYP Like 'WALDB')) as [EMail WB] " & vbCr &
                        " From HAB_KOPF " &
                        "inner Join HAB On HAB.ID_HAB_KOPF = HAB_KOPF.ID " & vbCr &
                        " left Join T_HABART On T_HABART.ID = HAB.ID_T_HABART " & vbCr &
                        " inner join BM_HAB On HAB.ID = BM_HAB.ID_HAB " & vbCr &
                        " inner join BM_KOPF On BM_KOPF.ID = BM_HAB.ID_BM_KOPF " & vbCr &
                        " WHERE BM_KOPF.ID = " & idKopf & vbCr &
                        " Group By HAB_KOPF.ID, HAB_KOPF.NAME, HAB_KOPF.DATUM_HAB " & vbCr &
                        " ORDER  BY HAB_KOPF.NAME desc "
                ' Rows are limited through ANGEBOT_HOLZ_HAB to header idKopf, so the sums follow
                ' the same rule as in the RECHNUNG branch.
                Case "ANGEBOT"
                    strSQL = "select HAB_KOPF.ID as ID_HAB_KOPF, HAB_KOPF.NAME Liste, " &
                        "FORMAT(HAB_KOPF.DATUM_HAB,'dd.MM.yyyy') Datum, " &
                        " SUM(HAB.STK) [Stück], SUM(HAB.KUBATUR) Kubatur,  " & vbCr &
                        "(select top 1 ADR.KURZBEZEICHNUNG from HAB_RECH_DATA HRD inner join HAB H on HRD.ID_HAB = H.ID " & vbCr &
                        "       inner join HAB_KOPF HK on HK.ID = H.ID_HAB_KOPF inner join ADR on ADR.ID = HRD.ID_ADR WHERE HK.ID = HAB_KOPF.ID And HRD.ID_T_KAT_ADRESS IN  " & vbCr &
                        "       (SELECT ID FROM T_KAT_ADRESS WHERE TYP Like 'WALDB')) as Waldbesitzer, " & vbCr &
                        "(select top 1 ADR.EMAIL from HAB_RECH_DATA HRD inner join HAB H on HRD.ID_HAB = H.ID " & vbCr &
                        "       inner join HAB_KOPF HK on HK.ID = H.ID_HAB_KOPF inner join ADR on ADR.ID = HRD.ID_ADR WHERE HK.ID = HAB_KOPF.ID And HRD.ID_T_KAT_ADRESS IN  " & vbCr &
                        "       (SELECT ID FROM T_KAT_ADRESS WHERE TYP Like 'WALDB')) as [EMail WB] " & vbCr &
                        " From HAB_KOPF " &
                        "inner Join HAB On HAB.ID_HAB_KOPF = HAB_KOPF.ID " & vbCr &
                        " left Join T_HABART On T_HABART.ID = HAB.ID_T_HABART " & vbCr &
                        " inner join ANGEBOT_HOLZ_HAB On HAB.ID = ANGEBOT_HOLZ_HAB.ID_HAB " & vbCr &
                        " WHERE ANGEBOT_HOLZ_HAB.ID_ANGEBOT_KOPF = " & idKopf & vbCr &
                        " Group By HAB_KOPF.ID, HAB_KOPF.NAME, HAB_KOPF.DATUM_HAB " & vbCr &
                        " ORDER  BY HAB_KOPF.NAME desc "
                ' Here idKopf is a POLTER.ID, and each header is summed only over its rows lying
                ' on that POLTER.
                Case "POLTER"
                    strSQL = "select HAB_KOPF.ID as ID_HAB_KOPF, HAB_KOPF.NAME Liste, " &
                        "FORMAT(HAB_KOPF.DATUM_HAB,'dd.MM.yyyy') Datum, " &
                        " SUM(HAB.STK) [Stück], SUM(HAB.KUBATUR) Kubatur,  " & vbCr &
                        "(select top 1 ADR.KURZBEZEICHNUNG from HAB_RECH_DATA HRD inner join HAB H on HRD.ID_HAB = H.ID " & vbCr &
                        "       inner join HAB_KOPF HK on HK.ID = H.ID_HAB_KOPF inner join ADR on ADR.ID = HRD.ID_ADR WHERE HK.ID = HAB_KOPF.ID And HRD.ID_T_KAT_ADRESS IN  " & vbCr &
                        "       (SELECT ID FROM T_KAT_ADRESS WHERE TYP Like 'WALDB')) as Waldbesitzer, " & vbCr &
                        "(select top 1 ADR.EMAIL from HAB_RECH_DATA HRD inner join HAB H on HRD.ID_HAB = H.ID " & vbCr &
                        "       inner join HAB_KOPF HK on HK.ID = H.ID_HAB_KOPF inner join ADR on ADR.ID = HRD.ID_ADR WHERE HK.ID = HAB_KOPF.ID And HRD.ID_T_KAT_ADRESS IN  " & vbCr &
                        "       (SELECT ID FROM T_KAT_ADRESS WHERE TYP Like 'WALDB')) as [EMail WB] " & vbCr &
                        " From HAB_KOPF " &
                        "inner Join HAB On HAB.ID_HAB_KOPF = HAB_KOPF.ID " & vbCr &
                        " left Join T_HABART On T_HABART.ID = HAB.ID_T_HABART " & vbCr &
                        " inner join POLTER On HAB.ID_POLTER = POLTER.ID " & vbCr &
                        " WHERE POLTER.ID = " & idKopf & vbCr &
                        " Group By HAB_KOPF.ID, HAB_KOPF.NAME, HAB_KOPF.DATUM_HAB " & vbCr &
                        " ORDER  BY HAB_KOPF.NAME desc "
            End Select


            ' Datensätze abrufen
            ds = sql.Execute(strSQL)


            ' Clear removes the column headers as well as the items, so the columns are added
            ' again on every load.
            listView1.Clear()
            ' An empty result table still takes this branch and leaves only the column headers;
            ' the error message appears only when no table comes back at all.
            If Not ds Is Nothing AndAlso ds.Tables.Count > 0 Then
                listView1.Columns.Add(LoadString(432)) 'Liste
                listView1.Columns.Add(LoadString(434)) 'Datum
                listView1.Columns.Add(LoadString(573)) 'Stück
                listView1.Columns.Add(LoadString(576)) 'Kubatur
                listView1.Columns.Add(LoadString(519)) 'Waldbesitzer
                listView1.Columns.Add(LoadString(100)) 'EMail WB

                ' A result row with ID 17 and name L1 becomes an item with text L1 and Tag "17".
                ' LoadLos and AusdruckStartListenausdruck read this Tag as the header ID.
                For Each relRow As DataRow In ds.Tables(0).Rows
                    Dim viItem As ListViewItem
                    viItem = New ListViewItem(relRow.Item(1).ToString)
                    viItem.Tag = relRow.Item(0).ToString

                    ' Columns.Count is 6 at this point, so i runs from 2 to 6 and copies the five
                    ' result columns Datum through EMail WB as sub-items. Adding a column header
                    ' without a matching SELECT column would push Item(i) past the end of the row.
                    For i = 2 To listView1.Columns.Count
                        viItem.SubItems.Add(New ListViewItem.ListViewSubItem(viItem, relRow.Item(i).ToString))
                    Next

                    listView1.Items.Add(viItem)
                Next
                SpaltenbreiteSetzen()
            Else
                MessageBox.Show(LoadString(898), "WinforstProNG", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

            listView1.FullRowSelect = True
            ' Selecting the first item gives LoadLos and the print routine a selected header to
            ' read. With no items nothing is selected, and LoadLos then builds no query.
            If listView1.Items.Count >= 1 Then
                listView1.Items(0).Selected = True
            End If

            ' Mauszeiger ändern
            Cursor.Current = Cursors.Default

            lbStatus.Text = LoadString(3910)

        End If
    End Sub
#End Region

    ''' <summary>
    ''' Sorts the given ListView by ColumnNumber, using a comparer chosen from that column header's
    ''' Tag ("Numeric", "Date" or "String"). LastColumn and LastSortOrder are Static, so they
    ''' persist across calls on this form instance, whichever ListView is passed. Clicking the same
    ''' column again flips the order, and a different column starts ascending. For example, clicking
    ''' column 2 sorts ascending, clicking 2 again sorts descending, and then clicking 3 sorts
    ''' ascending.
    ''' </summary>
    Friend Sub SortMyListView(ByVal ListViewToSort As ListView, ByVal ColumnNumber As Integer, Optional Resort As Boolean = False, Optional ForceSort As Boolean = False)
        'static var for column index
        Static LastColumn As Integer = 0
        Dim NewSortOrder As SortOrder
        Static LastSortOrder As SortOrder = SortOrder.Ascending

        '2. Resort allows the function to get called from the column header click without the sort order changing
        'this could be used to maintain a sort order on a listview when items are added, or the listview is updated
        If Resort Then
            ' With Resort, the ColumnNumber argument is ignored and the last column and order are
            ' applied again.
            NewSortOrder = LastSortOrder
            ColumnNumber = LastColumn
        Else
            '3. and only change the sort order if the user clicks the same column header
            'Reverse order 
            If LastColumn = ColumnNumber Then
                If LastSortOrder = SortOrder.Ascending Then
                    NewSortOrder = SortOrder.Descending
                Else
                    NewSortOrder = SortOrder.Ascending
                End If
            Else
                NewSortOrder = SortOrder.Ascending
            End If
        End If

        'sorts the item collection based on the
        '   value stored in the column header's tag 
        '4. if the tag value is not set, skip the operation 
        If String.IsNullOrEmpty(ListViewToSort.Columns(ColumnNumber).Tag) Then
            'if Forcesort is true variable doesn't matter then default to string
            If ForceSort Then
                ' ForceSort writes "String" into the Tag permanently, so later calls on this
                ' column sort as strings even without ForceSort.
                ListViewToSort.Columns(ColumnNumber).Tag = "String"
            Else
                ' Leaving here skips updating LastColumn and LastSortOrder, so the next click on a
                ' tagged column is compared against the older state.
                Exit Sub
            End If
        End If

        ' A Tag other than the three names assigns no sorter, yet the state below is still
        ' updated.
        Select Case ListViewToSort.Columns(ColumnNumber).Tag.ToString
            Case "Numeric"
                ' Assigning ListViewItemSorter makes the ListView sort its items immediately with
                ' that comparer.
                ListViewToSort.ListViewItemSorter = New ListViewNumericSort(ColumnNumber, NewSortOrder)
            Case "Date"
                ListViewToSort.ListViewItemSorter = New ListViewDateSort(ColumnNumber, NewSortOrder)
            Case "String"
                ListViewToSort.ListViewItemSorter = New ListViewStringSort(ColumnNumber, NewSortOrder)
        End Select

        'next time we come in we want to check against this value to see if we reversed the order
        LastColumn = ColumnNumber
        ' The sorter is removed right after this, so the order is applied only once. Items added
        ' later keep their insertion position instead of being placed by the comparer.
        LastSortOrder = NewSortOrder

        'remove the sorter from the listview otherwise all new items collapse into the sort column
        ListViewToSort.ListViewItemSorter = Nothing

    End Sub

#Region "Sub: LoadCbListenart"
    ''' <summary>
    ''' Fills cmbListenart with T_HABART.lang values where UNZULASSIG = 0, ordered by LDNR. Its text
    ''' is set to the first value, or to "" when no rows come back.
    ''' </summary>
    Private Sub LoadCbListenart()

        Dim ds As New DataSet   ' DataSet mit unbekannter Größe
        Dim strSQL As String
        Dim strErsteListenart As String = ""

        'Jetzt gehts los:

        strSQL = "Select lang from t_habart where UNZULASSIG = 0 order by LDNR"
        If param.BELEGART = "HAB" Then
            ' For "HAB", only the kinds present in the rows of header param.ID_Beleg_Kopf are
            ' offered. Grouping by lang and LDNR removes duplicates while still allowing ORDER BY
            ' LDNR.
            strSQL = "Select t_habart.lang from t_habart INNER JOIN HAB ON T_HABART.ID = HAB.ID_T_HABART where T_HABART.UNZULASSIG = 0 AND HAB.ID_HAB_KOPF = " & param.ID_Beleg_Kopf & " group by t_habart.lang, T_HABART.LDNR order by T_HABART.LDNR"
        End If


        ' Datensätze abrufen
        ds = sql.Execute(strSQL)
        cmbListenart.Items.Clear()
        If Not ds Is Nothing AndAlso ds.Tables.Count > 0 Then

            For Each relRow As DataRow In ds.Tables(0).Rows
                cmbListenart.Items.Add(relRow.Item(0).ToString)
                ' Only the first row's value is kept, and later rows do not replace it; rows A, B,
                ' C give "A".
                strErsteListenart = IIf(strErsteListenart = "", relRow.Item(0).ToString, strErsteListenart)
            Next
        Else
            MessageBox.Show(LoadString(2009) & " " & LoadString(431), "WinforstProNG", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

        ' Setting Text here also sets the filter that LoadListview1, LoadLos and GetListenart read
        ' from the combo.
        cmbListenart.Text = strErsteListenart


    End Sub
#End Region

#Region "Sub: LoadLos"
    ''' <summary>
    ''' Fills lstLos with the lot numbers (when optLos is checked) or the POLTER numbers of the
    ''' header selected in listView1. When BELEGART is neither "" nor "HAB", the entries are limited
    ''' to the current document. It also sets the form field strJoin, which GetFieldFromADR reuses
    ''' later.
    ''' </summary>
    Private Sub LoadLos()

        'Loslisten laden anhand der Auswahl
        Dim strSQL As String = ""
        Dim ds As New DataSet
        Dim i As Integer
        Dim strKopfID As String
        Dim strLosWhere As String = ""
        Dim idKopf As String = param.ID_Beleg_Kopf
        ' The piles of a document are only those of its own logs.
        Dim strBelegFilter As String = ""

        lstLos.Items.Clear()

        'ID HAB Kopf ermitteln
        strKopfID = ""

        ' If several items are selected, the last one wins because the loop keeps overwriting
        ' strKopfID. With no selection strKopfID stays empty and no query is built.
        For i = 0 To listView1.Items.Count - 1 Step 1
            If listView1.Items(i).Selected = True Then
                strKopfID = listView1.Items(i).Tag
            End If
        Next

        Select Case param.BELEGART
            ' For "" and "HAB", strJoin only brings in t_habart so the Listenart text can filter
            ' the rows; no document join is needed.
            Case "", "HAB"

                strJoin = " left join t_habart on t_habart.id = hab.id_t_habart "
                If cmbListenart.Text <> "" Then
                    strLosWhere = " HAB_KOPF.ID = " & Trim(strKopfID) & " AND t_habart.Lang = '" & cmbListenart.Text.Replace("'", "''") & "' "
                Else
                    strLosWhere = " HAB_KOPF.ID = " & Trim(strKopfID) & " "
                End If

            Case "RECHNUNG"
                strJoin = " INNER JOIN RECH_HOLZ_HAB on HAB.ID = RECH_HOLZ_HAB.ID_HAB "
                strLosWhere = " RECH_HOLZ_HAB.ID_RECH_KOPF = " & idKopf & " AND HAB_KOPF.ID = " & Trim(strKopfID) & " "

            Case "ANGEBOT"
                strJoin = " INNER JOIN ANGEBOT_HOLZ_HAB on HAB.ID = ANGEBOT_HOLZ_HAB.ID_HAB "
                strLosWhere = " ANGEBOT_HOLZ_HAB.ID_ANGEBOT_KOPF = " & idKopf & " AND HAB_KOPF.ID = " & Trim(strKopfID) & " "

            Case "BEREITSTELLUNG", "BEREITSTELLUNG_HINTERGRUND"
                strJoin = " INNER JOIN BM_HAB on HAB.ID = BM_HAB.ID_HAB "
                strLosWhere = " BM_HAB.ID_BM_KOPF = " & idKopf & " AND HAB_KOPF.ID = " & Trim(strKopfID) & " "

            Case "POLTER"
                ' The alias P is needed because the POLTER-number query below already names Polter
                ' in its FROM clause. With the alias, this join can be appended there without a
                ' duplicate table name.
                strJoin = " INNER JOIN POLTER P ON P.ID = HAB.ID_POLTER"
                strLosWhere = " P.ID = " & idKopf & " AND HAB_KOPF.ID = " & Trim(strKopfID) & " "
        End Select
        ' strBelegFilter carries its own WHERE and is used only in the POLTER-number queries. For
        ' "" and "HAB" it stays empty, because those queries already filter the header and list
        ' kind in their join clauses.
        If strLosWhere <> "" And param.BELEGART <> "" And param.BELEGART <> "HAB" Then strBelegFilter = strJoin & " where " & strLosWhere


        If optLos.Checked = True Then

            If strKopfID <> "" Then
                ' The lot query uses strJoin and strLosWhere directly, so for "" and "HAB" with a
                ' Listenart it also filters on t_habart.Lang. DISTINCT returns each LOSNR once,
                ' even when many HAB rows share it.
                strSQL = "Select distinct HAB_LOS_KOPF.LOSNR As LOS " & vbCrLf &
                        "                        from HAB_LOS_KOPF inner join HAB On HAB.ID_LOS_KOPF = HAB_LOS_KOPF.ID " & vbCrLf &
                        "                        inner join HAB_KOPF On HAB_KOPF.ID = HAB.ID_HAB_KOPF " & vbCrLf &
                        "                        " & strJoin & vbCrLf &
                        "                        where " & strLosWhere & vbCrLf &
                        "                    ORDER BY LOSNR"
            End If
        Else

            If strKopfID <> "" Then
                If cmbListenart.Text <> "" Then
                    ' The header and list-kind conditions sit in the join clauses, so the appended
                    ' strBelegFilter can start its own WHERE.
                    strSQL = "select distinct Polter.nummer as POLTNR " & vbCrLf &
                        "                        from Polter inner join HAB on HAB.ID_Polter = Polter.ID " & vbCrLf &
                        "                        inner join HAB_KOPF on HAB_KOPF.ID = HAB.ID_HAB_KOPF and HAB_KOPF.ID = '" & Trim(strKopfID) & "' " & vbCrLf &
                        "                        inner join t_habart on t_habart.id = hab.id_t_habart AND t_habart.Lang = '" & cmbListenart.Text.Replace("'", "''") & "' " & vbCrLf &
                        "                        " & strBelegFilter & vbCrLf &
                        "                        ORDER BY Polter.nummer"
                Else
                    strSQL = "select distinct Polter.nummer as POLTNR " & vbCrLf &
                        "                        from Polter inner join HAB on HAB.ID_Polter = Polter.ID " & vbCrLf &
                        "                        inner join HAB_KOPF on HAB_KOPF.ID = HAB.ID_HAB_KOPF and HAB_KOPF.ID = '" & Trim(strKopfID) & "' " & vbCrLf &
                        "                        " & strBelegFilter & vbCrLf &
                        "                        ORDER BY Polter.nummer"
                End If
            End If
        End If


        ' strSQL is empty when no header is selected, and lstLos then stays cleared without any
        ' message.
        If strSQL <> "" Then

            ' Datensätze abrufen
            ds = sql.Execute(strSQL)

            If Not ds Is Nothing AndAlso ds.Tables.Count > 0 Then
                For Each relRow As DataRow In ds.Tables(0).Rows
                    lstLos.Items.Add(relRow.Item(0).ToString)
                Next
                SpaltenbreiteSetzen()
            Else
                MessageBox.Show(LoadString(2009) & " " & LoadString(2623), "WinforstProNG", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If

    End Sub
#End Region


End Class
