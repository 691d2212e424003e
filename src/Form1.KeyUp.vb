' Turns key releases into actions for the current display mode. On the main menu, the save-slot
' screen and the control setup screen, arrows move a clamped cursor and Enter switches Dispmode;
' in control setup, Enter on a binding row sets ModifyKey and the next released key becomes that
' binding. Any other mode counts as play: direction releases clear the Go flags, and other bound
' keys toggle walking or the camera, start a retry, build a status panel, or act on the map cells
' in front of the player. Text goes through the shared CusText, CusLines and TextTimer fields, and
' SetupFonts is called once the text is in place.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Because this handles KeyUp, each action happens once per press, when the key is released,
    ''' and holding a key never repeats it.
    ''' </summary>
    Private Sub Form1_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp

        ' Count is the loop index for both SFlag loops in the status panel below.
        Dim Count As Integer

        ' The main menu has three rows, 0 to 2, and the ends clamp instead of wrapping.
        If Dispmode = DispModes.MainMenu Then
            'Moving around the Menu
            If e.KeyCode = Keys.Down Then
                ' For example, Down on row 2 gives 3, which is pulled back to 2.
                Cursorloc += 1
                If Cursorloc >= 3 Then Cursorloc = 2
            ElseIf e.KeyCode = Keys.Up Then
                Cursorloc -= 1
                If Cursorloc < 0 Then Cursorloc = 0
                ' If enter is pressed...
            ElseIf e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Right Then
                ' Row 0 starts play with Tick set to 0, and Tick is what the status panel shows as
                ' Time.
                If Cursorloc = 0 Then
                    Dispmode = DispModes.Regular
                    Tick = 0
                ElseIf Cursorloc = 2 Then
                    Dispmode = DispModes.ControlSetup
                    ' ControlCursorloc is shared by the control screen and the save-slot screen,
                    ' so each entry resets it to 0.
                    ControlCursorloc = 0
                ElseIf Cursorloc = 1 Then
                    Dispmode = DispModes.ContinueScreen
                    ControlCursorloc = 0
                End If
            End If

        ElseIf Dispmode = DispModes.ContinueScreen Then
            ' The save-slot screen has five rows: 0 to 3 are slots and 4 returns to the main menu.
            If e.KeyCode = Keys.Down Then
                ControlCursorloc += 1
                If ControlCursorloc >= 5 Then
                    ControlCursorloc = 4
                End If
            ElseIf e.KeyCode = Keys.Up Then
                ControlCursorloc -= 1
                If ControlCursorloc < 0 Then ControlCursorloc = 0
            ElseIf e.KeyCode = Keys.Enter OrElse e.KeyCode = Keys.Right Then
                If ControlCursorloc = 4 Then
                    Dispmode = DispModes.MainMenu
                Else
                    ' The + is done before the &, so row 0 gives "S1.qls" and row 3 gives "S4.qls"
                    ' in the startup folder.
                    Filename = Application.StartupPath & "\S" & ControlCursorloc + 1 & ".qls"
                    ' LoadGame runs first, then MapApplyProperties, and play resumes only after
                    ' both.
                    LoadGame(Filename)
                    MapApplyProperties()
                    Dispmode = DispModes.Regular
                End If
            ElseIf e.KeyCode = Keys.Delete Then
                ' Delete on a slot row first copies that slot to Deleted.qls, overwriting any
                ' earlier copy because of the True argument. It then calls SaveGame on the slot's
                ' path with the current game state. If the slot file does not exist, File.Copy
                ' throws before SaveGame runs.
                If ControlCursorloc < 4 Then
                    IO.File.Copy(Application.StartupPath & "\S" & ControlCursorloc + 1 & ".qls", Application.StartupPath & "\Deleted.qls", True)
                    SaveGame(Application.StartupPath & "\S" & ControlCursorloc + 1 & ".qls")
                End If
            End If
        ElseIf Dispmode = DispModes.ControlSetup Then
            ' ModifyKey is set by the release of Enter on a binding row, so the next key released,
            ' whichever it is, becomes the binding. That includes arrows and Enter.
            If ModifyKey = True Then
                ' Only rows 1 to 6 can reach here, because row 0 toggles the movement keys and row
                ' 7 exits without setting ModifyKey.
                Select Case ControlCursorloc
                    Case 1
                        InteractKey = e.KeyCode
                    Case 2
                        ClearKey = e.KeyCode
                    Case 3
                        WalkKey = e.KeyCode
                    Case 4
                        RetryKey = e.KeyCode
                    Case 5
                        DisplayKey = e.KeyCode
                    Case 6
                        CameraKey = e.KeyCode
                End Select
                ' The flag is cleared after a single key, so the following release navigates the
                ' menu again.
                ModifyKey = False
            Else
                ' The control screen has eight rows, 0 to 7.
                If e.KeyCode = Keys.Down Then
                    ControlCursorloc += 1
                    If ControlCursorloc >= 8 Then
                        ControlCursorloc = 7
                    End If
                ElseIf e.KeyCode = Keys.Up Then
                    ControlCursorloc -= 1
                    If ControlCursorloc < 0 Then ControlCursorloc = 0
                ElseIf e.KeyCode = Keys.Enter Then
                    ' Row 7 leaves to the main menu and saves the current bindings with
                    ' SaveControls.
                    If ControlCursorloc = 7 Then
                        Dispmode = DispModes.MainMenu
                        SaveControls()
                    Else
                        If ControlCursorloc > 0 Then
                            ModifyKey = True
                        Else
                            ' Row 0 switches the four movement keys as a set, and only UpKey is
                            ' tested. If UpKey is W, all four become arrows; any other UpKey, even
                            ' a custom one, gives W, A, S and D.
                            If UpKey = Keys.W Then
                                UpKey = Keys.Up
                                LeftKey = Keys.Left
                                RightKey = Keys.Right
                                DownKey = Keys.Down
                            Else
                                UpKey = Keys.W
                                LeftKey = Keys.A
                                RightKey = Keys.D
                                DownKey = Keys.S
                            End If
                        End If
                    End If

                End If
            End If
        Else
            ' This branch covers Regular and every Dispmode not tested above. The ElseIf chain
            ' takes the first binding that matches. If two bindings share a key, only the earlier
            ' one acts; for example, a ClearKey equal to LeftKey only stops the left movement.
            If e.KeyCode = LeftKey Then
                GoLeft = False
            ElseIf e.KeyCode = UpKey Then
                GoUp = False
            ElseIf e.KeyCode = RightKey Then
                GoRight = False
            ElseIf e.KeyCode = DownKey Then
                GoDown = False
            ElseIf e.KeyCode = ClearKey Then
                ' Clear sets the text countdown to 1, while new text below sets it to 300.
                TextTimer = 1
            ElseIf e.KeyCode = WalkKey Then
                ' Resolute swaps between two values that add up to 5, for example 1 and 4, or 2
                ' and 3.
                Resolute = 5 - Resolute
            ElseIf e.KeyCode = CameraKey Then
                ZenithMode = Not ZenithMode
            ElseIf e.KeyCode = RetryKey Then
                ' Retry switches to the Death mode and restarts SecTick from 0.
                Dispmode = DispModes.Death
                SecTick = 0
            ElseIf e.KeyCode = DisplayKey Then
                ' Stringbase starts as Nothing, which & treats as an empty string, so the first
                ' append works.
                Dim Stringbase As String
                ' The percentage uses integer division and is truncated: a Score of 7 out of 9
                ' gives 700 \ 9 = 77%.
                CusText(0) = "Score: " & Score.ToString & "/" & MAXIMUMSCORE.ToString & ", " & (Score * 100 \ MAXIMUMSCORE).ToString & "%"
                CusText(1) = "Red Keys: " & RedKeys.ToString & _
                             "   Green Keys: " & GreenKeys.ToString
                CusText(2) = "Blue Keys: " & BlueKeys.ToString & _
                             "  Passes: " & Passes.ToString
                CusText(3) = "Car Models: " & CarModels.ToString & _
                             " Icons: " & IconCount.ToString & "   Time: " & Tick.ToString
                ' Shift binds tighter than And, so each pass tests bit Count of SFlagFlags and
                ' lists its 1-based number. For example, SFlagFlags = 5 has bits 0 and 2 set and
                ' gives "1 3 ".
                For Count = 0 To 11
                    Stringbase = Stringbase & If(SFlagFlags And 1 << Count, (Count + 1).ToString & " ", "")
                Next
                CusText(4) = "SFlags: " & Stringbase

                CusText(6) = ""
                CusText(7) = ""
                CusText(8) = ""
                CusText(9) = ""
                For Count = 0 To 11
                    If SFlagFlags And 1 << Count Then
                        Stringbase = Stringbase & ((Count + 1).ToString & " ")
                        ' Each time field divides the split by 216000, 3600 or 60 and keeps the
                        ' result Mod 60. For example, a split of 7384 gives 7384 \ 216000 = 0,
                        ' 7384 \ 3600 = 2 and 7384 \ 60 = 123, and 123 Mod 60 = 3, so it shows
                        ' "00:02:03". Any part below 60 is dropped.
                        CusText(6 + Count \ 3) = CusText(6 + Count \ 3) & "SF " & (Count + 1).ToString & ": " & _
                            ((TimeSplits(Count) \ 216000) Mod 60).ToString("00") & ":" & _
                            ((TimeSplits(Count) \ 3600) Mod 60).ToString("00") & ":" & _
                            ((TimeSplits(Count) \ 60) Mod 60).ToString("00") & " "
                    End If
                Next

                If HasRaft Then
                    CusText(5) = If(HasJumpBoots, _
                    "I am holding a raft and jump boots.", _
                    "I am holding a raft.")
                Else
                    CusText(5) = If(HasJumpBoots, _
                                    "I am holding jump boots.", _
                                    "")
                End If
                ' CusLines of 10 covers indices 0 to 9. The panel uses the same 300 countdown as
                ' interaction messages and is passed to SetupFonts right away.
                CusLines = 10
                TextTimer = 300
                SetupFonts(TextBfr, D9)
            ElseIf e.KeyCode = InteractKey Then
                ' When SelfLift is below 255, it indexes Skilift. If the player is not exactly at
                ' that lift's position, the first Interact release snaps the player there and does
                ' nothing else. Once the positions match, a later release falls through to the map
                ' checks.
                If SelfLift < 255 Then
                    If Me.Self.X <> Skilift(SelfLift).X OrElse _
                        Self.Y <> Skilift(SelfLift).Y Then
                        'Exit 100% of the time.
                        Self.X = Skilift(SelfLift).X
                        Self.Y = Skilift(SelfLift).Y
                        Exit Sub
                    End If
                End If
                ' The player is treated as a 16-pixel box at Self on a grid of 20-pixel cells. The
                ' code probes 4 pixels past the leading edge, at both corners of that edge. For
                ' example, facing left at X = 45 and Y = 30 gives column (45 - 4) \ 20 = 2 and
                ' rows 30 \ 20 = 1 and 46 \ 20 = 2.
                If SDir = 0 Then 'If I am facing left,
                    'First, check if the top left corner is interactive
                    If (Map((Self.X - 4) \ 20, Self.Y \ 20, MapID)(0)) = "?" Then
                        ' For a "?" cell, everything after the first character is shown as a
                        ' one-line message.
                        CusText(0) = Map((Self.X - 4) \ 20, Self.Y \ 20, MapID).Substring(1)
                        CusLines = 1
                        TextTimer = 300
                    ElseIf (Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID))(0) = "?" Then
                        CusText(0) = Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID).Substring(1)
                        CusLines = 1
                        TextTimer = 300
                    ElseIf (Map((Self.X - 4) \ 20, Self.Y \ 20, MapID))(0) = "+" Then
                        ' "+" becomes "-" here, and the last pair of checks turns "-" back into
                        ' "+", so the two kinds toggle each time.
                        Map((Self.X - 4) \ 20, Self.Y \ 20, MapID) = "-"
                    ElseIf (Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID))(0) = "+" Then
                        Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID) = "-"
                    ElseIf (Map((Self.X - 4) \ 20, Self.Y \ 20, MapID))(0) = "/" AndAlso Passes > 0 Then
                        Map((Self.X - 4) \ 20, Self.Y \ 20, MapID) = SuitableReplacement((Self.X - 4) \ 20, Self.Y \ 20)
                        Passes -= 1
                    ElseIf (Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID))(0) = "/" AndAlso Passes > 0 Then
                        Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID) = SuitableReplacement((Self.X - 4) \ 20, (Self.Y + 16) \ 20)
                        Passes -= 1
                    ElseIf (Map((Self.X - 4) \ 20, Self.Y \ 20, MapID))(0) = "(" Then
                        If RedKeys > 0 Then
                            RedKeys -= 1
                            Map((Self.X - 4) \ 20, Self.Y \ 20, MapID) = "-"
                        End If
                    ElseIf (Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID))(0) = "(" Then
                        If RedKeys > 0 Then
                            RedKeys -= 1
                            Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID) = "-"
                        End If
                    ElseIf (Map((Self.X - 4) \ 20, Self.Y \ 20, MapID))(0) = ")" Then
                        If GreenKeys > 0 Then
                            GreenKeys -= 1
                            Map((Self.X - 4) \ 20, Self.Y \ 20, MapID) = "-"
                        End If
                    ElseIf (Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID))(0) = ")" Then
                        If GreenKeys > 0 Then
                            GreenKeys -= 1
                            Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID) = "-"
                        End If
                    ElseIf (Map((Self.X - 4) \ 20, Self.Y \ 20, MapID))(0) = "*" Then
                        If BlueKeys > 0 Then
                            BlueKeys -= 1
                            Map((Self.X - 4) \ 20, Self.Y \ 20, MapID) = "-"
                        End If
                    ElseIf (Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID))(0) = "*" Then
                        If BlueKeys > 0 Then
                            BlueKeys -= 1
                            Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID) = "-"
                        End If
                    ElseIf (Map((Self.X - 4) \ 20, Self.Y \ 20, MapID))(0) = "-" Then
                        Map((Self.X - 4) \ 20, Self.Y \ 20, MapID) = "+"
                    ElseIf (Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID))(0) = "-" Then
                        Map((Self.X - 4) \ 20, (Self.Y + 16) \ 20, MapID) = "+"
                    End If
                ElseIf SDir = 1 Then 'If I am facing up,
                    ' Facing up, the probe row is Y - 4, at columns X and X + 16.
                    If (Map((Self.X) \ 20, (Self.Y - 4) \ 20, MapID))(0) = "?" Then
                        CusText(0) = Map((Self.X) \ 20, (Self.Y - 4) \ 20, MapID).Substring(1)
                        CusLines = 1
                        TextTimer = 300
                    ElseIf (Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID))(0) = "?" Then
                        CusText(0) = Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID).Substring(1)
                        CusLines = 1
                        TextTimer = 300
                    ElseIf (Map((Self.X) \ 20, (Self.Y - 4) \ 20, MapID))(0) = "+" Then
                        Map((Self.X) \ 20, (Self.Y - 4) \ 20, MapID) = "-"
                    ElseIf (Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID))(0) = "+" Then
                        Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID) = "-"
                    ElseIf (Map((Self.X) \ 20, (Self.Y - 4) \ 20, MapID))(0) = "/" AndAlso Passes > 0 Then
                        Map((Self.X) \ 20, (Self.Y - 4) \ 20, MapID) = SuitableReplacement(Self.X \ 20, (Self.Y - 4) \ 20)
                        Passes -= 1
                    ElseIf (Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID))(0) = "/" AndAlso Passes > 0 Then
                        Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID) = SuitableReplacement((Self.X + 16) \ 20, (Self.Y - 4) \ 20)
                        Passes -= 1
                    ElseIf (Map((Self.X) \ 20, (Self.Y - 4) \ 20, MapID))(0) = "(" Then
                        If RedKeys > 0 Then
                            RedKeys -= 1
                            Map((Self.X) \ 20, (Self.Y - 4) \ 20, MapID) = "-"
                        End If
                    ElseIf (Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID))(0) = "(" Then
                        If RedKeys > 0 Then
                            RedKeys -= 1
                            Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID) = "-"
                        End If
                    ElseIf (Map((Self.X) \ 20, (Self.Y - 4) \ 20, MapID))(0) = ")" Then
                        If GreenKeys > 0 Then
                            GreenKeys -= 1
                            Map((Self.X) \ 20, (Self.Y - 4) \ 20, MapID) = "-"
                        End If
                    ElseIf (Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID))(0) = ")" Then
                        If GreenKeys > 0 Then
                            GreenKeys -= 1
                            Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID) = "-"
                        End If
                    ElseIf (Map((Self.X) \ 20, (Self.Y - 4) \ 20, MapID))(0) = "*" Then
                        If BlueKeys > 0 Then
                            BlueKeys -= 1
                            Map((Self.X) \ 20, (Self.Y - 4) \ 20, MapID) = "-"
                        End If
                    ElseIf (Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID))(0) = "*" Then
                        If BlueKeys > 0 Then
                            BlueKeys -= 1
                            Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID) = "-"
                        End If
                    ElseIf (Map((Self.X) \ 20, (Self.Y - 4) \ 20, MapID))(0) = "-" Then
                        Map((Self.X) \ 20, (Self.Y - 4) \ 20, MapID) = "+"
                    ElseIf (Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID))(0) = "-" Then
                        Map((Self.X + 16) \ 20, (Self.Y - 4) \ 20, MapID) = "+"
                    End If
                ElseIf SDir = 2 Then 'If I am facing right,
                    ' Facing right, the probe column is X + 20, the 16-pixel width plus the
                    ' 4-pixel reach, at rows Y and Y + 16.
                    If (Map((Self.X + 16 + 4) \ 20, (Self.Y) \ 20, MapID))(0) = "?" Then
                        CusText(0) = Map((Self.X + 16 + 4) \ 20, (Self.Y) \ 20, MapID).Substring(1)
                        CusLines = 1
                        TextTimer = 300
                    ElseIf (Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID))(0) = "?" Then
                        CusText(0) = Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID).Substring(1)
                        CusLines = 1
                        TextTimer = 300
                    ElseIf (Map((Self.X + 16 + 4) \ 20, (Self.Y) \ 20, MapID))(0) = "+" Then
                        Map((Self.X + 16 + 4) \ 20, (Self.Y) \ 20, MapID) = "-"
                    ElseIf (Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID))(0) = "+" Then
                        Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID) = "-"
                    ElseIf (Map((Self.X + 16 + 4) \ 20, (Self.Y) \ 20, MapID))(0) = "/" AndAlso Passes > 0 Then
                        Map((Self.X + 16 + 4) \ 20, (Self.Y) \ 20, MapID) = SuitableReplacement((Self.X + 16 + 4) \ 20, (Self.Y) \ 20)
                        Passes -= 1
                    ElseIf (Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID))(0) = "/" AndAlso Passes > 0 Then
                        Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID) = SuitableReplacement((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20)
                        Passes -= 1
                    ElseIf (Map((Self.X + 16 + 4) \ 20, (Self.Y) \ 20, MapID))(0) = "(" Then
                        If RedKeys > 0 Then
                            RedKeys -= 1
                            Map((Self.X + 16 + 4) \ 20, (Self.Y) \ 20, MapID) = "-"
                        End If
                    ElseIf (Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID))(0) = "(" Then
                        If RedKeys > 0 Then
                            RedKeys -= 1
                            Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID) = "-"
                        End If
                    ElseIf (Map((Self.X + 16 + 4) \ 20, (Self.Y) \ 20, MapID))(0) = ")" Then
                        If GreenKeys > 0 Then
                            GreenKeys -= 1
                            Map((Self.X + 16 + 4) \ 20, (Self.Y) \ 20, MapID) = "-"
                        End If
                    ElseIf (Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID))(0) = ")" Then
                        If GreenKeys > 0 Then
                            GreenKeys -= 1
                            Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID) = "-"
                        End If
                    ElseIf (Map((Self.X + 16 + 4) \ 20, (Self.Y) \ 20, MapID))(0) = "*" Then
                        If BlueKeys > 0 Then
                            BlueKeys -= 1
                            Map((Self.X + 16 + 4) \ 20, Self.Y \ 20, MapID) = "-"
                        End If
                    ElseIf (Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID))(0) = "*" Then
                        If BlueKeys > 0 Then
                            BlueKeys -= 1
                            Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID) = "-"
                        End If
                    ElseIf (Map((Self.X + 16 + 4) \ 20, (Self.Y) \ 20, MapID))(0) = "-" Then
                        Map((Self.X + 16 + 4) \ 20, (Self.Y) \ 20, MapID) = "+"
                    ElseIf (Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID))(0) = "-" Then
                        Map((Self.X + 16 + 4) \ 20, (Self.Y + 16) \ 20, MapID) = "+"
                    End If
                Else ' If I am facing down,
                    ' Any SDir other than 0, 1 or 2 counts as down, and the probe row is Y + 20,
                    ' at columns X and X + 16.
                    If (Map((Self.X) \ 20, (Self.Y + 16 + 4) \ 20, MapID))(0) = "?" Then
                        CusText(0) = Map((Self.X) \ 20, (Self.Y + 16 + 4) \ 20, MapID).Substring(1)
                        CusLines = 1
                        TextTimer = 300
                    ElseIf (Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID))(0) = "?" Then
                        CusText(0) = Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID).Substring(1)
                        CusLines = 1
                        TextTimer = 300
                    ElseIf (Map((Self.X) \ 20, (Self.Y + 16 + 4) \ 20, MapID))(0) = "+" Then
                        Map((Self.X) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "-"
                    ElseIf (Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID))(0) = "+" Then
                        Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "-"
                    ElseIf (Map((Self.X) \ 20, (Self.Y + 16 + 4) \ 20, MapID))(0) = "/" AndAlso Passes > 0 Then
                        Map((Self.X) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = SuitableReplacement(Self.X \ 20, (Self.Y + 16 + 4) \ 20)
                        Passes -= 1
                    ElseIf (Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID))(0) = "/" AndAlso Passes > 0 Then
                        Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = SuitableReplacement((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20)
                        Passes -= 1
                    ElseIf (Map((Self.X) \ 20, (Self.Y + 16 + 4) \ 20, MapID))(0) = "(" Then
                        If RedKeys > 0 Then
                            RedKeys -= 1
                            Map((Self.X) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "-"
                        End If
                    ElseIf (Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID))(0) = "(" Then
                        If RedKeys > 0 Then
                            RedKeys -= 1
                            Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "-"
                        End If
                    ElseIf (Map((Self.X) \ 20, (Self.Y + 16 + 4) \ 20, MapID))(0) = ")" Then
                        If GreenKeys > 0 Then
                            GreenKeys -= 1
                            Map((Self.X) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "-"
                        End If
                    ElseIf (Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID))(0) = ")" Then
                        If GreenKeys > 0 Then
                            GreenKeys -= 1
                            Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "-"
                        End If
                    ElseIf (Map((Self.X) \ 20, (Self.Y + 16 + 4) \ 20, MapID))(0) = "*" Then
                        If BlueKeys > 0 Then
                            BlueKeys -= 1
                            Map((Self.X) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "-"
                        End If
                    ElseIf (Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID))(0) = "*" Then
                        If BlueKeys > 0 Then
                            BlueKeys -= 1
                            Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "-"
                        End If
                    ElseIf (Map((Self.X) \ 20, (Self.Y + 16 + 4) \ 20, MapID))(0) = "-" Then
                        Map((Self.X) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "+"
                    ElseIf (Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID))(0) = "-" Then
                        Map((Self.X + 16) \ 20, (Self.Y + 16 + 4) \ 20, MapID) = "+"
                    End If
                End If
                ' This also runs when an earlier message's countdown is still active and nothing
                ' new was set.
                If TextTimer > 0 Then
                    SetupFonts(TextBfr, D9)
                End If
            End If
        End If
    End Sub

End Class
