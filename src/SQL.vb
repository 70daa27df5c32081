' Builds a SQL Server connection string from the first command-line field, keeping only recognised
' keys, and shares one open connection across all SQL objects. Execute fills a DataSet from a
' query, and ExecuteCommand runs a prepared command without results. In both, database errors are
' shown in a message box and not rethrown, so callers get an empty or partly filled DataSet or no
' sign of failure. Failures to open the connection happen in Instance, outside those Try blocks,
' and do propagate.
Imports System.Data.SqlClient

Public Class SQL
    ''' <summary>
    ''' Each SQL object gets its own Parameter, which splits the command line again.
    ''' </summary>
    Dim param As New Parameter
    ''' <summary>
    ''' Shared, so all SQL objects use one connection. It is opened on the first Instance call and
    ''' kept open; a connection that failed to open or was closed is replaced on the next call.
    ''' </summary>
    Private Shared myConnection As Object = Nothing

    Public Function Instance() As SqlConnection
        ' The field is typed Object, so State is read late-bound.
        If myConnection Is Nothing OrElse myConnection.State <> ConnectionState.Open Then
            myConnection = New SqlClient.SqlConnection(GetSqlconn())
            myConnection.Open()
        End If

        Instance = myConnection
    End Function

    ''' <summary>
    ''' Creates the connection string and returns it
    ''' </summary>
    ''' <returns>connection string</returns>
    Public Function GetSqlconn()
        Dim ConnParam = param.SQL_ConnectionString
        Dim i As Integer
        Dim s_Connection As String = ""

        ' remove " from connection string
        ConnParam = ConnParam.Replace(ControlChars.Quote, "")

        ' Keys are matched by case-insensitive prefix, and unrecognised keys are dropped. For
        ' example, "Data Source=s; Initial Catalog=db; Password = x; Foo=1" becomes "Data
        ' Source=s;Initial Catalog=db;Password=x" before the suffix is added.
        Dim arrConnParam() = Split(ConnParam, ";")

        For i = 0 To UBound(arrConnParam)
            arrConnParam(i) = Trim(arrConnParam(i))
            If UCase(Left(arrConnParam(i), 15)) = UCase("Initial Catalog") Then
                s_Connection = s_Connection & IIf(s_Connection = "", "", ";") & arrConnParam(i)
            ElseIf UCase(Left(arrConnParam(i), 11)) = UCase("Data Source") Then
                s_Connection = s_Connection & IIf(s_Connection = "", "", ";") & arrConnParam(i)
            ElseIf UCase(Left(arrConnParam(i), 7)) = UCase("User ID") Then
                s_Connection = s_Connection & IIf(s_Connection = "", "", ";") & arrConnParam(i)
            ElseIf UCase(Left(arrConnParam(i), 8)) = UCase("Password") Then
                s_Connection = s_Connection & IIf(s_Connection = "", "", ";") & "Password=" & Trim(Mid(arrConnParam(i), InStr(arrConnParam(i), "=") + 1))
            ElseIf UCase(Left(arrConnParam(i), 19)) = UCase("Integrated Security") Then
                ' Integrated Security=True, Yes or SSPI becomes Trusted_Connection=Yes; False or No
                ' keeps the SQL login.
                Select Case UCase(Trim(Mid(arrConnParam(i), InStr(arrConnParam(i), "=") + 1)))
                    Case "TRUE", "YES", "SSPI"
                        s_Connection = s_Connection & IIf(s_Connection = "", "", ";") & "Trusted_Connection=Yes"
                End Select
            ElseIf UCase(Left(arrConnParam(i), 21)) = UCase("Persist Security Info") Then
                s_Connection = s_Connection & IIf(s_Connection = "", "", ";") & arrConnParam(i)
            End If

        Next

        ' If no key matched, the result starts with ";". A timeout of 0 makes opening wait without
        ' limit.
        s_Connection &= ";MultipleActiveResultSets=True;Connection Timeout=0"
        GetSqlconn = s_Connection
    End Function
    Public Function Execute(ByVal SQL_Statement As String) As DataSet
        Dim myDataSet As New DataSet
        Dim adapter As New SqlDataAdapter

        ' Instance is called here, so the connection is opened before the Try.
        adapter.SelectCommand = New SqlCommand(SQL_Statement, Instance)

        Try
            adapter.Fill(myDataSet)
        Catch ex As Exception
            Call MsgBox(ex.Message)
        End Try

        Execute = myDataSet

    End Function

    Public Sub ExecuteCommand(ByVal command As SqlCommand)
        command.Connection = Instance

        Try
            command.ExecuteNonQuery()
        Catch ex As Exception
            Call MsgBox(ex.Message)
        End Try

    End Sub
    Public Function GetDBName()
        Dim s_InitialCatalog As String = ""
        Dim ConnParam = param.SQL_ConnectionString
        Dim arrConnParam() = Split(ConnParam, ";")
        For i = 0 To UBound(arrConnParam)
            arrConnParam(i) = Trim(arrConnParam(i))
            If UCase(Left(arrConnParam(i), 15)) = UCase("Initial Catalog") Then
                ' The value is everything after the first "=". Unlike GetSqlconn, this keeps
                ' quotes and spaces, so "Initial Catalog=db" gives "db". Only the first match is
                ' used.
                s_InitialCatalog = Mid(arrConnParam(i), InStr(arrConnParam(i), "=") + 1, Len(arrConnParam(i)) - InStr(arrConnParam(i), "="))
                Exit For
            End If
        Next

        GetDBName = s_InitialCatalog

    End Function
End Class
