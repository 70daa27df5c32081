' Writes one bold, outlined header row into the active Excel sheet through the form's objExcel
' object, with column captions taken from LoadString resource numbers. The layout depends on a
' report-type code, and for most codes the headers held in the shared FEinzeln array are added
' after the fixed captions. The method moves the shared row counter Zeile past the header, so
' later rows go below it. Its return value tells the caller in which column the FEinzeln headers
' start.
Imports Microsoft.Office.Interop

Partial Public Class F_Start
    Inherits System.Windows.Forms.Form

#Region " Diverse "

    ''' <summary>
    ''' DSArt picks the column layout and bLutro switches one caption for layout 4. The result is
    ''' the first free column found before the FEinzeln headers, or 0 when those headers are not
    ''' written.
    ''' </summary>
    Private Function WriteUeberschrift(ByVal DSArt As Integer, ByVal bLutro As Boolean, ByVal strEinheit As String) As Short

        Dim strRange As String
        Dim iReturn As Short = 0
        Dim i As Integer

        ' The header goes on the row after the current one; Zeile stays on that row until the end
        ' of the method.
        Zeile = Zeile + 1

        ' A DSArt value outside 1 to 8 writes no captions, but the FEinzeln headers, bold font and
        ' lines are still applied.
        Select Case DSArt
            Case 1, 5
                objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(566) 'Art
                objExcel.Range("B" & Trim(Str(Zeile))).Value = LoadString(568) 'Charge
                objExcel.Range("C" & Trim(Str(Zeile))).Value = LoadString(487) 'Nr
                objExcel.Range("D" & Trim(Str(Zeile))).Value = LoadString(491) 'L
                objExcel.Range("E" & Trim(Str(Zeile))).Value = LoadString(495) 'B
                objExcel.Range("F" & Trim(Str(Zeile))).Value = LoadString(499) 'Bearb
                ' Layouts 1 and 5 differ only in the caption of column H.
                If DSArt = 1 Then
                    objExcel.Range("G" & Trim(Str(Zeile))).Value = LoadString(571) 'Stk.
                    objExcel.Range("H" & Trim(Str(Zeile))).Value = LoadString(572) 'festm.
                Else
                    objExcel.Range("G" & Trim(Str(Zeile))).Value = LoadString(571) 'Stk.
                    objExcel.Range("H" & Trim(Str(Zeile))).Value = LoadString(1976) 'raum   ' Änderung festraummeter
                End If
                objExcel.Range("I" & Trim(Str(Zeile))).Value = LoadString(573) 'effektiv
                objExcel.Range("J" & Trim(Str(Zeile))).Value = LoadString(2106) 'Einheit
                objExcel.Range("K" & Trim(Str(Zeile))).Value = LoadString(515) 'bm³ 'bm
                objExcel.Range("L" & Trim(Str(Zeile))).Value = LoadString(569) 'Holzart
                ' The numeric columns G to L are selected and right-aligned as a group, so the
                ' sheet must be active when this runs.
                objExcel.Range("G" & Trim(Str(Zeile)) & ":L" & Trim(Str(Zeile))).Select()
                objExcel.Selection.HorizontalAlignment = Excel.Constants.xlRight

                'Ueberschrift einzelmaße rechtsbündig!!!
            Case 2
                objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(566) 'Art
                objExcel.Range("B" & Trim(Str(Zeile))).Value = LoadString(573) 'Stk
                objExcel.Range("C" & Trim(Str(Zeile))).Value = LoadString(487) 'Nr
                objExcel.Range("D" & Trim(Str(Zeile))).Value = LoadString(491) 'L
                objExcel.Range("E" & Trim(Str(Zeile))).Value = LoadString(495) 'B
                objExcel.Range("F" & Trim(Str(Zeile))).Value = LoadString(571) 'P
                objExcel.Range("G" & Trim(Str(Zeile))).Value = LoadString(786) 'festm
                objExcel.Range("H" & Trim(Str(Zeile))).Value = LoadString(723) 'f3
                objExcel.Range("I" & Trim(Str(Zeile))).Value = LoadString(574) 'Preis
                objExcel.Range("J" & Trim(Str(Zeile))).Value = LoadString(2106) 'Einheit
                objExcel.Range("F" & Trim(Str(Zeile)) & ":I" & Trim(Str(Zeile))).Select()
                objExcel.Selection.HorizontalAlignment = Excel.Constants.xlRight

            Case 3
                objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(566) 'Art
                objExcel.Range("B" & Trim(Str(Zeile))).Value = LoadString(568) 'Stk
                objExcel.Range("C" & Trim(Str(Zeile))).Value = LoadString(487) 'Nr
                objExcel.Range("D" & Trim(Str(Zeile))).Value = LoadString(491) 'L
                objExcel.Range("E" & Trim(Str(Zeile))).Value = LoadString(495) 'B
                objExcel.Range("F" & Trim(Str(Zeile))).Value = LoadString(499) 'P
                objExcel.Range("G" & Trim(Str(Zeile))).Value = LoadString(573) 'festm
                objExcel.Range("H" & Trim(Str(Zeile))).Value = LoadString(574) 'f3
                objExcel.Range("I" & Trim(Str(Zeile))).Value = LoadString(2106) 'Einheit
                objExcel.Range("G" & Trim(Str(Zeile)) & ":I" & Trim(Str(Zeile))).Select()
                objExcel.Selection.HorizontalAlignment = Excel.Constants.xlRight
            Case 4
                objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(566) 'Art
                objExcel.Range("B" & Trim(Str(Zeile))).Value = LoadString(568) 'Stk
                objExcel.Range("C" & Trim(Str(Zeile))).Value = LoadString(487) 'Nr
                objExcel.Range("D" & Trim(Str(Zeile))).Value = LoadString(491) 'L
                objExcel.Range("E" & Trim(Str(Zeile))).Value = LoadString(495) 'B
                objExcel.Range("F" & Trim(Str(Zeile))).Value = LoadString(499) 'P
                ' With bLutro set, column G gets a different caption; the rest of layout 4 does
                ' not change.
                If bLutro = False Then
                    objExcel.Range("G" & Trim(Str(Zeile))).Value = LoadString(912) 'anzahlstk
                Else
                    objExcel.Range("G" & Trim(Str(Zeile))).Value = LoadString(913) 'prozentstk
                End If
                objExcel.Range("H" & Trim(Str(Zeile))).Value = LoadString(574) 'f3
                objExcel.Range("I" & Trim(Str(Zeile))).Value = LoadString(2106) 'Einheit
                objExcel.Range("G" & Trim(Str(Zeile)) & ":I" & Trim(Str(Zeile))).Select()
                objExcel.Selection.HorizontalAlignment = Excel.Constants.xlRight
            Case 6
                objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(566) 'Art
                objExcel.Range("B" & Trim(Str(Zeile))).Value = LoadString(568) 'Stk
                objExcel.Range("C" & Trim(Str(Zeile))).Value = LoadString(487) 'Nr
                objExcel.Range("D" & Trim(Str(Zeile))).Value = LoadString(491) 'L
                objExcel.Range("E" & Trim(Str(Zeile))).Value = LoadString(495) 'B
                objExcel.Range("F" & Trim(Str(Zeile))).Value = LoadString(499) 'P
                objExcel.Range("G" & Trim(Str(Zeile))).Value = LoadString(573) 'festm
                objExcel.Range("H" & Trim(Str(Zeile))).Value = LoadString(2106) 'Einheit
                objExcel.Range("G" & Trim(Str(Zeile)) & ":H" & Trim(Str(Zeile))).Select()
                objExcel.Selection.HorizontalAlignment = Excel.Constants.xlRight
            Case 7
                objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(566) 'Art
                objExcel.Range("B" & Trim(Str(Zeile))).Value = LoadString(573) 'Stk
                objExcel.Range("C" & Trim(Str(Zeile))).Value = LoadString(487) 'Nr
                objExcel.Range("D" & Trim(Str(Zeile))).Value = LoadString(491) 'L
                objExcel.Range("E" & Trim(Str(Zeile))).Value = LoadString(495) 'B
                objExcel.Range("F" & Trim(Str(Zeile))).Value = LoadString(910) 'länge
                objExcel.Range("G" & Trim(Str(Zeile))).Value = LoadString(574) 'f3
                objExcel.Range("H" & Trim(Str(Zeile))).Value = LoadString(2106) 'Einheit
                objExcel.Range("I" & Trim(Str(Zeile))).Value = LoadString(1324) 'bmanz
                objExcel.Range("J" & Trim(Str(Zeile))).Value = LoadString(571) 'P
                objExcel.Range("F" & Trim(Str(Zeile)) & ":J" & Trim(Str(Zeile))).Select()
                objExcel.Selection.HorizontalAlignment = Excel.Constants.xlRight

            Case 8
                objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(566) 'Art
                objExcel.Range("B" & Trim(Str(Zeile))).Value = LoadString(568) 'Stk
                objExcel.Range("C" & Trim(Str(Zeile))).Value = LoadString(487) 'Nr
                objExcel.Range("D" & Trim(Str(Zeile))).Value = LoadString(491) 'L
                objExcel.Range("E" & Trim(Str(Zeile))).Value = LoadString(495) 'B
                objExcel.Range("F" & Trim(Str(Zeile))).Value = LoadString(499) 'P
                objExcel.Range("G" & Trim(Str(Zeile))).Value = LoadString(571) 'bmanz
                objExcel.Range("H" & Trim(Str(Zeile))).Value = LoadString(572) 'bmbrutto
                objExcel.Range("I" & Trim(Str(Zeile))).Value = LoadString(573) 'bmnetto
                objExcel.Range("J" & Trim(Str(Zeile))).Value = LoadString(2106) 'Einheit
                objExcel.Range("K" & Trim(Str(Zeile))).Value = LoadString(515) 'bm³ 'bm
                objExcel.Range("L" & Trim(Str(Zeile))).Value = LoadString(569) 'Holzart
                objExcel.Range("G" & Trim(Str(Zeile)) & ":L" & Trim(Str(Zeile))).Select()
                objExcel.Selection.HorizontalAlignment = Excel.Constants.xlRight
        End Select

        ' i counts the FEinzeln headers actually written and widens the bold range below by that
        ' many columns.
        i = 0

        ' Layout 8 never gets these headers. Because UBound must exceed 0, FEinzeln needs at least
        ' two elements before any of them is used.
        If DSArt <> 8 And UBound(FEinzeln) > 0 Then
            Dim j As Short  'zählt spalten
            For j = 1 To 20
                If objExcel.ActiveSheet.Cells(Zeile, j).value = "" Then Exit For
            Next j
            ' If none of the 20 columns is empty, the loop ends with j = 21, and that value is
            ' returned.
            iReturn = j
            ' Elements with an empty Ueber are skipped without advancing i, so the written headers
            ' sit in adjacent columns starting at j.
            For iLoop As Integer = 0 To UBound(FEinzeln)
                If FEinzeln(iLoop).Ueber <> "" Then
                    ' For example, with j = 10 and two non-empty Ueber values, the headers land in
                    ' columns 10 and 11 and i ends at 2.
                    objExcel.Cells(Zeile, j + i).Value = FEinzeln(iLoop).Ueber
                    i += 1
                End If
            Next
        End If


        ' Chr(77) is "M", so the range runs from A to M plus one column for each extra header. For
        ' example, i = 2 gives "A5:O5" on row 5; past Z the letters go on with AA.
        strRange = "A" & Trim(Str(Zeile)) & ":" & IIf(i > 13, "A" & Chr(77 + i - 26), Chr(77 + i)) & Trim(Str(Zeile))
        ' The bold range always reaches at least column M, whatever the layout wrote.
        objExcel.Range(strRange).Font.Bold = True

        strRange = "A" & Trim(Str(Zeile)) & ":" & IIf(i > 13, "A" & Chr(77 + i - 26), Chr(77 + i)) & Trim(Str(Zeile))
        objExcel.Range(strRange).Font.Bold = True

        ' The lines above and below cover the same range as the bold font.
        WriteStrichObenUnten(strRange)
        ' Zeile now points to the row after the header, ready for the first data row.
        Zeile = Zeile + 1
        Return iReturn
    End Function
#End Region
End Class
