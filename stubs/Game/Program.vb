' Stand-in for the game: reads the player's actions, a line each, from standard input, and prints
' what each showed. The argument "chinese" sets the game language to Chinese.
Imports GTA

Module Program
    Sub Main(args As String())
        Dim game As New Commands(If(args.Contains("chinese"), Language.Chinese, Language.American))
        Dim line As String = Console.ReadLine()
        Do Until line Is Nothing
            If Console.IsInputRedirected Then Console.WriteLine("> " & line)
            Dim output As String
            Try
                output = game.Run(line)
            Catch ex As Exception
                output = "Cannot do that: " & ex.Message & Environment.NewLine
            End Try
            If output Is Nothing Then Exit Do
            Console.Write(output)
            line = Console.ReadLine()
        Loop
        ' Ends the scripts' threads without raising anything in them.
        Environment.Exit(0)
    End Sub
End Module
