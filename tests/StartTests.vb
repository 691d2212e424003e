Public Class StartTests
    ''' <summary>Job 1: the built program starts, writes the four save slots and keeps running.</summary>
    <Fact>
    Public Sub StartWritesTheFourSlotsAndKeepsRunning()
        Dim Folder As String = Game.CopyProgram()
        Using P As Process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(Folder, "Quadrill2.exe") & """") With {.UseShellExecute = False})
            Dim Slots As IEnumerable(Of String) = From N In {1, 2, 3, 4} Select Path.Combine(Folder, "S" & N & ".qls")
            Dim Clock As Stopwatch = Stopwatch.StartNew()
            While Not Slots.All(AddressOf File.Exists) AndAlso Clock.Elapsed.TotalSeconds < 60 AndAlso Not P.HasExited
                Threading.Thread.Sleep(200)
            End While
            Threading.Thread.Sleep(1000)
            Dim Running As Boolean = Not P.HasExited
            If Running Then P.Kill()
            Assert.True(Slots.All(AddressOf File.Exists))
            Assert.True(Running)
            Assert.Equal(223, File.ReadAllLines(Slots(0)).Length)
        End Using
    End Sub

    ''' <summary>Job 1: under Mono the window shown from Form1_Load is mapped and has the focus.</summary>
    <Fact>
    Public Sub WindowIsMappedAndFocused()
        Dim Mapped As Object = Nothing, Focused As Boolean
        Dim G As New Game(Function(Gm, Pass)
                              ' Mono keeps whether X has mapped a window in its own Hwnd object.
                              Dim HwndType As Type = GetType(Form).Assembly.GetType("System.Windows.Forms.Hwnd")
                              Mapped = HwndType.GetProperty("Mapped").GetValue(HwndType.GetMethod("ObjectFromHandle").Invoke(Nothing, {Gm.F.Handle}))
                              Focused = Gm.F.Focused
                              Return Pass < 3
                          End Function)
        Assert.Equal(True, Mapped)
        Assert.True(Focused)
    End Sub
End Class
