''' <summary>
''' Drives one scripted StoryGame run: prints story and cast, adds Sage, advances one phase, then
''' prints quest, random event, a fight and ciphertext.
''' </summary>
Module Program
    Sub Main()
        Dim game As New StoryGame()
        game.InitializeStory()
        game.IntroduceCharacters()
        game.AddCharacter("Sage")
        game.ProgressGameState()
        game.DisplayGameState()
        Console.Write(game.GenerateQuestDescription())
        game.GenerateRandomEvent()
        game.SimulateCharacterInteractions(40, 40)
        Console.WriteLine(game.EncryptCaesar("Meet at dawn", 3))
    End Sub
End Module
