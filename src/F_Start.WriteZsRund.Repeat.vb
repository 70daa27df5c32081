' Writes the subtotal rows of a three-level grouped Excel report, with HA as the outer group, HS
' as the middle group and GKL as the inner group. The method is called once per data row. It
' compares the row's keys with the current group keys and with the running sums ZsS*, ZsK* and
' ZsM* kept on the form. When a group ends, it writes one bold row per closed level at row Zeile,
' passes that row's range to WriteStrichOben and clears the sums of the closed levels.
Imports System.Data
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel

Partial Public Class F_Start
    Inherits System.Windows.Forms.Form

    Private Sub WriteZsRund(ByVal dsrs_row As DataRow, ByVal lFirst As Boolean, ByVal lEnd As Boolean)
        Dim iChange As Integer
        Dim Felder As String
        Dim ValGklN As String
        Dim ValHsN As String
        Dim ValHaN As String
        Dim Spalte1 As String

        Spalte1 = "H"
        If lProzent Or lDMSZ Then
            Spalte1 = "I"
        End If
        If lProzent And lDMSZ Then
            Spalte1 = "J"
        End If
        ' lEnd closes every level. For the first row iChange stays 0 and nothing is written,
        ' because there is no earlier group to close.
        If lEnd Then
            iChange = 1
        Else
            iChange = 0
            If lFirst = False Then
                ' Appending an empty string turns a DBNull GKL or HS value into an empty string
                ' before the comparison.
                ValGklN = dsrs_row("GKL") & ""
                ValHsN = dsrs_row("HS") & ""
                ValHaN = dsrs_row("HA")

                ' The checks run from the inner level to the outer level, so the outermost change
                ' wins. A changed HA gives 1 even if HS and GKL also changed, a changed HS gives
                ' 2, and only a lone GKL change gives 3.
                If Not ValGklN = ValGkl Then
                    iChange = 3
                End If
                If Not ValHsN = ValHs Then
                    iChange = 2
                End If
                If Not ValHaN = ValHa Then
                    iChange = 1
                End If
            End If
        End If
        If lEnd Then iChange = 1
        If iChange > 0 Then
            ' Case 1 closes GKL, HS and HA, case 2 closes GKL and HS, and case 3 closes only GKL.
            ' Each closed level gets a row and has its sums cleared, while the sums of outer
            ' levels keep accumulating.
            Select Case iChange
                Case 1

                    ' Equal sums mean the GKL group spans the whole HS group, so its row would
                    ' only repeat the HS row and is skipped.
                    If ZsSGkl = ZsSHs And ZsKGkl = ZsKHs Then
                        'nur aufsummieren
                    Else
                        ' Str puts a leading space before a positive number, so Trim is needed to
                        ' build addresses such as A12.
                        objExcel.Range("A" & Trim(Str(Zeile))).Value = ValHa
                        objExcel.Range("C" & Trim(Str(Zeile))).Value = ValHs
                        objExcel.Range("E" & Trim(Str(Zeile))).Value = ValGkl

                        objExcel.Range("G" & Trim(Str(Zeile))).Value = ZsSGkl
                        objExcel.Range("H" & Trim(Str(Zeile))).Value = ZsKGkl

                        ' The whole row from A to Spalte1 is bolded, while Felder starts at the
                        ' level's own key column: E for GKL, C for HS and A for HA.
                        objExcel.Range("A" & Trim(Str(Zeile)), Spalte1 & Trim(Str(Zeile))).Font.Bold = True
                        Felder = "E" & Trim(Str(Zeile)) & ":" & Spalte1 & Trim(Str(Zeile))
                        If lDMSZ Then
                            If lProzent Then
                                If ZsMGkl > 0 Then objExcel.Range("J" & Trim(Str(Zeile))).Value = ZsMGkl / ZsKGkl
                            Else
                                If ZsMGkl > 0 Then objExcel.Range("I" & Trim(Str(Zeile))).Value = ZsMGkl / ZsKGkl
                            End If
                        End If
                        WriteStrichOben(Felder)
                        ' Each written row advances Zeile, so the next level's row lands below it.
                        Zeile = Zeile + 1
                    End If

                    ' The same skip applies to HS: if its sums equal the HA sums, the HS group
                    ' covers the whole HA group and only the HA row is written.
                    If ZsSHs = ZsSHa And ZsKHs = ZsKHa Then
                        'nur aufsummieren
                    Else
                        objExcel.Range("A" & Trim(Str(Zeile))).Value = ValHa
                        objExcel.Range("C" & Trim(Str(Zeile))).Value = ValHs

                        objExcel.Range("G" & Trim(Str(Zeile))).Value = ZsSHs
                        objExcel.Range("H" & Trim(Str(Zeile))).Value = ZsKHs

                        objExcel.Range("A" & Trim(Str(Zeile)), Spalte1 & Trim(Str(Zeile))).Font.Bold = True
                        Felder = "C" & Trim(Str(Zeile)) & ":" & Spalte1 & Trim(Str(Zeile))
                        If lDMSZ Then
                            If lProzent Then
                                If ZsMHs > 0 Then objExcel.Range("J" & Trim(Str(Zeile))).Value = ZsMHs / ZsKHs
                            Else
                                If ZsMHs > 0 Then objExcel.Range("I" & Trim(Str(Zeile))).Value = ZsMHs / ZsKHs
                            End If
                        End If
                        WriteStrichOben(Felder)
                        Zeile = Zeile + 1
                    End If

                    ' The HA row is always written in this case and leaves the HS and GKL key
                    ' columns empty.
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = ValHa
                    objExcel.Range("G" & Trim(Str(Zeile))).Value = ZsSHa
                    objExcel.Range("H" & Trim(Str(Zeile))).Value = ZsKHa
                    objExcel.Range("A" & Trim(Str(Zeile)), Spalte1 & Trim(Str(Zeile))).Font.Bold = True
                    Felder = "A" & Trim(Str(Zeile)) & ":" & Spalte1 & Trim(Str(Zeile))

                    If lDMSZ Then
                        If lProzent Then
                            If ZsMHa > 0 Then objExcel.Range("J" & Trim(Str(Zeile))).Value = ZsMHa / ZsKHa
                        Else
                            If ZsMHa > 0 And ZsMHa / ZsKHa > 0 Then objExcel.Range("I" & Trim(Str(Zeile))).Value = ZsMHa / ZsKHa
                            If ZsMHa > 0 Then objExcel.Range("I" & Trim(Str(Zeile))).Value = ZsMHa / ZsKHa
                        End If
                    End If

                    WriteStrichOben(Felder)

                    ' All levels are closed, so every running sum restarts at zero for the next HA
                    ' group.
                    ZsKHa = 0
                    ZsKHs = 0
                    ZsKGkl = 0
                    ZsSHa = 0
                    ZsSHs = 0
                    ZsSGkl = 0
                    ZsMHa = 0
                    ZsMHs = 0
                    ZsMGkl = 0
                Case 2
                    ' As in case 1, the GKL row is skipped when its sums equal those of the HS
                    ' group.
                    If ZsSGkl = ZsSHs And ZsKGkl = ZsKHs Then
                        'nur aufsummieren
                    Else
                        objExcel.Range("A" & Trim(Str(Zeile))).Value = ValHa
                        objExcel.Range("C" & Trim(Str(Zeile))).Value = ValHs
                        objExcel.Range("E" & Trim(Str(Zeile))).Value = ValGkl
                        objExcel.Range("G" & Trim(Str(Zeile))).Value = ZsSGkl
                        objExcel.Range("H" & Trim(Str(Zeile))).Value = ZsKGkl
                        objExcel.Range("A" & Trim(Str(Zeile)), Spalte1 & Trim(Str(Zeile))).Font.Bold = True
                        Felder = "E" & Trim(Str(Zeile)) & ":" & Spalte1 & Trim(Str(Zeile))
                        If lDMSZ Then
                            If lProzent Then
                                If ZsMGkl > 0 Then objExcel.Range("J" & Trim(Str(Zeile))).Value = ZsMGkl / ZsKGkl
                            Else
                                If ZsMGkl > 0 Then objExcel.Range("I" & Trim(Str(Zeile))).Value = ZsMGkl / ZsKGkl
                            End If
                        End If
                        WriteStrichOben(Felder)
                        Zeile = Zeile + 1
                    End If
                    ' Here the HS row is always written, unlike in case 1, where it can be
                    ' skipped.
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = ValHa
                    objExcel.Range("C" & Trim(Str(Zeile))).Value = ValHs
                    objExcel.Range("G" & Trim(Str(Zeile))).Value = ZsSHs
                    objExcel.Range("H" & Trim(Str(Zeile))).Value = ZsKHs
                    objExcel.Range("A" & Trim(Str(Zeile)), Spalte1 & Trim(Str(Zeile))).Font.Bold = True
                    Felder = "C" & Trim(Str(Zeile)) & ":" & Spalte1 & Trim(Str(Zeile))
                    If lDMSZ Then
                        If lProzent Then
                            If ZsMHs > 0 Then objExcel.Range("J" & Trim(Str(Zeile))).Value = ZsMHs / ZsKHs
                        Else
                            If ZsMHs > 0 Then objExcel.Range("I" & Trim(Str(Zeile))).Value = ZsMHs / ZsKHs
                        End If
                    End If
                    WriteStrichOben(Felder)
                    ' The HA sums are kept because the HA group continues.
                    ZsKHs = 0
                    ZsKGkl = 0
                    ZsSHs = 0
                    ZsSGkl = 0
                    ZsMHs = 0
                    ZsMGkl = 0
                Case 3
                    ' Only the GKL group ended, so its row is always written and only its sums are
                    ' cleared.
                    objExcel.Range("A" & Trim(Str(Zeile))).Value = ValHa
                    objExcel.Range("C" & Trim(Str(Zeile))).Value = ValHs
                    objExcel.Range("E" & Trim(Str(Zeile))).Value = ValGkl
                    objExcel.Range("G" & Trim(Str(Zeile))).Value = ZsSGkl
                    objExcel.Range("H" & Trim(Str(Zeile))).Value = ZsKGkl
                    objExcel.Range("A" & Trim(Str(Zeile)), Spalte1 & Trim(Str(Zeile))).Font.Bold = True
                    Felder = "E" & Trim(Str(Zeile)) & ":" & Spalte1 & Trim(Str(Zeile))
                    If lDMSZ Then
                        If lProzent Then
                            If ZsMGkl > 0 Then objExcel.Range("J" & Trim(Str(Zeile))).Value = ZsMGkl / ZsKGkl
                        Else
                            If ZsMGkl > 0 Then objExcel.Range("I" & Trim(Str(Zeile))).Value = ZsMGkl / ZsKGkl
                        End If
                    End If
                    WriteStrichOben(Felder)
                    ZsKGkl = 0
                    ZsSGkl = 0
                    ZsMGkl = 0
            End Select
            ' This step moves past the last row written in each case, which has no increment of
            ' its own.
            Zeile = Zeile + 1
        End If
    End Sub
End Class
