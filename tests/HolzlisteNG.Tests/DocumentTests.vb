Imports System.IO.Compression

''' <summary>Documents printed into the Lieferschein template and stored in the database.</summary>
Public Class DocumentTests
    ''' <summary>
    ''' Flattens the first 120 rows of the active sheet into text. Each row becomes cells A to F
    ''' joined by "|", and rows are joined by line feeds. A label and its value three columns to the
    ''' right can then be matched as one string, such as "Belegnummer|||" followed by the number.
    ''' </summary>
    Private Shared Function SheetText(form As F_Start) As String
        Dim sheet = Excel(form).ActiveSheet
        Dim rows As New List(Of String)
        For r = 1 To 120
            ' Chr(64 + c) turns c = 1..6 into the letters A..F. CStr gives an empty string for an
            ' empty cell, so empty columns stay as adjacent separators.
            rows.Add(String.Join("|", Enumerable.Range(1, 6).Select(Function(c) CStr(sheet.Range(Chr(64 + c) & r).Value))))
        Next
        Return String.Join(vbLf, rows)
    End Function

    ''' <summary>
    ''' Opens the form with a start line that carries a document type and id, then clicks Ausdruck.
    ''' The form is returned still open so the caller can read the sheet before closing it.
    ''' </summary>
    Private Shared Function Print(belegart As String, id As String) As F_Start
        Dim form = Open(DemoLine(belegart:=belegart, id:=id))
        Ctl(Of Button)(form, "btnAusdruck").PerformClick()
        Return form
    End Function

    Public Sub RechnungIsPrintedAndStoredAsPdf()
        ' The table is emptied first, so the row count of 1 below shows that this print added
        ' exactly one row for invoice 11.
        Query("DELETE FROM RECH_KOPF_DOKUMENTE")
        Dim form = Print("RECHNUNG", "11")
        Dim text = SheetText(form)
        Check(text.Contains("Belegnummer|||2026/001|"), "the document number")
        ' Comparing the positions of the two list headers in the flattened text checks the order
        ' in which the lists are printed.
        Check(text.IndexOf("Liste|||HL 102 Eichhalde") < text.IndexOf("Liste|||HL 101 Hirschgraben"), "both lists in turn")
        form.Close()
        Dim stored = Query("SELECT LIEFER_DOKUMENT, LIEFER_DOKUMENT_FILE FROM RECH_KOPF_DOKUMENTE WHERE ID_RECH_KOPF = 11")
        Equal(1, stored.Rows.Count)
        Equal("LFS_2026001.PDF", stored.Rows(0)(0))
        ' Only the first four bytes of the stored blob are decoded as ASCII, to check the PDF
        ' signature instead of the whole file.
        Equal("%PDF", System.Text.Encoding.ASCII.GetString(CType(stored.Rows(0)(1), Byte()), 0, 4))
    End Sub

    Public Sub RechnungGoesToTheFolderOfTheOption()
        ' A GUID-named temp folder keeps runs apart. The test creates the KUNDE/LIEFER subfolders
        ' where it later expects the PDF.
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "rechnungen-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(IO.Path.Combine(folder, "KUNDE", "LIEFER"))
        ' The Finally puts the option back even when the print throws, so tests that run later
        ' still store bytes in the database.
        Query("UPDATE OPTIONEN SET TEXT_VALUE = @p0 WHERE PROPERTY_NAME = 'DOK_IN_FILESYSTEM_RECH'", folder)
        Try
            Print("RECHNUNG", "12").Close()
        Finally
            Query("UPDATE OPTIONEN SET TEXT_VALUE = '' WHERE PROPERTY_NAME = 'DOK_IN_FILESYSTEM_RECH'")
        End Try
        ' With the option set, the file lands in the folder under a name built from the document
        ' number. The database row keeps only that name, and its byte column stays NULL.
        Check(IO.File.ReadAllText(IO.Path.Combine(folder, "KUNDE", "LIEFER", "Liefer_R-2026-002.pdf")).StartsWith("%PDF"), "the PDF in the folder")
        Dim stored = Query("SELECT LIEFER_DOKUMENT, LIEFER_DOKUMENT_FILE FROM RECH_KOPF_DOKUMENTE WHERE ID_RECH_KOPF = 12")
        Equal("Liefer_R-2026-002.pdf", stored.Rows(0)(0))
        Check(IsDBNull(stored.Rows(0)(1)), "no bytes stored")
    End Sub

    Public Sub AngebotHasItsAddressBlockAndNumber()
        Dim form = Print("ANGEBOT", "21")
        Dim text = SheetText(form)
        Check(text.Contains("Papierfabrik Inntal AG"), "the customer's address")
        Check(text.Contains("Belegnummer|||A-2026-014|"), "the document number")
        Check(text.IndexOf("Papierfabrik Inntal AG") < text.IndexOf("Belegnummer"), "address before number")
        form.Close()
    End Sub

    ''' <summary>
    ''' POLTER is run through the real executable as its own process, and RunProgram waits for that
    ''' process to end. The stored workbook is then inspected.
    ''' </summary>
    Public Sub PolterRunsByItselfAndStoresTheWorkbook()
        Query("DELETE FROM POLTER_DOKUMENTE")
        RunProgram(DemoLine(belegart:="POLTER", id:="1"))
        Dim stored = Query("SELECT DOKUMENT, DOKUMENT_FILE FROM POLTER_DOKUMENTE WHERE ID_POLTER = 1")
        Equal(1, stored.Rows.Count)
        Equal("LFS_P-101.xlsx", stored.Rows(0)(0))
        ' An .xlsx file is a ZIP package. Joining the text of every entry under "xl/" finds the
        ' list name whether it sits in a sheet or in the shared strings.
        Using zip As New ZipArchive(New IO.MemoryStream(CType(stored.Rows(0)(1), Byte())))
            Dim xml = String.Join("", zip.Entries.Where(Function(e) e.FullName.StartsWith("xl/")).Select(Function(e) New IO.StreamReader(e.Open()).ReadToEnd()))
            Check(xml.Contains("HL 101 Hirschgraben"), "the pile's list in the workbook")
        End Using
    End Sub

    ''' <summary>
    ''' The form closes itself after the first run. Before the second run the stored bytes are
    ''' overwritten with one byte, so the second run must update that row. A second inserted row
    ''' would break the row count of 1.
    ''' </summary>
    Public Sub BereitstellungInBackgroundInsertsThenUpdates()
        Query("DELETE FROM BM_KOPF_ANHANGE")
        Dim form = Open(DemoLine(belegart:="BEREITSTELLUNG_HINTERGRUND", id:="31"))
        Check(form.IsDisposed, "the form closed itself")
        Query("UPDATE BM_KOPF_ANHANGE SET DOKUMENT_FILE = @p0", New Byte() {0})
        Open(DemoLine(belegart:="BEREITSTELLUNG_HINTERGRUND", id:="31"))
        Dim stored = Query("SELECT DOKUMENT, ID_USERS, DOKUMENT_FILE FROM BM_KOPF_ANHANGE WHERE ID_BM_KOPF = 31")
        Equal(1, stored.Rows.Count, "rows")
        Equal("LFS_BM-2026-07.xlsx", stored.Rows(0)(0))
        Equal(1, stored.Rows(0)(1))
        ' A length over 1000 shows that the workbook replaced the single placeholder byte.
        Check(CType(stored.Rows(0)(2), Byte()).Length > 1000, "the workbook replaced the old bytes")
    End Sub
End Class
