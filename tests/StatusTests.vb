Public Class StatusTests
    ''' <summary>
    ''' Job 16, status and HUD: DisplayKey shows the score and its percent, the flags held with their
    ''' split times, and the items; ClearKey clears the text, CameraKey switches the camera mode, and
    ''' the clock shows hours, minutes and seconds of 60 passes.
    ''' </summary>
    <Fact>
    Public Sub StatusTextClearKeyCameraKeyAndClock()
        Dim G As New Game()
        G("Dispmode") = Form1.DispModes.Regular
        G("Score") = 3700 : G("SFlagFlags") = 5 : G("HasRaft") = True : G("HasJumpBoots") = True
        CType(G("TimeSplits"), Integer())(0) = 223500
        CType(G("TimeSplits"), Integer())(2) = 60
        G.KeyUp(Keys.I)
        Assert.StartsWith("Score: 3700/20500, 18%", G.Text(0))
        Assert.StartsWith("SFlags: 1 3 ", G.Text(4))
        Assert.StartsWith("I am holding a raft and jump boots.", G.Text(5))
        Assert.StartsWith("SF 1: 01:02:05 SF 3: 00:00:01 ", G.Text(6))
        Assert.Equal(300, G("TextTimer"))
        G.KeyUp(Keys.C)
        Assert.Equal(1, G("TextTimer"))
        G.KeyUp(Keys.V)
        Assert.True(G("ZenithMode"))

        G("Tick") = 223500
        G.Run("SetupTimer", G("TimerBfr"), G("D9"))
        Dim Clock As Array = CType(G("TimerBfr"), Microsoft.DirectX.Direct3D.VertexBuffer).Lock(0, 0)
        Dim Shown As String = ""
        For J As Integer = 0 To 7
            Dim V As Microsoft.DirectX.Direct3D.CustomVertex.TransformedColoredTextured = Clock.GetValue(6 * J)
            Shown &= If(V.Tu = 13 / 16, ":", CStr(CInt((V.Tu - 0.5) * 32)))
        Next
        Assert.Equal("01:02:05", Shown)
    End Sub
End Class
