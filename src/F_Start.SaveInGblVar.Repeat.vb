' Copies one named setting into the program variable it belongs to, choosing the target by the
' text in Variable and converting Value to suit it. Counts and numbers go through Val, on/off
' flags become True only for the exact text "1", and a few settings keep the raw string. Names of
' data columns are appended as name/caption pairs to the growing FEinzeln array, so the order of
' calls decides their order there. The header-line cases read their text from the wfp ini file,
' while Value supplies only the position. A name that matches no case changes nothing.
Imports HolzlisteNG.Marker.MarkerConstClass
Imports HolzlisteNG.Marker.MarkerConstClass.enErrorDirectories
Imports ClassLibraryGlobalVb
Imports ClassLibraryGlobalVb.StGlobalVar
Imports ClassLibraryGlobalVb.ClsListBoxFelderPositionieren
Imports System.Data.SqlClient
Imports System.Deployment.Application

Partial Public Class F_Start
    Inherits System.Windows.Forms.Form

    '**********************************************************************************************
    '                           Globale Variable in der Tabelle speichern
    '**********************************************************************************************
    Private Sub SaveInGblVar(ByVal Variable As String, ByVal Value As String)

        ' Each label is the upper-cased setting name, so Variable is matched against that form:
        ' "LETZTENTAGE" reaches the first case. With no Case Else, any unmatched name falls
        ' through without effect, including a mixed-case one when comparison is binary.
        Select Case Variable
            Case UCase("LetztenTage")
                ' Val reads the leading number and ignores the rest, so "14" gives 14 and "14
                ' Tage" gives 14. An empty or non-numeric Value gives 0 instead of raising an
                ' error.
                LetztenTage = Val(Value)
            Case UCase("StartZeile")
                StartZeile = Val(Value)
            Case UCase("KopfKopieStart")
                KopfKopieStart = Val(Value)
            Case UCase("KopfKopieEnd")
                KopfKopieEnd = Val(Value)
            Case UCase("SpaltenBreite")
                SpaltenBreite = Val(Value)
            Case UCase("nZoom")
                nZoom = Val(Value)
            Case UCase("lKopfFuss")
                lKopfFuss = Val(Value)
            'Headerkopf
            Case UCase("HK_ListenDatum")
                ' Flags are True only when Value is exactly "1"; "0", "", "True" or " 1" all give
                ' False, so a flag must be written as 1 to be switched on.
                HK_ListenDatum = IIf(Value = "1", True, False)
            Case UCase("HK_DÜDatum")
                HK_DÜDatum = IIf(Value = "1", True, False)
            Case UCase("HK_lFWJ")
                HK_lFWJ = IIf(Value = "1", True, False)
            Case UCase("HK_Bemerkung_intern")
                HK_Bemerkung_intern = IIf(Value = "1", True, False)
            Case UCase("HK_OrgEinheit")
                HK_OrgEinheit = IIf(Value = "1", True, False)
            Case UCase("HK_Waldbesitzer")
                HK_Waldbesitzer = IIf(Value = "1", True, False)
            Case UCase("HK_Bemerkung")
                HK_Bemerkung = IIf(Value = "1", True, False)

            Case UCase("HK_Zugangasart")
                HK_Zugangasart = IIf(Value = "1", True, False)
            Case UCase("HK_LieferartVerkauf")
                HK_LieferartVerkauf = IIf(Value = "1", True, False)
            Case UCase("HK_LieferartEinkauf")
                HK_LieferartEinkauf = IIf(Value = "1", True, False)
            Case UCase("HK_Einschlagsart")
                HK_Einschlagsart = IIf(Value = "1", True, False)
            Case UCase("HK_Rückeart")
                HK_Rückeart = IIf(Value = "1", True, False)
            Case UCase("HK_Abfuhr")
                HK_Abfuhr = IIf(Value = "1", True, False)
            Case UCase("HK_Lagerort")
                HK_Lagerort = IIf(Value = "1", True, False)
            ' The key spelled HK_Porjekt is what sets HK_Projekt, so Variable must carry that
            ' spelling for the project flag to change; the same holds for LK_Porjekt and
            ' LK_Projekt below.
            Case UCase("HK_Porjekt")
                HK_Projekt = IIf(Value = "1", True, False)
            Case UCase("HK_Objekt")
                HK_Objekt = IIf(Value = "1", True, False)

            Case UCase("HK_Reltable1")
                HK_Reltable1 = IIf(Value = "1", True, False)
            Case UCase("HK_Reltable2")
                HK_Reltable2 = IIf(Value = "1", True, False)
            Case UCase("HK_Reltable3")
                HK_Reltable3 = IIf(Value = "1", True, False)
            Case UCase("HK_Reltable4")
                HK_Reltable4 = IIf(Value = "1", True, False)
            Case UCase("HK_Reltable5")
                HK_Reltable5 = IIf(Value = "1", True, False)

            Case UCase("HK_Freidatum1")
                HK_Freidatum1 = IIf(Value = "1", True, False)
            Case UCase("HK_Freidatum2")
                HK_Freidatum2 = IIf(Value = "1", True, False)
            Case UCase("HK_Freidatum3")
                HK_Freidatum3 = IIf(Value = "1", True, False)
            Case UCase("HK_Freidatum4")
                HK_Freidatum4 = IIf(Value = "1", True, False)
            Case UCase("HK_Freidatum5")
                HK_Freidatum5 = IIf(Value = "1", True, False)

            Case UCase("HK_Freitext1")
                HK_Freitext1 = IIf(Value = "1", True, False)
            Case UCase("HK_Freitext2")
                HK_Freitext2 = IIf(Value = "1", True, False)
            Case UCase("HK_Freitext3")
                HK_Freitext3 = IIf(Value = "1", True, False)
            Case UCase("HK_Freitext4")
                HK_Freitext4 = IIf(Value = "1", True, False)
            Case UCase("HK_Freitext5")
                HK_Freitext5 = IIf(Value = "1", True, False)

            Case UCase("HK_Freinum1")
                HK_Freinum1 = IIf(Value = "1", True, False)
            Case UCase("HK_Freinum2")
                HK_Freinum2 = IIf(Value = "1", True, False)
            Case UCase("HK_Freinum3")
                HK_Freinum3 = IIf(Value = "1", True, False)
            Case UCase("HK_Freinum4")
                HK_Freinum4 = IIf(Value = "1", True, False)
            Case UCase("HK_Freinum5")
                HK_Freinum5 = IIf(Value = "1", True, False)

            'Lieferkopf
            Case UCase("LK_LosDatum")
                ' From LK_Zugangasart onward the LK_ flags repeat the HK_ names one for one;
                ' before that only LosDatum and Bemerkung exist here, none of the six other
                ' leading HK_ entries.
                LK_LosDatum = IIf(Value = "1", True, False)
            Case UCase("LK_Bemerkung")
                LK_Bemerkung = IIf(Value = "1", True, False)
            Case UCase("LK_Zugangasart")
                LK_Zugangasart = IIf(Value = "1", True, False)
            Case UCase("LK_LieferartVerkauf")
                LK_LieferartVerkauf = IIf(Value = "1", True, False)
            Case UCase("LK_LieferartEinkauf")
                LK_LieferartEinkauf = IIf(Value = "1", True, False)
            Case UCase("LK_Einschlagsart")
                LK_Einschlagsart = IIf(Value = "1", True, False)
            Case UCase("LK_Rückeart")
                LK_Rückeart = IIf(Value = "1", True, False)
            Case UCase("LK_Abfuhr")
                LK_Abfuhr = IIf(Value = "1", True, False)
            Case UCase("LK_Lagerort")
                LK_Lagerort = IIf(Value = "1", True, False)
            Case UCase("LK_Porjekt")
                LK_Projekt = IIf(Value = "1", True, False)
            Case UCase("LK_Objekt")
                LK_Objekt = IIf(Value = "1", True, False)

            Case UCase("LK_Reltable1")
                LK_Reltable1 = IIf(Value = "1", True, False)
            Case UCase("LK_Reltable2")
                LK_Reltable2 = IIf(Value = "1", True, False)
            Case UCase("LK_Reltable3")
                LK_Reltable3 = IIf(Value = "1", True, False)
            Case UCase("LK_Reltable4")
                LK_Reltable4 = IIf(Value = "1", True, False)
            Case UCase("LK_Reltable5")
                LK_Reltable5 = IIf(Value = "1", True, False)

            Case UCase("LK_Freidatum1")
                LK_Freidatum1 = IIf(Value = "1", True, False)
            Case UCase("LK_Freidatum2")
                LK_Freidatum2 = IIf(Value = "1", True, False)
            Case UCase("LK_Freidatum3")
                LK_Freidatum3 = IIf(Value = "1", True, False)
            Case UCase("LK_Freidatum4")
                LK_Freidatum4 = IIf(Value = "1", True, False)
            Case UCase("LK_Freidatum5")
                LK_Freidatum5 = IIf(Value = "1", True, False)

            Case UCase("LK_Freitext1")
                LK_Freitext1 = IIf(Value = "1", True, False)
            Case UCase("LK_Freitext2")
                LK_Freitext2 = IIf(Value = "1", True, False)
            Case UCase("LK_Freitext3")
                LK_Freitext3 = IIf(Value = "1", True, False)
            Case UCase("LK_Freitext4")
                LK_Freitext4 = IIf(Value = "1", True, False)
            Case UCase("LK_Freitext5")
                LK_Freitext5 = IIf(Value = "1", True, False)

            Case UCase("LK_Freinum1")
                LK_Freinum1 = IIf(Value = "1", True, False)
            Case UCase("LK_Freinum2")
                LK_Freinum2 = IIf(Value = "1", True, False)
            Case UCase("LK_Freinum3")
                LK_Freinum3 = IIf(Value = "1", True, False)
            Case UCase("LK_Freinum4")
                LK_Freinum4 = IIf(Value = "1", True, False)
            Case UCase("LK_Freinum5")
                LK_Freinum5 = IIf(Value = "1", True, False)

            ' The PK_ flags use the same exact "1" test, so any other text, such as "2", leaves
            ' them False.
            Case UCase("PK_Lagerplatz")
                PK_Lagerplatz = IIf(Value = "1", True, False)
            Case UCase("PK_Abfuhrstatus")
                PK_Abfuhrstatus = IIf(Value = "1", True, False)
            Case UCase("PK_Wegezustand")
                PK_Wegezustand = IIf(Value = "1", True, False)
            Case UCase("PK_Holzschutz")
                PK_Holzschutz = IIf(Value = "1", True, False)
            Case UCase("PK_PID")
                PK_PID = IIf(Value = "1", True, False)
            Case UCase("PK_Bemerkung")
                PK_Bemerkung = IIf(Value = "1", True, False)

            'weitere spezifische Werten
            Case UCase("lZusKopf")
                ' The flags from here down to lStammbemerkungNichtDrucken follow the same rule, so
                ' a value such as "yes" switches them off rather than on.
                lZusKopf = IIf(Value = "1", True, False)
            Case UCase("lZInfo")
                lZInfo = IIf(Value = "1", True, False)
            Case UCase("lWagNrStammbemerkung")
                lWagNrStammbemerkung = IIf(Value = "1", True, False)
            Case UCase("lStatistik")
                lStatistik = IIf(Value = "1", True, False)
            Case UCase("lGesamt")
                lGesamt = IIf(Value = "1", True, False)
            Case UCase("lProzent")
                lProzent = IIf(Value = "1", True, False)
            Case UCase("lKubGesamt")
                lKubGesamt = IIf(Value = "1", True, False)
            Case UCase("lDMSZ")
                lDMSZ = IIf(Value = "1", True, False)
            Case UCase("lWaldortLang")
                lWaldortLang = IIf(Value = "1", True, False)
            Case UCase("lHöhen")
                lHöhen = IIf(Value = "1", True, False)

            Case UCase("lLeereKopfzeilen")
                lLeereKopfzeilen = IIf(Value = "1", True, False)
            Case UCase("lPolterKoordinaten")
                lPolterKoordinaten = IIf(Value = "1", True, False)
            Case UCase("lPolterKoordinatenNeueZeile")
                lPolterKoordinatenNeueZeile = IIf(Value = "1", True, False)
            Case UCase("lHolzsorteLangBeiVerdichtung")
                lHolzsorteLangBeiVerdichtung = IIf(Value = "1", True, False)
            Case UCase("lHolzArtLangBeiVerdichtung")
                lHolzArtLangBeiVerdichtung = IIf(Value = "1", True, False)
            Case UCase("l_WO_KURZ_nicht_drucken")
                l_WO_KURZ_nicht_drucken = IIf(Value = "1", True, False)
            Case UCase("l_WO_LANG_nicht_drucken")
                l_WO_LANG_nicht_drucken = IIf(Value = "1", True, False)
            Case UCase("lStammbemerkungNichtDrucken")
                lStammbemerkungNichtDrucken = IIf(Value = "1", True, False)


            ' Array flags are keyed by the literal text with the index in parentheses, for example
            ' "LRELTABLE(3)". Only indexes 1 to 10 have a case, so lReltable must allow index 10,
            ' and element 0 is never set here.
            Case UCase("lReltable(1)")
                lReltable(1) = IIf(Value = "1", True, False)
            Case UCase("lReltable(2)")
                lReltable(2) = IIf(Value = "1", True, False)
            Case UCase("lReltable(3)")
                lReltable(3) = IIf(Value = "1", True, False)
            Case UCase("lReltable(4)")
                lReltable(4) = IIf(Value = "1", True, False)
            Case UCase("lReltable(5)")
                lReltable(5) = IIf(Value = "1", True, False)
            Case UCase("lReltable(6)")
                lReltable(6) = IIf(Value = "1", True, False)
            Case UCase("lReltable(7)")
                lReltable(7) = IIf(Value = "1", True, False)
            Case UCase("lReltable(8)")
                lReltable(8) = IIf(Value = "1", True, False)
            Case UCase("lReltable(9)")
                lReltable(9) = IIf(Value = "1", True, False)
            Case UCase("lReltable(10)")
                lReltable(10) = IIf(Value = "1", True, False)

            ' Address entries 1 to 20 are numeric and go through Val, so "3" stores 3 and ""
            ' stores 0. lAdresse must allow index 20, and "lAdresse(0)" or "lAdresse(21)" falls
            ' through unmatched.
            Case UCase("lAdresse(1)")
                lAdresse(1) = Val(Value)
            Case UCase("lAdresse(2)")
                lAdresse(2) = Val(Value)
            Case UCase("lAdresse(3)")
                lAdresse(3) = Val(Value)
            Case UCase("lAdresse(4)")
                lAdresse(4) = Val(Value)
            Case UCase("lAdresse(5)")
                lAdresse(5) = Val(Value)
            Case UCase("lAdresse(6)")
                lAdresse(6) = Val(Value)
            Case UCase("lAdresse(7)")
                lAdresse(7) = Val(Value)
            Case UCase("lAdresse(8)")
                lAdresse(8) = Val(Value)
            Case UCase("lAdresse(9)")
                lAdresse(9) = Val(Value)
            Case UCase("lAdresse(10)")
                lAdresse(10) = Val(Value)
            Case UCase("lAdresse(11)")
                lAdresse(11) = Val(Value)
            Case UCase("lAdresse(12)")
                lAdresse(12) = Val(Value)
            Case UCase("lAdresse(13)")
                lAdresse(13) = Val(Value)
            Case UCase("lAdresse(14)")
                lAdresse(14) = Val(Value)
            Case UCase("lAdresse(15)")
                lAdresse(15) = Val(Value)
            Case UCase("lAdresse(16)")
                lAdresse(16) = Val(Value)
            Case UCase("lAdresse(17)")
                lAdresse(17) = Val(Value)
            Case UCase("lAdresse(18)")
                lAdresse(18) = Val(Value)
            Case UCase("lAdresse(19)")
                lAdresse(19) = Val(Value)
            Case UCase("lAdresse(20)")
                lAdresse(20) = Val(Value)

            Case UCase("lVerkaufsart")
                lVerkaufsart = IIf(Value = "1", True, False)
            Case UCase("EinzSort")
                EinzSort = Val(Value)
            ' Unlike the flags above, these go through Val, so a Value of "2" stores 2 rather than
            ' False; how it is used later depends on each target's declared type.
            Case UCase("lEinzeln")
                lEinzeln = Val(Value)
            Case UCase("lVerdichtet")
                lVerdichtet = Val(Value)
            Case UCase("lLosweise")
                lLosweise = Val(Value)
            Case UCase("lSofortDruck")
                lSofortDruck = Val(Value)
            Case UCase("lZuerstVerdichtet")
                lZuerstVerdichtet = Val(Value)
            Case UCase("lAdressformat")
                ' The address format is kept as the raw text of Value, with no trimming or
                ' conversion.
                lAdressformat = Value
            Case UCase("lMailSenden")
                ' CInt, unlike Val, raises an InvalidCastException when Value is empty or not
                ' numeric, so a bad entry here stops the method. Numeric text is rounded, so "1.6"
                ' gives 2.
                lMailSenden = CInt(Value)

            ' These labels are already upper case, so UCase leaves them unchanged; the subject and
            ' body text are stored exactly as given.
            Case UCase("MAILBETREFF")
                MailBetreff = Value
            Case UCase("MAILTEXT")
                MailText = Value

            Case UCase("lErzeugeExcelSofort")
                ' This and the next setting take Value as a string; any conversion to another type
                ' happens on assignment and depends on how the targets are declared.
                lErzeugeExcelSofort = Value

            Case UCase("lSpeicherePDFInDatenbank")
                lSpeicherePDFInDatenbank = Value

            ' Column names arrive as table.column text and are compared directly, without UCase,
            ' so only the upper-case spelling listed here matches. Every one of them lands in the
            ' same append step.
            Case "T_NA.KURZ",
             "T_NA.LANG",
             "T_KALAMITAET.KURZ",
             "T_KALAMITAET.LANG",
             "T_RINDENKENNZ.KURZ",
             "T_RINDENKENNZ.LANG",
             "HAB.RINDE_WERT",
             "HAB.RINDE_PROZENT",
             "T_WALDORT.WO_KURZ",
             "T_RELTABLE1.KURZ",
             "T_RELTABLE1.LANG",
             "T_RELTABLE2.KURZ",
             "T_RELTABLE2.LANG",
             "T_RELTABLE3.KURZ",
             "T_RELTABLE3.LANG",
             "T_RELTABLE4.KURZ",
             "T_RELTABLE4.LANG",
             "T_RELTABLE5.KURZ",
             "T_RELTABLE5.LANG",
             "HAB_ZUSATZ.FREIDATUM1",
             "HAB_ZUSATZ.FREIDATUM2",
             "HAB_ZUSATZ.FREIDATUM3",
             "HAB_ZUSATZ.FREIDATUM4",
             "HAB_ZUSATZ.FREIDATUM5",
             "HAB_ZUSATZ.FREITEXT1",
             "HAB_ZUSATZ.FREITEXT2",
             "HAB_ZUSATZ.FREITEXT3",
             "HAB_ZUSATZ.FREITEXT4",
             "HAB_ZUSATZ.FREITEXT5",
             "HAB_ZUSATZ.FREINUM1",
             "HAB_ZUSATZ.FREINUM2",
             "HAB_ZUSATZ.FREINUM3",
             "HAB_ZUSATZ.FREINUM4",
             "HAB_ZUSATZ.FREINUM5",
             "HAB_ZUSATZ.FREIBIT1",
             "HAB_ZUSATZ.FREIBIT2",
             "HAB_ZUSATZ.FREIBIT3",
             "HAB_ZUSATZ.FREIBIT4",
             "HAB_ZUSATZ.FREIBIT5"

                ' The last slot of FEinzeln is always the free one: its field name and caption are
                ' filled, then the array grows by one to open the next free slot. Example: with
                ' UBound 0 the first column fills element 0 and the array becomes 0 to 1; the
                ' second fills element 1 and it becomes 0 to 2. FEinzeln must be dimensioned
                ' before the first call, since UBound fails on an array that is Nothing.
                FEinzeln(UBound(FEinzeln)).Feldname = Variable
                FEinzeln(UBound(FEinzeln)).Ueber = Value
                ' ReDim Preserve copies the whole array on each call. A name sent twice is stored
                ' twice, since nothing checks for an existing entry.
                ReDim Preserve FEinzeln(UBound(FEinzeln) + 1)

            ' Header line text is read from the ini file under the matching key each time this
            ' case runs, while Value from the caller only gives the line's position, so text and
            ' position come from two different sources.
            Case UCase("ini.headerline1")
                strHeaderLine1 = LoadWfpIni("Headerline1", wfpIniPath)
                strHeaderLine1Pos = Value

            Case UCase("ini.headerline2")
                strHeaderLine2 = LoadWfpIni("Headerline2", wfpIniPath)
                strHeaderLine2Pos = Value

            Case UCase("ini.headerline3")
                strHeaderLine3 = LoadWfpIni("Headerline3", wfpIniPath)
                strHeaderLine3Pos = Value

            Case UCase("ini.headerline4")
                strHeaderLine4 = LoadWfpIni("Headerline4", wfpIniPath)
                strHeaderLine4Pos = Value

            Case UCase("ini.headerline5")
                strHeaderLine5 = LoadWfpIni("Headerline5", wfpIniPath)
                strHeaderLine5Pos = Value

            Case UCase("ini.headerline6")
                strHeaderLine6 = LoadWfpIni("Headerline6", wfpIniPath)
                strHeaderLine6Pos = Value

            Case UCase("ini.headerline7")
                strHeaderLine7 = LoadWfpIni("Headerline7", wfpIniPath)
                strHeaderLine7Pos = Value

            Case UCase("ini.headerline8")
                strHeaderLine8 = LoadWfpIni("Headerline8", wfpIniPath)
                strHeaderLine8Pos = Value

            ' The header picture follows the same pattern: its entry is read from the ini file
            ' under Headerpicture1, and Value becomes its position.
            Case UCase("ini.headerpicture1")
                strHeaderPicture1 = LoadWfpIni("Headerpicture1", wfpIniPath)
                strHeaderPicture1Pos = Value

        End Select

    End Sub

End Class
