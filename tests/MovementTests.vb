''' <summary>Jobs 5 and 9 and the rules they rest on, through Form1_KeyDown, Form1_KeyUp and Movement.</summary>
Public Class MovementTests
    ''' <summary>
    ''' Job 5, walk, run and collide: a held key steps 4 px, walls block, WalkKey reads input only
    ''' every fourth tick, and only a raft crosses water.
    ''' </summary>
    <Fact>
    Public Sub HeldKeysStepWallsBlockWalkKeyPacesAndARaftCrossesWater()
        Dim G As New Game()
        G("Dispmode") = Form1.DispModes.Regular
        G.Self = New Point(756, 420)
        G.KeyDown(Keys.Right)
        G.Run("Movement")
        Assert.Equal(760, G.Self.X)
        G.Run("Movement") : G.Run("Movement")
        Assert.Equal(764, G.Self.X)
        G.KeyUp(Keys.Right) : G.KeyDown(Keys.Left)
        G.KeyUp(Keys.ShiftKey)
        G("Tick") = 1 : G.Run("Movement")
        Assert.Equal(764, G.Self.X)
        G("Tick") = 4 : G.Run("Movement")
        Assert.Equal(760, G.Self.X)
        G.KeyUp(Keys.Left)
        G.Run("Movement")
        Assert.Equal(760, G.Self.X)

        G("Resolute") = 1
        G.Cell(6, 5) = "2"
        G.StepFrom(104, 100, Keys.Right)
        Assert.Equal(104, G.Self.X)
        G("HasRaft") = True
        G.StepFrom(104, 100, Keys.Right)
        Assert.Equal(108, G.Self.X)
    End Sub

    ''' <summary>A wall on one side of a tile blocks only that edge; corner sets apply while the figure spans two rows.</summary>
    <Fact>
    Public Sub OneWayWallsAndCornerSets()
        Dim G As New Game()
        G.Cell(6, 5) = "B"
        G.StepFrom(104, 100, Keys.Right)
        Assert.Equal(104, G.Self.X)
        G.StepFrom(120, 100, Keys.Left)
        Assert.Equal(120, G.Self.X)
        G.StepFrom(124, 100, Keys.Right)
        Assert.Equal(128, G.Self.X)

        G.Cell(6, 5) = "C"
        G.StepFrom(104, 100, Keys.Right)
        Assert.Equal(108, G.Self.X)
        G.StepFrom(104, 108, Keys.Right)
        Assert.Equal(104, G.Self.X)
        G.StepFrom(120, 120, Keys.Up)
        Assert.Equal(120, G.Self.Y)
    End Sub

    ''' <summary>Job 9, tile effects: conveyors push every second tick, and only with two corners on one colour.</summary>
    <Fact>
    Public Sub ConveyorsPushOnlyWithTwoCornersOnEvenTicks()
        Dim G As New Game()
        G("HasRaft") = True
        G.Cell(5, 5) = "v"
        G("Tick") = 0
        G.StepFrom(108, 108)
        Assert.Equal(108, G.Self.X)
        G.Cell(5, 6) = "v"
        G("Tick") = 1
        G.StepFrom(108, 108)
        Assert.Equal(108, G.Self.X)
        G("Tick") = 2
        G.StepFrom(108, 108)
        Assert.Equal(104, G.Self.X)
    End Sub

    ''' <summary>Z keeps the facing, z turns clockwise at most every fifth step, Y reverses.</summary>
    <Fact>
    Public Sub DirectionTilesAndTurnCooldown()
        Dim G As New Game()
        G.Cell(5, 5) = "Z"
        G("SDir") = 2
        G.StepFrom(100, 100)
        Assert.Equal(New Point(104, 100), G.Self)

        G.Cell(5, 5) = "z"
        G("SDir") = 3
        G.StepFrom(100, 100)
        Assert.Equal(New Point(96, 100), G.Self)
        Assert.Equal({0, 4}, {G("SDir"), G("TurnCooldown")})
        G.Walk()
        Assert.Equal(New Point(92, 100), G.Self)
        Assert.Equal(3, G("TurnCooldown"))

        G.Cell(5, 5) = "Y"
        G("SDir") = 2
        G.StepFrom(100, 100)
        Assert.Equal(New Point(96, 100), G.Self)
    End Sub

    ''' <summary>A pad leads to the first other pad scanning from the bottom-right, and the cooldown stops a jump back.</summary>
    <Fact>
    Public Sub TeleportPadOrderAndCooldown()
        Dim G As New Game()
        G.Cell(5, 5) = "o" : G.Cell(10, 20) = "o" : G.Cell(20, 3) = "o" : G.Cell(30, 3) = "p"
        G.StepFrom(104, 100, Keys.Left)
        Assert.Equal(New Point(400, 60), G.Self)
        Assert.Equal(7, G("TeleportCooldown"))
        G.StepFrom(404, 60, Keys.Left)
        Assert.Equal(New Point(400, 60), G.Self)
        Assert.Equal(6, G("TeleportCooldown"))
    End Sub

    ''' <summary>
    ''' Gate switches U, V and W swap the red, green and blue pairs once per entry; a colour made
    ''' active drops the one active before it, and a third colour already dropped swaps back.
    ''' </summary>
    <Fact>
    Public Sub GateSwitchesSwapColourStates()
        Dim G As New Game()
        G.Cell(20, 20) = "O" : G.Cell(21, 20) = "Q" : G.Cell(22, 20) = "S"
        For Each Switch As String In {"U", "V", "W"}
            G.Cell(5, 5) = Switch
            G.StepFrom(120, 100, Keys.Left)
        Next
        Assert.Equal({"O", "R", "T"}, {G.Cell(20, 20), G.Cell(21, 20), G.Cell(22, 20)})
        Assert.Equal(New Byte() {2, 101, 102}, {CType(G("OnRed"), Byte())(0), CType(G("OnGreen"), Byte())(0), CType(G("OnBlue"), Byte())(0)})
        G.StepFrom(116, 100, Keys.Left)
        Assert.Equal("T", G.Cell(22, 20))
    End Sub

    ''' <summary>Ice cracks one stage each time the player steps off it, ] to \ to [ to water.</summary>
    <Fact>
    Public Sub IceCracksToWater()
        Dim G As New Game()
        G.Cell(6, 5) = "]"
        Dim Stages As New List(Of String)
        For I As Integer = 1 To 3
            G.StepFrom(108, 100, Keys.Left)
            Stages.Add(G.Cell(6, 5))
        Next
        Assert.Equal({"\", "[", "2"}, Stages)
    End Sub

    ''' <summary>Restriction zones take the raft on map 81 once, both items on map 3 every time, and nothing elsewhere.</summary>
    <Fact>
    Public Sub RestrictionZonesPerMap()
        Dim G As New Game()
        For Each MI As Integer In {5, 81, 3}
            G("MapID") = MI
            G.Cell(5, 5) = ChrW(18)
            G("HasRaft") = True : G("HasJumpBoots") = True
            G.StepFrom(104, 100, Keys.Left)
        Next
        Assert.Equal({ChrW(18), "0", ChrW(18)}, {G.Cell(5, 5, 5), G.Cell(5, 5, 81), G.Cell(5, 5, 3)})
        Assert.Equal({False, False}, {G("HasRaft"), G("HasJumpBoots")})
        Assert.StartsWith("Raft and Boots consumed by the restriction.", G.Text(0))
    End Sub

    ''' <summary>A detonator under one corner blasts the 3 x 3 block around it to "8".</summary>
    <Fact>
    Public Sub DetonatorBlastsThreeByThree()
        Dim G As New Game()
        G.Cell(6, 6) = ChrW(20)
        G.StepFrom(112, 112, Keys.Left)
        Dim Block As String = String.Join("/", From Y In Enumerable.Range(4, 5) Select String.Concat(From X In Enumerable.Range(4, 5) Select G.Cell(X, Y)))
        Assert.Equal("00000/08880/08880/08880/00000", Block)
    End Sub

    ''' <summary>An event trigger on map 6 starts event 1, which shows its messages 200 passes apart and ends with a pass.</summary>
    <Fact>
    Public Sub EventOneRunsToTheEnd()
        Dim G As New Game()
        G("MapID") = 6
        G.Cell(5, 5) = ChrW(19)
        G.StepFrom(104, 100, Keys.Left)
        Assert.Equal(1, G("EventIndicator"))
        Dim Messages As String() = {"Welcome to Quadrill 2!", "When you are ready, use the warpstone in the back.", "This will let you access the Initializa Desert.", "Found Pass!"}
        For Pass As Integer = 0 To 600
            G.Run("ProcessEvent")
            If Pass Mod 200 = 0 Then Assert.StartsWith(Messages(Pass \ 200), G.Text(0))
        Next
        Assert.Equal({".", "0"}, {G.Cell(19, 7), G.Cell(20, 1)})
        Assert.Equal({1, 0, 0}, {G("Passes"), G("EventIndicator"), G("EventCtr")})
    End Sub
End Class
