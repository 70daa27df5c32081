' Form event handlers, summary export and lookup helpers. On closing, the form shuts down the
' shared Excel instance. Changing the date filters or the list type reloads the list view.
' WriteKubGes runs a single aggregate query over the same joins and filter used elsewhere
' (strJoin, strWhere) and appends labelled totals to the sheet, advancing the shared row counter
' Zeile. GetAccessLevel and GetLanguageUsers turn an ID string into a query result and return ""
' when the ID cannot be parsed.
Imports System.Data.SqlClient
Imports System.Globalization
Imports Microsoft.Office.Interop
Imports System.Runtime.InteropServices
Imports OutlookApp = Microsoft.Office.Interop.Outlook.Application

Partial Public Class F_Start
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer

    Private Sub F_Start_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Closes the workbook without saving and quits Excel. Any exception is swallowed so the
        ' form still closes.
        Try
            Workbook.Close(False)
            objExcel.Quit()
            objExcel = Nothing
        Catch ex As Exception
        End Try
    End Sub

    Private Sub listView1_ColumnClick(sender As Object, e As ColumnClickEventArgs) Handles listView1.ColumnClick
        SortMyListView(listView1, e.Column, False, True)
    End Sub


    Private Sub dtVon_ValueChanged(sender As Object, e As EventArgs) Handles dtVon.ValueChanged
        LoadListview1()
    End Sub

    ''' <summary>
    ''' There is no Handles clause here, so this only runs if the handler is attached explicitly
    ''' elsewhere.
    ''' </summary>
    Private Sub dtBis_ValueChanged(sender As Object, e As EventArgs)
        LoadListview1()
    End Sub

    Private Sub btnParamInfo_Click(sender As Object, e As EventArgs)
        ' Shows the raw parameter string the form was started with.
        MsgBox("Parameter:" & vbCr & "DB: " & param.GetOriginalParam)
    End Sub


    Private Sub F_Start_Activated(sender As Object, e As EventArgs) Handles Me.Activated

    End Sub

    Private Sub cmbListenart_SelectedIndexChanged_1(sender As Object, e As EventArgs)
        LoadListview1()
    End Sub

    Private Sub F_Start_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint

    End Sub
    Private Sub WriteKubGes()
        Dim rowindex As Integer
        Dim cmdCommand As String = ""
        Dim strGES As String = ""
        Dim dsKub As DataSet
        ' These joins are shared by the outer query and every scalar subquery, so all eight totals
        ' apply the same strWhere filter. strWhere may reference the tables joined here.
        Dim strFrom As String = " INNER JOIN HAB_KOPF On HAB_KOPF.ID = HAB.ID_HAB_KOPF " & vbCrLf &
            "            INNER JOIN T_ERFASSUNGSART On T_ERFASSUNGSART.ID = HAB.ID_T_ERFASSUNGSART " & vbCrLf &
            "            LEFT JOIN HAB_LOS_KOPF On HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF " & vbCrLf &
            "            LEFT JOIN POLTER On POLTER.ID = HAB.ID_POLTER " & strJoin


        ' Builds a single result row of eight aggregates. Column aliases are German literals when
        ' strLANGUAGE is "DE" and localized strings otherwise. The diameter column inverts the
        ' cylinder volume V = π·d²/4·L, with 10000 converting m² to cm². For example, 1 Fm over a
        ' summed length of 10 m gives sqrt(40000/31.416) ≈ 35.7 cm. Length and diameter weight
        ' each row by STK when STK > 1, otherwise by 1.
        cmdCommand = "SELECT SUM(HAB.KUBATUR) AS  " & IIf(strLANGUAGE = "DE", "[Gesamtkubatur (Fm)]", "[" & LoadString(576) & "]") & ",  " &
            "SUM(HAB.STK) AS " & IIf(strLANGUAGE = "DE", "[Gesamtstück (STK)]", "[" & LoadString(573) & "]") & ",  " &
            "(SELECT SUM(MENGE_RM) FROM HAB LEFT JOIN T_ME on T_ME.ID = HAB.ID_T_ME  " & strFrom & "WHERE " & strWhere & " AND T_ME.RM = 1) AS " & IIf(strLANGUAGE = "DE", "[GesamtRaummeter (RM)]", "[" & LoadString(910) & "]") & ",  " &
            "(SELECT SUM(MENGE_SRM) FROM HAB LEFT JOIN T_ME on T_ME.ID = HAB.ID_T_ME  " & strFrom & "WHERE " & strWhere & " AND T_ME.SRM = 1) AS " & IIf(strLANGUAGE = "DE", "[GesamtSchüttraummeter (SRm)]", "[" & LoadString(911) & "]") & ",  " &
            "(SELECT SUM(MENGE_ATTO) FROM HAB LEFT JOIN T_ME on T_ME.ID = HAB.ID_T_ME  " & strFrom & "WHERE " & strWhere & " AND T_ME.ATTO = 1)  AS " & IIf(strLANGUAGE = "DE", "[GesamtAtrotonnen (To)]", "[" & LoadString(912) & "]") & ",  " &
            "(SELECT SQRT((SUM(KUBATUR)*10000*4)/(SUM(LAENGE * case when stk > 1 then stk else 1 end) *3.1416)) FROM HAB left join T_KLST On T_KLST.ID = HAB.ID_T_KLST " & strFrom & "WHERE " & strWhere & " AND LAENGE > 0 AND ID_T_ERFASSUNGSART in (select ID from T_ERFASSUNGSART where T_ERFASSUNGSART.EINZELSTAMM_CALC = 1))  AS " & IIf(strLANGUAGE = "DE", "[D-DM Rundholz (cm)]", "[" & LoadString(1976) & "]") & ",  " &
            "(SELECT SUM(LAENGE * case when stk > 1 then stk else 1 end) /SUM(STK + ISNULL(T_KLST.IST_FSTUCK,0)) FROM HAB  left join T_KLST On T_KLST.ID = HAB.ID_T_KLST " & strFrom & "WHERE " & strWhere & " AND LAENGE > 0  AND ID_T_ERFASSUNGSART in (select ID from T_ERFASSUNGSART where T_ERFASSUNGSART.EINZELSTAMM_CALC = 1)) AS " & IIf(strLANGUAGE = "DE", "[D-Länge Rundholz (m)]", "[" & LoadString(2767) & "]") & ",  " &
            "(SELECT SUM(KUBATUR) /SUM(STK + ISNULL(T_KLST.IST_FSTUCK,0)) FROM HAB  left join T_KLST On T_KLST.ID = HAB.ID_T_KLST " & strFrom & "WHERE " & strWhere & " AND ID_T_ERFASSUNGSART in (select ID from T_ERFASSUNGSART where T_ERFASSUNGSART.EINZELSTAMM_CALC = 1) )  AS " & IIf(strLANGUAGE = "DE", "[Durchschnittskubatur (Fm/Stk)]", "[" & LoadString(576) & "/" & LoadString(573) & "]") & "  " &
            "FROM HAB " & strFrom & " WHERE " & strWhere

        dsKub = sql.Execute(cmdCommand)
        ' Skips one row first, leaving a blank line between the previous block and the totals.
        Zeile = Zeile + 1
        If dsKub.Tables(0).Rows.Count > 0 Then
            For rowindex = 0 To 7
                ' A null aggregate concatenated with "" becomes empty, so totals with no matching
                ' data are left out and do not consume a sheet row.
                If dsKub.Tables(0).Rows(0).Item(rowindex) & "" <> "" Then
                    objExcel.Range("A" & Trim(Str(Zeile)), "E" & Trim(Str(Zeile))).Font.Bold = True
                    ' Formats follow the column order of the query: 0 volume, 1 pieces, 2 RM, 3
                    ' SRM, 4 tonnes, 5 diameter, 6 length, 7 average volume.
                    Select Case rowindex
                        Case 0, 7
                            ' strFormat is the shared volume format, used for both total volume
                            ' and average volume per piece.
                            objExcel.Range("E" & Trim(Str(Zeile))).NumberFormat = strFormat

                        Case 4
                            objExcel.Range("E" & Trim(Str(Zeile))).NumberFormat = "0.000"
                        Case 1, 5
                            objExcel.Range("E" & Trim(Str(Zeile))).NumberFormat = "0"
                        Case 6
                            objExcel.Range("E" & Trim(Str(Zeile))).NumberFormat = "0.0"
                        ' Reached for columns 2 and 3, the RM and SRM totals.
                        Case Else
                            objExcel.Range("E" & Trim(Str(Zeile))).NumberFormat = "0.000"

                    End Select
                    ' The column alias becomes the label in column A and the value goes to column
                    ' E. Zeile then advances once per written total.
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = dsKub.Tables(0).Columns(rowindex).ColumnName
                    objExcel.Range("E" & Trim(Str(Zeile))).Value = dsKub.Tables(0).Rows(0).Item(rowindex)
                    Zeile = Zeile + 1
                End If
            Next

        End If

    End Sub
    ''' <summary>
    ''' Returns a comma-separated list of ACL IDs whose level 0 to 4 references equal the given ID.
    ''' "" and "0" are returned unchanged, and non-integer input returns "".
    ''' </summary>
    Public Function GetAccessLevel(ID_AL As String) As String
        Dim strCommand As String
        Dim dsAcl As DataSet
        Dim row As DataRow
        GetAccessLevel = ""
        If ID_AL <> "" And ID_AL <> "0" Then
            Dim aclId As Integer
            ' Parsing to Integer means only a numeric value is ever concatenated into the SQL
            ' text.
            If Not Integer.TryParse(ID_AL, aclId) Then Return ""
            strCommand = "declare @acl as int = " & aclId.ToString(CultureInfo.InvariantCulture) & vbCrLf &
                "                select ID from acl where ISNULL(ID_ACL_4,0) = @acl OR ISNULL(ID_ACL_3,0) = @acl OR ISNULL(ID_ACL_2,0) = @acl OR ISNULL(ID_ACL_1,0) = @acl OR ISNULL(ID_ACL_0,0) = @acl"
            dsAcl = sql.Execute(strCommand)
            GetAccessLevel = ""
            If dsAcl.Tables.Count > 0 Then
                For Each row In dsAcl.Tables(0).Rows
                    GetAccessLevel &= row(0).ToString & ","
                Next
            End If
            ' Strips the trailing comma. For example, rows 5 and 9 give "5,9," and then "5,9".
            ' With no rows the string stays "".
            If Len(GetAccessLevel) >= 2 Then
                GetAccessLevel = Strings.Left(GetAccessLevel, Len(GetAccessLevel) - 1)
            End If
        Else
            GetAccessLevel = ID_AL
        End If
    End Function

    ''' <summary>
    ''' Returns the LANGUAGE value for the given user, or "" for "", "0", non-numeric input or no
    ''' match.
    ''' </summary>
    Public Function GetLanguageUsers(ID_USERS As String) As String
        Dim strCommand As String
        Dim dsUser As DataSet
        Dim row As DataRow
        GetLanguageUsers = ""
        If ID_USERS <> "" And ID_USERS <> "0" Then
            Dim userId As Long
            If Not Long.TryParse(ID_USERS, userId) Then Return ""
            strCommand = "select LANGUAGE from users where ID = " & userId.ToString(CultureInfo.InvariantCulture)
            dsUser = sql.Execute(strCommand)

            If dsUser.Tables.Count > 0 Then
                For Each row In dsUser.Tables(0).Rows
                    ' If several rows come back, the last one wins.
                    GetLanguageUsers = row(0).ToString & ""
                Next
            End If

        Else
            GetLanguageUsers = ""
        End If
    End Function
    Public Sub ReinstallStrings()
        Dim strCommand As String
        Dim myCMD As New SqlCommand

        ' Idempotent seed: inserts STRINGS row 1000000 with an empty German text and type 17 only
        ' when it is missing, so repeated calls are harmless.
        strCommand = "IF NOT EXISTS (SELECT ID FROM STRINGS WHERE ID = 1000000)" & vbCrLf &
        "        BEGIN INSERT INTO STRINGS (ID, string_fix_DE, ID_T_STRINGS_TYP) VALUES (1000000, '',17) END " & vbCrLf
        myCMD.CommandText = strCommand
        sql.ExecuteCommand(myCMD)

    End Sub

    ''' <summary>
    ''' Sets control captions from the localized string table. Composite captions join several
    ''' entries with spaces, for example 566, 339 and 568 for RadListeLosWaldort.
    ''' </summary>
    Public Sub LoadFormStrings()
        lblVon.Text = LoadString(418)
        lblBis.Text = LoadString(813)
        lblListenartWaehlen.Text = LoadString(431)
        lblSortiertNach.Text = LoadString(752)
        RadWoEing.Text = LoadString(339) & " " & LoadString(1465)
        RadWoListeLosStm.Text = LoadString(339) & " " & LoadString(566) & " " & LoadString(568)
        RadListeLosWaldort.Text = LoadString(566) & " " & LoadString(339) & " " & LoadString(568)
        RadEing.Text = LoadString(1465)
        RadSortiment.Text = LoadString(491) & " " & LoadString(566) & " " & LoadString(568)
        RadStammNummer.Text = LoadString(568)
        RadLosPolterStammnummer.Text = LoadString(566) & " " & LoadString(567) & " " & LoadString(568)
        RadPolterLosStammnummer.Text = LoadString(567) & " " & LoadString(566) & " " & LoadString(568)
        optLos.Text = LoadString(566)
        optPolter.Text = LoadString(567)
        lblEinstellungen.Text = LoadString(207)
        cbLosweise.Text = LoadString(566)
        cbEinzeln.Text = LoadString(733)
        cbVerdichtet.Text = LoadString(1802)
        cbEmail.Text = LoadString(3394)
        btnAusdruck.Text = LoadString(420)
        btnSchliessen.Text = LoadString(12)
    End Sub

    Private Sub cbEmail_CheckedChanged(sender As Object, e As EventArgs) Handles cbEmail.CheckedChanged
    End Sub
    Private Sub RadStammNummer_CheckedChanged(sender As Object, e As EventArgs)

    End Sub
    Private Sub lbStatus_Click(sender As Object, e As EventArgs) Handles lbStatus.Click
    End Sub
    Private Sub F_Start_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' For these two BELEGART values the form closes itself immediately after first being
        ' shown, by clicking the close button.
        If param.BELEGART = "BEREITSTELLUNG_HINTERGRUND" Or param.BELEGART = "POLTER" Then : btnSchliessen.PerformClick() : End If
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block ensures the base Dispose runs even if disposing the component
        ' container throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
