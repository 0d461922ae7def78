Imports System.Reflection

''' <summary>
''' Runs every public parameterless Sub of the modules whose names end in "Tests", in file order,
''' printing each test's name and result, then "N passed, N failed". Exits 1 on any failure.
''' </summary>
Module TestRunner

    Public Function Main(ByVal args() As String) As Integer
        Dim passed As Integer = 0, failed As Integer = 0
        For Each t As Type In GetType(TestRunner).Assembly.GetTypes().Where(Function(x) x.Name.EndsWith("Tests")).OrderBy(Function(x) x.MetadataToken)
            For Each m As MethodInfo In t.GetMethods(BindingFlags.Public Or BindingFlags.Static Or BindingFlags.DeclaredOnly).Where(Function(x) x.GetParameters().Length = 0).OrderBy(Function(x) x.MetadataToken)
                Dim name As String = t.Name & "." & m.Name
                If args.Length > 0 AndAlso Not args.Any(Function(a) name.Contains(a)) Then Continue For
                Try
                    m.Invoke(Nothing, Nothing)
                    passed += 1
                    Console.WriteLine("PASS " & name)
                Catch ex As TargetInvocationException
                    failed += 1
                    Console.WriteLine("FAIL " & name & ": " & ex.InnerException.Message)
                Finally
                    Driver.CloseWizard()
                End Try
            Next
        Next
        Console.WriteLine(passed & " passed, " & failed & " failed")
        Return If(failed = 0, 0, 1)
    End Function

End Module
