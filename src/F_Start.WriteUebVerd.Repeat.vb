' Writes one header row of column titles into the current Excel sheet, with a layout chosen by the
' DSArt value passed in. The shared row counter Zeile is advanced before and after the row is
' written, so callers must keep Zeile pointing at the last used row. The header range is built in
' s, then made bold and handed to WriteStrichObenUnten.
Imports Excel = Microsoft.Office.Interop.Excel

Partial Public Class F_Start
    Inherits System.Windows.Forms.Form

    Private Sub WriteUebVerd(ByVal DSArt As Integer)

        Dim s As String = ""
        ' Str puts a leading space before positive numbers, so every address below wraps it in
        ' Trim to get references such as "A5".
        Zeile = Zeile + 1


        Select Case DSArt
            Case 1, 3 To 6
                ' Bei Verdichtung Art lang verwenden
                If lHolzArtLangBeiVerdichtung = True Then
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(490)
                Else
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(489)
                End If

                ' Bei Verdichtung Sorte lang verwenden?
                If lHolzsorteLangBeiVerdichtung = True Then
                    objExcel.Range("C" & Trim(Str(Zeile))).Value = LoadString(494)
                Else
                    objExcel.Range("C" & Trim(Str(Zeile))).Value = LoadString(493)
                End If

                objExcel.Range("E" & Trim(Str(Zeile))).Value = LoadString(495)
                objExcel.Range("F" & Trim(Str(Zeile))).Value = LoadString(499)
                objExcel.Range("G" & Trim(Str(Zeile))).Value = LoadString(573)
                objExcel.Range("H" & Trim(Str(Zeile))).Value = LoadString(2106)

                If lProzent = True Then
                    objExcel.Range("I" & Trim(Str(Zeile))).Value = LoadString(1762)
                    s = "A" & Trim(Str(Zeile)) & ":I" & Trim(Str(Zeile))

                    If lDMSZ = True Then
                        objExcel.Range("J" & Trim(Str(Zeile))).Value = "D-MSZ"
                        s = "A" & Trim(Str(Zeile)) & ":J" & Trim(Str(Zeile))
                    End If
                Else
                    If lDMSZ = True Then
                        objExcel.Range("I" & Trim(Str(Zeile))).Value = "D-MSZ"
                        s = "A" & Trim(Str(Zeile)) & ":I" & Trim(Str(Zeile))
                    Else
                        s = "A" & Trim(Str(Zeile)) & ":H" & Trim(Str(Zeile))
                    End If
                End If

                ' G to J is right-aligned even when the header stops at H or I.
                objExcel.Range("G" & Trim(Str(Zeile)) & ":J" & Trim(Str(Zeile))).Select()
                objExcel.Selection.HorizontalAlignment = Excel.Constants.xlRight
            ' This layout always uses the long texts for columns A and C, whatever the flags say,
            ' and never adds a D-MSZ column.
            Case 2, 7
                objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(490)
                objExcel.Range("C" & Trim(Str(Zeile))).Value = LoadString(494)
                objExcel.Range("E" & Trim(Str(Zeile))).Value = LoadString(495)
                objExcel.Range("F" & Trim(Str(Zeile))).Value = LoadString(786)
                objExcel.Range("G" & Trim(Str(Zeile))).Value = LoadString(723)
                objExcel.Range("H" & Trim(Str(Zeile))).Value = LoadString(2106)

                If lProzent = True Then
                    objExcel.Range("I" & Trim(Str(Zeile))).Value = LoadString(1762)
                    s = "A" & Trim(Str(Zeile)) & ":I" & Trim(Str(Zeile))
                Else
                    s = "A" & Trim(Str(Zeile)) & ":H" & Trim(Str(Zeile))
                End If

                objExcel.Range("F" & Trim(Str(Zeile)) & ":I" & Trim(Str(Zeile))).Select()
                objExcel.Selection.HorizontalAlignment = Excel.Constants.xlRight
        End Select

        ' s covers column A through the last header column written above.
        objExcel.Range(s).Font.Bold = True

        WriteStrichObenUnten(s)

        ' Moves past the header so the data rows that follow start on the next line.
        Zeile = Zeile + 1

    End Sub


End Class
