Imports System.IO
Imports System.Text

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Output swaps the process-wide Console.Out, which is why the assembly turns off test
''' parallelization: a test printing while another redirects would mix their lines.
''' </summary>
Public Class StoryGameTests
    ''' <summary>
    ''' xUnit builds a new instance of the class for every test, so each test starts from a fresh
    ''' StoryGame in its default state.
    ''' </summary>
    Private ReadOnly game As New StoryGame()
    ''' <summary>
    ''' These are the only lines GenerateRandomEvent can print from the constructor's three
    ''' defaults, so tests can check a random pick by membership.
    ''' </summary>
    Private Shared ReadOnly DefaultEvents As String() = {"Random Event: A sudden storm appears",
        "Random Event: A mysterious stranger offers help", "Random Event: The ground shakes violently"}

    ' Runs a call and returns the lines it wrote to the console.
    Private Shared Function Output(action As Action) As String()
        Dim original = Console.Out
        Dim writer As New StringWriter()
        Console.SetOut(writer)
        Try
            ' Finally restores the original writer even when the action throws, so later tests do
            ' not keep writing into this buffer.
            action()
        Finally
            Console.SetOut(original)
        End Try
        ' Every WriteLine ends with a newline, so the split leaves one empty trailing element,
        ' which is dropped. A call that prints nothing gives an empty array, text after the last
        ' newline is lost, and blank lines in the middle are kept.
        Dim lines = writer.ToString().Split({Environment.NewLine}, StringSplitOptions.None)
        Return lines.Take(lines.Length - 1).ToArray()
    End Function

    <Fact>
    Public Sub SetUpListsDefaultsAndPutsThePhaseBack()
        ' Advancing to Conflict first lets the test show that InitializeStory sets the phase back
        ' to Introduction.
        game.ProgressGameState()
        Assert.Equal({"Initializing the story...", "Hero: A brave adventurer", "Villain: An evil sorcerer",
                      "Location: A dark forest", "Quest: Retrieve the lost artifact", "Story initialized successfully."},
                     Output(AddressOf game.InitializeStory))
        Assert.Equal({"Current Game State: Introduction"}, Output(AddressOf game.DisplayGameState))
        Assert.Equal({"Introducing characters...", "Character: Hero", "Character: Villain", "Character: Mentor", "Character: Ally"},
                     Output(AddressOf game.IntroduceCharacters))
    End Sub

    <Fact>
    Public Sub StoryProgressesThroughItsPhasesAndEnds()
        ' A fresh game is in Introduction, so the story has not ended yet.
        Assert.False(game.HasStoryEnded())
        Assert.Equal({"The story progresses to the Conflict phase.", "The story progresses to the Resolution phase.",
                      "The story has reached its conclusion."},
                     Output(Sub()
                                ' Three calls cover both transitions and then the final branch,
                                ' which only prints and leaves the phase at Resolution.
                                game.ProgressGameState()
                                game.ProgressGameState()
                                game.ProgressGameState()
                            End Sub))
        Assert.True(game.HasStoryEnded())
        Assert.Equal({"Current Game State: Resolution"}, Output(AddressOf game.DisplayGameState))
    End Sub

    <Fact>
    Public Sub CharactersAreAddedOnceCountedAndPicked()
        Assert.Equal({"Character 'Sage' added successfully.", "Character 'Sage' already exists."},
                     Output(Sub()
                                game.AddCharacter("Sage")
                                game.AddCharacter("Sage")
                            End Sub))
        ' The second add took the duplicate branch, so the count goes from four defaults to five
        ' rather than six.
        Assert.Equal(5, game.CountCharacters())
        Assert.Contains(game.GenerateRandomCharacter(), {"Hero", "Villain", "Mentor", "Ally", "Sage"})
    End Sub

    <Fact>
    Public Sub StoryElementsChangeOnlyWhenKnownAndFeedTheQuest()
        Assert.Equal({"Story element 'Hero' updated to 'A wise knight'.", "Story element 'Dragon' does not exist."},
                     Output(Sub()
                                ' Dragon is not a default key, so it is reported rather than
                                ' added, and GetStoryElement then returns its not-found text
                                ' instead of throwing.
                                game.ModifyStoryElement("Hero", "A wise knight")
                                game.ModifyStoryElement("Dragon", "A red dragon")
                            End Sub))
        Assert.Equal("A wise knight", game.GetStoryElement("Hero"))
        Assert.Equal("Element 'Dragon' not found.", game.GetStoryElement("Dragon"))
        ' AppendLine writes Environment.NewLine, which is normalized to CRLF so the expected text
        ' holds on any platform.
        Assert.Equal("Quest Details:" & vbCrLf & "Hero: A wise knight" & vbCrLf & "Villain: An evil sorcerer" & vbCrLf &
                     "Location: A dark forest" & vbCrLf & "Objective: Retrieve the lost artifact" & vbCrLf,
                     game.GenerateQuestDescription().Replace(Environment.NewLine, vbCrLf))
    End Sub

    <Fact>
    Public Sub ResetRestoresTheDefaultState()
        ' Changes the quest, the cast and the phase so the reset has something to undo in each.
        game.ModifyStoryElement("Quest", "Slay the dragon")
        game.AddCharacter("Sage")
        game.ProgressGameState()
        Assert.Equal({"Game reset successfully."}, Output(AddressOf game.ResetGame))
        ' Comparing with a fresh instance rather than fixed text keeps this check in step with the
        ' constructor's defaults.
        Assert.Equal(New StoryGame().GenerateQuestDescription(), game.GenerateQuestDescription())
        Assert.Equal(4, game.CountCharacters())
        Assert.Equal({"Current Game State: Introduction"}, Output(AddressOf game.DisplayGameState))
        ' Events, their impacts and the character pool must also be back to the defaults, so Sage
        ' can no longer be picked.
        Assert.Contains(Output(AddressOf game.GenerateRandomEvent)(0), DefaultEvents)
        Assert.Equal("The earthquake reveals a hidden cave.", game.SimulateEventImpact(2))
        Assert.Contains(game.GenerateRandomCharacter(), {"Hero", "Villain", "Mentor", "Ally"})
    End Sub

    <Fact>
    Public Sub SaveWritesPhaseElementsAndCharacters()
        ' GetTempFileName creates an empty file, SaveGameState overwrites it and Finally deletes
        ' it.
        Dim path = IO.Path.GetTempFileName()
        Try
            Assert.Equal({$"Game state saved to {path}."}, Output(Sub() game.SaveGameState(path)))
            ' Random events do not appear, and characters are bare names, one per line, after the
            ' Characters header.
            Assert.Equal({"GameState: Introduction", "Story Elements:", "Hero: A brave adventurer", "Villain: An evil sorcerer",
                          "Location: A dark forest", "Quest: Retrieve the lost artifact", "Characters:", "Hero", "Villain", "Mentor", "Ally"},
                         File.ReadAllLines(path))
        Finally
            File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub EventsArePickedAndTheirImpactLookedUp()
        Assert.Contains(Output(AddressOf game.GenerateRandomEvent)(0), DefaultEvents)
        Assert.Equal("The storm delays the hero's journey.", game.SimulateEventImpact(0))
        Assert.Equal("The stranger provides a valuable clue.", game.SimulateEventImpact(1))
        ' Indices -1 and 3 sit just outside the three events on each side, so both bounds are
        ' checked.
        Assert.Equal("Invalid event index.", game.SimulateEventImpact(-1))
        Assert.Equal("Invalid event index.", game.SimulateEventImpact(3))
    End Sub

    <Fact>
    Public Sub BattleOutcomeFollowsPower()
        Assert.Equal("The hero triumphs!", game.SimulateBattle(5, 3))
        Assert.Equal("The villain prevails!", game.SimulateBattle(3, 5))
        ' Equal powers reach the stalemate branch.
        Assert.Equal("The battle ends in a stalemate.", game.SimulateBattle(4, 4))
    End Sub

    <Fact>
    Public Sub FightRunsUntilOneSideFalls()
        ' In each round the hero hits first and the villain answers only if still alive.
        Dim lines = Output(Sub() game.SimulateCharacterInteractions(30, 30))
        Assert.Contains(lines.Last(), {"Hero wins!", "Villain triumphs!"})
        Assert.StartsWith("Hero attacks! Villain loses ", lines(0))
        ' The line before the result is the final blow. It ends with Villain Health: 0 exactly
        ' when the hero wins, because the display clamps negatives to 0, while a villain win ends
        ' on a Hero Health line.
        Assert.Equal(lines.Last() = "Hero wins!", lines(lines.Length - 2).EndsWith("Villain Health: 0"))
        ' A first hit that finishes the villain leaves no retaliation; no rounds run when a side starts fallen.
        Assert.Equal(2, Output(Sub() game.SimulateCharacterInteractions(10, 1)).Length)
        ' A hero health of 0 fails heroHealth > 0, so the single line is the villain's win even
        ' though no blow was struck.
        Assert.Equal({"Villain triumphs!"}, Output(Sub() game.SimulateCharacterInteractions(0, 10)))
    End Sub

    <Fact>
    Public Sub VoicesFollowMoodBehaviourAndMorale()
        Assert.Equal("Ana smiles warmly and says, 'The journey is worth every step!'", game.GenerateDialogue("Ana", "happy"))
        ' Mood keys match case-sensitively, so Happy falls back to silence.
        Assert.Equal("Ana remains silent.", game.GenerateDialogue("Ana", "Happy"))
        Assert.Equal({"Bob draws their weapon and prepares to attack!", "Bob is standing around, looking bored."},
                     Output(Sub()
                                game.SimulateNpcBehavior("Bob", "hostile")
                                ' An unknown behaviour runs the idle action.
                                game.SimulateNpcBehavior("Bob", "asleep")
                            End Sub))
        ' Cook has no action and is skipped, leaving Leader and Scout in list order.
        Assert.Equal({"Leader assesses morale at 7.", "Scout reports back cautiously at morale 7."},
                     Output(Sub() game.SimulateUnitMorale(New List(Of String) From {"Leader", "Cook", "Scout"}, 7)))
    End Sub

    <Fact>
    Public Sub TextIsTransformedEncodedAndParsed()
        Assert.Equal("THE_DARK_FOREST", game.ConvertToUpperCase("the dark forest"))
        ' Every character shifts by one, the space included, and code 32 plus 1 gives '!'.
        Assert.Equal("bcd!", game.EncryptCaesar("abc ", 1))
        ' Shifting by -3 restores the text exactly because no wrapping takes place.
        Assert.Equal("Meet at dawn", game.EncryptCaesar(game.EncryptCaesar("Meet at dawn", 3), -3))
        ' The UTF-8 bytes 72 and 105 of Hi encode in Base64 as SGk=.
        Assert.Equal("SGk=", game.EncodeCharacterData(Encoding.UTF8.GetBytes("Hi")))
        ' The plain line has no brackets and is skipped, \s* allows the missing space after
        ' [Age]:, and the repeated Name keeps its last value Eve, so two pairs remain.
        Dim pairs = game.ParseKeyValuePairs("[Name]: Ana" & vbLf & "plain line" & vbLf & "[Age]:30" & vbLf & "[Name]: Eve")
        Assert.Equal(2, pairs.Count)
        Assert.Equal("Eve", pairs("Name"))
        Assert.Equal("30", pairs("Age"))
    End Sub

    <Fact>
    Public Sub MapsRenderAndPathsAreShortest()
        ' Walls fall where both row and column are even, and the player at (1,1) takes a cell that
        ' would otherwise be a dot.
        Assert.Equal({"#.#", ".P.", "#.#"}, Output(Sub() game.CreateSimpleMap(3, 3, Tuple.Create(1, 1))))
        ' At (0,0) the player marker is drawn in place of the wall.
        Assert.Equal({"P.#"}, Output(Sub() game.CreateSimpleMap(3, 1, Tuple.Create(0, 0))))
        ' Value 9 has no case and renders as '?', while 0 renders as a space.
        Assert.Equal({"#P ", "T ?"}, Output(Sub() game.RenderGridMap(New Integer(,) {{1, 2, 0}, {3, 0, 9}})))
        Dim path = game.FindPath(Tuple.Create(0, 0), Tuple.Create(2, 3))
        ' From (0,0) to (2,3) the Manhattan distance is 5, so a shortest path has 5 steps and 6
        ' cells, both ends included.
        Assert.Equal(6, path.Count)
        Assert.Equal(Tuple.Create(0, 0), path.First())
        Assert.Equal(Tuple.Create(2, 3), path.Last())
        ' Each pair of consecutive cells must differ by exactly one orthogonal step.
        For i As Integer = 1 To path.Count - 1
            Assert.Equal(1, Math.Abs(path(i).Item1 - path(i - 1).Item1) + Math.Abs(path(i).Item2 - path(i - 1).Item2))
        Next
    End Sub

    <Fact>
    Public Sub StoriesNestAndQuestStagesMoveOn()
        Dim story = game.GenerateRandomizedStory(2, "the tower")
        Assert.Contains("the tower", story)
        ' Each of the two nested templates ends in one period and the input has none, so splitting
        ' on '.' gives three parts.
        Assert.Equal(2, story.Split("."c).Length - 1)
        Assert.Equal("the tower", game.GenerateRandomizedStory(0, "the tower"))
        ' Rolls that land in Conflict's own band fall through to Climax, so the current stage is
        ' never returned and 20 tries see only the other three.
        For i As Integer = 1 To 20
            Assert.Contains(game.GenerateRandomQuestStage("Conflict"), {"Introduction", "Climax", "Resolution"})
        Next
    End Sub

    <Fact>
    Public Sub TimePassesDayByDayAndHourByHour()
        Dim weather = Output(Sub() game.SimulateWeatherEffects(3))
        ' Each day prints a header and that weather's action line, so 3 days give 6 lines.
        Assert.Equal(6, weather.Length)
        ' Day 1 always starts Sunny, and later days are random, so only the prefix of the day 3
        ' header is checked.
        Assert.Equal({"Day 1: Current Weather - Sunny", "The sun shines brightly overhead."}, weather.Take(2).ToArray())
        Assert.StartsWith("Day 3: Current Weather - ", weather(4))
        ' Hour 0 lies outside the 1-based loop, and each hour ends with a blank line, which Output
        ' keeps.
        Assert.Equal({"Hour 1:", "- Wake up", "", "Hour 2:", ""},
                     Output(Sub() game.SimulateHourlySchedule(2, New Dictionary(Of Integer, String) From {{0, "Never shown"}, {1, "Wake up"}})))
    End Sub

    <Fact>
    Public Sub WeatherAnimationShowsFramesInTurn()
        ' Frames index i Mod 3 starting at i = 1, so three Snow frames show the middle, the last
        ' and then the first pattern.
        Assert.Equal({"**", "***", "*"}, Output(Sub() game.AnimateWeather("Snow", 3)))
        ' An unknown type falls back to Rain, and a single frame shows its index 1 pattern.
        Assert.Equal({"...."}, Output(Sub() game.AnimateWeather("Fog", 1)))
    End Sub

    <Fact>
    Public Sub GatheringPrintsEachDaysGain()
        Dim resources As New Dictionary(Of String, Integer) From {{"Wood", 10}}
        Dim lines = Output(Sub() game.SimulateResourceGathering(resources, 3))
        ' Each line holds its gain between '+' and the closing parenthesis.
        Dim gains = lines.Select(Function(l) CInt(l.Split("+"c)(1).TrimEnd(")"c))).ToArray()
        Assert.Equal(3, gains.Length)
        ' Next(1, 5) excludes 5, so each gain is 1 to 4.
        Assert.All(gains, Sub(g) Assert.InRange(g, 1, 4))
        ' The caller's dictionary is updated in place, so its value grows by the sum of the
        ' printed gains.
        Assert.Equal(10 + gains.Sum(), resources("Wood"))
        Assert.StartsWith("Day 3: Gathered Wood (+", lines(2))
    End Sub

    <Fact>
    Public Sub HelpersFilterChooseLevelAndLaunch()
        ' Only items starting with S pass, and they stay in inventory order.
        Assert.Equal({"Filtered Inventory:", "- Sword", "- Shield"},
                     Output(Sub() game.FilterInventory(New List(Of String) From {"Sword", "Potion", "Shield"}, Function(item) item.StartsWith("S"))))
        Dim choose = game.CreateChoiceSelector({"Fight", "Flee"})
        Assert.Equal("Flee", choose(1))
        ' Index 2 is one past the end and -1 is one before the start, so both give the fallback
        ' text.
        Assert.Equal("Invalid choice.", choose(2))
        Assert.Equal("Invalid choice.", choose(-1))
        Dim stats = game.CreateCharacter("Ana", 3)
        ' CreateCharacter returns Object, so these member reads are late-bound and need Option
        ' Strict Off.
        Assert.Equal({300, 150, 30, 24}, {stats.Experience, stats.Strength, stats.Defense, stats.Speed})
        Dim flight = game.SimulateProjectileMotion(10, 30, 9.8)
        ' Range is 100 * sin 60° / 9.8, about 8.84, and height is 100 * 0.25 / 19.6, about 1.28.
        ' The last argument compares to 2 decimal places.
        Assert.Equal(8.84, flight.Range, 2)
        Assert.Equal(1.28, flight.Height, 2)
        Assert.Equal(1.02, flight.TimeOfFlight, 2)
    End Sub
End Class
