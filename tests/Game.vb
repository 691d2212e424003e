Imports System.Reflection
Imports System.Runtime.InteropServices

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One started game: Form1 run by its own Form1_Load in a fresh copy of the program's folder,
''' with its private members reached by reflection.
''' </summary>
Friend Class Game
    Public ReadOnly F As New Form1
    Public ReadOnly Folder As String
    Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic

    ' Application.StartupPath is the folder of the process's first argument: point it at the copy.
    <DllImport("__Internal")>
    Private Shared Function mono_runtime_set_main_args(ByVal argc As Integer, <MarshalAs(UnmanagedType.LPArray, ArraySubType:=UnmanagedType.LPStr)> ByVal argv As String()) As Integer
    End Function

    Private Shared ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "Quadrill2.Tests")

    Shared Sub New()
        If Directory.Exists(Root) Then Directory.Delete(Root, True)
    End Sub

    ''' <summary>Copies the built program and its data, without the test libraries, to a new folder.</summary>
    Public Shared Function CopyProgram() As String
        Dim Source As String = Path.GetDirectoryName(New Uri(GetType(Form1).Assembly.CodeBase).LocalPath)
        Dim Target As String = Path.Combine(Root, Path.GetRandomFileName())
        Directory.CreateDirectory(Path.Combine(Target, "files"))
        For Each Name As String In Directory.GetFiles(Source).Concat(Directory.GetFiles(Path.Combine(Source, "files"))).Where(Function(N) Not N.EndsWith(".dll") OrElse N.EndsWith("Microsoft.DirectX.dll"))
            File.Copy(Name, Target & Name.Substring(Source.Length))
        Next
        Return Target
    End Function

    ''' <summary>Starts the game and leaves its loop at once, in the main menu with all loaded.</summary>
    Public Sub New()
        Me.New(Function(G, Pass) False)
    End Sub

    ''' <summary>Starts the game; Pass is called from a Timer inside the loop's DoEvents until it returns False.</summary>
    Public Sub New(ByVal Pass As Func(Of Game, Integer, Boolean))
        Me.New(CopyProgram(), Pass)
    End Sub

    Public Sub New(ByVal Folder As String, ByVal Pass As Func(Of Game, Integer, Boolean))
        Me.Folder = Folder
        mono_runtime_set_main_args(1, {Path.Combine(Folder, "Quadrill2.exe")})
        Dim Count As Integer, LastCooldown As Integer
        Using T As New Timer With {.Interval = 1}
            ' The loop lowers ExitCooldown on every pass, so Pass is called once a pass.
            AddHandler T.Tick, Sub()
                                   If CInt(Me("ExitCooldown")) = LastCooldown Then Return
                                   Count += 1
                                   If Not Pass(Me, Count) Then Me("Running") = False
                                   LastCooldown = CInt(Me("ExitCooldown"))
                               End Sub
            T.Start()
            F.Show()
        End Using
    End Sub

    Default Public Property Field(ByVal Name As String) As Object
        Get
            Return GetType(Form1).GetField(Name, Flags).GetValue(F)
        End Get
        Set(ByVal value As Object)
            Dim Info As FieldInfo = GetType(Form1).GetField(Name, Flags)
            Info.SetValue(F, Convert.ChangeType(value, Info.FieldType))
        End Set
    End Property

    Public Function Run(ByVal Name As String, ByVal ParamArray Args() As Object) As Object
        Return GetType(Form1).GetMethod(Name, Flags).Invoke(F, Args)
    End Function

    Public Sub KeyDown(ByVal Key As Keys)
        Run("Form1_KeyDown", F, New KeyEventArgs(Key))
    End Sub

    Public Sub KeyUp(ByVal Key As Keys)
        Run("Form1_KeyUp", F, New KeyEventArgs(Key))
    End Sub

    ''' <summary>Puts map MI in world cell (X, Y) and enters it, as the scroll does.</summary>
    Public Sub EnterCell(ByVal X As Integer, ByVal Y As Integer, ByVal MI As Integer)
        CType(Me("WorldMapIndex"), Integer(,))(X, Y) = MI
        Me("SGV") = New Point(X, Y)
        Run("MapApplyProperties")
    End Sub

    ''' <summary>A cell of the current map, or of map MI.</summary>
    Public Property Cell(ByVal X As Integer, ByVal Y As Integer, Optional ByVal MI As Integer = -1) As String
        Get
            Return CType(Me("Map"), String(,,))(X, Y, If(MI < 0, CInt(Me("MapID")), MI))
        End Get
        Set(ByVal value As String)
            CType(Me("Map"), String(,,))(X, Y, If(MI < 0, CInt(Me("MapID")), MI)) = value
        End Set
    End Property

    Public Property Self As Point
        Get
            Return CType(Me("Self"), Point)
        End Get
        Set(ByVal value As Point)
            Me("Self") = value
        End Set
    End Property

    ''' <summary>Line J of the text that SetupFonts put in the text buffer, read back from its glyph cells.</summary>
    Public Function Text(ByVal J As Integer) As String
        Dim Buffer As Array = CType(Me("TextBfr"), Microsoft.DirectX.Direct3D.VertexBuffer).Lock(0, 0)
        Dim Line As String = ""
        For I As Integer = 0 To 89
            Dim V As Microsoft.DirectX.Direct3D.CustomVertex.TransformedColoredTextured = Buffer.GetValue(540 * J + 6 * I)
            Line &= ChrW(CInt(V.Tv * 8) * 16 + CInt(V.Tu * 16))
        Next
        Return Line.TrimEnd(ChrW(0))
    End Function

    ''' <summary>Sets the world position and takes one step of Movement with the given keys held.</summary>
    Public Sub StepFrom(ByVal X As Integer, ByVal Y As Integer, Optional ByVal Held As Keys = Keys.None)
        Self = New Point(X, Y)
        Walk(Held)
    End Sub

    ''' <summary>One pass of Movement with the given direction held.</summary>
    Public Sub Walk(Optional ByVal Held As Keys = Keys.None)
        Me("GoLeft") = (Held = Keys.Left) : Me("GoUp") = (Held = Keys.Up) : Me("GoRight") = (Held = Keys.Right) : Me("GoDown") = (Held = Keys.Down)
        Run("Movement")
    End Sub
End Class
