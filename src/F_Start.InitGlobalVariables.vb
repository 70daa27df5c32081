' Starts or attaches to Excel, picks a macro template from the templates folder according to
' param.BELEGART, opens it, and loads key/value pairs from its second sheet through SaveInGblVar.
' If Excel cannot be started, only a message appears and no template is opened. If no template is
' chosen or found, the form closes.
Imports Microsoft.VisualBasic.Interaction
Imports Microsoft.Office.Interop
Imports System.IO
Imports System.Windows.Forms

Partial Public Class F_Start
    Inherits System.Windows.Forms.Form

    Private Sub InitGlobalVariables()
        Dim strVorlagenFilter As String
        Dim intZaehler As Integer
        Dim intMaxZeilen As Integer
        Dim blnOK As Boolean

        strVorlagenFilter = ""
        intMaxZeilen = 200

        ' blnOK becomes True only once an Excel object exists, and all template work below depends
        ' on it.
        blnOK = False
        Try
            objExcel = CType(GetObject("", "Excel.Application"), Excel.Application)
            blnOK = True
        Catch objExcelErr As Exception
            Try
                objExcel = CType(CreateObject("Excel.Application"), Excel.Application)
                blnOK = True
            Catch objExcelErr1 As Exception

                MsgBox("Excel konnte nicht gestartet werden.")
            End Try
        End Try

        ' Any other document type leaves the filter empty.
        Select Case UCase(param.BELEGART)
            Case "", "HAB"
                strVorlagenFilter = "Holzliste*"

            Case "RECHNUNG", "ANGEBOT", "BEREITSTELLUNG", "BEREITSTELLUNG_HINTERGRUND", "POLTER"
                strVorlagenFilter = "Lieferschein*"


        End Select

        If blnOK = True Then

            ofdVorlagen.InitialDirectory = GetTemplatesPath()
            ofdVorlagen.FileName = strVorlagenFilter
            ofdVorlagen.Filter = "Excel Vorlagen mit Makro (*.xlt;*.xltm)|*.XLT;*.XLTM"
            ofdVorlagen.RestoreDirectory = True

            ' Several matching templates let the user choose; a single match is taken directly; no
            ' match makes First throw, which shows the error and closes the form.
            If Directory.GetFiles(ofdVorlagen.InitialDirectory, ofdVorlagen.FileName).Count > 1 Then
                If ofdVorlagen.ShowDialog() = DialogResult.OK Then
                    strVorlage = ofdVorlagen.FileName
                Else
                    ' Without a chosen template the form closes, as when none matches.
                    Me.Close()
                    Return
                End If
            Else
                Try
                    strVorlage = Directory.GetFiles(ofdVorlagen.InitialDirectory, ofdVorlagen.FileName).First
                Catch ex As Exception
                    MessageBox.Show(LoadString(2009) & " " & LoadString(1110), "WinforstProNG", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Me.Close()
                    Return
                End Try
            End If

            If UCase(param.BELEGART) = "BEREITSTELLUNG_HINTERGRUND" Or UCase(param.BELEGART) = "POLTER" Then
                ' Blatt nicht anzeigen, da nur als temporäre Datei
                objExcel.Application.Visible = False
            Else
                objExcel.Application.Visible = True
            End If

            Workbook = objExcel.Workbooks.Open(strVorlage)
            lAdressformat = "1"
            ReDim FEinzeln(0)
            ' objExcel.Cells reads from the active sheet, so sheet 2 must be active before the
            ' loop.
            Workbook.Worksheets(2).Activate()
            For intZaehler = 1 To intMaxZeilen
                ' For intZaehler = 1 this reads A2 as the uppercased, trimmed key and B2 as the
                ' trimmed value; the last row read is 201.
                SaveInGblVar(UCase(Trim(CStr(objExcel.Cells(intZaehler + 1, 1).Value))), Trim(CStr(objExcel.Cells(intZaehler + 1, 2).Value)))
            Next intZaehler

            ' Sheet 1 is made active again after loading.
            Workbook.Worksheets(1).Activate()

        End If

    End Sub

End Class
