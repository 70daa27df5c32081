Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports Microsoft.Office.Interop
Imports Microsoft.VisualBasic.FileIO.FileSystem

Partial Public Class F_Start
    Inherits System.Windows.Forms.Form

    'Schreibt Übertrag bzw. Verdichtung
    Private Sub WriteUebVerd(ByVal DSArt As Integer)
        ' Holds the filled header span, for example A12:H12; it is set only for DSArt 1 to 7.
        Dim RangeStr As String = ""

        ' The header goes on the next row: Zeile 11 puts it on row 12.
        Zeile = Zeile + 1

        Select Case DSArt
            ' Kinds 1 and 3 to 6 share a layout whose A and C labels switch between long and short
            ' resource texts.
            Case 1, 3, 4, 5, 6
                If lHolzArtLangBeiVerdichtung = True Then
                    ' Trim is needed because Str puts a leading space before positive numbers,
                    ' which would give "A 12".
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(490)
                Else
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(489)
                End If
                If lHolzsorteLangBeiVerdichtung = True Then
                    objExcel.Range("C" & Trim(Str(Zeile))).Value = LoadString(494)
                Else
                    objExcel.Range("C" & Trim(Str(Zeile))).Value = LoadString(493)
                End If
                objExcel.Range("E" & Trim(Str(Zeile))).Value = LoadString(495)
                objExcel.Range("F" & Trim(Str(Zeile))).Value = LoadString(499)
                objExcel.Range("G" & Trim(Str(Zeile))).Value = LoadString(573)
                objExcel.Range("H" & Trim(Str(Zeile))).Value = LoadString(2106)
                ' With percent the D-MSZ label moves to J, so both flags on give A12:J12, and only
                ' lDMSZ on gives A12:I12.
                If lProzent = True Then
                    objExcel.Range("I" & Trim(Str(Zeile))).Value = LoadString(1762)

                    RangeStr = "A" & Trim(Str(Zeile)) & ":I" & Trim(Str(Zeile))
                    If lDMSZ = True Then
                        objExcel.Range("J" & Trim(Str(Zeile))).Value = "D-MSZ"
                        RangeStr = "A" & Trim(Str(Zeile)) & ":J" & Trim(Str(Zeile))
                    End If
                Else
                    If lDMSZ = True Then
                        objExcel.Range("I" & Trim(Str(Zeile))).Value = "D-MSZ"
                        RangeStr = "A" & Trim(Str(Zeile)) & ":I" & Trim(Str(Zeile))
                    Else
                        RangeStr = "A" & Trim(Str(Zeile)) & ":H" & Trim(Str(Zeile))
                    End If
                End If
                objExcel.Range("G" & Trim(Str(Zeile)) & ":J" & Trim(Str(Zeile))).Select()
                objExcel.Selection.HorizontalAlignment = Excel.Constants.xlRight

            ' Kinds 2 and 7 always use the long texts, have other F and G labels and no D-MSZ
            ' column.
            Case 2, 7
                objExcel.Range("A" & Trim(Str(Zeile))).Value = LoadString(490)
                objExcel.Range("C" & Trim(Str(Zeile))).Value = LoadString(494)
                objExcel.Range("E" & Trim(Str(Zeile))).Value = LoadString(495)
                objExcel.Range("F" & Trim(Str(Zeile))).Value = LoadString(786)
                objExcel.Range("G" & Trim(Str(Zeile))).Value = LoadString(723)
                objExcel.Range("H" & Trim(Str(Zeile))).Value = LoadString(2106)

                If lProzent = True Then
                    objExcel.Range("I" & Trim(Str(Zeile))).Value = LoadString(1762)

                    RangeStr = "A" & Trim(Str(Zeile)) & ":I" & Trim(Str(Zeile))
                Else
                    RangeStr = "A" & Trim(Str(Zeile)) & ":H" & Trim(Str(Zeile))
                End If
                ' This layout right-aligns from F onward.
                objExcel.Range("F" & Trim(Str(Zeile)) & ":I" & Trim(Str(Zeile))).Select()
                objExcel.Selection.HorizontalAlignment = Excel.Constants.xlRight
        End Select
        'Alle in Zeilen aliquoten Felder fett machen
        objExcel.Range(RangeStr).Font.Bold = True

        'Zeile mit einem Strich unten versehen und oben eine Leerzeile
        WriteStrichObenUnten(RangeStr)

        'Eine Überschriftenzeile
        Zeile = Zeile + 1

    End Sub

End Class
