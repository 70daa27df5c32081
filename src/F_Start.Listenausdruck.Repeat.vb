Imports Microsoft.Office.Interop
Imports System.Data.SqlClient
Imports System.Data
Imports System.IO
Imports Printing

Partial Public Class F_Start
    Inherits System.Windows.Forms.Form

    '____________________________________________________________________________________

    Private Sub SaveXLSXtoDBBereitstellung(strTempPath As String, strFileName As String)
        ' Stores the file strTempPath & strFileName as bytes in BM_KOPF_ANHANGE for BM_KOPF
        ' param.ID_Beleg_Kopf. Any exception is shown in a message box and swallowed, so callers
        ' cannot tell whether the save worked.
        Dim strSQL As String
        Dim cmd As New SqlClient.SqlCommand
        Dim BEREITSTELLUNGS_ID As String = param.ID_Beleg_Kopf
        Try
            Dim fi As New FileInfo(strTempPath & strFileName)

            ' The whole file is read into memory. The array bound fs.Length - 1 gives exactly
            ' Length bytes.
            Dim fs As New FileStream(strTempPath & strFileName, FileMode.Open, FileAccess.Read)
            Dim data(fs.Length - 1) As Byte
            fs.Read(data, 0, CInt(fs.Length))
            fs.Close()

            ' If no attachment whose DOKUMENT ends in xlsx exists, a placeholder row with DOKUMENT
            ' 'xlsx' is inserted; the update's LIKE '%xlsx' then finds it and writes the name and
            ' bytes. A second save of A.xlsx overwrites that same row. A name not ending in xlsx
            ' would not be matched next time, so a new placeholder would be inserted.
            strSQL = "if not exists (select id from BM_KOPF_ANHANGE where ID_BM_KOPF = @ID and DOKUMENT like '%xlsx' ) begin insert into BM_KOPF_ANHANGE (ID_BM_KOPF, DOKUMENT, ID_USERS, DATUM) VALUES (@ID, 'xlsx', @ID_USER, GETDATE() ) end 
            Update BM_KOPF_ANHANGE set DOKUMENT = @FileName, DOKUMENT_FILE = @dataPDF  where BM_KOPF_ANHANGE.ID_BM_KOPF = @ID AND DOKUMENT like '%xlsx'"

            cmd.CommandText = strSQL
            cmd.Parameters.Add(New SqlClient.SqlParameter("@ID", BEREITSTELLUNGS_ID))
            cmd.Parameters.Add(New SqlClient.SqlParameter("@ID_USER", param.ID_USER))
            cmd.Parameters.Add(New SqlClient.SqlParameter("@FileName", strFileName))
            cmd.Parameters.Add(New SqlClient.SqlParameter("@dataPDF", data))

            sql.ExecuteCommand(cmd)
        Catch exp As Exception
            MsgBox(exp.Message)
        End Try
    End Sub

    Private Sub SaveXLSXtoDBPolter(strTempPath As String, strFileName As String)
        ' Uses the same insert-then-update scheme as SaveXLSXtoDBBereitstellung, but in
        ' POLTER_DOKUMENTE keyed by ID_POLTER and without user or date columns.
        Dim strSQL As String
        Dim cmd As New SqlClient.SqlCommand
        Dim ID_POLTER As String = param.ID_Beleg_Kopf
        Try
            Dim fi As New FileInfo(strTempPath & strFileName)

            Dim fs As New FileStream(strTempPath & strFileName, FileMode.Open, FileAccess.Read)
            Dim data(fs.Length - 1) As Byte
            fs.Read(data, 0, CInt(fs.Length))
            fs.Close()

            strSQL = "if not exists (select id from POLTER_DOKUMENTE where ID_POLTER = @ID and DOKUMENT like '%xlsx' ) begin insert into POLTER_DOKUMENTE (ID_POLTER, DOKUMENT) VALUES (@ID, 'xlsx' ) end 
            Update POLTER_DOKUMENTE set DOKUMENT = @FileName, DOKUMENT_FILE = @dataPDF  where POLTER_DOKUMENTE.ID_POLTER = @ID AND DOKUMENT like '%xlsx'"

            cmd.CommandText = strSQL
            cmd.Parameters.Add(New SqlClient.SqlParameter("@ID", ID_POLTER))
            cmd.Parameters.Add(New SqlClient.SqlParameter("@FileName", strFileName))
            cmd.Parameters.Add(New SqlClient.SqlParameter("@dataPDF", data))

            sql.ExecuteCommand(cmd)
        Catch exp As Exception
            MsgBox(exp.Message)
        End Try
    End Sub

    Private Sub SavePDFtoDB(strTempPath As String, strFileName As String) 'Ausgangs-/Lieferrechnung
        ' Saves the PDF for RECH_KOPF param.ID_Beleg_Kopf either into a folder or into
        ' RECH_KOPF_DOKUMENTE, depending on the option DOK_IN_FILESYSTEM_RECH. Errors are only
        ' shown in a message box.
        Dim strSQL As String
        Dim cmd As New SqlClient.SqlCommand
        Dim ID_RECH_KOPF As String = param.ID_Beleg_Kopf
        Dim lng As Long
        Dim fs As FileStream
        Dim data As Byte()
        Dim ds As DataSet
        Dim strPath As String
        Dim WriteToFileSystem As Boolean

        Try
            Dim fi As New FileInfo(strTempPath & strFileName)
            lng = fi.Length

            fs = New FileStream(strTempPath & strFileName, FileMode.Open, FileAccess.Read)
            Dim br As New BinaryReader(fs)
            data = br.ReadBytes(CInt(lng))
            WriteToFileSystem = False

            br.Close()
            fs.Close()

            ' The last matching TEXT_VALUE is used as the base folder. With no rows strPath stays
            ' Nothing, which VB compares equal to "", so the file goes to the database.
            strSQL = "select TEXT_VALUE from OPTIONEN where PROPERTY_NAME like 'DOK_IN_FILESYSTEM_RECH' "
            ds = sql.Execute(strSQL)

            If ds.Tables.Count > 0 Then
                For Each row As DataRow In ds.Tables(0).Rows
                    strPath = row(0).ToString() & ""
                Next

                If strPath <> "" Then
                    WriteToFileSystem = True
                    ' A base of C:\Ablage becomes C:\Ablage\. With typ T and NUMMER 42, the path
                    ' becomes C:\Ablage\T\LIEFER\Liefer_42.pdf, and strFileName becomes
                    ' Liefer_42.pdf, replacing the name passed in.
                    If strPath.Substring(strPath.Length - 1, 1) <> "\" Then strPath &= "\"
                    strSQL = "select CONCAT(tka.typ,'\LIEFER\Liefer_',rk.NUMMER,'.pdf') as FilenameZusammengesetzt, CONCAT('Liefer_',rk.NUMMER,'.pdf') as Filename From RECH_KOPF rk inner join T_KAT_ADRESS tka on tka.ID = rk.ID_T_KAT_ADRESS where rk.id = " & ID_RECH_KOPF
                    ds = sql.Execute(strSQL)
                    For Each row As DataRow In ds.Tables(0).Rows
                        strPath &= row(0).ToString()
                        strFileName = row(1).ToString()
                    Next
                End If
            End If


            If WriteToFileSystem Then
                ' CreateDirectory creates any missing folders and does nothing when they already
                ' exist; WriteAllBytes overwrites an existing file of the same name.
                Directory.CreateDirectory(Path.GetDirectoryName(strPath))
                File.WriteAllBytes(strPath, data)
                ' In file-system mode only the file name is recorded, in LIEFER_DOKUMENT; the
                ' bytes column is not touched.
                strSQL = "if not exists (select id from RECH_KOPF_DOKUMENTE where ID_RECH_KOPF = @ID) begin insert into RECH_KOPF_DOKUMENTE (ID_RECH_KOPF) VALUES (@ID) end
                    UPDATE RECH_KOPF_DOKUMENTE set LIEFER_DOKUMENT = @FileName where RECH_KOPF_DOKUMENTE.ID_RECH_KOPF = @ID"

                cmd.CommandText = strSQL
                cmd.Parameters.Add(New SqlClient.SqlParameter("@ID", ID_RECH_KOPF))
                cmd.Parameters.Add(New SqlClient.SqlParameter("@FileName", strFileName))
                sql.ExecuteCommand(cmd)
            Else
                ' In database mode both the name and the bytes are written, and the
                ' insert-if-missing step makes sure the update finds exactly one row.
                strSQL = "if not exists (select id from RECH_KOPF_DOKUMENTE where ID_RECH_KOPF = @ID) begin insert into RECH_KOPF_DOKUMENTE (ID_RECH_KOPF) VALUES (@ID) end
                    UPDATE RECH_KOPF_DOKUMENTE set LIEFER_DOKUMENT = @FileName, LIEFER_DOKUMENT_FILE = @dataPDF where RECH_KOPF_DOKUMENTE.ID_RECH_KOPF = @ID"

                cmd.CommandText = strSQL
                cmd.Parameters.Add(New SqlClient.SqlParameter("@ID", ID_RECH_KOPF))
                cmd.Parameters.Add(New SqlClient.SqlParameter("@FileName", strFileName))
                cmd.Parameters.Add(New SqlClient.SqlParameter("@dataPDF", data))

                sql.ExecuteCommand(cmd)
            End If
        Catch exp As Exception
            MsgBox(exp.Message)
        End Try
    End Sub

    Private Sub AusdruckStartListenausdruck()

        ' Prepares the Excel print of the header selected in listView1. It reads that header's
        ' name and ID, the sort choice, the lot or POLTER selection and the list kind into form
        ' fields and strWhere. It then calls Workbook_Aktualisieren and, if the email box is
        ' checked, Mailversand.
        strListe = ""
        strID_HAB_KOPF = ""

        Try
            ' If Excel has no open workbook, or accessing it throws, the globals are initialised
            ' again before use.
            If objExcel.Application.Workbooks.Count = 0 Then InitGlobalVariables()
        Catch ex As Exception
            InitGlobalVariables()
        End Try

        '*** ID auslesen ***
        For i = 0 To listView1.Items.Count - 1
            If listView1.Items(i).Selected = True Then
                strListe = listView1.Items(i).Text
                strID_HAB_KOPF = listView1.Items(i).Tag
            End If
        Next

        ' If none of the radio buttons is checked, EinzSort keeps its previous value.
        If RadWoEing.Checked = True Then EinzSort = 1
        If RadWoListeLosStm.Checked = True Then EinzSort = 2
        If RadListeLosWaldort.Checked = True Then EinzSort = 3
        If RadEing.Checked = True Then EinzSort = 4
        If RadSortiment.Checked = True Then EinzSort = 5
        If RadStammNummer.Checked = True Then EinzSort = 6
        If RadLosPolterStammnummer.Checked = True Then EinzSort = 7
        If RadPolterLosStammnummer.Checked = True Then EinzSort = 8

        Dim s As String
        s = "HAB_KOPF.ID = " & strID_HAB_KOPF & ""
        LosStr = ""
        If optLos.Checked Then
            '*** nach Los selektieren ***
            'Losnummern fuer Liste aufbauen
            AnzLose = 0
            ' Each selected lot is quoted and its quotes are doubled, so selections 12 and 13 give
            ' '12','13' once the trailing comma is cut. In lot mode LosStr is not added to s; it
            ' and AnzLose stay in the form fields.
            For i = 1 To lstLos.SelectedItems.Count
                If lstLos.SelectedItems(i - 1).ToString <> "" Then
                    LosStr = LosStr & "'" & lstLos.SelectedItems(i - 1).ToString.Replace("'", "''") & "',"
                    AnzLose = AnzLose + 1
                End If
            Next
            If LosStr = "''" Then LosStr = " "
            If LosStr.Length > 0 And Strings.Right(LosStr, 1) = "," Then LosStr = Strings.Left(LosStr, LosStr.Length - 1)

            'Quick Fix Losweisen Druck aus Bereitstellungen von mehreren Polter, wenn nichts ausgewählt ist
            If Len(LosStr) = 0 Then
                LosStr = ""
                AnzLose = 0
                For i = 1 To lstLos.Items.Count
                    LosStr = LosStr & "'" & lstLos.Items(i - 1).ToString.Replace("'", "''") & "',"
                    AnzLose = AnzLose + 1
                Next
                If Len(LosStr) > 0 And Strings.Right(LosStr, 1) = "," Then LosStr = Strings.Left(LosStr, Len(LosStr) - 1)

            End If


        Else
            '*** nach Polter selektieren ***
            'Polternummer für Liste aufbauen
            'Losnummern konstruieren
            AnzLose = 0
            For i = 1 To lstLos.SelectedItems.Count
                If lstLos.SelectedItems(i - 1).ToString <> "" Then
                    LosStr = LosStr & "'" & lstLos.SelectedItems(i - 1).ToString.Replace("'", "''") & "',"
                    AnzLose = AnzLose + 1
                End If
            Next
            If LosStr = "''" Then LosStr = " "
            If Len(LosStr) > 0 And Strings.Right(LosStr, 1) = "," Then LosStr = Strings.Left(LosStr, Len(LosStr) - 1)


            s = "HAB_KOPF.ID = " & strID_HAB_KOPF & ""
            ' Selected POLTER numbers become an IN filter in s. With none selected, s keeps only
            ' the header condition and the loop merely counts all entries into AnzLose.
            If Len(LosStr) > 0 Then
                s = s & " AND POLTER.NUMMER IN (" + LosStr + ") "
            Else
                LosStr = ""
                AnzLose = 0
                For i = 1 To lstLos.Items.Count
                    LosStr = LosStr & "'" & lstLos.Items(i - 1).ToString.Replace("'", "''") & "',"
                    AnzLose = AnzLose + 1
                Next

                If Len(LosStr) > 0 And Strings.Right(LosStr, 1) = "," Then LosStr = Strings.Left(LosStr, Len(LosStr) - 1)

            End If
            ' In POLTER mode LosStr always ends empty, and the POLTER filter survives only in s.
            LosStr = ""

        End If

        '*** Listenart auswerten ***
        Listenart = GetListenart()
        ' Listenart is the T_HABART ID returned by GetListenart; an empty value adds no list-kind
        ' filter.
        If Listenart <> "" Then s &= " AND HAB.ID_T_HABART = " & Listenart

        ' Switches to page-break preview, clears the sheet's manual page breaks, then returns to
        ' normal view before the list is rebuilt.
        objExcel.ActiveWindow.View = Excel.XlWindowView.xlPageBreakPreview
        objExcel.ActiveSheet.ResetAllPageBreaks()
        objExcel.ActiveWindow.View = Excel.XlWindowView.xlNormalView

        'To/From/Where nicht initialisieren
        strWhere = s
        ' The flags use -1 and 0, the numeric forms of True and False in VB.
        lLosweise = IIf(cbLosweise.Checked = True, -1, 0)
        lSofortDruck = 0
        lEinzeln = IIf(cbEinzeln.Checked = True, -1, 0)
        lVerdichtet = IIf(cbVerdichtet.Checked = True, -1, 0)

        ' When no header was selected, nothing is rebuilt and no mail is sent.
        If strListe <> "" Then
            Zeile = StartZeile
            objExcel.Application.ScreenUpdating = True
            Workbook_Aktualisieren("")
            objExcel.Application.ScreenUpdating = True
        Else
            MsgBox("Sie müssen eine Liste wählen.")
        End If

        '*** Prüfen, ob Email ***
        If cbEmail.Checked = True And strListe <> "" Then Mailversand()

    End Sub

    Private Sub Mailversand()
        ' Exports the active sheet as a PDF to the temp folder and opens an Outlook mail with it
        ' attached, addressed to the WALDB emails of the current selection. The mail is only
        ' displayed, never sent. It relies on strListe, strWhere and strJoin having been set
        ' beforehand.
        Dim OLApp As Outlook.Application
        Dim MP As Outlook._MailItem
        Dim Dateiname As String
        Dim Dokument As String
        Dim FileAnhang As String
        Dim strTemp As String

        'OBJEKTE ERSTELLEN
        Try
            OLApp = New Outlook.Application
            MP = OLApp.CreateItem(Outlook.OlItemType.olMailItem)
        Catch ex As Exception
            MsgBox("Kein Outlook verfügbar! " & vbCr & ex.Message)
            Exit Sub
        End Try

        'EINZELEINSTELLUNGEN OUTLOOK TEIL I
        strTemp = Path.GetTempPath
        ' Splitting on invalid file-name characters and joining with "" removes them, so L 3/4
        ' becomes L 34.pdf.
        Dateiname = String.Join("", strListe.Split(Path.GetInvalidFileNameChars())) & ".pdf"
        objExcel.ActiveSheet.ExportAsFixedFormat(Type:=Excel.XlFixedFormatType.xlTypePDF, Filename:=strTemp & Dateiname, Quality:=Excel.XlFixedFormatQuality.xlQualityStandard, IncludeDocProperties:=False, IgnorePrintAreas:=False, OpenAfterPublish:=False)

        'EINZELEINSTELLUNGEN OUTLOOK TEIL II
        With MP
            .Subject = MailBetreff
            .Body = MailText & "                 "
            .To = GetFieldFromADR("WALDB", "EMAIL")
        End With
        Dokument = strTemp & Dateiname
        FileAnhang = Dateiname 'Kommt als Anhangstext
        'FÜGE ANHANG DER E-MAIL HINZU
        Try
            If Dateiname <> "" Then
                Dim Pos As Integer
                ' The attachment position is the body length, which places the attachment at the
                ' end of the text.
                Pos = Int(MP.Body.Length)
                MP.Attachments.Add(Dokument, , Pos, FileAnhang)
            End If

            'OUTLOOK ANZEIGEN
            MP.Display()
        Catch ex As Exception
            MsgBox(LoadString(204) & " " & LoadString(337) & ": " & vbCr & ex.Message)
            Exit Sub
        End Try

    End Sub

    Private Function GetFieldFromADR(ByVal strTyp As String, ByVal Field As String) As String
        ' Returns the Field values of the ADR addresses whose HAB_RECH_DATA category TYP matches
        ' strTyp and whose HAB rows meet strWhere, joined with "; " as in a; b. It returns "" when
        ' nothing matches. It uses strJoin and strWhere, so both must be set first. The left joins
        ' on HAB_LOS_KOPF and POLTER let strWhere refer to POLTER.NUMMER.
        Dim s As String, ds As Data.DataSet

        s = "SELECT " & Field & " FROM ADR WHERE ID IN "
        s = s & "(SELECT DISTINCT(ID_ADR) FROM HAB_RECH_DATA INNER JOIN HAB "
        s = s & " ON HAB_RECH_DATA.ID_HAB = HAB.ID INNER JOIN HAB_KOPF ON HAB_KOPF.ID = HAB.ID_HAB_KOPF "
        s = s & " left join HAB_LOS_KOPF on HAB.ID_LOS_KOPF = HAB_LOS_KOPF.ID LEFT JOIN POLTER ON POLTER.ID = HAB.ID_POLTER "
        s = s & strJoin   'wg Kundenauswahl
        s = s & " WHERE HAB_RECH_DATA.ID_T_KAT_ADRESS IN (SELECT ID FROM T_KAT_ADRESS WHERE TYP LIKE '" & strTyp & "') And " & strWhere
        s = s & " And ID_ADR Is Not NULL) ORDER BY KURZBEZEICHNUNG"

        GetFieldFromADR = ""
        ds = sql.Execute(s)
        For i = 0 To ds.Tables(0).Rows.Count - 1
            GetFieldFromADR = IIf(GetFieldFromADR = "", ds.Tables(0).Rows(i).Item(0).ToString, GetFieldFromADR & "; " & ds.Tables(0).Rows(i).Item(0).ToString)
        Next
    End Function

    Private Function GetListenart() As String
        ' Looks up the T_HABART ID whose LANG or KURZ matches the combo text. With several matches
        ' the last row wins, and with none the result is "".
        Dim s As String, ds As DataSet

        s = " Select ID from T_HABART where LANG Like '" & cmbListenart.Text.Replace("'", "''") & "' or KURZ like '" & cmbListenart.Text.Replace("'", "''") & "' "
        ds = sql.Execute(s)

        GetListenart = ""
        If ds.Tables.Count > 0 Then
            For Each row As DataRow In ds.Tables(0).Rows
                GetListenart = row(0).ToString & ""
            Next
        End If
    End Function

    Private Function GetBelegnummer() As String
        ' Returns the name or number of the current document header for BELEGART. For "" and "HAB"
        ' it reads the header through strWhere, which AusdruckStartListenausdruck must have set.
        ' With several rows the last one wins, and a BELEGART not listed leaves s empty.
        Dim s As String = ""
        Dim ds As DataSet
        Dim strID_BELEG_KOPF As String = param.ID_Beleg_Kopf
        Select Case param.BELEGART
            Case "", "HAB"
                s = " Select distinct HAB_KOPF.NAME from HAB INNER JOIN HAB_KOPF on HAB.ID_HAB_KOPF = HAB_KOPF.ID where " & strWhere
            Case "RECHNUNG"
                s = " Select distinct RECH_KOPF.NUMMER from RECH_KOPF where RECH_KOPF.ID =" & strID_BELEG_KOPF
            Case "ANGEBOT"
                s = " Select distinct ANGEBOT_KOPF.NUMMER from ANGEBOT_KOPF where ANGEBOT_KOPF.ID =" & strID_BELEG_KOPF
            Case "BEREITSTELLUNG", "BEREITSTELLUNG_HINTERGRUND"
                s = " Select distinct BM_KOPF.NAME from BM_KOPF where BM_KOPF.ID =" & strID_BELEG_KOPF
            Case "POLTER"
                s = " Select distinct POLTER.NUMMER    from POLTER where POLTER.ID =" & strID_BELEG_KOPF
        End Select

        ds = sql.Execute(s)

        GetBelegnummer = ""
        If ds.Tables.Count > 0 Then
            For Each row As DataRow In ds.Tables(0).Rows
                GetBelegnummer = row(0).ToString & ""
            Next
        End If
    End Function

End Class
