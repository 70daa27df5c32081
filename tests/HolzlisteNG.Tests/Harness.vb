Imports System.Reflection

''' <summary>
''' Opens F_Start as the program does, with a start line set through the one seam, answers its
''' message boxes with OK and records their texts.
''' </summary>
Public Module Harness
    Public Const Conn = "Data Source=127.0.0.1,14330;Initial Catalog=holzliste;User ID=sa;Password=demo"
    Public ReadOnly IniPath As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/demo.ini"))
    Public ReadOnly Messages As New List(Of String)
    Private answerer As Timer

    Public Function DemoLine(Optional access As String = "1", Optional belegart As String = "", Optional id As String = "") As String
        Return "|" & Conn & "|" & IniPath & "|" & access & "|1|" & belegart & "|" & id & "|"
    End Function

    Public Function Open(line As String) As F_Start
        If answerer Is Nothing Then
            answerer = New Timer With {.Interval = 100}
            AddHandler answerer.Tick, AddressOf AnswerMessageBoxes
            answerer.Start()
        End If
        Messages.Clear()
        Dim form As New F_Start
        SetLine(FieldOf(form, "param"), line)
        SetLine(FieldOf(FieldOf(form, "sql"), "param"), line)
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    Private Sub AnswerMessageBoxes(sender As Object, e As EventArgs)
        For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
            Messages.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
            box.Close()
        Next
    End Sub

    Public Function Ctl(Of T As Control)(form As Form, name As String) As T
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

    ''' <summary>Runs SQL on the demo database; values are passed as @p0, @p1, ….</summary>
    Public Function Query(sqlText As String, ParamArray values As Object()) As DataTable
        Using connection As New SqlClient.SqlConnection(Conn), cmd As New SqlClient.SqlCommand(sqlText, connection)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Dim table As New DataTable
            connection.Open()
            table.Load(cmd.ExecuteReader())
            Return table
        End Using
    End Function

    ''' <summary>Starts the program as its users do, with the line as its command line, and waits for it to end.</summary>
    Public Sub RunProgram(line As String)
        Dim start As New ProcessStartInfo("mono", """" & AppDomain.CurrentDomain.BaseDirectory & "HolzlisteNG.exe"" " & line) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using program = Process.Start(start)
            program.StandardOutput.ReadToEnd() ' what the stand-ins print stays out of the test report
            Check(program.WaitForExit(120000), "the program ends by itself")
        End Using
    End Sub

    ''' <summary>The Excel stand-in the form prints into.</summary>
    Public Function Excel(form As F_Start) As Object
        Return FieldOf(form, "objExcel")
    End Function
End Module
