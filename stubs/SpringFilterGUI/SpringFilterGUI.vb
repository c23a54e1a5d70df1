' Stand-in for SpringFilterGUI.exe, the separate desktop program that shows the links CSV which
' sapRunner writes. That viewer cannot be had here and is not rebuilt: this plain console program
' reads the CSV named by its first argument and prints one line about it and its other arguments.
Module SpringFilterGUI

    Sub Main(args As String())
        Dim lines = IO.File.ReadAllLines(args(0))
        Console.WriteLine("SpringFilterGUI stand-in: " & args(0) & ": " & lines(0).Split(";"c).Length & " column titles, " & (lines.Length - 1) & " data rows; arguments: " & String.Join(" ", args.Skip(1)))
    End Sub

End Module
