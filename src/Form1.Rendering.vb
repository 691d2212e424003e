' Fills Direct3D vertex buffers for the on-screen text, the clock and the rain, sets the
' transforms and lights, and draws either the regular scene or the scroll scene. It also loads the
' world grid and the character map that MapHeight reads. Shared form state drives the output: Tick
' sets the clock digits and the texture frame, Dispmode picks the text colour, and Camera, FocusPt
' and CamNormal feed every view matrix. Each draw relies on a world matrix set just before it, so
' RenderRegular calls SetMatrices again after the depth pass to undo ApplyDepthMatrix.
Imports System.IO
Imports System.Array
Imports System.Enum
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writes one screen-space quad per character of CusText into the locked buffer, up to 90
    ''' characters per line. Each quad is 6 vertices, so a line takes 540 slots and RenderRegular
    ''' draws CusLines*180 triangles from it.
    ''' </summary>
    Private Sub SetupFonts(ByVal vxbf As VertexBuffer, ByVal D9 As Device)
        Dim p As Integer
        Dim c As Integer, d As Integer
        Const TWIDTH As Single = 16.0F
        Const THEIGHT As Single = 16.0F
        Dim VW As Single, VH As Single
        ' One glyph cell is 1/16 of the atlas width and 1/8 of its height, so the atlas is read as
        ' a 16-column by 8-row grid.
        VW = 0.0625F
        VH = 0.125F

        Dim buf() As CustomVertex.TransformedColoredTextured = vxbf.Lock(0, 0)
        For j As Integer = 0 To CusLines - 1
            ' Characters past index 89 are dropped because a line has room for only 90 quads.
            For i As Integer = 0 To Math.Min(89, CusText(j).Length - 1)
                p = AscW(CusText(j)(i)) ' Ez működőképes!
                ' The character code selects the atlas cell directly: row d = code \ 16 and column
                ' c = code Mod 16. For example, 'A' (65) gives d = 4 and c = 1, so its texture
                ' starts at u = 0.0625, v = 0.5.
                d = p \ 16
                c = p Mod 16
                ' 2007.04.04.
                ' A stringben szerepló karakterek sorrendjének megfelelően kell a karakterábrákat feltölteni.
                ' Ez azt jelenti, hogy nem kell a beérkező karakter értékének a kódját kiszámolni, mert a beérkező karakter helye a stringben
                ' megfelel a helyének a karakterkészleten.
                ' Csak a referencia értéket kell kiszámolni az ASCII értékből, ami közvetlen összefüggésben van a karakterkészlet helyével.
                If Dispmode = DispModes.MainMenu Then
                    ' Quads are 16x16 pixels at x = 16*i, and y starts 16 pixels down so the text
                    ' sits under the clock row. The top-left vertex is the brightest and the
                    ' bottom-right the darkest, which shades each glyph diagonally.
                    buf(540 * j + 6 * i) = New CustomVertex.TransformedColoredTextured(TWIDTH * i, THEIGHT * j + 16, 40, 1, &HFF00FF00I, c / 16, d / 8)
                    buf(540 * j + 6 * i + 1) = New CustomVertex.TransformedColoredTextured(TWIDTH * (i + 1), THEIGHT * j + 16, 40, 1, &HFF00DD00I, c / 16 + VW, d / 8)
                    buf(540 * j + 6 * i + 2) = New CustomVertex.TransformedColoredTextured(TWIDTH * i, THEIGHT * (j + 1) + 16, 40, 1, &HFF00DD00I, c / 16, d / 8 + VH)
                    buf(540 * j + 6 * i + 3) = New CustomVertex.TransformedColoredTextured(TWIDTH * (i + 1), THEIGHT * (j + 1) + 16, 40, 1, &HFF008800I, c / 16 + VW, d / 8 + VH)
                    ' Slots 4 and 5 copy vertices 2 and 1, so the quad becomes the triangles
                    ' (0,1,2) and (3,2,1) of a plain triangle list.
                    buf(540 * j + 6 * i + 4) = buf(540 * j + 6 * i + 2)
                    buf(540 * j + 6 * i + 5) = buf(540 * j + 6 * i + 1)
                ElseIf Dispmode = DispModes.ContinueScreen Then

                    buf(540 * j + 6 * i) = New CustomVertex.TransformedColoredTextured(TWIDTH * i, THEIGHT * j + 16, 40, 1, &HFF00FFFFI, c / 16, d / 8)
                    buf(540 * j + 6 * i + 1) = New CustomVertex.TransformedColoredTextured(TWIDTH * (i + 1), THEIGHT * j + 16, 40, 1, &HFF00DDDDI, c / 16 + VW, d / 8)
                    buf(540 * j + 6 * i + 2) = New CustomVertex.TransformedColoredTextured(TWIDTH * i, THEIGHT * (j + 1) + 16, 40, 1, &HFF00DDDDI, c / 16, d / 8 + VH)
                    buf(540 * j + 6 * i + 3) = New CustomVertex.TransformedColoredTextured(TWIDTH * (i + 1), THEIGHT * (j + 1) + 16, 40, 1, &HFF008888I, c / 16 + VW, d / 8 + VH)
                    buf(540 * j + 6 * i + 4) = buf(540 * j + 6 * i + 2)
                    buf(540 * j + 6 * i + 5) = buf(540 * j + 6 * i + 1)
                ElseIf Dispmode = DispModes.ControlSetup Then
                    ' In control setup, text line j shows cursor row j - 2, so the first two lines
                    ' are never highlighted. The row being edited turns orange only once Tick
                    ' passes 20.
                    If ModifyKey AndAlso Tick > 20 AndAlso ((j - 2) = ControlCursorloc) Then
                        buf(540 * j + 6 * i) = New CustomVertex.TransformedColoredTextured(TWIDTH * i, THEIGHT * j + 16, 40, 1, &HFFFF8000I, c / 16, d / 8)
                        buf(540 * j + 6 * i + 1) = New CustomVertex.TransformedColoredTextured(TWIDTH * (i + 1), THEIGHT * j + 16, 40, 1, &HFFDD7000I, c / 16 + VW, d / 8)
                        buf(540 * j + 6 * i + 2) = New CustomVertex.TransformedColoredTextured(TWIDTH * i, THEIGHT * (j + 1) + 16, 40, 1, &HFFDD7000I, c / 16, d / 8 + VH)
                        buf(540 * j + 6 * i + 3) = New CustomVertex.TransformedColoredTextured(TWIDTH * (i + 1), THEIGHT * (j + 1) + 16, 40, 1, &HFF884400I, c / 16 + VW, d / 8 + VH)
                        buf(540 * j + 6 * i + 4) = buf(540 * j + 6 * i + 2)
                        buf(540 * j + 6 * i + 5) = buf(540 * j + 6 * i + 1)
                    Else
                        buf(540 * j + 6 * i) = New CustomVertex.TransformedColoredTextured(TWIDTH * i, THEIGHT * j + 16, 40, 1, &HFFFFFF00I, c / 16, d / 8)
                        buf(540 * j + 6 * i + 1) = New CustomVertex.TransformedColoredTextured(TWIDTH * (i + 1), THEIGHT * j + 16, 40, 1, &HFFDDDD00I, c / 16 + VW, d / 8)
                        buf(540 * j + 6 * i + 2) = New CustomVertex.TransformedColoredTextured(TWIDTH * i, THEIGHT * (j + 1) + 16, 40, 1, &HFFDDDD00I, c / 16, d / 8 + VH)
                        buf(540 * j + 6 * i + 3) = New CustomVertex.TransformedColoredTextured(TWIDTH * (i + 1), THEIGHT * (j + 1) + 16, 40, 1, &HFF888800I, c / 16 + VW, d / 8 + VH)
                        buf(540 * j + 6 * i + 4) = buf(540 * j + 6 * i + 2)
                        buf(540 * j + 6 * i + 5) = buf(540 * j + 6 * i + 1)
                    End If
                Else
                    ' Any display mode not tested above draws its text in white.
                    buf(540 * j + 6 * i) = New CustomVertex.TransformedColoredTextured(TWIDTH * i, THEIGHT * j + 16, 40, 1, &HFFFFFFFFI, c / 16, d / 8)
                    buf(540 * j + 6 * i + 1) = New CustomVertex.TransformedColoredTextured(TWIDTH * (i + 1), THEIGHT * j + 16, 40, 1, &HFFDDDDDDI, c / 16 + VW, d / 8)
                    buf(540 * j + 6 * i + 2) = New CustomVertex.TransformedColoredTextured(TWIDTH * i, THEIGHT * (j + 1) + 16, 40, 1, &HFFDDDDDDI, c / 16, d / 8 + VH)
                    buf(540 * j + 6 * i + 3) = New CustomVertex.TransformedColoredTextured(TWIDTH * (i + 1), THEIGHT * (j + 1) + 16, 40, 1, &HFF888888I, c / 16 + VW, d / 8 + VH)
                    buf(540 * j + 6 * i + 4) = buf(540 * j + 6 * i + 2)
                    buf(540 * j + 6 * i + 5) = buf(540 * j + 6 * i + 1)
                End If
            Next
        Next
        vxbf.Unlock()
    End Sub
    ''' <summary>
    ''' Draws the elapsed time as eight 16x16 quads along the top edge, giving 48 vertices, which
    ''' matches the 16 triangles RenderRegular draws from TimerBfr.
    ''' </summary>
    Private Sub SetupTimer(ByVal vxbf As VertexBuffer, ByVal D9 As Device)
        Dim a As Integer
        Dim p As Single
        ' Tick is read as 60 counts per second. For example, Tick = 223830 gives "01:02:10", and
        ' the first field wraps at 60.
        Dim tstr As String = (Me.Tick \ 216000 Mod 60).ToString("00") & ":" & _
            (Me.Tick \ 3600 Mod 60).ToString("00") & ":" & _
                (Me.Tick \ 60 Mod 60).ToString("00") 'Time format.

        p = 16.0F

        Dim buf() As CustomVertex.TransformedColoredTextured = vxbf.Lock(0, 0)

        For j As Integer = 0 To 7
            ' Positions 2 and 5 of the "00:00:00" string are the colons. They use the atlas cell
            ' from u = 13/16 to 13.5/16 in the top row.
            If j = 2 OrElse j = 5 Then
                buf(6 * j) = New CustomVertex.TransformedColoredTextured(p * j, 0, 0, 1, &HFFFFFFFFI, 13 / 16, 0) : buf(6 * j + 1) = New CustomVertex.TransformedColoredTextured(p * (j + 1), 0, 0, 1, &HFFFFFFFFI, 13.5 / 16, 0)
                buf(6 * j + 2) = New CustomVertex.TransformedColoredTextured(p * j, p, 0, 1, &HFFFFFFFFI, 13 / 16, 1 / 16) : buf(6 * j + 3) = New CustomVertex.TransformedColoredTextured(p * (j + 1), p, 0, 1, &HFFFFFFFFI, 13.5 / 16, 1 / 16)
                buf(6 * j + 4) = buf(6 * j + 2)
                buf(6 * j + 5) = buf(6 * j + 1)
            Else
                ' A digit's offset from '0' picks a 1/32-wide cell starting halfway across the top
                ' row. For example, '7' spans u = 0.71875 to 0.75.
                a = AscW(tstr(j)) - 48
                buf(6 * j) = New CustomVertex.TransformedColoredTextured(p * j, 0, 0, 1, &HFFFFFFFFI, 0.5F + a / 32, 0) : buf(6 * j + 1) = New CustomVertex.TransformedColoredTextured(p * (j + 1), 0, 0, 1, &HFFFFFFFFI, 0.5F + (a + 1) / 32, 0)
                buf(6 * j + 2) = New CustomVertex.TransformedColoredTextured(p * j, p, 0, 1, &HFFFFFFFFI, 0.5F + a / 32, 1 / 16) : buf(6 * j + 3) = New CustomVertex.TransformedColoredTextured(p * (j + 1), p, 0, 1, &HFFFFFFFFI, 0.5F + (a + 1) / 32, 1 / 16)
                buf(6 * j + 4) = buf(6 * j + 2)
                buf(6 * j + 5) = buf(6 * j + 1)
            End If
        Next
        vxbf.Unlock()
    End Sub
    ''' <summary>
    ''' Stores each raindrop as a two-vertex line segment for a LineList draw. Vertex 2*i is red at
    ''' the drop's position and vertex 2*i+1 is orange.
    ''' </summary>
    Private Sub SetupRain(ByVal vxbf As VertexBuffer, ByVal D9 As Device)
        Dim i As Integer
        Dim len As Integer = 128
        Dim tvs() As CustomVertex.PositionColored = vxbf.Lock(0, 0) 'Hogyan változtathatom meg a vertex buffer-t anélkül, hogy hozzányúlnék? -- GOOOH, Nem is kell eztmegérteni.
        ' The loop runs through RAINDROPCOUNTEX inclusive, so it writes RAINDROPCOUNTEX + 1
        ' segments.
        For i = 0 To RAINDROPCOUNTEX
            tvs(2 * i) = New CustomVertex.PositionColored(Rain(i), &HFFFF0000I)
            ' Each drop is a line running from its position to len units further along Z.
            tvs(2 * i + 1) = New CustomVertex.PositionColored(Rain(i).X, Rain(i).Y, Rain(i).Z + len, &HFFFF8000I)
        Next
        vxbf.Unlock()
    End Sub
    ''' <summary>
    ''' Returns a fixed height for a map cell, chosen by the cell's first character. Characters not
    ''' listed give 0.
    ''' </summary>
    Private Function MapHeight(ByVal X As Integer, ByVal Y As Integer) As Single
        ' Every cell must hold at least one character, because Chars(0) throws on an empty string.
        ' Multi-character cells loaded by LoadMap are judged only by their leading '?' or '!'.
        Select Case Map(X, Y, MapID).Chars(0)
            Case "?"c, "Y"c : Return 8.0F
            Case "T"c, "P"c, "R"c, "1"c, "/"c, ","c, "+"c, "*"c, ")"c, "("c, "$"c : Return 32.0F
            Case "2"c : Return -8.0F
            Case ";"c : Return -12.0F
            Case "4"c, "n"c, "m"c, "l"c, "k"c, "j"c, "i"c, "h"c, "g"c, "f"c, "e"c, "d"c, "c"c, "b"c, "a"c : Return 1.0F
            Case Else : Return 0.0F
        End Select
    End Function

    ''' <summary>
    ''' Renders one frame of play. The optional depth layer comes first, then the map, the sprites
    ''' and the rain in world space, and finally the clock and text overlay in screen space.
    ''' </summary>
    Private Sub RenderRegular()
        ' The texture frame advances once every 4 ticks and wraps after ANIMFRAMECT frames.
        Dim ff As Integer = (Tick \ 4) Mod ANIMFRAMECT 'Ez a what-is.txt file-ból van.

        'Render every polygon:
        D9.Clear(ClearFlags.Target Or ClearFlags.ZBuffer, Color.SeaGreen, 1.0F, 0)
        D9.BeginScene()
        SetMatrices()
        D9.VertexFormat = VertexFormats.PositionNormal Or VertexFormats.Texture1
        If HasDepth Then
            ApplyDepthMatrix()
            ' A DepthMark of -1 puts the cloud texture on the first 4 primitives of the lower
            ' layer. Any other value draws the full map with the current animation frame.
            If DepthMark = -1 Then
                D9.Material = Wlppr
                D9.SetTexture(0, CloudTx) 'La cloud sears!
                D9.SetStreamSource(0, DownVxB, 0)
                D9.DrawPrimitives(PrT, 0, 4)
            Else
                D9.Material = Skin
                D9.SetTexture(0, MapTx(ff)) 'Ez legyen a Ff-es...
                D9.SetStreamSource(0, DownVxB, 0)
                D9.DrawPrimitives(PrT, 0, NUMPRIMITIVESFORMAP) 'SToP: frissítve lett, de előzetesen a NUMVERTICESFORMAP volt lerakva! [$... #tm]
            End If
            ' Restores the normal world matrix so the main map is not drawn with the depth layer's
            ' Z offset and scaling.
            SetMatrices()

            D9.Material = Wlppr
            D9.SetTexture(0, MapTx(ff))
            D9.SetStreamSource(0, MapVxB, 0)
            D9.DrawPrimitives(PrT, 0, NUMPRIMITIVESFORMAP)

            D9.Material = Skin
            D9.SetTexture(0, SpriTx)
            D9.SetStreamSource(0, SpriVxB, 0)
            ' With ShowStars on, only the first 48 sprite triangles are drawn.
            If ShowStars Then
                D9.DrawPrimitives(PrimitiveType.TriangleList, 0, 48)
            Else
                D9.DrawPrimitives(PrimitiveType.TriangleList, 0, NUMPRIMITIVESFORSPRITES)
            End If
        Else
            D9.Material = Wlppr
            D9.SetTexture(0, MapTx(ff))
            D9.SetStreamSource(0, MapVxB, 0)
            D9.DrawPrimitives(PrT, 0, GetPrimitiveCount(PrT, NUMVERTICESFORMAP))

            D9.Material = Skin
            D9.SetTexture(0, SpriTx)
            D9.SetStreamSource(0, SpriVxB, 0)
            If ShowStars Then
                D9.DrawPrimitives(PrimitiveType.TriangleList, 0, 48)
            Else
                D9.DrawPrimitives(PrimitiveType.TriangleList, 0, NUMPRIMITIVESFORSPRITES)
            End If
        End If
        
        ' Rain uses a different vertex layout, so the format has to be switched before its stream
        ' is bound.
        If RainEnable Then
            D9.VertexFormat = CustomVertex.PositionColored.Format
            D9.SetStreamSource(0, RainVxB, 0)
            D9.DrawPrimitives(PrimitiveType.LineList, 0, RAINDROPCOUNT)
        End If

        D9.Transform.World = Matrix.Identity

        ' Depth testing is off so the overlay always covers the 3D scene. It is switched back on
        ' before EndScene so the next frame's geometry is depth-tested again.
        D9.RenderState.ZBufferEnable = False
        D9.SetTexture(0, FontTx)
        D9.VertexFormat = VertexFormats.Diffuse Or VertexFormats.Transformed Or VertexFormats.Texture1
        D9.SetStreamSource(0, TimerBfr, 0)
        D9.DrawPrimitives(PrimitiveType.TriangleList, 0, 16)
        If TextTimer > 0 Then
            D9.SetStreamSource(0, TextBfr, 0)
            ' CusLines*90 << 1 evaluates as (CusLines*90)*2 because shifts bind more loosely than
            ' multiplication. That gives two triangles for each of the 90 slots per line that
            ' SetupFonts lays out.
            D9.DrawPrimitives(PrimitiveType.TriangleList, 0, CusLines * 90 << 1)
            ' Maximum 100(0..99)-ig bele is fér a Primitive Buffer-be!
        End If
        D9.RenderState.ZBufferEnable = True
        D9.EndScene()
        D9.Present()

    End Sub
    ' 3D wave (2007.08.02.)
    Private Function F(ByVal X As Single, ByVal Y As Single) As Single 'Y a mélytengely! X és a Z "elvész"
        ' Returns the product of the cosine of X*PiHalf and the sine of Y*PiHalf, so the result
        ' always lies between -1 and 1.
        Return CSng(Math.Cos(X * PiHalf)) * CSng(Math.Sin(Y * PiHalf))
    End Function
    ''' <summary>
    ''' Sets a perspective projection (field of view PiThird, square aspect, near 100, far 1000) and
    ''' a view from Camera to FocusPt.
    ''' </summary>
    Private Sub SetMatrices()
        D9.Transform.Projection = Matrix.PerspectiveFovLH(PiThird, 1.0F, 100.0F, 1000.0F) '400 = 100*(1000-100)/(1000-500)+100
        D9.Transform.View = Matrix.LookAtLH(Camera, FocusPt, CamNormal)
        Dim Total As Matrix
        Dim Translation1 As Matrix = Matrix.Translation(-400.0F, -300.0F, 0)
        Dim Translation2 As Matrix = Matrix.Translation(400.0F, 300.0F, 0)
        Dim Scaling As Matrix = Matrix.Scaling(1.0F, 1.3333334F, 1.0F) 'Hype: 16/12 vagy 4/3
        ' With Managed DirectX row vectors, the leftmost matrix applies first, so this stretches Y
        ' by 4/3 about the point (400,300). For example, (400,0) maps to (400,-100) while
        ' (400,300) stays fixed.
        Total = Matrix.Multiply(Matrix.Multiply(Translation1, Scaling), Translation2) 'Nagyon furcsa, de a megváltoztatott sorrend miatt csak így lehet megoldani a problémát::;Hoppalá! Egyszer csak kiderült, hogy nem kell megfordítani...
        D9.Transform.World = Total

    End Sub
    ''' <summary>
    ''' Uses the same stretch as SetMatrices, but also scales Z by 1.5 and then shifts it by -128. A
    ''' vertex at z = 10 ends up at z = -113.
    ''' </summary>
    Private Sub ApplyDepthMatrix()
        Dim Total As Matrix
        Dim Translation1 As Matrix = Matrix.Translation(-400.0F, -300.0F, 0)
        Dim Translation2 As Matrix = Matrix.Translation(400.0F, 300.0F, -128.0F)
        Dim Scaling As Matrix = Matrix.Scaling(1.0F, 1.3333334F, 1.5F) 'Hype: 4/3
        Total = Matrix.Multiply(Matrix.Multiply(Translation1, Scaling), Translation2) 'Nagyon furcsa, de a megváltoztatott sorrend miatt csak így lehet megoldani a problémát::;Hoppalá! Egyszer csak kiderült, hogy nem kell megfordítani...
        D9.Transform.World = Total
    End Sub

    ''' <summary>
    ''' Renders the scroll screen: the map with texture frame 0, plus two primitives from the sprite
    ''' buffer.
    ''' </summary>
    Private Sub RenderScroll()
        D9.Clear(ClearFlags.Target Or ClearFlags.ZBuffer, Color.Black, 1.0F, 0)
        D9.VertexFormat = VertexFormats.PositionNormal Or VertexFormats.Texture1
        D9.BeginScene()
        SetScrollMatrices()
        D9.Material = Wlppr
        D9.SetTexture(0, MapTx(0))
        D9.SetStreamSource(0, MapVxB, 0)
        D9.DrawPrimitives(PrT, 0, GetPrimitiveCount(PrT, NUMVERTICESFORMAP))

        D9.Material = Skin
        D9.SetTexture(0, SpriTx)
        ' The offset is in bytes, so drawing starts at vertex index 30, the player's first.
        D9.SetStreamSource(0, SpriVxB, 30 * CustomVertex.PositionNormalTextured.StrideSize)
        D9.DrawPrimitives(PrT, 0, 2)
        D9.EndScene()
        D9.Present()
    End Sub

''' <summary>
''' Makes lights 0 to 3 point lights, but positions and enables only light 0, a white light above
''' (400,300). This method leaves the enabled state of lights 1 to 3 as it was.
''' </summary>
Private Sub Lighting()

    D9.Lights(0).Type = LightType.Point
    D9.Lights(1).Type = LightType.Point
    D9.Lights(2).Type = LightType.Point
    D9.Lights(3).Type = LightType.Point
    D9.Lights(0).Position = New Vector3(400, 300, LIGHTHEIGHT)
    D9.Lights(0).Range = 640
    D9.Lights(0).Diffuse = Color.White
    D9.Lights(0).Enabled = True

End Sub

    ''' <summary>
    ''' Moves light 0 up and down as SecTick runs from 0 to 75, and disables lights 1 to 3 so the
    ''' scroll scene has a single dim light.
    ''' </summary>
    Private Sub ScrollLighting()
        D9.Lights(0).Type = LightType.Point
        ' Up to SecTick 25 the light rises 30 units per step, reaching LIGHTHEIGHT + 750. From 26
        ' to 49 no position is set, so it stays where it was. From 50 it descends symmetrically,
        ' for example 450 above base at SecTick 60, and reaches base at 75.
        If SecTick <= 25 Then
            D9.Lights(0).Position = New Vector3(400, 300, LIGHTHEIGHT + 30 * SecTick)
        ElseIf SecTick >= 50 Then
            D9.Lights(0).Position = New Vector3(400, 300, LIGHTHEIGHT + 30 * (75 - SecTick))
        End If
        D9.Lights(0).Range = 640
        D9.Lights(0).Diffuse = Color.DarkGray
        D9.Lights(1).Enabled = False
        D9.Lights(2).Enabled = False
        D9.Lights(3).Enabled = False


        D9.Lights(0).Enabled = True
    End Sub

    ''' <summary>
    ''' Fixes the scroll camera high above (400,300), looking down the Z axis. The ±1 offsets tilt
    ''' the view slightly.
    ''' </summary>
    Private Sub SetScrollMatrices()
        D9.Transform.Projection = Matrix.PerspectiveFovLH(PiThird, 1.0F, 100.0F, 1000.0F) '400 = 100*(1000-100)/(1000-500)+100
        ' These assignments overwrite the shared camera fields that SetMatrices also reads.
        Camera = New Vector3(400 - 1, 300 + 1, 700)
        FocusPt = New Vector3(400 + 1, 300 - 1, -5)
        CamNormal = New Vector3(0, -1, 0)
        D9.Transform.View = Matrix.LookAtLH(Camera, FocusPt, CamNormal)
        Dim Total As Matrix
        Dim Translation1 As Matrix = Matrix.Translation(-400.0F, -300.0F, 0)
        Dim Translation2 As Matrix = Matrix.Translation(400.0F, 300.0F, 0)
        Dim Scaling As Matrix = Matrix.Scaling(1.0F, 1.3333334F, 1.0F) 'Hype: 16/12 vagy 4/3
        Total = Matrix.Multiply(Matrix.Multiply(Translation1, Scaling), Translation2) 'Nagyon furcsa, de a megváltoztatott sorrend miatt csak így lehet megoldani a problémát::
        D9.Transform.World = Total
    End Sub
    ''' <summary>
    ''' Converts a vertex count into the primitive count that DrawPrimitives expects. For 12
    ''' vertices this gives 4 for TriangleList, 6 for LineList, and 10 for TriangleStrip or
    ''' TriangleFan.
    ''' </summary>
    Private Function GetPrimitiveCount(ByVal PrT As PrimitiveType, ByVal VertexNum As Integer) As Integer
        Select Case PrT
            Case PrimitiveType.LineList
                Return VertexNum \ 2
            Case PrimitiveType.LineStrip
                Return VertexNum - 1
            Case PrimitiveType.PointList
                Return VertexNum
            ' Strips and fans with fewer than 2 vertices, or line strips with none, produce zero
            ' or a negative count.
            Case PrimitiveType.TriangleFan
                Return VertexNum - 2
            Case PrimitiveType.TriangleList
                Return VertexNum \ 3 'A "\"-et használtam a hagyományos "/"-el szemben, mert meg szerettem volna tartani az egész jelleget.
            Case PrimitiveType.TriangleStrip
                Return VertexNum - 2
        End Select
    End Function
    ''' <summary>
    ''' Returns the unnormalized cross product of the edges A→B and A→C. Its direction follows the
    ''' winding order and its length is twice the triangle's area. For example, (0,0,0), (1,0,0),
    ''' (0,1,0) gives (0,0,1).
    ''' </summary>
    Private Function GetNormal(ByVal A As Vector3, ByVal B As Vector3, ByVal C As Vector3) As Vector3
        Dim P As Vector3
        Dim Q As Vector3
        P = Vector3.Subtract(B, A)
        Q = Vector3.Subtract(C, A)
        Return Vector3.Cross(P, Q)
    End Function
    ''' <summary>
    ''' Gives every complete triangle of a triangle list one flat unit normal on all three of its
    ''' vertices. Other primitive types pass through unchanged.
    ''' </summary>
    Private Sub NormalizeTriangles(ByRef vs() As CustomVertex.PositionNormalTextured, ByVal PrT As PrimitiveType) 'Hibakereső funkció...
        Dim N As Vector3
        If PrT = PrimitiveType.TriangleList Then
            ' i marks the last vertex of each triple. With 7 vertices, the triples are 0–2 and
            ' 3–5, and vertex 6 keeps its old normal.
            For i As Integer = 2 To vs.GetUpperBound(0) Step 3
                N = GetNormal(vs(i - 2).Position, vs(i - 1).Position, vs(i).Position)
                N.Normalize()
                vs(i - 2).Normal = N
                vs(i - 1).Normal = N
                vs(i).Normal = N
            Next i
        End If
    End Sub

    ''' <summary>
    ''' Reads a 17x17 grid of integers, one row per line, into WorldMapIndex(column, row).
    ''' </summary>
    Private Sub LoadWorld(ByVal FN As String)
        Dim sr As StreamReader = New StreamReader(FN)
        Dim line As String
        Dim nums() As String
        Dim j As Integer, i As Integer
        Try
            Do
                line = sr.ReadLine
                ' Fields must be separated by single spaces, because a double space yields an
                ' empty field that Integer.Parse rejects. A file with fewer than 17 lines makes
                ' ReadLine return Nothing, and Split then throws. In both cases the Finally block
                ' still closes the reader.
                nums = line.Split(" "c)
                Do
                    WorldMapIndex(j, i) = Integer.Parse(nums(j))
                    j += 1
                Loop Until j >= 17
                j = 0
                i += 1
            Loop Until i >= 17
        Finally
            sr.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Fills map slot MI with rows 0 to MY, each holding cells 0 to MX. Each line is one row, and
    ''' the cells are read left to right.
    ''' </summary>
    Private Sub LoadMap(ByVal FN As String, ByVal MI As Integer)
        Dim sr As StreamReader = New StreamReader(FN)
        Dim line As String
        Dim s As Char ' SToP: Ez most vissza lett állítva Char-ra, mert String-gel csak gondot okoztak a karakterek. ["!@", Ne akarj nevet rájuk adni...
        Dim t As Integer
        Dim i As Integer
        Dim j As Integer
        Dim l As Integer
        Try
            Do
                line = sr.ReadLine
                Do
                    s = line.Chars(l)
                    ' A cell starting with '?' or '!' runs up to the next '@', and that '@' is
                    ' consumed but not stored. For example, "a?xy@b" gives the cells "a", "?xy"
                    ' and "b". A missing '@' makes the length negative, and Substring throws.
                    If s = "?"c OrElse s = "!"c Then
                        t = line.IndexOf("@"c, l)
                        t -= l
                        Map(i, j, MI) = line.Substring(l, t)
                        i += 1
                        l += 1 + t
                    Else
                        Map(i, j, MI) = line.Substring(l, 1)
                        i += 1
                        l += 1
                    End If
                Loop Until i > MX
                ' The column and character position restart on every line, while the row number j
                ' carries on.
                i = 0
                l = 0
                j += 1
            Loop Until j > MY
        Finally
            sr.Close()
        End Try

    End Sub

End Class
