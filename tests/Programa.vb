Imports norbeno

''' <summary>
''' Run as a program by the tests that need what only a program has (an entry assembly):
''' "Tests.exe findtype name" prints the full name of the type Rutinas.FindType finds, or its error.
''' </summary>
Module Programa
    Sub Main(args As String())
        Try
            Console.WriteLine(Rutinas.FindType(args(1)).FullName)
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub
End Module
