Imports System.Reflection

''' <summary>
''' Runs every public parameterless Sub of the public classes named *Tests in this assembly, on
''' the main thread, one after the other, and prints "N passed, N failed".
''' </summary>
Public Module TestRunner
    ''' <summary>
    ''' An optional first argument runs only tests whose "Class.Method" contains it. The exit code
    ''' is 0 when nothing failed and 1 otherwise.
    ''' </summary>
    Public Function Main(args As String()) As Integer
        Dim passed = 0, failed = 0
        For Each t In GetType(TestRunner).Assembly.GetTypes().Where(Function(x) x.IsPublic AndAlso x.Name.EndsWith("Tests")).OrderBy(Function(x) x.Name)
            ' Instance plus DeclaredOnly leaves out shared and inherited methods, and only
            ' parameterless Subs are taken.
            For Each m In t.GetMethods(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly).Where(Function(x) x.GetParameters().Length = 0 AndAlso x.ReturnType Is GetType(Void))
                If args.Length > 0 AndAlso Not (t.Name & "." & m.Name).Contains(args(0)) Then Continue For
                Try
                    ' A new instance per test keeps instance fields from leaking between tests.
                    ' Invoke wraps any exception in TargetInvocationException, whose inner
                    ' exception is what gets reported.
                    m.Invoke(Activator.CreateInstance(t), Nothing)
                    passed += 1
                    Console.WriteLine("PASS " & t.Name & "." & m.Name)
                Catch ex As TargetInvocationException
                    failed += 1
                    Console.WriteLine("FAIL " & t.Name & "." & m.Name & ": " & ex.InnerException.ToString())
                End Try
            Next
        Next
        Console.WriteLine(passed & " passed, " & failed & " failed")
        Return If(failed = 0, 0, 1)
    End Function

    Public Sub Check(condition As Boolean, what As String)
        If Not condition Then Throw New Exception("expected: " & what)
    End Sub

    Public Sub Equal(expected As Object, actual As Object, Optional what As String = "")
        ' Object.Equals needs matching types as well as values, so an Integer 1 does not equal a
        ' Long 1.
        If Not Object.Equals(expected, actual) Then Throw New Exception(what & " expected <" & CStr(expected) & "> but was <" & CStr(actual) & ">")
    End Sub

    ''' <summary>The one seam: a Parameter object reads the process's command line, a test sets its line.</summary>
    Public Sub SetLine(param As Object, line As String)
        ' Writes both private fields the getters read, the text without outer pipes and its split
        ' fields, so a test line replaces the process's command line.
        Dim t = GetType(Parameter)
        Dim trimmed = line.Trim("|"c)
        t.GetField("strInteractionCommand", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(param, trimmed)
        t.GetField("arrCommand", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(param, Split(trimmed, "|"))
    End Sub

    Public Function NewParameter(line As String) As Parameter
        Dim p As New Parameter
        SetLine(p, line)
        Return p
    End Function

    ''' <summary>
    ''' Reads a public or private instance field by name; an unknown name makes GetField return
    ''' Nothing and the call fail.
    ''' </summary>
    Public Function FieldOf(owner As Object, name As String) As Object
        Return owner.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance).GetValue(owner)
    End Function
End Module
