' Runs one tick of player movement, then applies whatever effect the tiles under the player
' trigger: items, events, explosions, restrictions, teleports, stairs and gates. Movement reads
' the first character of the map cell under each of the player's four corners. It applies keyed or
' forced moves through KeyPressHandling, then reads the corners again and dispatches at most one
' tile effect from a single else-if chain. Self is the player's pixel position, and Map holds cell
' text per map, with the first character as the tile type. JumpCooldown, TurnCooldown and
' TeleportCooldown carry multi-tick behaviour from one call to the next. Stairs set LandResolve,
' which later calls use to push the player out of walls, and AssignEvent only records an index
' that ProcessEvent plays out over many later calls.
Imports Microsoft.DirectX.Direct3D
Imports System.Math

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Works in a fixed order: a wall push-out or player input first, then conveyor and wind
    ''' pushes, then the Z, z and Y pushes, then a second corner read that dispatches one tile
    ''' effect. Cooldowns are updated last, so the effects see the values from before this call.
    ''' </summary>
    Private Sub Movement()
        Dim RedLeft As Integer
        Dim GreenLeft As Integer
        Dim BlueLeft As Integer
        Dim YellowLeft As Integer
        Dim WasForcedMove As Boolean
        ' Compared with Self at the end of the push phases to tell whether anything moved the
        ' player this call.
        Dim SelfPreMove As Point
        Dim k As Integer
        ' Holds the tile character under the top-left, top-right, bottom-left and bottom-right
        ' pixel of the player, in that order.
        Dim TileCorners(3) As Char

        ' Reset on every call; it becomes &HFF only when the checks further down find that Self
        ' did not change.
        MvmtIdx = 0
        SelfPreMove = Self

        ' While LandResolve is above zero, player input is ignored completely and each call only
        ' tries to push the player out of whatever it landed in.
        If LandResolve > 0 Then
            Dim PseudoWall As String
            ' Without a raft, the tiles "2", "v", "w", "x" and "y" also count as walls for this
            ' push-out, so a landing on them is pushed back as well.
            If HasRaft Then PseudoWall = GeneralWall Else PseudoWall = GeneralWall & "2vwxy"
            If GenCollDet(PseudoWall) Then
                ' Each push moves 4 pixels against SDir. SDir 0 to 3 follow the order of the left,
                ' up, right and down arguments that are passed to KeyPressHandling below.
                If SDir = 0 Then Self.X += 4 Else If SDir = 1 Then Self.Y += 4 Else If SDir = 2 Then Self.X -= 4 Else If SDir = 3 Then Self.Y -= 4
                LandResolve -= 1
                ' The budget ran out while the player was still colliding, so the death sequence
                ' starts, in the same way as HoleHandling.
                If LandResolve = 0 Then
                    Dispmode = DispModes.Death
                    SecTick = 0
                End If
            Else
                ' Clearing the budget on the first free call ends the push-out early and hands
                ' control back to normal input.
                LandResolve = 0
            End If
        Else
            ' Input is only sampled on ticks that are multiples of Resolute. Tick must be
            ' non-negative and Resolute non-zero here.
            If Tick Mod Resolute = 0 Then
                ' In VB, the statements after the colon belong to the Else clause. While a jump is
                ' running (JumpCooldown not 0), the keys are replaced by a forced step in the
                ' facing direction, and JumpCooldown counts up once per sampled tick.
                If JumpCooldown = 0 Then KeyPressHandling(GoLeft, GoUp, GoRight, GoDown, True) Else KeyPressHandling(SDir = 0, SDir = 1, SDir = 2, SDir = 3, False) : JumpCooldown += 1 : WasForcedMove = True
                ' Any pressed key cancels a pending turn delay from a z tile.
                If GoLeft OrElse GoUp OrElse GoRight OrElse GoDown Then TurnCooldown = 0
            End If
        End If

        ' The player is 16 pixels square on a 20-pixel grid, so X + 15 is its rightmost pixel. For
        ' example, X = 35 gives columns 1 and 2, so the player straddles two cells, while X = 40
        ' gives column 2 for both sides.
        TileCorners(0) = Map(Self.X \ 20, Self.Y \ 20, MapID)(0)
        TileCorners(1) = Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)(0)
        TileCorners(2) = Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0)
        TileCorners(3) = Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0)

        ' Conveyor and wind pushes happen only on even ticks, and only while SelfLift holds &HFF.
        If Tick Mod 2 = 0 AndAlso SelfLift = &HFF Then
            If "vwxy".IndexOf(TileCorners(0)) >= 0 OrElse "vwxy".IndexOf(TileCorners(1)) >= 0 OrElse "vwxy".IndexOf(TileCorners(2)) >= 0 OrElse "vwxy".IndexOf(TileCorners(3)) >= 0 Then
                For k = 0 To 3
                    ' Counts how many of the four corners lie on each of "v", "w", "x" and "y".
                    ' These map in that order to the left, up, right and down arguments.
                    If TileCorners(k) = "v"c Then RedLeft += 1 Else If TileCorners(k) = "w"c Then GreenLeft += 1 Else If TileCorners(k) = "x"c Then BlueLeft += 1 Else If TileCorners(k) = "y"c Then YellowLeft += 1
                Next
                ' A direction is pushed only when more than one corner is on its tile. For
                ' example, corners v, v, w and 0 give RedLeft = 2 and GreenLeft = 1, so only the
                ' left argument is True.
                KeyPressHandling(RedLeft > 1, GreenLeft > 1, BlueLeft > 1, YellowLeft > 1, False)
                WasForcedMove = True
            End If

            If WindsEnabled Then
                For k = 0 To WINDSMAX
                    ' A column overlaps when the player's span of X to X + 16 meets the 20-pixel
                    ' column. For example, X = 10 and WindLeft = 20 overlap because 26 > 20 and 10
                    ' < 40.
                    If Self.X + 16 > WindLeft(k) AndAlso Self.X < WindLeft(k) + 20 Then
                        ' Wind always pushes through the fourth (down) argument, whatever the
                        ' player's direction.
                        KeyPressHandling(False, False, False, True, False)
                        WasForcedMove = True
                        ' Setting k to WINDSMAX ends the loop, so overlapping several wind columns
                        ' still pushes down only once per tick.
                        k = WINDSMAX
                    End If
                Next
            End If
        End If

        ' Z beats z, and z beats Y, when corners touch several of these tiles. Touching a single
        ' corner is enough for each of them.
        If TileCorners(0) = "Z"c OrElse TileCorners(1) = "Z"c OrElse TileCorners(2) = "Z"c OrElse TileCorners(3) = "Z"c Then
            ' On Z, the player is carried straight on in the direction it faces.
            KeyPressHandling(SDir = 0, SDir = 1, SDir = 2, SDir = 3, False)
            TurnCooldown = 0
            WasForcedMove = True
        Else
            If TileCorners(0) = "z"c OrElse TileCorners(1) = "z"c OrElse TileCorners(2) = "z"c OrElse TileCorners(3) = "z"c Then
                If TurnCooldown <= 0 Then
                    ' The arguments are rotated so that the new direction is (SDir + 1) mod 4. For
                    ' example, SDir 0 sets the second argument and SDir 3 sets the first.
                    KeyPressHandling(SDir = 3, SDir = 0, SDir = 1, SDir = 2, True)
                    ' After a turn, the next TURNCOOLDOWNMAX calls on z only carry the player
                    ' straight on, which stops it from turning again on every tick while it is
                    ' still on the same tile.
                    TurnCooldown = TURNCOOLDOWNMAX
                Else
                    KeyPressHandling(SDir = 0, SDir = 1, SDir = 2, SDir = 3, False)
                    TurnCooldown -= 1
                End If
                WasForcedMove = True
            Else
                If TileCorners(0) = "Y"c OrElse TileCorners(1) = "Y"c OrElse TileCorners(2) = "Y"c OrElse TileCorners(3) = "Y"c Then
                    ' The arguments are shifted by two, so the player is sent in direction (SDir +
                    ' 2) mod 4, the reverse of where it faces.
                    KeyPressHandling(SDir = 2, SDir = 3, SDir = 0, SDir = 1, False)
                    TurnCooldown = 0
                    WasForcedMove = True
                Else
                    ' Leaving all three special tiles clears the turn delay, so the next z tile
                    ' turns at once.
                    TurnCooldown = 0
                End If
            End If
        End If

        ' Self is compared after every push phase, so &HFF means that neither the keys nor any
        ' forced move changed the position during this call.
        If Self.X = SelfPreMove.X AndAlso Self.Y = SelfPreMove.Y Then MvmtIdx = &HFF

        ' Tile effects are only checked on calls where something tried to move the player.
        ' Standing still triggers nothing and also leaves TeleportCooldown unchanged.
        If GoUp OrElse GoLeft OrElse GoRight OrElse GoDown OrElse WasForcedMove Then
            ' The corners are read again because the pushes above may have moved Self since the
            ' first read.
            TileCorners(0) = Map(Self.X \ 20, Self.Y \ 20, MapID)(0)
            TileCorners(1) = Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID)(0)
            TileCorners(2) = Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0)
            TileCorners(3) = Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID)(0)
            ' SHigh takes the highest MapHeight of the up to four cells the player covers.
            SHigh = Max(Max(MapHeight(Self.X \ 20, Self.Y \ 20), MapHeight((Self.X + 16 - 1) \ 20, Self.Y \ 20)), Max(MapHeight(Self.X \ 20, (Self.Y + 16 - 1) \ 20), MapHeight((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20)))


            ' The player falls only when all four corners are over crevice characters. A partial
            ' overlap with solid ground keeps it up.
            If Crevices.IndexOf(TileCorners(0)) >= 0 AndAlso Crevices.IndexOf(TileCorners(3)) >= 0 AndAlso Crevices.IndexOf(TileCorners(1)) >= 0 AndAlso Crevices.IndexOf(TileCorners(2)) >= 0 Then
                If SelfLift = &HFF Then
                    If HasJumpBoots Then
                        ' With Jump Boots, a crevice starts a jump by setting JumpCooldown to 1.
                        ' The player dies only if it is still over a crevice on the call where
                        ' JumpCooldown has reached JUMPLIMIT. That check runs before the reset to
                        ' 0 at the end of Movement.
                        If JumpCooldown = JUMPLIMIT Then HoleHandling() Else If JumpCooldown = 0 Then JumpCooldown = 1
                    Else
                        HoleHandling()
                    End If
                End If
            Else
                ' Teleports, warpstones, checkpoints, stairs and restrictions need all four
                ' corners on the same character, so they fire only once the player is fully on
                ' that kind of tile.
                If TileCorners(0) = "o"c AndAlso TileCorners(1) = "o"c AndAlso TileCorners(2) = "o"c AndAlso TileCorners(3) = "o"c Then
                    ' The player's top-left cell is passed so that Teleport skips the pad the
                    ' player is standing on.
                    If TeleportCooldown = 0 Then Teleport("o"c, Self.X \ 20, Self.Y \ 20)
                Else
                    If TileCorners(0) = "p"c AndAlso TileCorners(1) = "p"c AndAlso TileCorners(2) = "p"c AndAlso TileCorners(3) = "p"c Then
                        If TeleportCooldown = 0 Then Teleport("p"c, Self.X \ 20, Self.Y \ 20)
                    Else
                        If TileCorners(0) = "q"c AndAlso TileCorners(1) = "q"c AndAlso TileCorners(2) = "q"c AndAlso TileCorners(3) = "q"c Then
                            If TeleportCooldown = 0 Then Teleport("q"c, Self.X \ 20, Self.Y \ 20)
                        Else
                            If TileCorners(0) = " "c AndAlso TileCorners(1) = " "c AndAlso TileCorners(2) = " "c AndAlso TileCorners(3) = " "c Then
                                WarpStone()
                            Else
                                If TileCorners(0) = "%" AndAlso TileCorners(1) = "%"c AndAlso TileCorners(2) = "%"c AndAlso TileCorners(3) = "%"c Then
                                    CheckPoint()
                                Else
                                    If TileCorners(0) = "<"c AndAlso TileCorners(1) = "<"c AndAlso TileCorners(2) = "<"c AndAlso TileCorners(3) = "<"c Then
                                        If TeleportCooldown = 0 Then TakeTheStairs(False)
                                    Else
                                        If TileCorners(0) = ">"c AndAlso TileCorners(1) = ">"c AndAlso TileCorners(2) = ">"c AndAlso TileCorners(3) = ">"c Then
                                            If TeleportCooldown = 0 Then TakeTheStairs(True)
                                        Else
                                            If TileCorners(0) = Chr(18) AndAlso TileCorners(1) = Chr(18) AndAlso TileCorners(2) = Chr(18) AndAlso TileCorners(3) = Chr(18) Then
                                                ' The restriction applies to the cell under the
                                                ' player's top-left corner.
                                                ProcessRestrict(Self.X \ 20, Self.Y \ 20, MapID)
                                            Else
                                                Dim TempStr As String
                                                ' Items, events and explosions need only one corner.
                                                ' The corners are tried in the order 0 to 3, and
                                                ' only the first match is handled on this call.
                                                If TileCorners(0) = "!"c Then
                                                    ' The text after the first character is the item
                                                    ' name. It must be read before the cell is
                                                    ' overwritten, because the replacement discards it.
                                                    TempStr = Map(Self.X \ 20, Self.Y \ 20, MapID).Substring(1)
                                                    Map(Self.X \ 20, Self.Y \ 20, MapID) = SuitableReplacement(Self.X \ 20, Self.Y \ 20)
                                                    ProcessDiscovery(TempStr)
                                                Else
                                                    If TileCorners(1) = "!"c Then
                                                        TempStr = Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID).Substring(1)
                                                        Map((Self.X + 16 - 1) \ 20, Self.Y \ 20, MapID) = SuitableReplacement((Self.X + 16 - 1) \ 20, Self.Y \ 20)
                                                        ProcessDiscovery(TempStr)
                                                    Else
                                                        If TileCorners(2) = "!"c Then
                                                            TempStr = Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID).Substring(1)
                                                            Map(Self.X \ 20, (Self.Y + 16 - 1) \ 20, MapID) = SuitableReplacement(Self.X \ 20, (Self.Y + 16 - 1) \ 20)
                                                            ProcessDiscovery(TempStr)
                                                        Else
                                                            If TileCorners(3) = "!"c Then
                                                                TempStr = Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID).Substring(1)
                                                                Map((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20, MapID) = SuitableReplacement((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20)
                                                                ProcessDiscovery(TempStr)
                                                            Else
                                                                If TileCorners(0) = Chr(19) Then
                                                                    ' Only the event index is recorded here. The Chr(19)
                                                                    ' cell is left as it is, so AssignEvent runs again
                                                                    ' on every movement call that touches it.
                                                                    AssignEvent(Self.X \ 20, Self.Y \ 20)
                                                                Else
                                                                    If TileCorners(1) = Chr(19) Then
                                                                        AssignEvent((Self.X + 16 - 1) \ 20, Self.Y \ 20)
                                                                    Else
                                                                        If TileCorners(2) = Chr(19) Then
                                                                            AssignEvent(Self.X \ 20, (Self.Y + 16 - 1) \ 20)
                                                                        Else
                                                                            If TileCorners(3) = Chr(19) Then
                                                                                AssignEvent((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20)
                                                                            Else
                                                                                If TileCorners(0) = Chr(20) Then
                                                                                    ' Detonate is centred on the matching corner's cell,
                                                                                    ' and it overwrites that cell too, so the Chr(20)
                                                                                    ' tile fires only once.
                                                                                    Detonate(Self.X \ 20, Self.Y \ 20)
                                                                                Else
                                                                                    If TileCorners(1) = Chr(20) Then
                                                                                        Detonate((Self.X + 16 - 1) \ 20, Self.Y \ 20)
                                                                                    Else
                                                                                        If TileCorners(2) = Chr(20) Then
                                                                                            Detonate(Self.X \ 20, (Self.Y + 16 - 1) \ 20)
                                                                                        Else
                                                                                            If TileCorners(3) = Chr(20) Then
                                                                                                Detonate((Self.X + 16 - 1) \ 20, (Self.Y + 16 - 1) \ 20)
                                                                                            End If
                                                                                        End If
                                                                                    End If
                                                                                End If
                                                                            End If
                                                                        End If
                                                                    End If
                                                                End If
                                                            End If
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            ' The cooldown counts down only on calls that reach this block, which means calls
            ' where the player moved or was pushed.
            If TeleportCooldown > 0 Then TeleportCooldown -= 1
        End If

        ' This ends a jump only after the crevice check above has seen JumpCooldown = JUMPLIMIT.
        If JumpCooldown = JUMPLIMIT Then JumpCooldown = 0
    End Sub

    ''' <summary>
    ''' Applies a picked-up item by its name and shows a "Found ...!" message for TextTimer = 300.
    ''' </summary>
    Private Sub ProcessDiscovery(ByVal S As String)
        ' SFlag n sets bit n-1 (SFlag 8 sets 128, bit 7), records the tick in TimeSplits(n-1)
        ' and saves. Any other name ending in "0" is read as points: "500" adds 500 to Score and
        ' shows "Found 500 points!". A name ending in "0" that is not an integer makes
        ' Integer.Parse throw. Other names only show the message.
        If S = "Red Key" Then RedKeys += 1 Else If S = "Green Key" Then GreenKeys += 1 Else If S = "Blue Key" Then BlueKeys += 1 Else If S = "Raft" Then HasRaft = True Else If S = "Jump Boots" Then HasJumpBoots = True Else If S = "Pass" Then Passes += 1 Else If S = "Icon" Then IconCount += 1 Else If S = "CarModel" Then CarModels += 1 Else If S = "SFlag 1" Then SFlagFlags = SFlagFlags Or 1 : TimeSplits(0) = Tick : SaveGame(Filename) Else If S = "SFlag 2" Then SFlagFlags = SFlagFlags Or 2 : TimeSplits(1) = Tick : SaveGame(Filename) Else If S = "SFlag 3" Then SFlagFlags = SFlagFlags Or 4 : TimeSplits(2) = Tick : SaveGame(Filename) Else If S = "SFlag 4" Then SFlagFlags = SFlagFlags Or 8 : TimeSplits(3) = Tick : SaveGame(Filename) Else If S = "SFlag 5" Then SFlagFlags = SFlagFlags Or 16 : TimeSplits(4) = Tick : SaveGame(Filename) Else If S = "SFlag 6" Then SFlagFlags = SFlagFlags Or 32 : TimeSplits(5) = Tick : SaveGame(Filename) Else If S = "SFlag 7" Then SFlagFlags = SFlagFlags Or 64 : TimeSplits(6) = Tick : SaveGame(Filename) Else If S = "SFlag 8" Then SFlagFlags = SFlagFlags Or 128 : TimeSplits(7) = Tick : SaveGame(Filename) Else If S = "SFlag 9" Then SFlagFlags = SFlagFlags Or 256 : TimeSplits(8) = Tick : SaveGame(Filename) Else If S = "SFlag 10" Then SFlagFlags = SFlagFlags Or 512 : TimeSplits(9) = Tick : SaveGame(Filename) Else If S = "SFlag 11" Then SFlagFlags = SFlagFlags Or 1024 : TimeSplits(10) = Tick : SaveGame(Filename) Else If S = "SFlag 12" Then SFlagFlags = SFlagFlags Or 2048 : TimeSplits(11) = Tick : SaveGame(Filename) Else If S.EndsWith("0") Then Score += Integer.Parse(S) : S = S & " points"

        ' For an item such as "Red Key", the message is "Found Red Key!". For a points item, S has
        ' already gained the " points" suffix.
        CusText(0) = "Found " & S & "!"
        CusLines = 1
        TextTimer = 300

        ' SetupFonts is called after CusText, CusLines and TextTimer are set, the same order used
        ' by every message in this file.
        SetupFonts(TextBfr, D9)
    End Sub

    ''' <summary>
    ''' The event is chosen from MapID alone, so each listed map has one event. On maps that are not
    ''' listed, EventIndicator keeps its current value.
    ''' </summary>
    Private Sub AssignEvent(ByVal X As Integer, ByVal Y As Integer)
        Select Case MapID
            Case 6
                EventIndicator = 1
            Case 55
                EventIndicator = 2
            Case 139
                EventIndicator = 3
            Case 169
                EventIndicator = 4
            Case 179
                EventIndicator = 5
            Case 184
                EventIndicator = 6
            Case 217
                EventIndicator = 7
            Case 218
                EventIndicator = 8
            Case 220
                EventIndicator = 9
            Case 221
                EventIndicator = 10
            Case 248
                EventIndicator = 11
        End Select
    End Sub

    ''' <summary>
    ''' Plays the event in EventIndicator, with EventCtr counting the calls since it started. Text
    ''' is shown when EventCtr is 0, and the map is changed at a later count.
    ''' </summary>
    Private Sub ProcessEvent()
        Select Case EventIndicator
            Case 1
                If EventCtr = 0 Then
                    ' Map writes that name MapID change the current map. Writes that give a fixed
                    ' map number change that map wherever the player is, so the change is there
                    ' when it is entered later.
                    Map(19, 7, MapID) = "."
                    CusText(0) = "Welcome to Quadrill 2!"
                    CusLines = 1
                    TextTimer = 200

                    SetupFonts(TextBfr, D9)
                Else
                    ' Case 1 is spread over 600 calls. Messages appear at counts 0, 200 and 400,
                    ' each lasting 200 ticks, and the Pass is given at 600.
                    If EventCtr = 200 Then
                        CusText(0) = "When you are ready, use the warpstone in the back."
                        CusLines = 1
                        TextTimer = 200

                        SetupFonts(TextBfr, D9)
                    Else
                        If EventCtr = 400 Then
                            CusText(0) = "This will let you access the Initializa Desert."
                            CusLines = 1
                            TextTimer = 200

                            SetupFonts(TextBfr, D9)
                        Else
                            If EventCtr = 600 Then
                                Map(20, 1, 6) = "0"
                                ' Giving the Pass through ProcessDiscovery also shows its "Found
                                ' Pass!" message.
                                ProcessDiscovery("Pass")

                                ' EventCtr is set to -1 because the increment at the end of
                                ' ProcessEvent brings it back to 0, ready for the next event.
                                EventIndicator = 0 : EventCtr = -1
                            End If
                        End If
                    End If
                End If

            Case 2
                If EventCtr = 0 Then
                    Map(26, 17, MapID) = "8"
                    Map(27, 17, MapID) = "8"
                    Map(28, 17, MapID) = "8"
                    Map(29, 17, MapID) = "8"
                    Map(33, 19, MapID) = "8"
                    CusText(0) = "Breaching explosive to the halls of history!"
                    CusLines = 1
                    TextTimer = 200

                    SetupFonts(TextBfr, D9)
                Else
                    If EventCtr = 200 Then EventIndicator = 0 : EventCtr = -1
                End If

            Case 3
                If EventCtr = 0 Then
                    CusText(0) = "Congratulations!  You are halfway through."
                    CusLines = 1
                    TextTimer = 200

                    SetupFonts(TextBfr, D9)
                Else
                    If EventCtr = 200 Then
                        Map(29, 19, 132) = "8"
                        Map(30, 19, 132) = "8"
                        Map(33, 25, 139) = "8"

                        EventIndicator = 0 : EventCtr = -1
                    End If
                End If

            Case 4
                If EventCtr = 0 Then
                    CusText(0) = "You hear a distant thud..."
                    CusLines = 1
                    TextTimer = 200

                    SetupFonts(TextBfr, D9)
                Else
                    If EventCtr = 200 Then
                        Map(25, 18, 169) = "9"
                        Map(25, 19, 169) = "9"
                        Map(37, 21, 172) = "9"
                        Map(37, 22, 172) = "9"
                        Map(24, 16, 169) = "0"

                        EventIndicator = 0 : EventCtr = -1
                    End If
                End If

            Case 5
                If EventCtr = 0 Then
                    CusText(0) = "The 8th SFlag is near..."
                    CusLines = 1
                    TextTimer = 200

                    SetupFonts(TextBfr, D9)
                Else
                    If EventCtr = 200 Then
                        Map(26, 23, 180) = Chr(20)
                        Map(26, 17, 15) = "9"
                        Map(7, 23, 179) = Chr(61)

                        EventIndicator = 0 : EventCtr = -1
                    End If
                End If

            Case 6
                If EventCtr = 0 Then
                    CusText(0) = "The chest is yours."
                    CusLines = 1
                    TextTimer = 200

                    SetupFonts(TextBfr, D9)
                Else
                    If EventCtr = 200 Then
                        Map(37, 16, 184) = "1"
                        Map(37, 17, 184) = "1"
                        Map(37, 18, 184) = "1"
                        Map(33, 6, 184) = "0"

                        EventIndicator = 0 : EventCtr = -1
                    End If
                End If

            Case 7
                If EventCtr = 0 Then
                    CusText(0) = "The mystery of crop squares has been revealed."
                    CusLines = 1
                    TextTimer = 200

                    SetupFonts(TextBfr, D9)
                Else
                    ' Cases 7 to 10 finish on the first call after their message, not at count
                    ' 200. Each one places a Chr(19) event tile on another map and writes "9" over
                    ' a cell on its own map.
                    Map(15, 22, 220) = Chr(19)
                    Map(18, 15, 217) = "9"

                    EventIndicator = 0 : EventCtr = -1
                End If

            Case 8
                If EventCtr = 0 Then
                    CusText(0) = "The mystery of crop squares has been revealed."
                    CusLines = 1
                    TextTimer = 200

                    SetupFonts(TextBfr, D9)
                Else
                    ' The chain runs from map 221 (case 10) to 218 (case 8), to 217 (case 7), to
                    ' 220 (case 9). Each step overwrites the event cell that the previous step
                    ' placed.
                    Map(18, 15, 217) = Chr(19)
                    Map(33, 14, 218) = "9"

                    EventIndicator = 0 : EventCtr = -1
                End If

            Case 9
                If EventCtr = 0 Then
                    CusText(0) = "The mystery of crop squares has been revealed."
                    CusLines = 1
                    TextTimer = 200

                    SetupFonts(TextBfr, D9)
                Else
                    Map(18, 13, 219) = Chr(32)
                    Map(15, 22, 220) = "9"

                    EventIndicator = 0 : EventCtr = -1
                End If

            Case 10
                If EventCtr = 0 Then
                    CusText(0) = "The mystery of crop squares has been revealed."
                    CusLines = 1
                    TextTimer = 200

                    SetupFonts(TextBfr, D9)
                Else
                    Map(33, 14, 218) = Chr(19)
                    Map(14, 9, 221) = "9"

                    EventIndicator = 0 : EventCtr = -1
                End If

            Case 11
                If EventCtr = 0 Then
                    CusText(0) = "This will open your way."
                    CusLines = 1
                    TextTimer = 200

                    SetupFonts(TextBfr, D9)
                Else
                    Map(15, 1, 248) = "0"
                    Map(20, 13, 243) = "8"

                    EventIndicator = 0 : EventCtr = -1
                End If

        End Select

        ' This runs on every call, including the call that ends an event.
        EventCtr += 1
    End Sub

    ''' <summary>
    ''' Sets the 3 by 3 block of cells centred on (X, Y) to "8". X and Y must be at least one cell
    ''' away from every edge of the map array, because all nine cells are indexed.
    ''' </summary>
    Private Sub Detonate(ByVal X As Integer, ByVal Y As Integer)
        Map(X - 1, Y - 1, MapID) = "8"
        Map(X - 1, Y, MapID) = "8"
        Map(X - 1, Y + 1, MapID) = "8"
        Map(X, Y - 1, MapID) = "8"
        Map(X, Y, MapID) = "8"
        Map(X, Y + 1, MapID) = "8"
        Map(X + 1, Y - 1, MapID) = "8"
        Map(X + 1, Y, MapID) = "8"
        Map(X + 1, Y + 1, MapID) = "8"
    End Sub

    ''' <summary>
    ''' What a restriction cell takes away depends only on the map number MI. On maps 81, 123, 241
    ''' and 251 the cell is cleared to "0", so it acts only once. On any map not listed, nothing
    ''' happens.
    ''' </summary>
    Private Sub ProcessRestrict(ByVal X As Integer, ByVal Y As Integer, ByVal MI As Integer)
        If MI = 81 Then
            Map(X, Y, MI) = "0"
            HasRaft = False
            CusText(0) = "Raft was consumed by the restriction."
            CusLines = 1
            TextTimer = 300

            SetupFonts(TextBfr, D9)
            Exit Sub
        End If

        If MI = 123 Then
            Map(X, Y, MI) = "0"
            HasJumpBoots = False
            CusText(0) = "Jump Boots were consumed by the restriction."
            CusLines = 1
            TextTimer = 300

            SetupFonts(TextBfr, D9)
            Exit Sub
        End If

        If MI = 241 Then
            Map(X, Y, MI) = "0"
            HasJumpBoots = False
            CusText(0) = "Jump Boots were consumed by the restriction."
            CusLines = 1
            TextTimer = 300

            SetupFonts(TextBfr, D9)
            Exit Sub
        End If

        If MI = 251 Then
            Map(X, Y, MI) = "0"
            HasRaft = False
            CusText(0) = "Raft was consumed by the restriction."
            CusLines = 1
            TextTimer = 300

            SetupFonts(TextBfr, D9)
            Exit Sub
        End If

        ' On map 3 the cell is not cleared, so the raft and boots are removed again on every
        ' movement call that covers it.
        If MI = 3 Then
            HasRaft = False
            HasJumpBoots = False
            CusText(0) = "Raft and Boots consumed by the restriction."
            CusLines = 1
            TextTimer = 300

            SetupFonts(TextBfr, D9)
            Exit Sub
        End If
    End Sub

    Private Sub Teleport(ByVal FindChar As Char, ByVal SkipX As Integer, ByVal SkipY As Integer)
        Dim CurX As Integer, CurY As Integer

        ' Both loops count down, so the match with the highest column wins, and within that column
        ' the match with the highest row. For example, with pads at (3, 5) and (10, 2) and the
        ' player on (3, 5), the player lands on (10, 2).
        For CurX = MX To 0 Step -1
            For CurY = MY To 0 Step -1
                If Map(CurX, CurY, MapID).Chars(0) = FindChar AndAlso (CurX <> SkipX OrElse CurY <> SkipY) Then
                    ' Cell (CurX, CurY) starts at pixel (CurX * 20, CurY * 20). A 16-pixel player
                    ' placed there has all four corners on the destination pad, so without the
                    ' cooldown that pad would fire on the next move.
                    Self.X = CurX * 20
                    Self.Y = CurY * 20
                    ' Setting both counters to 0 makes each Next step to -1, so both loops end
                    ' after the first match. If no other pad exists, Self and the cooldown are
                    ' left unchanged.
                    CurX = 0 : CurY = 0
                    TeleportCooldown = TELEPORTCOOLDOWNMAX
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Falling into a crevice kills, so the death sequence starts and respawns at the last save point.
    ''' </summary>
    Private Sub HoleHandling()
        Dispmode = DispModes.Death
        SecTick = 0
    End Sub

    ''' <summary>
    ''' ">" leads down to map MapID + 1 and "<" up to MapID - 1. The player keeps its place, the
    ''' cooldown stops the stairs there firing at once, and a landing inside a wall is pushed back.
    ''' </summary>
    Private Sub TakeTheStairs(ByVal down As Boolean)
        If down Then EnterMap(MapID + 1) Else EnterMap(MapID - 1)
        TeleportCooldown = TELEPORTCOOLDOWNMAX
        ' LandResolve is the number of calls in which Movement pushes the player out of a wall
        ' before starting the death sequence.
        LandResolve = SELFSIZE \ MOVEMENTSIZE
    End Sub

    ''' <summary>
    ''' Every warpstone leads to the SFlag Shrine, map MM, where the roll call starts.
    ''' </summary>
    Private Sub WarpStone()
        EnterMap(MM)
        ' FlagRoll and SecTick = 0 restart the display sequence from its beginning.
        Dispmode = DispModes.FlagRoll
        SecTick = 0
    End Sub

    ''' <summary>
    ''' A checkpoint saves the slot, which also moves the restart point. A test run has no file name,
    ''' so SaveGame writes nothing.
    ''' </summary>
    Private Sub CheckPoint()
        SaveGame(Filename)
    End Sub

    ''' <summary>
    ''' MapApplyProperties derives MapID from SGV, so a map is entered through the first world cell
    ''' that holds it. A map that no cell holds leaves SGV as it is.
    ''' </summary>
    Private Sub EnterMap(ByVal MI As Integer)
        Dim CurX As Integer, CurY As Integer

        For CurX = 0 To GX
            For CurY = 0 To GY
                ' Setting CurX and CurY to GX and GY ends both loops at their next Next, so the
                ' first matching cell found column by column wins.
                If WorldMapIndex(CurX, CurY) = MI Then SGV = New Point(CurX, CurY) : CurX = GX : CurY = GY
            Next
        Next
        MapApplyProperties()
        ' This comes after MapApplyProperties, so the vertex buffer is built for the MapID it has
        ' just set.
        SetMapVertexBufferData(MapVxB, D9, MapID)
    End Sub

    ''' <summary>
    ''' OnRed, OnGreen and OnBlue hold a gate state for each map. Values below 50 form one band, and
    ''' 101 and 102 form the other. A call reads the band of its own colour and writes values in the
    ''' other band, so that colour changes band on every call.
    ''' </summary>
    Private Sub SwapGates(ByVal LH As Char, ByVal RH As Char)
        Dim X As Integer, Y As Integer

        If LH = "O"c Then
            ' If the called colour is 2 or 102, another colour holding 2 or 102 is lowered to 1 or
            ' 101, with green checked before blue in this branch. If the third colour also holds 1
            ' or 101, that colour's gate pair is swapped by a recursive call, whose cell swap
            ' happens before this call's own swap.
            If OnRed(MapID) < 50 Then
                If OnGreen(MapID) = 102 Then

                    OnGreen(MapID) = 101
                    If OnBlue(MapID) = 101 Then SwapGates("S"c, "T"c)
                Else
                    If OnBlue(MapID) = 102 Then
                        OnBlue(MapID) = 101
                        If OnGreen(MapID) = 101 Then SwapGates("Q"c, "R"c)
                    End If
                End If
                ' For example, with OnRed = 1, OnGreen = 102 and OnBlue = 101, a call with "O"
                ' sets OnGreen to 101 and then calls SwapGates with "S". That call sets OnBlue to
                ' 2, and OnRed then becomes 102.
                OnRed(MapID) = 102
            Else
                If OnGreen(MapID) = 2 Then
                    OnGreen(MapID) = 1
                    If OnBlue(MapID) = 1 Then SwapGates("S"c, "T"c)
                Else
                    If OnBlue(MapID) = 2 Then
                        OnBlue(MapID) = 1
                        If OnGreen(MapID) = 1 Then SwapGates("Q"c, "R"c)
                    End If
                End If
                OnRed(MapID) = 2
            End If
        ElseIf LH = "Q"c Then
            If OnGreen(MapID) < 50 Then
                If OnBlue(MapID) = 102 Then
                    OnBlue(MapID) = 101
                    If OnRed(MapID) = 101 Then SwapGates("O"c, "P"c)
                Else
                    If OnRed(MapID) = 102 Then
                        OnRed(MapID) = 101
                        If OnBlue(MapID) = 101 Then SwapGates("S"c, "T"c)

                    End If
                End If
                OnGreen(MapID) = 102
            Else
                If OnBlue(MapID) = 2 Then
                    OnBlue(MapID) = 1
                    If OnRed(MapID) = 1 Then SwapGates("O"c, "P"c)
                Else
                    If OnRed(MapID) = 2 Then
                        OnRed(MapID) = 1
                        If OnBlue(MapID) = 1 Then SwapGates("S"c, "T"c)

                    End If
                End If
                OnGreen(MapID) = 2
            End If
        ElseIf LH = "S"c Then
            If OnBlue(MapID) < 50 Then
                If OnRed(MapID) = 102 Then
                    OnRed(MapID) = 101
                    If OnGreen(MapID) = 101 Then SwapGates("Q"c, "R"c)
                Else
                    If OnGreen(MapID) = 102 Then
                        OnGreen(MapID) = 101
                        If OnRed(MapID) = 101 Then SwapGates("O"c, "P"c)
                    End If
                End If
                OnBlue(MapID) = 102
            Else
                If OnRed(MapID) = 2 Then
                    OnRed(MapID) = 1
                    If OnGreen(MapID) = 1 Then SwapGates("Q"c, "R"c)
                Else
                    If OnGreen(MapID) = 2 Then
                        OnGreen(MapID) = 1
                        If OnRed(MapID) = 1 Then SwapGates("O"c, "P"c)
                    End If
                End If
                OnBlue(MapID) = 2
            End If
        End If

        ' A whole cell starting with LH becomes just RH, and the
        ' reverse, dropping any text after the first character. The Else keeps a swapped cell from
        ' being swapped back in the same pass.
        For Y = 0 To MY
            For X = 0 To MX
                If Map(X, Y, MapID).Chars(0) = LH Then
                    Map(X, Y, MapID) = RH
                Else
                    If Map(X, Y, MapID).Chars(0) = RH Then Map(X, Y, MapID) = LH
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Always returns "0" whatever the position, so every picked-up item cell becomes a "0" tile.
    ''' </summary>
    Private Function SuitableReplacement(ByVal X As Integer, ByVal Y As Integer) As String
        Return "0"
    End Function

End Class
