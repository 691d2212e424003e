' Moves the per-frame hazards ("beasts") for the current map, tests the player against them and
' against lifts, and wraps music and sound playback. BeastPsn first parks every beast far
' off-screen, then places only the ones the current MapID uses, driving them with wave functions
' of Tick or of the GoBeast counter, and finally checks for overlap with Self, switching Dispmode
' to Death on contact. SelfColWithLift reports which lift, if any, touches Self. Sonic3 keeps a
' single DirectX Audio object that is created on first use and reopened for later tracks. Each
' PlayMusic call stops the current track first and returns where it was, so the caller can pass
' that back as StartAt to resume.
Option Explicit On 

Imports System
Imports System.IO
Imports System.Drawing.Drawing2D
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Imports Microsoft.DirectX.Direct3DX
Imports Microsoft.DirectX.AudioVideoPlayback

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ' Display mode
    Enum DispModes
        Regular = 0
        Scroll = 1
        ''' <summary>
        ''' BeastPsn sets this on contact with a beast and resets SecTick to 0 at the same time.
        ''' </summary>
        Death = 2
        FlagRoll = 3
        MainMenu = 4
        ControlSetup = 5
        ContinueScreen = 6
    End Enum

    ' Level information

    Private Sub BeastPsn()
        ' The loop bound is inclusive, so BEASTSMAX is the last valid index. Parking every beast
        ' at -3200,-3200 each frame means beasts the current map does not place cannot reach Self
        ' in the overlap test below. BeastHigh is also cleared, so only maps that set it keep a
        ' non-zero value.
        For a As Byte = 0 To BEASTSMAX
            Beasts(a).X = -3200
            Beasts(a).Y = -3200
            BeastHigh(a) = 0
        Next
        ' GoBeast is 0 while idle. Once the overlap loop sets it to 1, it rises by one per call
        ' through 119 and then wraps to 0. The TripointWave(GoBeast / 60) terms therefore see
        ' arguments from 0 to about 1.98 during a run, and a fixed argument of 0 while idle.
        If GoBeast > 0 Then
            GoBeast += 1
            If GoBeast = 120 Then GoBeast = 0
        End If
        ' BeastSet is reset every frame, so it stays 0 except on map 123 (3) and maps 131 to 143
        ' (4), which set it in their case.
        BeastSet = 0
        ' Maps not listed here leave all beasts parked, so no beast collision can happen on them.
        ' Most positions follow the form base + amplitude * wave(Tick / period). For example, Tick
        ' / (16 * 4) divides Tick by 64, and a larger divisor gives slower motion.
        Select Case MapID
            Case 82
                Beasts(0).X = 300 + 90 * HexagonWave(Tick / (36 * 4))
                Beasts(0).Y = 380
                Beasts(1).X = 440
                Beasts(1).Y = 100 + 40 * HexagonWave(Tick / (16 * 4))
                Beasts(2).X = 340
                ' This mirrors Beasts(1) about Y = 140: a Y of 100 places Beasts(2) at 180, so the
                ' two move in opposite directions.
                Beasts(2).Y = 280 - Beasts(1).Y
            Case 84
                Beasts(0).X = 240
                Beasts(0).Y = 200 + 40 * HexagonWave(Tick / (16 * 4))
                Beasts(1).X = 280
                ' This mirrors about Y = 240: if Beasts(0).Y is 220, Beasts(1).Y is 260.
                Beasts(1).Y = 480 - Beasts(0).Y
                Beasts(2).X = 320
                Beasts(2).Y = Beasts(0).Y
                ' Only maps 84 and 95 set BeastHigh, to 17 for their first three beasts. All other
                ' maps keep the 0 from the reset loop.
                BeastHigh(0) = 17
                BeastHigh(1) = 17
                BeastHigh(2) = 17
            Case 93
                Beasts(0).X = 280
                Beasts(0).Y = 360 + 30 * HexagonWave(Tick / (16 * 4))
            Case 94
                Beasts(0).X = 620
                Beasts(0).Y = 160 + 60 * HexagonWave(Tick / (16 * 4))
                Beasts(1).X = 380
                Beasts(1).Y = 180 + 70 * HexagonWave(Tick / (16 * 4))
                Beasts(2).X = 220
                Beasts(2).Y = 500 - Beasts(1).Y
            Case 95
                Beasts(0).X = 260
                Beasts(0).Y = 120 + 60 * HexagonWave(Tick / (16 * 4))
                Beasts(1).X = 440
                Beasts(1).Y = 180 + 80 * HexagonWave(Tick / (16 * 4))
                Beasts(2).X = 480
                Beasts(2).Y = 520 - Beasts(1).Y
                BeastHigh(0) = 17
                BeastHigh(1) = 17
                BeastHigh(2) = 17
            Case 123
                BeastSet = 3
                Beasts(0).X = 600
                Beasts(0).Y = 200 + 140 * HexagonWave(Tick / (14 * 4))
                Beasts(1).X = 300
                Beasts(1).Y = 220 + 70 * HexagonWave(Tick / (7 * 4))
                Beasts(2).X = 160 + 150 * HexagonWave(Tick / (60 * 4))
                Beasts(2).Y = 220
                Beasts(3).X = 380
                Beasts(3).Y = 180 + 80 * HexagonWave(Tick / (7 * 4))
            Case 131
                BeastSet = 4
                Beasts(0).X = 180
                Beasts(0).Y = 220 + 120 * HexagonWave(Tick / (16 * 4))
                Beasts(1).X = 340
                Beasts(1).Y = 680 - Beasts(0).Y
            Case 133
                BeastSet = 4
                Beasts(0).X = 240 + 200 * HexagonWave(Tick / (60 * 4))
                Beasts(0).Y = 340
            Case 136
                BeastSet = 4
                Beasts(0).X = 220 + 200 * HexagonWave(Tick / (60 * 4))
                Beasts(0).Y = 200
                ' Copying Beasts(0).X makes the three beasts a vertical column that slides
                ' together, 40 units apart.
                Beasts(1).X = Beasts(0).X
                Beasts(1).Y = 240
                Beasts(2).X = Beasts(0).X
                Beasts(2).Y = 280
            Case 139
                BeastSet = 4
                Beasts(0).X = 100
                Beasts(0).Y = 80 + 200 * HexagonWave(Tick / (20 * 4))
                Beasts(1).X = 160
                Beasts(1).Y = Beasts(0).Y
                Beasts(2).X = 220
                Beasts(2).Y = Beasts(0).Y
            Case 143
                BeastSet = 4
                Beasts(0).X = 80 + 120 * HexagonWave(Tick / (48 * 4))
                Beasts(0).Y = 140
                Beasts(1).X = 200 + 110 * HexagonWave(Tick / (45 * 4))
                Beasts(1).Y = 300
            Case 145
                Beasts(0).X = 100 + 130 * HexagonWave(Tick / (51 * 4))
                Beasts(0).Y = 260
            Case 146
                Beasts(0).X = 160
                Beasts(0).Y = 80 + 50 * HexagonWave(Tick / (20 * 4))
                Beasts(1).X = 300
                Beasts(1).Y = Beasts(0).Y - 20
            Case 152
                Beasts(0).X = 40 + 350 * HexagonWave(Tick / (35 * 4))
                Beasts(0).Y = 320
                Beasts(1).X = Beasts(0).X
                Beasts(1).Y = 380
                Beasts(2).X = Beasts(0).X
                Beasts(2).Y = 440
                Beasts(3).X = Beasts(0).X
                Beasts(3).Y = 500
            Case 153
                Beasts(0).X = 300 + 150 * HexagonWave(Tick / (60 * 4))
                Beasts(0).Y = 500
            Case 162
                Beasts(0).X = 540
                Beasts(0).Y = 40 + 170 * HexagonWave(Tick / (60 * 4))
            Case 163
                Beasts(0).X = 200 + 180 * HexagonWave(Tick / (64 * 4))
                Beasts(0).Y = 380
                Beasts(1).X = 740
                Beasts(1).Y = 120
                Beasts(2).X = 760
                Beasts(2).Y = 120 + 40 * HexagonWave(Tick / (16 * 4))
                Beasts(3).X = 740
                Beasts(3).Y = Beasts(2).Y + 80
                Beasts(4).X = 760
                Beasts(4).Y = 280
            Case 166
                Beasts(0).X = 380 + 100 * TriangleWave(Tick / (30 * 4))
                Beasts(0).Y = 300 + 140 * TripointWave(Tick / 51)
            Case 168
                Beasts(0).X = 400
                Beasts(0).Y = 60 + 100 * HexagonWave(Tick / (40 * 4))
            Case 169
                Beasts(0).X = 400
                Beasts(0).Y = 60 + 100 * HexagonWave(Tick / (40 * 4))
            Case 170
                Beasts(0).X = 320 + 110 * HexagonWave(Tick / (44 * 4))
                Beasts(0).Y = 480
            Case 172
                Beasts(0).X = 240 + 40 * HexagonWave(Tick / (5 * 4))
                Beasts(0).Y = 240
            Case 174
                Beasts(0).X = 280
                Beasts(0).Y = 220 + 150 * HexagonWave(Tick / (60 * 4))
            Case 188
                Beasts(0).X = 180 + 270 * HexagonWave(Tick / (27 * 4))
                Beasts(0).Y = 260
                ' Mirrors Beasts(0) about X = 450, so the pair crosses in the middle.
                Beasts(1).X = 900 - Beasts(0).X
                Beasts(1).Y = 460
            Case 189
                Beasts(0).X = 200 + 230 * HexagonWave(Tick / (23 * 4))
                Beasts(0).Y = 180
            Case 195
                Beasts(0).X = 440
                ' This is a linear sweep rather than a wave: Y runs 0, 5, ..., 795 and then jumps
                ' back to 0. At Tick 170, Tick Mod 160 is 10, so Y is 50. The next two beasts
                ' reuse this value as their X, so they sweep across as this one sweeps down.
                Beasts(0).Y = 5 * (Tick Mod 160)
                Beasts(1).X = Beasts(0).Y
                Beasts(1).Y = 120
                Beasts(2).X = Beasts(0).Y
                Beasts(2).Y = 420
            Case 196
                Beasts(0).X = 5 * (Tick Mod 160)
                Beasts(0).Y = 120
                Beasts(1).X = Beasts(0).X
                Beasts(1).Y = 420
            Case 197
                Beasts(0).X = 5 * (Tick Mod 160)
                Beasts(0).Y = 120
                Beasts(1).X = Beasts(0).X
                Beasts(1).Y = 420
                Beasts(2).X = 260
                Beasts(2).Y = Beasts(0).X
                Beasts(3).X = 560
                Beasts(3).Y = Beasts(0).X
            Case 199
                Beasts(0).X = 100
                Beasts(0).Y = 380 + 50 * HexagonWave(Tick / (20 * 4))
                Beasts(1).X = Beasts(0).Y - 220
                Beasts(1).Y = 420
                Beasts(2).X = Beasts(1).Y
                Beasts(2).Y = 460
                Beasts(3).X = 340
                Beasts(3).Y = 420 + 30 * HexagonWave(Tick / (12 * 4))
            Case 204
                Beasts(0).X = 460
                Beasts(0).Y = 220
            Case 224
                Beasts(0).X = 100 + 40 * HexagonWave(Tick / (16 * 4))
                Beasts(0).Y = 260
            Case 225
                Beasts(0).X = 60 + 190 * HexagonWave(Tick / (17 * 4))
                Beasts(0).Y = 320
            Case 226
                Beasts(0).X = 140 + 170 * HexagonWave(Tick / (17 * 4))
                Beasts(0).Y = 260
            Case 229
                Beasts(0).X = 140
                Beasts(0).Y = 120 + 150 * HexagonWave(Tick / (15 * 4))
                Beasts(1).X = 180
                Beasts(1).Y = 140 + 130 * HexagonWave(Tick / (13 * 4))
                Beasts(2).X = 220
                Beasts(2).Y = 160 + 110 * HexagonWave(Tick / (11 * 4))
                Beasts(3).X = 660
                ' This beast moves only while GoBeast is counting, that is, after Self has lined
                ' up horizontally with some beast. Otherwise its argument stays at 0.
                Beasts(3).Y = 80 + 360 * TripointWave(GoBeast / 60)
            Case 230
                Beasts(0).X = 160
                Beasts(0).Y = 220 + 80 * HexagonWave(Tick / (32 * 4))
                Beasts(1).X = 680
                Beasts(1).Y = 60 + 360 * TripointWave(GoBeast / 60)
            Case 231
                Beasts(0).X = 160
                Beasts(0).Y = 180 + 120 * HexagonWave(Tick / (48 * 4))
                Beasts(1).X = 460
                Beasts(1).Y = 160 + 110 * HexagonWave(Tick / (45 * 4))
            Case 233
                Beasts(0).X = 540
                Beasts(0).Y = 140 + 60 * HexagonWave(Tick / (24 * 4))
            Case 237
                Beasts(0).X = 700
                Beasts(0).Y = 60 + 440 * TripointWave(GoBeast / 60)
                ' The +1 phase offset between the X and Y terms makes Beasts(1) trace a closed
                ' loop instead of a diagonal line. Beasts 2 to 4 are fixed offsets from it, so the
                ' group moves rigidly.
                Beasts(1).X = 520 + 20 * HexagonWave(Tick / (16 * 4) + 1)
                Beasts(1).Y = 160 + 20 * HexagonWave(Tick / (16 * 4))
                Beasts(2).X = Beasts(1).X - 160
                Beasts(2).Y = Beasts(1).Y + 160
                Beasts(3).X = Beasts(1).X - 380
                Beasts(3).Y = Beasts(1).Y + 200
                Beasts(4).X = Beasts(3).X - 20
                Beasts(4).Y = Beasts(1).Y - 20
            Case 238
                Beasts(0).X = 40 + 50 * HexagonWave(Tick / (20 * 4))
                Beasts(0).Y = 460
            Case 239
                Beasts(0).X = 500
                Beasts(0).Y = 20 + 480 * TripointWave(GoBeast / 60)
                Beasts(1).X = 280
                Beasts(1).Y = 140 + 360 * TripointWave(GoBeast / 60)
                Beasts(2).X = 220
                Beasts(2).Y = 80 + 360 * TripointWave(GoBeast / 60)
            Case 242
                Beasts(0).X = 80 + 280 * HexagonWave(Tick / (28 * 4))
                Beasts(0).Y = 440
                Beasts(1).X = 800 - Beasts(0).X
                Beasts(1).Y = 480
            Case 244
                Beasts(0).X = 440
                Beasts(0).Y = 360 + 20 * HexagonWave(Tick / (2 * 4))
                Beasts(1).X = 260
                Beasts(1).Y = Beasts(0).Y
                Beasts(2).X = 140 + 190 * HexagonWave(Tick / (60 * 4))
                Beasts(2).Y = 80
                Beasts(3).X = 140
                Beasts(3).Y = Beasts(0).Y
            Case 245
                Beasts(0).X = 480
                Beasts(0).Y = 60 + 440 * TripointWave(GoBeast / 60)
            Case 248
                Beasts(0).X = 280
                Beasts(0).Y = 80 + 190 * HexagonWave(Tick / (19 * 4))
                Beasts(1).X = 300
                Beasts(1).Y = Beasts(0).Y
                Beasts(2).X = 480
                Beasts(2).Y = Beasts(1).Y
                Beasts(3).X = 500
                Beasts(3).Y = 540 - Beasts(2).Y
                Beasts(4).X = 680
                Beasts(4).Y = 60 + 440 * TripointWave(GoBeast / 60)
            Case 249
                Beasts(0).X = 200
                Beasts(0).Y = 140 + 360 * TripointWave(GoBeast / 60)
                Beasts(1).X = 300
                Beasts(1).Y = 140 + 360 * TripointWave(GoBeast / 60)
                Beasts(2).X = 460
                Beasts(2).Y = 140 + 360 * TripointWave(GoBeast / 60)
                Beasts(3).X = 480
                Beasts(3).Y = 140 + 360 * TripointWave(GoBeast / 60)
                Beasts(4).X = 620
                Beasts(4).Y = 160 + 340 * TripointWave(GoBeast / 60)
            Case 261
                Beasts(0).X = 180 + 270 * HexagonWave(Tick / (35 * 4))
                ' Same phase-offset technique: equal periods with a shift of 1 give Beasts(0) a
                ' looping path.
                Beasts(0).Y = 320 + 60 * HexagonWave(Tick / (35 * 4) + 1)
        End Select

        ' Beast boxes are 20 wide and Self is 16, and the comparisons are strict, so touching
        ' edges do not count. Example: with a beast at X 300 and Self.X 290, 320 > 290 and 306 >
        ' 300, so they overlap. With Self.X 284, 300 > 300 fails. Horizontal overlap alone starts
        ' the GoBeast counter, and overlap on both axes kills Self.
        For a As Byte = 0 To BEASTSMAX
            If Beasts(a).X + 20 > Self.X AndAlso Self.X + 16 > Beasts(a).X Then
                If GoBeast = 0 Then GoBeast = 1
                If Beasts(a).Y + 20 > Self.Y AndAlso Self.Y + 16 > Beasts(a).Y Then
                    Dispmode = DispModes.Death
                    SecTick = 0
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Returns the lowest index of a lift whose 20-by-20 box overlaps Self's 16-by-16 box, or 255
    ''' when none does. The comparisons here are non-strict, so edges that only touch do count,
    ''' unlike the beast test. Because 255 is the "none" value, LIFTSMAX must stay below 255 for a
    ''' result to be unambiguous.
    ''' </summary>
    Private Function SelfColWithLift() As Integer
        Dim a As Integer, b As Integer = 255
        For a = 0 To LIFTSMAX
            ' Once a lift has been found, the loop stops, so the first matching index wins.
            If b <> 255 Then Exit For
            If Skilift(a).X > Self.X + 16 Then Continue For
            If Self.X > Skilift(a).X + 20 Then Continue For
            If Skilift(a).Y > Self.Y + 16 Then Continue For
            If Self.Y > Skilift(a).Y + 20 Then Continue For
            b = a
        Next
        Return b
    End Function

End Class

''' <summary>
''' Owns background music through one AudioVideoPlayback Audio object and sound effects through the
''' winmm PlaySound call, with volume held as a percentage.
''' </summary>
Public Class Sonic3

    ''' <summary>
    ''' WithEvents lets Bbx_Ending restart the track. The same object is kept for the class's
    ''' lifetime and reopened for each new file.
    ''' </summary>
    Private WithEvents Bbx As Audio

    ' API declarations
    Private Declare Function PlaySound Lib "winmm.dll" Alias "PlaySoundA" (ByVal lpszName As String, ByVal hModule As Integer, ByVal dwFlags As Integer) As Integer
    ''' <summary>
    ''' These are winmm PlaySound flags. Silence uses SND_PURGE, and the constants are public so
    ''' callers can combine them with Or.
    ''' </summary>
    Public Const SND_APPLICATION = &H80 ' look for application specific association
    Public Const SND_ALIAS = &H10000 ' name is a WIN.INI [sounds] entry
    Public Const SND_ALIAS_ID = &H110000 ' name is a WIN.INI [sounds] entry identifier
    Public Const SND_ASYNC = 1 ' play asynchronously
    Public Const SND_FILENAME = &H20000 ' name is a file name
    Public Const SND_LOOP = 8 ' loop the sound until next sndPlaySound
    Public Const SND_MEMORY = 4 ' lpszSoundName points to a memory file
    Public Const SND_NODEFAULT = 2 ' silence not default, if sound not found
    Public Const SND_NOSTOP = 16 ' don't stop any currently playing sound
    Public Const SND_NOWAIT = &H2000 ' don't wait if the driver is busy
    Public Const SND_PURGE = &H40 ' purge non-static events for task
    Public Const SND_RESOURCE = &H40004 ' name is a resource name or atom
    Public Const SND_SYNC = 0 ' play synchronously (default)

    ' Variable
    Public Prevent As Boolean
    ''' <summary>
    ''' MusicVol is kept between 0 and 100 by SetMusicVolume and starts at 80 from the constructor.
    ''' </summary>
    Public MusicVol As Integer
    Public WaveVol As Integer
    ''' <summary>
    ''' Mfn holds the last file PlayMusic accepted. It is not updated when Prevent blocks playback.
    ''' </summary>
    Public Mfn As String = String.Empty

    ' Play/Stop music
    Public Function PlayMusic(ByVal Filename As String) As Double
        ' The current track is stopped before anything else, and its position (0 if nothing was
        ' playing) is returned. When Prevent is True, the method returns at that point, leaving
        ' the music silent.
        Dim RtnV As Double = StopMusic()
        If Prevent Then Return RtnV
        If Bbx Is Nothing Then
            ' The True argument to FromFile and Open is autorun, so playback starts without a Play
            ' call. The stored volume is applied right after creation because the first Audio
            ' object only exists from this point.
            Bbx = Audio.FromFile(Filename, True)
            SetMusicVolume(MusicVol)
        Else
            If Not Bbx.Playing Then
                ' Reopening the existing object keeps the WithEvents handlers attached, instead of
                ' replacing Bbx.
                Bbx.Open(Filename, True)
            End If
        End If
        Mfn = Filename
        Return RtnV
    End Function
    Public Function PlayMusic(ByVal Filename As String, ByVal StartAt As Double) As Double
        Dim RtnV As Double = StopMusic()
        If Prevent Then Return RtnV
        If Bbx Is Nothing Then
            ' Autorun is False here so CurrentPosition can be set before Play, and the track
            ' therefore starts at StartAt rather than at the beginning.
            Bbx = Audio.FromFile(Filename, False)
            SetMusicVolume(MusicVol)
            Bbx.CurrentPosition = StartAt
            Bbx.Play()
        Else
            If Not Bbx.Playing Then
                Bbx.Open(Filename, False)
                Bbx.CurrentPosition = StartAt
                Bbx.Play()
            End If
        End If
        Mfn = Filename
        Return RtnV
    End Function
    ''' <summary>
    ''' Returns the position at which the track was stopped. If Bbx has not been created or is
    ''' already stopped, the function value is never assigned and defaults to 0.
    ''' </summary>
    Public Function StopMusic() As Double
        If Bbx IsNot Nothing AndAlso Not Bbx.Stopped Then
            StopMusic = Bbx.CurrentPosition
            Bbx.Stop()
        End If
    End Function
    ''' <summary>
    ''' Clamps the percentage and maps it to Audio.Volume, which is attenuation where 0 is full
    ''' volume. Percent 130 clamps to 100 and gives 0, 80 gives -200, and 0 gives -1000. MusicVol is
    ''' updated before Bbx is touched, so it keeps the new value even if the Volume setter throws
    ''' and False is returned.
    ''' </summary>
    Public Function SetMusicVolume(ByVal Percent As Integer) As Boolean
        Try
            If Percent > 100 Then
                MusicVol = 100
            ElseIf Percent < 0 Then
                MusicVol = 0
            Else
                MusicVol = Percent
            End If
            If Bbx IsNot Nothing Then
                Bbx.Volume = (MusicVol - 100) * 10
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ' Silencer
    Public Sub Silence()
        ' Sends SND_PURGE to winmm for effects and then stops music. The stopped position is
        ' discarded, so nothing is kept for a later resume.
        PlaySound(String.Empty, 0, SND_PURGE)
        StopMusic()
    End Sub

    ' Constructor
    Public Sub New()
        ' No Audio object exists yet, so this only stores 80 in MusicVol. PlayMusic applies it
        ' when it creates Bbx.
        SetMusicVolume(80)
    End Sub

    ' Music restart
    Private Sub Bbx_Ending(ByVal sender As Object, ByVal e As System.EventArgs) Handles Bbx.Ending
        ' Rewinding and replaying on Ending makes every track loop until StopMusic or Silence
        ' stops it.
        Bbx.CurrentPosition = 0
        Bbx.Play()
    End Sub
    Private Sub Bbx_Pausing(ByVal sender As Object, ByVal e As System.EventArgs) Handles Bbx.Pausing

    End Sub
    Private Sub Bbx_Starting(ByVal sender As Object, ByVal e As System.EventArgs) Handles Bbx.Starting

    End Sub
    Private Sub Bbx_Stopping(ByVal sender As Object, ByVal e As System.EventArgs) Handles Bbx.Stopping

    End Sub
    Private Sub Bbx_Disposing(ByVal sender As Object, ByVal e As System.EventArgs) Handles Bbx.Disposing

    End Sub
End Class
