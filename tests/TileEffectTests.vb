''' <summary>Jobs 10, 11 and 14: crevices, stairs, warpstone, checkpoint and the roll call they start.</summary>
Public Class TileEffectTests
    ''' <summary>Job 10, crevices and jumping: falling in starts the death sequence, jump boots carry the player over.</summary>
    <Fact>
    Public Sub CreviceKillsAndJumpBootsCarryOver()
        Dim G As New Game()
        G.Cell(5, 5) = ";"
        G.StepFrom(104, 100, Keys.Left)
        Assert.Equal(Form1.DispModes.Death, G("Dispmode"))

        G("Dispmode") = Form1.DispModes.Regular
        G("HasJumpBoots") = True
        G.StepFrom(104, 100, Keys.Left)
        For I As Integer = 1 To 3 : G.Walk() : Next
        Assert.Equal(New Point(88, 100), G.Self)
        Assert.Equal(0, G("JumpCooldown"))
        Assert.Equal(Form1.DispModes.Regular, G("Dispmode"))
    End Sub

    ''' <summary>Job 11, stairs: ">" and "<" change map and world cell; a landing in a wall is pushed back, or kills.</summary>
    <Fact>
    Public Sub StairsChangeMapAndPushBackALandingInAWall()
        Dim G As New Game()
        G.EnterCell(2, 2, 4)
        CType(G("WorldMapIndex"), Integer(,))(7, 8) = 5
        CType(G("WorldMapIndex"), Integer(,))(1, 1) = 3
        G.Cell(5, 5) = ">" : G.Cell(6, 5) = ">"
        G.Cell(5, 5, 5) = "3"
        G.StepFrom(116, 100, Keys.Left)
        Assert.Equal(5, G("MapID"))
        Assert.Equal(New Point(7, 8), G("SGV"))
        For I As Integer = 1 To 3 : G.Walk() : Next
        Assert.Equal(New Point(120, 100), G.Self)
        Assert.Equal(0, G("LandResolve"))
        Assert.NotEqual(Form1.DispModes.Death, G("Dispmode"))

        ' "<" leads up, and a landing that four pushes can't clear kills.
        G.Cell(1, 1) = "<"
        G.Cell(1, 1, 4) = "3" : G.Cell(2, 1, 4) = "3"
        G("TeleportCooldown") = 0
        G.StepFrom(24, 20, Keys.Left)
        Assert.Equal(4, G("MapID"))
        For I As Integer = 1 To 4 : G.Walk() : Next
        Assert.Equal(Form1.DispModes.Death, G("Dispmode"))
    End Sub

    ''' <summary>
    ''' Job 11, warpstone, and job 14, flag roll call: the warpstone leads to the shrine, map MM, where
    ''' the roll call marks a held SFlag and says "You are the winner." only with all twelve.
    ''' </summary>
    <Fact>
    Public Sub WarpstoneStartsTheRollCallOnTheShrine()
        Dim Seen As New List(Of Object)
        Dim G As New Game(Function(Gm, Pass)
                              Select Case Pass
                                  Case 1
                                      CType(Gm("WorldMapIndex"), Integer(,))(9, 9) = 262
                                      Gm("SFlagFlags") = 1
                                      Gm("Dispmode") = Form1.DispModes.Regular
                                      Gm.Cell(5, 5) = " "
                                      Gm.StepFrom(104, 100, Keys.Left)
                                      Seen.AddRange({Gm("Dispmode"), Gm("MapID"), Gm("SGV")})
                                      Gm("SecTick") = 50
                                  Case 2
                                      Seen.AddRange({Gm.Cell(19, 5), Gm.Cell(19, 7)})
                                      Gm("SecTick") = 1200
                                  Case 3
                                      Seen.Add(Gm.Text(0).StartsWith("You are the winner."))
                                      Gm("SFlagFlags") = 4095
                                      Gm("SecTick") = 1200
                                  Case 4
                                      Seen.Add(Gm.Text(0).StartsWith("You are the winner."))
                                      Gm("SecTick") = 1300
                                  Case 5
                                      Seen.Add(Gm("Dispmode"))
                              End Select
                              Return Pass < 5
                          End Function)
        Assert.Equal(New Object() {Form1.DispModes.FlagRoll, 262, New Point(9, 9), "'", "0", False, True, Form1.DispModes.Regular}, Seen)
    End Sub

    ''' <summary>Job 11, checkpoint: it writes the slot and moves the restart point; a test run writes none.</summary>
    <Fact>
    Public Sub CheckpointSavesTheSlotAndMovesTheRestartPoint()
        Dim G As New Game()
        Dim Files As Integer = Directory.GetFiles(G.Folder).Length
        G.Cell(5, 5) = "%"
        G.StepFrom(104, 100, Keys.Left)
        Assert.Equal(New Point(140, 420), G("SavePointSelf"))
        Assert.Equal(Files, Directory.GetFiles(G.Folder).Length)

        G("Filename") = Path.Combine(G.Folder, "S2.qls")
        G.StepFrom(104, 100, Keys.Left)
        Assert.Equal(New Point(100, 100), G("SavePointSelf"))
        Assert.Equal({"100", "100"}, File.ReadAllLines(Path.Combine(G.Folder, "S2.qls")).Take(2))
    End Sub
End Class
