' Writes subtotal rows for a two-level grouping (outer key HA, inner key HS) into the Excel sheet
' behind objExcel, at the row number held in Zeile. WriteZsSchicht compares the current row's keys
' with ValHs and ValHa to find a group break. On a break it writes those keys with the accumulated
' Zs sums, bolds the row, and draws a top line through WriteStrichOben. It then resets the
' finished group's sums and advances Zeile. The labels written come from ValHa and ValHs, so these
' must still hold the finished group's keys when the method runs.
Imports Microsoft.Office.Interop

Partial Public Class F_Start
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' nC is the break level: 0 means no break, 2 means only the inner HS key changed, and 1 means
    ''' the outer HA key changed or lEnd closes the last group. lFirst suppresses the comparison
    ''' because no group has been accumulated yet.
    ''' </summary>
    Private Sub WriteZsSchicht(ByVal dsrs_row As DataRow, ByVal lFirst As Boolean, ByVal lEnd As Boolean)
        Dim nC As Integer
        Dim Value, BereichFarbe, ColumnHoehe As String
        If lProzent Then
            ColumnHoehe = "I"
        Else
            ColumnHoehe = "H"
        End If
        If lEnd Then
            nC = 1
        Else
            nC = 0
            If Not lFirst Then
                Value = CStr(dsrs_row("HS"))
                If Not (Value = ValHs) Then nC = 2
                ' HA is checked after HS, so when both keys change nC ends as 1 and the outer
                ' break wins.
                Value = CStr(dsrs_row("HA"))
                If Not (Value = ValHa) Then nC = 1
            End If
        End If
        If nC > 0 Then
            Select Case nC
                Case 1
                    ' The inner subtotal row is skipped when its R and K sums equal the outer
                    ' ones, for example 50/10 against 50/10, because it would only repeat the HA
                    ' row.
                    If Not (ZsRHs = ZsRHa) Or Not (ZsKHs = ZsKHa) Then
                        ' Str puts a leading space before positive numbers, so Trim is needed:
                        ' Str(12) gives " 12", which becomes "A12".
                        objExcel.Range("A" & Trim(Str(Zeile))).Value = ValHa
                        objExcel.Range("C" & Trim(Str(Zeile))).Value = ValHs
                        objExcel.Range("F" & Trim(Str(Zeile))).Value = ZsRHs
                        objExcel.Range("H" & Trim(Str(Zeile))).Value = ZsKHs
                        objExcel.Range("A" & Trim(Str(Zeile)), ColumnHoehe & Trim(Str(Zeile))).Font.Bold = True
                        ' The inner row's line starts at column C, while the outer row's line at A
                        ' spans the full width.
                        BereichFarbe = "C" & Trim(Str(Zeile)) & ":" & ColumnHoehe & Trim(Str(Zeile))
                        WriteStrichOben(BereichFarbe)
                        Zeile = Zeile + 1
                    End If
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = ValHa
                    objExcel.Range("F" & Trim(Str(Zeile))).Value = ZsRHa
                    objExcel.Range("H" & Trim(Str(Zeile))).Value = ZsKHa
                    objExcel.Range("A" & Trim(Str(Zeile)), ColumnHoehe & Trim(Str(Zeile))).Font.Bold = True
                    BereichFarbe = "A" & Trim(Str(Zeile)) & ":" & ColumnHoehe & Trim(Str(Zeile))
                    WriteStrichOben(BereichFarbe)
                    ' Every HA and HS accumulator is cleared here, including the S sums, which
                    ' this method never writes.
                    ZsKHa = 0
                    ZsKHs = 0
                    ZsRHa = 0
                    ZsRHs = 0
                    ZsSHa = 0
                    ZsSHs = 0
                Case 2
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = ValHa
                    objExcel.Range("C" & Trim(Str(Zeile))).Value = ValHs
                    objExcel.Range("F" & Trim(Str(Zeile))).Value = ZsRHs
                    objExcel.Range("H" & Trim(Str(Zeile))).Value = ZsKHs
                    objExcel.Range("A" & Trim(Str(Zeile)), ColumnHoehe & Trim(Str(Zeile))).Font.Bold = True
                    BereichFarbe = "C" & Trim(Str(Zeile)) & ":" & ColumnHoehe & Trim(Str(Zeile))
                    WriteStrichOben(BereichFarbe)
                    ' Only the HS sums are reset, so the HA totals keep running across inner
                    ' groups.
                    ZsKHs = 0
                    ZsRHs = 0
                    ZsSHs = 0
            End Select
            ' Zeile moves past the row just written; a case 1 break with an inner row advances it
            ' twice in total.
            Zeile = Zeile + 1
        End If
    End Sub

    ''' <summary>
    ''' Works like WriteStrichOben, but also draws a thin bottom edge. It changes Excel's current
    ''' selection as a side effect.
    ''' </summary>
    Private Sub WriteStrichObenUnten(ByVal Zelle As String)
        objExcel.Range(Zelle).Select()
        With objExcel.Selection.Borders(Excel.XlBordersIndex.xlDiagonalDown)
            .LineStyle = Excel.Constants.xlNone
        End With
        With objExcel.Selection.Borders(Excel.XlBordersIndex.xlDiagonalUp)
            .LineStyle = Excel.Constants.xlNone
        End With
        With objExcel.Selection.Borders(Excel.XlBordersIndex.xlEdgeLeft)
            .LineStyle = Excel.Constants.xlNone
        End With
        With objExcel.Selection.Borders(Excel.XlBordersIndex.xlEdgeTop)
            .LineStyle = Excel.XlLineStyle.xlContinuous
            .Weight = Excel.XlBorderWeight.xlThin
            .ColorIndex = Excel.Constants.xlAutomatic
        End With
        With objExcel.Selection.Borders(Excel.XlBordersIndex.xlEdgeBottom)
            .LineStyle = Excel.XlLineStyle.xlContinuous
            .Weight = Excel.XlBorderWeight.xlThin
            .ColorIndex = Excel.Constants.xlAutomatic
        End With
        With objExcel.Selection.Borders(Excel.XlBordersIndex.xlEdgeRight)
            .LineStyle = Excel.Constants.xlNone
        End With
        With objExcel.Selection.Borders(Excel.XlBordersIndex.xlInsideVertical)
            .LineStyle = Excel.Constants.xlNone
        End With

    End Sub

    ''' <summary>
    ''' Selects the A1-style range in Zelle (for example "C5:H5") and formats it through Selection.
    ''' It draws a thin top edge and clears the diagonal, left, right and inner vertical borders,
    ''' leaving the bottom edge unchanged.
    ''' </summary>
    Private Sub WriteStrichOben(ByVal Zelle As String)
        objExcel.Range(Zelle).Select()
        With objExcel.Selection.Borders(Excel.XlBordersIndex.xlDiagonalDown)
            .LineStyle = Excel.Constants.xlNone
        End With
        With objExcel.Selection.Borders(Excel.XlBordersIndex.xlDiagonalUp)
            .LineStyle = Excel.Constants.xlNone
        End With
        With objExcel.Selection.Borders(Excel.XlBordersIndex.xlEdgeLeft)
            .LineStyle = Excel.Constants.xlNone
        End With
        With objExcel.Selection.Borders(Excel.XlBordersIndex.xlEdgeTop)
            .LineStyle = Excel.XlLineStyle.xlContinuous
            .Weight = Excel.XlBorderWeight.xlThin
            .ColorIndex = Excel.Constants.xlAutomatic
        End With
        With objExcel.Selection.Borders(Excel.XlBordersIndex.xlEdgeRight)
            .LineStyle = Excel.Constants.xlNone
        End With
        With objExcel.Selection.Borders(Excel.XlBordersIndex.xlInsideVertical)
            .LineStyle = Excel.Constants.xlNone
        End With

    End Sub

End Class
