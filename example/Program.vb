' Example caller: Example.exe FILE [--tab N] [--no-group] [--brackets]
' prints the formatted PFT text of FILE.
Module Program

    Private WithEvents Parser As New PFTParser.pftparser

    Sub Main(ByVal args() As String)
        For i As Integer = 1 To args.Length - 1
            Select Case args(i)
                Case "--tab"
                    i = i + 1
                    Parser.Tabulation = CInt(args(i))
                Case "--no-group"
                    Parser.OneStringGroup = False
                Case "--brackets"
                    Parser.OpeningBrackets = True
            End Select
        Next
        Parser.Pft = IO.File.ReadAllText(args(0))
    End Sub

    Private Sub Parser_PftChange() Handles Parser.PftChange
        Console.Write(Parser.Pft)
    End Sub

End Module
