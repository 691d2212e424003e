' Reads a saved game and the key bindings from text files line by line in a fixed order, writes
' the key bindings back in that same order, and works out where the moving lifts are from Tick.
' LoadGame fills the player position, the SGV position, inventory counters, score, Tick, twelve
' time splits and a fixed list of Map cells, then copies the loaded positions into the save-point
' fields. LoadControls and SaveControls share ctrls.txt in the application folder, one Keys name
' per line in the same ten-field order. SkiPsn clears every lift, places the lifts of the current
' MapID using the periodic wave functions, and moves the player by the displacement of the lift it
' stands on.
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Movement & Mapping Variables

    'Accessible Controls

    Private Sub LoadGame(ByVal FN As String)
        Dim Temp As String
        ' Opening the reader throws if FN cannot be opened, and nothing here catches it, so the
        ' caller gets the exception before any field has changed.
        Dim SR As New StreamReader(FN)

        ' Each ReadLine consumes exactly one line, so this sequence is the file layout: 14 scalar
        ' lines, 12 time splits, then 197 Map cells, 223 lines in all, and anything after them is
        ' never read. A parse failure throws partway through and leaves every field read before it
        ' already overwritten.
        Try
            Temp = SR.ReadLine
            ' Integer.Parse throws FormatException on non-numeric text and ArgumentNullException
            ' on Nothing, which ReadLine returns once the file has run out.
            Self.X = Integer.Parse(Temp)
            Temp = SR.ReadLine
            Self.Y = Integer.Parse(Temp)
            Temp = SR.ReadLine
            SGV.X = Integer.Parse(Temp)
            Temp = SR.ReadLine
            SGV.Y = Integer.Parse(Temp)
            Temp = SR.ReadLine
            ' Boolean.Parse accepts only "True" or "False", ignoring case; any other text throws.
            HasRaft = Boolean.Parse(Temp)
            Temp = SR.ReadLine
            RedKeys = Integer.Parse(Temp)
            Temp = SR.ReadLine
            GreenKeys = Integer.Parse(Temp)
            Temp = SR.ReadLine
            BlueKeys = Integer.Parse(Temp)
            Temp = SR.ReadLine
            Passes = Integer.Parse(Temp)
            Temp = SR.ReadLine
            HasJumpBoots = Boolean.Parse(Temp)
            Temp = SR.ReadLine
            IconCount = Integer.Parse(Temp)
            Temp = SR.ReadLine
            SFlagFlags = Integer.Parse(Temp)
            Temp = SR.ReadLine
            Score = Integer.Parse(Temp)
            Temp = SR.ReadLine
            Tick = Integer.Parse(Temp)

            ' Twelve consecutive lines fill TimeSplits indices 0 through 11 in order.
            For ub As Integer = 0 To 11
                Temp = SR.ReadLine
                TimeSplits(ub) = Integer.Parse(Temp)
            Next ub

            ' From here each line is stored as read into one fixed Map cell without parsing, so
            ' these lines are not checked. A file written with its cells in a different order
            ' loads into the wrong cells without any error.
            Temp = SR.ReadLine : Map(34, 4, 5) = Temp
            Temp = SR.ReadLine : Map(2, 7, 5) = Temp
            Temp = SR.ReadLine : Map(14, 24, 5) = Temp
            Temp = SR.ReadLine : Map(18, 18, 7) = Temp
            Temp = SR.ReadLine : Map(19, 18, 7) = Temp
            Temp = SR.ReadLine : Map(4, 19, 10) = Temp
            Temp = SR.ReadLine : Map(5, 27, 13) = Temp
            Temp = SR.ReadLine : Map(29, 27, 23) = Temp
            Temp = SR.ReadLine : Map(34, 14, 24) = Temp
            Temp = SR.ReadLine : Map(32, 8, 29) = Temp
            Temp = SR.ReadLine : Map(34, 11, 29) = Temp
            Temp = SR.ReadLine : Map(7, 10, 30) = Temp
            Temp = SR.ReadLine : Map(32, 10, 31) = Temp
            Temp = SR.ReadLine : Map(20, 4, 32) = Temp
            Temp = SR.ReadLine : Map(33, 16, 32) = Temp
            Temp = SR.ReadLine : Map(20, 17, 33) = Temp
            Temp = SR.ReadLine : Map(22, 25, 34) = Temp
            Temp = SR.ReadLine : Map(8, 2, 37) = Temp
            Temp = SR.ReadLine : Map(35, 2, 38) = Temp
            Temp = SR.ReadLine : Map(6, 14, 39) = Temp
            Temp = SR.ReadLine : Map(37, 28, 41) = Temp
            Temp = SR.ReadLine : Map(18, 20, 44) = Temp
            Temp = SR.ReadLine : Map(27, 4, 51) = Temp
            Temp = SR.ReadLine : Map(24, 16, 52) = Temp
            Temp = SR.ReadLine : Map(26, 14, 53) = Temp
            Temp = SR.ReadLine : Map(28, 10, 55) = Temp
            Temp = SR.ReadLine : Map(33, 15, 62) = Temp
            Temp = SR.ReadLine : Map(10, 4, 63) = Temp
            Temp = SR.ReadLine : Map(6, 6, 66) = Temp
            Temp = SR.ReadLine : Map(3, 14, 66) = Temp
            Temp = SR.ReadLine : Map(12, 19, 66) = Temp
            Temp = SR.ReadLine : Map(5, 15, 67) = Temp
            Temp = SR.ReadLine : Map(33, 6, 70) = Temp
            Temp = SR.ReadLine : Map(17, 12, 71) = Temp
            Temp = SR.ReadLine : Map(29, 17, 73) = Temp
            Temp = SR.ReadLine : Map(4, 25, 75) = Temp
            Temp = SR.ReadLine : Map(20, 12, 80) = Temp
            Temp = SR.ReadLine : Map(12, 17, 81) = Temp
            Temp = SR.ReadLine : Map(5, 4, 83) = Temp
            Temp = SR.ReadLine : Map(34, 12, 84) = Temp
            Temp = SR.ReadLine : Map(13, 14, 90) = Temp
            Temp = SR.ReadLine : Map(14, 9, 92) = Temp
            Temp = SR.ReadLine : Map(34, 16, 92) = Temp
            Temp = SR.ReadLine : Map(15, 18, 93) = Temp
            Temp = SR.ReadLine : Map(36, 10, 95) = Temp
            Temp = SR.ReadLine : Map(27, 18, 99) = Temp
            Temp = SR.ReadLine : Map(28, 16, 100) = Temp
            Temp = SR.ReadLine : Map(14, 16, 101) = Temp
            Temp = SR.ReadLine : Map(28, 23, 102) = Temp
            Temp = SR.ReadLine : Map(13, 10, 104) = Temp
            Temp = SR.ReadLine : Map(28, 24, 109) = Temp
            Temp = SR.ReadLine : Map(26, 2, 110) = Temp
            Temp = SR.ReadLine : Map(5, 3, 110) = Temp
            Temp = SR.ReadLine : Map(16, 3, 110) = Temp
            Temp = SR.ReadLine : Map(28, 19, 111) = Temp
            Temp = SR.ReadLine : Map(30, 10, 113) = Temp
            Temp = SR.ReadLine : Map(5, 13, 113) = Temp
            Temp = SR.ReadLine : Map(14, 12, 114) = Temp
            Temp = SR.ReadLine : Map(13, 13, 116) = Temp
            Temp = SR.ReadLine : Map(7, 9, 118) = Temp
            Temp = SR.ReadLine : Map(13, 7, 123) = Temp
            Temp = SR.ReadLine : Map(21, 17, 123) = Temp
            Temp = SR.ReadLine : Map(29, 14, 124) = Temp
            Temp = SR.ReadLine : Map(23, 15, 126) = Temp
            Temp = SR.ReadLine : Map(13, 4, 128) = Temp
            Temp = SR.ReadLine : Map(28, 21, 130) = Temp
            Temp = SR.ReadLine : Map(29, 6, 134) = Temp
            Temp = SR.ReadLine : Map(16, 18, 137) = Temp
            Temp = SR.ReadLine : Map(18, 13, 138) = Temp
            Temp = SR.ReadLine : Map(19, 20, 138) = Temp
            Temp = SR.ReadLine : Map(32, 20, 138) = Temp
            Temp = SR.ReadLine : Map(22, 9, 139) = Temp
            Temp = SR.ReadLine : Map(36, 15, 139) = Temp
            Temp = SR.ReadLine : Map(27, 20, 139) = Temp
            Temp = SR.ReadLine : Map(17, 7, 140) = Temp
            Temp = SR.ReadLine : Map(28, 8, 141) = Temp
            Temp = SR.ReadLine : Map(20, 25, 142) = Temp
            Temp = SR.ReadLine : Map(29, 19, 144) = Temp
            Temp = SR.ReadLine : Map(13, 7, 145) = Temp
            Temp = SR.ReadLine : Map(6, 13, 146) = Temp
            Temp = SR.ReadLine : Map(22, 12, 147) = Temp
            Temp = SR.ReadLine : Map(22, 8, 148) = Temp
            Temp = SR.ReadLine : Map(36, 24, 150) = Temp
            Temp = SR.ReadLine : Map(10, 15, 151) = Temp
            Temp = SR.ReadLine : Map(20, 17, 153) = Temp
            Temp = SR.ReadLine : Map(6, 24, 155) = Temp
            Temp = SR.ReadLine : Map(32, 2, 158) = Temp
            Temp = SR.ReadLine : Map(7, 11, 159) = Temp
            Temp = SR.ReadLine : Map(30, 12, 159) = Temp
            Temp = SR.ReadLine : Map(30, 10, 160) = Temp
            Temp = SR.ReadLine : Map(34, 12, 160) = Temp
            Temp = SR.ReadLine : Map(4, 15, 160) = Temp
            Temp = SR.ReadLine : Map(26, 18, 164) = Temp
            Temp = SR.ReadLine : Map(35, 19, 166) = Temp
            Temp = SR.ReadLine : Map(30, 15, 169) = Temp
            Temp = SR.ReadLine : Map(27, 4, 172) = Temp
            Temp = SR.ReadLine : Map(30, 26, 172) = Temp
            Temp = SR.ReadLine : Map(11, 3, 173) = Temp
            Temp = SR.ReadLine : Map(14, 18, 173) = Temp
            Temp = SR.ReadLine : Map(4, 26, 175) = Temp
            Temp = SR.ReadLine : Map(22, 18, 176) = Temp
            Temp = SR.ReadLine : Map(21, 5, 182) = Temp
            Temp = SR.ReadLine : Map(35, 19, 184) = Temp
            Temp = SR.ReadLine : Map(13, 22, 185) = Temp
            Temp = SR.ReadLine : Map(11, 22, 186) = Temp
            Temp = SR.ReadLine : Map(28, 22, 186) = Temp
            Temp = SR.ReadLine : Map(21, 8, 189) = Temp
            Temp = SR.ReadLine : Map(22, 8, 189) = Temp
            Temp = SR.ReadLine : Map(24, 9, 189) = Temp
            Temp = SR.ReadLine : Map(21, 22, 189) = Temp
            Temp = SR.ReadLine : Map(22, 22, 189) = Temp
            Temp = SR.ReadLine : Map(19, 19, 190) = Temp
            Temp = SR.ReadLine : Map(9, 7, 191) = Temp
            Temp = SR.ReadLine : Map(7, 7, 192) = Temp
            Temp = SR.ReadLine : Map(5, 4, 198) = Temp
            Temp = SR.ReadLine : Map(12, 18, 198) = Temp
            Temp = SR.ReadLine : Map(21, 18, 199) = Temp
            Temp = SR.ReadLine : Map(30, 8, 200) = Temp
            Temp = SR.ReadLine : Map(9, 23, 200) = Temp
            Temp = SR.ReadLine : Map(30, 3, 201) = Temp
            Temp = SR.ReadLine : Map(20, 3, 204) = Temp
            Temp = SR.ReadLine : Map(10, 7, 204) = Temp
            Temp = SR.ReadLine : Map(33, 13, 204) = Temp
            Temp = SR.ReadLine : Map(9, 16, 204) = Temp
            Temp = SR.ReadLine : Map(30, 16, 204) = Temp
            Temp = SR.ReadLine : Map(4, 20, 204) = Temp
            Temp = SR.ReadLine : Map(15, 20, 204) = Temp
            Temp = SR.ReadLine : Map(20, 24, 205) = Temp
            Temp = SR.ReadLine : Map(9, 2, 208) = Temp
            Temp = SR.ReadLine : Map(8, 17, 208) = Temp
            Temp = SR.ReadLine : Map(5, 21, 208) = Temp
            Temp = SR.ReadLine : Map(8, 10, 209) = Temp
            Temp = SR.ReadLine : Map(13, 13, 209) = Temp
            Temp = SR.ReadLine : Map(30, 18, 210) = Temp
            Temp = SR.ReadLine : Map(33, 21, 210) = Temp
            Temp = SR.ReadLine : Map(15, 23, 210) = Temp
            Temp = SR.ReadLine : Map(5, 24, 210) = Temp
            Temp = SR.ReadLine : Map(15, 23, 211) = Temp
            Temp = SR.ReadLine : Map(8, 7, 212) = Temp
            Temp = SR.ReadLine : Map(6, 9, 212) = Temp
            Temp = SR.ReadLine : Map(17, 10, 212) = Temp
            Temp = SR.ReadLine : Map(20, 13, 212) = Temp
            Temp = SR.ReadLine : Map(12, 20, 212) = Temp
            Temp = SR.ReadLine : Map(16, 21, 212) = Temp
            Temp = SR.ReadLine : Map(10, 14, 213) = Temp
            Temp = SR.ReadLine : Map(14, 16, 213) = Temp
            Temp = SR.ReadLine : Map(12, 17, 213) = Temp
            Temp = SR.ReadLine : Map(30, 17, 213) = Temp
            Temp = SR.ReadLine : Map(32, 21, 213) = Temp
            Temp = SR.ReadLine : Map(13, 8, 214) = Temp
            Temp = SR.ReadLine : Map(28, 12, 214) = Temp
            Temp = SR.ReadLine : Map(14, 13, 214) = Temp
            Temp = SR.ReadLine : Map(31, 17, 214) = Temp
            Temp = SR.ReadLine : Map(15, 20, 214) = Temp
            Temp = SR.ReadLine : Map(16, 23, 214) = Temp
            Temp = SR.ReadLine : Map(29, 7, 215) = Temp
            Temp = SR.ReadLine : Map(31, 10, 215) = Temp
            Temp = SR.ReadLine : Map(22, 15, 215) = Temp
            Temp = SR.ReadLine : Map(20, 17, 215) = Temp
            Temp = SR.ReadLine : Map(11, 18, 216) = Temp
            Temp = SR.ReadLine : Map(15, 18, 216) = Temp
            Temp = SR.ReadLine : Map(15, 21, 216) = Temp
            Temp = SR.ReadLine : Map(34, 6, 217) = Temp
            Temp = SR.ReadLine : Map(15, 11, 221) = Temp
            Temp = SR.ReadLine : Map(5, 15, 221) = Temp
            Temp = SR.ReadLine : Map(30, 21, 222) = Temp
            Temp = SR.ReadLine : Map(17, 25, 225) = Temp
            Temp = SR.ReadLine : Map(27, 12, 227) = Temp
            Temp = SR.ReadLine : Map(36, 13, 227) = Temp
            Temp = SR.ReadLine : Map(6, 6, 228) = Temp
            Temp = SR.ReadLine : Map(24, 9, 230) = Temp
            Temp = SR.ReadLine : Map(17, 23, 230) = Temp
            Temp = SR.ReadLine : Map(30, 18, 231) = Temp
            Temp = SR.ReadLine : Map(19, 4, 232) = Temp
            Temp = SR.ReadLine : Map(3, 20, 232) = Temp
            Temp = SR.ReadLine : Map(17, 13, 233) = Temp
            Temp = SR.ReadLine : Map(12, 21, 234) = Temp
            Temp = SR.ReadLine : Map(22, 21, 234) = Temp
            Temp = SR.ReadLine : Map(33, 21, 234) = Temp
            Temp = SR.ReadLine : Map(1, 16, 235) = Temp
            Temp = SR.ReadLine : Map(28, 18, 240) = Temp
            Temp = SR.ReadLine : Map(17, 12, 241) = Temp
            Temp = SR.ReadLine : Map(21, 14, 241) = Temp
            Temp = SR.ReadLine : Map(4, 11, 242) = Temp
            Temp = SR.ReadLine : Map(20, 16, 243) = Temp
            Temp = SR.ReadLine : Map(21, 15, 246) = Temp
            Temp = SR.ReadLine : Map(16, 13, 251) = Temp
            Temp = SR.ReadLine : Map(20, 15, 251) = Temp
            Temp = SR.ReadLine : Map(21, 15, 253) = Temp
            Temp = SR.ReadLine : Map(34, 14, 254) = Temp
            Temp = SR.ReadLine : Map(2, 2, 255) = Temp
            Temp = SR.ReadLine : Map(1, 14, 255) = Temp
            Temp = SR.ReadLine : Map(14, 17, 255) = Temp
            Temp = SR.ReadLine : Map(1, 19, 255) = Temp
            Temp = SR.ReadLine : Map(1, 26, 255) = Temp
            Temp = SR.ReadLine : Map(33, 2, 258) = Temp
            Temp = SR.ReadLine : Map(5, 6, 259) = Temp
        Finally
            ' Closing in Finally releases the file whether the reads finish or a parse throws.
            SR.Close()
        End Try

        ' Reached only when every read succeeded, because an exception from the Try block
        ' propagates past this point; the save point then matches the freshly loaded Self and SGV.
        SavePointSelf = Self
        SavePointSGV = SGV

    End Sub

    Private Sub SaveProgress()

        Dim SW As New StreamWriter(Application.StartupPath & "\save.qls")

        SW.Close()

    End Sub

    Private Sub LoadControls()

        Dim Temp As String
        ' Reads the ten bindings in the same order SaveControls writes them, so the two methods
        ' must change together.
        Dim SR As New StreamReader(Application.StartupPath & "\ctrls.txt")

        Try
            Temp = SR.ReadLine
            ' [Enum].Parse takes a Keys member name as Keys.ToString writes it, including
            ' comma-separated flag combinations, and also a number. An unknown name throws
            ' ArgumentException, and a missing line throws ArgumentNullException, leaving the
            ' earlier keys already replaced.
            Me.UpKey = [Enum].Parse(GetType(Keys), Temp)
            Temp = SR.ReadLine
            Me.DownKey = [Enum].Parse(GetType(Keys), Temp)
            Temp = SR.ReadLine
            Me.LeftKey = [Enum].Parse(GetType(Keys), Temp)
            Temp = SR.ReadLine
            Me.RightKey = [Enum].Parse(GetType(Keys), Temp)
            Temp = SR.ReadLine
            Me.InteractKey = [Enum].Parse(GetType(Keys), Temp)
            Temp = SR.ReadLine
            Me.ClearKey = [Enum].Parse(GetType(Keys), Temp)
            Temp = SR.ReadLine
            Me.WalkKey = [Enum].Parse(GetType(Keys), Temp)
            Temp = SR.ReadLine
            Me.RetryKey = [Enum].Parse(GetType(Keys), Temp)
            Temp = SR.ReadLine
            Me.DisplayKey = [Enum].Parse(GetType(Keys), Temp)
            Temp = SR.ReadLine
            Me.CameraKey = [Enum].Parse(GetType(Keys), Temp)
        Finally
            ' Closing in Finally releases ctrls.txt even when a name fails to parse.
            SR.Close()
        End Try

    End Sub

    Private Sub SaveControls()

        ' A StreamWriter on a path creates the file or overwrites its contents, so the ten lines
        ' below replace any earlier bindings.
        Dim SW As New StreamWriter(Application.StartupPath & "\ctrls.txt")

        SW.WriteLine(Me.UpKey.ToString)
        SW.WriteLine(Me.DownKey.ToString)
        SW.WriteLine(Me.LeftKey.ToString)
        SW.WriteLine(Me.RightKey.ToString)
        SW.WriteLine(Me.InteractKey.ToString)
        SW.WriteLine(Me.ClearKey.ToString)
        SW.WriteLine(Me.WalkKey.ToString)
        SW.WriteLine(Me.RetryKey.ToString)
        SW.WriteLine(Me.DisplayKey.ToString)
        SW.WriteLine(Me.CameraKey.ToString)

        ' Close flushes the buffered lines to disk; until then the written bindings may not be in
        ' the file.
        SW.Close()

    End Sub

    'Rhythmic Functions
    Private Function HexagonWave(ByVal R As Single) As Single

        Dim Rt As Double

        ' IEEERemainder returns a value in -2..2, and adding 4 to negative results maps every
        ' input into 0 up to 4, so the wave repeats every 4 units for positive and negative R
        ' alike.
        Rt = Math.IEEERemainder(R, 4)
        If Rt < 0 Then Rt += 4

        ' The shape rises from 0 to 2 over 0..1, holds 2 over 1..2, falls back to 0 over 2..3, and
        ' rests at 0 over 3..4; for example R = 2.5 gives Rt = 2.5 and returns 6 - 5 = 1.
        If Rt < 1 Then Return 2 * Rt
        If Rt < 2 Then Return 2
        If Rt < 3 Then Return 6 - 2 * Rt
        Return 0

    End Function

    Private Function TriangleWave(ByVal R As Single) As Single

        Dim Rt As Double

        ' Same folding as HexagonWave with period 2, giving Rt in 0 up to 2.
        Rt = Math.IEEERemainder(R, 2)
        If Rt < 0 Then Rt += 2

        ' Falls linearly from 1 at Rt = 0 to -1 at Rt = 1, then climbs back toward 1 as Rt nears
        ' 2; Rt = 0.5 returns 0 and Rt = 1.5 returns 0.
        If Rt < 1 Then Return -2 * Rt + 1
        Return 2 * Rt - 3

    End Function

    Private Function ScaleneWave(ByVal R As Single) As Single

        Dim Rt As Double

        ' Folds R into 0 up to 3, so the wave has period 3.
        Rt = Math.IEEERemainder(R, 3)
        If Rt < 0 Then Rt += 3

        ' Rises from 0 to 1 over the first unit, then falls over two units from 1 at Rt = 1 to 0
        ' at Rt = 3; Rt = 2 returns 1.5 - 1 = 0.5.
        If Rt < 1 Then Return Rt
        Return 1.5 - 0.5 * Rt

    End Function

    Private Function TripointWave(ByVal R As Single) As Single

        Dim Rt As Double

        ' Folds R into 0 up to 3, so the wave has period 3 and range 0..1.
        Rt = Math.IEEERemainder(R, 3)
        If Rt < 0 Then Rt += 3

        ' Rises from 0 to 1 over 0..1, falls back to 0 over 1..2, and stays at 0 over 2..3; Rt =
        ' 1.5 returns 0.5.
        If Rt < 1 Then Return Rt
        If Rt < 2 Then Return 2 - Rt
        Return 0

    End Function

    Private Sub SkiPsn()

        ' SelfColWithLift runs before the lifts are reset below, so OldPsn receives each lift's
        ' position from the previous call. The conversion to Byte throws OverflowException unless
        ' the result lies in 0..255. Only 0..4 count as a lift index; 5 or more leaves the player
        ' where it is.
        SelfLift = SelfColWithLift()
        ' OldPsn is read only under the same SelfLift < 5 test, so its default value is never used
        ' when the player is on no lift.
        Dim OldPsn As Point

        If SelfLift < 5 Then
            OldPsn.X = Skilift(SelfLift).X
            OldPsn.Y = Skilift(SelfLift).Y
        End If

        ' Every lift from 0 to LIFTSMAX is parked at -3200, -3200 with height 0 first, so only the
        ' lifts the Select Case assigns below exist on the current map. No case sets index 0, so
        ' that lift stays parked.
        For uc As Integer = 0 To LIFTSMAX
            Skilift(uc).X = -3200
            Skilift(uc).Y = -3200
            SkiHigh(uc) = 0
        Next uc

        ' MapID values without a case leave all lifts parked. X or Y is base + amplitude * wave,
        ' and Tick divided by D sets the speed; HexagonWave's period of 4 then gives a cycle of 4
        ' * D ticks.
        Select Case MapID
            Case 23
                ' Example: Tick 24 gives HexagonWave(0.5) = 1 and X = 310; from Tick 48 to 95 the
                ' wave holds 2 and X = 340; the cycle repeats every 192 ticks.
                Skilift(1).X = 280 + 30 * HexagonWave(Tick / 48)
                Skilift(1).Y = 100
            Case 28
                Skilift(1).X = 220 + 40 * HexagonWave(Tick / 48)
                Skilift(1).Y = 380
            Case 29
                Skilift(1).X = 480 + 40 * HexagonWave(Tick / 64)
                Skilift(1).Y = 380
            Case 30
                Skilift(1).X = 220 + 40 * HexagonWave(Tick / 64)
                Skilift(1).Y = 200
            Case 86
                Skilift(1).X = 400 + 40 * HexagonWave(Tick / 64)
                Skilift(1).Y = 200
            Case 93
                Skilift(1).X = 160 + 80 * HexagonWave(Tick / 128)
                Skilift(1).Y = 180
            Case 99
                Skilift(1).X = 640 + 20 * HexagonWave(Tick / 32)
                Skilift(1).Y = 120
            Case 101
                Skilift(1).X = 420 + 60 * HexagonWave(Tick / 96)
                Skilift(1).Y = 260
                Skilift(2).X = 700
                ' This lift moves vertically between Y 80 and 300 on a 704-tick cycle, separate
                ' from lift 1.
                Skilift(2).Y = 80 + 110 * HexagonWave(Tick / 176)
            Case 103
                Skilift(1).X = 140 + 30 * HexagonWave(Tick / 48)
                Skilift(1).Y = 200
                ' Adding 1 to the argument shifts the X wave a quarter cycle ahead of the Y wave,
                ' so the lift follows a closed loop instead of a straight back-and-forth line.
                Skilift(2).X = 680 + 20 * HexagonWave(Tick / 96 + 1)
                Skilift(2).Y = 180 + 40 * HexagonWave(Tick / 96)
            Case 110
                Skilift(1).X = 440
                Skilift(1).Y = 200 + 120 * HexagonWave(Tick / 96)
            Case 119
                Skilift(1).X = 180 + 80 * HexagonWave(Tick / 48 + 1)
                Skilift(1).Y = 220 + 110 * HexagonWave(Tick / 48)
            Case 135
                ' TripointWave with D = 96 gives a 288-tick cycle: X runs from 300 to 560 over 96
                ' ticks, returns over 96, then rests at 300 for 96.
                Skilift(1).X = 300 + 260 * TripointWave(Tick / 96)
                Skilift(1).Y = 380
            Case 138
                Skilift(1).X = 500 + 50 * HexagonWave(Tick / 48)
                Skilift(1).Y = 380
            Case 140
                Skilift(1).X = 300 + 130 * HexagonWave(Tick / 48)
                Skilift(1).Y = 420
            Case 141
                Skilift(1).X = 700
                Skilift(1).Y = 140 + 120 * HexagonWave(Tick / 48)
            Case 142
                Skilift(1).X = 80
                ' The minus sign moves Y from 120 down to 80 over 480 ticks, back to 120 over the
                ' next 480, and then holds 120 for 480 ticks.
                Skilift(1).Y = 120 - 40 * TripointWave(Tick / 480)
            Case 154
                Skilift(1).X = 200 + 160 * HexagonWave(Tick / 264)
                Skilift(1).Y = 120
            Case 161
                Skilift(1).X = 120 + 60 * HexagonWave(Tick / 96)
                Skilift(1).Y = 340
            Case 166
                Skilift(1).X = 600
                Skilift(1).Y = 380 + 40 * HexagonWave(Tick / 64)
            Case 172
                Skilift(1).X = 240
                ' Lift 2 uses the same wave with the opposite sign, so the two Y values always sum
                ' to 480: while lift 1 goes from 120 to 360, lift 2 goes from 360 to 120.
                Skilift(1).Y = 120 + 120 * HexagonWave(Tick / 128)
                Skilift(2).X = 320
                Skilift(2).Y = 360 - 120 * HexagonWave(Tick / 128)
            Case 191
                Skilift(1).X = 360 + 30 * HexagonWave(Tick / 48)
                Skilift(1).Y = 220
                ' Both lifts share one X wave and sit 20 apart vertically, so they move as a pair.
                Skilift(2).X = 360 + 30 * HexagonWave(Tick / 48)
                Skilift(2).Y = 240
            Case 204
                Skilift(1).X = 460 + 140 * HexagonWave(Tick / 256)
                ' Each lift's X and Y waves differ in phase by 1, so both lifts trace closed
                ' loops; lift 2 subtracts its offsets, so its loop runs the opposite way.
                Skilift(1).Y = 40 + 90 * HexagonWave(Tick / 256 + 1)
                Skilift(2).X = 720 - 120 * HexagonWave(Tick / 256 + 1)
                Skilift(2).Y = 200 - 70 * HexagonWave(Tick / 256)
            Case 224
                Skilift(1).X = 420 + 120 * HexagonWave(Tick / 48)
                Skilift(1).Y = 260
                ' A SkiHigh of 16 feeds the player's SHigh below when standing on this lift, where
                ' all other lifts give 0.
                SkiHigh(1) = 16
            Case 226
                Skilift(1).X = 640
                Skilift(1).Y = 200 + 60 * HexagonWave(Tick / 48)
                SkiHigh(1) = 16
            Case 228
                Skilift(1).X = 180 + 30 * HexagonWave(Tick / 48)
                Skilift(1).Y = 360
                ' Adding 2 puts lift 2 half a cycle out of phase with lift 1: while lift 1 holds
                ' its maximum, lift 2 rests at its minimum.
                Skilift(2).X = 100 + 30 * HexagonWave(Tick / 48 + 2)
                Skilift(2).Y = 360
            Case 232
                Skilift(1).X = 440 + 80 * HexagonWave(Tick / 128)
                Skilift(1).Y = 340
            Case 240
                Skilift(1).X = 460
                Skilift(1).Y = 60 + 150 * HexagonWave(Tick / 64)
            Case 242
                Skilift(1).X = 200 + 10 * HexagonWave(Tick / 64)
                Skilift(1).Y = 220
            Case 244
                Skilift(1).X = 60 + 240 * HexagonWave(Tick / 180)
                Skilift(1).Y = 380
            Case 252
                Skilift(1).X = 200 + 90 * HexagonWave(Tick / 144)
                Skilift(1).Y = 220
                Skilift(2).X = 300 + 80 * HexagonWave(Tick / 128)
                Skilift(2).Y = 420
                SkiHigh(1) = 16
                SkiHigh(2) = 16
            Case 257
                Skilift(1).X = 380 + 80 * HexagonWave(Tick / 128)
                Skilift(1).Y = 340
            Case 258
                Skilift(1).X = 600
                Skilift(1).Y = 20 + 70 * HexagonWave(Tick / 112)
            Case 259
                Skilift(1).X = 320 + 40 * HexagonWave(Tick / 64)
                Skilift(1).Y = 300
                Skilift(2).X = 540 + 20 * HexagonWave(Tick / 32)
                Skilift(2).Y = 280
        End Select

        If SelfLift < 5 Then
            ' Adds the lift's displacement since the previous call so the player rides along; if
            ' the lift moved from X 310 to 312, Self.X grows by 2. A lift that is parked at -3200
            ' on both calls gives no displacement.
            Self.X = Self.X + Skilift(SelfLift).X - OldPsn.X
            Self.Y = Self.Y + Skilift(SelfLift).Y - OldPsn.Y
            ' SHigh is set 4 above the lift's height: 4 on most lifts, 20 where SkiHigh was set to
            ' 16.
            SHigh = SkiHigh(SelfLift) + 4
        End If

    End Sub

End Class
