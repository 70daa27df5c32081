''' <summary>
''' Reads the program's command line, strips any leading and trailing "|" and splits the rest on "|"
''' into positional fields: connection string, ini path, access level, user id, document type and
''' document header id. Each accessor returns its field trimmed, or "" when the line has too few
''' fields. For example, "Data Source=s|C:\a.ini|5|12||34" gives ID_USER "12", BELEGART "" and
''' ID_Beleg_Kopf "34". CheckParameter returns 1, 2 or 3 for the first of the first three fields
''' that is empty. In every other case, including when no branch matches, it returns 0, because an
''' unassigned Integer function result is 0.
''' </summary>
Public Class Parameter
    Private strInteractionCommand As String = Command().Trim("|"c)
    Private arrCommand() As String = Split(strInteractionCommand, "|")

    Public Function SQL_ConnectionString() As String
        SQL_ConnectionString = Trim(arrCommand(0))
    End Function
    Public Function ini_Path() As String
        If UBound(arrCommand) < 1 Then
            ini_Path = ""
        Else
            ini_Path = Trim(arrCommand(1))
        End If
    End Function
    Public Function AccessLevel() As String
        If UBound(arrCommand) < 2 Then
            AccessLevel = ""
        Else
            AccessLevel = Trim(arrCommand(2))
        End If
    End Function
    Public Function ID_USER() As String
        If UBound(arrCommand) < 3 Then
            ID_USER = ""
        Else
            ID_USER = Trim(arrCommand(3))
        End If
    End Function
    Public Function BELEGART() As String
        If UBound(arrCommand) < 4 Then
            BELEGART = ""
        Else
            BELEGART = Trim(arrCommand(4))
        End If
    End Function
    Public Function ID_Beleg_Kopf() As String
        If UBound(arrCommand) < 5 Then
            ID_Beleg_Kopf = ""
        Else
            ID_Beleg_Kopf = Trim(arrCommand(5))
        End If
    End Function


    Public Function GetOriginalParam() As String
        GetOriginalParam = strInteractionCommand
    End Function

    Public Function CheckParameter() As Integer
        If Len(SQL_ConnectionString) = 0 Then
            CheckParameter = 1
            Exit Function
        ElseIf Len(ini_Path) = 0 Then
            CheckParameter = 2
            Exit Function
        ElseIf Len(AccessLevel) = 0 Then
            CheckParameter = 3
            Exit Function
        ElseIf Not IsNumeric(ID_USER()) Then
            CheckParameter = 0
            Exit Function
        ElseIf Len(BELEGART()) <> 0 Then
            CheckParameter = 0
            Exit Function
        ElseIf Not IsNumeric(ID_Beleg_Kopf()) Then
            CheckParameter = 0
            Exit Function
        End If

    End Function
End Class
