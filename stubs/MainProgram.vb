' Stand-in for the main program that the updater starts: it only shows that it was started.
Module MainProgram
    Sub Main()
        System.Console.WriteLine("Main program started")
    End Sub
End Module
