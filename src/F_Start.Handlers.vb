' Event handlers and helpers for the start form: they reload and sort its list, write a block of
' totals into an open Excel sheet, look up access levels and a user's language in the database,
' set localized captions, and close Excel when the form closes. The helpers share form-level
' state, chiefly the sql executor, the Excel objects objExcel and Workbook, the current sheet row
' Zeile, and the filter text strWhere, strJoin, strFormat and strLANGUAGE. WriteKubGes writes at
' Zeile and leaves it on the next free row, so the Excel objects and the filter must be set before
' it is called.
Imports System.Data.SqlClient
Imports Microsoft.Office.Interop

Partial Public Class F_Start
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Closes the workbook without saving, then quits Excel. Any exception is swallowed, for
    ''' example when Excel was never started, so closing the form is never blocked.
    ''' </summary>
    Private Sub F_Start_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

        Try
            Workbook.Close(False)
            objExcel.Quit()
            objExcel = Nothing
        Catch ex As Exception
        End Try

    End Sub


    Private Sub listView1_ColumnClick(ByVal sender As System.Object,
    ByVal e As System.Windows.Forms.ColumnClickEventArgs) _
    Handles listView1.ColumnClick

        ' Sorts the list by the index of the clicked column.
        SortMyListView(listView1, e.Column, False, True)
    End Sub

    Private Sub dtVon_ValueChanged(sender As Object, e As EventArgs) Handles dtVon.ValueChanged
        ' Changing either date limit or the list type reloads the list with the new filter.
        LoadListview1()
    End Sub

    Private Sub dtBis_ValueChanged(sender As Object, e As EventArgs) Handles dtBis.ValueChanged
        LoadListview1()
    End Sub

    Private Sub btnParamInfo_Click(sender As Object, e As EventArgs) Handles btnParamInfo.Click
        MsgBox("Parameter:" & vbCr & "DB: " & param.GetOriginalParam())
    End Sub

    Private Sub F_Start_Activated(sender As Object, e As EventArgs) Handles Me.Activated

    End Sub

    Private Sub cmbListenart_SelectedIndexChanged_1(sender As Object, e As EventArgs) Handles cmbListenart.SelectedIndexChanged
        LoadListview1()
    End Sub

    Private Sub F_Start_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint

    End Sub

    ''' <summary>
    ''' Runs one query that returns a single row of eight aggregates over the filtered HAB rows,
    ''' then writes each non-empty one on its own bold row. The label goes in column A and the value
    ''' in column E.
    ''' </summary>
    Private Sub WriteKubGes()

        Dim ii As Integer
        Dim sqlText As String = ""
        Dim DS As DataSet

        Dim strJOIN1 As String = " INNER JOIN HAB_KOPF On HAB_KOPF.ID = HAB.ID_HAB_KOPF " & vbNewLine &
            "INNER JOIN T_ERFASSUNGSART On T_ERFASSUNGSART.ID = HAB.ID_T_ERFASSUNGSART " & vbNewLine &
            "LEFT JOIN HAB_LOS_KOPF On HAB_LOS_KOPF.ID = HAB.ID_LOS_KOPF " & vbNewLine &
            "LEFT JOIN POLTER On POLTER.ID = HAB.ID_POLTER " & strJoin

        ' Column aliases are German literals when strLANGUAGE is "DE", otherwise loaded strings.
        ' The subqueries for mean diameter, mean length and mean volume count only rows whose
        ' capture type has EINZELSTAMM_CALC = 1. The diameter and length subqueries also need
        ' LAENGE > 0. Mean diameter solves V = pi*d²/4*L for d in cm, e.g. 0.5 Fm over 10 m gives
        ' sqrt(0.5*40000/31.416) ≈ 25.2 cm. A row with stk of 0 or 1 counts as one piece in the
        ' length sums.
        sqlText = "SELECT SUM(HAB.KUBATUR) AS  " & IIf(strLANGUAGE = "DE", "[Gesamtkubatur (Fm)]", "[" & LoadString(576) & "]") & ",  " &
             "SUM(HAB.STK) AS " & IIf(strLANGUAGE = "DE", "[Gesamtstück (STK)]", "[" & LoadString(573) & "]") & ",  " &
             "(SELECT SUM(MENGE_RM) FROM HAB LEFT JOIN T_ME on T_ME.ID = HAB.ID_T_ME  " & strJOIN1 & "WHERE " & strWhere & " AND T_ME.RM = 1) AS " & IIf(strLANGUAGE = "DE", "[GesamtRaummeter (RM)]", "[" & LoadString(910) & "]") & ",  " &
             "(SELECT SUM(MENGE_SRM) FROM HAB LEFT JOIN T_ME on T_ME.ID = HAB.ID_T_ME  " & strJOIN1 & "WHERE " & strWhere & " AND T_ME.SRM = 1) AS " & IIf(strLANGUAGE = "DE", "[GesamtSchüttraummeter (SRm)]", "[" & LoadString(911) & "]") & ",  " &
             "(SELECT SUM(MENGE_ATTO) FROM HAB LEFT JOIN T_ME on T_ME.ID = HAB.ID_T_ME  " & strJOIN1 & "WHERE " & strWhere & " AND T_ME.ATTO = 1)  AS " & IIf(strLANGUAGE = "DE", "[GesamtAtrotonnen (To)]", "[" & LoadString(912) & "]") & ",  " &
             "(SELECT SQRT((SUM(KUBATUR)*10000*4)/(SUM(LAENGE * case when stk > 1 then stk else 1 end) *3.1416)) FROM HAB left join T_KLST On T_KLST.ID = HAB.ID_T_KLST " & strJOIN1 & "WHERE " & strWhere & " AND LAENGE > 0 AND ID_T_ERFASSUNGSART in (select ID from T_ERFASSUNGSART where T_ERFASSUNGSART.EINZELSTAMM_CALC = 1))  AS " & IIf(strLANGUAGE = "DE", "[D-DM Rundholz (cm)]", "[" & LoadString(1976) & "]") & ",  " &
             "(SELECT SUM(LAENGE * case when stk > 1 then stk else 1 end) /SUM(STK + ISNULL(T_KLST.IST_FSTUCK,0)) FROM HAB  left join T_KLST On T_KLST.ID = HAB.ID_T_KLST " & strJOIN1 & "WHERE " & strWhere & " AND LAENGE > 0  AND ID_T_ERFASSUNGSART in (select ID from T_ERFASSUNGSART where T_ERFASSUNGSART.EINZELSTAMM_CALC = 1)) AS " & IIf(strLANGUAGE = "DE", "[D-Länge Rundholz (m)]", "[" & LoadString(2767) & "]") & ",  " &
             "(SELECT SUM(KUBATUR) /SUM(STK + ISNULL(T_KLST.IST_FSTUCK,0)) FROM HAB  left join T_KLST On T_KLST.ID = HAB.ID_T_KLST " & strJOIN1 & "WHERE " & strWhere & " AND ID_T_ERFASSUNGSART in (select ID from T_ERFASSUNGSART where T_ERFASSUNGSART.EINZELSTAMM_CALC = 1) )  AS " & IIf(strLANGUAGE = "DE", "[Durchschnittskubatur (Fm/Stk)]", "[" & LoadString(576) & "/" & LoadString(573) & "]") & "  " &
             "FROM HAB " & strJOIN1 & " WHERE " & strWhere
        DS = sql.Execute(sqlText)
        ' Advances one row before writing, so the totals block starts below the previous content.
        Zeile += 1
        If DS.Tables(0).Rows.Count > 0 Then

            For ii = 0 To 7
                ' A DBNull aggregate concatenates to an empty string and is skipped, so no blank
                ' label rows appear.
                If DS.Tables(0).Rows(0)(ii) & "" <> "" Then
                    objExcel.Range("A" & Trim(Str(Zeile)), "E" & Trim(Str(Zeile))).Font.Bold = True

                    ' Format by column index: 0 and 7 (volumes) use strFormat, 1 (pieces) and 5
                    ' (diameter) use "0", 6 (length) uses "0.0", and 2, 3 and 4 use "0.000".
                    Select Case ii
                        Case 0, 7
                            objExcel.Range("E" & Trim(Str(Zeile))).NumberFormat = strFormat
                        Case 4
                            objExcel.Range("E" & Trim(Str(Zeile))).NumberFormat = "0.000"
                        Case 1, 5
                            objExcel.Range("E" & Trim(Str(Zeile))).NumberFormat = "0"
                        Case 6
                            'Längen
                            objExcel.Range("E" & Trim(Str(Zeile))).NumberFormat = "0.0"
                        Case Else
                            objExcel.Range("E" & Trim(Str(Zeile))).NumberFormat = "0.000"
                    End Select

                    ' The column alias chosen in the query becomes the row label.
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = DS.Tables(0).Columns(ii).ColumnName
                    objExcel.Range("E" & Trim(Str(Zeile))).Value = DS.Tables(0).Rows(0)(ii)
                    Zeile += 1
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Returns a comma-separated list of acl IDs that have the given ID in any of the levels
    ''' ID_ACL_0 to ID_ACL_4. For example, matching rows 3, 7 and 9 give "3,7,9". An empty or "0"
    ''' input is returned unchanged. Non-numeric input, or an input with no matches, gives "".
    ''' </summary>
    Public Function GetAccessLevel(ByVal ID_AL As String) As String
        Dim sqltext As String
        Dim DS As DataSet
        Dim AccessLevels As String = ""
        Dim aclId As Long

        If ID_AL <> "" And ID_AL <> "0" Then
            ' Parsing to Long means only a number is placed into the SQL text.
            If Not Long.TryParse(ID_AL, aclId) Then
                Return ""
            End If
            sqltext = "declare @acl as int = " & aclId.ToString() & vbNewLine &
            "select ID from acl where ISNULL(ID_ACL_4,0) = @acl OR ISNULL(ID_ACL_3,0) = @acl OR ISNULL(ID_ACL_2,0) = @acl OR ISNULL(ID_ACL_1,0) = @acl OR ISNULL(ID_ACL_0,0) = @acl"
            DS = sql.Execute(sqltext)
            AccessLevels = ""
            If DS.Tables.Count > 0 Then
                For Each row2 As DataRow In DS.Tables(0).Rows
                    AccessLevels = AccessLevels & row2(0).ToString() & ","
                Next
            End If

            ' Removes the trailing comma. A single ID such as "5," has length 2 and becomes "5".
            If Len(AccessLevels) >= 2 Then
                AccessLevels = Microsoft.VisualBasic.Left(AccessLevels, Len(AccessLevels) - 1)
            End If
        Else
            AccessLevels = ID_AL
        End If
        Return AccessLevels
    End Function

    ''' <summary>
    ''' Returns the LANGUAGE value of the user with the given numeric ID. The result is "" for
    ''' empty, "0" or non-numeric input, or when no user matches. If several rows came back, the
    ''' last one would win.
    ''' </summary>
    Public Function GetLanguageUsers(ByVal ID_USERS As String) As String
        Dim sqltext As String
        Dim DS As DataSet
        Dim LanguageUsers As String = ""
        Dim userId As Long

        If ID_USERS <> "" And ID_USERS <> "0" Then
            If Not Long.TryParse(ID_USERS, userId) Then
                Return ""
            End If
            sqltext = "select LANGUAGE from users where ID = " & userId.ToString()
            DS = sql.Execute(sqltext)

            If DS.Tables.Count > 0 Then
                For Each row2 As DataRow In DS.Tables(0).Rows
                    LanguageUsers = row2(0).ToString() & ""
                Next
            End If
        Else
            LanguageUsers = ""
        End If
        Return LanguageUsers
    End Function


    ''' <summary>
    ''' Inserts the STRINGS row with ID 1000000 only if it is missing, so repeated calls add no
    ''' duplicates.
    ''' </summary>
    Public Sub ReinstallStrings()
        Dim cmd As SqlCommand = New SqlCommand
        Dim sqltext As String
        sqltext = "IF NOT EXISTS (SELECT ID FROM STRINGS WHERE ID = 1000000)
        BEGIN INSERT INTO STRINGS (ID, string_fix_DE, ID_T_STRINGS_TYP) VALUES (1000000, '',17) END 
"

        cmd.CommandText = sqltext
        sql.ExecuteCommand(cmd)
    End Sub

    ''' <summary>
    ''' Sets every caption from loaded strings. Several radio buttons join the same string IDs with
    ''' spaces in a different order for each option.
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
        cbVerdichtet.Text = LoadString(1802) 'verdichtet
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
        ' For these two BELEGART values the close button is clicked as soon as the form is shown,
        ' so its handler runs without user action.
        If param.BELEGART = "BEREITSTELLUNG_HINTERGRUND" Or param.BELEGART = "POLTER" Then
            btnSchliessen.PerformClick()
        End If
    End Sub

    ''' <summary>
    ''' Designer dispose pattern: components are released only on explicit disposal. The base
    ''' dispose sits in Finally so it still runs if that release throws.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
