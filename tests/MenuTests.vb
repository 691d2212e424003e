Public Class MenuTests
    ''' <summary>Job 2, main menu: the cursor is clamped to rows 0 to 2, and Enter on row 0 starts a test run.</summary>
    <Fact>
    Public Sub MenuCursorClampsAndEnterStartsTestRun()
        Dim Shown As New List(Of String)
        Dim G As New Game(Function(Gm, Pass)
                              Select Case Pass
                                  Case 2
                                      For I As Integer = 1 To 4 : Gm.KeyUp(Keys.Down) : Next
                                  Case 4
                                      Shown.Add(Gm.Text(4))
                                      For I As Integer = 1 To 4 : Gm.KeyUp(Keys.Up) : Next
                                  Case 6
                                      Shown.Add(Gm.Text(2))
                                      Gm("Tick") = 30
                                      Gm.KeyUp(Keys.Enter)
                              End Select
                              Return Pass < 8
                          End Function)
        Assert.Equal({"        * CONTROLS", "        * TEST RUN (DO NOT SAVE)"}, Shown)
        Assert.Equal(Form1.DispModes.Regular, G("Dispmode"))
        Assert.Equal("", G("Filename"))
    End Sub

    ''' <summary>
    ''' Job 3, controls screen: row 0 swaps arrows for W/A/S/D, a row's Enter takes the next key
    ''' released as its binding, and row 7 writes ctrls.txt, which the next start reads back.
    ''' </summary>
    <Fact>
    Public Sub ControlsScreenSwapsBindsAndSavesForTheNextStart()
        Dim G As New Game()
        G("Cursorloc") = 2
        G.KeyUp(Keys.Enter)
        Assert.Equal(Form1.DispModes.ControlSetup, G("Dispmode"))
        G.KeyUp(Keys.Enter)
        Assert.Equal({Keys.W, Keys.A, Keys.S, Keys.D}, {G("UpKey"), G("LeftKey"), G("DownKey"), G("RightKey")})
        G.KeyUp(Keys.Down) : G.KeyUp(Keys.Enter) : G.KeyUp(Keys.F)
        Assert.Equal(Keys.F, G("InteractKey"))
        For I As Integer = 1 To 8 : G.KeyUp(Keys.Down) : Next
        Assert.Equal(7, G("ControlCursorloc"))
        G.KeyUp(Keys.Enter)
        Assert.Equal(Form1.DispModes.MainMenu, G("Dispmode"))

        Dim Again As New Game(G.Folder, Function(Gm, Pass) False)
        Assert.Equal({Keys.W, Keys.S, Keys.A, Keys.D, Keys.F, Keys.C}, {Again("UpKey"), Again("DownKey"), Again("LeftKey"), Again("RightKey"), Again("InteractKey"), Again("ClearKey")})
    End Sub

    ''' <summary>
    ''' Job 4, load screen: the slots are listed with their dates, the cursor is clamped to rows 0 to
    ''' 4, Delete does nothing on the back row and on a slot keeps it as Deleted.qls and saves the
    ''' current state over it, and Enter loads the slot and plays.
    ''' </summary>
    <Fact>
    Public Sub LoadScreenListsClearsAndLoadsSlots()
        Dim Shown As New List(Of String)
        Dim Slot2 As String = Nothing, Original As String() = Nothing, KeptOnBackRow As Boolean
        Dim G As New Game(Function(Gm, Pass)
                              Select Case Pass
                                  Case 1
                                      Slot2 = Gm.Folder & "\S2.qls"
                                      Gm("Cursorloc") = 1
                                      Gm.KeyUp(Keys.Enter)
                                  Case 3
                                      Shown.Add(Gm.Text(3))
                                      For I As Integer = 1 To 6 : Gm.KeyUp(Keys.Down) : Next
                                      Gm.KeyUp(Keys.Delete)
                                  Case 5
                                      Shown.Add(Gm.Text(6))
                                      KeptOnBackRow = File.Exists(Path.Combine(Gm.Folder, "Deleted.qls"))
                                      For I As Integer = 1 To 3 : Gm.KeyUp(Keys.Up) : Next
                                      Original = File.ReadAllLines(Slot2)
                                      Gm.Self = New Point(200, 220)
                                      Gm.KeyUp(Keys.Delete)
                                      Gm.Self = New Point(40, 40)
                                      Gm.KeyUp(Keys.Enter)
                              End Select
                              Return Pass < 6
                          End Function)
        Assert.Equal({"  FILE 2 " & File.GetLastWriteTime(Slot2).ToString("yyyy MMM dd HH:mm"), "* < BACK TO MAIN MENU"}, Shown)
        Assert.False(KeptOnBackRow)
        Assert.Equal(Original, File.ReadAllLines(Path.Combine(G.Folder, "Deleted.qls")))
        Assert.Equal(New Point(200, 220), G.Self)
        Assert.Equal(Slot2, G("Filename"))
        Assert.Equal(Form1.DispModes.Regular, G("Dispmode"))
    End Sub
End Class
