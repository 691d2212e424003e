''' <summary>Jobs 7 and 8: interacting with the cell ahead, and picking items up.</summary>
Public Class InteractTests
    ''' <summary>
    ''' Job 7, interact: InteractKey reads a sign, flips a switch both ways, opens "/" only with a
    ''' pass and each lock only with its key, and off a lift's place only snaps onto the lift.
    ''' </summary>
    <Fact>
    Public Sub InteractReadsSignsFlipsSwitchesOpensLocksAndSnapsOntoLifts()
        Dim G As New Game()
        G("Dispmode") = Form1.DispModes.Regular
        G.Self = New Point(100, 100)
        G("SDir") = 2
        G.Cell(6, 5) = "?Mind the gap."
        G.KeyUp(Keys.Space)
        Assert.StartsWith("Mind the gap.", G.Text(0))
        Dim Flips As New List(Of String)
        G.Cell(6, 5) = "+"
        G.KeyUp(Keys.Space) : Flips.Add(G.Cell(6, 5))
        G.KeyUp(Keys.Space) : Flips.Add(G.Cell(6, 5))
        G.Cell(6, 5) = "/"
        G.KeyUp(Keys.Space) : Flips.Add(G.Cell(6, 5))
        G("Passes") = 1
        G.KeyUp(Keys.Space) : Flips.Add(G.Cell(6, 5))
        For Each Lock As String() In {New String() {"(", "RedKeys"}, New String() {")", "GreenKeys"}, New String() {"*", "BlueKeys"}}
            G.Cell(6, 5) = Lock(0)
            G.KeyUp(Keys.Space) : Flips.Add(G.Cell(6, 5))
            G(Lock(1)) = 1
            G.KeyUp(Keys.Space) : Flips.Add(G.Cell(6, 5) & G(Lock(1)).ToString)
        Next
        Assert.Equal({"-", "+", "/", "0", "(", "-0", ")", "-0", "*", "-0"}, Flips)
        Assert.Equal(0, G("Passes"))

        G("SelfLift") = 1
        CType(G("Skilift"), Point())(1) = New Point(96, 104)
        G.Cell(6, 5) = "+"
        G.KeyUp(Keys.Space)
        Assert.Equal(New Point(96, 104), G.Self)
        Assert.Equal("+", G.Cell(6, 5))
    End Sub

    ''' <summary>
    ''' Job 8, pick up: an item that LoadMap read from "!name@" is taken by walking onto it, the
    ''' cell is cleared and the find is shown; SFlags set their bit and split and save, numbers are
    ''' points.
    ''' </summary>
    <Fact>
    Public Sub ItemsArePickedUpFromTheLoadedMap()
        Dim G As New Game()
        Dim Rows As New List(Of String)
        For Y As Integer = 0 To 29
            Rows.Add(If(Y = 5, "3" & New String("0"c, 5) & "!Red Key@?Read me@" & New String("0"c, 32) & "3", "3" & New String("0"c, 38) & "3"))
        Next
        File.WriteAllLines(Path.Combine(G.Folder, "files", "test.qrl"), Rows)
        G.Run("LoadMap", G.Folder & "\files\test.qrl", 7)
        Assert.Equal({"!Red Key", "?Read me", "0"}, {G.Cell(6, 5, 7), G.Cell(7, 5, 7), G.Cell(8, 5, 7)})
        G("MapID") = 7
        G.StepFrom(124, 100, Keys.Left)
        Assert.Equal({"1", "0"}, {G("RedKeys").ToString, G.Cell(6, 5)})
        Assert.StartsWith("Found Red Key!", G.Text(0))

        Dim Found As New Dictionary(Of String, String) From {{"Green Key", "GreenKeys"}, {"Blue Key", "BlueKeys"}, {"Raft", "HasRaft"}, {"Jump Boots", "HasJumpBoots"}, {"Pass", "Passes"}, {"Icon", "IconCount"}, {"CarModel", "CarModels"}}
        For Each Item As KeyValuePair(Of String, String) In Found
            G.Cell(6, 5) = "!" & Item.Key
            G.StepFrom(124, 100, Keys.Left)
            Assert.True(CBool(G(Item.Value)), Item.Key)
        Next

        G("Filename") = Path.Combine(G.Folder, "S3.qls")
        G("Tick") = 4321
        G.Cell(6, 5) = "!SFlag 8"
        G.StepFrom(124, 100, Keys.Left)
        Assert.Equal(128, G("SFlagFlags"))
        Assert.Equal(4321, CType(G("TimeSplits"), Integer())(7))
        Assert.Equal("128", File.ReadAllLines(Path.Combine(G.Folder, "S3.qls"))(11))

        G.Cell(6, 5) = "!500"
        G.StepFrom(124, 100, Keys.Left)
        Assert.Equal(500, G("Score"))
        Assert.StartsWith("Found 500 points!", G.Text(0))
    End Sub
End Class
