' MapApplyProperties looks up the current map id from WorldMapIndex at SGV's X and Y and sets up
' everything tied to that map. It sets the area title, Ts and music, and turns on fog, rain, alert
' and wind effects. Some maps also get a second depth layer, whose vertex buffer
' SetMapVertexBufferData fills from another number. After the Select it builds a centred banner
' line, sets the fog range on D9, turns off lights 1 to 3 unless alert is on, and seeds rain. It
' then scans the map for '&' cells to place up to three wind positions. RandomRain and DropRain
' share the Rain array: the first scatters drops, the second moves them down on each call.
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Every call rebuilds the banner and restarts its timer, and it uses the D9 device throughout,
    ''' so it must run while that device is usable.
    ''' </summary>
    Private Sub MapApplyProperties()
        ' MapID is also the third index into Map at the end of this method, so the id chosen here
        ' drives the '&' scan as well as the Select.
        MapID = WorldMapIndex(SGV.X, SGV.Y)
        ' Holds how many wind slots are already filled; a case can preset slots and raise it so
        ' the '&' scan appends after them.
        Dim no As Integer = 0
        ' Every slot from 0 to WINDSMAX inclusive starts at -400, a value the scan's x * 20 (never
        ' negative) cannot produce.
        For i As Integer = 0 To WINDSMAX
            WindLeft(i) = -400
        Next
        ' All effect flags are reset before the Select, so a case only needs to turn effects on.
        ' An id that matches no case, such as one below 0 or above 262, keeps the previous
        ' AreaName, Ts and music but has every effect off. The last depth layer's buffer is
        ' released here, since every case that turns HasDepth on makes a new one.
        If DownVxB IsNot Nothing Then DownVxB.Dispose()
        HasDepth = False
        WindsEnabled = False
        FogEnable = False
        RainEnable = False
        AlertEnable = False
        ' The ranges below run from 0 to 262 with no gaps or overlaps, so each id in that span
        ' reaches exactly one branch.
        Select Case MapID
            Case 0 To 7
                AreaName = "Fort Oak"
                Ts = 0
                ' PlayMusic is called only when Bbx.Mfn differs from this area's file path, so
                ' moving between maps that share a song does not restart it; every case repeats
                ' this pattern.
                If Bbx.Mfn <> Application.StartupPath & "\songfire.mid" Then
                    Bbx.PlayMusic(Application.StartupPath & "\songfire.mid")
                End If
            Case 8 To 19
                AreaName = "Initializa Desert"
                Ts = 1
                HasDepth = False
                If Bbx.Mfn <> Application.StartupPath & "\adventure.mid" Then
                    Bbx.PlayMusic(Application.StartupPath & "\adventure.mid")
                End If
            Case 20 To 27
                AreaName = "Weedromp"
                Ts = 2
                HasDepth = False
                If Bbx.Mfn <> Application.StartupPath & "\freepiece.mid" Then
                    Bbx.PlayMusic(Application.StartupPath & "\freepiece.mid")
                End If
            Case 28 To 31
                AreaName = "Avito's Suspended Platforms"
                Ts = 3
                FogEnable = True
                HasDepth = True
                ' A DepthMark of -1 is passed to SetMapVertexBufferData unchanged; other cases
                ' pass a fixed or MapID-derived number instead.
                DepthMark = -1
                ' The buffer holds NUMVERTICESFORMAP PositionNormalTextured vertices in the
                ' managed pool, so Direct3D keeps its own copy; it is filled right after creation
                ' and released at the start of the next call.
                DownVxB = New VertexBuffer(GetType(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, D9, Usage.WriteOnly, _
                         CustomVertex.PositionNormalTextured.Format, Pool.Managed)
                SetMapVertexBufferData(DownVxB, D9, DepthMark)
                If Bbx.Mfn <> Application.StartupPath & "\lonelybay.mid" Then
                    Bbx.PlayMusic(Application.StartupPath & "\lonelybay.mid")
                End If
            Case 32 To 41
                AreaName = "Langag City"
                Ts = 0
                ' Only maps 39 and 40 of this area get wind.
                If MapID = 39 OrElse MapID = 40 Then
                    WindsEnabled = True
                Else
                    WindsEnabled = False
                End If
                If Bbx.Mfn <> Application.StartupPath & "\sleep.mid" Then
                    Bbx.PlayMusic(Application.StartupPath & "\sleep.mid")
                End If
            Case 42 To 55
                AreaName = "Inbindo Heights / Adobe Castle"
                Ts = 0
                If MapID >= 50 AndAlso MapID <= 53 Then
                    HasDepth = True
                    ' Maps 50 to 53 all share the same depth number, 49.
                    DepthMark = 49
                    DownVxB = New VertexBuffer(GetType(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, D9, Usage.WriteOnly, _
                             CustomVertex.PositionNormalTextured.Format, Pool.Managed)
                    SetMapVertexBufferData(DownVxB, D9, DepthMark)
                Else
                    HasDepth = False
                End If
                If MapID = 48 Then
                    WindsEnabled = True
                Else
                    WindsEnabled = False
                End If
                If Bbx.Mfn <> Application.StartupPath & "\heights.mid" Then
                    Bbx.PlayMusic(Application.StartupPath & "\heights.mid")
                End If
            Case 56 To 65
                AreaName = "Gellceskot Ridge"
                Ts = 9
                If Bbx.Mfn <> Application.StartupPath & "\thecliff.mid" Then
                    Bbx.PlayMusic(Application.StartupPath & "\thecliff.mid")
                End If
            Case 66 To 75
                AreaName = "Slissorse Rivercity"
                Ts = 4
                If Bbx.Mfn <> Application.StartupPath & "\alva.mid" Then
                    Bbx.PlayMusic(Application.StartupPath & "\alva.mid")
                End If
            Case 76 To 84
                AreaName = "The Great Bascule"
                Ts = 11
                ' Maps 81 to 83 preset two wind slots at 360 and 420 and set no to 2, so the '&'
                ' scan can add at most one more, into slot 2.
                If MapID >= 81 AndAlso MapID <= 83 Then
                    WindsEnabled = True
                    WindLeft(0) = 360
                    WindLeft(1) = 420
                    no = 2
                ElseIf MapID = 80 Then
                    WindsEnabled = True
                Else
                    WindsEnabled = False
                End If
                If Bbx.Mfn <> Application.StartupPath & "\seasine.mid" Then
                    Bbx.PlayMusic(Application.StartupPath & "\seasine.mid")
                End If
            Case 85 To 95
                AreaName = "Cascode Mountain"
                Ts = 0
                ' Only maps 91 to 95 of this area get a depth layer; the rest keep HasDepth False
                ' from the reset above.
                If MapID >= 91 AndAlso MapID <= 95 Then
                    HasDepth = True
                    DepthMark = -1
                    DownVxB = New VertexBuffer(GetType(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, D9, Usage.WriteOnly, _
                             CustomVertex.PositionNormalTextured.Format, Pool.Managed)
                    SetMapVertexBufferData(DownVxB, D9, DepthMark)
                End If
                If Bbx.Mfn <> Application.StartupPath & "\double.mid" Then
                    Bbx.PlayMusic(Application.StartupPath & "\double.mid")
                End If
            Case 96 To 105
                AreaName = "Nebrizoo"
                Ts = 10
                If Bbx.Mfn <> Application.StartupPath & "\comgame2.mid" Then
                    Bbx.PlayMusic(Application.StartupPath & "\comgame2.mid")
                End If
            Case 106 To 126
                AreaName = "Fort Cugue and Divorse Village"
                ' Map 123 is the only map in this range with Ts 5; every other map uses 1.
                If MapID = 123 Then
                    Ts = 5
                Else
                    Ts = 1
                End If
                If MapID = 125 Then
                    HasDepth = True
                    ' Maps 125 and 126 each use their own fixed depth number, 119 and 116.
                    DepthMark = 119
                    DownVxB = New VertexBuffer(GetType(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, D9, Usage.WriteOnly, _
                             CustomVertex.PositionNormalTextured.Format, Pool.Managed)
                    SetMapVertexBufferData(DownVxB, D9, DepthMark)
                ElseIf MapID = 126 Then
                    HasDepth = True
                    DepthMark = 116
                    DownVxB = New VertexBuffer(GetType(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, D9, Usage.WriteOnly, _
                             CustomVertex.PositionNormalTextured.Format, Pool.Managed)
                    SetMapVertexBufferData(DownVxB, D9, DepthMark)
                Else
                    HasDepth = False
                End If
                If Bbx.Mfn <> Application.StartupPath & "\mocava.mid" Then
                    Bbx.PlayMusic(Application.StartupPath & "\mocava.mid")
                End If
            Case 127 To 144
                AreaName = "Rolkoce"
                Ts = 6
                HasDepth = False
                ' Map 128 gets both wind and a depth layer, and map 129 gets only the depth layer;
                ' the two Ifs cannot both match, so at most one buffer is made here.
                If MapID = 128 Then
                    WindsEnabled = True
                    HasDepth = True
                    DepthMark = -1
                    DownVxB = New VertexBuffer(GetType(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, D9, Usage.WriteOnly, _
                             CustomVertex.PositionNormalTextured.Format, Pool.Managed)
                    SetMapVertexBufferData(DownVxB, D9, DepthMark)
                End If
                If MapID = 129 Then
                    HasDepth = True
                    DepthMark = -1
                    DownVxB = New VertexBuffer(GetType(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, D9, Usage.WriteOnly, _
                             CustomVertex.PositionNormalTextured.Format, Pool.Managed)
                    SetMapVertexBufferData(DownVxB, D9, DepthMark)
                End If
                If Bbx.Mfn <> Application.StartupPath & "\zerolith.mid" Then
                    Bbx.PlayMusic(Application.StartupPath & "\zerolith.mid")
                End If
            Case 145 To 151
                AreaName = "Rainfall River"
                Ts = 11
                HasDepth = True
                ' Every map in this range gets rain as well as a depth layer, so the rain setup
                ' after the Select runs for all of them.
                RainEnable = True
                DepthMark = -1
                DownVxB = New VertexBuffer(GetType(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, D9, Usage.WriteOnly, _
                             CustomVertex.PositionNormalTextured.Format, Pool.Managed)
                SetMapVertexBufferData(DownVxB, D9, DepthMark)
                If Bbx.Mfn <> Application.StartupPath & "\4sight.mid" Then
                    Bbx.PlayMusic(Application.StartupPath & "\4sight.mid")
                End If
            Case 152 To 161
                AreaName = "Wanderfiel - Icy Stepped Hills"
                Ts = 7
                If MapID >= 160 AndAlso MapID <= 161 Then
                    HasDepth = True
                    ' The depth number is derived from the id: map 160 gives 157 and map 161 gives
                    ' 158.
                    DepthMark = MapID - 3
                    DownVxB = New VertexBuffer(GetType(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, D9, Usage.WriteOnly, _
                             CustomVertex.PositionNormalTextured.Format, Pool.Managed)
                    SetMapVertexBufferData(DownVxB, D9, DepthMark)
                Else
                    HasDepth = False
                End If
                If Bbx.Mfn <> Application.StartupPath & "\robotpiano.mid" Then
                    Bbx.PlayMusic(Application.StartupPath & "\robotpiano.mid")
                End If
            ' Every third id from 162 to 174 gets depth and wind, with DepthMark one above the id
            ' (for example 165 gives 166). The ids between them, plus 175, fall to the next case
            ' with alert on instead.
            Case 162, 165, 168, 171, 174
                AreaName = "Volent Passage"
                Ts = 3
                HasDepth = True
                WindsEnabled = True
                DepthMark = MapID + 1
                DownVxB = New VertexBuffer(GetType(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, D9, Usage.WriteOnly, _
                             CustomVertex.PositionNormalTextured.Format, Pool.Managed)
                SetMapVertexBufferData(DownVxB, D9, DepthMark)
                If Bbx.Mfn <> Application.StartupPath & "\turnoffs.mid" Then
                    Bbx.PlayMusic(Application.StartupPath & "\turnoffs.mid")
                End If
            Case 163, 164, 166, 167, 169, 170, 172, 173, 175
                AreaName = "Volent Passage"
                HasDepth = False
                WindsEnabled = False
                AlertEnable = True
                Ts = 3
                If Bbx.Mfn <> Application.StartupPath & "\turnoffs.mid" Then
                    Bbx.PlayMusic(Application.StartupPath & "\turnoffs.mid")
                End If
            Case 176 To 181
                AreaName = "Crosslet Port"
                Ts = 4
                If Bbx.Mfn <> Application.StartupPath & "\lonelybay.mid" Then
                    Bbx.PlayMusic(Application.StartupPath & "\lonelybay.mid")
                End If
            Case 182 To 184
                AreaName = "Rapeed"
                Ts = 0
                WindsEnabled = False
                If Bbx.Mfn <> Application.StartupPath & "\seasine.mid" Then
                    Bbx.PlayMusic(Application.StartupPath & "\seasine.mid")
                End If
            Case 185 To 198
                AreaName = "Bearsmount City"
                If MapID = 191 Then
                    Ts = 6
                Else
                    Ts = 11
                End If
                If MapID >= 195 AndAlso MapID <= 197 Then
                    HasDepth = True
                    ' Maps 195 to 197 use the previous id as depth number (195 gives 194); map 198
                    ' gets wind but no depth layer.
                    DepthMark = MapID - 1
                    DownVxB = New VertexBuffer(GetType(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, D9, Usage.WriteOnly, _
                             CustomVertex.PositionNormalTextured.Format, Pool.Managed)
                    SetMapVertexBufferData(DownVxB, D9, DepthMark)
                ElseIf MapID = 198 Then
                    WindsEnabled = True
                Else
                    HasDepth = False
                    WindsEnabled = False
                End If
                If Bbx.Mfn <> Application.StartupPath & "\sleep.mid" Then
                    Bbx.PlayMusic(Application.StartupPath & "\sleep.mid")
                End If
            Case 199 To 216
                AreaName = "Seaside City of Evion"
                Ts = 13
                If Bbx.Mfn <> Application.StartupPath & "\point.mid" Then
                    Bbx.PlayMusic(Application.StartupPath & "\point.mid")
                End If
            Case 217 To 221
                AreaName = "Cutloss Field"
                Ts = 0
                If Bbx.Mfn <> Application.StartupPath & "\sand.mid" Then
                    Bbx.PlayMusic(Application.StartupPath & "\sand.mid")
                End If
            Case 222 To 233
                AreaName = "Cutloss Cavern"
                Ts = 5
                If Bbx.Mfn <> Application.StartupPath & "\sand.mid" Then
                    Bbx.PlayMusic(Application.StartupPath & "\sand.mid")
                End If
            Case 234 To 259
                AreaName = "Old Pacific Palace"
                Ts = 8
                ' The ElseIf chain gives each map at most one set of effects: map 234 gets only
                ' depth (247), and the listed six ids get wind plus rain. The next six ids get
                ' alert, while 252 to 254 and 257 to 259 get depth with fog (the latter also
                ' wind).
                If MapID = 234 Then
                    HasDepth = True
                    DepthMark = 247
                    DownVxB = New VertexBuffer(GetType(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, D9, Usage.WriteOnly, _
                             CustomVertex.PositionNormalTextured.Format, Pool.Managed)
                    SetMapVertexBufferData(DownVxB, D9, DepthMark)
                ElseIf MapID = 245 OrElse MapID = 250 OrElse MapID = 255 OrElse MapID = 246 OrElse _
                MapID = 251 OrElse MapID = 256 Then
                    WindsEnabled = True
                    RainEnable = True
                ElseIf MapID = 238 OrElse MapID = 239 OrElse MapID = 243 _
                OrElse MapID = 244 OrElse MapID = 248 OrElse MapID = 249 Then
                    AlertEnable = True
                ElseIf MapID >= 252 AndAlso MapID <= 254 Then
                    HasDepth = True
                    FogEnable = True
                    DepthMark = -1
                    DownVxB = New VertexBuffer(GetType(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, D9, Usage.WriteOnly, _
                             CustomVertex.PositionNormalTextured.Format, Pool.Managed)
                    SetMapVertexBufferData(DownVxB, D9, DepthMark)
                ElseIf MapID >= 257 AndAlso MapID <= 259 Then
                    HasDepth = True
                    WindsEnabled = True
                    FogEnable = True
                    DepthMark = -1
                    DownVxB = New VertexBuffer(GetType(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, D9, Usage.WriteOnly, _
                             CustomVertex.PositionNormalTextured.Format, Pool.Managed)
                    SetMapVertexBufferData(DownVxB, D9, DepthMark)
                End If
                If Bbx.Mfn <> Application.StartupPath & "\frozenice.mid" Then
                    Bbx.PlayMusic(Application.StartupPath & "\frozenice.mid")
                End If

            Case 260 To 262
                AreaName = "SFlag Shrine"
                Ts = 1
                If Bbx.Mfn <> Application.StartupPath & "\adventure.mid" Then
                    Bbx.PlayMusic(Application.StartupPath & "\adventure.mid")
                End If

        End Select
        ' Pads the name with dashes on both sides to about 50 characters; for "Rapeed" (6 letters)
        ' that is (50 - 6) \ 2 = 22 per side, giving 50. For "Rolkoce" (7 letters) it is 21 per
        ' side, giving 49, because integer division drops the half.
        CusText(0) = (New String("-"c, (50 - AreaName.Length) \ 2)) & AreaName & (New String("-"c, (50 - AreaName.Length) \ 2))
        ' Only this single banner line is shown.
        CusLines = 1
        ' TextTimer restarts at 300 on every call, including when the area has not changed.
        TextTimer = 300
        ' SetupFonts is called after CusText is filled, with TextBfr and D9.
        SetupFonts(TextBfr, D9)
        ' Both branches keep the fog colour gray and change only the range: 340 to 352 puts the
        ' fog close in, while 702 to 900 pushes it far out.
        If FogEnable Then
            D9.RenderState.FogStart = 340.0F
            D9.RenderState.FogEnd = 352.0F
            D9.RenderState.FogColor = Color.Gray
        Else
            D9.RenderState.FogStart = 702.0F
            D9.RenderState.FogEnd = 900.0F
            D9.RenderState.FogColor = Color.Gray
        End If

        ' This only switches lights 1 to 3 off; when AlertEnable is True they keep whatever state
        ' they already had, since nothing here turns them on.
        If Not AlertEnable Then
            D9.Lights(1).Enabled = False : D9.Lights(2).Enabled = False : D9.Lights(3).Enabled = False
        End If

        If RainEnable Then
            ' Drop positions are re-randomized on every entry to a rain map, and this happens
            ' before SetupRain is called with RainVxB.
            RandomRain()
            SetupRain(RainVxB, D9)
        End If
        ' Scans rows top to bottom and columns left to right, and only the first character of each
        ' Map cell is checked. An '&' in column 5 gives WindLeft = 100. Slots stop at index 2
        ' because of no < 3, whatever WINDSMAX is. The scan runs even when WindsEnabled is False.
        For y As Integer = 0 To MY
            For x As Integer = 0 To MX
                If no < 3 Then
                    If Map(x, y, MapID)(0) = "&" Then
                        WindLeft(no) = x * 20
                        no += 1
                    End If
                End If
            Next x
        Next y

    End Sub
    ''' <summary>
    ''' Each call makes a time-seeded Random and places drops 0 to RAINDROPCOUNTEX inclusive.
    ''' Because Next excludes its upper bound, X falls in 0 to 799, Y in 0 to 599, and Z in 150 to
    ''' 749.
    ''' </summary>
    Private Sub RandomRain()
        Dim rnd As New Random
        For i As Integer = 0 To RAINDROPCOUNTEX
            Rain(i).X = rnd.Next(0, 800)
            Rain(i).Y = rnd.Next(0, 600)
            Rain(i).Z = rnd.Next(150, 750)

        Next
    End Sub
    ''' <summary>
    ''' Each call lowers every drop's Z by 16. A drop that goes below 0 is reset to 750, just above
    ''' RandomRain's highest start; for example, Z 10 becomes -6 and then 750. X and Y are
    ''' unchanged, so a drop falls again in the same place.
    ''' </summary>
    Private Sub DropRain()
        For i As Integer = 0 To RAINDROPCOUNTEX
            Rain(i).Z -= 16
            If Rain(i).Z < 0 Then
                Rain(i).Z = 750
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only clears Running; the close itself is not cancelled.
    ''' </summary>
    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Running = False
    End Sub

    ''' <summary>
    ''' PresentParameters is a class, so these settings change the caller's object. They give a
    ''' windowed device on this form that presents once per vertical retrace, discards the back
    ''' buffer after each present, and has an automatic 24-bit depth plus 8-bit stencil buffer.
    ''' </summary>
    Private Sub SetPresentParams(ByVal PP As PresentParameters)
        PP.DeviceWindow = Me : PP.Windowed = True : PP.PresentationInterval = PresentInterval.One : PP.SwapEffect = SwapEffect.Discard : PP.EnableAutoDepthStencil = True : PP.AutoDepthStencilFormat = DepthFormat.D24S8
    End Sub

End Class
