' Plays the report engine: creates TravelHelper, calls the member named by the first argument
' through ITravelUtilities with the formula's arguments, and prints the result.
' Example.exe FreeField A/B/C 2 prints B.
Module Program
    Sub Main(ByVal args As String())
        Dim helper As ITravelUtilities = New TravelHelper()
        Console.WriteLine(CallByName(helper, args(0), CallType.Method, args.Skip(1).ToArray()))
    End Sub
End Module
