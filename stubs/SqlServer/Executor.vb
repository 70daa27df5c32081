' A small stand-in for SQL Server (which can't be had here): it speaks TDS to the program's SqlClient and
' hands the SQL to PostgreSQL 15. This file runs a T-SQL batch on one PostgreSQL connection: statement by
' statement, DECLARE/SET of variables, IF [NOT] EXISTS … BEGIN … END, results into TDS tokens.
Imports Npgsql
Imports NpgsqlTypes

Public Class Executor
    Public ReadOnly Db As NpgsqlConnection
    Private vars As Dictionary(Of String, Object)
    Private W As TdsWriter
    Private doneToken As Integer

    ''' <summary>Identifiers as written in the scripts (CREATE TABLE), to give result columns their case.</summary>
    Public Shared ReadOnly SchemaCase As New Concurrent.ConcurrentDictionary(Of String, String)

    Public Sub New(db As NpgsqlConnection)
        Me.Db = db
    End Sub

    ''' <summary>Runs the batch; results and errors go to w. Returns the error message, or Nothing.</summary>
    Public Function RunBatch(sql As String, params As Dictionary(Of String, Object), w As TdsWriter, inProc As Boolean) As String
        vars = New Dictionary(Of String, Object)(params, StringComparer.OrdinalIgnoreCase)
        Me.W = w
        doneToken = If(inProc, &HFF, &HFD)
        Try
            For Each nd In Parse(Tokenize(sql))
                Exec(nd)
            Next
            Return Nothing
        Catch ex As Exception
            Dim msg = If(TypeOf ex Is PostgresException, DirectCast(ex, PostgresException).MessageText, ex.Message)
            Console.WriteLine("ERROR: " & msg & vbLf & "  in: " & sql.Replace(vbCr, vbLf) & vbLf & "  as: " & lastSql)
            w.ErrorToken(msg)
            w.Done(doneToken, TdsWriter.DONE_ERROR, 0, 0)
            Return msg
        End Try
    End Function

    Private lastSql As String = ""

    Private Sub Exec(nd As Node)
        Select Case nd.Kind
            Case "block"
                For Each b In nd.Body : Exec(b) : Next
            Case "if"
                Dim v = Scalar("SELECT CASE WHEN ", nd.Toks, " THEN 1 ELSE 0 END")
                For Each b In If(Convert.ToInt32(v) = 1, nd.Body, nd.ElseBody) : Exec(b) : Next
            Case Else
                Dim t = nd.Toks
                If t.Count = 0 Then Return
                If t(0).Iz("DECLARE") Then
                    DeclareVars(t)
                ElseIf t(0).Iz("SET") AndAlso t.Count > 3 AndAlso t(1).Kind = TK.Var Then
                    vars(t(1).Text) = Scalar("SELECT ", t.GetRange(3, t.Count - 3), "")
                ElseIf t(0).Iz("SET") Then
                    If t.Count > 3 AndAlso t(1).Iz("IDENTITY_INSERT") AndAlso t(3).Iz("OFF") Then Scalar("SELECT tsql_sync_identities()", New List(Of Tok), "")
                ElseIf t(0).Iz("USE", "PRINT", "GO") Then
                    ' nothing to do
                Else
                    Run(t)
                End If
        End Select
    End Sub

    ''' <summary>DECLARE @v [AS] type [= expr] [, …]: the value is computed by PostgreSQL and kept for later uses.</summary>
    Private Sub DeclareVars(t As List(Of Tok))
        Dim i = 1
        While i < t.Count
            Dim name = t(i).Text : i += 1
            If t(i).Iz("AS") Then i += 1
            Dim ts = i : i += 1
            If i < t.Count AndAlso t(i).Iz("(") Then
                While Not t(i).Iz(")") : i += 1 : End While
                i += 1
            End If
            Dim pgType = MapType(t.GetRange(ts, i - ts))
            Dim value As Object = Nothing
            If i < t.Count AndAlso t(i).Iz("=") Then
                i += 1
                Dim es = i, d = 0
                While i < t.Count AndAlso Not (d = 0 AndAlso t(i).Iz(","))
                    If t(i).Iz("(") Then d += 1
                    If t(i).Iz(")") Then d -= 1
                    i += 1
                End While
                Dim e = t.GetRange(es, i - es)
                value = Scalar("SELECT CAST((", e, ") AS " & pgType & ")")
            End If
            vars(name) = value
            i += 1 ' comma
        End While
    End Sub

    Private Function TranslateOf(t As List(Of Tok)) As Translated
        Return Translate(t, vars)
    End Function

    Private Function Command(sql As String, values As List(Of Object)) As NpgsqlCommand
        lastSql = sql
        Dim cmd As New NpgsqlCommand(sql, Db)
        For Each v In values
            Dim p As New NpgsqlParameter()
            If v Is Nothing OrElse TypeOf v Is String Then
                ' untyped, so PostgreSQL takes the type from the context (an nvarchar value for an int column)
                p.NpgsqlDbType = NpgsqlDbType.Unknown
                p.Value = If(v, DBNull.Value)
            Else
                p.Value = v
            End If
            cmd.Parameters.Add(p)
        Next
        Return cmd
    End Function

    ''' <summary>Runs an expression query; the tokens give the variables it uses.</summary>
    Private Function Scalar(prefix As String, t As List(Of Tok), suffix As String) As Object
        Dim tr = TranslateOf(t)
        Using cmd = Command(prefix & tr.Sql & suffix, tr.Values)
            Dim v = cmd.ExecuteScalar()
            Return If(TypeOf v Is DBNull, Nothing, v)
        End Using
    End Function

    ''' <summary>One plain statement: translated, run, its result set or its row count written.</summary>
    Private Sub Run(t As List(Of Tok))
        Dim tr = TranslateOf(t)
        Dim curCmd = If(t(0).Iz("INSERT"), &HC3, If(t(0).Iz("UPDATE"), &HC5, If(t(0).Iz("DELETE"), &HC4, If(t(0).Iz("SELECT"), &HC1, 0))))
        ' Result column names in the case written: aliases first (after AS, or a name after an expression that a
        ' comma or FROM follows), then any other use of the name.
        Dim names As New Dictionary(Of String, String)
        For pass = 0 To 1
            For i = 0 To t.Count - 1
                Dim k = t(i)
                If Not ((k.Kind = TK.Word AndAlso Not (i + 1 < t.Count AndAlso t(i + 1).Iz("(")) AndAlso Not k.Iz("CASE")) OrElse k.Kind = TK.QName) Then Continue For
                If pass = 0 Then
                    Dim prev = If(i > 0, t(i - 1), Nothing), nxt = If(i + 1 < t.Count, t(i + 1), Nothing)
                    Dim isAlias = prev IsNot Nothing AndAlso (prev.Iz("AS") OrElse
                        ((nxt Is Nothing OrElse nxt.Iz(",", "FROM")) AndAlso (prev.Iz(")") OrElse
                         (prev.Kind <> TK.Op AndAlso Not prev.Iz("SELECT", "DISTINCT", "ALL", "BY", "ON", "WHERE", "AND", "OR", "THEN", "ELSE")))))
                    If Not isAlias Then Continue For
                End If
                If Not names.ContainsKey(k.Text.ToLowerInvariant()) Then names(k.Text.ToLowerInvariant()) = k.Text
            Next
        Next
        Using cmd = Command(tr.Sql, tr.Values)
            Using r = cmd.ExecuteReader()
                Do
                    If r.FieldCount > 0 Then WriteResult(r, names)
                Loop While r.NextResult()
                If curCmd <> &HC1 Then
                    W.Done(doneToken, TdsWriter.DONE_MORE Or If(r.RecordsAffected >= 0, TdsWriter.DONE_COUNT, 0), curCmd, Math.Max(0, r.RecordsAffected))
                End If
            End Using
        End Using
    End Sub

    Private Sub WriteResult(r As NpgsqlDataReader, names As Dictionary(Of String, String))
        Dim n = r.FieldCount
        Dim colNames(n - 1) As String, types(n - 1) As Type
        For c = 0 To n - 1
            Dim pg = r.GetName(c), found As String = Nothing
            If names.TryGetValue(pg.ToLowerInvariant(), found) OrElse SchemaCase.TryGetValue(pg.ToLowerInvariant(), found) Then
                colNames(c) = found
            Else
                colNames(c) = ""     ' SQL Server gives an unnamed expression no name
            End If
            Try
                types(c) = r.GetFieldType(c)
                If types(c) Is GetType(DateOnly) Then types(c) = GetType(DateTime)
            Catch
                types(c) = GetType(String)
            End Try
        Next
        Dim rows As New List(Of Object())
        While r.Read()
            Dim vals(n - 1) As Object
            For c = 0 To n - 1
                If r.IsDBNull(c) Then Continue For
                Try
                    If types(c) Is GetType(Decimal) Then
                        Try
                            vals(c) = r.GetDecimal(c)
                        Catch
                            vals(c) = CDec(r.GetDouble(c))
                        End Try
                    Else
                        vals(c) = r.GetValue(c)
                        If TypeOf vals(c) Is DateOnly Then vals(c) = DirectCast(vals(c), DateOnly).ToDateTime(TimeOnly.MinValue)
                        If TypeOf vals(c) Is DateTime AndAlso CDate(vals(c)).Kind = DateTimeKind.Utc Then vals(c) = CDate(vals(c)).ToLocalTime()
                    End If
                Catch
                    vals(c) = Nothing
                End Try
            Next
            rows.Add(vals)
        End While
        W.ResultSet(colNames, types, rows, doneToken)
    End Sub
End Class
