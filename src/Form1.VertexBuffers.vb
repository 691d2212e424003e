' Builds the vertex data for the form's Direct3D triangle lists. One path turns a character grid
' of tiles into a terrain mesh with heights. The other writes screen sprites for lifts, the
' player, beasts, wind and stars. Both lock the buffer, write PositionNormalTextured vertices
' three per triangle, pass the whole array to NormalizeTriangles with PrT and then unlock. The map
' path reads Map, MapHeight, MX, MY and the atlas steps dTX, dTY and Ts, while the sprite path
' reads shared game state such as Skilift, Self, Beasts, Tick and the enable flags. Each caller
' must supply a buffer large enough for every vertex the grid size or sprite counts produce.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' With MI = -1 this writes one square from (-400,-300) to (1200,900), made of four triangles
    ''' fanned around (400,300). Otherwise each cell emits 12 vertices for its top face. It adds 6
    ''' for a wall on its right edge when X &lt; MX and 6 for a wall on its bottom edge when Y &lt;
    ''' MY. With MX = MY = 1 that is 24+18+18+12 = 72 vertices, so the buffer must hold
    ''' 12(MX+1)(MY+1) + 6·MX(MY+1) + 6(MX+1)MY.
    ''' </summary>
    Private Sub SetMapVertexBufferData(ByVal vxbf As Microsoft.DirectX.Direct3D.VertexBuffer, ByVal D9 As Microsoft.DirectX.Direct3D.Device, ByVal MI As Integer)
        Dim X As Integer
        Dim Y As Integer
        Dim C As Char
        Dim Tu As Single
        Dim NH As Single
        Dim H As Single
        ' N is set while looking right from the previous cell and then applies to the cell being
        ' processed, telling whether it is tile '3' or '5'.
        Dim N As Boolean
        Dim T As Single
        Dim U As Single
        Dim S As Single
        Dim V As Single

        ' Lock hands back the buffer contents as a vertex array, and every write below goes into
        ' it until Unlock at the end.
        Dim vta() As Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured = vxbf.Lock(0, Microsoft.DirectX.Direct3D.LockFlags.None)

        If MI = -1 Then
            ' Texture coordinates run from 0 to 1 across the square, with the shared centre at
            ' 0.5, 0.5. The triangles are (0,1,2), (3,1,0), (6,1,3) and (2,1,6), reusing corners
            ' by copying.
            vta(0) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured(-400, -300, 0, -IRThree, -IRThree, IRThree, 0.0F, 0.0F)
            vta(1) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured(400, 300, 0, -IRThree, -IRThree, IRThree, 0.5, 0.5)
            vta(2) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured(-400, 900, 0, -IRThree, -IRThree, IRThree, 0.0F, 1.0F)
            vta(3) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured(1200, -300, 0, -IRThree, -IRThree, IRThree, 1.0F, 0.0F)
            vta(4) = vta(1)
            vta(5) = vta(0)
            vta(6) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured(1200, 900, 0, -IRThree, -IRThree, IRThree, 1.0F, 1.0F)
            vta(7) = vta(1)
            vta(8) = vta(3)
            vta(9) = vta(2)
            vta(10) = vta(1)
            vta(11) = vta(6)
        Else

            ' K is the next free vertex index and only grows: by 12, 18 or 24 per cell depending
            ' on which walls are written.
            Dim K As Integer

            For Y = 0 To MY
                ' A row starts with no raised neighbour carried over from the end of the last row.
                N = False
                ' Every map entry must be a non-empty string, since only its first character is
                ' read and an empty one would throw.
                For X = 0 To MX

                    ' Determine Spot in map
                    C = Map(X, Y, MI)(0)

                    ' Determine tu/tv
                    Tu = (Convert.ToInt32(C) Mod 64) * dTX * 2
                    ' The character code picks the atlas tile: column = code Mod 64 and row = code
                    ' \ 64, with each tile 2·dTX wide and 2·dTY tall. For example, 'C' (67) gives
                    ' column 3, row 1, so Tu = 6·dTX and V = 2·dTY.
                    V = (Convert.ToInt32(C) \ 64) * dTY * 2

                    ' Determine Relative Heights
                    H = MapHeight(X, Y)

                    ' The top face is a fan of four triangles on a 20-unit cell around its centre
                    ' (X*20+10, Y*20+10). K is top-left, K+1 the centre, K+2 bottom-left, K+3
                    ' top-right and K+6 bottom-right. For tiles '3' and '5' the two top corners
                    ' rise to H+2 and the centre to H+1 while the bottom corners stay at H,
                    ' tilting the face.
                    If C = "3"c OrElse C = "5"c OrElse (N AndAlso C = "4"c) Then vta(K) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured(X * 20, Y * 20, H + 2, -IRThree, -IRThree, IRThree, Tu, 0.0F + 1.0F / 16.0F * Ts + V) Else vta(K) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured(X * 20, Y * 20, H, -IRThree, -IRThree, IRThree, Tu, 0.0F + 1.0F / 16.0F * Ts + V)
                    If C = "3"c OrElse C = "5"c OrElse (N AndAlso C = "4"c) Then vta(K + 1) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured(X * 20 + 10, Y * 20 + 10, H + 1, 0, 0, 1, Tu + dTX, dTY + 1.0F / 16.0F * Ts + V) Else vta(K + 1) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured(X * 20 + 10, Y * 20 + 10, H, 0, 0, 1, Tu + dTX, dTY + 1.0F / 16.0F * Ts + V)
                    vta(K + 2) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured(X * 20, Y * 20 + 20, H, -IRThree, IRThree, IRThree, Tu, 1.0F / 32.0F + 1.0F / 16.0F * Ts + V)

                    If C = "3"c OrElse C = "5"c OrElse (N AndAlso C = "4"c) Then vta(K + 3) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured(X * 20 + 20, Y * 20, H + 2, IRThree, -IRThree, IRThree, Tu + dTX + dTX, 0.0F + 1.0F / 16.0F * Ts + V) Else vta(K + 3) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured(X * 20 + 20, Y * 20, H, IRThree, -IRThree, IRThree, Tu + dTX + dTX, 0.0F + 1.0F / 16.0F * Ts + V)
                    ' Triangles (K+3,K+1,K), (K+6,K+1,K+3) and (K+2,K+1,K+6) reuse corners as
                    ' structure copies, so later edits to one copy leave the others alone.
                    vta(K + 4) = vta(K + 1)
                    vta(K + 5) = vta(K)
                    vta(K + 6) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured(X * 20 + 20, Y * 20 + 20, H, IRThree, IRThree, IRThree, Tu + dTX + dTX, 1.0F / 32.0F + 1.0F / 16.0F * Ts + V)
                    vta(K + 7) = vta(K + 1)
                    vta(K + 8) = vta(K + 3)
                    vta(K + 9) = vta(K + 2)
                    vta(K + 10) = vta(K + 1)
                    vta(K + 11) = vta(K + 6)


                    ' From here K-9, K-6 and K-10 address this cell's top-right, bottom-right and
                    ' bottom-left corners. Both wall blocks depend on those fixed offsets, so K
                    ' must not move until both walls are written.
                    K = K + 12

                    If X < MX Then

                        ' Look at neighbours
                        C = Map(X + 1, Y, MI)(0)

                        ' N is kept for the next iteration, where it describes this same neighbour
                        ' cell.
                        NH = MapHeight(X + 1, Y)
                        Select Case C
                            Case "3"c, "5"c
                                N = True
                            Case Else
                                N = False
                        End Select


                        ' The right wall is a quad on the shared edge x = X*20+20, running from
                        ' this cell's top-right and bottom-right corners to height NH. When the
                        ' neighbour is not higher, the wall uses this cell's tile, with Tu on the
                        ' NH side and Tu+2·dTX kept on the H side. Equal heights give a zero-area
                        ' quad that still fills its six slots.
                        If NH <= H Then
                            vta(K) = vta(K - 9)
                            vta(K + 1) = vta(K - 9)
                            vta(K + 1).Z = NH
                            vta(K + 1).Tu = Tu
                            vta(K + 2) = vta(K - 6)
                            vta(K + 3) = vta(K - 6)
                            vta(K + 3).Z = NH
                            vta(K + 3).Tu = Tu
                            vta(K + 4) = vta(K + 2)
                            vta(K + 5) = vta(K + 1)
                        Else


                            ' When the neighbour is higher, the wall takes the neighbour's tile S,
                            ' U instead. Its far top corner sits at NH+2 if that neighbour is '3'
                            ' or '5', meeting the raised top-left corner of the neighbour's face.
                            S = (Convert.ToInt32(C) Mod 64) * dTX * 2
                            U = (Convert.ToInt32(C) \ 64) * dTY * 2
                            vta(K) = vta(K - 9)
                            vta(K).Tu = S + dTX + dTX
                            vta(K).Tv = 0.0F + 1.0F / 16.0F * Ts + U
                            If N Then
                                vta(K + 1) = vta(K - 9)
                                vta(K + 1).Z = NH + 2
                                vta(K + 1).Tu = S
                                vta(K + 1).Tv = 0.0F + 1.0F / 16.0F * Ts + U
                            Else
                                vta(K + 1) = vta(K - 9)
                                vta(K + 1).Z = NH
                                vta(K + 1).Tu = S
                                vta(K + 1).Tv = 0.0F + 1.0F / 16.0F * Ts + U
                            End If
                            vta(K + 2) = vta(K - 6)
                            vta(K + 2).Tu = S + dTX + dTX
                            vta(K + 2).Tv = 1.0F / 32.0F + 1.0F / 16.0F * Ts + U
                            vta(K + 3) = vta(K - 6)
                            vta(K + 3).Z = NH
                            vta(K + 3).Tu = S
                            vta(K + 3).Tv = 1.0F / 32.0F + 1.0F / 16.0F * Ts + U
                            vta(K + 4) = vta(K + 2)
                            vta(K + 5) = vta(K + 1)

                        End If


                        ' The bottom wall lies on the edge y = Y*20+20 between the bottom-left
                        ' (K-10) and bottom-right (K-6) corners. It goes into K+6..K+11 because
                        ' the right wall already took K..K+5. A raised '3'/'5' tile below counts
                        ' as NH+2, and the test is strict, so equal heights use the texture of the
                        ' tile below.
                        If Y < MY Then

                            C = Map(X, Y + 1, MI)(0)
                            NH = MapHeight(X, Y + 1)
                            If C = "3"c OrElse C = "5"c Then
                                ' T keeps the unraised height so that NH can be put back once the
                                ' wall is built.
                                T = NH
                                NH = NH + 2
                            End If

                            ' When the cell below is lower, the wall keeps this cell's tile: the H
                            ' edge keeps the corners' own Tv, and the NH edge moves to the tile's
                            ' top row.
                            If NH < H Then
                                vta(K + 6) = vta(K - 10)
                                vta(K + 7) = vta(K - 6)
                                vta(K + 8) = vta(K - 10)
                                vta(K + 8).Z = NH
                                vta(K + 8).Tv = 0.0F + 1.0F / 16.0F * Ts + V
                                vta(K + 8).Tu = Tu
                                vta(K + 9) = vta(K - 6)
                                vta(K + 9).Z = NH
                                vta(K + 9).Tv = 0.0F + 1.0F / 16.0F * Ts + V
                                vta(K + 9).Tu = Tu + dTX + dTX
                                vta(K + 10) = vta(K + 8)
                                vta(K + 11) = vta(K + 7)
                            Else
                                ' Otherwise both edges are retextured from the tile below, with
                                ' the H edge on its bottom row (the 1/32 offset) and the NH edge
                                ' on its top row.
                                S = (Convert.ToInt32(C) Mod 64) * dTX * 2
                                U = (Convert.ToInt32(C) \ 64) * dTY * 2
                                vta(K + 6) = vta(K - 10)
                                vta(K + 6).Tu = S
                                vta(K + 6).Tv = 1.0F / 32.0F + 1.0F / 16.0F * Ts + U
                                vta(K + 7) = vta(K - 6)
                                vta(K + 7).Tu = S + dTX + dTX
                                vta(K + 7).Tv = 1.0F / 32.0F + 1.0F / 16.0F * Ts + U
                                vta(K + 8) = vta(K - 10)
                                vta(K + 8).Z = NH
                                vta(K + 8).Tv = 0.0F + 1.0F / 16.0F * Ts + U
                                vta(K + 8).Tu = S
                                vta(K + 9) = vta(K - 6)
                                vta(K + 9).Z = NH
                                vta(K + 9).Tv = 0.0F + 1.0F / 16.0F * Ts + U
                                vta(K + 9).Tu = S + dTX + dTX
                                vta(K + 10) = vta(K + 8)
                                vta(K + 11) = vta(K + 7)
                            End If

                            If C = "3"c OrElse C = "5"c Then NH = T
                            K = K + 12
                        Else
                            ' On the last row there is no cell below, so only the right wall was
                            ' added.
                            K = K + 6

                        End If

                    Else


                        ' In the last column there is no right neighbour, so the bottom wall goes
                        ' straight into K..K+5 using the same K-10 and K-6 corner offsets. On the
                        ' final cell of the last row nothing is added.
                        If Y < MY Then

                            C = Map(X, Y + 1, MI)(0)
                            NH = MapHeight(X, Y + 1)

                            If C = "3"c OrElse C = "5"c Then NH += 2

                            If NH < H Then
                                vta(K) = vta(K - 10)
                                vta(K + 1) = vta(K - 6)
                                vta(K + 2) = vta(K - 10)
                                vta(K + 2).Z = NH
                                vta(K + 2).Tv = 0.0F + 1.0F / 16.0F * Ts + V
                                vta(K + 2).Tu = Tu
                                vta(K + 3) = vta(K - 6)
                                vta(K + 3).Z = NH
                                vta(K + 3).Tv = 0.0F + 1.0F / 16.0F * Ts + V
                                vta(K + 3).Tu = Tu + dTX + dTX
                                vta(K + 4) = vta(K + 2)
                                vta(K + 5) = vta(K + 1)
                            Else

                                S = (Convert.ToInt32(C) Mod 64) * dTX * 2
                                U = (Convert.ToInt32(C) \ 64) * dTY * 2
                                vta(K) = vta(K - 10)
                                vta(K).Tu = S
                                vta(K).Tv = 1.0F / 32.0F + 1.0F / 16.0F * Ts + U
                                vta(K + 1) = vta(K - 6)
                                vta(K + 1).Tu = S + dTX + dTX
                                vta(K + 1).Tv = 1.0F / 32.0F + 1.0F / 16.0F * Ts + U
                                vta(K + 2) = vta(K - 10)
                                vta(K + 2).Z = NH
                                vta(K + 2).Tv = 0.0F + 1.0F / 16.0F * Ts + U
                                vta(K + 2).Tu = S
                                vta(K + 3) = vta(K - 6)
                                vta(K + 3).Z = NH
                                vta(K + 3).Tv = 0.0F + 1.0F / 16.0F * Ts + U
                                vta(K + 3).Tu = S + dTX + dTX
                                vta(K + 4) = vta(K + 2)
                                vta(K + 5) = vta(K + 1)
                            End If

                            K = K + 6
                        End If

                    End If
                Next
            Next
        End If

        ' NormalizeTriangles gets the whole array with PrT before Unlock, so whatever it changes
        ' is part of what the buffer receives.
        NormalizeTriangles(vta, PrT)

        vxbf.Unlock()


    End Sub

    ''' <summary>
    ''' Writes one six-vertex quad per sprite, as triangles (0,1,2) and (3,2,1). Lifts start at
    ''' index 0, the player sits at 30–35 and beasts start at 36, followed by wind quads if
    ''' WindsEnabled and star quads if ShowStars. Z is 1 plus each sprite's height value.
    ''' </summary>
    Private Sub SetSpriteVertexBufferData(ByVal vxbf As Microsoft.DirectX.Direct3D.VertexBuffer, ByVal D9 As Microsoft.DirectX.Direct3D.Device)
        Dim VertexOffset As Integer
        Dim vta() As Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured = vxbf.Lock(0, Microsoft.DirectX.Direct3D.LockFlags.None)

        Dim X As Integer

        ' Lift quads are 20 units square and take atlas cells 1/16 wide and 1/8 tall starting at v
        ' = 3/8. The fixed player slot at 30 comes after five lift quads, so a LIFTSMAX above 4
        ' would overwrite it.
        For X = 0 To LIFTSMAX

            ' sprites

            vta(VertexOffset + 0) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured(Skilift(X).X, Skilift(X).Y, 1 + SkiHigh(X), 0, 0, 1, 0 / 16.0!, 0 / 32.0! + 3 / 8.0!)
            vta(VertexOffset + 1) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured(Skilift(X).X + 20, Skilift(X).Y, 1 + SkiHigh(X), 0, 0, 1, 1 / 16.0!, 0 / 32.0! + 3 / 8.0!)
            vta(VertexOffset + 2) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured(Skilift(X).X, Skilift(X).Y + 20, 1 + SkiHigh(X), 0, 0, 1, 0 / 16.0!, 1 / 8.0! + 3 / 8.0!)
            vta(VertexOffset + 3) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured(Skilift(X).X + 20, Skilift(X).Y + 20, 1 + SkiHigh(X), 0, 0, 1, 1 / 16.0!, 1 / 8.0! + 3 / 8.0!)

            vta(VertexOffset + 4) = vta(VertexOffset + 2)
            vta(VertexOffset + 5) = vta(VertexOffset + 1)

            VertexOffset = VertexOffset + 6

        Next

        ' The player is a 16-unit quad on the atlas band v 0 to 1/8, and SDir picks the column:
        ' SDir = 5 gives u from 5/16 to 6/16.
        vta(30) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured(Self.X, Self.Y, 1 + SHigh, 0, 0, 1, SDir / 16.0!, 0 / 32.0!)
        vta(31) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured(Self.X + 16, Self.Y, 1 + SHigh, 0, 0, 1, (SDir + 1) / 16.0!, 0 / 32.0!)
        vta(32) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured(Self.X, Self.Y + 16, 1 + SHigh, 0, 0, 1, SDir / 16.0!, 1 / 8.0!)
        vta(33) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured(Self.X + 16, Self.Y + 16, 1 + SHigh, 0, 0, 1, (SDir + 1) / 16.0!, 1 / 8.0!)
        vta(34) = vta(32)
        vta(35) = vta(31)


        ' Beasts start after the six quads above (36 vertices). All of them share atlas column 12
        ' and the row BeastSet, so BeastSet = 2 gives v from 2/8 to 3/8.
        VertexOffset = 6 * 6
        For X = 0 To BEASTSMAX
            vta(VertexOffset + 0) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured(Beasts(X).X, Beasts(X).Y, 1 + BeastHigh(X), 0, 0, 1, 0 / 16.0! + 12 / 16.0!, BeastSet / 8.0!)
            vta(VertexOffset + 1) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured(Beasts(X).X + 20, Beasts(X).Y, 1 + BeastHigh(X), 0, 0, 1, 1 / 16.0! + 12 / 16.0!, BeastSet / 8.0!)
            vta(VertexOffset + 2) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured(Beasts(X).X, Beasts(X).Y + 20, 1 + BeastHigh(X), 0, 0, 1, 0 / 16.0! + 12 / 16.0!, (BeastSet + 1) / 8.0!)
            vta(VertexOffset + 3) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured(Beasts(X).X + 20, Beasts(X).Y + 20, 1 + BeastHigh(X), 0, 0, 1, 1 / 16.0! + 12 / 16.0!, (BeastSet + 1) / 8.0!)

            vta(VertexOffset + 4) = vta(VertexOffset + 2)
            vta(VertexOffset + 5) = vta(VertexOffset + 1)

            VertexOffset = VertexOffset + 6

        Next

        ' Wind quads are only appended when enabled, so when they are off the stars move down into
        ' these slots; VertexOffset carries straight on from the beasts either way.
        If WindsEnabled Then

            For X = 0 To WINDSMAX
                ' The vertical span animates with Tick: the top edge is at 20·(Tick Mod 15) and
                ' the bottom edge at twice that. Tick = 17 gives y from 40 to 80, and the pattern
                ' repeats every 15 ticks.
                vta(VertexOffset + 0) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured(WindLeft(X), 20 * (Tick Mod 15), 20, 0, 0, 1, 0 / 16.0!, 8 / 16.0!)
                vta(VertexOffset + 1) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured(WindLeft(X) + 20, 20 * (Tick Mod 15), 20, 0, 0, 1, 1 / 16.0!, 8 / 16.0!)
                vta(VertexOffset + 2) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured(WindLeft(X), 20 * (Tick Mod 15) * 2, 20, 0, 0, 1, 0 / 16.0!, 10 / 16.0!)
                vta(VertexOffset + 3) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured(WindLeft(X) + 20, 20 * (Tick Mod 15) * 2, 20, 0, 0, 1, 1 / 16.0!, 10 / 16.0!)

                vta(VertexOffset + 4) = vta(VertexOffset + 2)
                vta(VertexOffset + 5) = vta(VertexOffset + 1)

                VertexOffset = VertexOffset + 6

            Next

        End If

        If ShowStars Then
            For X = 0 To STARSMAX
                ' Each star is a square turned by SAng about (P.X+14, P.Y+14), where P is
                ' StarSplash(X), with its corners 14 units from that centre. Corners 0 and 3 are
                ' opposite, as are 1 and 2, so the shared edge 1–2 is a diagonal. With SAng = 0
                ' the corners are (P.X+28,P.Y+14), (P.X+14,P.Y+28), (P.X+14,P.Y) and (P.X,P.Y+14),
                ' a diamond.
                vta(VertexOffset + 0) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured(StarSplash(X).X + 14.0! + 14.0 * Math.Cos(SAng(X)), StarSplash(X).Y + 14.0! - 14.0 * Math.Sin(SAng(X)), 40, 0, 0, 1, 1 / 16.0!, 8 / 16.0!)
                vta(VertexOffset + 1) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured(StarSplash(X).X + 14.0! + 14.0 * Math.Sin(SAng(X)), StarSplash(X).Y + 14.0! + 14.0 * Math.Cos(SAng(X)), 40, 0, 0, 1, 2 / 16.0!, 8 / 16.0!)
                vta(VertexOffset + 2) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured(StarSplash(X).X + 14.0! - 14.0 * Math.Sin(SAng(X)), StarSplash(X).Y + 14.0! - 14.0 * Math.Cos(SAng(X)), 40, 0, 0, 1, 1 / 16.0!, 10 / 16.0!)
                vta(VertexOffset + 3) = New Microsoft.DirectX.Direct3D.CustomVertex.PositionNormalTextured(StarSplash(X).X + 14.0! - 14.0 * Math.Cos(SAng(X)), StarSplash(X).Y + 14.0! + 14.0 * Math.Sin(SAng(X)), 40, 0, 0, 1, 2 / 16.0!, 10 / 16.0!)

                vta(VertexOffset + 4) = vta(VertexOffset + 2)
                vta(VertexOffset + 5) = vta(VertexOffset + 1)

                VertexOffset = VertexOffset + 6
            Next

        End If

        ' The same PrT pass runs before Unlock. The total written is 36 + 6 per beast, plus 6 per
        ' wind quad and 6 per star when those are enabled.
        NormalizeTriangles(vta, PrT)

        vxbf.Unlock()


    End Sub
End Class
