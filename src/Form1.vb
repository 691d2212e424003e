' Holds the game window's shared configuration and state: numeric limits, character-set strings
' composed by concatenation, and fields for the Direct3D device, vertex buffers, textures, the
' three-dimensional Map array, positions of the player and other objects, toggles and key
' bindings. Main runs a new Form1 on a single-threaded apartment message loop. The constructor
' calls InitializeComponent, which makes the window a borderless, centered 800 by 600 client area
' that cannot be maximized. Dispose releases the designer components container before the base
' form's own cleanup.
Option Strict
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' These are single-precision values of pi and pi divided by two through six, and of the square
    ''' roots of two and three. IRThree is one over the square root of three (1 / 1.73205078 ≈
    ''' 0.57735).
    ''' </summary>
    Private Const Pi As Single = 3.14159274!
    Private Const PiHalf As Single = 1.57079637!
    Private Const PiThird As Single = 1.04719758!
    Private Const PiFourth As Single = 0.7853982!
    Private Const PiFifth As Single = 0.628318548!
    Private Const PiSixth As Single = 0.5235988!
    Private Const RootTwo As Single = 1.4142135!
    Private Const RootThree As Single = 1.73205078!
    Private Const IRThree As Single = 0.57735026!
    ''' <summary>
    ''' dTX is 1/128 (0.0078125), and dTY doubles it to 1/64 (0.015625). Because dTY is derived from
    ''' dTX, it follows any change to dTX.
    ''' </summary>
    Private Const dTX As Single = 0.0078125!
    Private Const dTY As Single = 2 * dTX
    Private Const dAnimTY As Single = 0.5!
    Private Const ANIMFRAMECT As Integer = 4
    ''' <summary>
    ''' MX, MY and MM are upper bounds, not counts. VB arrays run from 0 to the declared bound, so
    ''' Map(MX, MY, MM) holds 40 × 30 × 263 cells.
    ''' </summary>
    Private Const MX As Integer = 39
    Private Const MY As Integer = 29
    Private Const MM As Integer = 262
    Private Const TLSZ As Integer = 20
    ''' <summary>
    ''' WorldMapIndex(GX, GY) likewise has 17 × 17 entries.
    ''' </summary>
    Private Const GX As Integer = 16
    Private Const GY As Integer = 16
    ''' <summary>
    ''' The map's 28380 vertices are exactly three per primitive (9460 × 3), the ratio a triangle
    ''' list needs. The sprite counts keep the same ratio, 90 = 30 × 3.
    ''' </summary>
    Private Const NUMVERTICESFORMAP As Integer = 28380
    Private Const NUMPRIMITIVESFORMAP As Integer = 9460
    Private Const NUMVERTICESFORSPRITES As Integer = 90 '15 * 6
    Private Const NUMPRIMITIVESFORSPRITES As Integer = 30 '15 * 2
    Private Const MOVEMENTRESOLUTION As Integer = 1
    Private Const LOWRESOLUTION As Integer = 4
    Private Const RAPIDSRESOLUTION As Integer = 2
    Private Const MOVEMENTSIZE As Integer = 4
    Private Const SELFSIZE As Integer = 16
    Private Const TELEPORTCOOLDOWNMAX As Integer = 8
    Private Const TURNCOOLDOWNMAX As Integer = 4
    Private Const BEASTSIZE As Integer = 20
    Private Const TOGGLEXYRATE As Integer = 128
    Private Const JUMPLIMIT As Integer = 4
    ''' <summary>
    ''' 4095 is 2^12 − 1, the value with exactly the low twelve bits set.
    ''' </summary>
    Private Const FULLSFLAGS As Integer = 4095 '0xFFF
    Private Const CHARACTERCOUNT As Integer = 90
    Private Const CHARLINECOUNT As Integer = 35
    Private Const LIFTSMAX As Integer = 4
    Private Const BEASTSMAX As Integer = 4
    Private Const STARSMAX As Integer = 8
    Private Const LIGHTHEIGHT As Single = 248
    Private Const MAXIMUMSCORE As Integer = 20500
    Private Const HEIGHTCLIPPER As Single = 64
    Private Const WINDSMAX As Integer = 3
    ''' <summary>
    ''' NUMRAINVERTICES uses RAINDROPCOUNT before its declaration, which VB constants allow. With
    ''' 3200 drops it comes to 6400, two vertices per drop. RAINDROPCOUNTEX, 3199, is the last valid
    ''' index of Rain.
    ''' </summary>
    Private Const NUMRAINVERTICES As Integer = 2 * RAINDROPCOUNT
    Private Const RAINDROPCOUNT As Integer = 3200
    Private Const RAINDROPCOUNTEX As Integer = RAINDROPCOUNT - 1
    Private Const Chr24 As String = ChrW(24)
    Private Const Chr25 As String = ChrW(25)
    Private Const Chr23 As String = ChrW(23)
    Private Const Chr18 As String = ChrW(18)
    Private Const Chr19 As String = ChrW(19)
    Private Const Chr20 As String = ChrW(20)
    Private Const Chr21 As String = ChrW(21)
    Private Const Chr141 As String = ChrW(141)
    Private Const Chr127 As String = ChrW(127)
    ''' <summary>
    ''' ChrBelts is the one-letter string "v". That letter is also in WaterChars through its "vwxy"
    ''' suffix, so a cell holding it matches both sets.
    ''' </summary>
    Private Const ConveyorBelt As Integer = 118 'v, the first conveyor tile
    Private Const ChrBelts As String = Chr(ConveyorBelt)
    ''' <summary>
    ''' NotHyphen is an en dash and NotSpace is a no-break space. They are distinct characters from
    ''' the plain "-" and " " that appear in Burnables and Unfreezables, so searching one set for
    ''' one of these characters does not match the other.
    ''' </summary>
    Private Const NotHyphen As String = "–"   '-
    Private Const NotSpace As String = ChrW(&HA0) 'space
    ''' <summary>
    ''' Each of the four SrcB sets holds fourteen letters: seven capitals and their lowercase forms.
    ''' </summary>
    Private Const SrcBLeftWll As String = "BEHIKLMbehiklm"
    Private Const SrcBUpWll As String = "AEFGKLNaefgkln"
    Private Const SrcBRightWll As String = "DFHJKMNdfhjkmn"
    Private Const SrcBDownWll As String = "CGIJLMNcgijlmn"
    ''' <summary>
    ''' WaterChars extends PlainWaters with "vwxy". AquaBasedChars, UnsuitableRep, OPPChars,
    ''' WalkingFishChars and Unbombable all include WaterChars, so adding a character to PlainWaters
    ''' widens every one of them.
    ''' </summary>
    Private Const PlainWaters As String = "ñòóôõö÷øùúûüýþÿ"
    Private Const WaterChars As String = "" & PlainWaters & "vwxy"
    Private Const AquaBasedChars As String = "" & WaterChars & "[\]=" & Chr23 & Chr24 & Chr25
    Private Const DirtyChars As String = "âãäåæçèéêëìíîïð"
    Private Const StreetChars As String = "" & Chr127 & "€" & ChrW(&H81) & "‚ƒ„…†‡ˆ‰"
    ''' <summary>
    ''' SustWall is appended to both SustChars and GeneralWall. GeneralWall in turn feeds Anapalmic,
    ''' OPPChars and all twelve DesB sets, so one edit here reaches all of them.
    ''' </summary>
    Private Const SustWall As String = "1+$,()*PRT`ŠŒ‘Ÿ¡¨¥¦³" & ChrW(&H94)
    Private Const SustChars As String = "-.<>‹" & ChrW(&H8F) & "™" & NotSpace & "¢§©ª«¬" & ChrW(&HAD) & "®¯°±²" & _
                                        SustWall & ChrW(&H93)
    Private Const NoJetChars As String = "/?""#’º›œ"
    Private Const GeneralWall As String = "3/?""#_‹Ž’ºš›œ" & ChrW(&H9D) & "ž´–" & SustWall
    ''' <summary>
    ''' Each DesB set starts from the SrcB set of the opposite side (for example, DesBLeftWll uses
    ''' SrcBRightWll and DesBUpWll uses SrcBDownWll) and adds GeneralWall. The plain sets add one
    ''' extra lowercase letter, while the corner variants add a nine- or ten-character run instead.
    ''' </summary>
    Private Const DesBLeftWll As String = "5" & SrcBRightWll & "t" & GeneralWall
    Private Const DesBLeftUpCrnWll As String = "" & SrcBRightWll & GeneralWall & "5CGILcgilt"
    Private Const DesBLeftDnCrnWll As String = "" & SrcBRightWll & GeneralWall & "5AEILaeilt"
    Private Const DesBUpWll As String = "5" & SrcBDownWll & "u" & GeneralWall
    Private Const DesBUpLfCrnWll As String = "" & SrcBDownWll & GeneralWall & "5DFHKdfhku"
    Private Const DesBUpRtCrnWll As String = "" & SrcBDownWll & GeneralWall & "5BEHKbehku"
    Private Const DesBRightWll As String = "5" & SrcBLeftWll & "r" & GeneralWall
    Private Const DesBRightUpCrnWll As String = "" & SrcBLeftWll & GeneralWall & "5CGJNcgjnr"
    Private Const DesBRightDnCrnWll As String = "" & SrcBLeftWll & GeneralWall & "5AFGNafgnr"
    Private Const DesBDownWll As String = "" & SrcBUpWll & "s" & GeneralWall
    Private Const DesBDownLfCrnWll As String = "" & SrcBUpWll & GeneralWall & "DHJMdjhms"
    Private Const DesBDownRtCrnWll As String = "" & SrcBUpWll & GeneralWall & "BHIMbhims"
    Private Const Crevices As String = ";{|}"
    Private Const Unfreezables As String = "$?!/OQSUVWopqrstuz ABCDEFGHIJKLMNabcdefghijklmn""#9:35•—³º" & _
                                           Crevices & NotHyphen & Chr18 & StreetChars & Chr19 & Chr20
    Private Const Burnables As String = "0246789ABCDEFGHIJKLMNOQS=abcdefghijklmn#"",.-+"
    Private Const UnsuitableRep As String = "135<>ABCDEFGHIJKLMNabcdefghijklmnUVWXYopqrstuvwxy*()+-""#!?,/`Š‹ŒŽ‘’šŸ›_¦–" & _
                                            WaterChars & ChrW(&H94)
    Private Const Anapalmic As String = ":ZzOQSUVWopqrstu ?!/" & Crevices & Chr18 & GeneralWall & StreetChars
    Private Const OPPChars As String = "5ABCDEFGHIJKLMNabcdefghijklmn$³" & WaterChars & Crevices & NotHyphen & GeneralWall
    Private Const HookableChars As String = "1$,()*PRT’ŒŽŸ¡¦–" & ChrW(&H94)
    ''' <summary>
    ''' WaveBlocker contains all of HookableChars plus its own literal and Chr141, which FireyChars
    ''' also holds.
    ''' </summary>
    Private Const WaveBlocker As String = "`+Y^š›œ" & ChrW(&H9D) & "ž´" & Chr141 & HookableChars
    Private Const WalkingFishChars As String = "" & WaterChars & "9!" & Chr23 & Chr24 & Chr25
    Private Const FireyChars As String = "^~" & Chr141
    Private Const Unbombable As String = "’º" & Crevices & WaterChars
    Private Running As Boolean = False
    Private Paused As Boolean = False
    Private GoLeft As Boolean = False
    Private GoUp As Boolean = False
    Private GoRight As Boolean = False
    Private GoDown As Boolean = False
    Private Tick As Integer
    Private SecTick As Integer
    Private VertexCount As Integer
    Private Camera As Vector3
    Private FocusPt As Vector3
    Private CamNormal As Vector3
    Private Dispmode As DispModes
    Private Wlppr As Material
    Private Skin As Material
    Private D9 As Device
    Private MapVxB As VertexBuffer
    Private SpriVxB As VertexBuffer
    Private TextBfr As VertexBuffer
    Private TimerBfr As VertexBuffer
    Private DownVxB As VertexBuffer
    Private RainVxB As VertexBuffer
    Private Bbx As Sonic3
    Private PrT As PrimitiveType
    ''' <summary>
    ''' The bound ANIMFRAMECT - 1 gives exactly ANIMFRAMECT textures, indices 0 through 3.
    ''' </summary>
    Private MapTx(ANIMFRAMECT - 1) As Texture
    Private SpriTx As Texture
    Private FontTx As Texture
    Private CloudTx As Texture
    Private ScrollDir As Integer
    ''' <summary>
    ''' CusText(160) has 161 slots, 0 through 160.
    ''' </summary>
    Private CusText(160) As String
    Private CusLines As Integer
    Private TextTimer As Integer
    Private Map(MX, MY, MM) As String
    Private WorldMapIndex(GX, GY) As Integer
    Private MapID As Integer
    Private Self As System.Drawing.Point
    Private SDir As Integer
    Private SHigh As Single
    Private SGV As System.Drawing.Point
    Private SavePointSelf As System.Drawing.Point
    Private SavePointSGV As System.Drawing.Point
    Private LandResolve As Integer
    ''' <summary>
    ''' Skilift and SkiHigh are parallel arrays with LIFTSMAX + 1 = 5 entries each.
    ''' </summary>
    Private Skilift(LIFTSMAX) As System.Drawing.Point
    Private SkiHigh(LIFTSMAX) As Single
    Private SelfLift As Byte
    Private MvmtIdx As Byte
    ''' <summary>
    ''' Beasts and BeastHigh are parallel arrays with BEASTSMAX + 1 = 5 entries each.
    ''' </summary>
    Private Beasts(BEASTSMAX) As System.Drawing.Point
    Private BeastHigh(BEASTSMAX) As Single
    ''' <summary>
    ''' WindLeft has WINDSMAX + 1 = 4 entries.
    ''' </summary>
    Private WindLeft(WINDSMAX) As Integer
    Private WindsEnabled As Boolean
    ''' <summary>
    ''' TimeSplits(11) has twelve entries.
    ''' </summary>
    Private TimeSplits(11) As Integer
    Private ExitCooldown As Integer
    Private Cursorloc As Integer
    Private ControlCursorloc As Integer
    Private Filename As String
    ''' <summary>
    ''' StarSplash, StarVelocity and SAng run in parallel with STARSMAX + 1 = 9 entries each.
    ''' </summary>
    Private StarSplash(STARSMAX) As PointF
    Private StarVelocity(STARSMAX) As PointF
    Private SAng(STARSMAX) As Single
    Private ShowStars As Boolean
    Private HasRaft As Boolean
    Private HasJumpBoots As Boolean
    Private RedKeys As Integer
    Private GreenKeys As Integer
    Private BlueKeys As Integer
    Private Passes As Integer
    Private IconCount As Integer
    Private CarModels As Integer
    Private SFlagFlags As Integer
    Private Score As Integer
    Private TeleportCooldown As Integer
    Private Ts As Single
    Private DepthMark As Integer
    Private HasDepth As Boolean
    Private ZenithMode As Boolean
    Private Resolute As Integer
    Private AreaName As String
    Private TurnCooldown As Integer
    Private JumpCooldown As Integer
    Private EventIndicator As Integer
    Private EventCtr As Integer
    Private BeastSet As Integer
    Private GoBeast As Integer
    Private FogEnable As Boolean
    Private RainEnable As Boolean
    Private AlertEnable As Boolean
    Private UpKey As Windows.Forms.Keys
    Private DownKey As Windows.Forms.Keys
    Private LeftKey As Windows.Forms.Keys
    Private RightKey As Windows.Forms.Keys
    Private InteractKey As Windows.Forms.Keys
    Private ClearKey As Windows.Forms.Keys
    Private WalkKey As Windows.Forms.Keys
    Private RetryKey As Windows.Forms.Keys
    Private DisplayKey As Windows.Forms.Keys
    Private CameraKey As Windows.Forms.Keys
    Private ModifyKey As Boolean
    ''' <summary>
    ''' Rain holds RAINDROPCOUNT vectors, indices 0 through RAINDROPCOUNTEX.
    ''' </summary>
    Private Rain(RAINDROPCOUNT - 1) As Vector3
    ''' <summary>
    ''' OnRed, OnGreen and OnBlue have one byte for each value of Map's third index, 0 through MM.
    ''' </summary>
    Private OnRed(MM) As Byte
    Private OnGreen(MM) As Byte
    Private OnBlue(MM) As Byte

    ''' <summary>
    ''' Windows Forms needs the entry thread to be in a single-threaded apartment, and STAThread
    ''' sets that before Main runs.
    ''' </summary>
    <System.STAThread()> _
    Public Shared Sub Main()
        ' Application.Run shows the form and blocks, pumping messages until the form closes.
        System.Windows.Forms.Application.Run(New Form1)
    End Sub

    Public Sub New()
        ' The base Form must be constructed before InitializeComponent sets its properties.
        MyBase.New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Managed components are released only when disposing is True; on the finalizer path they
        ' are left alone.
        If disposing Then
            ' components stays Nothing unless something assigns it, so this check prevents a null
            ' reference.
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        ' The base call runs whether or not disposing is True, so the base form's own cleanup
        ' always happens.
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        '
        'Form1
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(800, 600)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.MaximizeBox = False
        Me.Name = "Form1"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Form1"

    End Sub

End Class
