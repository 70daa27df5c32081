' Writes one bold column-header row into the Excel export and returns the column where extra
' per-item titles begin. The shared row counter Zeile is advanced before the header is written and
' again after it. DSArt picks one of several fixed label sets loaded through LoadString. Non-empty
' titles from the form's FEinzeln array are then appended after those labels, and the row is made
' bold and passed to WriteStrichObenUnten. objExcel must already have an active sheet, because
' Range, Selection, Cells and ActiveSheet all go through it.
Imports HolzlisteNG.modApp
Imports HolzlisteNG.modCollections
Imports HolzlisteNG.modCsv
Imports HolzlisteNG.modDirs
Imports HolzlisteNG.modErr
Imports HolzlisteNG.modArrays
Imports HolzlisteNG.modFiles
Imports HolzlisteNG.modIni
Imports HolzlisteNG.modSec
Imports HolzlisteNG.modStrings
#If gbMitOffice Then
Imports Word = Microsoft.Office.Interop.Word
Imports Excel = Microsoft.Office.Interop.Excel
Imports PP = Microsoft.Office.Interop.PowerPoint
#End If


Partial Public Class F_Start
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns 0 when no extra titles are written, which happens for DSArt 8 or when FEinzeln's
    ''' upper bound is 0. Otherwise it returns the 1-based column of the first extra title, found as
    ''' the first empty cell in the header row.
    ''' </summary>
    Private Function WriteUeberschrift(ByVal DSArt As Integer,
                                       ByVal bLutro As Boolean,
                                       ByVal strEinheit As String) As Short

        Dim strString As String
        ' i counts the extra titles actually written, and that count later widens the bold range.
        ' iZeilenEntf ends up as the first free column of the header row.
        Dim iCol1 As Integer, i As Integer, iZeilenEntf As Short

        ' Assigning Nothing to a Short gives 0, which stays the result whenever the extra-title
        ' block is skipped.
        WriteUeberschrift = Nothing
        ' The header goes on the row after the last one written, so Zeile must point at the
        ' previous row on entry.
        Zeile = Zeile + 1

        Select Case DSArt
            Case 1, 5
                ' Str puts a leading space before positive numbers, so Trim is needed to build
                ' addresses like "A5" instead of "A 5".
                objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(566)
                objExcel.Range("B" & Trim(Str(Zeile))).Value = LoadString(568)
                objExcel.Range("C" & Trim(Str(Zeile))).Value = LoadString(487)
                objExcel.Range("D" & Trim(Str(Zeile))).Value = LoadString(491)
                objExcel.Range("E" & Trim(Str(Zeile))).Value = LoadString(495)
                objExcel.Range("F" & Trim(Str(Zeile))).Value = LoadString(499)
                ' Types 1 and 5 share every label except the one in column H.
                If DSArt = 1 Then
                    objExcel.Range("G" & Trim(Str(Zeile))).Value = LoadString(571)
                    objExcel.Range("H" & Trim(Str(Zeile))).Value = LoadString(572)
                Else
                    objExcel.Range("G" & Trim(Str(Zeile))).Value = LoadString(571)
                    objExcel.Range("H" & Trim(Str(Zeile))).Value = LoadString(1976)
                End If
                objExcel.Range("I" & Trim(Str(Zeile))).Value = LoadString(573)
                objExcel.Range("J" & Trim(Str(Zeile))).Value = LoadString(2106)
                objExcel.Range("K" & Trim(Str(Zeile))).Value = LoadString(515)
                objExcel.Range("L" & Trim(Str(Zeile))).Value = LoadString(569)
                ' Selecting the range and then setting Selection's alignment right-aligns columns
                ' G to L. This leaves that range selected in the sheet.
                objExcel.Range("G" & Trim(Str(Zeile)) & ":L" & Trim(Str(Zeile))).Select()
                objExcel.Selection.HorizontalAlignment = Excel.Constants.xlRight

            ' Type 2 fills columns A to J, so the free-column search below stops at column 11 (K).
            Case 2
                objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(566)
                objExcel.Range("B" & Trim(Str(Zeile))).Value = LoadString(573)
                objExcel.Range("C" & Trim(Str(Zeile))).Value = LoadString(487)
                objExcel.Range("D" & Trim(Str(Zeile))).Value = LoadString(491)
                objExcel.Range("E" & Trim(Str(Zeile))).Value = LoadString(495)
                objExcel.Range("F" & Trim(Str(Zeile))).Value = LoadString(571)
                objExcel.Range("G" & Trim(Str(Zeile))).Value = LoadString(786)
                objExcel.Range("H" & Trim(Str(Zeile))).Value = LoadString(723)
                objExcel.Range("I" & Trim(Str(Zeile))).Value = LoadString(574)
                objExcel.Range("J" & Trim(Str(Zeile))).Value = LoadString(2106)
                objExcel.Range("F" & Trim(Str(Zeile)) & ":I" & Trim(Str(Zeile))).Select()
                objExcel.Selection.HorizontalAlignment = Excel.Constants.xlRight

            ' Type 3 fills columns A to I, so the first free column is 10 (J).
            Case 3
                objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(566)
                objExcel.Range("B" & Trim(Str(Zeile))).Value = LoadString(568)
                objExcel.Range("C" & Trim(Str(Zeile))).Value = LoadString(487)
                objExcel.Range("D" & Trim(Str(Zeile))).Value = LoadString(491)
                objExcel.Range("E" & Trim(Str(Zeile))).Value = LoadString(495)
                objExcel.Range("F" & Trim(Str(Zeile))).Value = LoadString(499)
                objExcel.Range("G" & Trim(Str(Zeile))).Value = LoadString(573)
                objExcel.Range("H" & Trim(Str(Zeile))).Value = LoadString(574)
                objExcel.Range("I" & Trim(Str(Zeile))).Value = LoadString(2106)
                objExcel.Range("G" & Trim(Str(Zeile)) & ":I" & Trim(Str(Zeile))).Select()
                objExcel.Selection.HorizontalAlignment = Excel.Constants.xlRight

            Case 4
                objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(566)
                objExcel.Range("B" & Trim(Str(Zeile))).Value = LoadString(568)
                objExcel.Range("C" & Trim(Str(Zeile))).Value = LoadString(487)
                objExcel.Range("D" & Trim(Str(Zeile))).Value = LoadString(491)
                objExcel.Range("E" & Trim(Str(Zeile))).Value = LoadString(495)
                objExcel.Range("F" & Trim(Str(Zeile))).Value = LoadString(499)
                ' Type 4 matches type 3 except in column G, where bLutro chooses between two
                ' labels.
                If Not (bLutro) Then
                    objExcel.Range("G" & Trim(Str(Zeile))).Value = LoadString(912)
                Else
                    objExcel.Range("G" & Trim(Str(Zeile))).Value = LoadString(913)
                End If
                objExcel.Range("H" & Trim(Str(Zeile))).Value = LoadString(574)
                objExcel.Range("I" & Trim(Str(Zeile))).Value = LoadString(2106)
                objExcel.Range("G" & Trim(Str(Zeile)) & ":I" & Trim(Str(Zeile))).Select()
                objExcel.Selection.HorizontalAlignment = Excel.Constants.xlRight

            ' Type 6 fills only columns A to H, so extra titles start at column 9 (I).
            Case 6
                objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(566)
                objExcel.Range("B" & Trim(Str(Zeile))).Value = LoadString(568)
                objExcel.Range("C" & Trim(Str(Zeile))).Value = LoadString(487)
                objExcel.Range("D" & Trim(Str(Zeile))).Value = LoadString(491)
                objExcel.Range("E" & Trim(Str(Zeile))).Value = LoadString(495)
                objExcel.Range("F" & Trim(Str(Zeile))).Value = LoadString(499)
                objExcel.Range("G" & Trim(Str(Zeile))).Value = LoadString(573)
                objExcel.Range("H" & Trim(Str(Zeile))).Value = LoadString(2106)
                objExcel.Range("G" & Trim(Str(Zeile)) & ":H" & Trim(Str(Zeile))).Select()
                objExcel.Selection.HorizontalAlignment = Excel.Constants.xlRight

            ' Type 7 moves label 573 to column B and right-aligns the wider range F to J. Extra
            ' titles start at column 11 (K).
            Case 7
                objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(566)
                objExcel.Range("B" & Trim(Str(Zeile))).Value = LoadString(573)
                objExcel.Range("C" & Trim(Str(Zeile))).Value = LoadString(487)
                objExcel.Range("D" & Trim(Str(Zeile))).Value = LoadString(491)
                objExcel.Range("E" & Trim(Str(Zeile))).Value = LoadString(495)
                objExcel.Range("F" & Trim(Str(Zeile))).Value = LoadString(910)
                objExcel.Range("G" & Trim(Str(Zeile))).Value = LoadString(574)
                objExcel.Range("H" & Trim(Str(Zeile))).Value = LoadString(2106)
                objExcel.Range("I" & Trim(Str(Zeile))).Value = LoadString(1324)
                objExcel.Range("J" & Trim(Str(Zeile))).Value = LoadString(571)
                objExcel.Range("F" & Trim(Str(Zeile)) & ":J" & Trim(Str(Zeile))).Select()
                objExcel.Selection.HorizontalAlignment = Excel.Constants.xlRight

            ' Type 8 writes the same labels as type 1, but the check below excludes it from extra
            ' titles, so the function returns 0 for it.
            Case 8
                objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(566)
                objExcel.Range("B" & Trim(Str(Zeile))).Value = LoadString(568)
                objExcel.Range("C" & Trim(Str(Zeile))).Value = LoadString(487)
                objExcel.Range("D" & Trim(Str(Zeile))).Value = LoadString(491)
                objExcel.Range("E" & Trim(Str(Zeile))).Value = LoadString(495)
                objExcel.Range("F" & Trim(Str(Zeile))).Value = LoadString(499)
                objExcel.Range("G" & Trim(Str(Zeile))).Value = LoadString(571)
                objExcel.Range("H" & Trim(Str(Zeile))).Value = LoadString(572)
                objExcel.Range("I" & Trim(Str(Zeile))).Value = LoadString(573)
                objExcel.Range("J" & Trim(Str(Zeile))).Value = LoadString(2106)
                objExcel.Range("K" & Trim(Str(Zeile))).Value = LoadString(515)
                objExcel.Range("L" & Trim(Str(Zeile))).Value = LoadString(569)
                objExcel.Range("G" & Trim(Str(Zeile)) & ":L" & Trim(Str(Zeile))).Select()
                objExcel.Selection.HorizontalAlignment = Excel.Constants.xlRight
        End Select
        i = 0
        ' An upper bound above 0 means FEinzeln has at least two elements. With one element, or
        ' with DSArt 8, nothing is appended and i stays 0.
        If DSArt <> 8 And UBound(Me.FEinzeln) > 0 Then
            iZeilenEntf = 1
            ' The fixed labels fill columns contiguously from A, so the first empty cell is the
            ' column after the last label: for example 13 (M) for types 1 and 5. If all 20 columns
            ' are filled, the loop ends with iZeilenEntf = 21.
            For iZeilenEntf = 1 To 20
                ' Under late binding an empty cell's Value compares equal to "", which is what
                ' stops the search.
                If objExcel.ActiveSheet.Cells(Zeile, iZeilenEntf).value = "" Then
                    Exit For
                End If
            Next
            WriteUeberschrift = iZeilenEntf
            ' Titles are written one per column with no gaps, because entries with an empty Ueber
            ' are skipped without advancing i.
            For iCol1 = 0 To UBound(Me.FEinzeln)
                If Me.FEinzeln(iCol1).Ueber <> "" Then
                    objExcel.Cells(Zeile, iZeilenEntf + i).Value = Me.FEinzeln(iCol1).Ueber
                    i = i + 1
                End If
            Next
        End If
        ' Chr(77) is "M", so the bold range always reaches at least column M and grows by one
        ' column per extra title. For example, with Zeile = 5 and i = 2 it is "A5:O5"; past Z
        ' the letters go on with AA.
        strString = "A" & Trim(Str(Zeile)) & ":" & IIf(i > 13, "A" & Chr(77 + i - 26), Chr(77 + i)) & Trim(Str(Zeile))
        objExcel.Range(strString).Font.Bold = True
        strString = "A" & Trim(Str(Zeile)) & ":" & IIf(i > 13, "A" & Chr(77 + i - 26), Chr(77 + i)) & Trim(Str(Zeile))
        objExcel.Range(strString).Font.Bold = True
        ' WriteStrichObenUnten gets the same address that was just made bold, so it works on the
        ' same header cells.
        WriteStrichObenUnten(strString)
        ' Zeile is left on the row below the header, so the caller's next write does not overwrite
        ' it.
        Zeile = Zeile + 1
    End Function

End Class
