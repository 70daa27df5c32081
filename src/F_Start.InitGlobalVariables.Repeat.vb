' Gets Excel, opens a macro template chosen by param.BELEGART, and loads key/value settings from
' its second worksheet through SaveInGblVar. If Excel can't be attached or started, the template
' steps are skipped. A missing template or a cancelled choice closes the form.
Option Explicit On

Imports System.Drawing.Printing
Imports DBAccess
Imports InService
Imports System.IO
Imports System.Linq
Imports System.Data.SqlClient
Imports Microsoft.Office.Interop

Partial Public Class F_Start
    Inherits System.Windows.Forms.Form


    Private Sub InitGlobalVariables()
        Dim intZaehler As Integer
        Dim lEndIdx As Integer
        Dim bStart As Boolean

        Dim lFilter As String = ""

        lEndIdx = 200
        ' Excel starten
        bStart = False
        Try
            ' GetObject with an empty path attaches to a running Excel; if that throws,
            ' CreateObject starts a new instance instead.
            objExcel = CType(GetObject("", "Excel.Application"), Excel.Application)
            bStart = True
        Catch ex As Exception
            Try
                objExcel = CType(CreateObject("Excel.Application"), Excel.Application)
                bStart = True
            Catch ex1 As Exception
                MsgBox("Excel konnte nicht gestartet werden.")
            End Try
        End Try

        ' BELEGART values not listed here leave lFilter empty.
        Select Case UCase(param.BELEGART)
            Case "", "HAB"
                lFilter = "Holzliste" & "*"
            Case "RECHNUNG", "ANGEBOT", "BEREITSTELLUNG",
                 "BEREITSTELLUNG_HINTERGRUND", "POLTER"
                lFilter = "Lieferschein" & "*"
        End Select

        If bStart Then
            ofdVorlagen.InitialDirectory = GetTemplatesPath()
            ofdVorlagen.FileName = lFilter
            ofdVorlagen.Filter = "Excel Vorlagen mit Makro (*.xlt;*.xltm)|*.XLT;*.XLTM"
            ofdVorlagen.RestoreDirectory = True
            ' FileName holds the wildcard here, so "Holzliste*" counts every file in the folder
            ' starting with Holzliste, whatever its extension.
            Dim lVorlagen As Integer = Directory.GetFiles(ofdVorlagen.InitialDirectory, ofdVorlagen.FileName).Count
            ' Several matches let the user choose. If the dialog is cancelled, the form closes.
            If lVorlagen > 1 Then
                If ofdVorlagen.ShowDialog = DialogResult.OK Then
                    strVorlage = ofdVorlagen.FileName
                Else
                    Me.Close()
                    Exit Sub
                End If
            Else
                Try
                    ' With zero matches First throws, and the handler treats that as a missing
                    ' template.
                    strVorlage = Directory.GetFiles(ofdVorlagen.InitialDirectory, ofdVorlagen.FileName).First
                Catch ex As Exception
                    MessageBox.Show(LoadString(2009) & " " & LoadString(1110),
                                    "WinforstProNG", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Me.Close()
                    Exit Sub
                End Try
            End If
            ' Only these two BELEGART values keep Excel hidden.
            If UCase(param.BELEGART) = "BEREITSTELLUNG_HINTERGRUND" Or UCase(param.BELEGART) = "POLTER" Then
                objExcel.Application.Visible = False
            Else
                objExcel.Application.Visible = True
            End If
            Workbook = objExcel.Workbooks.Open(strVorlage)
            lAdressformat = "1"
            ReDim FEinzeln(0)
            Workbook.Worksheets(2).Activate()
            ' objExcel.Cells reads the active sheet, so sheet 2 must be activated first; rows 2 to
            ' 201 give the key from column A (trimmed, upper-cased) and the value from column B.
            For intZaehler = 1 To lEndIdx
                SaveInGblVar(UCase(Trim(objExcel.Cells(intZaehler + 1, 1).Value)), Trim(objExcel.Cells(intZaehler + 1, 2).Value))
            Next
            ' Sheet 1 is active again once the settings have been read.
            Workbook.Worksheets(1).Activate()
        End If
    End Sub

End Class
