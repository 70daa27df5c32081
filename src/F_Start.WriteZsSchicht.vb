' Writes subtotal rows to an Excel sheet while a grouped set of data rows is walked, and draws
' thin horizontal border lines on cell ranges. WriteZsSchicht compares each row's HS and HA values
' with the remembered ValHs and ValHa. When a group ends, it writes the running totals at row
' Zeile, makes the row bold, draws a top line through WriteStrichOben, resets the affected totals
' and moves Zeile down. The method shares form-level state (objExcel, Zeile, lProzent, ValHa,
' ValHs and the Zs totals). It reads ValHa and ValHs and resets the totals, but never assigns
' ValHa or ValHs or adds to any total.
Imports Microsoft.Office.Interop
Partial Public Class F_Start
    Inherits Form

    ''' <summary>
    ''' iChange selects the action: 0 writes nothing, 1 closes both the S and A groups, and 2 closes
    ''' only the S group.
    ''' </summary>
    Private Sub WriteZsSchicht(ByVal dsrs_row As DataRow, ByVal lFirst As Boolean, ByVal lEnd As Boolean)
        Dim iChange As Integer
        Dim LetzteSpalte As String
        Dim Zelle As String

        If lProzent Then
            LetzteSpalte = "I"
        Else
            LetzteSpalte = "H"
        End If
        ' lEnd forces case 1 so that the last group's totals are written. lFirst skips the
        ' comparison, so the first row never triggers a subtotal.
        If lEnd Then
            iChange = 1
        Else
            iChange = 0
            If Not lFirst Then
                If CStr(dsrs_row.Item("HS")) <> ValHs Then iChange = 2
                ' This check runs after the HS check, so a change in HA overrides it. If both HS
                ' and HA differ, iChange ends as 1.
                If CStr(dsrs_row.Item("HA")) <> ValHa Then iChange = 1
            End If
        End If
        If iChange > 0 Then
            Select Case iChange
                Case 1  ' Anderer A-Baum - letzte Zeile Gesamtzeile
                    ' The separate S subtotal row is written only when its totals differ from the
                    ' A totals. When they are equal, only the A total row appears.
                    If ZsRHs <> ZsRHa Or ZsKHs <> ZsKHa Then
                        objExcel.Range("A" & Trim(Str(Zeile))).Value = ValHa
                        objExcel.Range("C" & Trim(Str(Zeile))).Value = ValHs
                        objExcel.Range("F" & Trim(Str(Zeile))).Value = ZsRHs
                        objExcel.Range("H" & Trim(Str(Zeile))).Value = ZsKHs
                        objExcel.Range("A" & Trim(Str(Zeile)), LetzteSpalte & Trim(Str(Zeile))).Font.Bold = True
                        ' The S row's line starts at column C, while the A total row's line starts
                        ' at column A.
                        Zelle = "C" & Trim(Str(Zeile)) & ":" & LetzteSpalte & Trim(Str(Zeile))
                        WriteStrichOben(Zelle)
                        ' For example, with Zeile = 10 and differing totals, the S row goes to row
                        ' 10 and the A row to row 11. The final increment then leaves Zeile at 12.
                        Zeile = Zeile + 1
                    End If
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = ValHa
                    objExcel.Range("F" & Trim(Str(Zeile))).Value = ZsRHa
                    objExcel.Range("H" & Trim(Str(Zeile))).Value = ZsKHa
                    objExcel.Range("A" & Trim(Str(Zeile)), LetzteSpalte & Trim(Str(Zeile))).Font.Bold = True
                    Zelle = "A" & Trim(Str(Zeile)) & ":" & LetzteSpalte & Trim(Str(Zeile))
                    WriteStrichOben(Zelle)
                    ' All six totals are cleared, including ZsSHa and ZsSHs, which are not written
                    ' here.
                    ZsKHa = 0
                    ZsKHs = 0
                    ZsRHa = 0
                    ZsRHs = 0
                    ZsSHa = 0
                    ZsSHs = 0
                Case 2  ' neuer S-Baum - letzte Zeile Gesamtzeile
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = ValHa
                    objExcel.Range("C" & Trim(Str(Zeile))).Value = ValHs
                    objExcel.Range("F" & Trim(Str(Zeile))).Value = ZsRHs
                    objExcel.Range("H" & Trim(Str(Zeile))).Value = ZsKHs
                    objExcel.Range("A" & Trim(Str(Zeile)), LetzteSpalte & Trim(Str(Zeile))).Font.Bold = True
                    Zelle = "C" & Trim(Str(Zeile)) & ":" & LetzteSpalte & Trim(Str(Zeile))
                    WriteStrichOben(Zelle)
                    ' Only the S-level totals are reset, so the A totals keep accumulating across
                    ' S groups.
                    ZsKHs = 0
                    ZsRHs = 0
                    ZsSHs = 0
            End Select
            ' This moves past the row just written, so the next output starts on a fresh row.
            Zeile = Zeile + 1
        End If
    End Sub

    ''' <summary>
    ''' Selects the range and sets thin top and bottom lines in automatic colour. It clears the
    ''' diagonal, left, right and inner vertical borders and leaves the inner horizontal borders
    ''' unchanged.
    ''' </summary>
    Private Sub WriteStrichObenUnten(ByVal Zelle As String)

        objExcel.Range(Zelle).Select()
        objExcel.Selection.Borders(Excel.XlBordersIndex.xlDiagonalDown).LineStyle = Excel.Constants.xlNone
        objExcel.Selection.Borders(Excel.XlBordersIndex.xlDiagonalUp).LineStyle = Excel.Constants.xlNone
        objExcel.Selection.Borders(Excel.XlBordersIndex.xlEdgeLeft).LineStyle = Excel.Constants.xlNone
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
        objExcel.Selection.Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.Constants.xlNone
        objExcel.Selection.Borders(Excel.XlBordersIndex.xlInsideVertical).LineStyle = Excel.Constants.xlNone
    End Sub

    ''' <summary>
    ''' Same as WriteStrichObenUnten but without the bottom edge. Both work through Selection, so
    ''' each call moves the worksheet's active selection.
    ''' </summary>
    Private Sub WriteStrichOben(ByVal Zelle As String)
        objExcel.Range(Zelle).Select()
        objExcel.Selection.Borders(Excel.XlBordersIndex.xlDiagonalDown).LineStyle = Excel.Constants.xlNone
        objExcel.Selection.Borders(Excel.XlBordersIndex.xlDiagonalUp).LineStyle = Excel.Constants.xlNone
        objExcel.Selection.Borders(Excel.XlBordersIndex.xlEdgeLeft).LineStyle = Excel.Constants.xlNone
        With objExcel.Selection.Borders(Excel.XlBordersIndex.xlEdgeTop)
            .LineStyle = Excel.XlLineStyle.xlContinuous
            .Weight = Excel.XlBorderWeight.xlThin
            .ColorIndex = Excel.Constants.xlAutomatic
        End With
        objExcel.Selection.Borders(Excel.XlBordersIndex.xlEdgeRight).LineStyle = Excel.Constants.xlNone
        objExcel.Selection.Borders(Excel.XlBordersIndex.xlInsideVertical).LineStyle = Excel.Constants.xlNone
    End Sub
End Class
