' Stores generated workbooks and PDF delivery notes against a record, builds the filter for list
' printing from the form's selections, and prepares an Outlook mail with the active sheet attached
' as a PDF. Excel files are written as bytes into an attachment table. PDFs go either into the
' database or onto a folder named in an options row. AusdruckStartListenausdruck leaves its filter
' in strWhere, and GetFieldFromADR and GetBelegnummer append it to their own queries, so it must
' run before them. Record ids come from param.ID_Beleg_Kopf, and literal values are quoted through
' SqlText or by doubling single quotes.
Imports Microsoft.Office.Interop
Imports System.Data.SqlClient

Partial Public Class F_Start
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reads the whole file at strTempPath + strFileName and stores it as the xlsx attachment of
    ''' the BM_KOPF record. The two parts are joined directly, so the folder must already end with a
    ''' separator. Errors are shown in a message box and are not rethrown.
    ''' </summary>
    Private Sub SaveXLSXtoDBBereitstellung(strTempPath As String, strFileName As String)
        Dim strSql As String
        Dim cmd As New SqlCommand
        Dim id As String = param.ID_Beleg_Kopf
        Try
            Dim fStream As New IO.FileStream(strTempPath + strFileName, IO.FileMode.Open, IO.FileAccess.Read)
            ' The bound is Length - 1, so the array holds exactly Length bytes. An empty file
            ' gives Dim dataXLSX(-1), which is an empty array.
            Dim dataXLSX(fStream.Length - 1) As Byte
            ' CInt limits the length to the Integer range. A larger file raises an
            ' OverflowException, which the Catch below reports.
            fStream.Read(dataXLSX, 0, CInt(fStream.Length))
            fStream.Close()

            ' The insert creates a placeholder row whose DOKUMENT is the literal 'xlsx', so that
            ' the following update's LIKE '%xlsx' finds it. The update then sets the real name and
            ' bytes. Repeated saves therefore overwrite the same row instead of adding one. Every
            ' row of that id whose name ends in xlsx is updated.
            strSql = "if not exists (select id from BM_KOPF_ANHANGE where ID_BM_KOPF = @ID and DOKUMENT like '%xlsx' ) " _
                    + "begin insert into BM_KOPF_ANHANGE (ID_BM_KOPF, DOKUMENT, ID_USERS, DATUM) VALUES (@ID, 'xlsx', @ID_USER, GETDATE() ) end 
            Update BM_KOPF_ANHANGE set DOKUMENT = @FileName, DOKUMENT_FILE = @dataPDF  where BM_KOPF_ANHANGE.ID_BM_KOPF = @ID AND DOKUMENT like '%xlsx'"
            cmd.CommandText = strSql
            cmd.Parameters.Add(New SqlParameter("@ID", id))
            cmd.Parameters.Add(New SqlParameter("@ID_USER", param.ID_USER))
            cmd.Parameters.Add(New SqlParameter("@FileName", strFileName))
            ' The placeholder name must match @dataPDF in the SQL text, even though the bytes are
            ' an Excel file.
            cmd.Parameters.Add(New SqlParameter("@dataPDF", dataXLSX))

            sql.ExecuteCommand(cmd)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Works the same way as the BM_KOPF variant, but keys on ID_POLTER in POLTER_DOKUMENTE. Its
    ''' placeholder insert sets no user or date columns.
    ''' </summary>
    Private Sub SaveXLSXtoDBPolter(strTempPath As String, strFileName As String)
        Dim strSql As String
        Dim cmd As New SqlCommand
        Dim id As String = param.ID_Beleg_Kopf
        Try
            Dim fStream As New IO.FileStream(strTempPath + strFileName, IO.FileMode.Open, IO.FileAccess.Read)
            Dim dataXLSX(fStream.Length - 1) As Byte
            fStream.Read(dataXLSX, 0, CInt(fStream.Length))
            fStream.Close()

            strSql = "if not exists (select id from POLTER_DOKUMENTE where ID_POLTER = @ID and DOKUMENT like '%xlsx' ) " _
                    + "begin insert into POLTER_DOKUMENTE (ID_POLTER, DOKUMENT) VALUES (@ID, 'xlsx' ) end 
            Update POLTER_DOKUMENTE set DOKUMENT = @FileName, DOKUMENT_FILE = @dataPDF  where POLTER_DOKUMENTE.ID_POLTER = @ID AND DOKUMENT like '%xlsx'"
            cmd.CommandText = strSql
            cmd.Parameters.Add(New SqlParameter("@ID", id))
            cmd.Parameters.Add(New SqlParameter("@FileName", strFileName))
            cmd.Parameters.Add(New SqlParameter("@dataPDF", dataXLSX))

            sql.ExecuteCommand(cmd)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the PDF, then checks the DOK_IN_FILESYSTEM_RECH option. When the option holds a
    ''' folder, the file is written there under a name built from the invoice, and only that name is
    ''' recorded. Otherwise the bytes go into LIEFER_DOKUMENT_FILE. Either way, RECH_KOPF_DOKUMENTE
    ''' gets one row per invoice id, inserted when missing.
    ''' </summary>
    Private Sub SavePDFtoDB(strTempPath As String, strFileName As String)
        Dim strSql As String
        Dim cmd As New SqlCommand
        Dim id As String = param.ID_Beleg_Kopf

        'wenn = "" oder kein Eintrag in Options dann speichern in DB
        'wenn <>"" speichern mit Pfadangabe in Options

        Try
            Dim fInfo As New IO.FileInfo(strTempPath + strFileName)
            Dim numBytes As Long = fInfo.Length
            Dim fStream As New IO.FileStream(strTempPath + strFileName, IO.FileMode.Open, IO.FileAccess.Read)
            Dim br As New IO.BinaryReader(fStream)
            Dim dataPDF() As Byte = br.ReadBytes(numBytes)
            Dim WriteToFileSystem As Boolean = False
            br.Close()
            fStream.Close()

            strSql = "select TEXT_VALUE from OPTIONEN where PROPERTY_NAME like 'DOK_IN_FILESYSTEM_RECH' "

            Dim ds As DataSet = sql.Execute(strSql)
            Dim pfad As String
            If ds.Tables.Count > 0 Then
                ' If several option rows match, the value of the last row is used.
                For Each r As DataRow In ds.Tables(0).Rows
                    pfad = r(0).ToString
                Next
                If pfad <> "" Then
                    WriteToFileSystem = True

                    ' Ensures a trailing backslash before the relative part is appended. For
                    ' example, "D:\Dok" becomes "D:\Dok\".
                    If pfad.Substring(pfad.Length - 1, 1) <> "\" Then
                        pfad += "\"
                    End If

                    ' This builds the relative target, such as "X\LIEFER\Liefer_123.pdf" for
                    ' address type X and number 123. Its folder is created when it is missing.
                    strSql = "select CONCAT(tka.typ,'\LIEFER\Liefer_',rk.NUMMER,'.pdf') as FilenameZusammengesetzt, CONCAT('Liefer_',rk.NUMMER,'.pdf') as Filename From RECH_KOPF rk inner join T_KAT_ADRESS tka on tka.ID = rk.ID_T_KAT_ADRESS where rk.id = " + SqlText(id)
                    ds = sql.Execute(strSql)
                    ' For the matching invoice, pfad becomes the full target path and strFileName
                    ' is replaced by the short name that is stored in the database.
                    For Each s As DataRow In ds.Tables(0).Rows
                        pfad += s(0).ToString
                        strFileName = s(1).ToString
                    Next
                End If
            End If

            If WriteToFileSystem = True Then
                ' CreateDirectory does nothing when the folder already exists, so repeated saves
                ' are harmless.
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(pfad))
                IO.File.WriteAllBytes(pfad, dataPDF)

                ' Only the file name is updated here. LIEFER_DOKUMENT_FILE is not touched, so any
                ' bytes stored earlier for this invoice keep their value.
                strSql = "if not exists (select id from RECH_KOPF_DOKUMENTE where ID_RECH_KOPF = @ID) begin insert into RECH_KOPF_DOKUMENTE (ID_RECH_KOPF) VALUES (@ID) end
                    UPDATE RECH_KOPF_DOKUMENTE set LIEFER_DOKUMENT = @FileName where RECH_KOPF_DOKUMENTE.ID_RECH_KOPF = @ID"

                cmd.CommandText = strSql
                cmd.Parameters.Add(New SqlParameter("@ID", id))
                cmd.Parameters.Add(New SqlParameter("@FileName", strFileName))
                sql.ExecuteCommand(cmd)
            Else
                strSql = "if not exists (select id from RECH_KOPF_DOKUMENTE where ID_RECH_KOPF = @ID) begin insert into RECH_KOPF_DOKUMENTE (ID_RECH_KOPF) VALUES (@ID) end
                    UPDATE RECH_KOPF_DOKUMENTE set LIEFER_DOKUMENT = @FileName, LIEFER_DOKUMENT_FILE = @dataPDF where RECH_KOPF_DOKUMENTE.ID_RECH_KOPF = @ID"

                cmd.CommandText = strSql
                cmd.Parameters.Add(New SqlParameter("@ID", id))
                cmd.Parameters.Add(New SqlParameter("@FileName", strFileName))
                cmd.Parameters.Add(New SqlParameter("@dataPDF", dataPDF))

                sql.ExecuteCommand(cmd)
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Collects the chosen list, sort order, lots and list type into the shared filter and flags.
    ''' It then refreshes the workbook for the chosen list and, if requested, opens the mail.
    ''' </summary>
    Private Sub AusdruckStartListenausdruck()
        strListe = ""
        strID_HAB_KOPF = ""
        Dim i As Integer
        Dim strSQLAdd As String
        ' Setup Application Object and Workbook
        Try
            ' If Excel holds no workbook, or touching objExcel throws, the globals are initialised
            ' again before use.
            If objExcel.Application.Workbooks.Count = 0 Then
                InitGlobalVariables()
            End If
        Catch ex As Exception
            InitGlobalVariables()
        End Try
        ' When several items are selected the last one wins. When none is selected, strListe stays
        ' empty, which blocks the refresh and the mail below.
        For i = 0 To listView1.Items.Count - 1
            If listView1.Items(i).Selected = True Then
                strListe = listView1.Items(i).Text
                strID_HAB_KOPF = listView1.Items(i).Tag
            End If
        Next

        ' If none of these options is checked, EinzSort keeps its previous value.
        If RadWoEing.Checked = True Then EinzSort = SortWoEing
        If RadWoListeLosStm.Checked = True Then EinzSort = SortWoListeLosStm
        If RadListeLosWaldort.Checked = True Then EinzSort = SortListeLosWaldort
        If RadEing.Checked = True Then EinzSort = SortEing
        If RadSortiment.Checked = True Then EinzSort = SortSortiment
        If RadStammNummer.Checked = True Then EinzSort = SortStammNummer
        If RadLosPolterStammnummer.Checked Then EinzSort = SortLosPolterStammnummer
        If RadPolterLosStammnummer.Checked Then EinzSort = SortPolterLosStammnummer

        strSQLAdd = "HAB_KOPF.ID = " & SqlText(strID_HAB_KOPF)
        LosStr = ""

        ' In this mode the selected lots are only collected into LosStr and counted in AnzLose. No
        ' lot condition is added to strSQLAdd. For example, selecting "12" and "15" gives
        ' "'12','15'" and AnzLose = 2.
        If optLos.Checked Then
            AnzLose = 0
            For i = 1 To lstLos.SelectedItems.Count
                If lstLos.SelectedItems(i - 1).ToString <> "" Then
                    LosStr = LosStr + SqlText(lstLos.SelectedItems(i - 1).ToString) + ","
                    AnzLose += 1
                End If
            Next i

            If LosStr = "''" Then
                LosStr = " "
            End If

            If LosStr.Length > 0 And Strings.Right(LosStr, 1) = "," Then
                LosStr = Strings.Left(LosStr, LosStr.Length - 1)
            End If

            ' When no usable lot is selected, every lot in lstLos is taken instead.
            If Len(LosStr) = 0 Then
                LosStr = ""
                AnzLose = 0
                For i = 1 To lstLos.Items.Count
                    LosStr = LosStr + SqlText(lstLos.Items(i - 1).ToString) + ","
                    AnzLose += 1
                Next i
                If Len(LosStr) > 0 And Strings.Right(LosStr, 1) = "," Then
                    LosStr = Strings.Left(LosStr, Len(LosStr) - 1)
                End If
            End If
        Else
            ' In this mode the selected lots restrict the query through POLTER.NUMMER IN (...). If
            ' none is selected, the fallback still counts every lot in AnzLose but adds no
            ' condition, so all lots of the list are included.
            AnzLose = 0
            For i = 1 To lstLos.SelectedItems.Count
                If lstLos.SelectedItems(i - 1).ToString <> "" Then
                    LosStr = LosStr + SqlText(lstLos.SelectedItems(i - 1).ToString) + ","
                    AnzLose += 1
                End If
            Next i

            If LosStr = "''" Then
                LosStr = " "
            End If


            If Len(LosStr) > 0 And Strings.Right(LosStr, 1) = "," Then
                LosStr = Strings.Left(LosStr, Len(LosStr) - 1)
            End If
            strSQLAdd = "HAB_KOPF.ID = " & SqlText(strID_HAB_KOPF)

            If Len(LosStr) > 0 Then
                strSQLAdd += " AND POLTER.NUMMER IN (" & LosStr & ") "
            Else
                LosStr = ""
                AnzLose = 0
                For i = 1 To lstLos.Items.Count
                    LosStr = LosStr + SqlText(lstLos.Items(i - 1).ToString) + ","
                    AnzLose += 1
                Next i
                If Len(LosStr) > 0 And Strings.Right(LosStr, 1) = "," Then
                    LosStr = Strings.Left(LosStr, Len(LosStr) - 1)
                End If
            End If
            ' LosStr is cleared here, so in this mode only strSQLAdd carries the lot restriction.
            LosStr = ""
        End If


        ' The list-type condition is added only when the combo text resolves to a T_HABART id.
        Listenart = GetListenart()
        If Listenart <> "" Then
            strSQLAdd += " AND HAB.ID_T_HABART = " & SqlText(Listenart)
        End If


        'Alle Seitenumbruchvorschauen loeschen
        objExcel.ActiveWindow.View = Excel.XlWindowView.xlPageBreakPreview
        ' Page breaks can only be reset reliably in page-break preview, so the view is switched
        ' there and back to normal.
        objExcel.ActiveSheet.ResetAllPageBreaks()
        objExcel.ActiveWindow.View = Excel.XlWindowView.xlNormalView

        ' strWhere is shared with GetFieldFromADR and GetBelegnummer, which append it to their own
        ' queries.
        strWhere = strSQLAdd

        lLosweise = cbLosweise.Checked
        lSofortDruck = 0
        lEinzeln = cbEinzeln.Checked
        lVerdichtet = cbVerdichtet.Checked

        ' Fireup Code for WorkbookSource
        If strListe <> "" Then
            ' Output starts at row StartZeile before the workbook is refreshed.
            Zeile = StartZeile
            objExcel.Application.ScreenUpdating = True
            Workbook_Aktualisieren("")
            objExcel.Application.ScreenUpdating = True
        Else
            MsgBox("Sie müssen eine Liste wählen.")

        End If
        If cbEmail.Checked = True And strListe <> "" Then
            Mailversand()
        End If
    End Sub

    ''' <summary>
    ''' Exports the active sheet as a PDF into the temp folder, naming it after strListe. It then
    ''' fills subject, body and recipients and attaches the PDF. Display opens the mail for the user
    ''' instead of sending it.
    ''' </summary>
    Private Sub Mailversand()
        Dim strTempDir, strFileAttachDisplayName As String
        Dim objApp As Outlook.Application
        Dim objMail As Outlook._MailItem
        Dim strFileAttach As String
        Try
            ' If Outlook cannot start or create a mail item, the method leaves before any PDF is
            ' exported.
            objApp = New Outlook.Application
            objMail = objApp.CreateItem(Outlook.OlItemType.olMailItem)
        Catch ex As Exception
            MsgBox("Kein Outlook verfügbar! " & vbCr & ex.Message)
            Exit Sub
        End Try

        strTempDir = System.IO.Path.GetTempPath
        ' Characters that cannot appear in a file name are removed, so "A/B" becomes "AB.pdf".
        strFileAttachDisplayName = String.Join("", strListe.Split(System.IO.Path.GetInvalidFileNameChars())) & ".pdf"


        objExcel.ActiveSheet.ExportAsFixedFormat(Type:=Excel.XlFixedFormatType.xlTypePDF, Filename:=strTempDir & strFileAttachDisplayName, Quality:=Excel.XlFixedFormatQuality.xlQualityStandard, IncludeDocProperties:=False, IgnorePrintAreas:=False, OpenAfterPublish:=False)

        objMail.Subject = MailBetreff
        ' lPos below is taken from this body length, so the attachment is placed after the padded
        ' text.
        objMail.Body = MailText & "                 "
        ' Recipients are the EMAIL values of every WALDB address linked to the current filter,
        ' separated by "; ".
        objMail.To = GetFieldFromADR("WALDB", "EMAIL")

        strFileAttach = strTempDir & strFileAttachDisplayName
        Try
            If strFileAttachDisplayName <> "" Then
                Dim lPos As Integer

                lPos = objMail.Body.Length
                objMail.Attachments.Add(strFileAttach, , lPos, strFileAttachDisplayName)
            End If
            objMail.Display()
        Catch ex As Exception
            MsgBox(LoadString(204) & " " & LoadString(337) & ": " & vbCr & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns the Field column of every ADR row that is reached through HAB_RECH_DATA under the
    ''' current strWhere and whose address type matches strTyp. The values are sorted by
    ''' KURZBEZEICHNUNG and joined with "; ". strJoin supplies extra joins that strWhere may refer
    ''' to. With no rows, the result is "".
    ''' </summary>
    Private Function GetFieldFromADR(strTyp As String, Field As String) As String
        'Mail- und Druckadresse auslesen
        Dim strSql As String = "SELECT " & Field & " FROM ADR WHERE ID IN "
        strSql += "(SELECT DISTINCT(ID_ADR) FROM HAB_RECH_DATA INNER JOIN HAB "
        strSql += " ON HAB_RECH_DATA.ID_HAB = HAB.ID INNER JOIN HAB_KOPF ON HAB_KOPF.ID = HAB.ID_HAB_KOPF "
        strSql += " left join HAB_LOS_KOPF on HAB.ID_LOS_KOPF = HAB_LOS_KOPF.ID LEFT JOIN POLTER ON POLTER.ID = HAB.ID_POLTER "
        strSql += strJoin
        ' strTyp is compared with LIKE, so % and _ in it act as wildcards. Its single quotes are
        ' doubled.
        strSql += " WHERE HAB_RECH_DATA.ID_T_KAT_ADRESS IN (SELECT ID FROM T_KAT_ADRESS WHERE TYP LIKE '" & Replace(strTyp, "'", "''") & "') And " + strWhere
        strSql += " And ID_ADR Is Not NULL) ORDER BY KURZBEZEICHNUNG"

        Dim s As String = ""
        Dim ds As DataSet = sql.Execute(strSql)
        For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
            ' For example, rows "A" and "B" give "A; B", with no leading separator.
            s = IIf(s = "", ds.Tables(0).Rows(i)(0).ToString, s & "; " & ds.Tables(0).Rows(i)(0).ToString)
        Next
        GetFieldFromADR = s
    End Function


    ''' <summary>
    ''' Resolves the combo text to a T_HABART id by matching either the long or the short name.
    ''' Because LIKE is used, wildcards in the text are honoured. With several matches the last id
    ''' wins. With none the result is "", which the caller treats as no type filter.
    ''' </summary>
    Private Function GetListenart() As String
        Dim strListenart As String = cmbListenart.Text.Replace("'", "''")
        Dim strSql As String = " Select ID from T_HABART where LANG Like '" & strListenart & "' or KURZ like '" & strListenart & "' "
        Dim ds As DataSet = sql.Execute(strSql)

        Dim s As String = ""

        If ds.Tables.Count > 0 Then
            For Each r As DataRow In ds.Tables(0).Rows
                s = r(0).ToString
            Next
        End If
        GetListenart = s
    End Function

    ''' <summary>
    ''' Chooses the number query by param.BELEGART. HAB lists and an empty type read the list name
    ''' through strWhere. Invoices, offers, provisions and piles look up param.ID_Beleg_Kopf. The
    ''' last value read is returned, or "" when there is none.
    ''' </summary>
    Private Function GetBelegnummer() As String
        Dim strSql As String = ""
        Dim id As String = param.ID_Beleg_Kopf
        Dim art As String = param.BELEGART

        Select Case art
            Case ""
                strSql = " Select distinct HAB_KOPF.NAME from HAB INNER JOIN HAB_KOPF on HAB.ID_HAB_KOPF = HAB_KOPF.ID where " & strWhere
            Case "HAB"
                strSql = " Select distinct HAB_KOPF.NAME from HAB INNER JOIN HAB_KOPF on HAB.ID_HAB_KOPF = HAB_KOPF.ID where " & strWhere
            Case "RECHNUNG"
                strSql = " Select distinct RECH_KOPF.NUMMER from RECH_KOPF where RECH_KOPF.ID =" & SqlText(id)
            Case "ANGEBOT"
                strSql = " Select distinct ANGEBOT_KOPF.NUMMER from ANGEBOT_KOPF where ANGEBOT_KOPF.ID =" & SqlText(id)
            Case "BEREITSTELLUNG", "BEREITSTELLUNG_HINTERGRUND"
                strSql = " Select distinct BM_KOPF.NAME from BM_KOPF where BM_KOPF.ID =" & SqlText(id)
            Case "POLTER"
                strSql = " Select distinct POLTER.NUMMER    from POLTER where POLTER.ID =" & SqlText(id)
        End Select
        Dim ds As DataSet = sql.Execute(strSql)

        Dim s As String = ""

        If ds.Tables.Count > 0 Then
            For Each r As DataRow In ds.Tables(0).Rows
                s = r(0).ToString
            Next
        End If
        GetBelegnummer = s
    End Function

    ''' <summary>
    ''' Wraps a value in single quotes and doubles the quotes inside it, so "a'b" becomes "'a''b'".
    ''' Nothing becomes "''".
    ''' </summary>
    Private Shared Function SqlText(value As String) As String
        Return "'" & If(value, "").Replace("'", "''") & "'"
    End Function


End Class
