''' <summary>
''' Stand-in for the licence-check program that Form1.FinishUp starts. The real check asks the
''' publisher's serial service, which is not here, so this stand-in always refuses: it exits with
''' 0, and only exit code 1 lets the program go on.
''' </summary>
Module LicenceCheck
    Function Main() As Integer
        Console.WriteLine("Licence check stand-in: no serial service here, the licence is refused.")
        Return 0
    End Function
End Module
