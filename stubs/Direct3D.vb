' Stand-in for Managed DirectX 9's Direct3D, a renderer and a device that can't be had here.
' It keeps what the game sets and writes, so that the game's code runs; nothing is drawn.
Imports System.IO
Imports Microsoft.DirectX

Namespace Microsoft.DirectX.Direct3D

    Public Enum DeviceType
        Hardware = 1
    End Enum
    <Flags()> Public Enum CreateFlags
        SoftwareVertexProcessing = &H20
    End Enum
    Public Enum Cull
        CounterClockwise = 3
    End Enum
    Public Enum Blend
        SourceAlpha = 5
        InvSourceAlpha = 6
    End Enum
    Public Enum FogMode
        Linear = 3
    End Enum
    <Flags()> Public Enum Usage
        None = 0
        [WriteOnly] = 8
    End Enum
    Public Enum Format
        Unknown = 0
    End Enum
    Public Enum Pool
        Managed = 1
    End Enum
    Public Enum Filter
        Point = 1
    End Enum
    <Flags()> Public Enum LockFlags
        None = 0
    End Enum
    Public Enum PrimitiveType
        PointList = 1
        LineList = 2
        LineStrip = 3
        TriangleList = 4
        TriangleStrip = 5
        TriangleFan = 6
    End Enum
    <Flags()> Public Enum ClearFlags
        Target = 1
        ZBuffer = 2
    End Enum
    Public Enum LightType
        Point = 1
    End Enum
    Public Enum PresentInterval
        One = 1
    End Enum
    Public Enum SwapEffect
        Discard = 1
    End Enum
    Public Enum DepthFormat
        D24S8 = 75
    End Enum
    <Flags()> Public Enum VertexFormats
        Position = &H2
        Transformed = &H4
        Normal = &H10
        PositionNormal = &H12
        Diffuse = &H40
        Texture1 = &H100
    End Enum

    Public Class PresentParameters
        Public DeviceWindow As System.Windows.Forms.Control
        Public Windowed As Boolean
        Public PresentationInterval As PresentInterval
        Public SwapEffect As SwapEffect
        Public EnableAutoDepthStencil As Boolean
        Public AutoDepthStencilFormat As DepthFormat
    End Class

    Public Structure Material
        Public Ambient As Color
        Public Diffuse As Color
    End Structure

    Public Class Light
        Public Type As LightType
        Public Position As Vector3
        Public Range As Single
        Public Attenuation2 As Single
        Public Diffuse As Color
        Public Enabled As Boolean
    End Class

    Public Class LightsCollection
        Private ReadOnly Items As New Dictionary(Of Integer, Light)

        Default Public ReadOnly Property Item(ByVal index As Integer) As Light
            Get
                If Not Items.ContainsKey(index) Then Items(index) = New Light
                Return Items(index)
            End Get
        End Property
    End Class

    Public Class RenderStateManager
        Public CullMode As Cull
        Public ZBufferEnable As Boolean
        Public Lighting As Boolean
        Public Ambient As Color
        Public AlphaBlendEnable As Boolean
        Public SourceBlend As Blend
        Public DestinationBlend As Blend
        Public FogColor As Color
        Public FogStart As Single
        Public FogEnd As Single
        Public FogTableMode As FogMode
        Public FogEnable As Boolean
    End Class

    Public Class Transforms
        Public World As Matrix
        Public View As Matrix
        Public Projection As Matrix
    End Class

    Public Class Device
        Implements IDisposable

        Public ReadOnly RenderState As New RenderStateManager
        Public ReadOnly Lights As New LightsCollection
        Public ReadOnly Transform As New Transforms
        Public VertexFormat As VertexFormats
        Public Material As Material
        Private ReadOnly Interval As PresentInterval
        Private ReadOnly Clock As Stopwatch = Stopwatch.StartNew()
        Private NextFrame As Long

        ''' <summary>
        ''' Every argument except the first entry's PresentationInterval is ignored, and no adapter
        ''' or window is touched. Managed DirectX instead creates a device on the given adapter and
        ''' window, and throws when it cannot.
        ''' </summary>
        Public Sub New(ByVal adapter As Integer, ByVal renderingDevice As DeviceType, ByVal renderWindow As System.Windows.Forms.Control, ByVal behaviorFlags As CreateFlags, ByVal presentationParameters() As PresentParameters)
            Interval = presentationParameters(0).PresentationInterval
        End Sub

        ''' <summary>
        ''' Clear, BeginScene, EndScene, SetTexture, SetStreamSource and DrawPrimitives do nothing
        ''' in this stub. In Managed DirectX they clear the targets, bracket the scene and draw from
        ''' the bound stream and texture.
        ''' </summary>
        Public Sub Clear(ByVal flags As ClearFlags, ByVal color As Color, ByVal zdepth As Single, ByVal stencil As Integer)
        End Sub
        Public Sub BeginScene()
        End Sub
        Public Sub EndScene()
        End Sub
        Public Sub SetTexture(ByVal stage As Integer, ByVal texture As Texture)
        End Sub
        Public Sub SetStreamSource(ByVal streamNumber As Integer, ByVal streamData As VertexBuffer, ByVal offsetInBytes As Integer)
        End Sub
        Public Sub DrawPrimitives(ByVal primitiveType As PrimitiveType, ByVal startVertex As Integer, ByVal primitiveCount As Integer)
        End Sub

        ''' <summary>With PresentInterval.One, waits for the next 1/60 s, as a 60 Hz vertical sync would.</summary>
        Public Sub Present()
            ' Nothing reaches the window, unlike Managed DirectX, where Present shows the back
            ' buffer on every call. Any other interval returns at once, with no wait and no
            ' present.
            If Interval <> PresentInterval.One Then Return
            Dim FrameTicks As Long = Stopwatch.Frequency \ 60
            NextFrame = Math.Max(NextFrame + FrameTicks, Clock.ElapsedTicks)
            Dim Wait As Long = (NextFrame - Clock.ElapsedTicks) * 1000 \ Stopwatch.Frequency
            If Wait > 0 Then Threading.Thread.Sleep(CInt(Wait))
        End Sub

        ''' <summary>
        ''' Releases nothing here, while Managed DirectX's Device.Dispose frees the device and its
        ''' resources.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Texture
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public NotInheritable Class TextureLoader
        ''' <summary>Reads the image file, failing on a missing or unreadable one; nothing is uploaded.</summary>
        Public Shared Function FromFile(ByVal device As Device, ByVal srcFile As String, ByVal width As Integer, ByVal height As Integer, ByVal mipLevels As Integer, ByVal usage As Usage, ByVal format As Format, ByVal pool As Pool, ByVal filter As Filter, ByVal mipFilter As Filter, ByVal colorKey As Integer) As Texture
            Using Stream As New FileStream(srcFile, FileMode.Open, FileAccess.Read), Image As New Bitmap(Stream)
            End Using
            Return New Texture
        End Function
    End Class

    ''' <summary>Holds an array of the vertex type it was made for; Lock hands that array out.</summary>
    Public Class VertexBuffer
        Implements IDisposable
        Private ReadOnly Data As Array

        Public Sub New(ByVal typeVertexType As Type, ByVal numVerts As Integer, ByVal device As Device, ByVal usage As Usage, ByVal vertexFormat As VertexFormats, ByVal pool As Pool)
            Data = Array.CreateInstance(typeVertexType, numVerts)
        End Sub

        Public Function Lock(ByVal offsetToLock As Integer, ByVal flags As LockFlags) As Array
            Return Data
        End Function
        Public Sub Unlock()
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public NotInheritable Class CustomVertex

        Public Structure PositionNormalTextured
            Public Const Format As VertexFormats = VertexFormats.PositionNormal Or VertexFormats.Texture1
            Public Const StrideSize As Integer = 32
            Public X, Y, Z, Nx, Ny, Nz, Tu, Tv As Single

            Public Sub New(ByVal xvalue As Single, ByVal yvalue As Single, ByVal zvalue As Single, ByVal nxvalue As Single, ByVal nyvalue As Single, ByVal nzvalue As Single, ByVal u As Single, ByVal v As Single)
                X = xvalue : Y = yvalue : Z = zvalue : Nx = nxvalue : Ny = nyvalue : Nz = nzvalue : Tu = u : Tv = v
            End Sub

            ''' <summary>
            ''' Position is read-only here and Normal below is write-only, while Managed DirectX
            ''' gives both a getter and a setter.
            ''' </summary>
            Public ReadOnly Property Position As Vector3
                Get
                    Return New Vector3(X, Y, Z)
                End Get
            End Property

            Public WriteOnly Property Normal As Vector3
                Set(ByVal value As Vector3)
                    Nx = value.X : Ny = value.Y : Nz = value.Z
                End Set
            End Property
        End Structure

        Public Structure TransformedColoredTextured
            Public Const Format As VertexFormats = VertexFormats.Transformed Or VertexFormats.Diffuse Or VertexFormats.Texture1
            Public X, Y, Z, Rhw As Single
            Public Color As Integer
            Public Tu, Tv As Single

            Public Sub New(ByVal xvalue As Single, ByVal yvalue As Single, ByVal zvalue As Single, ByVal rhwvalue As Single, ByVal c As Integer, ByVal u As Single, ByVal v As Single)
                X = xvalue : Y = yvalue : Z = zvalue : Rhw = rhwvalue : Color = c : Tu = u : Tv = v
            End Sub
        End Structure

        Public Structure PositionColored
            Public Const Format As VertexFormats = VertexFormats.Position Or VertexFormats.Diffuse
            Public X, Y, Z As Single
            Public Color As Integer

            Public Sub New(ByVal value As Vector3, ByVal c As Integer)
                Me.New(value.X, value.Y, value.Z, c)
            End Sub

            Public Sub New(ByVal xvalue As Single, ByVal yvalue As Single, ByVal zvalue As Single, ByVal c As Integer)
                X = xvalue : Y = yvalue : Z = zvalue : Color = c
            End Sub
        End Structure
    End Class

End Namespace
