' Sets up the report start form and prefills its choices from stored settings. On load it
' validates the externally supplied parameters and stops with an error message if they fail.
' Otherwise it connects, reads the user's language and the global settings into the public fields,
' then copies those fields into the form's controls. For some document types it hides the date
' group and the mail option. For some types, or when the immediate-export setting is 1, it presses
' the print button itself. InitGlobalVariables must run before InitFormFields, which reads
' EinzSort, lEinzeln, lVerdichtet, lLosweise, lMailSenden and LetztenTage.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class F_Start
	Inherits System.Windows.Forms.Form

	Dim sql As New SQL
	''' <summary>
	''' Supplies the parameter check in Load and the BELEGART, user ID and ini path values read
	''' there.
	''' </summary>
	Dim param As New Parameter
	Public cDbName As String

	''' <summary>
	''' Field initializers run when the form is constructed, so this Excel application object is
	''' created before Load runs.
	''' </summary>
	Dim objExcel As New Microsoft.Office.Interop.Excel.Application

	Dim Workbook As Microsoft.Office.Interop.Excel.Workbook

	Public wfpIniPath As String
	Public wfpAccessLevel As String
	Public strAccessLevel As String
	''' <summary>
	''' True from the start of Load until the strings and title are set, and cleared just before
	''' LoadListview1 runs.
	''' </summary>
	Public bIsStarting As Boolean
	Public iZUSTEXT1 As Integer
	Public iZUSTEXT2 As Integer
	Public iZUSTEXT3 As Integer
	Public iZUSTEXT4 As Integer
	Public iZUSTEXT5 As Integer

	Public iCOORDINATE1 As Integer
	Public iCOORDINATE2 As Integer

	Public iZUSATZTEXT As Integer

	Public LetztenTage As Long
	Public StartZeile As Long
	Public KopfKopieStart As Long
	Public KopfKopieEnd As Long
	Public SpaltenBreite As Long
	Public nZoom As Integer
	Public lKopfFuss As Integer

	Public HK_ListenDatum As Boolean
	Public HK_DÜDatum As Boolean
	Public HK_lFWJ As Boolean
	Public HK_Bemerkung_intern As Boolean
	Public HK_OrgEinheit As Boolean
	Public HK_Waldbesitzer As Boolean
	Public HK_Bemerkung As Boolean
	Public HK_Zugangasart As Boolean
	Public HK_LieferartVerkauf As Boolean
	Public HK_LieferartEinkauf As Boolean
	Public HK_Einschlagsart As Boolean
	Public HK_Rückeart As Boolean
	Public HK_Abfuhr As Boolean
	Public HK_Lagerort As Boolean
	Public HK_Projekt As Boolean
	Public HK_Objekt As Boolean
	Public HK_AbfuhrOrtName As Boolean
	Public HK_Reltable1 As Boolean
	Public HK_Reltable2 As Boolean
	Public HK_Reltable3 As Boolean
	Public HK_Reltable4 As Boolean
	Public HK_Reltable5 As Boolean
	Public HK_Freidatum1 As Boolean
	Public HK_Freidatum2 As Boolean
	Public HK_Freidatum3 As Boolean
	Public HK_Freidatum4 As Boolean
	Public HK_Freidatum5 As Boolean
	Public HK_Freitext1 As Boolean
	Public HK_Freitext2 As Boolean
	Public HK_Freitext3 As Boolean
	Public HK_Freitext4 As Boolean
	Public HK_Freitext5 As Boolean
	Public HK_Freinum1 As Boolean
	Public HK_Freinum2 As Boolean
	Public HK_Freinum3 As Boolean
	Public HK_Freinum4 As Boolean
	Public HK_Freinum5 As Boolean

	Public LK_LosDatum As Boolean
	Public LK_Bemerkung As Boolean
	Public LK_Zugangasart As Boolean
	Public LK_LieferartVerkauf As Boolean
	Public LK_LieferartEinkauf As Boolean
	Public LK_Einschlagsart As Boolean
	Public LK_Rückeart As Boolean
	Public LK_Abfuhr As Boolean
	Public LK_Lagerort As Boolean
	Public LK_Projekt As Boolean
	Public LK_Objekt As Boolean
	Public LK_AbfuhrOrtName As Boolean
	Public LK_Reltable1 As Boolean
	Public LK_Reltable2 As Boolean
	Public LK_Reltable3 As Boolean
	Public LK_Reltable4 As Boolean
	Public LK_Reltable5 As Boolean
	Public LK_Freidatum1 As Boolean
	Public LK_Freidatum2 As Boolean
	Public LK_Freidatum3 As Boolean
	Public LK_Freidatum4 As Boolean
	Public LK_Freidatum5 As Boolean
	Public LK_Freitext1 As Boolean
	Public LK_Freitext2 As Boolean
	Public LK_Freitext3 As Boolean
	Public LK_Freitext4 As Boolean
	Public LK_Freitext5 As Boolean
	Public LK_Freinum1 As Boolean
	Public LK_Freinum2 As Boolean
	Public LK_Freinum3 As Boolean
	Public LK_Freinum4 As Boolean
	Public LK_Freinum5 As Boolean

	Public PK_Lagerplatz As Boolean
	Public PK_Abfuhrstatus As Boolean
	Public PK_Wegezustand As Boolean
	Public PK_Holzschutz As Boolean
	Public PK_PID As Boolean
	Public PK_Bemerkung As Boolean

	Public lZusKopf As Boolean
	Public lZInfo As Boolean
	Public lWagNrStammbemerkung As Boolean
	Public lStatistik As Boolean
	Public lGesamt As Boolean
	Public lProzent As Boolean
	Public lKubGesamt As Boolean
	Public lDMSZ As Boolean
	Public lWaldortLang As Boolean
	Public lHöhen As Boolean
	Public lLeereKopfzeilen As Boolean
	Public lPolterKoordinaten As Boolean
	Public lPolterKoordinatenNeueZeile As Boolean
	Public lHolzsorteLangBeiVerdichtung As Boolean
	''' <summary>
	''' The only flag here initialised to True; every other Boolean field starts False.
	''' </summary>
	Public lHolzArtLangBeiVerdichtung As Boolean = True

	Public lStammbemerkungNichtDrucken As Boolean
	Public l_WO_KURZ_nicht_drucken As Boolean
	Public l_WO_LANG_nicht_drucken As Boolean

	Public FWJReltable As String

	Public strParamListe As String
	Public strParamListenart As String
	Public strParamBereitstellungsmeldung As String
	Public strParamSpeicherpfad As String


	Public strHeaderLine1 As String
	Public strHeaderLine2 As String
	Public strHeaderLine3 As String
	Public strHeaderLine4 As String
	Public strHeaderLine5 As String
	Public strHeaderLine6 As String
	Public strHeaderLine7 As String
	Public strHeaderLine8 As String

	Public strHeaderLine1Pos As String
	Public strHeaderLine2Pos As String
	Public strHeaderLine3Pos As String
	Public strHeaderLine4Pos As String
	Public strHeaderLine5Pos As String
	Public strHeaderLine6Pos As String
	Public strHeaderLine7Pos As String
	Public strHeaderLine8Pos As String

	Public strHeaderPicture1 As String
	Public strHeaderPicture1Pos As String

	Public strVorlage As String

	''' <summary>
	''' VB gives the upper bound, so lReltable holds 11 elements (0 to 10) and lAdresse holds 21 (0
	''' to 20).
	''' </summary>
	Public lReltable(10) As Boolean
	Public lAdresse(20) As Short
	Public lVerkaufsart As Boolean

	Public EinzSort As Integer
	Public lEinzeln As Integer
	Public lVerdichtet As Integer
	Public lLosweise As Integer
	Public lSofortDruck As Integer
	Public lZuerstVerdichtet As Integer
	Public lAdressformat As String

	''' <summary>
	''' Held as text but passed through CDbl in Load, so it must contain a numeric string; "1"
	''' starts the print automatically.
	''' </summary>
	Public lErzeugeExcelSofort As String

	Public lSpeicherePDFInDatenbank As String

	Public FEinzeln() As TypeEinzeln

	Public lMailSenden As Integer
	Public MailBetreff As String
	Public MailText As String

	''' <summary>
	''' Sort modes 1 to 8 as read from EinzSort; InitFormFields checks the matching radio button,
	''' and any other value falls back to SortWoEing.
	''' </summary>
	Public Const SortWoEing = 1
	Public Const SortWoListeLosStm = 2
	Public Const SortListeLosWaldort = 3
	Public Const SortEing = 4
	Public Const SortSortiment = 5
	Public Const SortStammNummer = 6
	Public Const SortLosPolterStammnummer = 7
	Public Const SortPolterLosStammnummer = 8

	Public strID_HAB_KOPF As String
	Public strListe As String
	Public LosStr As String
	Public PolterStr As String
	Public AnzLose As Integer
	Public strWhere As String
	Public strJoin As String
	Public aLose() As String
	Public Zeile As Long
	Public ZeileStartTab As Integer
	Public ZsKHa As Double
	Public ZsKHs As Double
	Public ZsKGkl As Double
	Public ZsMHa As Double
	Public ZsMHs As Double
	Public ZsMGkl As Double
	Public ZsSHa As Double
	Public ZsSHs As Double
	Public ZsSGkl As Double
	Public ZsRHa As Double
	Public ZsRHs As Double
	Public GesDsartStk As Integer
	Public GesDsartKub As Double
	Public GesDsartRm As Double
	Public GesDsartAtro As Double
	Public GesDsartMsz As Double
	Public ValHa As String
	Public ValHs As String
	Public ValGkl As String
	Public strFormat As String
	Public AnzNachk As Integer

	Public strFirma As String

	Public bStartupClick As Boolean

	Public strLANGUAGE As String

	Private components As System.ComponentModel.IContainer

	Public Sub New()
		InitializeComponent()
	End Sub

	Private Sub F_Start_Load(sender As Object, e As EventArgs) Handles MyBase.Load
		bIsStarting = True
		Dim strFehler As String
		' A result of 0 means every parameter passed; codes 1 to 5 name the failing parameter, and
		' any other value is reported as ID_BELEG_KOPF.
		Dim iCheck As Integer = param.CheckParameter()
		If iCheck = 0 Then
			Cursor.Current = Cursors.WaitCursor
			' These steps stay in this order because InitFormFields, further down, reads the
			' fields that InitGlobalVariables fills.
			sql.Instance()
			wfpIniPath = param.ini_Path()
			strLANGUAGE = GetLanguageUsers(param.ID_USER())
			InitGlobalVariables()
			' Three decimals in the format match AnzNachk = 3, so a value of 1.5 is shown as
			' 1.500.
			strFormat = "0.000"
			AnzNachk = 3
			InitFormFields()
			Cursor.Current = Cursors.Default
		Else
			Select Case iCheck
				Case 1
					strFehler = "Verbindung"
				Case 2
					strFehler = "WFP ini-Pfad"
				Case 3
					strFehler = "Access Level"
				Case 4
					strFehler = "ID_USER"
				Case 5
					strFehler = "BELEGART"
				Case Else
					strFehler = "ID_BELEG_KOPF"
			End Select
			MessageBox.Show("Fehler: Parameter " & strFehler & " ist falsch. Bitte kontrollieren und ggf. korrigieren.", "WinforstPro NG", MessageBoxButtons.OK, MessageBoxIcon.Error)
			Close()
			' Close() does not leave this handler, so Load ends here after a failed parameter
			' check.
			Exit Sub
		End If
		' InitFormFields has already set cbEmail from lMailSenden, so it is unchecked here as well
		' as hidden; otherwise a stored mail setting would stay active on a control the user
		' cannot see.
		Select Case param.BELEGART()
			Case "RECHNUNG", "ANGEBOT", "BEREITSTELLUNG", "BEREITSTELLUNG_HINTERGRUND", "POLTER"
				gpDatum.Visible = False
				cbEmail.Checked = False
				cbEmail.Visible = False
		End Select
		ReinstallStrings()
		LoadFormStrings()
		' The title is string 1436 followed by all four parts of the assembly version, joined with
		' dots.
		Me.Text = LoadString(1436) & String.Format(" Version {0}.{1}.{2}.{3}", My.Application.Info.Version.Major, My.Application.Info.Version.Minor, My.Application.Info.Version.Build, My.Application.Info.Version.Revision)
		' Cleared before LoadListview1, so the list is filled after the start phase has ended.
		bIsStarting = False
		LoadListview1()
		TopMost = True
		' VB's Or does not short-circuit, so CDbl(lErzeugeExcelSofort) is evaluated even when
		' BELEGART already matches. The trailing AndAlso stops auto-printing when BELEGART is
		' empty, even if lErzeugeExcelSofort is "1".
		If (CDbl(lErzeugeExcelSofort) = 1 Or param.BELEGART() = "BEREITSTELLUNG_HINTERGRUND" Or param.BELEGART() = "POLTER") AndAlso Len(param.BELEGART()) > 0 Then
			' PerformClick runs the print button's Click handler right away, still inside Load,
			' after the list has been loaded.
			btnAusdruck.PerformClick()
		End If
	End Sub

	''' <summary>
	''' Copies the settings loaded by InitGlobalVariables into the controls, then fills the list
	''' type box and the lots.
	''' </summary>
	Private Sub InitFormFields()
		Select Case EinzSort
			Case SortWoEing
				RadWoEing.Checked = True
			Case SortWoListeLosStm
				RadWoListeLosStm.Checked = True
			Case SortListeLosWaldort
				RadListeLosWaldort.Checked = True
			Case SortEing
				RadEing.Checked = True
			Case SortSortiment
				RadSortiment.Checked = True
			Case SortStammNummer
				RadStammNummer.Checked = True
			Case SortLosPolterStammnummer
				RadLosPolterStammnummer.Checked = True
			Case SortPolterLosStammnummer
				RadPolterLosStammnummer.Checked = True
			Case Else
				RadWoEing.Checked = True
		End Select
		' CBool turns any nonzero setting into checked and 0 into unchecked.
		cbEinzeln.Checked = CBool(lEinzeln)
		cbVerdichtet.Checked = CBool(lVerdichtet)
		cbLosweise.Checked = CBool(lLosweise)
		cbEmail.Checked = CBool(lMailSenden)
		Dim iTage As Integer
		' CInt throws an overflow error if LetztenTage lies outside the Integer range.
		iTage = CInt(LetztenTage)
		' With LetztenTage = 30, the range starts 30 days before today and ends today. Both ends
		' are written as short date text in the current culture.
		dtVon.Text = DateAdd("d", -1 * iTage, Now).ToString("d")
		dtBis.Text = Now.ToString("d")
		' Runs last, after the date range and sort mode are set on the form.
		LoadCbListenart()
		LoadLos()
	End Sub
End Class
