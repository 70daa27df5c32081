' Plain stand-in for Microsoft Excel, which cannot run here. It keeps workbooks, sheets and cells in memory,
' reads and writes real .xlsx files, exports a sheet as a plain PDF and, when a workbook closes, writes the
' active sheet's cells to standard output (what Excel would show). Template macros (Run) are not run.
Imports System.IO
Imports System.IO.Compression
Imports System.Runtime.InteropServices
Imports System.Xml

Namespace Microsoft.Office.Interop.Excel

    <ProgId("Excel.Application")> Public Class Application
        Public Visible, ScreenUpdating, DisplayAlerts As Boolean, WindowState As XlWindowState
        Public Workbooks As New Workbooks, ActiveWindow As New Window, ActiveWorkbook As Workbook
        Friend Clip As Range

        Public Sub New()
            Workbooks.App = Me : ActiveWindow.App = Me
        End Sub
        Public Function Application() As Application
            Return Me
        End Function
        Public Function ActiveSheet() As Worksheet
            Return ActiveWorkbook.Active
        End Function
        Public Function Selection() As Range
            Return ActiveSheet.Sel
        End Function
        Public Function Worksheets(Index As Object) As Worksheet
            Return ActiveWorkbook.Worksheets(Index)
        End Function
        Public Function Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Return ActiveSheet.Range(Cell1, Cell2)
        End Function
        Public Function Rows(Index As Object) As Range
            Return ActiveSheet.Range(Index)
        End Function
        ''' <summary>
        ''' A numeric index such as 3 gives row 3 in this stub, because the index goes through the
        ''' address parser, while Excel's Columns(3) gives column C. Letter indexes such as "K:M"
        ''' behave as in Excel.
        ''' </summary>
        Public Function Columns(Index As Object) As Range
            Return ActiveSheet.Range(Index)
        End Function
        Public ReadOnly Property Cells As Range
            Get
                Return ActiveSheet.Cells
            End Get
        End Property
        Public Function Run(Macro As Object, Optional Arg1 As Object = Nothing, Optional Arg2 As Object = Nothing, Optional Arg3 As Object = Nothing, Optional Arg4 As Object = Nothing, Optional Arg5 As Object = Nothing) As Object
            Return Nothing ' the template's VBA macros are not run
        End Function
        ''' <summary>
        ''' Quit has an empty body in this stub, so no application closes and open workbooks stay in
        ''' the Workbooks list. Excel's Quit ends the application.
        ''' </summary>
        Public Sub Quit()
        End Sub
    End Class

    Public Class Window
        Public View As XlWindowView
        Friend App As Application
        Public Function SelectedSheets() As Worksheet
            Return App.ActiveSheet
        End Function
    End Class

    Public Class Workbooks
        Friend App As Application, L As New List(Of Workbook)
        Public Function Count() As Integer
            Return L.Count
        End Function

        ' Reads sheet names and cell values of an OOXML workbook.
        Public Function Open(Filename As Object) As Workbook
            ' Only the values stored in the file are read. Formulas, styles, column widths, row
            ' heights and merges are dropped, and the first sheet becomes active. Excel keeps all
            ' of these and opens on the sheet that was saved as active.
            Dim w As New Workbook With {.App = App, .Name = CStr(Filename).Split("\"c, "/"c).Last()}, ss As New List(Of String)
            Using z As New ZipArchive(File.OpenRead(CStr(Filename)))
                Dim sx = Doc(z, "xl/sharedStrings.xml"), rl = Doc(z, "xl/_rels/workbook.xml.rels")
                If sx IsNot Nothing Then
                    For Each e As XmlElement In Q(sx, "si") : ss.Add(e.InnerText) : Next
                End If
                For Each e As XmlElement In Q(Doc(z, "xl/workbook.xml"), "sheet")
                    Dim s As New Worksheet(w, e.GetAttribute("name"))
                    Dim t = CType(rl.SelectSingleNode("//*[@Id='" & e.GetAttribute("id", "http://schemas.openxmlformats.org/officeDocument/2006/relationships") & "']"), XmlElement).GetAttribute("Target")
                    w.L.Add(s)
                    For Each c As XmlElement In Q(Doc(z, If(t.StartsWith("/"), t.Substring(1), "xl/" & t)), "c")
                        Dim a = Addr(c.GetAttribute("r")), vs = Q(c, "v"), v = If(vs.Count > 0, vs(0).InnerText, Nothing), x As Object = v
                        Select Case c.GetAttribute("t")
                            Case "s" : x = ss(CInt(v))
                            Case "inlineStr" : x = c.InnerText
                            Case "b" : x = (v = "1")
                            Case "str", "e"
                            Case Else : If v IsNot Nothing Then x = Double.Parse(v, Globalization.CultureInfo.InvariantCulture)
                        End Select
                        If x IsNot Nothing Then s.At(a(0), a(1)).V = x
                    Next
                Next
            End Using
            w.Active = w.L(0) : L.Add(w) : App.ActiveWorkbook = w
            Return w
        End Function

        Private Shared Function Doc(z As ZipArchive, n As String) As XmlDocument
            Dim e = z.GetEntry(n), d As New XmlDocument
            If e Is Nothing Then Return Nothing
            Using s = e.Open() : d.Load(s) : End Using
            Return d
        End Function
        Private Shared Function Q(n As XmlNode, name As String) As XmlNodeList
            Return n.SelectNodes(".//*[local-name()='" & name & "']")
        End Function
    End Class

    Public Class Workbook
        Friend App As Application, Name As String, L As New List(Of Worksheet), Active As Worksheet

        Public Function Worksheets(Index As Object) As Worksheet
            If TypeOf Index Is String Then Return L.First(Function(s) String.Equals(s.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
            Return L(CInt(Index) - 1)
        End Function

        ' Writes the values of all sheets as an .xlsx (inline strings, no styles).
        Public Sub SaveAs(Filename As Object, Optional FileFormat As Object = Nothing, Optional Password As Object = Nothing, Optional WriteResPassword As Object = Nothing, Optional ReadOnlyRecommended As Object = Nothing, Optional CreateBackup As Object = Nothing, Optional AccessMode As Object = Nothing, Optional ConflictResolution As Object = Nothing, Optional AddToMru As Object = Nothing, Optional TextCodepage As Object = Nothing, Optional TextVisualLayout As Object = Nothing, Optional Local As Object = Nothing)
            ' FileFormat, Password and the other optional arguments are ignored in this stub, so
            ' no password or protection is applied. Excel would honour them. Formulas are saved as
            ' their worked-out values rather than as formulas.
            Const M = "http://schemas.openxmlformats.org/", R = M & "officeDocument/2006/relationships", H = "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>" & vbLf
            Dim ct = "", sh = "", rs = ""
            Using z As New ZipArchive(New FileStream(CStr(Filename), FileMode.Create), ZipArchiveMode.Create)
                For i = 1 To L.Count
                    ct &= "<Override PartName=""/xl/worksheets/sheet" & i & ".xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.worksheet+xml""/>"
                    sh &= "<sheet name=""" & Esc(L(i - 1).Name) & """ sheetId=""" & i & """ r:id=""rId" & i & """/>"
                    rs &= "<Relationship Id=""rId" & i & """ Type=""" & R & "/worksheet"" Target=""worksheets/sheet" & i & ".xml""/>"
                    Using x As New StreamWriter(z.CreateEntry("xl/worksheets/sheet" & i & ".xml").Open())
                        x.Write(H & "<worksheet xmlns=""" & M & "spreadsheetml/2006/main""><sheetData>")
                        Dim row = 0
                        For Each k In L(i - 1).Map.Keys.OrderBy(Function(n) n)
                            Dim v = L(i - 1).Calc(CInt(k \ KM), CInt(k Mod KM)), a = ColName(CInt(k Mod KM)) & (k \ KM)
                            If v Is Nothing Then Continue For
                            If row <> k \ KM Then x.Write(If(row = 0, "", "</row>") & "<row r=""" & (k \ KM) & """>") : row = CInt(k \ KM)
                            If TypeOf v Is Date Then v = CDate(v).ToOADate()
                            If TypeOf v Is Boolean Then
                                x.Write("<c r=""" & a & """ t=""b""><v>" & If(CBool(v), 1, 0) & "</v></c>")
                            ElseIf TypeOf v Is Double Then
                                x.Write("<c r=""" & a & """><v>" & CDbl(v).ToString("R", Globalization.CultureInfo.InvariantCulture) & "</v></c>")
                            Else
                                x.Write("<c r=""" & a & """ t=""inlineStr""><is><t xml:space=""preserve"">" & Esc(CStr(v)) & "</t></is></c>")
                            End If
                        Next
                        x.Write(If(row = 0, "", "</row>") & "</sheetData></worksheet>")
                    End Using
                Next
                Dim fs = {"[Content_Types].xml", "<Types xmlns=""" & M & "package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/xl/workbook.xml"" ContentType=""application/vnd.openxmlformats-officedocument.spreadsheetml.sheet.main+xml""/>" & ct & "</Types>",
                               "_rels/.rels", "<Relationships xmlns=""" & M & "package/2006/relationships""><Relationship Id=""rId0"" Type=""" & R & "/officeDocument"" Target=""xl/workbook.xml""/></Relationships>",
                               "xl/workbook.xml", "<workbook xmlns=""" & M & "spreadsheetml/2006/main"" xmlns:r=""" & R & """><sheets>" & sh & "</sheets></workbook>",
                               "xl/_rels/workbook.xml.rels", "<Relationships xmlns=""" & M & "package/2006/relationships"">" & rs & "</Relationships>"}
                For j = 0 To 6 Step 2
                    Using w As New StreamWriter(z.CreateEntry(fs(j)).Open())
                        w.Write(H & fs(j + 1))
                    End Using
                Next
            End Using
            Name = CStr(Filename).Split("\"c, "/"c).Last()
        End Sub

        ' Closing shows, as Excel's window would have, the active sheet's used cells.
        Public Sub Close(Optional SaveChanges As Object = Nothing)
            ' SaveChanges is ignored and the workbook is never written. In Excel, Close(True)
            ' saves the changes first.
            If Not App.Workbooks.L.Remove(Me) Then Return
            App.ActiveWorkbook = App.Workbooks.L.LastOrDefault()
            Console.Out.WriteLine("[" & Name & "]" & Active.Name)
            For Each s In Active.Lines() : Console.Out.WriteLine(s) : Next
            Console.Out.Flush()
        End Sub
    End Class

    Public Class Worksheet
        Friend WB As Workbook, Name As String, Sel As Range, Map As New Dictionary(Of Long, Cell)
        Friend ColW As New Dictionary(Of Integer, Object), RowH As New Dictionary(Of Integer, Object), Breaks As New Dictionary(Of Integer, Object), Merges As New List(Of Range)
        Public Cells As Range, PageSetup As New PageSetup, Hyperlinks As New Hyperlinks

        Friend Sub New(w As Workbook, n As String)
            WB = w : Name = n : Cells = New Range(Me, 1, 1, MaxR, MaxC) : Sel = New Range(Me, 1, 1, 1, 1)
        End Sub
        Public Sub Activate()
            WB.Active = Me : WB.App.ActiveWorkbook = WB
        End Sub
        Public Sub [Select]()
            Activate()
        End Sub
        Public Function Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Dim a = Addr(CStr(Cell1)), b = If(Cell2 Is Nothing, a, Addr(CStr(Cell2)))
            Return New Range(Me, Math.Min(a(0), b(0)), Math.Min(a(1), b(1)), Math.Max(a(2), b(2)), Math.Max(a(3), b(3)))
        End Function
        Public Function Rows(Index As Object) As Range
            Return Range(Index)
        End Function
        Public Sub ResetAllPageBreaks()
            Breaks.Clear()
        End Sub
        ''' <summary>
        ''' PrintOut has an empty body in this stub, so nothing reaches a printer. Excel prints the
        ''' sheet.
        ''' </summary>
        Public Sub PrintOut()
        End Sub

        ' Pastes the copied cells (values and formats, with row heights and merges) at the selection's top left.
        Public Sub Paste()
            Dim s = WB.App.Clip, dr = Sel.r1 - s.r1, dc = Sel.c1 - s.c1, n As New Dictionary(Of Long, Cell)
            For Each kv In s.S.Map
                Dim r = CInt(kv.Key \ KM), c = CInt(kv.Key Mod KM)
                If s.Has(r, c) Then n(Key(r + dr, c + dc)) = kv.Value.Copy()
            Next
            Dim t As New Range(Me, s.r1 + dr, s.c1 + dc, Math.Min(MaxR, s.r2 + dr), Math.Min(MaxC, s.c2 + dc))
            For Each k In Map.Keys.ToList()
                If t.Has(CInt(k \ KM), CInt(k Mod KM)) Then Map.Remove(k)
            Next
            For Each kv In n : Map(kv.Key) = kv.Value : Next
            If s.c2 = MaxC Then
                For r = s.r1 To s.r2
                    If s.S.RowH.ContainsKey(r) Then RowH(r + dr) = s.S.RowH(r)
                Next
            End If
            For Each m In s.S.Merges.Where(Function(x) s.Has(x.r1, x.c1) And s.Has(x.r2, x.c2)).ToList()
                Merges.Add(New Range(Me, m.r1 + dr, m.c1 + dc, m.r2 + dr, m.c2 + dc))
            Next
            Sel = t
        End Sub

        ' Writes a PDF (Helvetica, A4) listing the used cells row by row.
        Public Sub ExportAsFixedFormat([Type] As Object, Optional Filename As Object = Nothing, Optional Quality As Object = Nothing, Optional IncludeDocProperties As Object = Nothing, Optional IgnorePrintAreas As Object = Nothing, Optional OpenAfterPublish As Object = Nothing)
            ' Type, Quality, IgnorePrintAreas and OpenAfterPublish are ignored, and so are
            ' PageSetup's print area, headers, footers and zoom. Excel applies these to the
            ' exported page.
            Dim ls = Lines(), o As New List(Of String) From {"<</Type/Catalog/Pages 2 0 R>>", "", "<</Type/Font/Subtype/Type1/BaseFont/Helvetica/Encoding/WinAnsiEncoding>>"}, kids = ""
            For p = 0 To Math.Max(0, (ls.Count - 1) \ 66)
                Dim t = "BT /F1 8 Tf 11 TL 36 806 Td"
                For Each l In ls.Skip(p * 66).Take(66)
                    t &= " (" & l.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)").Replace(vbTab, "   ") & ") Tj T*"
                Next
                o.Add("<</Type/Page/Parent 2 0 R/MediaBox[0 0 595 842]/Resources<</Font<</F1 3 0 R>>>>/Contents " & (o.Count + 2) & " 0 R>>")
                kids &= o.Count & " 0 R "
                o.Add("<</Length " & (t.Length + 3) & ">>stream" & vbLf & t & " ET" & vbLf & "endstream")
            Next
            o(1) = "<</Type/Pages/Kids[" & kids & "]/Count " & (o.Count - 3) \ 2 & ">>"
            Dim b As New Text.StringBuilder("%PDF-1.4" & vbLf), x = ""
            For i = 0 To o.Count - 1
                x &= b.Length.ToString("0000000000") & " 00000 n " & vbLf
                b.Append(i + 1 & " 0 obj" & vbLf & o(i) & vbLf & "endobj" & vbLf)
            Next
            b.Append("xref" & vbLf & "0 " & o.Count + 1 & vbLf & "0000000000 65535 f " & vbLf & x & "trailer" & vbLf & "<</Size " & o.Count + 1 & "/Root 1 0 R>>" & vbLf & "startxref" & vbLf & b.Length & vbLf & "%%EOF" & vbLf)
            File.WriteAllBytes(CStr(Filename), b.ToString().Select(Function(ch) CByte(If(AscW(ch) < 256, AscW(ch), 63))).ToArray())
        End Sub

        Friend Function At(r As Integer, c As Integer) As Cell
            If Not Map.ContainsKey(Key(r, c)) Then Map(Key(r, c)) = New Cell
            Return Map(Key(r, c))
        End Function

        ' The value Excel shows: a formula "=A1/ B1" (or "=A1") is worked out.
        Friend Function Calc(r As Integer, c As Integer) As Object
            ' Only a number, a single reference or a division of two operands is worked out here,
            ' and any part after a second slash is dropped. Excel evaluates any formula.
            Dim x As Cell = Nothing
            If Not Map.TryGetValue(Key(r, c), x) Then Return Nothing
            If Not (TypeOf x.V Is String AndAlso CStr(x.V).StartsWith("=")) Then Return x.V
            Dim p = CStr(x.V).Substring(1).Split("/"c).Select(Function(s) If(IsNumeric(s), CDbl(s), Range(s.Trim()).Value)).ToArray()
            If p.Length = 1 Then Return p(0)
            If CDbl(p(1)) = 0 Then Return "#DIV/0!"
            Return CDbl(p(0)) / CDbl(p(1))
        End Function

        Friend Function Text(r As Integer, c As Integer) As String
            Dim v = Calc(r, c), f = CStr(New Range(Me, r, c, r, c).NumberFormat)
            If TypeOf v Is Double And f <> "" And f <> "@" And f <> "General" Then Return CDbl(v).ToString(f)
            If TypeOf v Is Date Then Return CDate(v).ToString("d")
            Return If(CStr(v), "").Replace(vbCr, " ").Replace(vbLf, " ")
        End Function

        ' Last used row and column, of the values only or of all cells.
        Friend Function Last(valuesOnly As Boolean) As Integer()
            Dim a = {0, 0}
            For Each kv In Map
                If valuesOnly And kv.Value.V Is Nothing Then Continue For
                a(0) = Math.Max(a(0), CInt(kv.Key \ KM)) : a(1) = Math.Max(a(1), CInt(kv.Key Mod KM))
            Next
            Return a
        End Function

        Friend Function Lines() As List(Of String)
            Dim u = Last(True), l As New List(Of String)
            For r = 1 To u(0)
                Dim q = r
                l.Add(String.Join(vbTab, Enumerable.Range(1, u(1)).Select(Function(c) Text(q, c))))
            Next
            Return l
        End Function
    End Class

    Friend Class Cell
        Public V As Object, P As New Dictionary(Of String, Object)
        Function Copy() As Cell
            Return New Cell With {.V = V, .P = New Dictionary(Of String, Object)(P)}
        End Function
    End Class

    Public Class Range
        Friend S As Worksheet, r1, c1, r2, c2 As Integer

        Friend Sub New(s As Worksheet, a As Integer, b As Integer, c As Integer, d As Integer)
            Me.S = s : r1 = a : c1 = b : r2 = c : c2 = d
        End Sub
        Friend Function Has(r As Integer, c As Integer) As Boolean
            Return r >= r1 And r <= r2 And c >= c1 And c <= c2
        End Function
        ' Runs f on every cell of the range; whole rows or columns stop at the last cell in use.
        Friend Sub All(f As Action(Of Cell))
            Dim u = If(r2 = MaxR Or c2 = MaxC, S.Last(False), Nothing)
            For r = r1 To If(r2 = MaxR, Math.Max(r1, u(0)), r2)
                For c = c1 To If(c2 = MaxC, Math.Max(c1, u(1)), c2) : f(S.At(r, c)) : Next
            Next
        End Sub
        Friend Function G(n As String) As Object
            Dim x As Cell = Nothing
            If S.Map.TryGetValue(Key(r1, c1), x) AndAlso x.P.ContainsKey(n) Then Return x.P(n)
            Return Nothing
        End Function
        Friend Sub P(n As String, v As Object)
            All(Sub(x) x.P(n) = v)
        End Sub

        Default Public Property Item(RowIndex As Object, ColumnIndex As Object) As Object
            Get
                Return New Range(S, r1 + CInt(RowIndex) - 1, c1 + CInt(ColumnIndex) - 1, r1 + CInt(RowIndex) - 1, c1 + CInt(ColumnIndex) - 1)
            End Get
            Set(v As Object)
                CType(Item(RowIndex, ColumnIndex), Range).Value = v
            End Set
        End Property
        ' Numbers are kept as Double, DBNull and "" as empty; a leading ' marks text and is dropped.
        Public Property Value As Object
            Get
                Return S.Calc(r1, c1)
            End Get
            Set(v As Object)
                ' A numeric string such as "12" stays text in this stub. Excel converts it to the
                ' number 12 as if it were typed.
                If TypeOf v Is DBNull OrElse (TypeOf v Is String AndAlso CStr(v) = "") Then v = Nothing
                If TypeOf v Is String AndAlso CStr(v).StartsWith("'") Then v = CStr(v).Substring(1)
                If v IsNot Nothing AndAlso Not TypeOf v Is String AndAlso Not TypeOf v Is Boolean AndAlso Not TypeOf v Is Date AndAlso IsNumeric(v) Then v = CDbl(v)
                All(Sub(x) x.V = v)
            End Set
        End Property
        Public Property Formula As Object
            Get
                Return If(S.Map.ContainsKey(Key(r1, c1)), S.Map(Key(r1, c1)).V, Nothing)
            End Get
            Set(v As Object)
                Value = v
            End Set
        End Property
        Public Property NumberFormat As Object
            Get
                Return G("NumberFormat")
            End Get
            Set(v As Object)
                P("NumberFormat", v)
            End Set
        End Property
        Public Property HorizontalAlignment As Object
            Get
                Return G("HorizontalAlignment")
            End Get
            Set(v As Object)
                P("HorizontalAlignment", v)
            End Set
        End Property
        Public Property VerticalAlignment As Object
            Get
                Return G("VerticalAlignment")
            End Get
            Set(v As Object)
                P("VerticalAlignment", v)
            End Set
        End Property
        Public Property WrapText As Object
            Get
                Return G("WrapText")
            End Get
            Set(v As Object)
                P("WrapText", v)
            End Set
        End Property
        Public Property ColumnWidth As Object
            Get
                Return If(S.ColW.ContainsKey(c1), S.ColW(c1), 8.43)
            End Get
            Set(v As Object)
                For c = c1 To If(c2 = MaxC, c1, c2) : S.ColW(c) = v : Next
            End Set
        End Property
        Public Property RowHeight As Object
            Get
                Return If(S.RowH.ContainsKey(r1), S.RowH(r1), 12.75)
            End Get
            Set(v As Object)
                For r = r1 To If(r2 = MaxR, r1, r2) : S.RowH(r) = v : Next
            End Set
        End Property
        Public Property MergeCells As Object
            Get
                Return S.Merges.Any(Function(m) m.Has(r1, c1))
            End Get
            Set(v As Object)
                If CBool(v) Then Merge() Else S.Merges.RemoveAll(Function(m) Has(m.r1, m.c1))
            End Set
        End Property
        Public Property PageBreak As Object
            Get
                Return If(S.Breaks.ContainsKey(r1), S.Breaks(r1), Nothing)
            End Get
            Set(v As Object)
                S.Breaks(r1) = v
            End Set
        End Property
        Public Function Font() As Font
            Return New Font With {.R = Me}
        End Function
        Public Function Borders(Index As Object) As Border
            Return New Border With {.R = Me, .I = CInt(Index)}
        End Function
        Public Function Columns() As Range
            Return Me
        End Function

        Public Sub [Select]()
            S.Activate() : S.Sel = Me
        End Sub
        ' A cell inside the selection becomes the active cell and the selection stays.
        Public Sub Activate()
            S.Activate()
            If Not S.Sel.Has(r1, c1) Then S.Sel = Me
        End Sub
        Public Sub Merge()
            S.Merges.Add(Me)
        End Sub
        Public Sub Copy()
            S.WB.App.Clip = Me
        End Sub

        ' Removes the cells of the range and moves the cells below it up (columns of the range only).
        Public Sub Delete(Optional Shift As Object = Nothing)
            ' Shift is ignored, so cells always move up, even where Excel would shift them left.
            ' Row heights, page breaks and merges are not moved with the cells.
            Dim n As New Dictionary(Of Long, Cell)
            For Each kv In S.Map
                Dim r = CInt(kv.Key \ KM), c = CInt(kv.Key Mod KM)
                If c < c1 Or c > c2 Or r < r1 Then
                    n(kv.Key) = kv.Value
                ElseIf r > r2 Then
                    n(Key(r - (r2 - r1 + 1), c)) = kv.Value
                End If
            Next
            S.Map = n
        End Sub

        Public Sub AutoFit()
            Dim u = S.Last(True)
            For c = c1 To Math.Min(c2, u(1))
                Dim w = 0
                For r = Math.Max(1, r1) To Math.Min(r2, u(0)) : w = Math.Max(w, S.Text(r, c).Length) : Next
                If w > 0 Then S.ColW(c) = w + 1
            Next
        End Sub
    End Class

    Public Class Font
        Friend R As Range
        Public Property Bold As Object
            Get
                Return R.G("Bold")
            End Get
            Set(v As Object)
                R.P("Bold", v)
            End Set
        End Property
        Public Property Size As Object
            Get
                Return R.G("Size")
            End Get
            Set(v As Object)
                R.P("Size", v)
            End Set
        End Property
    End Class

    Public Class Border
        Friend R As Range, I As Integer
        Public Property LineStyle As Object
            Get
                Return R.G("Border" & I & "LineStyle")
            End Get
            Set(v As Object)
                R.P("Border" & I & "LineStyle", v)
            End Set
        End Property
        Public Property Weight As Object
            Get
                Return R.G("Border" & I & "Weight")
            End Get
            Set(v As Object)
                R.P("Border" & I & "Weight", v)
            End Set
        End Property
        Public Property ColorIndex As Object
            Get
                Return R.G("Border" & I & "ColorIndex")
            End Get
            Set(v As Object)
                R.P("Border" & I & "ColorIndex", v)
            End Set
        End Property
    End Class

    Public Class PageSetup
        Public PrintArea, LeftHeader, CenterHeader, RightHeader, LeftFooter, CenterFooter, RightFooter, Zoom As Object
    End Class

    Public Class Hyperlinks
        ' The anchor cell shows the link's text.
        Public Function Add(Anchor As Object, Address As Object, Optional TextToDisplay As Object = Nothing) As Object
            ' Only the display text is written and no link is kept. Excel creates a clickable
            ' hyperlink and returns it, where this stub returns Nothing.
            CType(Anchor, Range).Value = If(TextToDisplay, Address)
            Return Nothing
        End Function
    End Class

    Friend Module Sheet
        Public Const MaxR = 1048576, MaxC = 16384, KM As Long = 100000

        Function Key(r As Integer, c As Integer) As Long
            Return r * KM + c
        End Function
        Function ColName(c As Integer) As String
            Return If(c > 26, ColName((c - 1) \ 26), "") & ChrW(65 + (c - 1) Mod 26)
        End Function
        Function Esc(s As String) As String
            Return Security.SecurityElement.Escape(s)
        End Function
        ' "A1", "A1:B2", "A1: B2", "3:7", "57", "K:M" -> {first row, first column, last row, last column}
        Function Addr(a As String) As Integer()
            Dim p = a.Replace(" ", "").ToUpper().Split(":"c), r(3) As Integer
            For i = 0 To 1
                Dim s = p(If(i = 0, 0, p.Length - 1)), l = s.TrimEnd("0123456789".ToCharArray()), d = s.Substring(l.Length), c = 0
                For Each ch In l : c = c * 26 + AscW(ch) - 64 : Next
                r(i * 2) = If(d = "", If(i = 0, 1, MaxR), Math.Max(1, CInt(d)))
                r(i * 2 + 1) = If(l = "", If(i = 0, 1, MaxC), c)
            Next
            Return r
        End Function
    End Module

    Public Enum Constants
        xlAutomatic = -4105
        xlLeft = -4131
        xlNone = -4142
        xlRight = -4152
        xlTop = -4160
    End Enum
    Public Enum XlBordersIndex
        xlDiagonalDown = 5
        xlDiagonalUp = 6
        xlEdgeLeft = 7
        xlEdgeTop = 8
        xlEdgeBottom = 9
        xlEdgeRight = 10
        xlInsideVertical = 11
    End Enum
    Public Enum XlLineStyle
        xlContinuous = 1
    End Enum
    Public Enum XlBorderWeight
        xlThin = 2
    End Enum
    Public Enum XlWindowView
        xlNormalView = 1
        xlPageBreakPreview = 2
    End Enum
    Public Enum XlWindowState
        xlMinimized = -4140
        xlNormal = -4143
    End Enum
    Public Enum XlFileFormat
        xlOpenXMLWorkbook = 51
    End Enum
    Public Enum XlSaveAsAccessMode
        xlNoChange = 1
    End Enum
    Public Enum XlFixedFormatType
        xlTypePDF = 0
    End Enum
    Public Enum XlFixedFormatQuality
        xlQualityStandard = 0
    End Enum
    Public Enum XlPageBreak
        xlPageBreakManual = -4135
    End Enum
    Public Enum XlDirection
        xlUp = -4162
    End Enum
End Namespace
