' Writes the subtotal rows of a grouped Excel report whenever a group key changes between data
' rows, over three nested levels keyed by the HA, HS and GKL columns. The caller passes each data
' row in turn, with lFirst on the first row and lEnd at the end. The method compares the row with
' ValHa, ValHs and ValGkl, writes one bold subtotal row for each level that closes, starting at
' the current row Zeile, and moves Zeile past them. It shares the form's ZsS, ZsK and ZsM
' accumulators, clears those of every level it closes and leaves the outer levels running. The
' lProzent and lDMSZ flags set how far each row is bolded and which column takes the ratio.
Partial Public Class F_Start
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Must be called before ValHa, ValHs and ValGkl take the new row's keys, because those fields
    ''' serve both as the change test and as the labels of the group being closed. With lFirst set
    ''' and lEnd clear, iChange stays 0 and nothing is written, since no group is open yet.
    ''' </summary>
    Private Sub WriteZsRund(ByVal dsrs_row As DataRow, ByVal lFirst As Boolean, ByVal lEnd As Boolean)
        Dim iChange As Integer
        Dim lBereich As String
        Dim LetzteSpalte As String


        ' The last styled column widens by one for each flag that is set: neither gives H, either
        ' one gives I, and both give J.
        LetzteSpalte = "H"
        If lProzent = True Or lDMSZ = True Then LetzteSpalte = "I"
        If lProzent = True And lDMSZ = True Then LetzteSpalte = "J"
        If lEnd = True Then
            iChange = 1
        Else
            iChange = 0
            If lFirst = False Then
                ' The order of these checks matters because each later match overwrites iChange. A
                ' change in HA (1) outranks HS (2), which outranks GKL (3). Reordering them would
                ' let a lower-level change hide a higher one.
                If dsrs_row("GKL") & "" <> ValGkl Then iChange = 3
                If dsrs_row("HS") & "" <> ValHs Then iChange = 2
                If CStr(dsrs_row("HA")) <> ValHa Then iChange = 1
            End If
        End If
        If lEnd = True Then iChange = 1
        ' iChange selects how many levels to close. 1 writes class, species and category rows, 2
        ' writes class and species rows, and 3 writes only the class row.
        If iChange > 0 Then
            Select Case iChange
                Case 1
                    ' The class row is skipped when its totals equal the species totals, since it
                    ' would only repeat the row below. For example, a category with a single class
                    ' writes just the category row.
                    If ZsSGkl <> ZsSHs Or ZsKGkl <> ZsKHs Then
                        ' Each subtotal row holds its level's labels in A, C or E, the ZsS sum in
                        ' G and the ZsK sum in H. When lDMSZ is set, the ZsM over ZsK ratio goes
                        ' in I, or in J when lProzent is also set.
                        objExcel.Range("A" + Trim(Str(Zeile))).Value = ValHa
                        objExcel.Range("C" + Trim(Str(Zeile))).Value = ValHs
                        objExcel.Range("E" + Trim(Str(Zeile))).Value = ValGkl
                        objExcel.Range("G" + Trim(Str(Zeile))).Value = ZsSGkl
                        objExcel.Range("H" + Trim(Str(Zeile))).Value = ZsKGkl

                        ' Bolding always spans from A to the last column, but the range given to
                        ' WriteStrichOben starts at the level's own label column: E for the class
                        ' row, C for the species row and A for the category row.
                        objExcel.Range("A" + Trim(Str(Zeile)), LetzteSpalte + Trim(Str(Zeile))).Font.Bold = True
                        lBereich = "E" + Trim(Str(Zeile)) + ":" + LetzteSpalte + Trim(Str(Zeile))
                        If lDMSZ = True Then
                            If lProzent = True Then
                                ' A ratio is written only when ZsMGkl is above zero. For example,
                                ' ZsMGkl 30 over ZsKGkl 120 writes 0.25.
                                If ZsMGkl > 0 Then objExcel.Range("J" + Trim(Str(Zeile))).Value = ZsMGkl / ZsKGkl
                            Else
                                If ZsMGkl > 0 Then objExcel.Range("I" + Trim(Str(Zeile))).Value = ZsMGkl / ZsKGkl
                            End If

                        End If
                        WriteStrichOben(lBereich)

                        ' Zeile moves on after each intermediate row, and the increment after the
                        ' Select moves past the last row a case writes.
                        Zeile = Zeile + 1
                    End If
                    ' The species row is skipped in the same way when its totals equal the
                    ' category totals, for example when the category holds only one species.
                    If ZsSHs <> ZsSHa Or ZsKHs <> ZsKHa Then
                        objExcel.Range("A" + Trim(Str(Zeile))).Value = ValHa
                        objExcel.Range("C" + Trim(Str(Zeile))).Value = ValHs
                        objExcel.Range("G" + Trim(Str(Zeile))).Value = ZsSHs
                        objExcel.Range("H" + Trim(Str(Zeile))).Value = ZsKHs

                        objExcel.Range("A" + Trim(Str(Zeile)), LetzteSpalte + Trim(Str(Zeile))).Font.Bold = True
                        lBereich = "C" + Trim(Str(Zeile)) + ":" + LetzteSpalte + Trim(Str(Zeile))
                        If lDMSZ = True Then
                            If lProzent = True Then
                                If ZsMHs > 0 Then objExcel.Range("J" + Trim(Str(Zeile))).Value = ZsMHs / ZsKHs
                            Else
                                If ZsMHs > 0 Then objExcel.Range("I" + Trim(Str(Zeile))).Value = ZsMHs / ZsKHs
                            End If
                        End If
                        WriteStrichOben(lBereich)

                        Zeile = Zeile + 1
                    End If
                    ' The category row is always written in this case, so every HA change and the
                    ' end of the data leave at least one row.
                    objExcel.Range("A" + Trim(Str(Zeile))).Value = ValHa
                    objExcel.Range("G" + Trim(Str(Zeile))).Value = ZsSHa
                    objExcel.Range("H" + Trim(Str(Zeile))).Value = ZsKHa
                    objExcel.Range("A" + Trim(Str(Zeile)), LetzteSpalte + Trim(Str(Zeile))).Font.Bold = True
                    lBereich = "A" + Trim(Str(Zeile)) + ":" + LetzteSpalte + Trim(Str(Zeile))
                    If lDMSZ = True Then
                        If lProzent = True Then
                            If ZsMHa > 0 Then objExcel.Range("J" + Trim(Str(Zeile))).Value = ZsMHa / ZsKHa
                        Else
                            If ZsMHa > 0 And ZsMHa / ZsKHa > 0 Then objExcel.Range("I" + Trim(Str(Zeile))).Value = ZsMHa / ZsKHa
                            If ZsMHa > 0 Then objExcel.Range("I" + Trim(Str(Zeile))).Value = ZsMHa / ZsKHa
                        End If
                    End If
                    WriteStrichOben(lBereich)
                    ' Closing the category ends every nested group, so all nine accumulators
                    ' restart at zero for the next category.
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
                    ' This is the same test as in case 1: a species made of a single class gets no
                    ' separate class row.
                    If ZsSGkl <> ZsSHs Or ZsKGkl <> ZsKHs Then
                        objExcel.Range("A" + Trim(Str(Zeile))).Value = ValHa
                        objExcel.Range("C" + Trim(Str(Zeile))).Value = ValHs
                        objExcel.Range("E" + Trim(Str(Zeile))).Value = ValGkl
                        objExcel.Range("G" + Trim(Str(Zeile))).Value = ZsSGkl
                        objExcel.Range("H" + Trim(Str(Zeile))).Value = ZsKGkl

                        objExcel.Range("A" + Trim(Str(Zeile)), LetzteSpalte + Trim(Str(Zeile))).Font.Bold = True
                        lBereich = "E" + Trim(Str(Zeile)) + ":" + LetzteSpalte + Trim(Str(Zeile))
                        If lDMSZ = True Then
                            If lProzent = True Then
                                If ZsMGkl > 0 Then objExcel.Range("J" + Trim(Str(Zeile))).Value = ZsMGkl / ZsKGkl
                            Else
                                If ZsMGkl > 0 Then objExcel.Range("I" + Trim(Str(Zeile))).Value = ZsMGkl / ZsKGkl
                            End If
                        End If
                        WriteStrichOben(lBereich)

                        Zeile = Zeile + 1
                    End If
                    ' The species row is written without a duplicate test because the category
                    ' stays open and its totals keep growing.
                    objExcel.Range("A" + Trim(Str(Zeile))).Value = ValHa
                    objExcel.Range("C" + Trim(Str(Zeile))).Value = ValHs
                    objExcel.Range("G" + Trim(Str(Zeile))).Value = ZsSHs
                    objExcel.Range("H" + Trim(Str(Zeile))).Value = ZsKHs

                    objExcel.Range("A" + Trim(Str(Zeile)), LetzteSpalte + Trim(Str(Zeile))).Font.Bold = True
                    lBereich = "C" + Trim(Str(Zeile)) + ":" + LetzteSpalte + Trim(Str(Zeile))
                    If lDMSZ = True Then
                        If lProzent = True Then
                            If ZsMHs > 0 Then objExcel.Range("J" + Trim(Str(Zeile))).Value = ZsMHs / ZsKHs
                        Else
                            If ZsMHs > 0 Then objExcel.Range("I" + Trim(Str(Zeile))).Value = ZsMHs / ZsKHs
                        End If
                    End If
                    WriteStrichOben(lBereich)

                    ' The HA accumulators are kept because the category goes on summing across the
                    ' species that follow.
                    ZsKHs = 0
                    ZsKGkl = 0
                    ZsSHs = 0
                    ZsSGkl = 0
                    ZsMHs = 0
                    ZsMGkl = 0
                Case 3
                    ' Only the class changed, so its row is written without a duplicate test, and
                    ' the species and category stay open.
                    objExcel.Range("A" + Trim(Str(Zeile))).Value = ValHa
                    objExcel.Range("C" + Trim(Str(Zeile))).Value = ValHs
                    objExcel.Range("E" + Trim(Str(Zeile))).Value = ValGkl
                    objExcel.Range("G" + Trim(Str(Zeile))).Value = ZsSGkl
                    objExcel.Range("H" + Trim(Str(Zeile))).Value = ZsKGkl

                    objExcel.Range("A" + Trim(Str(Zeile)), LetzteSpalte + Trim(Str(Zeile))).Font.Bold = True
                    lBereich = "E" + Trim(Str(Zeile)) + ":" + LetzteSpalte + Trim(Str(Zeile))
                    If lDMSZ = True Then
                        If lProzent = True Then
                            If ZsMGkl > 0 Then objExcel.Range("J" + Trim(Str(Zeile))).Value = ZsMGkl / ZsKGkl
                        Else
                            If ZsMGkl > 0 Then objExcel.Range("I" + Trim(Str(Zeile))).Value = ZsMGkl / ZsKGkl
                        End If
                    End If
                    WriteStrichOben(lBereich)

                    ' Only the class accumulators restart, and the species and category totals
                    ' keep running.
                    ZsKGkl = 0
                    ZsSGkl = 0
                    ZsMGkl = 0
            End Select
            ' Leaves Zeile on the row after the last subtotal, which is where the next output
            ' goes.
            Zeile = Zeile + 1
        End If

    End Sub

End Class
