''' <summary>Job 1: the start, through the form as the program joins it.</summary>
Public Class StartTests
    Public Sub BadLineNamesTheFieldAndEndsTheForm()
        Dim form = Open("| |" & IniPath & "|1|1||")
        Check(Messages.Count = 1 AndAlso Messages(0).StartsWith("Fehler: Parameter Verbindung ist falsch"), "the message naming the connection, got " & String.Join("/", Messages))
        Check(form.IsDisposed OrElse Not form.Visible, "the form is closed")
        Open("|" & Conn & "| |1|1||")
        Check(Messages(0).StartsWith("Fehler: Parameter WFP ini-Pfad ist falsch"), "the message naming the settings path")
    End Sub
End Class
