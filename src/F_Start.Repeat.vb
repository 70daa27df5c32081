Imports System.Drawing.Image
Imports System.Data.OleDb
Imports System.IO
Imports Microsoft.Office.Interop

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class F_Start
    Inherits System.Windows.Forms.Form

    '############################################################################################################################
    '#   Zugriff auf die Datenbank WinforstPro
    '############################################################################################################################
    '---- Objekt auf SQL-Server

    '############################################################################################################################
    '#   Parameter einlesen und prüfen
    '############################################################################################################################

    '---- Vars: Datenbank

    '############################################################################################################################
    '#   Excel-Objekt ((Adress-)Etiketten ausdrucken)
    '############################################################################################################################
    Private objExcel As New Excel.Application

    '################################################## Register ################################################################
    '---- Var: der Pfad der winforst.ini
    '---- Access-Level

    '----- IsStarting / IsShowing (Wird in Form_Load() & Form_Activate auf true gesetzt) verhindern, daß die Events die in der Historie liegen

    '################################################## Globale Variablen #######################################################
    '----- Format der Zusatztexte in den Indizes

    '----- Ausgabedatum

    '----- Setting: Startzeile, Kopf-/Fusszeilen

    '----- Setting: Felder/Reltab im Kopf/Link drucken
    '

    '---- Vars: Parameter

    '---- Vars: Zusatzkopfinfos

    '---- Vars Headerbild

    '----- Vars: Entscheidung Listenausgabe

    '----- Var: Details Reltab im Kopf Drucken
    '----- Wird in Reihenfolge 1-5 der Funktion Records um 1 erhöht
    Public lReltable() As Boolean = New Boolean(10) {}
    ''' <summary>
    ''' New Short(20) gives 21 entries, indices 0 to 20.
    ''' </summary>
    Public lAdresse() As Short = New Short(20) {}

    ' Enthält die Parameter der F_Start
    '----- Var: Einzelsortierung  (WoEing, WoLosStm, WaldortPoserNR, EingSchlag, SortimentWaldort, StammnummerWaldort,LosStammnummerWaldort(ohne Eing))

    '############################################################################################################################
    '#   Eigenes Datentyp zum Ausdruck des Holzlisten-Kopfes und der Bereitstellungsmeldung (ListeKopf.vb, Listenkopfuebertragen())
    '############################################################################################################################

    '----- Email Daten

    '############################################################################################################################
    '#   Vars in F_Start
    '############################################################################################################################
    '----- Constanten: Sortierung der Listview
    Public Const SortWoEing As Integer = 1
    Public Const SortWoListeLosStm As Integer = 2
    Public Const SortListeLosWaldort As Integer = 3
    Public Const SortEing As Integer = 4
    Public Const SortSortiment As Integer = 5
    Public Const SortStammNummer As Integer = 6
    Public Const SortLosPolterStammnummer As Integer = 7
    ''' <summary>
    ''' These values are the ones stored in EinzSort. A new sort order needs a matching case and
    ''' radio button in InitFormFields.
    ''' </summary>
    Public Const SortPolterLosStammnummer As Integer = 8

    '----- Strings: SQL-Anfrage

    '----- Vars: Zeilensetzung bei Listenausgabe

    '----- Vars: Für Summenzeilen

    '----- Vars: allgemein, Excel-Ausgabe

    '############################################################################################################################
    '#   Form F_Start (und Drucken (A4_P, A4_L, Etik)
    '############################################################################################################################
    '---- Var: Ausgewählte Listenart

    '---- Var: Die Firma

    '############################################################################
    'INITIALISIERUNG der Form und Variablen
    '############################################################################

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Startup order: check parameters, connect, load settings, fill the form, load language
    ''' strings and the list view, then optionally print at once. bIsStarting stays True until the
    ''' strings are loaded, so events raised while the form is set up can tell that it is still
    ''' starting.
    ''' </summary>
    Private Sub F_Start_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim path As String = ""
        Dim ds As New DataSet
        '---- Start in True setzen
        bIsStarting = True

        '---- Testen ob Parameter vorhanden sind / richtin sind
        Dim iVal As Integer = param.CheckParameter()
        ' CheckParameter returns 0 only when all start parameters are valid. Connecting, loading
        ' settings and filling the form happen only in this branch.
        If iVal = 0 Then
            '--- Cursor auf Wartesymbol stellen
            Cursor.Current = Cursors.WaitCursor

            ' Verbindung mit der Datenbank aufbauen 
            sql.Instance()

            '--- Laden der benötigten Environment-Strings aus der Datei winforst.ini
            InitGlobalVariables()

            '--- Initialisierung der Vars
            strFormat = "0.000"
            ' Keep this in step with strFormat. "0.000" has three decimal places, so AnzNachk is
            ' 3.
            AnzNachk = 3
            ' Fills the controls from the settings fields, so it runs after InitGlobalVariables.
            InitFormFields()

            '--- Cursor auf default zurückstellen.
            Cursor.Current = Cursors.Default

        Else
            ' Codes 1 to 5 name a specific parameter. Any other non-zero value is reported as
            ' ID_BELEG_KOPF.
            Dim iComment As String
            Select Case iVal
                Case 1
                    iComment = "Verbindung"
                Case 2
                    iComment = "WFP ini-Pfad"
                Case 3
                    iComment = "Access Level"
                Case 4
                    iComment = "ID_USER"
                Case 5
                    iComment = "BELEGART"
                Case Else
                    iComment = "ID_BELEG_KOPF"
            End Select

            MessageBox.Show("Fehler: Parameter " + iComment + " ist falsch. Bitte kontrollieren und ggf. korrigieren.", "WinforstPro NG", MessageBoxButtons.OK, MessageBoxIcon.Error)

            Me.Close()
            Exit Sub
        End If

        Dim belegart As String
        belegart = param.BELEGART()
        ' For these document types, the date range and the email option do not apply. The email
        ' box is unchecked as well as hidden, so an email setting loaded earlier cannot take
        ' effect.
        If belegart = "RECHNUNG" OrElse belegart = "ANGEBOT" OrElse belegart = "BEREITSTELLUNG" OrElse belegart = "BEREITSTELLUNG_HINTERGRUND" OrElse belegart = "POLTER" Then

            gpDatum.Visible = False
            cbEmail.Checked = False
            cbEmail.Visible = False

        End If

        ' 20070910 - für die Umschaltung der Sprache
        strLANGUAGE = GetLanguageUsers(param.ID_USER)


        ' Both string loads run after strLANGUAGE has been read for the current user.
        ReinstallStrings()
        LoadFormStrings()

        Me.Text = LoadString(1436) & String.Format(" Version {0}.{1}.{2}.{3}", My.Application.Info.Version.Major.ToString, My.Application.Info.Version.Minor, My.Application.Info.Version.Build, My.Application.Info.Version.Revision)

        '---- Start in False setzen
        bIsStarting = False

        '--- Listviewheader etc. verändern
        LoadListview1()

        ' Set after the list view is loaded. From here on the form stays above other windows,
        ' including during the automatic print.
        TopMost = True

        '--- form ganz am Schluss oeffnen
        If lErzeugeExcelSofort = 1 Or param.BELEGART = "BEREITSTELLUNG_HINTERGRUND" Or param.BELEGART = "POLTER" Then
            ' A non-empty BELEGART is still required. With lErzeugeExcelSofort set to "1" but no
            ' document type, the form opens normally and nothing is printed.
            If Len(param.BELEGART) > 0 Then
                ' Runs the print button's handler as if it had been clicked, inside Load and
                ' before the form is first shown.
                Me.btnAusdruck.PerformClick()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Moves the loaded settings into the controls: sort order, output checkboxes, the date range,
    ''' then the list type and lot lists.
    ''' </summary>
    Private Sub InitFormFields()
        '---- Sortierung festlegen
        Select Case EinzSort
            Case 1
                RadWoEing.Checked = True
            Case 2
                RadWoListeLosStm.Checked = True
            Case 3
                RadListeLosWaldort.Checked = True
            Case 4
                RadEing.Checked = True
            Case 5
                RadSortiment.Checked = True
            Case 6
                RadStammNummer.Checked = True
            Case 7
                RadLosPolterStammnummer.Checked = True
            Case 8
                RadPolterLosStammnummer.Checked = True
            Case Else
                RadWoEing.Checked = True
        End Select

        '--- checkboxen init
        cbEinzeln.Checked = lEinzeln 'Not 0
        cbVerdichtet.Checked = lVerdichtet 'Not 0
        cbLosweise.Checked = lLosweise 'Not 0
        cbEmail.Checked = lMailSenden

        '---- Werte in Textfelder übertragen 
        Dim days As Integer
        If Trim(CStr(LetztenTage)) <> "" Then
            days = Val(Trim(CStr(LetztenTage)))
        Else
            days = 0
        End If
        ' Sets the range from LetztenTage days back up to today. For example, 30 gives a range
        ' from 30 days ago to today, and 0 makes Von and Bis both today. A negative value would
        ' put Von after Bis. Both dates use the short date format of the current culture.
        dtVon.Text = DateAdd("d", days * (-1), System.DateTime.Now).ToString("d")
        dtBis.Text = DateTime.Now.ToString("d")

        '--- load form elements
        ' 18.08.2006 - Lade neue Listenabdruckstyp-PulldownListe 
        LoadCbListenart()
        ' Fills the lot list after the list type combo has been loaded.
        LoadLos()

    End Sub

End Class
