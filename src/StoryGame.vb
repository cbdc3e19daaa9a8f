' A console story sandbox: each instance holds mutable story state (an element dictionary, a
' character list, a phase string and an event list). The constructor sets up that state, and the
' instance methods read or change it, printing results or returning strings. The phase moves only
' through ProgressGameState, from Introduction to Conflict to Resolution; DisplayGameState and
' HasStoryEnded read it, and ResetGame rebuilds all four fields from a fresh instance. The
' remaining methods work only on their parameters: battle, weather and resource simulations, a
' grid path search, a weighted stage picker, map rendering and small text helpers.
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

Public Class StoryGame
    ' Story initialization
    Private _storyElements As Dictionary(Of String, String)
    ''' <summary>
    ''' Duplicates are kept out only by AddCharacter's Contains check, which compares strings
    ''' case-sensitively, so "Hero" and "hero" can both be present.
    ''' </summary>
    Private _characters As List(Of String)
    ''' <summary>
    ''' Compared by exact string in ProgressGameState and HasStoryEnded, so any other spelling would
    ''' stop the phase from advancing.
    ''' </summary>
    Private _gameState As String
    ''' <summary>
    ''' Position matters: SimulateEventImpact maps indexes 0, 1 and 2 to impacts that match these
    ''' texts in this order.
    ''' </summary>
    Private _randomEvents As List(Of String)
    Friend Shared Kotie As Integer = 0
    Friend Shared lporemao As Integer = 48

    ''' <summary>
    ''' Only the phase goes back to Introduction; edited elements and added characters stay as they
    ''' are and are printed as they now stand.
    ''' </summary>
    Public Sub InitializeStory()
        Console.WriteLine("Initializing the story...")
        _gameState = "Introduction"
        For Each element In _storyElements
            Console.WriteLine($"{element.Key}: {element.Value}")
        Next
        Console.WriteLine("Story initialized successfully.")
    End Sub

    ' Constructor with all initializations
    Public Sub New()
        _storyElements = New Dictionary(Of String, String) From {
            {"Hero", "A brave adventurer"},
            {"Villain", "An evil sorcerer"},
            {"Location", "A dark forest"},
            {"Quest", "Retrieve the lost artifact"}
        }
        _characters = New List(Of String) From {"Hero", "Villain", "Mentor", "Ally"}
        _gameState = "Introduction"
        _randomEvents = New List(Of String) From {
            "A sudden storm appears",
            "A mysterious stranger offers help",
            "The ground shakes violently"
        }
    End Sub

    ' Random event generator
    Public Sub GenerateRandomEvent()
        Dim random As New Random()
        ' Next(n) gives 0 to n-1.
        Dim index As Integer = random.Next(_randomEvents.Count)
        Console.WriteLine($"Random Event: {_randomEvents(index)}")
    End Sub

    ' Character introduction
    Public Sub IntroduceCharacters()
        Console.WriteLine("Introducing characters...")
        For Each character In _characters
            Console.WriteLine($"Character: {character}")
        Next
    End Sub

    ' Game state progression
    Public Sub ProgressGameState()
        ' A state other than these two leaves the value unchanged, so repeated calls at Resolution
        ' only print the conclusion line again.
        If _gameState = "Introduction" Then
            _gameState = "Conflict"
            Console.WriteLine("The story progresses to the Conflict phase.")
        ElseIf _gameState = "Conflict" Then
            _gameState = "Resolution"
            Console.WriteLine("The story progresses to the Resolution phase.")
        Else
            Console.WriteLine("The story has reached its conclusion.")
        End If
    End Sub

    ' Display current game state
    Public Sub DisplayGameState()
        Console.WriteLine($"Current Game State: {_gameState}")
    End Sub

    ' Add a character
    Public Sub AddCharacter(characterName As String)
        If Not _characters.Contains(characterName) Then
            _characters.Add(characterName)
            Console.WriteLine($"Character '{characterName}' added successfully.")
        Else
            Console.WriteLine($"Character '{characterName}' already exists.")
        End If
    End Sub

    ' Modify story element
    Public Sub ModifyStoryElement(elementKey As String, newValue As String)
        ' ContainsKey throws ArgumentNullException for a Nothing key, so this method never reaches
        ' its "does not exist" message in that case.
        If _storyElements.ContainsKey(elementKey) Then
            _storyElements(elementKey) = newValue
            Console.WriteLine($"Story element '{elementKey}' updated to '{newValue}'.")
        Else
            Console.WriteLine($"Story element '{elementKey}' does not exist.")
        End If
    End Sub

    ' Reset game to default state
    Public Sub ResetGame()
        ' The defaults are the constructor's, taken from a new instance.
        Dim defaults As New StoryGame()
        ' The temporary instance is dropped after this, so the collections taken from it are held
        ' by this object alone.
        _gameState = defaults._gameState
        _storyElements = defaults._storyElements
        _characters = defaults._characters
        _randomEvents = defaults._randomEvents
        Console.WriteLine("Game reset successfully.")
    End Sub

    ' Save game state to file
    Public Sub SaveGameState(filePath As String)
        ' With the default state the text reads "GameState: Introduction", "Story Elements:", four
        ' "Key: Value" lines, "Characters:", then one name per line.
        Dim sb As New StringBuilder()

        ' Serialize game state
        sb.AppendLine($"GameState: {_gameState}")
        sb.AppendLine("Story Elements:")
        For Each element In _storyElements
            sb.AppendLine($"{element.Key}: {element.Value}")
        Next

        sb.AppendLine("Characters:")
        For Each character In _characters
            ' These "Key: Value" lines carry no brackets, so ParseKeyValuePairs does not read them back.
            ' Random events are not written.
            sb.AppendLine(character)
        Next

        ' Write to file
        File.WriteAllText(filePath, sb.ToString())
        ' File.WriteAllText replaces any existing file and throws on a bad path or I/O failure, in
        ' which case this message is not printed.
        Console.WriteLine($"Game state saved to {filePath}.")
    End Sub

    ' Generate a random character
    Public Function GenerateRandomCharacter() As String
        Dim random As New Random()
        ' No method removes characters, so the list keeps at least the four defaults and the index
        ' from Next(Count) is always valid.
        Dim index As Integer = random.Next(_characters.Count)

        Return _characters(index)
    End Function


    ' Simulate a battle
    Public Function SimulateBattle(heroPower As Integer, villainPower As Integer) As String
        ' Only the order of the two values matters, not the margin: 10 against 9 and 100 against 1
        ' both give the hero's win, and equal values give the stalemate.
        If heroPower > villainPower Then
            Return "The hero triumphs!"
        ElseIf heroPower < villainPower Then
            Return "The villain prevails!"
        Else
            Return "The battle ends in a stalemate."
        End If
    End Function

    ' Convert text to uppercase
    Public Function ConvertToUpperCase(text As String) As String
        ' Example: "dark forest" becomes "DARK_FOREST"; ToUpper follows the current culture's
        ' casing rules.
        Return text.ToUpper().Replace(" ", "_")
    End Function

    ' Check if story has ended
    Public Function HasStoryEnded() As Boolean
        ' ProgressGameState stops advancing at "Resolution", so once true this stays true until a reset.
        Return _gameState = "Resolution"
    End Function

    ' Count total characters
    Public Function CountCharacters() As Integer
        Return _characters.Count
    End Function

    ' Get story element by key
    Public Function GetStoryElement(elementKey As String) As String
        ' A missing key returns a message such as "Element 'Mentor' not found." through the same
        ' return value as real element text.
        If _storyElements.ContainsKey(elementKey) Then
            Return _storyElements(elementKey)
        Else
            Return $"Element '{elementKey}' not found."
        End If
    End Function

    ' Generate a quest description
    Public Function GenerateQuestDescription() As String
        ' AppendLine adds a line break after every line, so the returned text ends with a trailing
        ' newline.
        Dim sb As New StringBuilder()
        sb.AppendLine("Quest Details:")
        ' ModifyStoryElement only updates existing keys and a reset restores them, so these keys always exist.
        sb.AppendLine($"Hero: {_storyElements("Hero")}")
        sb.AppendLine($"Villain: {_storyElements("Villain")}")
        sb.AppendLine($"Location: {_storyElements("Location")}")
        sb.AppendLine($"Objective: {_storyElements("Quest")}")

        Return sb.ToString()
    End Function

    ' Simulate a random event's impact
    Public Function SimulateEventImpact(eventIndex As Integer) As String
        ' The bound is the event count, three after construction or reset: 1 gives the clue text,
        ' while -1 or 3 give "Invalid event index.".
        If eventIndex >= 0 AndAlso eventIndex < _randomEvents.Count Then
            Dim impact As String = ""

            Select Case eventIndex
                Case 0
                    impact = "The storm delays the hero's journey."
                Case 1
                    impact = "The stranger provides a valuable clue."
                Case 2
                    impact = "The earthquake reveals a hidden cave."
                Case Else
                    impact = "Unknown impact."
            End Select

            Return impact
        Else
            Return "Invalid event index."
        End If
    End Function

    ' Generate a character dialogue
    Public Function GenerateDialogue(characterName As String, mood As String) As String
        ' The dictionary is rebuilt on each call so every line embeds this call's name; the mood
        ' keys are lowercase.
        Dim dialogues As New Dictionary(Of String, String) From {
            {"happy", $"{characterName} smiles warmly and says, 'The journey is worth every step!'"},
            {"angry", $"{characterName} clenches their fists and growls, 'This betrayal will not go unpunished!'"},
            {"sad", $"{characterName} sighs deeply and mutters, 'I fear we may never succeed...'"},
            {"neutral", $"{characterName} looks around and remarks, 'The path ahead is unclear.'"}
        }

        ' Keys are case-sensitive, so ("Ally", "Happy") falls through to "Ally remains silent.".
        Return If(dialogues.ContainsKey(mood), dialogues(mood), $"{characterName} remains silent.")
    End Function


    ' Simulate character interactions
    Public Sub SimulateCharacterInteractions(heroHealth As Integer, villainHealth As Integer)
        ' The health values are ByVal copies, so the caller's variables are not changed.
        Dim random As New Random()
        Dim log As New List(Of String)

        ' If either value starts at zero or below, no round runs and the outcome depends only on
        ' heroHealth: hero 10 with villain 0 gives "Hero wins!", and hero 0 gives "Villain
        ' triumphs!" even when the villain is also at 0.
        While heroHealth > 0 AndAlso villainHealth > 0
            ' Next(5, 15) yields 5 to 14 inclusive; the villain's damage is drawn every round,
            ' even in rounds where it is not applied.
            Dim heroDamage As Integer = random.Next(5, 15)
            Dim villainDamage As Integer = random.Next(5, 15)

            ' The hero always strikes first and the villain strikes back only if still alive, so
            ' the hero cannot fall in a round where the villain does. Math.Max only clamps the
            ' printed value; the variable itself can go negative.
            villainHealth -= heroDamage
            log.Add($"Hero attacks! Villain loses {heroDamage} health. Villain Health: {Math.Max(villainHealth, 0)}")

            If villainHealth > 0 Then
                heroHealth -= villainDamage
                log.Add($"Villain retaliates! Hero loses {villainDamage} health. Hero Health: {Math.Max(heroHealth, 0)}")
            End If
        End While

        ' Example: hero 20 and villain 12, the hero hits for 13, so the villain drops to -1, no
        ' retaliation happens and the hero wins.
        Dim result As String = If(heroHealth > 0, "Hero wins!", "Villain triumphs!")
        log.Add(result)

        ' The log is printed only after the fight ends, all at once.
        For Each entry In log
            Console.WriteLine(entry)
        Next
    End Sub

    ' Parse a string into key-value pairs
    Public Function ParseKeyValuePairs(input As String) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)

        ' Group 1 lazily takes the text between a '[' and the next ']', and group 2 takes the rest
        ' of the line after the colon. Because \s* also matches line breaks, an empty value
        ' followed by a newline captures the next line instead: "[A]:" then "[B]: x" gives A =
        ' "[B]: x".
        Dim pattern As String = "\[(.*?)\]:\s*(.*)"
        Dim matches = Regex.Matches(input, pattern)

        For Each match As Match In matches
            ' Assigning through the indexer lets a later duplicate key overwrite an earlier one
            ' instead of throwing; Trim also strips a trailing carriage return from CRLF text.
            result(match.Groups(1).Value.Trim()) = match.Groups(2).Value.Trim()
        Next

        Return result
    End Function

    ' Create a simple map representation
    Public Sub CreateSimpleMap(width As Integer, height As Integer, playerPosition As Tuple(Of Integer, Integer))
        ' Item1 is the column and Item2 the row; walls sit where both indexes are even, and the
        ' player mark wins over a wall. Width 3, height 3 with the player at (1,1) prints "#.#",
        ' ".P." and "#.#". A position outside the grid draws no P.
        For row As Integer = 0 To height - 1
            Dim line As New StringBuilder()

            For column As Integer = 0 To width - 1
                If column = playerPosition.Item1 AndAlso row = playerPosition.Item2 Then
                    line.Append("P") ' Player
                ElseIf column Mod 2 = 0 AndAlso row Mod 2 = 0 Then
                    line.Append("#") ' Wall
                Else
                    line.Append(".") ' Empty space
                End If
            Next

            Console.WriteLine(line.ToString())
        Next
    End Sub

    ' Generate a randomized story
    Public Function GenerateRandomizedStory(iterations As Integer, text As String) As String
        ' Zero or negative iterations return the text unchanged. Each level embeds the previous
        ' result as {text}, so the sentences nest: two iterations on "the tower" can give "Legends
        ' say Long ago, the tower was a place of great power. holds the key to immortality.".
        ' Recursion depth equals iterations, so a very large value can overflow the stack.
        If iterations <= 0 Then
            Return text
        End If

        Dim randomSentences As New List(Of String) From {
            $"Long ago, {text} was a place of great power.",
            $"Legends say {text} holds the key to immortality.",
            $"Few dare to venture near {text}, for fear of its curse."
        }

        Dim random As New Random()
        Dim selectedSentence As String = randomSentences(random.Next(randomSentences.Count))

        Return GenerateRandomizedStory(iterations - 1, selectedSentence)
    End Function

    ' Filter items from an inventory
    Public Sub FilterInventory(inventory As List(Of String), predicate As Func(Of String, Boolean))
        ' The predicate runs once per item in list order; ToList collects the matches before
        ' printing, and the input list is not changed.
        Dim filteredItems = inventory.Where(predicate).ToList()

        Console.WriteLine("Filtered Inventory:")
        For Each item In filteredItems
            Console.WriteLine($"- {item}")
        Next
    End Sub

    ' Implement a simple pathfinding algorithm
    Public Function FindPath(start As Tuple(Of Integer, Integer), goal As Tuple(Of Integer, Integer)) As List(Of Tuple(Of Integer, Integer))
        ' A* search on an unbounded four-connected grid with unit step costs and no walls.
        ' GetNeighbors yields four cells for any position, so the frontier keeps growing until the
        ' goal is taken from it.
        Dim openList = New List(Of Tuple(Of Integer, Integer)) From {start}
        ' Tuple keys compare by component values, so a freshly created tuple finds the entry
        ' stored for an equal coordinate.
        Dim parentMap = New Dictionary(Of Tuple(Of Integer, Integer), Tuple(Of Integer, Integer))
        Dim costMap = New Dictionary(Of Tuple(Of Integer, Integer), Integer) From {{start, 0}}
        Dim fValues = New Dictionary(Of Tuple(Of Integer, Integer), Integer) From {{start, GetManhattanDistance(start, goal)}}

        While openList.Count > 0
            ' The whole open list is sorted on every pass to take the lowest f value; on a tie,
            ' OrderBy keeps list order, so the cell added earlier wins.
            Dim current = openList.OrderBy(Function(t) fValues(t)).First()

            ' Tuple.Equals compares values, so a goal equal to a reached coordinate matches even
            ' when it is a different object.
            If current.Equals(goal) Then
                Return ReconstructPath(parentMap, current)
            End If

            openList.Remove(current)

            For Each neighbor In GetNeighbors(current)
                ' Every move costs 1, so g is the number of steps from start.
                Dim tentativeG = costMap(current) + 1

                ' No closed set is kept. A cell is re-queued only when reached more cheaply, and
                ' because Manhattan distance is consistent on this grid, a cell that has already
                ' been expanded already holds its lowest cost.
                If Not costMap.ContainsKey(neighbor) OrElse tentativeG < costMap(neighbor) Then
                    parentMap(neighbor) = current
                    costMap(neighbor) = tentativeG
                    fValues(neighbor) = tentativeG + GetManhattanDistance(neighbor, goal)

                    If Not openList.Contains(neighbor) Then
                        openList.Add(neighbor)
                    End If
                End If
            Next
        End While

        Return New List(Of Tuple(Of Integer, Integer))
    End Function

    ' Helper method to calculate Manhattan distance
    Private Function GetManhattanDistance(pointA As Tuple(Of Integer, Integer), pointB As Tuple(Of Integer, Integer)) As Integer
        ' Example: (0,0) to (2,3) gives 5, which on this wall-free grid is the exact step count,
        ' so a found path has distance plus one cells.
        Return Math.Abs(pointA.Item1 - pointB.Item1) + Math.Abs(pointA.Item2 - pointB.Item2)
    End Function

    ' Helper method to get neighbors
    Private Function GetNeighbors(position As Tuple(Of Integer, Integer)) As List(Of Tuple(Of Integer, Integer))
        ' The order sets insertion order into the open list and so settles which of several
        ' equal-f cells is expanded first.
        Return New List(Of Tuple(Of Integer, Integer)) From {
            Tuple.Create(position.Item1 + 1, position.Item2),
            Tuple.Create(position.Item1 - 1, position.Item2),
            Tuple.Create(position.Item1, position.Item2 + 1),
            Tuple.Create(position.Item1, position.Item2 - 1)
        }
    End Function

    ' Helper method to reconstruct the path
    Private Function ReconstructPath(parentMap As Dictionary(Of Tuple(Of Integer, Integer), Tuple(Of Integer, Integer)), current As Tuple(Of Integer, Integer)) As List(Of Tuple(Of Integer, Integer))
        ' Start has no parent entry, so the walk stops there; inserting at the front gives a
        ' start-to-goal list with both ends included, or just one cell when start equals goal.
        Dim totalPath = New List(Of Tuple(Of Integer, Integer)) From {current}

        While parentMap.ContainsKey(current)
            current = parentMap(current)
            totalPath.Insert(0, current)
        End While

        Return totalPath
    End Function


    ' Simulate weather effects on a game
    Public Sub SimulateWeatherEffects(days As Integer)
        Dim weatherActions As New Dictionary(Of String, System.Action) From {
            {"Sunny", Sub() Console.WriteLine("The sun shines brightly overhead.")},
            {"Rainy", Sub() Console.WriteLine("Rain pours down, soaking everything.")},
            {"Stormy", Sub() Console.WriteLine("Lightning flashes across the sky!")},
            {"Clear", Sub() Console.WriteLine("The sky is calm and clear.")}
        }

        ' Day 1 is always Sunny; after that, each day is drawn uniformly from the four keys, and
        ' the same weather may repeat. A value of zero or less for days prints nothing.
        Dim currentWeather As String = "Sunny"
        Dim random As New Random()

        For day As Integer = 1 To days
            Console.WriteLine($"Day {day}: Current Weather - {currentWeather}")

            ' Trigger weather action
            weatherActions(currentWeather).Invoke()

            ' Randomly change weather for the next day
            Dim weatherOptions As List(Of String) = weatherActions.Keys.ToList()
            currentWeather = weatherOptions(random.Next(weatherOptions.Count))
        Next
    End Sub


    ' Encrypt text using Caesar cipher
    Public Function EncryptCaesar(text As String, shift As Integer) As String
        Dim result As New StringBuilder()

        For Each c As Char In text
            ' Shifts the raw UTF-16 code with no wrap within the alphabet, so spaces and
            ' punctuation move too: "Az" with shift 1 gives "B{". A negative shift reverses it,
            ' and ChrW throws for results outside -32768 to 65535.
            Dim shiftedChar As Integer = AscW(c) + shift
            result.Append(ChrW(shiftedChar))
        Next

        Return result.ToString()
    End Function

    ' NPC behavior simulation
    Public Sub SimulateNpcBehavior(npcName As String, behavior As String)
        Dim behaviors As New Dictionary(Of String, System.Action) From {
            {"idle", Sub() Console.WriteLine($"{npcName} is standing around, looking bored.")},
            {"hostile", Sub() Console.WriteLine($"{npcName} draws their weapon and prepares to attack!")},
            {"friendly", Sub() Console.WriteLine($"{npcName} waves and greets you warmly.")},
            {"curious", Sub() Console.WriteLine($"{npcName} examines their surroundings cautiously.")}
        }

        ' Unknown behaviours fall back to "idle". Keys match case-sensitively, as do the moods in
        ' GenerateDialogue.
        behaviors(If(behaviors.ContainsKey(behavior), behavior, "idle")).Invoke()
    End Sub

    ' Random quest generator
    Public Function GenerateRandomQuestStage(currentStage As String) As String
        ' The weights sum to 100, so each stage's band covers its weight in percent of the 1 to
        ' 100 roll.
        Dim questStages As New Dictionary(Of String, Integer) From {
            {"Introduction", 10},
            {"Conflict", 30},
            {"Climax", 50},
            {"Resolution", 10}
        }

        Dim totalWeight As Integer = questStages.Values.Sum()
        Dim random As New Random()
        Dim roll As Integer = random.Next(1, totalWeight + 1)
        Dim cumulativeWeight As Integer = 0

        ' Keys come back in insertion order. With a roll of 35 and current stage "Introduction",
        ' the running total passes 10 and then reaches 40, so "Conflict" is returned. A roll
        ' inside the current stage's band moves on to the next stage, and a roll of 91 to 100
        ' while at "Resolution" returns "Resolution" itself.
        For Each stage In questStages.Keys
            cumulativeWeight += questStages(stage)

            If roll <= cumulativeWeight AndAlso stage <> currentStage Then
                Return stage
            End If
        Next

        Return currentStage
    End Function

    ' Render a grid map
    Public Sub RenderGridMap(grid As Integer(,))
        ' Dimension 0 is rows and dimension 1 is columns, read as grid(row, column); a grid with
        ' zero columns prints one empty line per row.
        For row As Integer = 0 To grid.GetLength(0) - 1
            Dim line As New StringBuilder()

            For column As Integer = 0 To grid.GetLength(1) - 1
                Select Case grid(row, column)
                    Case 0
                        line.Append(" ") ' Empty space
                    Case 1
                        line.Append("#") ' Wall
                    Case 2
                        line.Append("P") ' Player
                    Case 3
                        line.Append("T") ' Treasure
                    Case Else
                        line.Append("?")
                End Select
            Next

            Console.WriteLine(line.ToString())
        Next
    End Sub

    ' Create a choice selector
    Public Function CreateChoiceSelector(options As String()) As Func(Of Integer, String)
        ' The lambda keeps a reference to the array, so later changes to its elements show up in
        ' results. With {"Fight", "Flee"}, 1 returns "Flee" and 2 returns "Invalid choice.".
        Return Function(choice As Integer) If(choice >= 0 AndAlso choice < options.Length, options(choice), "Invalid choice.")
    End Function

    ' Simulate an hourly schedule
    Public Sub SimulateHourlySchedule(hours As Integer, events As Dictionary(Of Integer, String))
        ' Hours count from 1, so an event keyed 0 or above the hours value is never printed; each
        ' hour ends with a blank line.
        For hour As Integer = 1 To hours
            Console.WriteLine($"Hour {hour}:")

            If events.ContainsKey(hour) Then
                Console.WriteLine($"- {events(hour)}")
            End If

            Console.WriteLine()
        Next
    End Sub

    ' Create a character constructor
    Public Function CreateCharacter(name As String, level As Integer) As Object
        ' An anonymous type returned as Object, so callers read its properties through late
        ' binding or reflection. Level 3 gives 300 experience, 150 strength, 30 defense and 24
        ' speed; a level above 21,474,836 overflows level * 100 and throws OverflowException under
        ' checked arithmetic.
        Dim character = New With {
            .Name = name,
            .Level = level,
            .Experience = level * 100,
            .Strength = level * 50,
            .Defense = level * 10,
            .Speed = level * 8
        }

        Return character
    End Function

    ' Simulate units reacting to morale
    Public Sub SimulateUnitMorale(units As List(Of String), morale As Integer)
        ' Unit names match case-sensitively; unknown names are skipped, and a repeated name acts
        ' once per occurrence.
        Dim unitActions As New Dictionary(Of String, System.Action(Of Integer)) From {
            {"Leader", Sub(level) Console.WriteLine($"Leader assesses morale at {level}.")},
            {"Medic", Sub(level) Console.WriteLine($"Medic tends to wounds as morale drops to {level}.")},
            {"Scout", Sub(level) Console.WriteLine($"Scout reports back cautiously at morale {level}.")}
        }

        For Each unit In units
            If unitActions.ContainsKey(unit) Then
                unitActions(unit).Invoke(morale)
            End If
        Next
    End Sub

    ' Encode character data
    Public Function EncodeCharacterData(data As Byte()) As String
        Return Convert.ToBase64String(data)
    End Function

    ' Simulate resource gathering
    Public Sub SimulateResourceGathering(resources As Dictionary(Of String, Integer), days As Integer)
        Dim random As New Random()

        For day As Integer = 1 To days
            ' The key snapshot keeps the loop separate from the value writes made to the same
            ' dictionary inside it.
            For Each resource In resources.Keys.ToList()
                ' Each resource gains 1 to 4 per day in the caller's own dictionary, so after 3
                ' days every count has risen by 3 to 12.
                Dim gain As Integer = random.Next(1, 5)
                resources(resource) += gain
                Console.WriteLine($"Day {day}: Gathered {resource} (+{gain})")
            Next
        Next
    End Sub

    ' Simulate projectile motion
    Public Function SimulateProjectileMotion(velocity As Double, angle As Double, gravity As Double) As Object
        ' The angle is in degrees. These are drag-free, level-ground formulas: v = 10, 45 degrees
        ' and g = 10 give range 10, height 2.5 and flight time about 1.414. Zero gravity divides a
        ' Double, giving Infinity or NaN rather than an exception.
        Dim angleRadians As Double = angle * Math.PI / 180.0
        Dim range As Double = Math.Pow(velocity, 2) * Math.Sin(2 * angleRadians) / gravity
        Dim height As Double = Math.Pow(velocity, 2) * Math.Pow(Math.Sin(angleRadians), 2) / (2 * gravity)
        Dim timeOfFlight As Double = 2 * velocity * Math.Sin(angleRadians) / gravity

        Return New With {.Range = range, .Height = height, .TimeOfFlight = timeOfFlight}
    End Function

    ' Weather simulation
    Public Sub AnimateWeather(weatherType As String, frames As Integer)
        Dim weatherTypes As New Dictionary(Of String, String()) From {
            {"Rain", {"...", "....", "....."}},
            {"Snow", {"*", "**", "***"}},
            {"Storm", {"⚡", "⚡⚡", "⚡⚡⚡"}}
        }

        ' Type names match case-sensitively; any unknown type is shown as Rain.
        If Not weatherTypes.ContainsKey(weatherType) Then weatherType = "Rain"

        For i = 1 To frames
            Console.Clear()
            ' Indexing with i Mod 3 from i = 1 shows the middle frame first, then the last and the
            ' first in turn. Each frame waits 200 ms, and Console.Clear throws IOException when
            ' output is redirected.
            Console.WriteLine(weatherTypes(weatherType)(i Mod weatherTypes(weatherType).Length))
            System.Threading.Thread.Sleep(200)
        Next
    End Sub
End Class
