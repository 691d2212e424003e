''' <summary>Jobs 6, 13, 16 and 18: what Form1_Load's loop itself does in play.</summary>
Public Class PlayTests
    ''' <summary>Job 6, region scroll: walking off the right edge slides the player to the next world cell.</summary>
    <Fact>
    Public Sub WalkingOffAnEdgeScrollsToTheNextCell()
        ' Game runs this callback once per pass with the pass number, and its Boolean result
        ' decides whether another pass runs; the Seen.Count checks make each later branch fire
        ' once, in order, as the scroll advances.
        Dim Seen As New List(Of Object)
        Dim G As New Game(Function(Gm, Pass)
                              If Pass = 1 Then
                                  Gm.EnterCell(5, 5, 8)
                                  Gm("Dispmode") = Form1.DispModes.Regular
                                  ' Tiles are 20 px, so (39, 21) covers X 780 to 799 and Y 420 to
                                  ' 439, the tile the first 4 px step from X 776 enters; clearing
                                  ' it keeps a wall from stopping the walk before the edge.
                                  Gm.Cell(39, 21) = "0"
                                  Gm.Self = New Point(776, 420)
                                  Gm.KeyDown(Keys.Right)
                              ElseIf Seen.Count = 0 AndAlso Gm("Dispmode") = Form1.DispModes.Scroll Then
                                  Seen.AddRange({Gm("ScrollDir"), Gm.Self})
                                  Gm.KeyUp(Keys.Right)
                                  ' Moving SecTick close to each threshold shortens the wait, and
                                  ' the later checks use >= and > so they don't depend on how far
                                  ' SecTick moves in one pass.
                                  Gm("SecTick") = 24
                              ElseIf Seen.Count = 2 AndAlso Gm("SecTick") >= 26 Then
                                  Seen.AddRange({Gm("SGV"), Gm("MapID")})
                                  Gm("SecTick") = 49
                              ElseIf Seen.Count = 4 AndAlso Gm("SecTick") > 50 Then
                                  Seen.Add(Gm.Self)
                                  Gm("SecTick") = 74
                              ElseIf Seen.Count = 5 AndAlso Gm("Dispmode") = Form1.DispModes.Regular Then
                                  Return False
                              End If
                              Return Pass < 300
                          End Function)
        ' Moving right gives ScrollDir 2, the scroll starts after one step to X 780, the world
        ' cell goes from (5, 5) to (6, 5) with map 0 there, and the player lands back at X 20 on
        ' the same row.
        Assert.Equal(New Object() {2, New Point(780, 420), New Point(6, 5), 0, New Point(20, 420)}, Seen)
        Assert.Equal(Form1.DispModes.Regular, G("Dispmode"))
    End Sub

    ''' <summary>Scrolling out of maps 66, 222, 69 and 227 jumps three columns and two rows.</summary>
    <Fact>
    Public Sub ScrollJumpsOnFourMaps()
        ' Each pair is a map ID and the ScrollDir to start from it.
        Dim Cases As Integer()() = {New Integer() {66, 2}, New Integer() {222, 3}, New Integer() {69, 0}, New Integer() {227, 1}}
        Dim Moves As New List(Of Point)
        Dim Started As Boolean
        Dim G As New Game(Function(Gm, Pass)
                              ' Moves.Count is also the index of the case under way, so each
                              ' recorded move moves on to the next map.
                              Dim K As Integer = Moves.Count
                              If Not Started Then
                                  ' Started alternates: one pass starts a scroll from world cell
                                  ' (8, 8), and a later pass, once SecTick reaches 26, records
                                  ' where SGV went.
                                  Gm.EnterCell(8, 8, Cases(K)(0))
                                  Gm("Dispmode") = Form1.DispModes.Scroll
                                  Gm("ScrollDir") = Cases(K)(1)
                                  Gm("SecTick") = 24
                                  Started = True
                              ElseIf Gm("SecTick") >= 26 Then
                                  ' Taking away (8, 8) leaves the jump itself, e.g. (5, 10) would
                                  ' record as (-3, 2).
                                  Moves.Add(CType(Gm("SGV"), Point) - New Size(8, 8))
                                  Started = False
                              End If
                              Return Moves.Count < 4 AndAlso Pass < 300
                          End Function)
        Assert.Equal({New Point(-3, 2), New Point(-3, -2), New Point(3, -2), New Point(3, 2)}, Moves)
    End Sub

    ''' <summary>Job 13, death and retry: RetryKey starts the death sequence, which ends with a respawn at the last save point.</summary>
    <Fact>
    Public Sub RetryDiesAndRespawnsAtTheSavePoint()
        Dim Seen As New List(Of Object)
        Dim G As New Game(Function(Gm, Pass)
                              If Pass = 1 Then
                                  Gm("Dispmode") = Form1.DispModes.Regular
                                  ' The respawn world cell (2, 2) is given map 9 so the final
                                  ' MapID shows the respawn read the world map there.
                                  CType(Gm("WorldMapIndex"), Integer(,))(2, 2) = 9
                                  Gm("SavePointSelf") = New Point(60, 60)
                                  Gm("SavePointSGV") = New Point(2, 2)
                                  Gm.Self = New Point(300, 300)
                                  Gm.KeyUp(Keys.R)
                                  ' Dispmode and SecTick are read straight after the key, so they
                                  ' show R alone switched to Death and reset SecTick to 0.
                                  Seen.AddRange({Gm("Dispmode"), Gm("SecTick")})
                              ElseIf Pass = 3 Then
                                  ' Setting SecTick to 50 skips most of the death sequence; the
                                  ' next branch waits for play to resume and then records where it
                                  ' put the player.
                                  Gm("SecTick") = 50
                              ElseIf Gm("Dispmode") = Form1.DispModes.Regular Then
                                  Seen.AddRange({Gm.Self, Gm("SGV"), Gm("MapID")})
                                  Return False
                              End If
                              Return Pass < 300
                          End Function)
        Assert.Equal(New Object() {Form1.DispModes.Death, 0, New Point(60, 60), New Point(2, 2), 9}, Seen)
    End Sub

    ''' <summary>
    ''' Job 16, pause and camera: while paused nothing moves and the gates keep still; CameraKey makes
    ''' the camera follow the player; unpaused, the held key moves and X and Y swap on a 16th tick.
    ''' </summary>
    <Fact>
    Public Sub PauseHoldsPlayAndTheCameraFollows()
        Dim Seen As New List(Of Object)
        Dim G As New Game(Function(Gm, Pass)
                              Select Case Pass
                                  Case 1
                                      Gm("Dispmode") = Form1.DispModes.Regular
                                      Gm.Self = New Point(300, 300)
                                      Gm.Cell(3, 3) = "X"
                                      Gm.KeyDown(Keys.Right)
                                      ' Pause goes through KeyDown here, while V, the camera key,
                                      ' goes through KeyUp.
                                      Gm.KeyDown(Keys.Pause)
                                      Gm.KeyUp(Keys.V)
                                      ' Tick 16 would swap the X gate at (3, 3) if play weren't
                                      ' paused, so an unchanged "X" on the next pass shows the
                                      ' pause held it.
                                      Gm("Tick") = 16
                                  Case 2
                                      Dim Camera As Microsoft.DirectX.Vector3 = Gm("Camera")
                                      Seen.AddRange({Gm.Self.X, Gm.Cell(3, 3), Camera.X, Camera.Y, Camera.Z})
                                      ' A second Pause press resumes, and Tick is set to 16 again
                                      ' so the swap to "Y" can happen on pass 3.
                                      Gm.KeyDown(Keys.Pause)
                                      Gm("Tick") = 16
                                  Case 3
                                      Seen.AddRange({Gm.Self.X > 300, Gm.Cell(3, 3)})
                              End Select
                              Return Pass < 3
                          End Function)
        ' While paused the held Right key left X at 300 and the gate stayed "X", and the camera
        ' sat at (299, 301, 700).
        Assert.Equal(New Object() {300, "X", 299.0F, 301.0F, 700.0F, True, "Y"}, Seen)
    End Sub

    ''' <summary>Job 18, quit: one Escape doesn't quit; a second within 60 passes ends the loop and closes the window.</summary>
    <Fact>
    Public Sub EscapeTwiceWithinSixtyPassesQuits()
        Dim StillRunning As Boolean, FirstPress As Integer
        Dim G As New Game(Function(Gm, Pass)
                              If Pass = 1 Then
                                  Gm.KeyDown(Keys.Escape)
                              ElseIf Gm("ExitCooldown") < 0 AndAlso FirstPress = 0 Then
                                  StillRunning = Gm("Running")
                                  Gm.KeyDown(Keys.Escape)
                                  FirstPress = Pass
                              ElseIf FirstPress > 0 AndAlso Pass = FirstPress + 5 Then
                                  Gm.KeyDown(Keys.Escape)
                              End If
                              Return Pass < 600
                          End Function)
        Assert.True(StillRunning)
        Assert.False(G("Running"))
        Assert.True(G.F.IsDisposed)
    End Sub
End Class
