' The calling program's part: prints the version, passes the optional list of formats, converts
' the file named first and prints the result.
Module Program
    Sub Main(args As String())
        Console.WriteLine(fMyVersion())
        If args.Length > 1 Then fVELTAZOSendTypesToConvert(args(1))
        Console.WriteLine(fKGBdealConvert(args(0)))
    End Sub
End Module
