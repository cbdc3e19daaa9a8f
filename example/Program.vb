Module Program
    Sub Main()
        Dim game As New StoryGame()
        game.Da5e2F()
        game.Kx8z1E()
        game.Rm38Tx("Sage")
        game.t7WBa1()
        game.p5LEd3()
        Console.Write(game.a9EHe45P())
        game.Wq74Db()
        game.y1W4Eka5(40, 40)
        Console.WriteLine(game.Eg85CdKw("Meet at dawn", 3))
    End Sub
End Module
