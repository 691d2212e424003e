' Sets up a Direct3D device, its render states, textures and vertex buffers, loads controls, world
' and maps, and then runs the whole game inside the form's Load handler as a loop that does one
' frame per pass. Each frame branches on Dispmode. Regular play sets the camera and lights, then
' moves the player or processes an event, refills the buffers and renders. The main menu, controls
' and load screens build CusText lines with an asterisk cursor. Scroll, Death and FlagRoll are
' timed sequences driven by SecTick. Once Running turns False the resources are disposed, and the
' Finally block closes the form on every path.
Imports System.Math
Imports System.IO
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The handler does not return until the loop ends. The order matters: D9 must exist before any
    ''' texture or buffer is created, because each one is created on the device. LoadControls and
    ''' LoadWorld must run before the maps load.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Load initial direct3D stuff and come up with pretty visuals
        'and vertex/painting information
        Dim I As Integer
        Dim J As Integer
        Try
            ' SetPresentParams fills PrP before the device is created, and PrP is passed as a
            ' one-element array.
            Dim PrP As New PresentParameters

            Me.Left = 0
            Me.Top = 0
            ' The window is placed at the screen origin and sized to the primary screen's bounds.
            Me.Size = Screen.PrimaryScreen.Bounds.Size
            ' The first frames of the loop render the main menu, not gameplay.
            Dispmode = DispModes.MainMenu
            Filename = ""

            SetPresentParams(PrP)
            ' This uses adapter 0 with a hardware device and software vertex processing. If
            ' creation fails, the DirectXException Catch below reports it.
            D9 = New Device(0, DeviceType.Hardware, Me, CreateFlags.SoftwareVertexProcessing, New PresentParameters() {PrP})

            ' Direct3D drops triangles whose vertices appear counterclockwise on screen, so only
            ' clockwise-wound faces are drawn.
            D9.RenderState.CullMode = Cull.CounterClockwise
            D9.RenderState.ZBufferEnable = True
            D9.RenderState.Lighting = True
            D9.RenderState.Ambient = Color.DarkGray
            ' This is standard alpha blending: the result is source times source alpha plus
            ' destination times one minus source alpha.
            D9.RenderState.AlphaBlendEnable = True
            D9.RenderState.SourceBlend = Blend.SourceAlpha
            D9.RenderState.DestinationBlend = Blend.InvSourceAlpha
            D9.RenderState.FogColor = Color.Gray
            ' Linear table fog ramps from the start distance to the end distance. The fog render
            ' state is switched on here for the whole run, and the loop's FogEnable field never
            ' toggles it; that field only picks the lower camera.
            D9.RenderState.FogStart = 702
            D9.RenderState.FogEnd = 900
            D9.RenderState.FogTableMode = FogMode.Linear
            D9.RenderState.FogEnable = True
            ' Under fixed-function lighting, ambient light is multiplied by the material's ambient
            ' colour. A black ambient gives Wlppr no share of the DarkGray ambient, while Skin
            ' gets all of it.
            Wlppr.Ambient = Color.Black
            Wlppr.Diffuse = Color.White
            Skin.Ambient = Color.White
            Skin.Diffuse = Color.White

            'Load textures for main game
            MapTx(0) = TextureLoader.FromFile(D9, Application.StartupPath & "\tst0.bmp", 0, 0, 0, Usage.None, Format.Unknown, Pool.Managed, Filter.Point, Filter.Point, &HFF00FF00)
            MapTx(1) = TextureLoader.FromFile(D9, Application.StartupPath & "\tst1.bmp", 0, 0, 0, Usage.None, Format.Unknown, Pool.Managed, Filter.Point, Filter.Point, &HFF00FF00)
            MapTx(2) = TextureLoader.FromFile(D9, Application.StartupPath & "\tst2.bmp", 0, 0, 0, Usage.None, Format.Unknown, Pool.Managed, Filter.Point, Filter.Point, &HFF00FF00)
            MapTx(3) = TextureLoader.FromFile(D9, Application.StartupPath & "\tst3.bmp", 0, 0, 0, Usage.None, Format.Unknown, Pool.Managed, Filter.Point, Filter.Point, &HFF00FF00)
            ' The sprite texture uses a different colour key from the others.
            SpriTx = TextureLoader.FromFile(D9, Application.StartupPath & "\picme.bmp", 0, 0, 0, Usage.None, Format.Unknown, Pool.Managed, Filter.Point, Filter.Point, &HFF000000)
            FontTx = TextureLoader.FromFile(D9, Application.StartupPath & "\files\nofade.bmp", 0, 0, 0, Usage.None, Format.Unknown, Pool.Managed, Filter.Point, Filter.Point, &HFF00FF00)
            ' The cloud image is resized to 2048 by 2048 on load rather than kept at its file
            ' size.
            CloudTx = TextureLoader.FromFile(D9, Application.StartupPath & "\clouds.jpg", 2048, 2048, 0, Usage.None, Format.Unknown, Pool.Managed, Filter.Point, Filter.Point, &HFF00FF00)

            'These three vectors define the view of the little box-world
            Camera = New Vector3(399, 301, 700)
            FocusPt = New Vector3(401, 299, -5)
            CamNormal = New Vector3(0, -1, 0)

            ' In a triangle list, every three consecutive vertices form one separate triangle.
            PrT = PrimitiveType.TriangleList

            'Create new vertex buffers.
            MapVxB = New VertexBuffer(GetType(CustomVertex.PositionNormalTextured), NUMVERTICESFORMAP, D9, Usage.WriteOnly, CustomVertex.PositionNormalTextured.Format, Pool.Managed)
            SpriVxB = New VertexBuffer(GetType(CustomVertex.PositionNormalTextured), 36 * 4, D9, Usage.WriteOnly, CustomVertex.PositionNormalTextured.Format, Pool.Managed)
            TextBfr = New VertexBuffer(GetType(CustomVertex.TransformedColoredTextured), 75 * 4 * 63, D9, Usage.WriteOnly, CustomVertex.TransformedColoredTextured.Format, Pool.Managed)
            TimerBfr = New VertexBuffer(GetType(CustomVertex.TransformedColoredTextured), 12 * 4, D9, Usage.WriteOnly, CustomVertex.TransformedColoredTextured.Format, Pool.Managed)
            RainVxB = New VertexBuffer(GetType(CustomVertex.PositionColored), NUMRAINVERTICES, D9, Usage.WriteOnly, CustomVertex.PositionColored.Format, Pool.Managed)
            Bbx = New Sonic3
            'Code that loads the world beta from files

            'The routine that loads controls and the world must be called
            'before the routines that load the maps.
            LoadControls()

            'This routine will load the game map data for the beta worlds.
            LoadWorld(Application.StartupPath & "\files\globedat.txt")
            ' Files 0.qrl through MM.qrl are loaded, MM included, each into its own index. Each
            ' map then gets OnRed, OnBlue and OnGreen set to 0, 1 and 2. The FlagRoll sequence
            ' below writes into map index MM.
            For I = 0 To MM
                LoadMap(Application.StartupPath & "\files\" & I.ToString & ".qrl", I)

                OnRed(I) = 0
                OnBlue(I) = 1
                OnGreen(I) = 2
            Next

            'Don't change these lines of code (Or that's more code, if you would)..
            Self = New System.Drawing.Point(140, 420)
            SGV = New Point(16, 16)
            ' MapApplyProperties runs only after Self and SGV are set. The save point copies that
            ' follow are what a death restores, so a death respawns here until they are changed
            ' elsewhere.
            MapApplyProperties()
            SavePointSelf = Self
            SavePointSGV = SGV

            'These lines are for the flash when switching from region to region
            SelfLift = 255
            Resolute = 1

            ' TextTimer only counts down in Regular mode, so this one-frame text stays pending
            ' through the menus.
            CusText(0) = "TEST TEXT."
            CusLines = 1
            TextTimer = 1

            ' Font vertices are rebuilt here once. In Regular mode the loop does not call
            ' SetupFonts, so a text change outside the menus needs its own call, as the FlagRoll
            ' captions make.
            Call SetupFonts(TextBfr, D9)
            ' Any of the four slots S1 to S4 that is absent is written from the freshly
            ' initialised state. The load screen lists a slot line only when its file exists.
            If Not File.Exists(Application.StartupPath & "\S1.qls") Then SaveGame(Application.StartupPath & "\S1.qls")
            If Not File.Exists(Application.StartupPath & "\S2.qls") Then SaveGame(Application.StartupPath & "\S2.qls")
            If Not File.Exists(Application.StartupPath & "\S3.qls") Then SaveGame(Application.StartupPath & "\S3.qls")
            If Not File.Exists(Application.StartupPath & "\S4.qls") Then SaveGame(Application.StartupPath & "\S4.qls")
            ' Lighting runs after the device and the maps are ready.
            Call Lighting()

            ' The Load event does not return until the game loop ends, so the form has to be shown
            ' here or the loop would run with no visible window.
            ' Under Mono a form shown from inside its own Load handler is not mapped unless it is
            ' hidden first.
            Me.Hide()
            Me.Show()
            Me.Focus()
            ' Running is the loop's only exit test; nothing in this method sets it False. Each
            ' pass is one frame, and Tick counts passes rather than time.
            Running = True
            While Running = True
                If Dispmode = DispModes.Regular Then

                    ' The follow camera is used when ZenithMode or FogEnable is set, and FogEnable
                    ' halves its height. For example, Self at (200,100) with fog gives an eye at
                    ' (199,101,350) and a focus at (201,99,-5).
                    If ZenithMode = True OrElse FogEnable = True Then
                        If FogEnable = True Then
                            Camera = New Vector3(Self.X - 1, Self.Y + 1, 700 * 0.5)
                        Else
                            Camera = New Vector3(Self.X - 1, Self.Y + 1, 700)
                        End If
                        FocusPt = New Vector3(Self.X + 1, Self.Y - 1, -5)
                        CamNormal = New Vector3(0, -1, 0)

                        ' Alert lighting uses four orange point lights moving on HexagonWave paths
                        ' with a Tick/64 phase. This block is repeated in the fixed-camera branch,
                        ' so an edit must be made in both places.
                        If AlertEnable = True Then

                            D9.Lights(0).Position = New Vector3(400 * HexagonWave(Tick / 64), 300 * HexagonWave(1 + Tick / 64), 150)
                            D9.Lights(0).Range = 240
                            D9.Lights(0).Attenuation2 = 0.0001
                            D9.Lights(0).Diffuse = Color.Orange
                            D9.Lights(0).Enabled = True

                            D9.Lights(1).Position = New Vector3(120 + 280 * HexagonWave(1 + Tick / 64), 90 + 210 * HexagonWave(2 + Tick / 64), 150)
                            D9.Lights(1).Range = 240
                            D9.Lights(1).Attenuation2 = 0.0001
                            D9.Lights(1).Diffuse = Color.Orange
                            D9.Lights(1).Enabled = True

                            D9.Lights(2).Position = New Vector3(240 + 160 * HexagonWave(2 + Tick / 64), 180 + 120 * HexagonWave(3 + Tick / 64), 150)
                            D9.Lights(2).Range = 240
                            D9.Lights(2).Attenuation2 = 0.0001
                            D9.Lights(2).Diffuse = Color.Orange
                            D9.Lights(2).Enabled = True

                            D9.Lights(3).Position = New Vector3(360 + 40 * HexagonWave(3 + Tick / 64), 270 + 30 * HexagonWave(Tick / 64), 250)
                            ' Light 3's range swings with TriangleWave at a Tick/72 phase. For
                            ' example, a wave value of 0.5 gives 1000 - 400 = 600.
                            D9.Lights(3).Range = 1000 - 800 * TriangleWave(Tick / 72)
                            D9.Lights(3).Attenuation2 = 1 / 20000
                            D9.Lights(3).Diffuse = Color.Orange
                            D9.Lights(3).Enabled = True
                        Else
                            ' Normal lighting is a single white light over the player at
                            ' LIGHTHEIGHT. It reaches 640 units, with the quadratic falloff term
                            ' set to zero.
                            D9.Lights(0).Position = New Vector3(Self.X, Self.Y, LIGHTHEIGHT)
                            D9.Lights(0).Range = 640
                            D9.Lights(0).Attenuation2 = 0
                            D9.Lights(0).Diffuse = Color.White
                            D9.Lights(0).Enabled = True
                        End If
                    Else
                        ' The fixed overview camera is the same view set up before the loop,
                        ' centred on (400,300).
                        Camera = New Vector3(399, 301, 700)
                        FocusPt = New Vector3(401, 299, -5)
                        CamNormal = New Vector3(0, -1, 0)

                        If AlertEnable = True Then

                            D9.Lights(0).Position = New Vector3(400 * HexagonWave(Tick / 64), 300 * HexagonWave(1 + Tick / 64), 150)
                            D9.Lights(0).Range = 240
                            D9.Lights(0).Attenuation2 = 0.0001
                            D9.Lights(0).Diffuse = Color.Orange
                            D9.Lights(0).Enabled = True

                            D9.Lights(1).Position = New Vector3(120 + 280 * HexagonWave(1 + Tick / 64), 90 + 210 * HexagonWave(2 + Tick / 64), 150)
                            D9.Lights(1).Range = 240
                            D9.Lights(1).Attenuation2 = 0.0001
                            D9.Lights(1).Diffuse = Color.Orange
                            D9.Lights(1).Enabled = True

                            D9.Lights(2).Position = New Vector3(240 + 160 * HexagonWave(2 + Tick / 64), 180 + 120 * HexagonWave(3 + Tick / 64), 150)
                            D9.Lights(2).Range = 240
                            D9.Lights(2).Attenuation2 = 0.0001
                            D9.Lights(2).Diffuse = Color.Orange
                            D9.Lights(2).Enabled = True

                            D9.Lights(3).Position = New Vector3(360 + 40 * HexagonWave(3 + Tick / 64), 270 + 30 * HexagonWave(Tick / 64), 250)
                            D9.Lights(3).Range = 1000 - 800 * TriangleWave(Tick / 72)
                            D9.Lights(3).Attenuation2 = 1 / 20000
                            D9.Lights(3).Diffuse = Color.Orange
                            D9.Lights(3).Enabled = True
                        Else
                            ' This is the same white light as the follow branch, but centred on
                            ' the fixed view instead of the player.
                            D9.Lights(0).Position = New Vector3(400, 300, LIGHTHEIGHT)
                            D9.Lights(0).Range = 640
                            D9.Lights(0).Attenuation2 = 0
                            D9.Lights(0).Diffuse = Color.White
                            D9.Lights(0).Enabled = True
                        End If
                    End If
                    ' Rain is advanced and its buffer refilled on every Regular frame while
                    ' RainEnable is on, even while paused.
                    If RainEnable = True Then
                        Call DropRain()
                        Call SetupRain(RainVxB, D9)
                    End If

                    ' While paused, movement, events, gate swapping and the two position updates
                    ' are skipped. The buffers are still refilled and the frame still renders.
                    If Paused = False Then
                        ' A nonzero EventIndicator replaces Movement with ProcessEvent, so player
                        ' movement stops for the length of an event.
                        If EventIndicator = 0 Then
                            Call Movement()
                        Else
                            'That's all the logic that happens when there's nothing else between.
                            Call ProcessEvent()
                        End If
                        ' SwapGates runs on Ticks divisible by 16. Tick advances while paused but
                        ' this call is skipped then, so a multiple of 16 that falls during a pause
                        ' gives no swap.
                        If Tick Mod 16 = 0 Then SwapGates("X"c, "Y"c)
                        Call SkiPsn()
                        Call BeastPsn()
                    End If
                    ' The map, sprite and timer buffers are refilled from current state every
                    ' frame before RenderRegular draws them.
                    Call SetMapVertexBufferData(MapVxB, D9, MapID)
                    Call SetSpriteVertexBufferData(SpriVxB, D9)
                    Call SetupTimer(TimerBfr, D9)
                    Call RenderRegular()

                    ' TextTimer counts down once per Regular frame and stops at 0.
                    If TextTimer > 0 Then TextTimer -= 1
                ElseIf Dispmode = DispModes.MainMenu Then
                    ' The menu screens use the same camera and light choice as Regular mode, but
                    ' without fog height or alert lights.
                    If ZenithMode = True Then
                        Camera = New Vector3(Self.X - 1, Self.Y + 1, 700)
                        FocusPt = New Vector3(Self.X + 1, Self.Y - 1, -5)
                        CamNormal = New Vector3(0, -1, 0)
                        D9.Lights(0).Position = New Vector3(Self.X, Self.Y, LIGHTHEIGHT)
                        D9.Lights(0).Enabled = True
                    Else
                        Camera = New Vector3(399, 301, 700)
                        FocusPt = New Vector3(401, 299, -5)
                        CamNormal = New Vector3(0, -1, 0)
                        D9.Lights(0).Position = New Vector3(400, 300, LIGHTHEIGHT)
                        D9.Lights(0).Enabled = True
                    End If

                    CusText(0) = "        --QUADRILL 2--"
                    CusText(1) = ""
                    If Cursorloc = 0 Then
                        CusText(2) = "        * TEST RUN (DO NOT SAVE)"
                        CusText(3) = "          NEW/RESUME"
                        CusText(4) = "          CONTROLS"
                    ElseIf Cursorloc = 1 Then
                        CusText(2) = "          TEST RUN (DO NOT SAVE)"
                        CusText(3) = "        * NEW/RESUME"
                        CusText(4) = "          CONTROLS"
                    ElseIf Cursorloc = 2 Then
                        CusText(2) = "          TEST RUN (DO NOT SAVE)"
                        CusText(3) = "          NEW/RESUME"
                        CusText(4) = "        * CONTROLS"
                    End If
                    ' In menus Tick is reset after it passes 40, then incremented at the end of
                    ' the pass, so at this test it cycles through 1 to 41.
                    If Tick > 40 Then Tick = 0
                    ' CusLines tells SetupFonts how many CusText entries to lay out. The menus
                    ' rebuild fonts every frame, so cursor moves show at once.
                    CusLines = 5
                    Call SetMapVertexBufferData(MapVxB, D9, MapID)
                    Call SetSpriteVertexBufferData(SpriVxB, D9)
                    Call SetupFonts(TextBfr, D9)
                    Call SetupTimer(TimerBfr, D9)
                    Call RenderRegular()
                ElseIf Dispmode = DispModes.ControlSetup Then
                    If ZenithMode = True Then
                        Camera = New Vector3(Self.X - 1, Self.Y + 1, 700)
                        FocusPt = New Vector3(Self.X + 1, Self.Y - 1, -5)
                        CamNormal = New Vector3(0, -1, 0)
                        D9.Lights(0).Position = New Vector3(Self.X, Self.Y, LIGHTHEIGHT)
                        D9.Lights(0).Enabled = True
                    Else
                        Camera = New Vector3(399, 301, 700)
                        FocusPt = New Vector3(401, 299, -5)
                        CamNormal = New Vector3(0, -1, 0)
                        D9.Lights(0).Position = New Vector3(400, 300, LIGHTHEIGHT)
                        D9.Lights(0).Enabled = True
                    End If
                    CusText(0) = "  --CONTROLS (PRESS ENTER TO CHANGE)--"
                    CusText(1) = ""
                    ' Each key field is shown by its ToString name.
                    CusText(2) = "  NAVIGATION " + UpKey.ToString() + ", " + LeftKey.ToString() + ", " + DownKey.ToString() + ", and " + RightKey.ToString()
                    CusText(3) = "  INTERACT " + InteractKey.ToString()
                    CusText(4) = "  CLEAR TEXT " + ClearKey.ToString()
                    CusText(5) = "  WALK/RUN " + WalkKey.ToString()
                    CusText(6) = "  RETRY " + RetryKey.ToString()
                    CusText(7) = "  SHOW STATUS " + DisplayKey.ToString()
                    CusText(8) = "  SWITCH CAMERA MODE " + CameraKey.ToString()
                    CusText(9) = "  < BACK TO MAIN MENU"
                    CusText(ControlCursorloc + 2) = "*" & CusText(ControlCursorloc + 2).Substring(1)
                    If Tick > 40 Then Tick = 0
                    CusLines = 10
                    Call SetMapVertexBufferData(MapVxB, D9, MapID)
                    Call SetSpriteVertexBufferData(SpriVxB, D9)
                    Call SetupFonts(TextBfr, D9)
                    Call SetupTimer(TimerBfr, D9)
                    Call RenderRegular()
                ElseIf Dispmode = DispModes.ContinueScreen Then
                    CusText(0) = "  --LOAD GAME (Press Delete to clear selected file)--"
                    CusText(1) = ""
                    For I = 0 To 3
                        If File.Exists(Application.StartupPath & "\S" & (I + 1) & ".qls") = True Then
                            CusText(I + 2) = "  FILE " + (I + 1).ToString() + " " + File.GetLastWriteTime(Application.StartupPath & "\S" & (I + 1) & ".qls").ToString("yyyy MMM dd HH:mm")
                        End If
                    Next I
                    CusText(6) = "  < BACK TO MAIN MENU"
                    CusText(ControlCursorloc + 2) = "*" & CusText(ControlCursorloc + 2).Substring(1)
                    If Tick > 40 Then Tick = 0
                    CusLines = 7
                    Call SetMapVertexBufferData(MapVxB, D9, MapID)
                    Call SetSpriteVertexBufferData(SpriVxB, D9)
                    Call SetupFonts(TextBfr, D9)
                    Call SetupTimer(TimerBfr, D9)
                    Call RenderRegular()
                ElseIf Dispmode = DispModes.Scroll Then
                    ' SecTick advances every other Tick, so the 75-step transition lasts about 150
                    ' frames. Steps 0 to 24 hold, 25 to 50 slide the player, 51 to 74 hold, and 75
                    ' returns to Regular. If SecTick is already 75 or more on entry, the scroll
                    ' ends at once.
                    If Tick Mod 2 = 0 Then SecTick += 1
                    If SecTick >= 75 Then
                        Dispmode = DispModes.Regular
                    Else
                        If SecTick >= 25 AndAlso SecTick <= 50 Then
                            ' SecTick only reaches 25 on an even Tick, and on the next, odd, pass
                            ' it is still 25. This test is therefore true exactly once per scroll,
                            ' so the region switch and map reload happen once.
                            If SecTick = 25 AndAlso Tick Mod 2 = 0 Then
                                ' ScrollDir 2 moves SGV one step in +X, 3 in +Y, 0 in -X, and any
                                ' other value in -Y. Four MapIDs use their own offsets instead.
                                If ScrollDir = 2 Then
                                    If MapID = 66 Then
                                        SGV.Offset(-3, 2)
                                    Else
                                        SGV.Offset(1, 0)
                                    End If
                                ElseIf ScrollDir = 3 Then
                                    If MapID = 222 Then
                                        SGV.Offset(-3, -2)
                                    Else
                                        SGV.Offset(0, 1)
                                    End If
                                ElseIf ScrollDir = 0 Then
                                    If MapID = 69 Then
                                        SGV.Offset(3, -2)
                                    Else
                                        SGV.Offset(-1, 0)
                                    End If
                                Else
                                    If MapID = 227 Then
                                        SGV.Offset(3, 2)
                                    Else
                                        SGV.Offset(0, -1)
                                    End If
                                End If
                                ' The new region's properties are applied and its map buffer
                                ' refilled only here. During the rest of the scroll the map buffer
                                ' is left alone.
                                MapApplyProperties()
                                SetMapVertexBufferData(MapVxB, D9, MapID)
                            End If
                            ' The player slides from one screen edge to the other with integer
                            ' division. For ScrollDir 2, X goes from 780 at step 25 to 20 at step
                            ' 50. At step 30, 5*760\25 = 152, which gives X = 628.
                            If ScrollDir = 2 Then
                                Self.X = 780 - ((SecTick - 25) * 760 \ 25)
                            ElseIf ScrollDir = 3 Then
                                Self.Y = 580 - ((SecTick - 25) * 560 \ 25)
                            ElseIf ScrollDir = 0 Then
                                Self.X = 4 + ((SecTick - 25) * 760 \ 25)
                            Else
                                Self.Y = 4 + ((SecTick - 25) * 560 \ 25)
                            End If
                        End If
                    End If

                    ' Scroll frames use ScrollLighting and RenderScroll rather than RenderRegular.
                    Call ScrollLighting()
                    Call SetSpriteVertexBufferData(SpriVxB, D9)
                    Call RenderScroll()
                ElseIf Dispmode = DispModes.Death Then
                    ' For steps 0 to 50, SecTick again advances every other Tick. The light turns
                    ' red, the eye drops 6 units per step from 700 and moves SecTick/100 of the
                    ' way toward Self, and the up vector turns SecTick/16 radians.
                    If Tick Mod 2 = 0 Then SecTick += 1
                    If SecTick <= 50 Then
                        D9.Lights(0).Diffuse = Color.Red
                        D9.Lights(0).Enabled = True
                        ' For example, with SecTick 50 and Self at (600,100), the eye is at
                        ' (500,200,400) and the up vector is about (0.017, 1.0, 0), nearly upside
                        ' down.
                        Camera = New Vector3(400 + (Self.X - 400) * (SecTick / 100), 300 + (Self.Y - 300) * (SecTick / 100), 700 - 6 * SecTick)
                        FocusPt = New Vector3(400 + (Self.X - 400) * (SecTick / 100), 300 + (Self.Y - 300) * (SecTick / 100), -5)
                        CamNormal = New Vector3(Sin(SecTick / 16), -Cos(SecTick / 16), 0)
                    Else
                        ' After step 50 the light and camera are reset and the player returns to
                        ' the save point with SHigh set to 0. The map is reapplied and reloaded
                        ' before play resumes.
                        D9.Lights(0).Diffuse = Color.White
                        D9.Lights(0).Enabled = True
                        Camera = New Vector3(399, 301, 700)
                        FocusPt = New Vector3(401, 299, -5)
                        CamNormal = New Vector3(0, -1, 0)
                        Dispmode = DispModes.Regular
                        Self = SavePointSelf
                        SHigh = 0
                        SGV = SavePointSGV
                        MapApplyProperties()
                        SetMapVertexBufferData(MapVxB, D9, MapID)
                    End If
                    Call SetSpriteVertexBufferData(SpriVxB, D9)
                    Call RenderRegular()
                ElseIf Dispmode = DispModes.FlagRoll Then
                    ' Here SecTick rises by one each frame, at the end of the branch. Every
                    ' multiple of 100 shows a caption for 100 frames, and each 50 in between
                    ' launches a star burst. Entry needs SecTick at exactly 0, since only that
                    ' value sets ShowStars.
                    If SecTick = 0 Then
                        CusText(0) = "SFlag 1 of Avito Suspended Platforms"
                        CusLines = 1
                        TextTimer = 100
                        Call SetupFonts(TextBfr, Me.D9)
                        ShowStars = True
                    ElseIf SecTick = 50 Then
                        ' If this flag's bit is set in SFlagFlags, a "'" is written into a tile of
                        ' map MM. For example, SFlagFlags &H5 marks the tiles for flags 1 and 3
                        ' but not 2. The star burst fires whether or not the bit is set.
                        If (SFlagFlags And &H1) = &H1 Then Map(19, 5, MM) = "'"
                        ' Every star, indices 0 to STARSMAX, starts at the burst point with a unit
                        ' velocity at angle Tick+J radians. Neighbouring stars therefore head off
                        ' 1 radian apart.
                        For J = 0 To STARSMAX
                            StarSplash(J) = New Point(380, 100)
                            StarVelocity(J) = New PointF(Cos(Tick + J), Sin(Tick + J))
                        Next J
                    ElseIf SecTick = 100 Then
                        CusText(0) = "SFlag 2 of Adobe Castle Basement"
                        CusLines = 1
                        TextTimer = 100
                        Call SetupFonts(TextBfr, Me.D9)
                    ElseIf SecTick = 150 Then
                        If (SFlagFlags And &H2) = &H2 Then Map(19, 7, MM) = "'"
                        For J = 0 To STARSMAX
                            StarSplash(J) = New Point(380, 140)
                            StarVelocity(J) = New PointF(Cos(Tick + J), Sin(Tick + J))
                        Next J
                    ElseIf SecTick = 200 Then
                        CusText(0) = "SFlag 3 of Great Bascule Bridge"
                        CusLines = 1
                        TextTimer = 100
                        Call SetupFonts(TextBfr, Me.D9)
                    ElseIf SecTick = 250 Then
                        If (SFlagFlags And &H4) = &H4 Then Map(19, 9, MM) = "'"
                        For J = 0 To STARSMAX
                            StarSplash(J) = New Point(380, 180)
                            StarVelocity(J) = New PointF(Cos(Tick + J), Sin(Tick + J))
                        Next J
                    ElseIf SecTick = 300 Then
                        CusText(0) = "SFlag 4 of Nebrizoo Stone Temple"
                        CusLines = 1
                        TextTimer = 100
                        Call SetupFonts(TextBfr, Me.D9)
                    ElseIf SecTick = 350 Then
                        If (SFlagFlags And &H8) = &H8 Then Map(19, 20, MM) = "'"
                        For J = 0 To STARSMAX
                            StarSplash(J) = New Point(380, 400)
                            StarVelocity(J) = New PointF(Cos(Tick + J), Sin(Tick + J))
                        Next J
                    ElseIf SecTick = 400 Then
                        CusText(0) = "SFlag 5 of Divorse Skyline"
                        CusLines = 1
                        TextTimer = 100
                        Call SetupFonts(TextBfr, Me.D9)
                    ElseIf SecTick = 450 Then
                        If (SFlagFlags And &H10) = &H10 Then Map(19, 22, MM) = "'"
                        For J = 0 To STARSMAX
                            StarSplash(J) = New Point(380, 440)
                            StarVelocity(J) = New PointF(Cos(Tick + J), Sin(Tick + J))
                        Next J
                    ElseIf SecTick = 500 Then
                        CusText(0) = "SFlag 6 of Rolkoce Administration Building"
                        CusLines = 1
                        TextTimer = 100
                        Call SetupFonts(TextBfr, Me.D9)
                    ElseIf SecTick = 550 Then
                        If (SFlagFlags And &H20) = &H20 Then Map(19, 24, MM) = "'"
                        For J = 0 To STARSMAX
                            StarSplash(J) = New Point(380, 480)
                            StarVelocity(J) = New PointF(Cos(Tick + J), Sin(Tick + J))
                        Next J
                    ElseIf SecTick = 600 Then
                        CusText(0) = "SFlag 7 of Wanderfiel Whirlpool Bay"
                        CusLines = 1
                        TextTimer = 100
                        Call SetupFonts(TextBfr, Me.D9)
                    ElseIf SecTick = 650 Then
                        If (SFlagFlags And &H40) = &H40 Then Map(28, 5, MM) = "'"
                        For J = 0 To STARSMAX
                            StarSplash(J) = New Point(560, 100)
                            StarVelocity(J) = New PointF(Cos(Tick + J), Sin(Tick + J))
                        Next J
                    ElseIf SecTick = 700 Then
                        CusText(0) = "SFlag 8 of Slissorse Mooring"
                        CusLines = 1
                        TextTimer = 100
                        Call SetupFonts(TextBfr, Me.D9)
                    ElseIf SecTick = 750 Then
                        If (SFlagFlags And &H80) = &H80 Then Map(28, 7, MM) = "'"
                        For J = 0 To STARSMAX
                            StarSplash(J) = New Point(560, 140)
                            StarVelocity(J) = New PointF(Cos(Tick + J), Sin(Tick + J))
                        Next J
                    ElseIf SecTick = 800 Then
                        CusText(0) = "SFlag 9 of Bearsmount Phorce Torrey Courtyard"
                        CusLines = 1
                        TextTimer = 100
                        Call SetupFonts(TextBfr, Me.D9)
                    ElseIf SecTick = 850 Then
                        If (SFlagFlags And &H100) = &H100 Then Map(28, 9, MM) = "'"
                        For J = 0 To STARSMAX
                            StarSplash(J) = New Point(560, 180)
                            StarVelocity(J) = New PointF(Cos(Tick + J), Sin(Tick + J))
                        Next J
                    ElseIf SecTick = 900 Then
                        CusText(0) = "SFlag 10 of Evion Cavern"
                        CusLines = 1
                        TextTimer = 100
                        Call SetupFonts(TextBfr, Me.D9)
                    ElseIf SecTick = 950 Then
                        If (SFlagFlags And &H200) = &H200 Then Map(28, 20, MM) = "'"
                        For J = 0 To STARSMAX
                            StarSplash(J) = New Point(560, 400)
                            StarVelocity(J) = New PointF(Cos(Tick + J), Sin(Tick + J))
                        Next J
                    ElseIf SecTick = 1000 Then
                        CusText(0) = "SFlag 11 of Cutloss Field Chasm"
                        CusLines = 1
                        TextTimer = 100
                        Call SetupFonts(TextBfr, Me.D9)
                    ElseIf SecTick = 1050 Then
                        If (SFlagFlags And &H400) = &H400 Then Map(28, 22, MM) = "'"
                        For J = 0 To STARSMAX
                            StarSplash(J) = New Point(560, 440)
                            StarVelocity(J) = New PointF(Cos(Tick + J), Sin(Tick + J))
                        Next J
                    ElseIf SecTick = 1100 Then
                        CusText(0) = "SFlag 12 of Pacific Palace"
                        CusLines = 1
                        TextTimer = 100
                        Call SetupFonts(TextBfr, Me.D9)
                    ElseIf SecTick = 1150 Then
                        If (SFlagFlags And &H800) = &H800 Then Map(28, 24, MM) = "'"
                        For J = 0 To STARSMAX
                            StarSplash(J) = New Point(560, 480)
                            StarVelocity(J) = New PointF(Cos(Tick + J), Sin(Tick + J))
                        Next J
                    ElseIf SecTick = 1200 Then
                        ' The closing text appears only when SFlagFlags equals FULLSFLAGS exactly.
                        If SFlagFlags = FULLSFLAGS Then
                            CusText(0) = "You are the winner."
                            CusLines = 1
                            TextTimer = 100
                            Call SetupFonts(TextBfr, Me.D9)
                        End If
                    ElseIf SecTick = 1300 Then
                        ' At step 1300 play resumes and the stars are hidden.
                        Dispmode = DispModes.Regular
                        ShowStars = False
                    End If
                    ' Stars move 8 units along their velocity each frame. Point holds whole
                    ' numbers, so each step is rounded on assignment. SAng for J=2 at Tick 400 is
                    ' 100 + 0.25*40 = 110.
                    For J = 0 To STARSMAX
                        StarSplash(J).X += 8 * StarVelocity(J).X
                        StarSplash(J).Y += 8 * StarVelocity(J).Y
                        SAng(J) = 50 * J + 0.25 * (Tick Mod 360)
                    Next
                    Call SetMapVertexBufferData(MapVxB, D9, MapID)
                    Call SetSpriteVertexBufferData(SpriVxB, D9)
                    Call RenderRegular()
                    ' This increment applies only in FlagRoll; Scroll and Death step SecTick at
                    ' their start instead.
                    SecTick += 1
                    If TextTimer > 0 Then TextTimer -= 1
                End If
                ' Tick and ExitCooldown change on every pass in every mode. DoEvents lets the form
                ' process window messages, including its input handlers, between frames.
                Tick += 1
                ExitCooldown -= 1
                Application.DoEvents()
            End While

            ' Resources are released after the loop and before the device that owns them. DownVxB
            ' is not created in this method, so it is checked for Nothing first.
            MapTx(0).Dispose()
            MapTx(1).Dispose()
            MapTx(2).Dispose()
            MapTx(3).Dispose()
            MapVxB.Dispose()
            SpriTx.Dispose()
            SpriVxB.Dispose()
            FontTx.Dispose()
            CloudTx.Dispose()
            TextBfr.Dispose()
            TimerBfr.Dispose()
            RainVxB.Dispose()
            If DownVxB IsNot Nothing Then DownVxB.Dispose()
            D9.Dispose()

        Catch deX As DirectXException
            MessageBox.Show("Error initializing DirectX 9.  Chances are that your graphics card does not support this version.")
            MessageBox.Show(deX.ToString)
        Catch ex As Exception
            Me.Text = ex.Message
            Debug.WriteLine(ex.ToString)
            Application.DoEvents()
            System.Threading.Thread.Sleep(3000)
        Finally
            ' The form is closed on normal loop exit and after either Catch.
            Me.Close()
        End Try
    End Sub


End Class
