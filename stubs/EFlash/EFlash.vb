' Stand-in for EFlash.exe, the terminal's flash utility (a device tool): it flashes nothing and
' reports the image it was asked to flash, on standard output and in EFlash.log in the working folder.
Module EFlash
    Sub Main(ByVal Args As String())
        Dim Report As String = "EFlash: flash asked with " & String.Join(" ", Args)
        Console.WriteLine(Report)
        IO.File.AppendAllText("EFlash.log", Report & Environment.NewLine)
    End Sub
End Module
