''' <summary>Jobs 12, 15 and 17: lifts and beasts, area properties and music, saving and loading.</summary>
Public Class WorldTests
    ''' <summary>Job 12, lifts and beasts: a lift carries the player by its own move, and a beast kills only on overlap, not on touching edges; each screen sets its own beasts' paths.</summary>
    <Fact>
    Public Sub LiftsCarryAndBeastsKillOnlyOnOverlap()
        Dim G As New Game()
        G("MapID") = 23
        G("Tick") = 0
        G.Run("SkiPsn")
        G.Self = New Point(282, 102)
        G("Tick") = 24
        G.Run("SkiPsn")
        Assert.Equal(New Point(312, 102), G.Self)
        Assert.Equal(1, G("SelfLift"))
        Assert.Equal(4.0F, G("SHigh"))

        G("MapID") = 93
        G("Tick") = 0
        For Each Touching As Point In {New Point(296, 344), New Point(300, 350), New Point(264, 350)}
            G.Self = Touching
            G.Run("BeastPsn")
        Next
        Assert.NotEqual(Form1.DispModes.Death, G("Dispmode"))
        G.Self = New Point(296, 345)
        G.Run("BeastPsn")
        Assert.Equal(Form1.DispModes.Death, G("Dispmode"))
        Assert.Equal(0, G("SecTick"))

        ' On screen 199 beast 1 keeps to Y 420, and beast 2 takes that as its X.
        G("MapID") = 199
        G.Run("BeastPsn")
        Dim Beasts As Point() = CType(G("Beasts"), Point())
        Assert.Equal({420, 420}, {Beasts(1).Y, Beasts(2).X})
    End Sub

    ''' <summary>
    ''' Job 15, area properties: each area shows its banner and plays its music, restarted only for a
    ''' new file, and turns on its fog, rain, alert lights, depth layer and winds.
    ''' </summary>
    <Fact>
    Public Sub AreasSetBannerMusicAndEffects()
        Dim G As New Game()
        Dim Music As Object = G("Bbx")
        Dim Player As Object = Music.GetType().GetProperty("Bbx", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).GetValue(Music)
        Player.CurrentPosition = 12.5
        G.EnterCell(3, 3, 7)
        Assert.StartsWith("---------------------Fort Oak---------------------", G.Text(0))
        Assert.EndsWith("\songfire.mid", Music.Mfn)
        Assert.Equal(12.5, Player.CurrentPosition)
        G.Cell(12, 4, 30) = "&" : G.EnterCell(3, 3, 30)
        Assert.EndsWith("\lonelybay.mid", Music.Mfn)
        Assert.Equal(0.0, Player.CurrentPosition)
        Assert.StartsWith("-----------Avito's Suspended Platforms-----------", G.Text(0))
        Assert.Equal({True, True, False, False, False}, {G("FogEnable"), G("HasDepth"), G("RainEnable"), G("AlertEnable"), G("WindsEnabled")})
        Assert.Equal(340.0F, CType(G("D9"), Microsoft.DirectX.Direct3D.Device).RenderState.FogStart)
        Assert.Equal(240, CType(G("WindLeft"), Integer())(0))

        G.Cell(12, 4, 81) = "&" : G.EnterCell(3, 3, 81)
        Assert.Equal({360, 420, 240, -400}, CType(G("WindLeft"), Integer()))
        Assert.Equal({True, False}, {G("WindsEnabled"), G("FogEnable")})
        Assert.Equal(702.0F, CType(G("D9"), Microsoft.DirectX.Direct3D.Device).RenderState.FogStart)
        G.EnterCell(3, 3, 147)
        Assert.True(G("RainEnable"))
        Assert.Contains(CType(G("Rain"), Microsoft.DirectX.Vector3()), Function(V) V.Z >= 150)
        G.EnterCell(3, 3, 163)
        Assert.Equal({True, False, False}, {G("AlertEnable"), G("RainEnable"), G("HasDepth")})
    End Sub

    ''' <summary>The music player keeps its volume within 0 to 100.</summary>
    <Fact>
    Public Sub MusicVolumeStaysWithinRange()
        Dim Music As New Sonic3
        Dim Kept As New List(Of Integer)
        For Each Percent As Integer In {150, -20, 55}
            Music.SetMusicVolume(Percent)
            Kept.Add(Music.MusicVol)
        Next
        Assert.Equal({100, 0, 55}, Kept)
    End Sub

    ''' <summary>Job 17, save and load: the 223-line save is read back in the order it was written, into the restart point too.</summary>
    <Fact>
    Public Sub SaveAndLoadRoundTrip()
        Dim G As New Game()
        Dim Slot As String = Path.Combine(G.Folder, "S4.qls")
        G.Self = New Point(200, 240) : G("SGV") = New Point(3, 4)
        G("HasRaft") = True : G("BlueKeys") = 3 : G("SFlagFlags") = 2049 : G("Score") = 700 : G("Tick") = 999
        CType(G("TimeSplits"), Integer())(11) = 77
        G.Cell(34, 4, 5) = "?Saved sign" : G.Cell(5, 6, 259) = "W"
        G.Run("SaveGame", Slot)
        Assert.Equal(223, File.ReadAllLines(Slot).Length)

        G.Self = New Point(20, 20) : G("SGV") = New Point(0, 0)
        G("HasRaft") = False : G("BlueKeys") = 0 : G("SFlagFlags") = 0 : G("Score") = 0 : G("Tick") = 0
        CType(G("TimeSplits"), Integer())(11) = 0
        G.Cell(34, 4, 5) = "0" : G.Cell(5, 6, 259) = "0"
        G("SavePointSelf") = Point.Empty
        G.Run("LoadGame", Slot)
        Assert.Equal({"{X=200,Y=240}", "{X=3,Y=4}", "True", "3", "2049", "700", "999", "77", "?Saved sign", "W", "{X=200,Y=240}"},
                     {G.Self.ToString, G("SGV").ToString, G("HasRaft").ToString, G("BlueKeys").ToString, G("SFlagFlags").ToString, G("Score").ToString, G("Tick").ToString,
                      CType(G("TimeSplits"), Integer())(11).ToString, G.Cell(34, 4, 5), G.Cell(5, 6, 259), G("SavePointSelf").ToString})
    End Sub

    ''' <summary>A save with a malformed number fails to load.</summary>
    <Fact>
    Public Sub MalformedSaveFailsToLoad()
        Dim G As New Game()
        Dim Slot As String = Path.Combine(G.Folder, "S1.qls")
        Dim Lines As String() = File.ReadAllLines(Slot)
        Lines(5) = "many"
        File.WriteAllLines(Slot, Lines)
        Dim Failure As Exception = Assert.ThrowsAny(Of Exception)(Sub() G.Run("LoadGame", Slot))
        Assert.IsType(Of FormatException)(Failure.InnerException)
    End Sub
End Class
